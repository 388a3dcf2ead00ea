' Renders a back-office log report page for a chosen period, shop and function type. Each request
' checks access, opens a MySQL connection and loads the language tables; on first load it also
' fills the labels and the date, function-type and shop combos. Generating the report turns the
' selections into a start date, an end date one day past the last day shown, and comma-separated
' ID lists. These go to the report builder, and the returned HTML is written into the page. The
' header, timestamp and result are also stored in Session("ReportResult"), which the export button
' writes out as an .xls file. The connection opened in Page_Load is closed in Page_Unload.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports BackOfficeClass.Configuration
Imports POSDBSQLFront.POSUtilSQL
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil
Imports POSBackOfficeReport.BackOfficeReport
Imports POSBackOfficeReport.ReportShareSQL

Public Class LinkOtherSystemReports_Report_VD_LogReport
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents lblHeader As System.Web.UI.WebControls.Label
    Protected WithEvents cboShop As System.Web.UI.WebControls.DropDownList
    Protected WithEvents optDaily As System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboDailyDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboFunctionType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents optMonthly As System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboMonthlyMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMonthlyYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdDisplayReport As System.Web.UI.WebControls.Button
    Protected WithEvents optDateRange As System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboRangeStartDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSearchCardNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearchCardNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbCondition As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents HeaderResult As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents CreateReportDate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdExportData As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ResultData As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents showPage As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents errorMsg As System.Web.UI.HtmlControls.HtmlGenericControl

    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Opened in Page_Load and used by every database call in the event handlers of the same
    ''' request, then closed in Page_Unload.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim invc As CultureInfo
    Dim displayCulture As CultureInfo
    Dim strCultureString As String
    Dim langID As Integer
    Dim getProp As New BackOfficeClass.Configuration.CPreferences
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    Dim Util As New UtilityFunction
    ''' <summary>
    ''' dtLangDefault holds shared texts (its row 2 supplies the caption before the report
    ''' timestamp); dtLangData holds this form's texts.
    ''' </summary>
    Dim dtLangDefault, dtLangData As DataTable
    ''' <summary>
    ''' Overwritten by SetLanguageDataTable on every request, so this initial value is only used if
    ''' that call has not run.
    ''' </summary>
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New FormatClass

    ''' <summary>
    ''' Access is granted when the user is authenticated and the session flag is set, or when the
    ''' ForTestData app setting is "1", in which case StaffRole is forced to 1; any setup exception
    ''' is shown as text in errorMsg instead of propagating.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If (User.Identity.IsAuthenticated And Session("VDReport_LogReport")) Or (System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1") Then
            Try
                If System.Configuration.ConfigurationManager.AppSettings("ForTestData") = 1 Then
                    Session("StaffRole") = 1
                End If
                If Session("LangID") Is Nothing Then
                    Session("LangID") = 1
                End If

                ' Connection, culture and language tables are rebuilt on every request, postbacks
                ' included, because the click handlers depend on objCnn, dtLangData and
                ' strLangColumnName and page fields do not persist between requests.
                objCnn = objDB.EstablishConnection
                langID = CInt(Session("LangID"))
                strCultureString = GetCultureStringFromLanguage(objDB, objCnn, langID)
                ' displayCulture formats every date the user sees; invc (invariant) is kept for the
                ' export file name.
                displayCulture = New System.Globalization.CultureInfo(strCultureString)
                invc = System.Globalization.CultureInfo.InvariantCulture
                dtLangDefault = getProp.GetLangData(999, 2, -1, Request)
                SetLanguageDataTable()

                ' Combos are filled only on first load so a postback keeps the user's selections
                ' instead of resetting them.
                If Not Page.IsPostBack Then
                    SetTextInLabel()
                    InitialDateCombo()
                    LoadFunctionTypeAndShopIntoCombo()

                    HeaderResult.InnerHtml = ""
                    CreateReportDate.InnerHtml = ""
                End If
            Catch ex As Exception
                errorMsg.InnerHtml = ex.ToString
            End Try
        Else
            showPage.Visible = False
            errorMsg.InnerHtml = "Access Denied"
        End If
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Each date mode (daily, monthly, range start, range end) gets its own set of day/month/year
    ''' combos filled with the same language data and culture.
    ''' </summary>
    Private Sub InitialDateCombo()
        SetDisplayDayCombo(cboDailyDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboDailyMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboDailyYear, dtLangDefault, langID, strCultureString)

        SetDisplayMonthCombo(cboMonthlyMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboMonthlyYear, dtLangDefault, langID, strCultureString)

        SetDisplayDayCombo(cboRangeStartDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboRangeStartMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboRangeStartYear, dtLangDefault, langID, strCultureString)

        SetDisplayDayCombo(cboRangeEndDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboRangeEndMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboRangeEndYear, dtLangDefault, langID, strCultureString)
    End Sub

    ''' <summary>
    ''' Loads this form's texts (form 204) from Language01.xml under the application's physical path
    ''' and picks the column matching the session language.
    ''' </summary>
    Private Sub SetLanguageDataTable()
        Dim iCurrFormID As Integer
        Dim strURL As String
        Dim strCurrLang As String

        strURL = Request.PhysicalApplicationPath
        strCurrLang = "Language01.xml"
        iCurrFormID = 204
        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If
        ' For example, LangID 2 gives "lang2", the column that every GetLanguageText call on this
        ' page reads.
        strLangColumnName = "lang" & Session("LangID").ToString
        dtLangData = GetLanguageDataTable(strURL, strCurrLang, iCurrFormID, 1)

    End Sub

    Private Sub SetTextInLabel()
        ' Each control's text comes from dtLangData by entry number in the current language
        ' column.
        lblHeader.Text = GetLanguageText(dtLangData, 1, strLangColumnName, "Report ValueDesign Log")
        lblSearchCardNo.Text = GetLanguageText(dtLangData, 4, strLangColumnName, "Search Card No.")
        cmdExportData.Text = GetLanguageText(dtLangData, 2, strLangColumnName, "Export To Excel")
        cmdDisplayReport.Text = GetLanguageText(dtLangData, 3, strLangColumnName, "Generate Report")
    End Sub

    ''' <summary>
    ''' Function types always begin with an item valued 0 that the report handler treats as "all".
    ''' The shop combo gets its "all" item (value 0) only when more than one shop is returned.
    ''' </summary>
    Private Sub LoadFunctionTypeAndShopIntoCombo()
        Dim dtFunctionType As DataTable = ListValueDesignFunctionTypeForReport(objDB, objCnn)
        Dim list As ListItem
        Dim intTmp As Integer

        cboFunctionType.Items.Clear()
        list = New ListItem
        list.Text = GetLanguageText(dtLangData, 12, strLangColumnName, "--- All Function ---")
        list.Value = 0
        cboFunctionType.Items.Add(list)

        For intTmp = 0 To dtFunctionType.Rows.Count - 1
            list = New ListItem
            list.Text = dtFunctionType.Rows(intTmp).Item("Description")
            list.Value = dtFunctionType.Rows(intTmp).Item("FunctionType")
            cboFunctionType.Items.Add(list)

        Next
        ' The "all" entry is the default for function types.
        cboFunctionType.SelectedIndex = 0
        'set combo shop
        cboShop.Items.Clear()
        Dim dtAllShop As DataTable
        ' The shop list depends on Session("StaffRole"), so different roles can see different
        ' shops.
        dtAllShop = getInfo.GetProductLevelAccess(-999, Session("StaffRole"), objCnn)
        If dtAllShop.Rows.Count > 0 Then
            If dtAllShop.Rows.Count > 1 Then
                Dim list1 As ListItem
                list1 = New ListItem
                list1.Text = "---- All Shop ----"
                list1.Value = 0
                cboShop.Items.Add(list1)
            End If
            For intTmp = 0 To dtAllShop.Rows.Count - 1
                Dim list1 As ListItem
                list1 = New ListItem
                list1.Text = dtAllShop.Rows(intTmp).Item("ProductLevelName")
                list1.Value = dtAllShop.Rows(intTmp).Item("ProductLevelID")
                cboShop.Items.Add(list1)
            Next
            If dtAllShop.Rows.Count > 1 Then
                ' With several shops, the first real shop (index 1) is preselected rather than
                ' "All Shop"; with one shop it is the only item.
                cboShop.SelectedIndex = 1
            Else
                cboShop.SelectedIndex = 0
            End If
            cmdDisplayReport.Enabled = True
        Else
            ' With no shops the report cannot be generated.
            cmdDisplayReport.Enabled = False
        End If
    End Sub

    Protected Sub cmdDisplayReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisplayReport.Click
        ' Cleared first so a run that stops on an invalid date leaves nothing stale for export.
        Session("ReportResult") = ""
        Dim reportHeader As String
        reportHeader = GetLanguageText(dtLangData, 13, strLangColumnName, "Report Value Design Log ของ")
        If cboShop.SelectedValue = 0 Then
            reportHeader = reportHeader & " All Shop "
        Else
            reportHeader = reportHeader & " " & cboShop.Items(cboShop.SelectedIndex).Text & " "
        End If

        Dim dtServerDate As Date
        Dim dtFromDateSearch, dtToDateSearch As Date
        Dim intTmp As Integer
        Dim ProductLevelID As String
        Dim strFunctionTypeIDs As String
        Dim strLangPath As String

        ' When both fromDate and toDate are in the query string (keys match case-insensitively),
        ' they override the radio choices, and toDate is used as given, with no extra day added as
        ' in the daily and range modes.
        If Not (Request.QueryString("fromDate") Is Nothing) And Not (Request.QueryString("todate") Is Nothing) Then

            dtFromDateSearch = Request.QueryString("fromdate")
            dtToDateSearch = Request.QueryString("toDate")
            reportHeader = reportHeader & "(" & dtFromDateSearch.ToString("dd MMMM yyyy", displayCulture) & "-" & dtToDateSearch.ToString("dd MMMM yyyy", displayCulture) & ")"

        ElseIf optDaily.Checked = True Then
            Try
                ' New Date throws for impossible selections, such as day 31 with a 30-day month,
                ' which is reported as an invalid date.
                dtFromDateSearch = New Date(cboDailyYear.SelectedValue, cboDailyMonth.SelectedValue, cboDailyDay.SelectedValue)
            Catch ex As Exception
                cboDailyDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            reportHeader = reportHeader & "(" & dtFromDateSearch.ToString("dd MMMM yyyy", displayCulture) & ")"
            ' Day D runs from D at midnight to D+1 at midnight, giving a one-day span.
            dtToDateSearch = dtFromDateSearch.AddDays(1)

        ElseIf optMonthly.Checked = True Then
            Try
                dtFromDateSearch = New Date(cboMonthlyYear.SelectedValue, cboMonthlyMonth.SelectedValue, 1)
            Catch ex As Exception
                cboMonthlyMonth.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            ' First of the chosen month to first of the next; AddMonths carries December into
            ' January of the following year.
            dtToDateSearch = dtFromDateSearch.AddMonths(1)
            reportHeader = reportHeader & "(" & dtFromDateSearch.ToString("MMMM yyyy", displayCulture) & ")"
        Else
            Try
                dtFromDateSearch = New Date(cboRangeStartYear.SelectedValue, cboRangeStartMonth.SelectedValue, cboRangeStartDay.SelectedValue)
            Catch ex As Exception
                cboRangeStartDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            Try
                dtToDateSearch = New Date(cboRangeEndYear.SelectedValue, cboRangeEndMonth.SelectedValue, cboRangeEndDay.SelectedValue)
            Catch ex As Exception
                cboRangeEndDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try

            ' The header shows the inclusive end day before one day is added, so a range of D1 to
            ' D2 is passed as D1 to D2+1.
            reportHeader = reportHeader & "(" & dtFromDateSearch.ToString("dd MMMM yyyy", displayCulture) & "-" & dtToDateSearch.ToString("dd MMMM yyyy", displayCulture) & ")"

            dtToDateSearch = dtToDateSearch.AddDays(1)
        End If

        '----- Shop Id
        If Not (Request.QueryString("shopId") Is Nothing) Then
            ' A shopid query value is used only if it is a list of integers, e.g. "3, -1,12";
            ' anything else becomes "-1".
            ProductLevelID = Request.QueryString("shopid")
            If Not Regex.IsMatch(ProductLevelID, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
                ProductLevelID = "-1"
            End If
        ElseIf cboShop.SelectedValue = 0 Then
            ' "All Shop" expands to every item after the "all" entry, e.g. values 3 and 5 give "3,
            ' 5, ", and the trailing ", " is cut to leave "3, 5".
            ProductLevelID = ""
            For intTmp = 1 To cboShop.Items.Count - 1
                ProductLevelID = ProductLevelID & cboShop.Items(intTmp).Value & ", "
            Next
            If ProductLevelID = "" Then
                ProductLevelID = "-1"
            Else
                ProductLevelID = Mid(ProductLevelID, 1, Len(ProductLevelID) - 2)
            End If
        Else
            ProductLevelID = cboShop.SelectedValue
        End If

        '----- function type id ----
        If cboFunctionType.SelectedValue = 0 Then
            ' Same expansion as for shops; if the function-type table was empty, only the "all"
            ' item exists and "-1" is passed.
            strFunctionTypeIDs = ""
            For intTmp = 1 To cboFunctionType.Items.Count - 1
                strFunctionTypeIDs = strFunctionTypeIDs & cboFunctionType.Items(intTmp).Value & ", "
            Next
            If strFunctionTypeIDs = "" Then
                strFunctionTypeIDs = "-1"
            Else
                strFunctionTypeIDs = Mid(strFunctionTypeIDs, 1, Len(strFunctionTypeIDs) - 2)
            End If
        Else
            strFunctionTypeIDs = cboFunctionType.SelectedValue
        End If

        '------ create result header ----
        HeaderResult.InnerHtml = reportHeader
        Dim objLogReport As New POSBackOfficeReport.BackOfficeReport
        strLangPath = Util.GetLangPath(Request.PhysicalApplicationPath)

        ' The builder returns an HTML string. The card-number filter is trimmed, so a blank box
        ' passes an empty string.
        ResultData.InnerHtml = objLogReport.ValueDesign_LogReport(objCnn, GrayBGColor, AdminBGColor, langID, dtFromDateSearch, dtToDateSearch, _
                    ProductLevelID, strFunctionTypeIDs, Trim(txtSearchCardNo.Text), strLangPath, Session("StaffRole"))

        ' The timestamp is read through the database connection rather than from the web server's
        ' clock.
        dtServerDate = GetServerCurrentDateTime(objDB, objCnn)
        ' Row 2 of dtLangDefault, in the current language column, gives the caption placed before
        ' the formatted time.
        CreateReportDate.InnerHtml = dtLangDefault.Rows(2).Item(strLangColumnName) & " " & dtServerDate.ToString(FormatObject.FullDateTimeFormat, displayCulture)

        ' Header, timestamp and result are wrapped in one table so the export reproduces the
        ' on-screen layout.
        Session("ReportResult") = "<table><tr><td align=""center"">" & HeaderResult.InnerHtml _
                               & "</td></tr><tr><td align=""right"">" & CreateReportDate.InnerHtml _
                               & "</td></tr><tr><td>" & ResultData.InnerHtml _
                               & "</td></tr></table>"

    End Sub

    Protected Sub cmdExportData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExportData.Click
        Dim strStyleSheetFile As String
        Dim strFileName As String
        ' The invariant culture keeps the yyyyMMdd_HHmmss digits the same whatever the display
        ' language, so each export gets a sortable, second-unique name.
        strFileName = "ValueDesign_Log" & Date.Now.ToString("yyyyMMdd_HHmmss", invc) & ".xls"

        ' Takes the directory of the requested page, uppercases it, and removes the
        ' LinkOtherSystemReports folder name. For example, ...\APP\LINKOTHERSYSTEMREPORTS becomes
        ' ...\APP\, and StyleSheet\admin.css is appended to that.
        strStyleSheetFile = Replace(UCase(Path.GetDirectoryName(Request.ServerVariables("PATH_TRANSLATED"))), UCase("LinkOtherSystemReports"), "") & "StyleSheet\admin.css"

        Dim strCharSet As String
        strCharSet = GetExportCharSetWhenExportToExcel()
        ' Exports whatever Session("ReportResult") currently holds, which is empty if no report
        ' has been generated in this session.
        Util.ExportData(Session("ReportResult"), strFileName, strStyleSheetFile, strCharSet, -1)
    End Sub

End Class
