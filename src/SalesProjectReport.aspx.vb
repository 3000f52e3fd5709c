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
    ''' The grid is rebound even with no rows, so it does not keep the previous results.
    ''' </summary>
    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        Dim dt As DataTable = Nothing

        Dim Params As New List(Of Object)
        Dim strSQL As String = GenSQLQuery(Params)
        Dim strError As String = ""
        ExecSQLDR(strSQL, dt, 240, False, strError, Params.ToArray())
        dgReport.DataSource = dt
        dgReport.DataBind()
    End Sub

    ''' <summary>
    ''' Uses the same query builder as the grid, so the export follows the current filters; with no
    ''' rows the sheet holds only the header.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
        Dim dt As DataTable = Nothing

        Dim Params As New List(Of Object)
        Dim strSQL As String = GenSQLQuery(Params)
        Dim strError As String = ""
        ExecSQLDR(strSQL, dt, 240, False, strError, Params.ToArray())
        SendHTML(dt, "SPExport.xls")
    End Sub

    ''' <summary>
    ''' The report's SELECT from the filters: ID and title, sales (stages below 0) and/or projects (0 and
    ''' above; both or neither give all), a person holding a role on it, and its stage date within the dates.
    ''' The filters' values go into Params, as @p0, @p1... in order.
    ''' </summary>
    Private Function GenSQLQuery(ByVal Params As List(Of Object)) As String
        Dim strWhere As String = ""

        If Len(txtID.Text) > 0 Then strWhere &= " AND P.ProjectID LIKE @p" & Params.Count : Params.Add(txtID.Text & "%")
        If Len(txtTitle.Text) > 0 Then strWhere &= " AND P.Title LIKE @p" & Params.Count : Params.Add("%" & txtTitle.Text & "%")
        If chkSales.Checked <> chkProjects.Checked Then strWhere &= IIf(chkSales.Checked, " AND LKPS.DispOrder < 0", " AND LKPS.DispOrder >= 0")
        If Len(ddlPersons.SelectedValue) > 0 Then
            strWhere &= " AND EXISTS (SELECT 1 FROM tblPJTProjectRoles PR INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID" & _
                " INNER JOIN tblCtcPersons PER ON PER.PersonID = R.PersonID WHERE PR.ProjectID = P.ProjectID" & _
                " AND PER.DisplayName = @p" & Params.Count & ")"
            Params.Add(ddlPersons.SelectedValue)
        End If
        If dteFrom.SelectedDate.HasValue Then strWhere &= " AND P.StatusDate >= @p" & Params.Count : Params.Add(dteFrom.SelectedDate.Value.Date)
        If dteTo.SelectedDate.HasValue Then strWhere &= " AND P.StatusDate < @p" & Params.Count : Params.Add(dteTo.SelectedDate.Value.Date.AddDays(1))

        Return "SELECT P.ProjectID, P.Title, P.Client, LKPT.Description AS Type, LKPS.Description AS Status, P.StatusDate, " & _
            "P.EstValue, P.DragOnSales, P.EstSaleClosure, P.EstSaleConfidence " & _
            "FROM tblPJTProjects P " & _
            "INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = '' " & _
            "LEFT OUTER JOIN tblPJTLookup LKPT ON LKPT.LookupCat = 'ProjectType' AND LKPT.LookupKey = J.Type " & _
            "INNER JOIN tblPJTLookup LKPS ON LKPS.LookupCat = 'Status' AND LKPS.LookupKey = P.Status " & _
            "WHERE 1 = 1" & strWhere & " ORDER BY P.ProjectID"
    End Function
End Class
