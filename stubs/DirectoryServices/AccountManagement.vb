' Stand-in for System.DirectoryServices.AccountManagement, which Mono lacks: principals are looked up
' through the DirectoryEntry stand-in beside it.
Imports System.Security.Principal

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Domain = 1
    End Enum

    <Flags>
    Public Enum ContextOptions
        Negotiate = 1
        SecureSocketLayer = 2
    End Enum

    Public Enum IdentityType
        DistinguishedName = 3
    End Enum

    Public Class PrincipalContext
        Implements IDisposable
        Private ReadOnly root As DirectoryEntry

        Public Sub New(contextType As ContextType, name As String, userName As String, password As String)
            Me.New(contextType, name, Nothing, ContextOptions.Negotiate, userName, password)
        End Sub

        Public Sub New(contextType As ContextType, name As String, container As String, options As ContextOptions, userName As String, password As String)
            root = New DirectoryEntry("LDAP://" & name & "/" & container, userName, password, If(options.HasFlag(ContextOptions.SecureSocketLayer), AuthenticationTypes.SecureSocketsLayer, AuthenticationTypes.Secure))
        End Sub

        ' The first entry under dn (Nothing: the container) that the filter finds, as a group or user.
        Friend Function FindPrincipal(dn As String, scope As SearchScope, filter As String) As Principal
            Dim base As New DirectoryEntry("LDAP://" & root.Host & "/" & If(dn, root.DistinguishedName), root.UserName, root.Password, root.Authentication)
            Dim result As SearchResult = New DirectorySearcher(base) With {.SearchScope = scope, .Filter = filter}.FindAll().FirstOrDefault()
            If result Is Nothing Then Return Nothing
            Dim found As Principal = If(CStr(result.Properties("structuralObjectClass").Value) = "group", New GroupPrincipal(), New UserPrincipal())
            found.Load(Me, result.GetDirectoryEntry())
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            root.Dispose()
        End Sub
    End Class

    Public Class Principal
        Implements IDisposable
        Public Context As PrincipalContext
        Public Name, DistinguishedName, StructuralObjectClass As String
        Public Sid As SecurityIdentifier
        Protected Entry As DirectoryEntry

        Friend Overridable Sub Load(context As PrincipalContext, entry As DirectoryEntry)
            Me.Context = context
            Me.Entry = entry
            Name = entry.Properties("name").Value
            DistinguishedName = entry.DistinguishedName
            StructuralObjectClass = entry.Properties("structuralObjectClass").Value
            Sid = New SecurityIdentifier(DirectCast(entry.Properties("objectSid")(0), Byte()), 0)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Entry.Dispose()
        End Sub
    End Class

    Public Class GroupPrincipal
        Inherits Principal

        ' Finds the group by its SID string (S-1-5-…), matched byte for byte.
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As GroupPrincipal
            ' Parsing identityValue as a SID throws for any other form, such as a name or a
            ' distinguished name, whereas the public GroupPrincipal.FindByIdentity accepts any of
            ' those forms.
            Dim sid As New SecurityIdentifier(identityValue)
            Dim bytes(sid.BinaryLength - 1) As Byte
            sid.GetBinaryForm(bytes, 0)
            Return TryCast(context.FindPrincipal(Nothing, SearchScope.Subtree, "(objectSid=" & String.Concat(bytes.Select(Function(b) "\" & b.ToString("x2"))) & ")"), GroupPrincipal)
        End Function

        Public Function GetMembers() As List(Of Principal)
            Return Entry.Properties("member").Select(Function(dn) Context.FindPrincipal(dn, SearchScope.Base, "(objectClass=*)")).ToList()
        End Function
    End Class

    Public Class UserPrincipal
        Inherits Principal

        ''' <summary>
        ''' identityType is ignored and identityValue is always read as a distinguished name,
        ''' whereas the public UserPrincipal.FindByIdentity matches the value by the identity type
        ''' it is given.
        ''' </summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Return TryCast(context.FindPrincipal(identityValue, SearchScope.Base, "(objectClass=*)"), UserPrincipal)
        End Function

        Public DisplayName, GivenName, Surname, EmailAddress, SamAccountName As String
        Public Enabled As Boolean?

        Friend Overrides Sub Load(context As PrincipalContext, entry As DirectoryEntry)
            MyBase.Load(context, entry)
            DisplayName = entry.Properties("displayName").Value
            GivenName = entry.Properties("givenName").Value
            Surname = entry.Properties("sn").Value
            EmailAddress = entry.Properties("mail").Value
            SamAccountName = entry.Properties("sAMAccountName").Value
            ' False when userAccountControl holds the disabled bit (2).
            Enabled = (CInt(entry.Properties("userAccountControl").Value) And 2) = 0
        End Sub
    End Class

End Namespace
