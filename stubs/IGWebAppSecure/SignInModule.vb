' Stand-in for the sign-in HTTP module of the IGWebAppSecure security module: once session state is
' there, it signs in the login named by the request cookie "LoginID" (no password) and fills the
' session values the pages read. No cookie or an unknown login = not signed in (LoginID 0, no rights).
Imports System.Web

Namespace IGWebAppSecure

    Public Class SignInModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PostAcquireRequestState, AddressOf FillSession
        End Sub

        Private Sub FillSession(ByVal sender As Object, ByVal e As EventArgs)
            Dim ctx As HttpContext = CType(sender, HttpApplication).Context
            If ctx.Session Is Nothing Then Exit Sub
            Main.SignIn(ctx)
            ctx.Session("LoginID") = Main.GetCurrentLoginID()
            ctx.Session("UserName") = Main.GetCurrentUserName()
            ctx.Session("RecipientString") = Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target")
            ctx.Session("SkinPath") = VirtualPathUtility.ToAbsolute("~/iProject/Skins/Default")
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
