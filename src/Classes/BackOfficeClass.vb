Namespace BackOfficeClass.Configuration
    Public Class CPreferences
        ''' <summary>The texts that reports share: one form of Language01.xml at the site root, in file order.</summary>
        Public Function GetLangData(ByVal formID As Integer, ByVal textType As Integer, ByVal shopID As Integer, ByVal req As HttpRequest) As DataTable
            Return BackOfficeSettingSQL.GetLanguageDataTable(req.PhysicalApplicationPath, "Language01.xml", formID, textType)
        End Function
    End Class

    Public Class CCategory
        ''' <summary>The shops (product levels) that the staff role may access.</summary>
        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Object, ByVal objCnn As MySqlConnection) As DataTable
            Return New POSMySQL.POSControl.CDBUtil().List("SELECT p.ProductLevelID, p.ProductLevelName FROM ProductLevel p" &
                " JOIN StaffRoleAccess a ON a.ProductLevelID = p.ProductLevelID WHERE a.StaffRoleID = @p0 ORDER BY p.ProductLevelID", objCnn, staffRole)
        End Function
    End Class
End Namespace

Namespace BackOfficeSettingSQL
    Public Module BackOfficeSettingWebUtil
        Public Const GrayBGColor As String = "#E8E8E8"
        Public Const AdminBGColor As String = "#B8CCE4"

        ''' <summary>The rows of one form of a language file: columns FormID, RowID and lang1, lang2, ... per language.</summary>
        Public Function GetLanguageDataTable(ByVal strURL As String, ByVal strFileName As String, ByVal formID As Integer, ByVal textType As Integer) As DataTable
            Dim ds As New DataSet
            ds.ReadXml(strURL & strFileName)
            Return New DataView(ds.Tables(0), "FormID = '" & formID & "'", "", DataViewRowState.CurrentRows).ToTable
        End Function

        ''' <summary>The text of row rowID in the given language column, or strDefault where the file has none.</summary>
        Public Function GetLanguageText(ByVal dtLang As DataTable, ByVal rowID As Integer, ByVal strColumn As String, ByVal strDefault As String) As String
            Dim rows() As DataRow = dtLang.Select("RowID = '" & rowID & "'")
            If rows.Length = 0 OrElse Not dtLang.Columns.Contains(strColumn) OrElse IsDBNull(rows(0)(strColumn)) Then Return strDefault
            Return rows(0)(strColumn)
        End Function

        ' The combos' values are plain day, month and Gregorian year numbers; their texts follow the culture.
        Public Sub SetDisplayDayCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal strCultureString As String)
            FillCombo(cbo, 1, 31, Today.Day, Function(i) i.ToString)
        End Sub

        Public Sub SetDisplayMonthCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal strCultureString As String)
            Dim culture As New CultureInfo(strCultureString)
            FillCombo(cbo, 1, 12, Today.Month, Function(i) New Date(2000, i, 1).ToString("MMMM", culture))
        End Sub

        Public Sub SetDisplayYearCombo(ByVal cbo As DropDownList, ByVal dtLang As DataTable, ByVal langID As Integer, ByVal strCultureString As String)
            Dim culture As New CultureInfo(strCultureString)
            FillCombo(cbo, Today.Year - 10, Today.Year, Today.Year, Function(i) New Date(i, 1, 1).ToString("yyyy", culture))
        End Sub

        Private Sub FillCombo(ByVal cbo As DropDownList, ByVal first As Integer, ByVal last As Integer, ByVal selected As Integer, ByVal getText As Func(Of Integer, String))
            cbo.Items.Clear()
            For i As Integer = first To last
                cbo.Items.Add(New ListItem(getText(i), i.ToString))
            Next
            cbo.SelectedValue = selected.ToString
        End Sub

        Public Function GetExportCharSetWhenExportToExcel() As String
            Return System.Configuration.ConfigurationManager.AppSettings("ExportCharSet")
        End Function
    End Module
End Namespace

Public Class FormatClass
    Public ReadOnly FullDateTimeFormat As String = "dd MMMM yyyy HH:mm:ss"
End Class

Public Class UtilityFunction
    ''' <summary>The folder of the language files: the site root.</summary>
    Public Function GetLangPath(ByVal strAppPath As String) As String
        Return strAppPath
    End Function

    ''' <summary>Sends strData as the whole response: an Excel download, styled by the stylesheet when that file can be read.</summary>
    Public Sub ExportData(ByVal strData As String, ByVal strFileName As String, ByVal strCssFile As String, ByVal strCharSet As String, ByVal iOption As Integer)
        Dim resp As HttpResponse = HttpContext.Current.Response
        Dim strCss As String = ""
        If File.Exists(strCssFile) Then strCss = File.ReadAllText(strCssFile)
        resp.Clear()
        resp.ContentType = "application/vnd.ms-excel"
        resp.Charset = strCharSet
        resp.ContentEncoding = System.Text.Encoding.GetEncoding(strCharSet)
        resp.AddHeader("Content-Disposition", "attachment; filename=" & strFileName)
        resp.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=" & strCharSet & """><style>" & strCss & "</style></head><body>" & strData & "</body></html>")
        resp.End()
    End Sub
End Class
