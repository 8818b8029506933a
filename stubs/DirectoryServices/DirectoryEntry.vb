' Stand-in for System.DirectoryServices (DirectoryEntry, DirectorySearcher, SearchResult), whose Mono
' build returns objectSid as a String and lacks NativeGuid; it searches through Novell.Directory.Ldap.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    <Flags>
    Public Enum AuthenticationTypes
        Secure = 1
        SecureSocketsLayer = 2
    End Enum

    Public Enum SearchScope
        Base = 0
        Subtree = 2
    End Enum

    ' A path is LDAP://host[:port][/DN]; port 636 and SecureSocketsLayer mean LDAPS.
    Public Class DirectoryEntry
        Inherits ComponentModel.Component
        Public Property Path As String
        Friend ReadOnly UserName, Password As String
        Friend ReadOnly Authentication As AuthenticationTypes
        Friend ReadOnly Entry As LdapEntry

        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            Me.Path = path
            Me.UserName = username
            Me.Password = password
            Authentication = authenticationType
        End Sub

        Friend Sub New(root As DirectoryEntry, entry As LdapEntry)
            Me.New("LDAP://" & root.Host & "/" & entry.DN, root.UserName, root.Password, root.Authentication)
            Me.Entry = entry
        End Sub

        Friend ReadOnly Property Host As String
            Get
                Return Path.Substring("LDAP://".Length).Split("/"c)(0)
            End Get
        End Property

        Friend ReadOnly Property DistinguishedName As String
            Get
                Dim rest As String = Path.Substring("LDAP://".Length)
                Return If(rest.Contains("/"), rest.Substring(rest.IndexOf("/"c) + 1), "")
            End Get
        End Property

        ''' <summary>
        ''' An entry built from a path has no LdapEntry loaded, so reading its Properties throws a
        ''' NullReferenceException. System.DirectoryServices instead binds and loads the entry on
        ''' first use. Only entries that came from a search have properties here.
        ''' </summary>
        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Entry)
            End Get
        End Property

        Public ReadOnly Property NativeGuid As String
            Get
                Return CStr(Properties("entryUUID").Value)?.Replace("-", "")
            End Get
        End Property

        ' Novell's Disconnect aborts its reader thread, which now and then crashes Mono: a connection
        ' stays open and serves the next search with the same server and account.
        Private Shared ReadOnly connections As New Dictionary(Of String, LdapConnection)

        Friend Function Search(scope As SearchScope, filter As String) As SearchResultCollection
            Dim ssl As Boolean = Authentication.HasFlag(AuthenticationTypes.SecureSocketsLayer)
            Dim connection As LdapConnection = Nothing
            SyncLock connections
                Dim key As String = String.Join(vbLf, Host, UserName, Password, ssl)
                If Not connections.TryGetValue(key, connection) OrElse Not connection.Connected Then
                    Dim hostAndPort As String() = Host.Split(":"c)
                    connection = New LdapConnection() With {.SecureSocketLayer = ssl}
                    connection.Connect(hostAndPort(0), If(hostAndPort.Length > 1, CInt(hostAndPort(1)), If(ssl, 636, 389)))
                    connection.Bind(LdapConnection.Ldap_V3, UserName, Password)
                    connections(key) = connection
                End If
            End SyncLock
            Dim found As LdapSearchResults = connection.Search(DistinguishedName, scope, filter, {"*", "+"}, False)
            Dim results As New SearchResultCollection()
            While found.hasMore()
                results.Add(New SearchResult(New DirectoryEntry(Me, found.next())))
            End While
            Return results
        End Function
    End Class

    ' Attribute names are case-insensitive; objectSid comes back as Byte(), the rest as String.
    Public Class PropertyCollection
        Private ReadOnly entry As LdapEntry

        Friend Sub New(entry As LdapEntry)
            Me.entry = entry
        End Sub

        Public Function Contains(propertyName As String) As Boolean
            Return entry.getAttribute(propertyName) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                Dim values As New PropertyValueCollection()
                Dim attribute As LdapAttribute = entry.getAttribute(propertyName)
                If attribute Is Nothing Then
                    Return values
                ElseIf propertyName.Equals("objectSid", StringComparison.OrdinalIgnoreCase) Then
                    For Each value As SByte() In attribute.ByteValueArray
                        Dim bytes(value.Length - 1) As Byte
                        Buffer.BlockCopy(value, 0, bytes, 0, value.Length)
                        values.Add(bytes)
                    Next
                Else
                    values.AddRange(attribute.StringValueArray)
                End If
                Return values
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Inherits List(Of Object)

        Public ReadOnly Property Value As Object
            Get
                Return If(Count = 0, Nothing, If(Count = 1, Me(0), ToArray()))
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Inherits ComponentModel.Component
        Private ReadOnly searchRoot As DirectoryEntry
        ''' <summary>
        ''' PageSize is stored but never read, so no paged search is made, unlike the public
        ''' DirectorySearcher.
        ''' </summary>
        Public Property PageSize As Integer
        ''' <summary>
        ''' Here SearchScope starts as Base and Filter as Nothing. The public DirectorySearcher
        ''' defaults to Subtree and "(objectClass=*)". FindPrincipal sets both.
        ''' </summary>
        Public Property SearchScope As SearchScope
        Public Property Filter As String

        Public Sub New(searchRoot As DirectoryEntry)
            Me.searchRoot = searchRoot
        End Sub

        Public Function FindAll() As SearchResultCollection
            Return searchRoot.Search(SearchScope, Filter)
        End Function
    End Class

    ' Holds no handle of its own: the connection stays open (see DirectoryEntry).
    Public Class SearchResultCollection
        Inherits List(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly entry As DirectoryEntry

        Friend Sub New(entry As DirectoryEntry)
            Me.entry = entry
        End Sub

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return entry.Properties
            End Get
        End Property

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return entry
        End Function
    End Class

End Namespace
