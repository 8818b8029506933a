Namespace Passwordstate

    Public Class Common

        ' Where the session holds no signed-in user yet, it takes the name that the web server signed in.
        Public Shared Sub QuerySessionStatus(ByVal PagePath As String)
            ' Once UserID is set, even to an empty name from an anonymous request, later calls
            ' leave it alone, so the first request of a session fixes the user for the rest of it.
            If HttpContext.Current.Session("UserID") Is Nothing Then
                HttpContext.Current.Session("UserID") = HttpContext.Current.Request.ServerVariables("REMOTE_USER")
            End If
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<link href=""/styles/site.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

        Public Shared Function QueryValueExistsInDataTable(ByVal dt As DataTable, ByVal ColumnName As String, ByVal Value As String) As Boolean
            ' Each cell is compared through ToString, so DBNull cells read as "" and match an
            ' empty Value. A column name the table lacks throws.
            Return dt.Rows.Cast(Of DataRow)().Any(Function(dr) dr(ColumnName).ToString() = Value)
        End Function

        ' Runs the SQL against the program's database, its values as the parameters @p0, @p1, ...
        Friend Shared Function QueryDatabase(ByVal sqlString As String, ByVal ParamArray Values() As Object) As DataTable
            ' If the config has no such connection string, settings is Nothing and the next line
            ' throws. The provider named there must be registered with DbProviderFactories.
            Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString")
            Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory(settings.ProviderName)
            Dim dt As DataTable = New DataTable()
            Using connection As System.Data.Common.DbConnection = factory.CreateConnection()
                connection.ConnectionString = settings.ConnectionString
                Dim adapter As System.Data.Common.DbDataAdapter = factory.CreateDataAdapter()
                adapter.SelectCommand = connection.CreateCommand()
                adapter.SelectCommand.CommandText = sqlString
                ' Value i becomes parameter @pi, so the SQL must use @p0, @p1, ... in the same
                ' order as the arguments. For example, ("... UserID = @p0 AND Role = @p1", id,
                ' role) binds id to @p0.
                For i As Integer = 0 To Values.Length - 1
                    Dim parameter As System.Data.Common.DbParameter = adapter.SelectCommand.CreateParameter()
                    parameter.ParameterName = "@p" & i
                    parameter.Value = Values(i)
                    adapter.SelectCommand.Parameters.Add(parameter)
                Next
                ' Fill opens and closes the connection itself, which is why nothing opens it
                ' above. Fill also runs statements that return no rows, such as the INSERT in
                ' User.AddNewADUser, and then leaves the table empty.
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

    End Class

End Namespace
