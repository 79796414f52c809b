' Stand-in for the product's sign-in and folder tree, which are not part of this page: it puts into the session
' what they would (the signed-in user and the chosen folder), taken from its query string, then sends the browser on.
Public Class SignIn
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session("UserCultureInfo") = ""
        context.Session("ScreenResolution") = ""
        context.Session("CultureInfo") = If(context.Request.UserLanguages Is Nothing, "en-US", context.Request.UserLanguages(0).Split(";"c)(0))
        For Each Key As String In context.Request.QueryString
            context.Session(Key) = context.Request.QueryString(Key)
        Next

        If context.Session("UserID") Is Nothing Then
            context.Response.Write("Sign in with /signin.axd?UserID=...&PasswordListID=... (see the README).")
        Else
            context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "/ViewFolderPermissions.aspx"))
        End If
    End Sub
End Class
