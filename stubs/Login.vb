' Stand-in for the hospital system's sign-in, which is not part of this project; no password check.
' Mapped to /Login.aspx in web.config: with UserCode and HoCode in the request it sets those session
' values and redirects to StoreHome.aspx; without them it shows a form with those two fields.
Imports System.Web
Imports System.Web.SessionState

Public Class LoginHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request("UserCode") <> "" AndAlso context.Request("HoCode") <> "" Then
            context.Session("UserCode") = context.Request("UserCode")
            context.Session("HoCode") = context.Request("HoCode")
            context.Response.Redirect("~/StoreHome.aspx")
        Else
            context.Response.Write("<form method='post'>User code <input name='UserCode' /> HO code <input name='HoCode' /> <input type='submit' value='Sign in' /></form>")
        End If
    End Sub
End Class
