' Stand-in for the lab portal's sign-in, which is not part of this back end: LPLogin.aspx?UserCode=…
' puts the user code into Session("LPUserCode") with no password. An empty UserCode signs nobody in.
Public Class LPLogin
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim strUserCode As String = context.Request("UserCode")
        If Len(strUserCode) > 0 Then
            context.Session("LPUserCode") = strUserCode
            context.Response.Write("Signed in as " & HttpUtility.HtmlEncode(strUserCode) & ".")
        Else
            context.Response.Write("No user code given.")
        End If
    End Sub
End Class
