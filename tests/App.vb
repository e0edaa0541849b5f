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

    Friend Function NewDir(ParamArray files As String()) As String
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Root, Guid.NewGuid().ToString("N"))).FullName
        For Each f In files
            File.WriteAllText(Path.Combine(dir, f), "")
        Next
        Return dir
    End Function

    ''' <summary>Registers a USB device with a port the way Windows' USB enumerator does.</summary>
    Friend Sub RegisterUsbPort(port As String, friendlyName As String)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\USB\VID_TEST&PID_" & port & "\1")
            k.SetValue("FriendlyName", friendlyName)
            k.CreateSubKey("Device Parameters").SetValue("PortName", port)
        End Using
    End Sub

    Friend Sub Start(dir As String)
        Environment.CurrentDirectory = dir
        Dim shown As New ManualResetEvent(False)
        uiThread = New Thread(
            Sub()
                ' The default instance of this thread is the one that My.Application then opens.
                Form = Global.MyHuaweiModemTerminal.My.MyProject.Forms.Form1
                AddHandler Form.Shown, Sub() shown.Set()
                Global.MyHuaweiModemTerminal.My.MyProject.Application.Run(New String() {})
            End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        Assert.True(shown.WaitOne(10000), "Form1 was not shown")
    End Sub

    Friend Sub [Stop]()
        [Do](Sub() Form.Close())
        uiThread.Join()
    End Sub

    Friend Function [Do](Of T)(f As Func(Of T)) As T
        Return Form.Invoke(f)
    End Function

    Friend Sub [Do](a As Action)
        Form.Invoke(a)
    End Sub

    Friend Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(50)
        Loop
    End Sub
End Module
