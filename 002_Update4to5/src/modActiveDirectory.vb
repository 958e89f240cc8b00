' Checks domain identity: one function takes the domain from the current Windows account name, and
' the other tests credentials by binding to that domain over LDAP and running one search.
Imports System.DirectoryServices

Module modActiveDirectory

#Region " Common Methods "

    Public Function GetDomainName() As String
        Dim strName As String
        strName = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        strName = Mid(strName, 1, InStr(strName, "\") - 1)
        Return (strName)
    End Function

    Public Function AuthenticateUser(ByVal strDomain As String, ByVal strLoginName As String, _
        ByVal strPassword As String) As Boolean
        Dim blnAuthenticated As Boolean = False
        If String.IsNullOrEmpty(strPassword) Then Return False
        Dim objDirEntry As DirectoryEntry = Nothing
        Dim sysSearcherObject As DirectorySearcher = Nothing
        Try

            objDirEntry = New DirectoryEntry("LDAP://" & strDomain, strLoginName, strPassword)
            Dim sysSearchResultColection As SearchResult

            sysSearcherObject = New DirectorySearcher(objDirEntry)
            sysSearcherObject.PageSize = 9000
            ' FindOne forces the bind with these credentials; any exception, whether from a bad
            ' password or an unreachable server, leaves the result False.
            sysSearchResultColection = sysSearcherObject.FindOne()
            blnAuthenticated = True
        Catch ex As Exception
            blnAuthenticated = False
        Finally
            If sysSearcherObject IsNot Nothing Then sysSearcherObject.Dispose()
            If objDirEntry IsNot Nothing Then objDirEntry.Dispose()
        End Try
        Return blnAuthenticated
    End Function

#End Region

End Module
