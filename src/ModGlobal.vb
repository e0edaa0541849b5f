' Holds the module-wide state and helpers behind a modem monitor: a locked text log, a map of USB
' serial ports read from the registry, and a queue of received modem lines. ProcessBuffer drains
' that queue, sends the unsolicited ^ reports to Form1, and turns each ^DSFLOWRPT line into
' counters through UpdateStat. Each report also writes one sample into three ring arrays that
' CreateGraph draws as a scrolling chart. A report gap of more than 2.5 seconds counts as a
' disconnect. Other lines go to the log, and +CSQ, +CUSD and +CREG replies are decoded into
' readable text.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports VB = Microsoft.VisualBasic
Imports System.Text
Module ModGlobal

    Public outTextBuffer As String = ""
    Public ReadOnly outTextLock As New Object

    Public Sub OutText(line As String)
        ' A child process's output and error lines arrive on two thread-pool threads at once, while
        ' Form1's timer takes the buffer under the same lock.
        SyncLock outTextLock
            outTextBuffer = outTextBuffer + line + vbCrLf
        End SyncLock
    End Sub

    ''' <summary>
    ''' Maps a port name such as COM5 to the device's FriendlyName, as filled by EnumCOMUSBPorts.
    ''' </summary>
    Public USBports As Dictionary(Of String, String)
    ''' <summary>
    ''' One-based VB Collection of raw lines waiting for ProcessBuffer, which reads and removes them
    ''' at index 1 so they are handled in arrival order.
    ''' </summary>
    Public Buffer As New Collection
    Public Connected As Boolean = False

    Public Function EnumCOMUSBPorts() As Dictionary(Of String, String)
        ' Any registry or conversion error skips the failing statement, so a device with
        ' unreadable keys is simply left out of the map.
        On Error Resume Next
        Dim result As New Dictionary(Of String, String)
        ' Each USB hardware ID has one subkey per device instance, and an instance that provides a
        ' serial port stores it as PortName under Device Parameters.
        With Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\USB")
            For Each cElement As String In .GetSubKeyNames()
                If Not .OpenSubKey(cElement) Is Nothing Then
                    For Each SubKey As String In .OpenSubKey(cElement).GetSubKeyNames()
                        Dim regkey As RegistryKey = .OpenSubKey(cElement).OpenSubKey(SubKey & "\Device Parameters")
                        Dim name As Object = .OpenSubKey(cElement).OpenSubKey(SubKey).GetValue("FriendlyName")
                        If Not regkey Is Nothing Then
                            Dim portnum As Object = regkey.GetValue("PortName")
                            If Not portnum Is Nothing Then
                                ' A second device claiming the same port keeps the port in the
                                ' map, but its name becomes the conflict marker instead of either
                                ' device name.
                                If result.ContainsKey(portnum) Then
                                    MsgBox(("В системе зарегистрировано более одного устройства USB, реализующего порт " & portnum & ".") & vbCrLf & "это может сделать некорректной работу некоторых программ." & vbCrLf & vbCrLf & _
                                           "Конфликт между " & result(portnum) & " и " & name & vbCrLf & vbCrLf & "Вероятная причина конфликта: было проведено ручное переключение привязок к портам" & vbCrLf & vbCrLf & "Рекомендуемый способ устранения: через «Диспетчер устройств» смените привязку к порту для одного из конфликтующих устройств." _
                                           , MsgBoxStyle.Exclamation, "Данные перечислителя USB неверны.")
                                    result(portnum) = "Конфликт имён"
                                Else
                                    result.Add(portnum, name)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End With

        Return result
    End Function

    Public Sub ProcessBuffer()
        If Buffer.Count > 0 Then
            Do
                ' A repeated guard, since each branch below removes exactly one item per pass.
                If Buffer.Count < 1 Then Exit Do
                Dim Line As String = Buffer.Item(1)
                If Line.StartsWith("^RSSI:") Then
                    Form1.aRSSI(Line)
                    Buffer.Remove(1)
                Else : If Line.StartsWith("^DSFLOWRPT:") Then
                        LastDSFLOWRPTat = Now
                        UpdateStat(Line.Replace("^DSFLOWRPT:", ""))
                        Form1.aDSFLOWRPT(Line)
                        Buffer.Remove(1)
                    Else : If Line.StartsWith("^BOOT:") Then
                            Form1.aBOOT(Line)
                            Buffer.Remove(1)
                        Else : If Line.StartsWith("^MODE:") Then
                                Form1.aMODE(Line)
                                Buffer.Remove(1)
                            Else : If Trim(Line.Replace(vbCr, " ").Replace(vbLf, " ")).Length Then
                                    OutText("Recieve: " + Line)
                                    TryParseRep(Line)
                                End If
                                ' A line of only spaces is shown nowhere, but it is taken off too.
                                Buffer.Remove(1)
                            End If
                        End If
                    End If
                End If
            Loop While Buffer.Count > 0
        End If
        Dim Nowt As DateTime = Now
        ' Watchdog for the flow reports. Setting the timestamp to half a second in the past means
        ' that, while no reports come, this fires again about every 2 seconds. Each time it adds a
        ' -1 sample, which CreateGraph draws as a drop off the chart.
        If LastDSFLOWRPTat.AddSeconds(2.5) < Nowt Then
            AddPoint(-1, -1, rssirep)
            LastDSFLOWRPTat = Now.AddSeconds(-0.5)
            Form1.aDISCONNECT()
            ' DetectedDisconnect shows its balloon only on the first pass after a connection, so
            ' repeated watchdog hits stay quiet.
            DetectedDisconnect()
        End If
        Buffer.Clear()
    End Sub

    Public statDuration As DateTime
    Public statRx As Integer
    Public statTx As Integer
    Public statRxRate As Integer
    Public statTxRate As Integer

    ''' <summary>
    ''' VB arrays take an upper bound, so rs, ts and sl each hold statlen + 1 = 513 slots. AddPoint
    ''' and CreateGraph cycle only through indexes 0 to statlen - 1.
    ''' </summary>
    Public statlen As Integer = 512
    Public rs(statlen) As Integer
    Public ts(statlen) As Integer
    Public sl(statlen) As Integer
    Public AlphaLevel = 40
    Public RxColor As Color = Color.FromArgb(AlphaLevel, 128, 255, 0)
    Public TxColor As Color = Color.FromArgb(AlphaLevel, 255, 0, 0)
    Public LevelColor As Color = Color.FromArgb(AlphaLevel, 0, 255, 255)

    Public Function CreateGraph(height As Integer, width As Integer, yscale As Single) As Bitmap
        Dim bitmap As New Bitmap(width, height)

        Dim g As Graphics = Graphics.FromImage(bitmap)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim HMax As Integer
        Dim levelScale As Single
        ' The level floor of 31 keeps RSSI values from 0 to 31 on a fixed scale unless a larger
        ' value appears.
        Dim HMaxL As Integer = 31
        Dim gridPen As Pen
        For i As Integer = 0 To statlen
            If rs(i) > HMax Then HMax = rs(i)
            If ts(i) > HMax Then HMax = ts(i)
            If sl(i) > HMaxL Then HMaxL = sl(i)
        Next
        ' Auto-scaling leaves about 9 percent headroom. With height 100 and a peak of 1000, yscale
        ' = 100 / 1101 ≈ 0.091, so the peak is drawn about 91 px up.
        If yscale = 0 Then yscale = height / (1 + HMax * 1.1)
        If HMaxL > 31 Then
            levelScale = height / (1 + HMaxL * 1.1)
        Else
            ' With height 100, level 31 maps to 31 × 100 / 35.1 ≈ 88 px.
            levelScale = height / (31 + 4.1)

        End If
        gridPen = New Pen(Color.FromArgb(AlphaLevel * 0.6, 0, 255, 0), 1)
        For x As Integer = 0 To width Step 15
            g.DrawLine(gridPen, x, 0, x, height)
        Next
        For y As Integer = 0 To height Step 15
            g.DrawLine(gridPen, 0, y, width, y)
        Next

        Dim rxPen As Pen = New Pen(RxColor, 2)
        Dim txPen As Pen = New Pen(TxColor, 2)
        Dim levelPen As Pen = New Pen(LevelColor, 2)
        Dim pos As Integer = apos
        Dim ps As Integer = 4
        Dim x1 As Integer
        Dim r1 As Single
        Dim l1 As Single
        Dim r0 As Single
        Dim l0 As Single
        ' Walks backward from the newest slot (apos), 4 px per sample from the right edge. It
        ' stops when x goes negative or after statlen steps. At each step a segment joins slot pos
        ' at x1 with the older slot prev at x1 - 4.
        For i As Integer = 0 To statlen - 1
            x1 = bitmap.Width - i * ps
            If x1 < 0 Then Exit For
            ' The first pass draws nothing and only steps pos back one slot.
            If i Then
                Dim prev As Integer
                If pos > 0 Then
                    prev = pos - 1
                Else
                    prev = statlen - 1
                End If
                r1 = rs(pos) * yscale
                ' Negative samples, such as the -1 disconnect marker or the -1 overflow rate,
                ' become -height. That puts the line end near 2 × height, below the bitmap, so the
                ' trace drops off the bottom.
                If r1 < 0 Then r1 = 0 - height
                Dim t1 As Single = ts(pos) * yscale
                If t1 < 0 Then t1 = 0 - height
                l1 = sl(pos) * levelScale
                If l1 < 0 Then l1 = 0 - height
                r0 = rs(prev) * yscale
                If r0 < 0 Then r0 = 0 - height
                Dim t0 As Single = ts(prev) * yscale
                If t0 < 0 Then t0 = 0 - height
                l0 = sl(prev) * levelScale
                If l0 < 0 Then l0 = 0 - height
                ' Each series is drawn twice, one pixel apart, to make a thicker stroke. The
                ' series are also offset from each other so overlapping lines stay visible.
                g.DrawLine(rxPen, x1 - ps + 1, height - 2 - r0, x1 + 1, height - 2 - r1)
                g.DrawLine(rxPen, x1 - ps + 0, height - 3 - r0, x1 + 0, height - 3 - r1)
                g.DrawLine(txPen, x1 - ps + 2, height - 4 - t0, x1 + 2, height - 4 - t1)
                g.DrawLine(txPen, x1 - ps + 3, height - 5 - t0, x1 + 3, height - 5 - t1)
                g.DrawLine(levelPen, x1 - ps + 1, height - 3 - l0, x1 + 1, height - 3 - l1)
                g.DrawLine(levelPen, x1 - ps + 2, height - 4 - l0, x1 + 2, height - 4 - l1)
            End If
            If pos = 0 Then pos = statlen - 1 Else pos -= 1
        Next
        gridPen.Dispose()
        rxPen.Dispose()
        txPen.Dispose()
        levelPen.Dispose()
        g.Dispose()
        Return bitmap
    End Function
    Public statPeakSpeedRx As Integer
    Public statPeakSpeedTx As Integer
    Public statSpeedRx As Integer
    Public statSpeedTx As Integer
    Public rssirep As Integer = 0
    Public apos As Integer
    Public Sub AddPoint(rx As Integer, tx As Integer, level As Integer)
        ' Ring buffer: apos wraps from statlen - 1 back to 0 and always points at the newest
        ' sample.
        If apos >= statlen - 1 Then apos = 0 Else apos += 1
        rs(apos) = rx
        ts(apos) = tx
        sl(apos) = level
    End Sub
    Public Function FormatBytes(BytesCount As Int32) As String
        ' The thresholds are strict, so exactly 1024 prints as "1024 байт". For example, 868458
        ' prints as about "848.1 Кб".
        If BytesCount > 1024 * 1024 * 1024 Then
            Return FormatNumber(BytesCount / (1024 * 1024 * 1024), 3, TriState.[False], TriState.[False], TriState.[True]) + " Гб"
        ElseIf BytesCount > 1024 * 1024 Then
            Return FormatNumber(BytesCount / (1024 * 1024), 2, TriState.[False], TriState.[False], TriState.[True]) + " Мб"
        ElseIf BytesCount > 1024 Then
            Return FormatNumber(BytesCount / 1024, 1, TriState.[False], TriState.[False], TriState.[True]) + " Кб"
        Else
            Return BytesCount & " байт"
        End If
    End Function
    Public LastDSFLOWRPTat As DateTime
    Public Sub UpdateStat(report As String)
        If Not Connected Then
            DetectedConnect()
        End If
        ' The report is the comma list with its prefix removed. The code reads field 0 as seconds
        ' of duration, fields 1 and 2 as tx and rx rates, and fields 3 and 4 as tx and rx totals,
        ' all in hex.
        Dim statlines As String() = report.Split(",")
        ' The throw happens after DetectedConnect but before any counter changes.
        If statlines.Length <> 7 Then Throw New Exception("Получена некорректная строка статистики" + report)
        ' VB's string-to-Integer conversion accepts the &H prefix. For example, "&H" + "000D406A"
        ' gives 868458.
        statTxRate = "&H" + statlines(1)
        statRxRate = "&H" + statlines(2)
        statTx = "&H" + statlines(3)
        statRx = "&H" + statlines(4)
        ' A rate starting with 7FFFF is replaced by -1 after a beep, so the chart shows a drop
        ' there.
        If (statlines(1).StartsWith("7FFFF") Or statlines(2).StartsWith("7FFFF")) Then
            Beep()
            statTxRate = -1
            statRxRate = -1
        End If
        ' Speed is half the reported rate, rounded by the Integer conversion.
        statSpeedRx = statRxRate / 2
        statSpeedTx = statTxRate / 2
        If statSpeedRx > statPeakSpeedRx Then statPeakSpeedRx = statSpeedRx
        If statSpeedTx > statPeakSpeedTx Then statPeakSpeedTx = statSpeedTx
        ' TimeSerial carries excess seconds into minutes and hours. For example, 00056EB4 is
        ' 356020 seconds.
        statDuration = TimeSerial(0, 0, "&H" + statlines(0))
        AddPoint(statRxRate, statTxRate, rssirep)
        '"^DSFLOWRPT:00056EB4,00000000,00000000,00000000,00000000,0539,0539"
        '"^DSFLOWRPT:00056EB4,00000000,00000000,000D406A,0000AB06,0539,0399"
    End Sub
    Public Sub DetectedConnect()
        If Connected Then Exit Sub
        Connected = True
    End Sub
    Public Sub DetectedDisconnect()
        If Not Connected Then Exit Sub
        Form1.NotifyIcon1.ShowBalloonTip(5000, "Соединение потеряно", "Статистика соединения:" + vbCrLf + "Принято:" + vbTab + FormatBytes(statRx) + vbCrLf + _
                                                                      "Послано:" + vbTab + FormatBytes(statTx) + vbCrLf + _
                                                                      "Время:" + vbTab + vbTab + CStr(statDuration), ToolTipIcon.Error)
        Connected = False
    End Sub

    Public Function ParseCommand()
        ' Reads the oldest pending line without removing it. An empty Buffer makes Item(1) raise
        ' an error.
        Dim Line As String = Buffer.Item(1)

        Dim lines As String() = Line.Split(":")

        Return Nothing
    End Function
    Public Function ParseLine(ByVal text As String)
        ' All CR and LF characters are removed. Anything not starting with ^ or +, and not OK or
        ' ERROR, returns an empty string.
        text = text.Replace(vbCr, vbLf).Replace(vbLf, "").Trim
        If text.StartsWith("^") Then
            Return text
        ElseIf text.StartsWith("+") Then
            Return text
        ElseIf text = "OK" Or text = "ERROR" Then
            Return text
        Else
            Return ""
        End If
    End Function

    Public Sub TryParseRep(ByVal text As String)
        ' If any step fails, that statement is skipped. A failed parse call leaves tmpstr empty,
        ' so nothing is shown.
        On Error Resume Next
        Dim tmpstr As String = ""
        If text.StartsWith("+CSQ:") Then
            tmpstr = ParseCSQ(text)
        End If
        If text.StartsWith("+CUSD") Then
            tmpstr = ParseUSD(text)
        End If
        If text.StartsWith("+CREG:") Then
            With text.Substring("+CREG:".Length).Trim
                Dim ss As String() = .Split(",")
                ' A reply to AT+CREG? (2 or 4 fields) starts with the mode and has the stat value at
                ' index 1; an unsolicited report (1 or 3 fields) has no mode and the stat at index 0.
                ' Any stat other than 0 is shown as registered.
                Dim shift = IIf(ss.Length Mod 2 = 0, 0, -1)
                If CLng(ss(1 + shift)) = 0 Then
                    tmpstr = vbCrLf + "Not Registered in network"
                Else
                    tmpstr = vbCrLf + "Registered in network"
                    ' IIf evaluates both branches, so CLng(ss(0)) runs even for unsolicited
                    ' reports. With shift -1, no Case matches and only the registration line is
                    ' shown.
                    Select Case IIf(shift, -1, CLng(ss(0)))
                        Case 0
                            tmpstr += vbCrLf + "REG messages" + vbTab + "OFF"
                        Case 1
                            tmpstr += vbCrLf + "REG messages" + vbTab + "ON"
                        Case 2
                            tmpstr += vbCrLf + "REG messages" + vbTab + vbTab + "ON"
                            tmpstr += vbCrLf + "PositionChange messages" + vbTab + "ON"
                            If ss.Length > 2 Then
                                tmpstr += vbCrLf + "Current Position:" + vbTab + vbTab + ss(2)
                                tmpstr += vbCrLf + "Current Cell:" + vbTab + vbTab + ss(3)
                            End If
                    End Select
                End If
            End With
        End If
        If tmpstr.Length Then
            ' Collapsing the selection to the end makes the SelectedText assignment append the
            ' text instead of replacing anything.
            Form1.TextBox1.Select(Form1.TextBox1.Text.Length, 0)
            Form1.TextBox1.SelectedText = "Parsed:" + vbCrLf + tmpstr
        End If
    End Sub
    Public Function ParseCSQ(ByVal text As String) As String

        Dim rss, ber As Integer
        Dim tmpstr As String = ""

        rss = 99
        ber = 99

        ' Only the text before the first CR is parsed.
        text = Split(text, vbCr)(0).Trim()
        Dim csqText As String = text.Substring("+CSQ:".Length)
        Dim Result As String() = Split(csqText, ",")
        ' A field that fails to parse sets its value to 0, not 99. A missing second field raises
        ' an error back to TryParseRep.
        Integer.TryParse(Result(0), rss)
        Integer.TryParse(Result(1), ber)

        If (rss < 99) Then
            ' The percent scales 0 to 31 onto about 0 to 100, and dBm is -113 + 2 × rss. For
            ' example, rss 20 gives "64% (-73dBm)".
            tmpstr = "Level: " & Int(3.2258 * rss) & "% " & "(" & -113 + rss * 2 & "dBm)"
        Else
            tmpstr = ("Signal Strength not known or not detectable")
        End If

        If (ber <> 99) Then
            ' For example, ber 3 gives 0.8, and ber 7 adds " or greater".
            Dim errorRate = 0.2 + (0.2 * ber)
            Dim suffix = (IIf(ber = 7, " or greater", ""))
            tmpstr += vbCrLf & "Bit Error Rate is: " & errorRate & suffix
        Else
            tmpstr += (vbCrLf & "Bit Error Rate not known or not detectable")
        End If
        Return tmpstr
    End Function
    Public Function ParseUSD(ByVal text As String) As String
        On Error Resume Next
        Dim tmpstr As String = text
        ' Decodes the quoted second field. If it is missing or decoding fails, the assignment is
        ' skipped and the raw line is returned.
        tmpstr = decodePDU((text.Split(","))(1).Replace("""", ""))
        Return tmpstr
    End Function
    ''' <summary>
    ''' Unpacks GSM 7-bit septets from a hex string and turns each value into a character with Chr
    ''' directly. For example, "C834" gives "Hi". 0xC8 yields 0x48 'H' and carries its top bit 1.
    ''' 0x34's low 6 bits shifted left once, OR 1, give 0x69 'i'.
    ''' </summary>
    Function decodePDU(ByVal strIn As String)
        Dim i, j, nextByte, n, charLen, srcBits

        nextByte = 0
        charLen = 7
        srcBits = 0
        Dim tempStr As String = ""
        ' Reads two hex digits per step. An odd-length input makes the final Substring raise an
        ' error.
        For j = 0 To strIn.Length - 1 Step 2
            n = Val("&h" + strIn.Substring(j, 2))
            i = ((n And ((1 << (charLen - srcBits)) - 1)) << srcBits) _
                    Or nextByte
            ' Keeps the high bits of this octet that did not fit, as the low bits of the next
            ' septet.
            nextByte = (n >> (charLen - srcBits)) And (1 << (srcBits + 1)) - 1
            tempStr &= Chr(i)
            srcBits += 1
            ' Every seventh octet completes an extra whole septet from its carry, so 7 octets
            ' yield 8 characters.
            If srcBits = charLen Then
                tempStr &= Chr(nextByte)
                srcBits = 0
                nextByte = 0
            End If
        Next
        decodePDU = tempStr
    End Function
    Function encodePDU(ByVal strIn As String)
        'This function implements Model 3 (the Gateway) of SMS PDU encoding.
        '7 to 8 bit GSM:
        'A7654321 B8765432 C9876543 DA987654 EBA98765 FCBA9876 GDCBA987
        'using the Gateway design, the "less significant" bits of the bytes
        'are used for the incoming septets. The words are rotated to the
        'left and padded in the leftmost byte.
        Dim destByte, bitsToStrip, i, mask As Integer

        Dim tempStr As String = ""
        'We will pad a NULL character at the end of the message in the event
        'it is 7 bytes minus 1 bit long or greater but falls short of
        '8 bytes minus 1 bit.
        strIn &= vbNullChar
        For i = 0 To strIn.Length - 2
            'Determine how many bits we must strip from each byte
            bitsToStrip = (i Mod 8) + 1

            If bitsToStrip <> 8 Then
                ' For example, "Hi" encodes to "C834", the inverse of decodePDU. The character at
                ' each index with i Mod 8 = 7 gets no octet of its own, because the previous octet
                ' has already absorbed all its bits.
                destByte = Asc(strIn.Substring(i, 1)) >> (i Mod 8)
                mask = (1 << bitsToStrip) - 1
                destByte = (Asc(strIn.Substring(i + 1, 1)) And mask) << (8 - bitsToStrip) Or destByte

                'Output leading zeroes if necessary
                tempStr &= Hex(destByte).PadLeft(2, "0")
            End If
        Next
        Return tempStr
    End Function
End Module
