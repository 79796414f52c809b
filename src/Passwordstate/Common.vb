Namespace Passwordstate

    Public Module Common

        ' A session with no signed-in user goes to the sign-in page, with the path to come back to
        Public Sub QuerySessionStatus(ByVal ReturnPath As String)
            If HttpContext.Current.Session("UserID") Is Nothing Then
                HttpContext.Current.Response.Redirect("/signin.axd?ReturnUrl=" & HttpUtility.UrlEncode(ReturnPath))
            End If
        End Sub

        Public Function ReturnCSSStyling() As String
            Return "<link href=""/styles/site.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

    End Module

End Namespace
