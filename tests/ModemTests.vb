''' <summary>The connection jobs, with the modem stand-in on COM5 of the program's working directory.</summary>
Public Class ModemTests
    Implements IDisposable
    Private ReadOnly modem As Process

    Public Sub New()
        Dim dir As String = NewDir()
        ' The modem starts first, so COM5 already exists in the working directory when the program
        ' starts.
        modem = StartModem(dir, "COM5")
        App.Start(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            App.Stop()
        Finally
            ' The Finally block kills socat even when Stop's assertion fails. HasExited is checked
            ' because SaysWhenTheModemGoesAway has already killed it.
            If Not modem.HasExited Then modem.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectsAndDisconnects()
        ' BeginInvoke is used because the message box is modal, so Invoke would block until it
        ' closed; NextMessage closes it from the test thread.
        Form.BeginInvoke(Sub() ClickConnect(""))
        Assert.Equal("Не выбран порт", NextMessage())
        Form.BeginInvoke(Sub() ClickConnect("COM7"))
        Assert.StartsWith("Невозможно открыть COM7", NextMessage())
        App.Do(Sub() ClickConnect("COM5"))
        Assert.Equal({"Disconnect", "False", "True"}, App.Do(Function() {Form.ButtonConnect.Text, CStr(Form.ComboBox1.Enabled), CStr(Form.Timer1.Enabled)}))
        App.Do(Sub() Form.ButtonConnect.PerformClick())
        Assert.Equal({"Connect", "True"}, App.Do(Function() {Form.ButtonConnect.Text, CStr(Form.ComboBox1.Enabled)}))
    End Sub

    <Fact>
    Public Sub SendsATypedCommandAndShowsTheReply()
        App.Do(Sub() ClickConnect("COM5"))
        App.Do(Sub() TypeCommand("at+csq"))
        ' The same command is typed twice, but the history ends up holding its upper-case form
        ' only once.
        App.Do(Sub() TypeCommand("at+csq"))
        WaitFor(Function() Terminal().Contains("Recieve: OK"))
        Assert.Matches("Send:at\+csq\r\n(.|\n)*Recieve: \+CSQ: \d+,99", Terminal())
        Assert.Equal(1, App.Do(Function() Form.ComboBox2.Items.Cast(Of String).Count(Function(s) s = "AT+CSQ")))
        ' Not connected: nothing is sent.
        App.Do(Sub() Form.ButtonConnect.PerformClick())
        App.Do(Sub() TypeCommand("at"))
        ' The pause gives any stray send time to reach the terminal; the count must stay at the
        ' two from before the disconnect.
        Thread.Sleep(500)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(Terminal(), "Send:").Count)
    End Sub

    <Fact>
    Public Sub ShowsTheModemsReports()
        App.Do(Sub() ClickConnect("COM5"))
        WaitFor(Function() App.Do(Function() Form.ListBox1.Items(0).ToString()).StartsWith("Принято:"))
        Assert.Equal({"5 WCDMA", Drawing.Color.Cyan.Name}, App.Do(Function() {Form.tsMode.Text, Form.tsMode.BackColor.Name}))
        Assert.Matches("^Уровень: \d+% \(-\d+dBm\)$", App.Do(Function() Form.ToolStripStatusLabel2.Text))
        Assert.True(App.Do(Function() Form.ToolStripProgressBar1.Value) > 0)
        Assert.StartsWith("Длительность:          00:00:0", App.Do(Function() Form.ListBox1.Items(6).ToString()))
        Assert.True(rs(apos) > 0)
        ' The reports stop once the port is closed.
        App.Do(Sub() Form.ButtonConnect.PerformClick())
        ' With the port closed no report comes, so the late-report check soon drops the
        ' connection, with a single tray balloon.
        WaitFor(Function() App.Do(Function() Form.ToolStripStatusLabel1.Text).StartsWith("Рапорт статистики НЕ ПОЛУЧЕН вовремя"))
        Assert.Single(Windows("BalloonWindow"))
    End Sub

    <Fact>
    Public Sub SaysWhenTheModemGoesAway()
        App.Do(Sub() ClickConnect("COM5"))
        modem.Kill()
        Assert.Equal("модем недоступен", NextMessage())
        Assert.Equal("Disconnect", App.Do(Function() Form.ButtonConnect.Text))
    End Sub
End Class
