Namespace Passwordstate

    Public Class SecurityAdmin

        ' Whether the signed-in user holds that security administrator role.
        Public Shared Function QueryIfSecurityAdminRole(ByVal Role As String) As Boolean
            Return Common.QueryDatabase("SELECT * FROM [SecurityAdministrators] WHERE UserID = @p0 AND Role = @p1", HttpContext.Current.Session("UserID"), Role).Rows.Count > 0
        End Function

    End Class

End Namespace
