Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

' Opens the started site's page as a signed-in browser would: it keeps the session cookie and posts
' the page's own form back, with the fields that the user changed.
Public Class Browser
    ''' <summary>
    ''' Shared by every request from this Browser, so the ASP.NET session cookie, and with it the
    ''' server's session state, carries from one request to the next.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer()
    Private ReadOnly credentials As String
    Public Html As String = ""
    Public Location As String = ""

    Public Sub New(Optional userName As String = "secadmin", Optional password As String = "Admin-2026")
        ' Encodes "user:password" once here. Send then puts it in a Basic Authorization header on
        ' every request.
        credentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(userName & ":" & password))
    End Sub

    Public Function Open() As Browser
        Return Send(Nothing)
    End Function

    ' changes: name, value, name, value, ...; a clicked button comes as its own field.
    Public Function PostBack(eventTarget As String, ParamArray changes() As String) As Browser
        Dim fields As NameValueCollection = FormFields()
        ' __EVENTTARGET goes in first, so it is handled like any other change. PostBack("",
        ' "SearchTextBox", "smith") posts an empty target plus the text. An odd number of changes
        ' throws when changes(i + 1) is read.
        changes = {"__EVENTTARGET", eventTarget}.Concat(changes).ToArray()
        For i As Integer = 0 To changes.Length - 1 Step 2
            ' Removing first makes a change replace every value the form had under that name,
            ' rather than adding one more value to it.
            fields.Remove(changes(i))
            fields.Add(changes(i), changes(i + 1))
        Next
        Return Send(String.Join("&", From name In fields.AllKeys From value In fields.GetValues(name) Select Uri.EscapeDataString(name) & "=" & Uri.EscapeDataString(value)))
    End Function

    Private Function Send(body As String) As Browser
        Dim request As HttpWebRequest = WebRequest.Create("http://127.0.0.1:8080/importad.aspx")
        request.CookieContainer = cookies
        ' Redirects are not followed, so Response.Redirect shows up in Location, which the tests
        ' assert on. Html then holds the redirect's body and no form.
        request.AllowAutoRedirect = False
        request.Headers("Authorization") = "Basic " & credentials
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(body)
            End Using
        End If
        Using response As HttpWebResponse = request.GetResponse()
            Location = If(response.Headers("Location"), "")
            Html = New StreamReader(response.GetResponseStream()).ReadToEnd()
        End Using
        Return Me
    End Function

    Private Function FormFields() As NameValueCollection
        Dim fields As New NameValueCollection()
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim type As String = Attribute(input.Value, "type")
            ' Image and submit buttons count only when the caller posts them as changes, and a
            ' radio button counts only when checked. Every other input, hidden fields included, is
            ' posted with its current value.
            If type = "image" OrElse type = "submit" OrElse (type = "radio" AndAlso Not input.Value.Contains("checked")) Then Continue For
            fields.Add(Attribute(input.Value, "name"), Attribute(input.Value, "value"))
        Next
        For Each list As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' The pattern expects name as the first attribute of the select and the option's value
            ' before selected, the order in which ItemListControl renders them. The list's hidden
            ' input is already collected above with value "", so ASP.NET joins the two as ",2",
            ' and LoadPostData strips the comma.
            For Each selected As Match In Regex.Matches(list.Groups(2).Value, "<option value=""(\d+)""[^>]*selected")
                fields.Add(list.Groups(1).Value, selected.Groups(1).Value)
            Next
        Next
        Return fields
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        ' The name must follow a space and be in double quotes. An attribute that is missing gives
        ' "".
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' The texts of a list's options.
    Public Function Items(listName As String) As String()
        ' A list that is not on the page gives "" here, and so an empty array.
        Dim options As String = Regex.Match(Html, "<select name=""" & listName & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(options, "<option[^>]*>(.*?)</option>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(item) WebUtility.HtmlDecode(item.Groups(1).Value.Trim())).ToArray()
    End Function

    ' Runs SQL on the site's database with the sqlite3 command and returns what it prints.
    Public Shared Function Sql(query As String) As String
        ' The path is two folders up from the test binaries, into the site's src/App_Data.
        Dim database As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../src/App_Data/app.db")
        ' The query sits inside double quotes on the command line, so the tests' SQL uses only
        ' single-quoted strings.
        Dim start As New ProcessStartInfo("sqlite3", """" & database & """ """ & query & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using sqlite As Process = Process.Start(start)
            ' The output is read to its end before WaitForExit, so a large result cannot fill the
            ' pipe and stall sqlite3. In its default mode sqlite3 prints one line per row, with
            ' columns joined by "|", which the asserts below compare against.
            Dim output As String = sqlite.StandardOutput.ReadToEnd()
            sqlite.WaitForExit()
            Return output.Trim()
        End Using
    End Function
End Class
