''' <summary>The rules that the modem's reports rest on, through ProcessBuffer and ModGlobal.</summary>
Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' The peaks are shared module state that outlives a test. Zeroing them gives "peaks only rise"
    ''' a known start.
    ''' </summary>
    Public Sub New()
        App.Start(NewDir())
        statPeakSpeedRx = 0
        statPeakSpeedTx = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Stop()
    End Sub

    ''' <summary>
    ''' Even with no lines, Receive stamps LastDSFLOWRPTat with Now before ProcessBuffer runs.
    ''' </summary>
    Private Sub Process(ParamArray lines As String())
        App.Do(Sub() Receive(lines))
    End Sub

    <Fact>
    Public Sub UpdateStatReadsSevenHexFields()
        ' Six fields are not enough; only seven are accepted.
        Assert.ThrowsAny(Of Exception)(Sub() UpdateStat("00000010,00000800,00001000,000D406A,0000AB06,0539"))
        ' In this call, 0x46 = 70 s gives a duration of 1:10. The rate 0x800 = 2048 becomes 1024
        ' and 0x1000 = 4096 becomes 2048, so each rate is halved; the totals are kept as sent.
        UpdateStat("00000046,00000800,00001000,000D406A,0000AB06,0539,0399")
        Assert.Equal({&HD406A, &HAB06, 1024, 2048, 4096, 2048}, {statTx, statRx, statSpeedTx, statSpeedRx, rs(apos), ts(apos)})
        Assert.Equal(TimeSerial(0, 1, 10), statDuration)
        ' Peaks only rise.
        UpdateStat("00000048,00000100,00000200,000D406A,0000AB06,0539,0399")
        Assert.Equal({128, 256, 1024, 2048}, {statSpeedTx, statSpeedRx, statPeakSpeedTx, statPeakSpeedRx})
        ' A rate field starting with 7FFFF is not a rate: both rates become -1, a gap in the graph.
        UpdateStat("0000004A,7FFFFFFF,00000200,000D406A,0000AB06,0539,0399")
        Assert.Equal({-1, -1}, {rs(apos), ts(apos)})
    End Sub

    <Fact>
    Public Sub FormatBytesChangesUnitPastEachPowerOf1024()
        ' Exactly 1024 still counts as bytes; the unit changes only above each power of 1024.
        Assert.Equal("1024 байт", FormatBytes(1024))
        Assert.EndsWith(" Кб", FormatBytes(1025))
        Assert.EndsWith(" Кб", FormatBytes(1024 * 1024))
        Assert.EndsWith(" Мб", FormatBytes(1024 * 1024 + 1))
        Assert.EndsWith(" Мб", FormatBytes(1024 * 1024 * 1024))
        Assert.EndsWith(" Гб", FormatBytes(1024 * 1024 * 1024 + 1))
    End Sub

    <Fact>
    Public Sub AddPointWrapsTheRingAtStatlen()
        ' Starting two short of statlen, the first point lands on the last slot and the second
        ' wraps round to slot 0.
        apos = statlen - 2
        AddPoint(1, 2, 3)
        Assert.Equal(statlen - 1, apos)
        AddPoint(4, 5, 6)
        Assert.Equal({0, 4, 5, 6}, {apos, rs(0), ts(0), sl(0)})
    End Sub

    <Fact>
    Public Sub ALateFlowReportDropsTheConnectionOnce()
        Connected = True
        Process()
        Assert.True(Connected)
        ' A report stamp 3 s old counts as late. A second late pass must not add another balloon,
        ' so the drop is reported once.
        LastDSFLOWRPTat = Now.AddSeconds(-3)
        App.Do(Sub() ProcessBuffer())
        Assert.False(Connected)
        Assert.Equal(-1, rs(apos))
        Assert.StartsWith("Рапорт статистики НЕ ПОЛУЧЕН", App.Do(Function() Form.ToolStripStatusLabel1.Text))
        LastDSFLOWRPTat = Now.AddSeconds(-3)
        App.Do(Sub() ProcessBuffer())
        Assert.Single(Windows("BalloonWindow"))
    End Sub

    <Fact>
    Public Sub ReportsSetTheModeLabelAndTheSignalLevel()
        ' Each entry is the ^MODE arguments, the expected label and the expected colour name,
        ' separated by '|'.
        For Each mode In {"5,4|5 WCDMA|Cyan", "4|4 UNKNOWN|Red", "3,3|GPRS/EDGE|Green", "0,0|UNKNOWN|Red"}
            Dim f As String() = mode.Split("|"c)
            Process("^MODE:" & f(0))
            Assert.Equal({f(1), f(2)}, App.Do(Function() {Form.tsMode.Text, Form.tsMode.BackColor.Name}))
        Next
        Process("^BOOT:123,0,0,0,75")
        Assert.Equal("Подавлен авторапорт: ^BOOT:123,0,0,0,75", App.Do(Function() Form.ToolStripStatusLabel1.Text))
        ' An RSSI of 20 shows as -73 dBm, which is -113 + 2×20. A level of 99 leaves the bar at 0.
        Process("^RSSI:20")
        Assert.Equal({"Уровень: 64% (-73dBm)", "200"}, App.Do(Function() {Form.ToolStripStatusLabel2.Text, CStr(Form.ToolStripProgressBar1.Value)}))
        Process("^RSSI:99")
        Assert.Equal(0, App.Do(Function() Form.ToolStripProgressBar1.Value))
    End Sub

    <Fact>
    Public Sub TheGraphDrawsInTheChosenColour()
        RxColor = Drawing.Color.FromArgb(AlphaLevel, 255, 0, 255)
        For i = 1 To 20
            AddPoint(1000 * i, 0, 10)
        Next
        Dim graph As Drawing.Bitmap = CreateGraph(100, 200, 0)
        ' The scan covers x from 0 to 199 and y from 0 to 99, looking for at least one visible
        ' pixel in exactly the chosen magenta.
        Assert.Contains(Enumerable.Range(0, 200).SelectMany(Function(x) Enumerable.Range(0, 100).Select(Function(y) graph.GetPixel(x, y))),
                        Function(c) c.A > 0 AndAlso c.R = 255 AndAlso c.G = 0 AndAlso c.B = 255)
    End Sub
End Class
