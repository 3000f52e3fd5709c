Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Imports bizCubeMain
Imports iControls

Imports System.Data

Imports ICtcFinance
Imports IGWebAppSecure

Imports Telerik.Web.UI

Imports iContact

Partial Class SalesProjectReport
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.Page.IsPostBack Then
            ' Lists each display name once for every person holding a role on any project.
            ddlPersons.SQLString = "SELECT Distinct(tblCtcPersons.DisplayName) as Person FROM tblPJTProjects " & _
            "INNER JOIN tblPJTProjectRoles ON tblPJTProjects.ProjectID = tblPJTProjectRoles.ProjectID " & _
            "INNER JOIN tblCtcRoles ON tblPJTProjectRoles.RoleID = tblCtcRoles.RoleID " & _
            "INNER JOIN tblCtcPersons ON tblCtcRoles.PersonID = tblCtcPersons.PersonID"
            ddlPersons.ConnectionString = ConnStr
            ddlPersons.Populate(True, "- Select a person -", "")
        End If
    End Sub
    ''' <summary>
    ''' With no rows the grid is not rebound, so it keeps the previous results from view state.
    ''' </summary>
    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        Dim dt As DataTable = Nothing

        Dim strSQL As String = GenSQLQuery()
        Dim strError As String = ""
        If ExecSQLDR(strSQL, dt, 240, False, strError) > 0 Then
            dgReport.DataSource = dt
            dgReport.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same query builder as the grid, so the export follows the current filters; nothing
    ''' is sent when no rows return.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
        Dim dt As DataTable = Nothing

        Dim strSQL As String = GenSQLQuery()
        Dim strError As String = ""
        If ExecSQLDR(strSQL, dt, 240, False, strError) > 0 Then
            SendHTML(dt, "SPExport.xls")
        End If
    End Sub
End Class
