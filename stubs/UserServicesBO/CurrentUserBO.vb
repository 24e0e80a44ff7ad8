' Stand-in for the UserServicesBO sign-in service, which can't be had here. It issues session
' keys for the names Windows sign-in (here: nginx basic authentication) hands on, and knows
' them again for the life of the site's process.
Public Class CurrentUserBO

    Private Shared ReadOnly moSessions As New Dictionary(Of String, String)
    Private Shared msLastUser As String = ""

    Public Function LoginIntegratedWindowsWithName(ByVal sName As String) As String
        If String.IsNullOrEmpty(sName) Then Return ""
        Dim sKey As String = Guid.NewGuid().ToString("N")
        SyncLock moSessions
            moSessions(sKey) = sName
            msLastUser = sName
        End SyncLock
        Return sKey
    End Function

    Public Function IsSessionValid(ByVal sKey As String) As Boolean
        SyncLock moSessions
            Return sKey IsNot Nothing AndAlso moSessions.ContainsKey(sKey)
        End SyncLock
    End Function

    Public Function GetNTUser() As String
        Return msLastUser
    End Function

End Class
