' Makes up for Mono's NotifyIcon: its (IContainer) constructor does not add the icon to the form's
' components, so Form1's Dispose never disposes it as .NET does, and at shutdown its finalizer hangs
' or throws while taking it off the tray. Compiled into the program only when it is not built on
' Windows.
Partial Class Form1
    Private Sub DisposeNotifyIcon(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        NotifyIcon1.Dispose()
    End Sub
End Class
