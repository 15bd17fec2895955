Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A browser's part in the tests: one session (cookies), GETs, and postbacks that send the form's
''' fields as the page rendered them, with the changes a user makes.
''' </summary>
Public Class WebClient
    Public Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("HTTP_PORT"), "8080")
    Public Shared ReadOnly Roc As Integer = Today.Year - 1911
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Url As String
    Public Html As String
    Public ContentType As String

    ''' <summary>Opens a path under the site (redirects followed) and returns its HTML.</summary>
    Public Function Open(ByVal path As String) As String
        Return Keep(client.GetAsync(New Uri(New Uri(If(Url, Site)), path)).Result)
    End Function

    ''' <summary>
    ''' Posts the page's form back to its own URL: its inputs and selected options, changed by
    ''' fields, plus the clicked button or the __EVENTTARGET in fields.
    ''' </summary>
    Public Function PostBack(ByVal fields As Dictionary(Of String, String), Optional ByVal button As String = Nothing) As String
        Dim form As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            If Attr(tag.Value, "type") <> "submit" AndAlso Attr(tag.Value, "name") IsNot Nothing Then form(Attr(tag.Value, "name")) = If(Attr(tag.Value, "value"), "")
        Next
        For Each sel As Match In Regex.Matches(Html, "<select\b[^>]*>.*?</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(sel.Value, "<option\b[^>]*>").Cast(Of Match).Select(Function(o) o.Value).ToList()
            form(Attr(sel.Value, "name")) = Attr(If(options.FirstOrDefault(Function(o) o.Contains("selected")), options.FirstOrDefault()), "value")
        Next
        If button IsNot Nothing Then form(button) = Attr(Input(Html, button), "value")
        For Each field In fields
            form(field.Key) = field.Value
        Next
        Dim action As String = Attr(Regex.Match(Html, "<form\b[^>]*>").Value, "action")
        Return Keep(client.PostAsync(New Uri(New Uri(Url), action), New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>The grid's data rows, those whose first cell is a word number (or this one).</summary>
    Public Function GridRows(Optional ByVal wordNum As String = "[A-Z]\d+") As List(Of String)
        Return Regex.Matches(Html, "<tr\b[^>]*>\s*<td\b[^>]*>" & wordNum & "</td>.*?</tr>", RegexOptions.Singleline).Cast(Of Match).Select(Function(r) r.Value).ToList()
    End Function

    ''' <summary>The word numbers of the grid's rows, in order.</summary>
    Public Function WordNums() As String()
        Return GridRows().Select(Function(r) Cells(r)(0)).ToArray()
    End Function

    ''' <summary>The contents of a row's cells.</summary>
    Public Shared Function Cells(ByVal row As String) As String()
        Return Regex.Matches(row, "<td\b[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) c.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The input tag in html (a page or a row) whose id holds this name (Mono adds a suffix in grids).</summary>
    Public Shared Function Input(ByVal html As String, ByVal id As String) As String
        Return Regex.Match(html, "<input\b[^>]*id=""([^""]*_)?" & id & "(_\d+)?""[^>]*>").Value
    End Function

    ''' <summary>The text of the element with this id.</summary>
    Public Function Text(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    ''' <summary>The options of a dropdown, value -> text.</summary>
    Public Function Options(ByVal id As String) As Dictionary(Of String, String)
        Dim sel As String = Regex.Match(Html, "<select\b[^>]*id=""" & id & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(sel, "<option\b[^>]*>([^<]*)</option>").Cast(Of Match) _
            .ToDictionary(Function(o) Attr(o.Value, "value"), Function(o) WebUtility.HtmlDecode(o.Groups(1).Value))
    End Function

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag & "", "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    Private Function Keep(ByVal response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        ContentType = response.Content.Headers.ContentType?.ToString()
        Return Html
    End Function
End Class
