Namespace Passwordstate

    Public Class License

        ' The number of user licences recorded in the database; 0 or -1 mean unlimited.
        Public Shared Function QueryNumberOfLicenses() As Integer
            Return CInt(Common.QueryDatabase("SELECT UserLicenses FROM [Licenses]").Rows(0)("UserLicenses"))
        End Function

    End Class

End Namespace
