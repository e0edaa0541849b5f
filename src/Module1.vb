' Wraps rasapi32.dll calls for listing active connections, reading a connection's statistics,
' listing phonebook entry names and looking up error text. Each native structure is mirrored by a
' sequential structure whose first field is set to its own Marshal.SizeOf before the call.
' Connections and statistics pass through unmanaged buffers that are copied back with
' PtrToStructure. Entry names use a marshalled array that is regrown and retried when the API
' reports more entries than fit.
Imports System.Runtime.InteropServices

Module Module1
    ''' <summary>
    ''' The caller preallocates the string and passes its length as cBufSize; VBByRefStr lets the
    ''' API write into it in place.
    ''' </summary>
    Declare Function RasGetErrorString Lib "rasapi32.dll" Alias "RasGetErrorStringA" (ByVal uErrorValue As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszErrorString As String, ByVal cBufSize As Integer) As Integer
    Declare Auto Function RasEnumConnections Lib "rasapi32.dll" (ByVal lpRasCon As System.IntPtr, ByRef lpcb As Integer, ByRef lpcConnections As Integer) As Integer
    Declare Function RasGetConnectionStatistics Lib "rasapi32" Alias "RasGetConnectionStatistics" (ByVal hRasConn As IntPtr, ByVal lpStatistics As IntPtr) As Integer
    ''' <summary>
    ''' The array is marshalled both ways, so the first Size field reaches the API and the filled
    ''' entries come back. Unicode is what Auto resolves to on NT-based Windows; Mono can't marshal
    ''' ByRef strings with Auto.
    ''' </summary>
    Public Declare Unicode Function RasEnumEntries Lib "rasapi32.dll" (ByRef Reserved As String, ByRef Phonebook As String, <Out(), [In]()> _
ByVal RasEntryNames As RASENTRYNAME(), ByRef CountOfBytes As Integer, ByRef CountOfEntries As Integer) As Integer

    Public Const RAS_MaxEntryName = 256
    Public Const RAS_MaxDeviceType = 16
    Public Const RAS_MaxDeviceName = 128
    Public Const RAS_MaxEntryName7 = 257
    Public Const MAX_PATH = 260

    Public Function Ras_EnumConnections() As RASCONN()
        Dim bufptr As System.IntPtr
        Dim size As Integer
        Dim cActive As Integer
        Dim i As Integer
        Dim ret As Integer
        Dim t As System.Type = GetType(RASCONN)
        ' One RASCONN's marshalled size serves three purposes: the first buffer's size, the first
        ' entry's dwSize and the stride between entries. With three connections the retry buffer
        ' holds three blocks, and entry 2 starts two blocks in.
        Dim rasOneSize As Integer = Marshal.SizeOf(GetType(RASCONN))
        size = rasOneSize
        bufptr = Marshal.AllocHGlobal(rasOneSize)
        Marshal.WriteInt32(bufptr, rasOneSize)

        ret = RasEnumConnections(bufptr, size, cActive)

        If ret = 603 Then       ' buffer is too small
            Marshal.FreeHGlobal(bufptr)
            bufptr = Marshal.AllocHGlobal(rasOneSize * cActive)
            Marshal.WriteInt32(bufptr, rasOneSize)
            ret = RasEnumConnections(bufptr, size, cActive)
        End If

        If ret = 0 Then
            ' No active connections gives cActive 0 and an empty array; Nothing comes back only
            ' when the call fails.
            Dim ras_eset(cActive - 1) As RASCONN
            For i = 0 To cActive - 1
                Dim lpItem As System.IntPtr = New System.IntPtr((bufptr.ToInt64 + (rasOneSize * i)))
                ras_eset(i) = DirectCast(Marshal.PtrToStructure(lpItem, t), RASCONN)
            Next
            Marshal.FreeHGlobal(bufptr)
            Return ras_eset
        Else
            Marshal.FreeHGlobal(bufptr)
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Takes only the handle, so the two-argument call inside resolves to the Declare of the same
    ''' name. On failure the function ends without Return, so callers get a RAS_STATS with every
    ''' field zero.
    ''' </summary>
    Public Function RasGetConnectionStatistics(ByVal hRasCon As IntPtr) As RAS_STATS
        Dim ret As Integer = 0
        Dim lpStatistics As IntPtr = Nothing
        Dim StatSize As Integer
        Dim Stats As New RAS_STATS
        StatSize = Marshal.SizeOf(Stats)
        lpStatistics = Marshal.AllocHGlobal(StatSize)
        Marshal.WriteInt32(lpStatistics, StatSize)
        ret = RasGetConnectionStatistics(hRasCon, lpStatistics)
        Stats = DirectCast(Marshal.PtrToStructure(lpStatistics, GetType(RAS_STATS)), RAS_STATS)

        If ret = 0 Then
            Marshal.FreeHGlobal(lpStatistics)
            Return Stats
        Else
            Marshal.FreeHGlobal(lpStatistics)
        End If
    End Function

    ''' <summary>
    ''' Marshal.SizeOf of this Pack 4 layout is written into dwSize and also used as the entry
    ''' stride, so changing a field changes both.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, _
      CharSet:=CharSet.Auto, Pack:=4)> _
  Public Structure RASCONN
        Public dwSize As Integer
        Public hRasCon As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, _
        SizeConst:=(RAS_MaxEntryName7))> _
                         Public szEntryname As String
        <MarshalAs(UnmanagedType.ByValTStr, _
        SizeConst:=(RAS_MaxDeviceType + 1))> _
    Public szDeviceType As String
        <MarshalAs(UnmanagedType.ByValTStr, _
        SizeConst:=(RAS_MaxDeviceName + 1))> _
    Public szDeviceName As String
    End Structure

    ''' <summary>
    ''' Unicode here matches the Unicode RasEnumEntries declaration; a mismatch would change both
    ''' the element size and the string encoding.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure RASENTRYNAME
        Public Size As Integer
        <MarshalAs(UnmanagedType.ByValTStr, _
               SizeConst:=(RAS_MaxEntryName) + 1)> _
               Public EntryName As String
        Public Flags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, _
               SizeConst:=(MAX_PATH) + 1)> _
               Public PhonebookPath As String
    End Structure

    Public Function GetRasEntries() As String()
        Return GetRasEntries(Nothing)
    End Function

    Public Function GetRasEntries(ByVal Phonebook As String) As String()
        Dim entries As RASENTRYNAME() = GetRasEntries(Phonebook, 1)
        If entries.Length = 0 Then
            Return Nothing
        End If
        Dim names(entries.Length - 1) As String
        For i As Integer = 0 To entries.Length - 1
            names(i) = entries(i).EntryName
        Next
        Return names
    End Function

    ''' <summary>
    ''' Starts from the count given, which is 1 from the caller. When the API reports more entries,
    ''' it calls itself with that number: with 3 entries the count turns from 1 to 3 and the retry
    ''' allocates 3 elements. Fewer entries than slots shrink the array, down to empty for 0, which
    ''' the public overload turns into Nothing. Only the count is read, not the return code.
    ''' </summary>
    Private Function GetRasEntries(ByVal phonebook As String, ByVal count As Integer) As RASENTRYNAME()
        Dim bytes As Integer
        Dim numberOfEntries As Integer
        Dim RASENTRYNAMEsize As Integer
        RASENTRYNAMEsize = Marshal.SizeOf(GetType(RASENTRYNAME))
        numberOfEntries = count
        Dim RasEntNames(numberOfEntries - 1) As RASENTRYNAME

        RasEntNames(0).Size = RASENTRYNAMEsize

        bytes = RASENTRYNAMEsize * numberOfEntries
        RasEnumEntries(Nothing, phonebook, RasEntNames, bytes, numberOfEntries)

        If numberOfEntries > count Then
            Return GetRasEntries(phonebook, numberOfEntries)
        End If
        If numberOfEntries >= 0 AndAlso numberOfEntries < count Then
            ReDim Preserve RasEntNames(numberOfEntries - 1)
        End If
        Return RasEntNames
    End Function

    ''' <summary>
    ''' Fifteen Integer fields, so the dwSize written before the call is 60.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
Structure RAS_STATS
        Public dwSize As Integer
        Public dwBytesXmited As Integer
        Public dwBytesRcved As Integer
        Public dwFramesXmited As Integer
        Public dwFramesRcved As Integer
        Public dwCrcErr As Integer
        Public dwTimeoutErr As Integer
        Public dwAlignmentErr As Integer
        Public dwHardwareOverrunErr As Integer
        Public dwFramingErr As Integer
        Public dwBufferOverrunErr As Integer
        Public dwCompressionRatioIn As Integer
        Public dwCompressionRatioOut As Integer
        Public dwBps As Integer
        Public dwConnectDuration As Integer
    End Structure


End Module
