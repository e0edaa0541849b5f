<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as it starts itself (My.Application.Run) on a thread of its own, in a working
''' directory of the test's, and runs test code on that thread, where Form1's default instance lives.
''' </summary>
Friend Module App
    Friend Form As Form1
    Private uiThread As Thread

    ''' <summary>A folder for this test run; the registry of the run is kept in it.</summary>
    Friend ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mhmt-" & Process.GetCurrentProcess().Id)).FullName

    Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
    End Sub

    Friend Function NewDir(ParamArray files As String()) As String
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Root, Guid.NewGuid().ToString("N"))).FullName
        For Each f In files
            File.WriteAllText(Path.Combine(dir, f), "")
        Next
        Return dir
    End Function

    ''' <summary>Registers a USB device with a port the way Windows' USB enumerator does.</summary>
    Friend Sub RegisterUsbPort(port As String, friendlyName As String)
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\USB\VID_TEST&PID_" & port & "\1")
            k.SetValue("FriendlyName", friendlyName)
            k.CreateSubKey("Device Parameters").SetValue("PortName", port)
        End Using
    End Sub

    ''' <summary>
    ''' One thread runs the program for every test in turn: Mono's WindowsFormsSynchronizationContext
    ''' posts to the first thread that used it.
    ''' </summary>
    Private ReadOnly runs As New Concurrent.BlockingCollection(Of Action)
    Private ReadOnly stopped As New AutoResetEvent(False)

    Friend Sub Start(dir As String)
        Environment.CurrentDirectory = dir
        Connected = False
        If uiThread Is Nothing Then
            uiThread = New Thread(
                Sub()
                    For Each run In runs.GetConsumingEnumerable()
                        run()
                        stopped.Set()
                    Next
                End Sub) With {.IsBackground = True}
            uiThread.SetApartmentState(ApartmentState.STA)
            uiThread.Start()
        End If
        Dim shown As New ManualResetEvent(False)
        runs.Add(
            Sub()
                ' The default instance of this thread is the one that My.Application then opens.
                Form = Global.MyHuaweiModemTerminal.My.MyProject.Forms.Form1
                AddHandler Form.Shown, Sub() shown.Set()
                Global.MyHuaweiModemTerminal.My.MyProject.Application.Run(New String() {})
            End Sub)
        Assert.True(shown.WaitOne(10000), "Form1 was not shown")
    End Sub

    Friend Sub [Stop]()
        ' Not waited for, so that a program that hangs fails its test instead of the whole run.
        Form.BeginInvoke(Sub()
                             For Each balloon In Windows("BalloonWindow")
                                 balloon.Close()
                             Next
                             Form.Close()
                         End Sub)
        Assert.True(stopped.WaitOne(10000), "Form1 did not close")
    End Sub

    Friend Function [Do](Of T)(f As Func(Of T)) As T
        Return Form.Invoke(f)
    End Function

    Friend Sub [Do](a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>Starts the modem stand-in on a pseudo-terminal linked as port in dir, as the start command does.</summary>
    Friend Function StartModem(dir As String, port As String) As Process
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ModemStandIn.exe")
        Dim socat As Process = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & port & ",raw,echo=0 ""EXEC:mono " & exe & " " & port & """") With {.WorkingDirectory = dir, .UseShellExecute = False})
        WaitFor(Function() File.Exists(Path.Combine(dir, port)))
        Return socat
    End Function

    Friend Sub ClickConnect(port As String)
        Form.ComboBox1.Text = port
        Form.ButtonConnect.PerformClick()
    End Sub

    ''' <summary>Types text into the command box and releases Enter there.</summary>
    Friend Sub TypeCommand(text As String)
        Form.ComboBox2.Text = text
        GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.ComboBox2, {New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>Hands lines to ProcessBuffer as the serial port does, a flow report just in; call on the UI thread.</summary>
    Friend Sub Receive(ParamArray lines As String())
        LastDSFLOWRPTat = Now
        For Each line In lines
            Buffer.Add(line)
        Next
        ProcessBuffer()
    End Sub

    Friend Function Terminal() As String
        Return [Do](Function() Form.TextBox1.Text)
    End Function

    ''' <summary>Waits for a message box of the program, closes it and returns its text.</summary>
    Friend Function NextMessage() As String
        WaitFor(Function() Windows("MessageBoxForm").Any())
        Dim box As Form = Windows("MessageBoxForm").First()
        [Do](Sub() box.AcceptButton.PerformClick())
        ' Until its modal loop has ended, the main form's closing would not end the program's loop.
        WaitFor(Function() Not CBool(GetType(Form).GetField("is_modal", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
        Return box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
    End Function

    ''' <summary>The program's open windows of a kind of Mono's (message boxes, tray balloons).</summary>
    Friend Function Windows(kind As String) As IEnumerable(Of Form)
        Return [Do](Function() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = kind).ToArray())
    End Function

    Friend Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(50)
        Loop
    End Sub
End Module
