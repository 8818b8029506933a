Namespace Passwordstate

    Public Class ActiveDirectory

        ''' <summary>
        ''' Returns every row of ADDomains, in whatever order the database gives them.
        ''' </summary>
        Public Shared Function QueryADDomains(ByVal Argument1 As String, ByVal Argument2 As String, ByVal Argument3 As String) As DataTable
            Return Common.QueryDatabase("SELECT * FROM [ADDomains]")
        End Function

        ''' <summary>
        ''' Puts the longest FQDN first, so "eu.corp.local" (13 characters) comes before
        ''' "corp.local" (10), and a caller that scans in order meets the more specific domain
        ''' first.
        ''' </summary>
        Public Shared Function QueryAllDomainsSortedByFQDNLength() As DataTable
            Return Common.QueryDatabase("SELECT * FROM [ADDomains] ORDER BY LENGTH(FQDN) DESC")
        End Function

        ' The DN's DC= parts joined by dots: "CN=x,DC=corp,DC=local" gives "corp.local".
        Public Shared Function GetDomainFQDN(ByVal DistinguishedName As String) As String
            ' Each comma-separated part is trimmed, so "CN=x, DC=corp" also works. The DC= prefix
            ' is matched in any case, but the values keep their case. A DN with no DC= part gives
            ' "".
            Return String.Join(".", DistinguishedName.Split(","c).Select(Function(part) part.Trim()).Where(Function(part) part.StartsWith("DC=", StringComparison.OrdinalIgnoreCase)).Select(Function(part) part.Substring(3)))
        End Function

        ' "netbios\sam" in lower case for the first of the domains whose FQDN the DN's domain is, else "".
        Public Shared Function GetUsersDomainNetBIOSFromDistinguishedName(ByVal dtDomains As DataTable, ByVal SamAccountName As String, ByVal DistinguishedName As String, ByVal UserName As String, ByVal Password As String) As String
            Dim FQDN As String = GetDomainFQDN(DistinguishedName)
            For Each dr As DataRow In dtDomains.Rows
                ' The match must be exact, so a DN in "eu.corp.local" does not match a
                ' "corp.local" row. Case is ignored, so "DC=Corp,DC=Local" matches "corp.local".
                If String.Equals(dr("FQDN").ToString(), FQDN, StringComparison.OrdinalIgnoreCase) Then
                    ' Both the NetBIOS name and the account are lower-cased: "CORP" and "ALee"
                    ' give "corp\alee".
                    Return LCase(dr("ADDomainNetBIOS") & "\" & SamAccountName)
                End If
            Next
            Return ""
        End Function

    End Class

End Namespace
