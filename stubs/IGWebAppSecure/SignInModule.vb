' Stand-in for the sign-in HTTP module of the IGWebAppSecure security module: once session state is
' there, it signs in the login named by the request cookie "LoginID" (no password) and fills the
' session values the pages read. No cookie or an unknown login = not signed in (LoginID 0, no rights).
' A page or web service (.aspx, .asmx) is refused (403, plain text) when nobody is signed in, or when the
' page has rows in tblSecPageAccess and Main.CheckMyAccess refuses the login.
Imports System.Web

Namespace IGWebAppSecure

    Public Class SignInModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PostAcquireRequestState, AddressOf FillSession
        End Sub

        Private Sub FillSession(ByVal sender As Object, ByVal e As EventArgs)
            Dim ctx As HttpContext = CType(sender, HttpApplication).Context
            Dim strExt As String = LCase(VirtualPathUtility.GetExtension(ctx.Request.FilePath))
            If strExt = ".aspx" Or strExt = ".asmx" Then
                If Main.GetCurrentLoginID() = 0 Then
                    Refuse(ctx, "Not signed in.")
                    Exit Sub
                ElseIf Not Main.CheckMyAccess(Mid(ctx.Request.AppRelativeCurrentExecutionFilePath, 2), True) Then
                    Refuse(ctx, "You may not open this page.")
                    Exit Sub
                End If
            End If
            If ctx.Session Is Nothing Then Exit Sub
            Main.SignIn(ctx)
            ctx.Session("LoginID") = Main.GetCurrentLoginID()
            ctx.Session("UserName") = Main.GetCurrentUserName()
            ctx.Session("RecipientString") = Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target")
            ctx.Session("SkinPath") = VirtualPathUtility.ToAbsolute("~/iProject/Skins/Default")
        End Sub

        Private Sub Refuse(ByVal ctx As HttpContext, ByVal strMsg As String)
            ctx.Response.Clear()
            ctx.Response.StatusCode = 403
            ctx.Response.ContentType = "text/plain"
            ctx.Response.Write(strMsg)
            ctx.ApplicationInstance.CompleteRequest()
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
