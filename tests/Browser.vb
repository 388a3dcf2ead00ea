''' <summary>Uses the served report page as a browser does: keeps its cookies and posts back the page's hidden state.</summary>
Public Class Browser
    Const Site As String = "http://127.0.0.1:8080/"
    Const Page As String = "LinkOtherSystemReports/Report_VD_LogReport.aspx"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Html As String

    ''' <summary>Opens the page, first through the sign-in stand-in with signIn ("role=1&amp;lang=2") when given.</summary>
    Public Sub New(Optional ByVal signIn As String = Nothing)
        Html = client.GetStringAsync(Site & If(signIn Is Nothing, Page, "SignIn.axd?user=tester&" & signIn)).Result
    End Sub

    ''' <summary>Posts the form back with the given "name=value" fields.</summary>
    Public Function Post(ByVal query As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each field As String In fields
            form(field.Split("="c)(0)) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Dim response As HttpResponseMessage = client.PostAsync(Site & Page & query, New FormUrlEncodedContent(form)).Result
        Html = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    ''' <summary>Clicks Generate Report with the given fields and returns the report's rows, cells joined by "|".</summary>
    Public Function Report(ByVal query As String, ByVal ParamArray fields() As String) As List(Of String)
        Post(query, fields.Concat({"cmdDisplayReport=Generate Report"}).ToArray)
        Return Rows(Html)
    End Function

    Public Shared Function Rows(ByVal html As String) As List(Of String)
        Return (From m As Match In Regex.Matches(html, "<tr bgcolor=""#E8E8E8""><td>(.*?)</td></tr>")
                Select m.Groups(1).Value.Replace("</td><td>", "|")).ToList
    End Function

    Public Function Selected(ByVal combo As String) As String
        Return Regex.Match(Html, "id=""" & combo & """>.*?<option selected=""selected"" value=""([^""]*)""", RegexOptions.Singleline).Groups(1).Value
    End Function
End Class
