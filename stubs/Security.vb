' Stand-in for the SDK's sign-in and permission checks (DataPLAN_SDK.Rules.Security.Common).
' The signed-in user holds only the rights that the host grants.
Namespace Global.DataPLAN_SDK.Rules.Security

    Public Module Common
        Public Enum PermitionType
            CanRead
            CanWrite
        End Enum

        Private ReadOnly Granted As New HashSet(Of String)

        Public Sub Grant(ByVal EntityName As String, ByVal Permition As PermitionType)
            Granted.Add(EntityName & ":" & Permition)
        End Sub

        Public Sub Revoke(ByVal EntityName As String, ByVal Permition As PermitionType)
            Granted.Remove(EntityName & ":" & Permition)
        End Sub

        ''' <summary>Throws unless the signed-in user was granted the permission.</summary>
        Public Sub HavePermission(ByVal EntityName As String, ByVal Permition As PermitionType)
            If Not Granted.Contains(EntityName & ":" & Permition) Then _
                Throw New UnauthorizedAccessException("Permesso " & Permition.ToString & " negato su " & EntityName & ".")
        End Sub
    End Module

End Namespace
