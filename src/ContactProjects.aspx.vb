''' <summary>
''' Shows a paged grid of the projects linked to the person whose ID arrives in the PID query
''' string. The first request hides the organisation table and builds both the pager and the grid.
''' After that, the four navigation buttons and the page dropdown each call LoadData with a
''' different paging action. LoadData therefore sets up the query settings again on every postback
''' before GenGrid runs. Errors are written to the log and nothing else is changed.
''' </summary>
Public Class ContactProjects
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only the first request builds the grid here; on postbacks the event handlers rebuild it
        ' through LoadData.
        If Not IsPostBack Then
            tblOrg.Visible = False

            LoadData(DGPaging2.Paging.RegenPagingAndGrid)
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingFunc As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid, Optional ByVal RefreshDG As Boolean = True)
        ' A new pager is made on each call and bound to the grid, the paging panel and the label
        ' it reports errors to.
        Dim myPaging As New DGPaging2(dgProjects, pnlPaging, lblError)

        Try
            myPaging.strFields = "SP.[ProjectID],SP.[Title],SP.[Client],SP.[Status]"
            myPaging.strFrom = "[vwPJTSales_Projects] SP"
            myPaging.strKeyField = "ProjectID"
            ' The PID value goes through NZInt, with a fallback of 0, before it is joined into the
            ' filter that the scalar function evaluates for each project row.
            myPaging.strWhere = "dbo.fnPJT_IsMyProject_PersonID(SP.[ProjectID], " & NZInt(Request.QueryString("PID"), 0) & ",'')=1"
            myPaging.strOrderBy = "SP.[ProjectID] DESC"

            myPaging.GenGrid(PagingFunc, False, -1)

            'Original Running Index
            iProject.HighlightRowOnHover(Page, dgProjects)

            ' The grid is shown only when the paging panel is visible after GenGrid.
            dgProjects.Visible = pnlPaging.Visible

            If dgProjects.Items.Count = 0 Then
                lblError.Text = "No records found."
            End If
        Catch ex As Exception
            ' On failure the grid keeps whatever state it had, and this handler sets no message on
            ' lblError.
            iProject.FileLog2("ContactProjects->LoadData->ex.Message=" & ex.Message, 0)
            Exit Sub
        End Try
    End Sub


    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

End Class
