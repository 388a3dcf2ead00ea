''' <summary>Tests of the served report page; run by run.sh test while it serves the site. Log rows of cards T-* are the tests' own.</summary>
Public Class ReportPageTests
    ''' <summary>
    ''' The report mode used by most tests. Where a test passes fromDate and toDate in the query
    ''' string, that range is reported instead of the daily combos.
    ''' </summary>
    Const Daily As String = "optReport=optDaily"

    Shared Sub New()
        Using cnn As New MySqlConnection("Server=localhost;Database=backoffice;Uid=backoffice;Pwd=backoffice;SslMode=None")
            cnn.Open()
            ' Clears and reinserts only the T-* rows, so reruns start from the same data. These
            ' seven rows include midnight boundary rows on 6 March and 1 March, which test the
            ' exclusive upper bound.
            Call New MySqlCommand("DELETE FROM ValueDesignLog WHERE CardNo LIKE 'T-%';" &
                "INSERT INTO ValueDesignLog (LogTime, ProductLevelID, FunctionType, CardNo, Response) VALUES" &
                "('2026-03-05 10:00', 1, 2, 'T-1', 'OK'), ('2026-03-06 00:00', 1, 2, 'T-1', 'OK'), ('2026-03-05 11:00', 3, 3, 'T-4', 'OK')," &
                "('2026-03-03 12:00', 2, 3, 'T-2', '<b>Declined</b>'), ('2026-02-01 00:00', 2, 1, 'T-2', 'OK')," &
                "('2026-02-28 23:00', 1, 4, 'T-3', 'OK'), ('2026-03-01 00:00', 1, 1, 'T-3', 'OK')", cnn).ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub PageOpensOnlyForSignedInUserWithTheReportRight()
        ' A browser that has not signed in has no session right to the report, so it gets Access
        ' Denied and no form.
        Dim anonymous As New Browser()
        Assert.Contains("Access Denied", anonymous.Html)
        Assert.DoesNotContain("cboShop", anonymous.Html)
        Dim signedIn As New Browser("role=1")
        Assert.Contains("<span id=""lblHeader"">Report ValueDesign Log</span>", signedIn.Html)
        Assert.DoesNotContain("Access Denied", signedIn.Html)
    End Sub

    <Fact>
    Public Sub FormIsSetUpForTheStaffRoleAndLanguage()
        Dim page As New Browser("role=1")
        Assert.Contains("<span id=""lblSearchCardNo"">Search Card No.</span>", page.Html)
        Assert.Contains("value=""Generate Report"" id=""cmdDisplayReport""", page.Html)
        ' Role 1 may access shops 1 and 2. Function "All" (0) is selected by default, while the
        ' shop combo selects the first real shop rather than "All".
        Assert.Matches("<option selected=""selected"" value=""0"">--- All Function ---</option>\s*<option value=""1"">Balance Inquiry</option>", page.Html)
        Assert.Matches("<option value=""0"">---- All Shop ----</option>\s*<option selected=""selected"" value=""1"">Head Office</option>\s*<option value=""2"">Siam Branch</option>\s*</select>", page.Html)
        Assert.Equal(Today.Day.ToString, page.Selected("cboDailyDay"))
        Assert.Equal(Today.Month.ToString, page.Selected("cboMonthlyMonth"))
        Assert.Equal(Today.Year.ToString, page.Selected("cboDailyYear"))

        ' Role 2 may access only shop 3, so the combo has no "All" entry. Language 2 switches the
        ' page texts.
        Dim oneShop As New Browser("role=2&lang=2")
        Assert.Matches("id=""cboShop"">\s*<option selected=""selected"" value=""3"">Chiang Mai Branch</option>\s*</select>", oneShop.Html)
        Assert.Contains("<span id=""lblHeader"">รายงาน Log ValueDesign</span>", oneShop.Html)
        ' Role 3 gets a disabled Generate Report button.
        Assert.Contains("value=""Generate Report"" disabled=""disabled""", New Browser("role=3").Html)
    End Sub

    <Fact>
    Public Sub DailyReportShowsTheDayOfAllShopsAndFunctionsThatTheRoleMayAccess()
        Dim page As New Browser("role=1")
        Dim rows As List(Of String) = page.Report("", Daily, "cboShop=0", "cboDailyDay=5", "cboDailyMonth=3", "cboDailyYear=2026")
        ' On 5 March, the row at 11:00 is left out because role 1 has no access to shop 3. The row
        ' at 6 March 00:00 falls on the exclusive upper bound.
        Assert.Equal({"05 March 2026 10:00:00|Head Office|Top Up|T-1|OK"}, rows)
        Assert.Contains("<div id=""HeaderResult"">Report Value Design Log of All Shop (05 March 2026)</div>", page.Html)
        Assert.Contains("<div id=""CreateReportDate"">Report created on " & Now.ToString("dd MMMM yyyy"), page.Html)
    End Sub

    <Fact>
    Public Sub MonthlyAndDateRangeReportsKeepToTheirDays()
        Dim page As New Browser("role=1")
        ' February's range ends before 1 March 00:00, so the T-3 row at that moment belongs to
        ' March.
        Assert.Equal({"01 February 2026 00:00:00|Siam Branch|Balance Inquiry|T-2|OK", "28 February 2026 23:00:00|Head Office|Cancel Payment|T-3|OK"},
                     page.Report("", "optReport=optMonthly", "cboShop=0", "cboMonthlyMonth=2", "cboMonthlyYear=2026"))
        Dim range As List(Of String) = page.Report("", "optReport=optDateRange", "cboShop=0", "cboRangeStartDay=1", "cboRangeStartMonth=3",
                                                   "cboRangeStartYear=2026", "cboRangeEndDay=3", "cboRangeEndMonth=3", "cboRangeEndYear=2026")
        ' The range 1 to 3 March includes the whole end day, with rows ordered by time: T-3 at 1
        ' March 00:00, then T-2 at 3 March 12:00.
        Assert.Equal({"T-3", "T-2"}, range.Select(Function(row) row.Split("|"c)(3)))
        Assert.Contains("(01 March 2026-03 March 2026)", page.Html)
    End Sub

    <Fact>
    Public Sub ShopFunctionAndCardChoicesNarrowTheReport()
        Dim page As New Browser("role=1")
        Dim dates As String = "?fromDate=2026-03-05&toDate=2026-03-07"
        ' The query's shop list wins over cboShop=2: both rows come from shop 1 on 5 and 6 March,
        ' and " 2" is trimmed into its own parameter.
        Assert.Equal(2, page.Report(dates & "&shopId=1, 2", Daily, "cboShop=2").Count)
        Assert.Empty(page.Report(dates & "&shopId=1;x", Daily))
        ' A shop named in the query string that role 1 may not access still yields nothing.
        Assert.Empty(page.Report(dates & "&shopId=3", Daily))
        Assert.Equal({"T-2"}, page.Report("", Daily, "cboShop=0", "cboDailyDay=3", "cboDailyMonth=3", "cboDailyYear=2026", "cboFunctionType=3").Select(Function(row) row.Split("|"c)(3)))
        Assert.Contains("&lt;b&gt;Declined", page.Html)
        Assert.Empty(page.Report("", Daily, "cboShop=1", "cboDailyDay=3", "cboDailyMonth=3", "cboDailyYear=2026", "cboFunctionType=0"))
        ' The padded card number " T-3 " still matches T-3's two rows, which span the end of
        ' February and 1 March.
        Assert.Equal(2, page.Report("?fromDate=2026-02-01&toDate=2026-03-02", Daily, "cboShop=0", "txtSearchCardNo= T-3 ").Count)
    End Sub

    <Fact>
    Public Sub ImpossibleDateBuildsNoReport()
        Dim page As New Browser("role=1")
        ' 31 February builds no report; an error shows and the result header stays empty.
        Assert.Empty(page.Report("", Daily, "cboDailyDay=31", "cboDailyMonth=2", "cboDailyYear=2026"))
        Assert.Contains("<div id=""errorMsg"">Invalid Select Date</div>", page.Html)
        Assert.Contains("<div id=""HeaderResult""></div>", page.Html)
    End Sub

    <Fact>
    Public Sub ExportDownloadsTheLastReportAsExcel()
        Dim beforeReport As New Browser("role=1")
        ' Export before any report sends an empty body.
        beforeReport.Post("", Daily, "__EVENTTARGET=cmdExportData")
        Assert.Contains("<body></body>", beforeReport.Html)
        Dim page As New Browser("role=1")
        Dim shown As List(Of String) = page.Report("", Daily, "cboShop=0", "cboDailyDay=5", "cboDailyMonth=3", "cboDailyYear=2026")
        Dim header As String = Regex.Match(page.Html, "<div id=""HeaderResult"">(.*?)</div>").Groups(1).Value
        Dim response As HttpResponseMessage = page.Post("", Daily, "__EVENTTARGET=cmdExportData")
        ' The download is named from a date and time as yyyyMMdd_HHmmss.
        Assert.Matches("^attachment; filename=ValueDesign_Log\d{8}_\d{6}\.xls$", response.Content.Headers.ContentDisposition.ToString)
        Assert.Equal(shown, Browser.Rows(page.Html))
        ' The export repeats the shown rows, header and creation line as a bare table with no
        ' form.
        Assert.Contains("<td align=""center"">" & header & "</td></tr><tr><td align=""right"">Report created on ", page.Html)
        Assert.DoesNotContain("<form", page.Html)
    End Sub
End Class
