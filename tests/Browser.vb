''' <summary>
''' A browser on the site that serve.sh started (SITE_PORT): it keeps the session cookie, does not
''' follow redirects, and posts the page's form back with the button's name.
''' </summary>
Public Class Browser

    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {
        .BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("SITE_PORT"), "8080") & "/")}

    Public Function [Get](ByVal url As String, Optional ByVal referrer As String = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        If referrer IsNot Nothing Then
            request.Headers.Referrer = New Uri(_client.BaseAddress, referrer)
        End If
        Return _client.SendAsync(request).Result
    End Function

    ''' <summary>
    ''' Chooses a report in the report selector, then opens the viewer that it redirects to.
    ''' </summary>
    Public Function Open(ByVal selectorQuery As String, Optional ByVal viewerQuery As String = "", Optional ByVal referrer As String = Nothing) As HttpResponseMessage
        Dim selected As HttpResponseMessage = [Get]("ReportSelector.aspx?ModuleId=7&user=tester&" & selectorQuery)
        Assert.Equal("/CrystalViewer.aspx", selected.Headers.Location.OriginalString)
        Return [Get]("CrystalViewer.aspx" & viewerQuery, referrer)
    End Function

    ''' <summary>
    ''' Posts the page's form back: its hidden fields, and each "control=value" of fields.
    ''' </summary>
    Public Function PostBack(ByVal page As String, ByVal ParamArray fields As String()) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each hidden As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = hidden.Groups(2).Value
        Next
        For Each field As String In fields
            Dim parts As String() = field.Split("="c)
            form("ctl00$CPH_HelpDesk$" & parts(0)) = parts(1)
        Next
        Return _client.PostAsync("CrystalViewer.aspx", New FormUrlEncodedContent(form)).Result
    End Function

    Public Shared Function Text(ByVal response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

End Class
