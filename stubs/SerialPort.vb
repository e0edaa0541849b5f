' Stand-in for System.IO.Ports.SerialPort, the modem's serial device, which Mono can't drive here
' (DiscardNull throws, Open fails on a pseudo-terminal, port names are /dev paths). Compiled into
' the program off Windows, it is taken instead of Mono's class. A port is a COMn entry in the
' working directory, such as the pseudo-terminal link that socat makes; it is read and written
' through libc, and its events are raised on the thread that opened it.
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Inherits ComponentModel.Component

        Private Structure PollFd
            Public fd As Integer
            Public events As Short
            Public revents As Short
        End Structure
        Private Declare Function sys_open Lib "libc" Alias "open" (ByVal path As String, ByVal flags As Integer) As Integer
        Private Declare Function sys_close Lib "libc" Alias "close" (ByVal fd As Integer) As Integer
        Private Declare Function sys_read Lib "libc" Alias "read" (ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
        Private Declare Function sys_write Lib "libc" Alias "write" (ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
        Private Declare Function sys_poll Lib "libc" Alias "poll" (ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
        Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, POLLIN As Short = 1

        Private fd As Integer = -1
        Private closing As Boolean
        Private reader As Thread
        Private context As SynchronizationContext
        Private ReadOnly received As New Text.StringBuilder

        ''' <summary>
        ''' BaudRate is only stored in this stub and never applied to the line, whereas .NET sets
        ''' the device's speed from it.
        ''' </summary>
        Public Property BaudRate As Integer = 9600
        Public Property DiscardNull As Boolean
        Public Property PortName As String = "COM1"

        Public Event DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Public Event PinChanged(ByVal sender As Object, ByVal e As SerialPinChangedEventArgs)

        Public Sub New(ByVal container As ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Shared Function GetPortNames() As String()
            Dim names As String() = Array.ConvertAll(Directory.GetFileSystemEntries(".", "COM*"), AddressOf Path.GetFileName)
            Return Array.FindAll(names, Function(n) Text.RegularExpressions.Regex.IsMatch(n, "^COM\d+$"))
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return fd >= 0
            End Get
        End Property

        ''' <summary>
        ''' Opening a port that is already open just opens it again and starts another reader here,
        ''' where .NET throws InvalidOperationException.
        ''' </summary>
        Public Sub Open()
            fd = sys_open(PortName, O_RDWR Or O_NOCTTY)
            If fd < 0 Then Throw New IOException("The port '" & PortName & "' does not exist.")
            closing = False
            context = SynchronizationContext.Current
            reader = New Thread(AddressOf ReadLoop) With {.IsBackground = True}
            reader.Start()
        End Sub

        Public Sub Close()
            If Not IsOpen Then Exit Sub
            closing = True
            reader.Join()
            sys_close(fd)
            fd = -1
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Close()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' On a closed port this stub returns whatever is still buffered, where .NET throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Function ReadExisting() As String
            SyncLock received
                ReadExisting = received.ToString()
                received.Clear()
            End SyncLock
        End Function

        ''' <summary>
        ''' On a closed port the write goes to descriptor -1 and fails with IOException, where .NET
        ''' throws InvalidOperationException.
        ''' </summary>
        Public Sub WriteLine(ByVal line As String)
            Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(line & vbLf)
            If sys_write(fd, bytes, New IntPtr(bytes.Length)).ToInt32() < 0 Then Throw New IOException("Writing to " & PortName & " failed.")
        End Sub

        Private Sub ReadLoop()
            Dim buf(4095) As Byte
            Dim p As New PollFd With {.fd = fd, .events = POLLIN}
            Do Until closing
                If sys_poll(p, 1, 100) <= 0 Then Continue Do
                Dim n As Integer = sys_read(fd, buf, New IntPtr(buf.Length)).ToInt32()
                If n <= 0 Then
                    ' The other end has gone away: a modem that vanishes drops CTS.
                    Raise(Sub() RaiseEvent PinChanged(Me, New SerialPinChangedEventArgs(SerialPinChange.CtsChanged)))
                    Exit Do
                End If
                Dim s As String = Text.Encoding.ASCII.GetString(buf, 0, n)
                If DiscardNull Then s = s.Replace(ChrW(0), "")
                SyncLock received
                    received.Append(s)
                End SyncLock
                Raise(Sub() RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs()))
            Loop
        End Sub

        Private Sub Raise(ByVal handler As Action)
            If context Is Nothing Then handler() Else context.Post(Sub(state) handler(), Nothing)
        End Sub
    End Class

    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class SerialPinChangedEventArgs
        Inherits EventArgs
        Public Sub New(ByVal eventType As SerialPinChange)
            Me.EventType = eventType
        End Sub
        Public ReadOnly Property EventType As SerialPinChange
    End Class
End Namespace
