' Stand-in for one member of the VB runtime: Mono's Strings.Join returns Nothing for an empty
' array where .NET returns "". Form1.SetupComPortList calls Join unqualified, so this module of
' the root namespace is found before the imported Microsoft.VisualBasic.Strings.
Module VBRuntimeStandIn
    Public Function Join(ByVal SourceArray() As String, Optional ByVal Delimiter As String = " ") As String
        If SourceArray.Length = 0 Then Return ""
        Return Strings.Join(SourceArray, Delimiter)
    End Function
End Module
