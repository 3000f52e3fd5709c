Imports System.Web.UI.WebControls

Public Class PJTRoles
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""

        If Not IsPostBack Then

            ddlRoleType.ConnectionString = ConnStr
            ddlRoleType.Populate(False, "", "")

            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim dt As DataTable = iProject.GetProjectJobRoles(NZStr(Request.QueryString("PID"), ""), "", "iProject", False, Nothing)
        dgRoles.DataSource = dt
        dgRoles.DataBind()
    End Sub

    Private Sub btnNewClient_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNewClient.Click
        If txtRoleID.RoleID = -1 Then
            lblError.Text = "You have not selected a person."
            Exit Sub
        End If
        Dim success As Boolean = iProject.CreateProjectRole(NZStr(Request.QueryString("PID"), ""), "", txtRoleID.RoleID, ddlRoleType.SelectedValue, lblError.Text)

        If success Then
            txtRoleID.RoleID = -1
            LoadData()
        End If
    End Sub

    Private Sub dgRoles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoles.ItemCommand
        Dim RoleID As Integer = dgRoles.DataKeys(e.Item.ItemIndex)

        Dim tmpOrg As String
        Dim tmpContact As String
        Dim tmpName As String

        Select Case UCase(e.CommandName)
            Case "REMOVE"
                If Not e.Item.FindControl("lblPriTag").Visible Then iProject.DeleteProjectRole(NZStr(Request.QueryString("PID"), ""), RoleID, "", lblError.Text)
            Case "SETPRIMARY"
                tmpOrg = CType(e.Item.FindControl("lblOrg"), Label).Text
                tmpContact = CType(e.Item.FindControl("rlbCP"), IGWebAppSecure.RedirectLinkButton).Text

                tmpName = IIf(tmpOrg = "", tmpContact, tmpOrg)

                iProject.UpdateProject5(NZStr(Request.QueryString("PID"), ""), Nothing, Nothing, tmpName, RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text)
        End Select

        LoadData()
    End Sub
End Class
