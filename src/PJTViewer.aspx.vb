Imports IGWebAppSecure

Public Class PJTViewer
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    Private ProjectID As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        '
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing PID becomes an empty string, so the redirect still happens with an empty PID.
        ProjectID = NZStr(Request.QueryString("PID"), "")
        Response.Redirect("../../../BCMain/tabs.htm?Prefix=PJ&Type=iProjectSum&PID=" & Server.UrlEncode(ProjectID))
    End Sub

End Class
