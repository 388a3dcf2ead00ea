''' <summary>Stand-in for the back office's login, which is not part of this code. SignIn.axd?user=U&amp;role=R[&amp;lang=L]
''' signs in user U, grants the Value Design log report, sets staff role R (and language L), then opens the page.</summary>
Public Class SignInStandIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim query As System.Collections.Specialized.NameValueCollection = context.Request.QueryString
        System.Web.Security.FormsAuthentication.SetAuthCookie(query("user"), False)
        context.Session("VDReport_LogReport") = True
        context.Session("StaffRole") = CInt(query("role"))
        If query("lang") IsNot Nothing Then context.Session("LangID") = CInt(query("lang"))
        context.Response.Redirect("LinkOtherSystemReports/Report_VD_LogReport.aspx")
    End Sub
End Class
