''' <summary>Replies to AT+CSQ, AT+CREG? and AT+CUSD, parsed on their way through ProcessBuffer.</summary>
Public Class ParseTests
    Implements IDisposable

    Public Sub New()
        App.Start(NewDir())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Stop()
    End Sub

    ''' <summary>What a received line adds to the terminal at once (the "Recieve:" line follows on a tick).</summary>
    Private Function Parsed(line As String) As String
        Return App.Do(Function()
                          Form.TextBox1.Text = ""
                          outTextBuffer = ""
                          Receive(line)
                          Return Form.TextBox1.Text
                      End Function)
    End Function

    <Fact>
    Public Sub ParsesTheSignalQuality()
        Assert.Equal("Parsed:" & vbCrLf & "Level: 64% (-73dBm)" & vbCrLf & "Bit Error Rate not known or not detectable", Parsed("+CSQ: 20,99"))
        ' On the next tick the reply line follows the parsed text, which keeps its last characters.
        App.Do(Sub() Form.Timer1.Enabled = True)
        WaitFor(Function() Terminal().Contains("Recieve:"))
        Assert.EndsWith("not detectable" & vbCrLf & "Recieve: +CSQ: 20,99" & vbCrLf, Terminal())
        ' 99 is not known; a bit error rate class of 7 is the top one.
        Dim unknown As String = Parsed("+CSQ: 99,7")
        Assert.StartsWith("Parsed:" & vbCrLf & "Signal Strength not known or not detectable" & vbCrLf & "Bit Error Rate is: 1", unknown)
        Assert.EndsWith("6 or greater", unknown)
        ' A line of only spaces is taken off the buffer like any other.
        Assert.True(Form.BeginInvoke(Sub() Receive(" ", "+CSQ: 20,99")).AsyncWaitHandle.WaitOne(5000), "ProcessBuffer did not return")
    End Sub

    <Fact>
    Public Sub ParsesTheNetworkRegistration()
        Assert.Equal("Parsed:" & vbCrLf & vbCrLf & "Registered in network" & vbCrLf & "REG messages" & vbTab & vbTab & "ON" & vbCrLf &
                     "PositionChange messages" & vbTab & "ON" & vbCrLf & "Current Position:" & vbTab & vbTab & """919F""" & vbCrLf &
                     "Current Cell:" & vbTab & vbTab & """0957F6C""", Parsed("+CREG: 2,1,""919F"",""0957F6C"""))
        ' The registration state is the second of a reply's two or four fields, and the first of a
        ' report's; a report has no mode.
        Assert.Equal("Parsed:" & vbCrLf & vbCrLf & "Not Registered in network", Parsed("+CREG: 2,0,""919F"",""0957F6C"""))
        Assert.Equal("Parsed:" & vbCrLf & vbCrLf & "Registered in network" & vbCrLf & "REG messages" & vbTab & "OFF", Parsed("+CREG: 0,1"))
        Assert.Equal("Parsed:" & vbCrLf & vbCrLf & "Not Registered in network", Parsed("+CREG: 0"))
        Assert.Equal("Parsed:" & vbCrLf & vbCrLf & "Registered in network", Parsed("+CREG: 1"))
    End Sub

    <Fact>
    Public Sub DecodesTheUssdReply()
        Assert.Equal("Parsed:" & vbCrLf & "Request *100# done, balance 2186 units", Parsed("+CUSD: 0,""D272BC5E9ED341AA180C360291DFEE320B240EB3C3EE7119248BE16CA0BA3B4D9F03"",15"))
        ' Text that can't be decoded (an odd number of hex digits) is shown as it came.
        Assert.Equal("Parsed:" & vbCrLf & "+CUSD: 0,""ABC"",15", Parsed("+CUSD: 0,""ABC"",15"))
    End Sub
End Class
