Public Class StartTests
    <Fact>
    Public Sub ListsPortsInNumericOrderAndPreselectsTheModem()
        Dim modem As String = "Mobile Connect - 3G PC UI Interface (COM9)"
        RegisterUsbPort("COM9", modem)
        App.Start(NewDir("COM10", "COM3", "COM9"))
        Try
            Assert.Equal("Huawei Modem Terminal", App.Do(Function() Form.Text))
            ' String order would give COM10, COM3, COM9, so the expected COM3, COM9, COM10 checks
            ' numeric sorting; only the registered COM9 gets its description after the tab.
            Assert.Equal({"COM3" & vbTab, "COM9" & vbTab & " (" & modem & ")", "COM10" & vbTab}, App.Do(Function() Form.ComboBox1.Items.Cast(Of String).ToArray()))
            Assert.Equal("COM9" & vbTab & " (" & modem & ")", App.Do(Function() Form.ComboBox1.Text))
        Finally
            ' Stopping in Finally shuts the app down even when an assertion fails.
            App.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LoadsWithAnEmptyListWhenThereAreNoPorts()
        App.Start(NewDir())
        Try
            Assert.Equal(0, App.Do(Function() Form.ComboBox1.Items.Count))
        Finally
            App.Stop()
        End Try
    End Sub
End Class
