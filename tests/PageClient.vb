''' <summary>
''' Opens the started report page and posts its form back as a browser would: hidden fields, ticked
''' boxes and radios, and each list's selected option, with the test's own fields on top.
''' </summary>
Public Class PageClient
    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("POS_URL"), "http://127.0.0.1:8080/Report_ProductDetailInFlexible.aspx")
    Private ReadOnly http As New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.CookieContainer = New Net.CookieContainer})
    Public Html As String
    Public Response As Net.Http.HttpResponseMessage

    Public Function Open() As String
        Return Send(http.GetAsync(Url))
    End Function

    ''' <summary>Posts the form; a field given Nothing is left out, as an unticked box is.</summary>
    Public Function Post(ByVal fields As Dictionary(Of String, String), Optional ByVal query As String = "") As String
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim type As String = Attr(m.Value, "type"), name As String = Attr(m.Value, "name")
            If type = "hidden" OrElse (type = "radio" OrElse type = "checkbox") AndAlso m.Value.Contains("checked") Then
                form(name) = If(Attr(m.Value, "value"), "on")
            End If
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim selected As Match = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            If selected.Success Then form(m.Groups(1).Value) = selected.Groups(1).Value
        Next
        For Each field In fields
            form(field.Key) = field.Value
        Next
        Dim content As New Net.Http.FormUrlEncodedContent(form.Where(Function(f) f.Value IsNot Nothing))
        Return Send(http.PostAsync(Url & query, content))
    End Function

    ''' <summary>The inner HTML of the element with that ID.</summary>
    Public Function Part(ByVal id As String) As String
        Return Regex.Match(Html, "<(\w+)[^>]* id=""" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline).Groups(2).Value
    End Function

    Private Function Send(ByVal request As Threading.Tasks.Task(Of Net.Http.HttpResponseMessage)) As String
        Response = request.Result
        Html = Response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, " " & name & "=""([^""]*)""")
        Return If(m.Success, Net.WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>Runs SQL on the page's database through the mysql client.</summary>
    Public Shared Sub Sql(ByVal statements As String)
        Dim info As New Diagnostics.ProcessStartInfo("mysql", "-uroot pos") With {.RedirectStandardInput = True}
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            p.StandardInput.Write(statements)
            p.StandardInput.Close()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("mysql failed: " & statements)
        End Using
    End Sub
End Class
