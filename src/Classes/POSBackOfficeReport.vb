Namespace POSBackOfficeReport
    ''' <summary>
    ''' Returns every row of ValueDesignFunctionType as FunctionType and Description, ordered by
    ''' FunctionType.
    ''' </summary>
    Public Module ReportShareSQL
        Public Function ListValueDesignFunctionTypeForReport(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            Return objDB.List("SELECT FunctionType, Description FROM ValueDesignFunctionType ORDER BY FunctionType", objCnn)
        End Function
    End Module

    Public Class BackOfficeReport
        ''' <summary>The Value Design log from dtFrom up to, not including, dtTo, of the listed shops that the staff role may
        ''' access and the listed function types, and of one card when strCardNo is given, as an HTML table.</summary>
        Public Function ValueDesign_LogReport(ByVal objCnn As MySqlConnection, ByVal grayBGColor As String, ByVal adminBGColor As String, ByVal langID As Integer,
                ByVal dtFrom As Date, ByVal dtTo As Date, ByVal strShopIDs As String, ByVal strFunctionTypes As String, ByVal strCardNo As String,
                ByVal strLangPath As String, ByVal staffRole As Object) As String
            Dim objDB As New POSMySQL.POSControl.CDBUtil
            ' The four fixed values take @p0 to @p3 by position, and ParamList appends the shop
            ' and function-type items after them; for example, shops "1, 2" and types "3" become
            ' @p4, @p5 and @p6.
            Dim values As New List(Of Object) From {dtFrom, dtTo, staffRole, strCardNo}
            ' An empty strCardNo makes @p3 = '' true, so every card passes. A shop must be both in
            ' the staff role's access list and in strShops. The upper bound is exclusive, so a row
            ' logged at midnight on dtTo is left out. LogID breaks ties between equal times, which
            ' keeps the order stable.
            Dim strSQL As String = "SELECT l.LogTime, p.ProductLevelName, f.Description, l.CardNo, l.Response FROM ValueDesignLog l" &
                " JOIN ProductLevel p ON p.ProductLevelID = l.ProductLevelID JOIN ValueDesignFunctionType f ON f.FunctionType = l.FunctionType" &
                " WHERE l.LogTime >= @p0 AND l.LogTime < @p1 AND (@p3 = '' OR l.CardNo = @p3)" &
                " AND l.ProductLevelID IN (SELECT ProductLevelID FROM StaffRoleAccess WHERE StaffRoleID = @p2)" &
                " AND l.ProductLevelID IN (" & ParamList(strShopIDs, values) & ") AND l.FunctionType IN (" & ParamList(strFunctionTypes, values) & ")" &
                " ORDER BY l.LogTime, l.LogID"
            Dim dt As DataTable = objDB.List(strSQL, objCnn, values.ToArray)
            Dim culture As New CultureInfo(POSDBSQLFront.GetCultureStringFromLanguage(objDB, objCnn, langID))
            ' Rows 5 to 9 of form 204 give the five column headings; a missing text leaves its
            ' heading empty.
            Dim dtLang As DataTable = BackOfficeSettingSQL.GetLanguageDataTable(strLangPath, "Language01.xml", 204, 1)
            Dim strDateTimeFormat As String = New FormatClass().FullDateTimeFormat
            Dim html As New System.Text.StringBuilder("<table width=""100%"" border=""1"" cellspacing=""0""><tr bgcolor=""" & adminBGColor & """>")
            For i As Integer = 5 To 9
                html.Append("<th>" & BackOfficeSettingSQL.GetLanguageText(dtLang, i, "lang" & langID, "") & "</th>")
            Next
            ' Each data row first closes the row before it, starting with the heading row, and the
            ' final Append closes the last one. With no data, only the heading row is output.
            For Each row As DataRow In dt.Rows
                html.Append("</tr><tr bgcolor=""" & grayBGColor & """><td>" & CDate(row("LogTime")).ToString(strDateTimeFormat, culture) & "</td>")
                For i As Integer = 1 To 4
                    ' Columns 1 to 4 are HTML-encoded, so a response of "<b>Declined</b>" shows as
                    ' text rather than markup.
                    html.Append("<td>" & HttpUtility.HtmlEncode(row(i).ToString) & "</td>")
                Next
            Next
            Return html.Append("</tr></table>").ToString
        End Function

        ' Each comma-separated item of strList becomes one parameter; returns their names.
        Private Function ParamList(ByVal strList As String, ByVal values As List(Of Object)) As String
            Dim names As New List(Of String)
            For Each item As String In strList.Split(","c)
                names.Add("@p" & values.Count)
                values.Add(Trim(item))
            Next
            Return String.Join(", ", names)
        End Function
    End Class
End Namespace
