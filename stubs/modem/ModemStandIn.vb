' Stand-in for the 3G USB modem, a device that can't be had here. socat starts it on a
' pseudo-terminal linked as COMn in the working directory:
'     socat PTY,link=COM3,raw,echo=0 EXEC:"mono ModemStandIn.exe COM3"
' and it speaks on its standard input and output. It registers itself as a USB device with that
' port, sends the modem's reports (^BOOT, ^MODE, ^RSSI, ^DSFLOWRPT) and answers AT, AT+CSQ,
' AT+CREG? and AT+CUSD from its own state. When it ends, socat closes the pseudo-terminal.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Module ModemStandIn
    Private ReadOnly output As Stream = Console.OpenStandardOutput()
    Private ReadOnly random As New Random()
    ' Negotiated QoS rates of the data connection in kbit/s (HSUPA up, HSDPA down).
    Private Const QosTxRate As Integer = 5760, QosRxRate As Integer = 7200
    Private ReadOnly area As String = random.Next(&H100, &HFFFF).ToString("X4")
    Private ReadOnly cell As String = random.Next(&H1000, &HFFFFFF).ToString("X7")
    Private level As Integer = random.Next(10, 31)
    Private seconds, txRate, rxRate, txTotal, rxTotal As Integer
    Private reports As Timer

    Sub Main(ByVal args As String())
        Dim port As String = args(0)
        Using device As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\USB\VID_0000&PID_0000&MI_02\" & port)
            device.SetValue("FriendlyName", "USB Modem 3G PC UI Interface (" & port & ")")
            device.CreateSubKey("Device Parameters").SetValue("PortName", port)
        End Using
        Send("^BOOT:" & random.Next(10000000, 99999999) & ",0,0,0,75")
        Send("^MODE:5,4")
        Send("^RSSI:" & level)
        reports = New Timer(AddressOf Report, Nothing, 2000, 2000)
        Dim input As Stream = Console.OpenStandardInput()
        Dim line As New StringBuilder
        Do
            Dim b As Integer = input.ReadByte()
            If b < 0 Then Exit Do
            If b = 13 OrElse b = 10 Then
                If line.Length > 0 Then Answer(line.ToString().Trim())
                line.Clear()
            Else
                line.Append(ChrW(b))
            End If
        Loop
    End Sub

    ''' <summary>Every 2 seconds: the signal drifts, and the data connection moves some bytes.</summary>
    Private Sub Report(ByVal state As Object)
        level = Math.Max(1, Math.Min(31, level + random.Next(-2, 3)))
        Send("^RSSI:" & level)
        seconds += 2
        txRate = random.Next(500, 40000)
        rxRate = random.Next(2000, 300000)
        txTotal += txRate * 2
        rxTotal += rxRate * 2
        Send("^DSFLOWRPT:" & String.Join(",", Hex8(seconds), Hex8(txRate), Hex8(rxRate), Hex8(txTotal), Hex8(rxTotal), QosTxRate.ToString("X4"), QosRxRate.ToString("X4")))
    End Sub

    Private Function Hex8(ByVal value As Integer) As String
        Return value.ToString("X8")
    End Function

    Private Sub Answer(ByVal command As String)
        Dim c As String = command.ToUpperInvariant()
        If c = "AT" Then
            Send("OK")
        ElseIf c = "AT+CSQ" Then
            Send("+CSQ: " & level & ",99")
            Send("OK")
        ElseIf c = "AT+CREG?" Then
            Send("+CREG: 2,1,""" & area & """,""" & cell & """")
            Send("OK")
        ElseIf c.StartsWith("AT+CUSD=1,""") AndAlso c.EndsWith(""",15") Then
            Dim request As String = Unpack(command.Substring(11, command.Length - 15))
            Send("OK")
            Send("+CUSD: 0,""" & Pack("Request " & request & " done, balance " & (rxTotal \ 1000) & " units") & """,15")
        Else
            Send("ERROR")
        End If
    End Sub

    Private Sub Send(ByVal line As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(line & vbCrLf)
        SyncLock output
            Try
                output.Write(bytes, 0, bytes.Length)
                output.Flush()
            Catch ex As IOException
                ' The line is gone (socat has ended): so is the modem.
                Environment.Exit(0)
            End Try
        End SyncLock
    End Sub

    ''' <summary>GSM 7-bit packing: each character's 7 bits follow the previous ones, low bits first.</summary>
    Private Function Pack(ByVal text As String) As String
        Dim hex As New StringBuilder
        Dim bits, acc As Integer
        For Each ch As Char In text
            acc = acc Or ((AscW(ch) And &H7F) << bits)
            bits += 7
            Do While bits >= 8
                hex.Append((acc And &HFF).ToString("X2"))
                acc >>= 8
                bits -= 8
            Loop
        Next
        If bits > 0 Then hex.Append(acc.ToString("X2"))
        Return hex.ToString()
    End Function

    Private Function Unpack(ByVal hex As String) As String
        Dim text As New StringBuilder
        Dim bits, acc As Integer
        For i As Integer = 0 To hex.Length - 2 Step 2
            acc = acc Or (Convert.ToInt32(hex.Substring(i, 2), 16) << bits)
            bits += 8
            Do While bits >= 7
                text.Append(ChrW(acc And &H7F))
                acc >>= 7
                bits -= 7
            Loop
        Next
        Return text.ToString().TrimEnd(ChrW(0))
    End Function
End Module
