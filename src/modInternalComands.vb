''' <summary>
''' Interprets terminal commands made of a one-character prefix, a command name, and arguments after
''' the first space. It dispatches them to PDU encoding and decoding, RAS error lookup, phonebook
''' listing, or the external programs ping, rasdial and rasphone. Partial connection names are
''' resolved to one full entry name by searching the GetRasEntries list. External programs run
''' through the nested Prc class, held in one WithEvents field whose handlers pass output and error
''' lines to OutText. Assigning a new Prc detaches the handlers from the previous one.
''' </summary>
Module modInternalComands

    Public Sub ParseInternalCommand(ByVal text As String)
        OutText("Internal Command:")

        Dim ns As Integer = InStr(text, " ")
        Dim cmd As String
        Dim args As String

        If ns = 0 Then
            cmd = text.Substring(1).ToUpper
            args = ""
        Else
            ' Only the name is uppercased and trimmed; args keeps its case and any extra leading
            ' spaces.
            cmd = Trim(text.ToUpper.Substring(1, ns - 1))
            args = text.Substring(ns)
        End If

        Select Case cmd
            Case "PDUE"
                OutText("Encode PDU:")
                ' The text is all that follows the first space, further spaces included; with no
                ' space it is empty.
                OutText(encodePDU(args))

            Case "PDUD"
                OutText("Decode PDU:")
                ' The same argument as PDUE's, without the spaces that hex digits never hold.
                OutText(decodePDU(Trim(args)))

            Case "E"
                OutText("Get RasError by Number:")
                Dim errNumber As Integer = -1
                ' The number starts at the fourth character, past ".E ". Without one, errNumber
                ' stays -1.
                If Not Integer.TryParse(Mid(text, 4), errNumber) Then errNumber = -1
                If errNumber >= 0 Then
                    Dim errString As String = New String(vbNullChar, 256)
                    ' Len passes 256 as cBufSize, the size of the null-filled buffer the API may
                    ' write into.
                    Dim ret As Integer = RasGetErrorString(errNumber, errString, Len(errString))
                    If ret = 0 Then
                        OutText("The description for RAS error #" & errNumber & " is:" & vbCrLf & errString)
                    Else
                        OutText("Вызов RasGetErrorString() для кода" & errNumber & " вернул ошибку: " & ret)
                    End If
                Else
                    OutText("Ошибка. Команда декодирования RAS-ошибок требует положительный числовой аргумент «номер ошибки»")
                End If

            Case "P"
                If args.Contains(" ") Or args.Contains("/") Or args.Contains("\") Or args.Contains("|") Or args.Contains(":") Or args.Contains("-") Or args.Contains("<") Or args.Contains(">") Then
                    OutText("Невозможно выполнить команду PING с таким аргументом")
                Else
                    OutText("Call Ping:")
                    ' Replacing proc moves the event handlers to the new process; a process
                    ' started earlier keeps running, but its lines are no longer shown.
                    proc = New Prc("Ping.exe", args)
                    proc.Start()
                End If

            Case "DIAL"
                OutText("Call RASDIAL.EXE:")
                If args.Length > 0 Then
                    ' This turns a partial name into the one matching connection. When no single
                    ' connection matches, the lookup has said why and nothing is run.
                    args = GetConnectionBySubstring(args)
                    If args Is Nothing Then Exit Select
                    ' The name is wrapped in quotes so that a name with spaces reaches rasdial as
                    ' one argument, e.g. "Home Net".
                    args = """" & args & """".Replace("""""", """")
                    proc = New Prc("rasdial", args)
                    proc.Start()
                Else
                    OutText("Вызов rasdial без параметра не поддерживается, для получения информации")
                    OutText("о наличии активного соединения используйте команду .RAS?")
                End If

            Case "RAS?", "RAS"
                OutText("Call RASDIAL.EXE:")
                ' rasdial with no arguments is the form the DIAL help text points to for checking
                ' the active connection.
                proc = New Prc("rasdial", "")
                proc.Start()

            Case "DROP"
                OutText("Call RASDIAL.EXE:")
                If args.Length > 0 Then
                    args = GetConnectionBySubstring(args)
                    If args Is Nothing Then Exit Select
                    OutText("Выполняем дроп соединения " & args)
                    args = """" & args & """".Replace("""""", """")
                    ' A name followed by /d drops that one connection; /d alone, below, drops
                    ' every active one, as its message says.
                    proc = New Prc("rasdial", args & " /d")
                    proc.Start()
                Else
                    OutText("Выполняем дроп ВСЕХ активных соединений " & args)
                    proc = New Prc("rasdial", "/d")
                    proc.Start()
                End If

            Case "CL"
                OutText("Connection List:")
                Dim e As String() = GetRasEntries()
                If e IsNot Nothing Then
                    For i As Integer = 0 To e.Length - 1
                        OutText((i + 1) & ". " & e(i))
                    Next
                Else
                    OutText("Нет RAS-соединений")
                End If


            Case "GDIAL"
                OutText("Call RASPHONE.EXE:")
                If args.Length > 0 Then
                    args = GetConnectionBySubstring(args)
                    If args Is Nothing Then Exit Select
                    args = """" & args & """".Replace("""""", """")
                    ' -d dials the named entry; GEDIT below passes -e to open its properties
                    ' instead.
                    proc = New Prc("rasphone", "-d " & args)
                    proc.Start()
                Else
                    OutText("Для запуска подключения нужно указывать его имя, или уникальную часть имени")
                End If

            Case "GEDIT"
                OutText("Call RASPHONE.EXE:")
                If args.Length > 0 Then
                    args = GetConnectionBySubstring(args)
                    If args Is Nothing Then Exit Select
                    args = """" & args & """".Replace("""""", """")
                    proc = New Prc("rasphone", "-e " & args)
                    proc.Start()
                Else
                    OutText("Для редактирования свойств подключения нужно указывать его имя, или уникальную часть имени")
                End If

            Case Else
                OutText("Команда терминала не определена или ошибочна.")
                OutText("Синтаксис:")
                OutText("(точка)ИмяКоманды(один пробел)ПараметрыКоманды")
                OutText("Например: «.P 127.0.0.1»")
        End Select

        OutText(vbCrLf)
    End Sub


    'поиск RAS-соединения по подстроке его имени для упрощения его запуска "на лету"
    Public Function GetConnectionBySubstring(ByVal substr As String)
        ' Matching ignores case by uppercasing both sides, and it counts every match while keeping
        ' the last one. A name comes back only when exactly one entry matches: with "Home" and
        ' "Home VPN", "vpn" gives "Home VPN" but "home" counts 2 and gives Nothing. Having no
        ' declared return type, it returns Object.
        Dim e As String() = GetRasEntries()
        Dim rval As String = ""
        Dim mCnt As Integer = 0
        If e IsNot Nothing Then
            For i As Integer = 0 To e.Length - 1
                If e(i).ToUpper.Contains(substr.ToUpper) Then
                    rval = e(i)
                    mCnt += 1
                End If
            Next
            Select Case mCnt
                Case 0
                    OutText("Нет RAS-соединения, имя которого содержит подстроку«" & substr & "»")
                    Return Nothing
                Case 1
                    OutText("По подстроке «" & substr & "» определено подключение «" & rval & "»")
                    Return rval
                Case Else
                    OutText("Подстрока «" & substr & "» не является уникальным идентификатором, совпадений:" & mCnt)
                    Return Nothing
            End Select
        Else
            OutText("Нет RAS-соединений")
            Return Nothing
        End If
    End Function

    Private WithEvents proc As Prc

    ''' <summary>
    ''' Error lines pass through unfiltered and without the CMD:&gt; prefix, including the Nothing
    ''' that marks the end of the error stream.
    ''' </summary>
    Private Sub proc_ErrorDataReceived(ByVal text As String) Handles proc.ErrorDataReceived
        OutText(text)
    End Sub

    Private Sub proc_Exited() Handles proc.Exited

    End Sub

    Private Sub proc_OutputDataReceived(ByVal text As String) Handles proc.OutputDataReceived
        If Trim(text.Replace(vbCr, " ").Replace(vbLf, " ")).Length > 0 Then
            OutText(text)
        End If
    End Sub

    ''' <summary>
    ''' Wraps a Process and re-raises its events with only the line text. Process raises these
    ''' events on thread-pool threads, so handlers and OutText run off the thread that called Start.
    ''' </summary>
    Private Class Prc
        Public WithEvents prcs As Process

        Public Event Exited()
        Public Event ErrorDataReceived(ByVal text As String)
        Public Event OutputDataReceived(ByVal text As String)

        Public Sub New(ByVal command As String, ByVal args As String, Optional bUseShellExecute As Boolean = False)
            prcs = New Process()
            prcs.EnableRaisingEvents = True
            With prcs.StartInfo
                .FileName = command
                .Arguments = args
                ' Both redirected streams are decoded as code page 866; output from a program
                ' writing another code page will show wrong characters.
                .StandardOutputEncoding = Text.Encoding.GetEncoding(866)
                .StandardErrorEncoding = Text.Encoding.GetEncoding(866)
                .ErrorDialog = True
                .UseShellExecute = bUseShellExecute
                .CreateNoWindow = Not bUseShellExecute
                ' Redirection requires UseShellExecute False, and Start's asynchronous reads
                ' require redirection, so Start works only with the default False.
                .RedirectStandardOutput = Not bUseShellExecute
                .RedirectStandardInput = Not bUseShellExecute
                .RedirectStandardError = Not bUseShellExecute
            End With
        End Sub

        ''' <summary>
        ''' Called once the module's WithEvents field holds this object, so that no line arrives
        ''' before its handlers are attached.
        ''' </summary>
        Public Sub Start()
            prcs.Start()
            ' Asynchronous reads can begin only after the process has started; from then on, lines
            ' arrive through the data events until each stream ends.
            prcs.BeginErrorReadLine()
            prcs.BeginOutputReadLine()
        End Sub

        Private Sub prcs_ErrorDataReceived(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs) Handles prcs.ErrorDataReceived
            RaiseEvent ErrorDataReceived(e.Data)
        End Sub

        Private Sub prcs_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles prcs.Exited
            RaiseEvent Exited()
        End Sub

        Private Sub prcs_OutputDataReceived(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs) Handles prcs.OutputDataReceived
            ' Data is Nothing when the stream closes. That and empty lines are dropped, and the
            ' rest are tagged with CMD:>.
            If e.Data IsNot Nothing Then
                If e.Data.Length > 0 Then
                    RaiseEvent OutputDataReceived("CMD:> " & e.Data)
                End If
            End If
        End Sub
    End Class

End Module
