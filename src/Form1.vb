Public Class Form1

    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Call DrawGraph()
    End Sub

    Private Sub Form1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Call DrawGraph()
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    Private Sub Form1_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Call DrawGraph()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        USBports = modGlobal.EnumCOMUSBPorts()
        ' Timer1 is enabled in the designer but stays off here until a port opens.
        Timer1.Enabled = False

        NotifyIcon1.Icon = Me.Icon
        For i = 0 To statlen - 1
            rs(i) = -1
            ts(i) = -1
            sl(i) = -1
        Next
        Call SetupComPortList()
        Call DrawGraph()
        ' This preselects the first port whose description contains "3G PC UI Interface". If none
        ' matches, the box is left empty.
        For Each s As String In ComboBox1.Items
            If s.Contains("3G PC UI Interface") Then
                ComboBox1.Text = s
                Exit Sub
            End If
        Next
    End Sub
    Sub SetupComPortList()
        'сформируем список com портов
        ComboBox1.Items.Clear() 'сбросим список
        ' The "COM" prefix is stripped so the port numbers can be sorted as integers, which puts
        ' COM10 after COM9 rather than after COM1.
        Dim numberTexts() As String = Join(IO.Ports.SerialPort.GetPortNames, " ").Replace("COM", "").Split(" ", 256, StringSplitOptions.RemoveEmptyEntries)
        Dim portNumbers(numberTexts.Length - 1)
        For i As Integer = 0 To numberTexts.Length - 1
            portNumbers(i) = CInt(numberTexts(i))
        Next i
        Array.Sort(portNumbers)
        Dim s As String = ""
        For Each i In portNumbers
            If USBports.ContainsKey("COM" & i) Then
                s = "COM" & i & vbTab & " (" & USBports("COM" & i) & ")"
            Else
                s = "COM" & i & vbTab
            End If
            ComboBox1.Items.Add(s)
        Next
    End Sub

    Private Sub ComboBox1_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.DropDown
        Call SetupComPortList()
    End Sub

    Private Sub ButtonConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonConnect.Click
        If Not SerialPort1.IsOpen Then
            If ComboBox1.Text = "" Then
                MsgBox("Не выбран порт", MsgBoxStyle.Information)
                Exit Sub
            End If
            ' List entries have the form "COMn<Tab> (description)", so only the part before the
            ' tab is the port name.
            SerialPort1.PortName = (ComboBox1.Text.Split(vbTab))(0)
            ' If Open fails, execution continues with IsOpen still False, so the failure shows up
            ' as the message below.
            On Error Resume Next
            SerialPort1.Open()
            If SerialPort1.IsOpen Then
                ButtonConnect.Text = "Disconnect"
                ComboBox1.Enabled = False
                Timer1.Enabled = True
            Else
                MsgBox("Невозможно открыть " & SerialPort1.PortName & vbNewLine & "Вероятно, порт занят другой программой.")
            End If
        Else
            SerialPort1.Close()
            ButtonConnect.Text = "Connect"
            ComboBox1.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' This handler only appends lines to Buffer. The text box and status bar are updated from
    ''' Timer1 through ProcessBuffer.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Dim ss As String = SerialPort1.ReadExisting()
        ' LF is turned into CR so that CR, LF and CRLF all split the same way. The empty pieces
        ' left between CR and LF are dropped.
        ss = ss.Replace(vbLf, vbCr)
        For Each s In ss.Split(vbCr)
            If s.Length > 0 Then
                Buffer.Add(s)
            End If
        Next
    End Sub

    Private Sub SerialPort1_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles SerialPort1.PinChanged
        Select Case e.EventType
            Case IO.Ports.SerialPinChange.CtsChanged
                MsgBox("модем недоступен")
        End Select
    End Sub

    Private Sub ComboBox2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBox2.KeyUp
        If e.KeyCode = Keys.Enter Then
            OutText(vbCrLf)
            ' Lines starting with "." are handled by the program and are never sent to the modem.
            If ComboBox2.Text.StartsWith(".") Then
                modInternalComands.ParseInternalCommand(ComboBox2.Text)
            ElseIf SerialPort1.IsOpen Then
                SerialPort1.WriteLine(ComboBox2.Text & vbCrLf)
                ComboBox2.SelectionStart = 0
                ComboBox2.SelectionLength = ComboBox2.Text.Length
                TextBox1.Select(TextBox1.Text.Length, 0)
                TextBox1.SelectedText = vbCrLf & "Send:" & ComboBox2.Text & vbCrLf
            Else
                Beep()
            End If
            ' History is stored in upper case, so commands that differ only in case are added
            ' once.
            If Not ComboBox2.Items.Contains(ComboBox2.Text.ToUpper) Then ComboBox2.Items.Add(ComboBox2.Text.ToUpper)
        End If
    End Sub

    Public Sub aRSSI(ByVal line As String)
        ToolStripStatusLabel1.Text = "Подавлен авторапорт уровня сигнала: " & line
        ' The value after "^RSSI:" runs 0..31, and 99 means unknown. For example, 20 gives
        ' Int(3.2258*20)=64% and -113+20*2=-73 dBm, while 31 gives 99% and -51 dBm.
        rssirep = Val(line.Replace("^RSSI:", ""))
        If rssirep <> 99 Then
            ' The bar's Maximum is reset to 310 and raised only when a larger report arrives, so
            ' setting Value never goes past Maximum.
            ToolStripProgressBar1.Maximum = 31 * 10 'если из модема пришло реальное значение 99 то это неопределенность и игнорируется.
            If rssirep * 10 > ToolStripProgressBar1.Maximum Then ToolStripProgressBar1.Maximum = rssirep * 10
            ToolStripProgressBar1.Value = rssirep * 10
            ToolStripStatusLabel2.Text = "Уровень: " & Int(3.2258 * rssirep) & "% (" & (-113 + rssirep * 2) & "dBm)"
        Else
            ToolStripProgressBar1.Value = 0
        End If
    End Sub

    Public Sub aDSFLOWRPT(ByVal line As String)
        ' Each pass shortens runs of zeros, so "0000" becomes "00" and then "0". This only changes
        ' the status text.
        ToolStripStatusLabel1.Text = "Подавлен авторапорт статистики: " & line.Replace("00", "0").Replace("00", "0").Replace("00", "0").Replace("00", "0").Replace("00", "0")
    End Sub

    Public Sub aBOOT(ByVal line As String)
        ToolStripStatusLabel1.Text = "Подавлен авторапорт: " & line
    End Sub

    Public Sub aMODE(ByVal line As String)
        'тут реагируем на сеть 3G или GPRS/EDGE
        ToolStripStatusLabel1.Text = "Подавлен авторапорт режима: " & line
        ' Only the first field after "^MODE:" is checked.
        Select Case line.Replace("^MODE:", "").Split(",")(0)
            Case 5
                tsMode.BackColor = Color.Cyan
                ToolStripProgressBar1.ForeColor = Color.Cyan
                tsMode.ForeColor = Color.Black
                tsMode.Text = "5 WCDMA"
            Case 4
                tsMode.BackColor = Color.Red
                ToolStripProgressBar1.ForeColor = Color.Red
                tsMode.ForeColor = Color.White
                tsMode.Text = "4 UNKNOWN"
            Case 3
                'GPRS/EDGE режим
                tsMode.BackColor = Color.Green
                ToolStripProgressBar1.ForeColor = Color.Green
                tsMode.ForeColor = Color.Black
                tsMode.Text = "GPRS/EDGE"
            Case Else
                tsMode.BackColor = Color.Red
                ToolStripProgressBar1.ForeColor = Color.Red
                tsMode.ForeColor = Color.White
                tsMode.Text = "UNKNOWN"
        End Select
    End Sub
    Public Sub aDISCONNECT()
        ToolStripStatusLabel1.Text = "Рапорт статистики НЕ ПОЛУЧЕН вовремя: неправильный порт или нет соединения с Интернет."
    End Sub

    Dim apos0 As Integer

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Call ProcessBuffer()
        ' The graph is redrawn only when apos has moved since the last tick.
        If apos0 <> apos Then
            apos0 = apos
            Call DrawGraph()
        End If

        ' Items(0) to Items(6) need seven entries in ListBox1. The designer adds seven
        ' placeholders for this.
        If Connected Then
            With ListBox1
                .Items(0) = "Принято:               " & modGlobal.FormatBytes(statRx)
                .Items(1) = "Передано:              " & modGlobal.FormatBytes(statTx)
                .Items(2) = "Скорость приёма:       " & modGlobal.FormatBytes(statSpeedRx) & "/сек"
                .Items(3) = "Скорость передачи:     " & modGlobal.FormatBytes(statSpeedTx) & "/сек"
                .Items(4) = "Пик скорости приёма:   " & modGlobal.FormatBytes(statPeakSpeedRx) & "/сек"
                .Items(5) = "Пик скорости передачи: " & modGlobal.FormatBytes(statPeakSpeedTx) & "/сек"
                .Items(6) = "Длительность:          " & statDuration
            End With
            NotifyIcon1.BalloonTipText = "Принято:" & vbTab & vbTab & modGlobal.FormatBytes(statRx) & vbCrLf & _
                               "Послано:" & vbTab & vbTab & modGlobal.FormatBytes(statTx) & vbCrLf & _
                               "Скорость приёма:" & vbTab & modGlobal.FormatBytes(statSpeedRx) & "/сек" & vbCrLf & _
                               "Скорость передачи:" & vbTab & modGlobal.FormatBytes(statSpeedTx) & "/сек" & vbCrLf & _
                               "Пик скорости приёма:" & vbTab & modGlobal.FormatBytes(statPeakSpeedRx) & "/сек" & vbCrLf & _
                               "Пик скорости передачи:" & vbTab & modGlobal.FormatBytes(statPeakSpeedTx) & "/сек" & vbCrLf & _
                               "Время:" & vbTab & vbTab & vbTab & statDuration

            NotifyIcon1.BalloonTipTitle = "Соединение активно"
            NotifyIcon1.BalloonTipIcon = ToolTipIcon.Info

        Else
            With ListBox1
                .Items(0) = ""
                .Items(1) = ""
                .Items(2) = ""
                .Items(3) = "          Нет соединения"
                .Items(4) = ""
                .Items(5) = ""
                .Items(6) = ""
            End With
        End If
        If outTextBuffer.Length > 0 Then
            ' A trailing CRLF in the box is removed before appending, so the new text does not
            ' open with a blank line. Any other ending is kept and the text goes after it.
            If TextBox1.TextLength > 2 Then
                TextBox1.Select(TextBox1.Text.Length - 2, 2)
                If TextBox1.SelectedText = vbCrLf Then TextBox1.SelectedText = "" Else TextBox1.Select(TextBox1.Text.Length, 0)
            Else
                TextBox1.Select(0, 0)
            End If
            ' A single Replace pass turns CRLF CRLF into one CRLF. Three CRLFs in a row still
            ' leave two.
            SyncLock outTextLock
                TextBox1.SelectedText = (vbCrLf & outTextBuffer).Replace(vbCrLf & vbCrLf, vbCrLf)
                outTextBuffer = ""
            End SyncLock
            Call DrawGraph()
        End If

    End Sub

    Public Sub DrawGraph()
        ' Drawing is skipped while minimized or when the text box has no area.
        If WindowState = FormWindowState.Minimized Or TextBox1.Height * TextBox1.Width <= 0 Then Exit Sub
        Dim bm As Bitmap = modGlobal.CreateGraph(TextBox1.Height, TextBox1.Width, 0)
        Dim g As Graphics = TextBox1.CreateGraphics
        ' Refresh repaints the text first and the graph is then drawn over it. The next repaint
        ' erases the graph, which is why Activated, GotFocus and ResizeEnd redraw it.
        TextBox1.Refresh()
        g.DrawImage(bm, 0, 0)
        g.Dispose()
        bm.Dispose()
    End Sub

    Private Sub SelectFontToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectFontToolStripMenuItem.Click
        FontDialog1.Font = TextBox1.Font
        If FontDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            TextBox1.Font = FontDialog1.Font
            Me.DrawGraph()
        End If
    End Sub


    Private Sub SelectRxColorToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectRxColorToolStripMenuItem.Click
        ColorDialog1.Color = RxColor
        ColorDialog1.ShowDialog(Me)
        ' The dialog result is ignored. On Cancel the preset colour comes back unchanged, and
        ' alpha is always set to AlphaLevel.
        RxColor = Color.FromArgb(AlphaLevel, ColorDialog1.Color.R, ColorDialog1.Color.G, ColorDialog1.Color.B)
    End Sub

    Private Sub SelectTxColorToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectTxColorToolStripMenuItem.Click
        ColorDialog1.Color = TxColor
        ColorDialog1.ShowDialog(Me)
        TxColor = Color.FromArgb(AlphaLevel, ColorDialog1.Color.R, ColorDialog1.Color.G, ColorDialog1.Color.B)
    End Sub

    Private Sub SelectLevelColorToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectLevelColorToolStripMenuItem.Click
        ColorDialog1.Color = LevelColor
        ColorDialog1.ShowDialog(Me)
        LevelColor = Color.FromArgb(AlphaLevel, ColorDialog1.Color.R, ColorDialog1.Color.G, ColorDialog1.Color.B)
    End Sub

    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click

    End Sub
    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        Select Case e.Button
            Case MouseButtons.Left
                Me.Visible = True
                Me.WindowState = FormWindowState.Normal
                Me.Show()
                Me.Activate()
            Case MouseButtons.Middle
                If Connected Then
                Else
                    NotifyIcon1.BalloonTipIcon = ToolTipIcon.None
                    NotifyIcon1.BalloonTipTitle = "Нет подключения к сети"
                    NotifyIcon1.BalloonTipText = " "
                End If
                ' When connected, the balloon shows the title and text set by the last timer tick.
                NotifyIcon1.ShowBalloonTip(1000)
            Case Else
                With NotifyIcon1.ContextMenuStrip
                    .AutoSize = False
                    .Width = ListBox1.Width
                    .Height = ListBox1.Height
                    ' On right-click, the tray menu background becomes a snapshot of ListBox1 with
                    ' the graph drawn over it.
                    Dim bm As New Bitmap(ListBox1.Width + 32, ListBox1.Height + 32)
                    Dim g As Graphics = Graphics.FromImage(bm)
                    g.Clear(Color.Black)

                    ListBox1.DrawToBitmap(bm, New Rectangle(0, 0, ListBox1.Width, ListBox1.Height))
                    Dim graph As Bitmap = CreateGraph(bm.Height, bm.Width, 0)
                    g.DrawImage(graph, 0, 0)
                    graph.Dispose()
                    g.Dispose()
                    ' The snapshot of the previous right-click is released as this one replaces it.
                    If .BackgroundImage IsNot Nothing Then .BackgroundImage.Dispose()
                    .BackgroundImage = bm
                End With
        End Select
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' Double-click hides the form to the tray, and a left click restores it.
        Me.WindowState = FormWindowState.Minimized
        Me.Visible = False
    End Sub

End Class
