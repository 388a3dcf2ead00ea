Namespace POSMySQL.POSControl
    ''' <summary>Opens the back office's database and runs its queries.</summary>
    Public Class CDBUtil
        ''' <summary>
        ''' Reads the "POSConnection" connection string and returns the connection already open;
        ''' closing it is left to the caller.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>Runs a query whose values are given in order as @p0, @p1, ...</summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            ' Each value becomes @pN, where N is its index, so a query can reuse one value, as the
            ' log report reuses @p3.
            Dim cmd As New MySqlCommand(strSQL, objCnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace

Namespace POSDBSQLFront
    Public Module POSUtilSQL
        Public Function GetCultureStringFromLanguage(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
            ' An unknown langID returns no row, so Rows(0) throws instead of giving a default
            ' culture.
            Return objDB.List("SELECT CultureString FROM Languages WHERE LangID = @p0", objCnn, langID).Rows(0)("CultureString")
        End Function

        Public Function GetServerCurrentDateTime(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As Date
            ' Takes the time from the database server's clock, not the web server's.
            Return objDB.List("SELECT NOW()", objCnn).Rows(0)(0)
        End Function
    End Module
End Namespace
