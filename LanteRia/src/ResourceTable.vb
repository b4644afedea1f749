' The obfuscated string tables of the code. Their contents are hidden and are not restored here:
' every member returns an empty string and decodes nothing, so that the code compiles.

Partial Public Class BravaVio
    Friend Shared Function GetString(ByVal index As Integer) As String
        Return ""
    End Function
End Class

Namespace ResourceTable
    Friend NotInheritable Class StringTable
        Friend Shared Function GetString(ByVal index As Integer) As String
            Return ""
        End Function
    End Class
End Namespace
