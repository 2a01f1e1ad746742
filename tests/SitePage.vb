' The page as the site serves it, opened in one session; Post sends the fields with the hidden ones of the page last seen
Public Class SitePage
    ''' <summary>
    ''' The cookie container keeps the session cookie from the first GET, so every later Post
    ''' reaches the same server session.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private ReadOnly url As String
    Public Html As String
    Public Response As HttpResponseMessage

    Public Sub New(query As String)
        url = "http://127.0.0.1:8080/ghcomparestock_weeklycount_summary.aspx?" & query
        Html = client.GetStringAsync(url).Result
    End Sub

    Public Function Post(ParamArray fields As String()) As String
        Dim form As New Dictionary(Of String, String)
        ' Only hidden inputs named with a double underscore and written in exactly this attribute
        ' order are matched; their values are HTML-decoded here and URL-encoded again when the
        ' body is built.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' Fields come as name then value pairs and override hidden fields of the same name; an odd
        ' count fails at fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim body As String = String.Join("&", form.Select(Function(f) f.Key & "=" & WebUtility.UrlEncode(f.Value)))
        Response = client.PostAsync(url, New StringContent(body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        ' Replacing Html makes the next Post reuse this response's hidden fields.
        Html = Response.Content.ReadAsStringAsync.Result
        Return Html
    End Function

    ' The from and to date lists set to these days
    Public Shared Function Dates(dateFrom As Date, dateTo As Date) As String()
        Return {"RdoDocs_DdlDay", dateFrom.Day, "RdoDocs_DdlMonth", dateFrom.Month, "RdoDocs_DdlYear", dateFrom.Year,
                "RdoDues_DdlDay", dateTo.Day, "RdoDues_DdlMonth", dateTo.Month, "RdoDues_DdlYear", dateTo.Year}
    End Function

    Public Function Inner(id As String) As String
        ' The lazy group stops at the first closing span or div that is followed by another
        ' element with an id; with no match it returns an empty string.
        Return Regex.Match(Html, "id=""" & id & """[^>]*>(.*?)</(span|div)>\s*<(span|div) id=", RegexOptions.Singleline).Groups(1).Value
    End Function
End Class
