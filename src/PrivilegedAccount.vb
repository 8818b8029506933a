Namespace Passwordstate

    Public Class PrivilegedAccount

        Public Shared Function QueryPrivilegedAccount(ByVal PrivilegedAccountID As String, ByVal Argument2 As String, ByVal Argument3 As Boolean) As DataTable
            ' The ID is bound as @p0. An unknown ID gives an empty table rather than an error.
            Return Common.QueryDatabase("SELECT * FROM [PrivilegedAccounts] WHERE PrivilegedAccountID = @p0", PrivilegedAccountID)
        End Function

    End Class

End Namespace
