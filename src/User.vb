Namespace Passwordstate

    Public Class User

        Public Shared Function QueryNumberOfUsers() As Integer
            ' COUNT(*) always returns exactly one row, so Rows(0) exists. CInt converts whatever
            ' numeric type the provider returns.
            Return CInt(Common.QueryDatabase("SELECT COUNT(*) AS NumberOfUsers FROM [Users]").Rows(0)("NumberOfUsers"))
        End Function

        Public Shared Sub AddNewADUser(ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String, ByVal EmailAddress As String, ByVal Argument5 As String, ByVal Enabled As String, ByVal Department As String, ByVal Office As String, ByVal SiteID As String)
            ' The values bind in order to @p0 through @p7. Reordering either the column list or
            ' the arguments shifts every later value into the wrong column.
            Common.QueryDatabase("INSERT INTO [Users] (UserID, FirstName, Surname, EmailAddress, Enabled, Department, Office, SiteID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", UserID, FirstName, Surname, EmailAddress, Enabled, Department, Office, SiteID)
        End Sub

    End Class

End Namespace
