Imports System.Data

' The project's SQL pager: counts the rows of SELECT strFields FROM strFrom WHERE strWhere GROUP BY strGroupBy,
' fetches one page ordered by strOrderBy (strKeyField when empty), binds it to the DataGrid or Repeater, and
' drives the page's pager controls found by ID: cmbPage, ddlPageSize, lblTotalPages, lblResultCount,
' FirstPage, PrevPage, NextPage, LastPage. pnlPaging shows only when there are rows; errors go to lblError.
Public Class DGPaging2

    ''' <summary>
    ''' How GenGrid picks the page: RegenPagingAndGrid and GotoFirstPage go to page 1, the Goto
    ''' values move from the page selected in cmbPage, RegenGridOnly keeps that page, and
    ''' RegenPagingOnly fetches without binding.
    ''' </summary>
    Public Enum Paging
        RegenPagingAndGrid
        RegenGridOnly
        RegenPagingOnly
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

    ''' <summary>
    ''' These SQL parts are joined into the query text as they stand. strOrderBy falls back to
    ''' strKeyField, so at least one of them should be set for the OFFSET query.
    ''' </summary>
    Public strFields As String = "*"
    Public strFrom As String = String.Empty
    Public strWhere As String = String.Empty
    Public strGroupBy As String = String.Empty
    Public strOrderBy As String = String.Empty
    Public strKeyField As String = String.Empty

    Private dg As DataGrid
    Private rpt As Repeater
    Private PageSize As Integer = 10
    Private pnlPaging As Panel
    Private lblError As Label
    ''' <summary>
    ''' The page last fetched. Each GenGrid call replaces it with the new table that ExecSQLDR
    ''' creates.
    ''' </summary>
    Private dtPaging As New DataTable

    Public Sub New(ByVal dg As DataGrid, ByVal pnlPaging As Panel, ByVal lblError As Label)
        Me.New(pnlPaging, lblError)
        Me.dg = dg
        Me.PageSize = dg.PageSize
    End Sub

    Public Sub New(ByVal rpt As Repeater, ByVal PageSize As Integer, ByVal pnlPaging As Panel, ByVal lblError As Label)
        Me.New(pnlPaging, lblError)
        Me.rpt = rpt
        Me.PageSize = PageSize
    End Sub

    ''' <summary>
    ''' pnlPaging must not be Nothing, because GenGrid looks up every pager control through it.
    ''' </summary>
    Public Sub New(ByVal pnlPaging As Panel, ByVal lblError As Label)
        Me.pnlPaging = pnlPaging
        Me.lblError = lblError
    End Sub

    Public Sub GenGrid(ByVal PagingFunc As Paging, Optional ByVal NoBind As Boolean = False, Optional ByVal GotoPage As Integer = -1)
        Dim strError As String = ""
        Dim cmbPage As DropDownList = CType(pnlPaging.FindControl("cmbPage"), DropDownList)
        Dim ddlPageSize As DropDownList = CType(pnlPaging.FindControl("ddlPageSize"), DropDownList)
        Dim RowCount, PageCount, CurPage As Integer

        ' A page size of "" or any non-numeric ddlPageSize value keeps the current size. A size of
        ' zero or less falls back to 10.
        If ddlPageSize IsNot Nothing Then PageSize = NZInt(ddlPageSize.SelectedValue, PageSize)
        If PageSize <= 0 Then PageSize = 10

        ' Wrapping the query in a derived table makes a GROUP BY count groups, not rows. If the
        ' query fails, ExecSQLScalar returns Nothing and the count becomes 0.
        RowCount = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM (SELECT 1 AS X" & SQLFromWhereGroup() & ") T", 240, False, strError))
        ' This is floating-point division. For example, 25 rows at 10 per page gives 2.5, which
        ' rounds up to 3 pages, and 0 rows still gives 1 page.
        PageCount = Math.Max(1, Math.Ceiling(RowCount / PageSize))

        CurPage = IIf(cmbPage Is Nothing, 1, NZInt(cmbPage.SelectedValue, 1))
        Select Case PagingFunc
            Case Paging.RegenPagingAndGrid, Paging.GotoFirstPage : CurPage = 1
            ' The page may leave the valid range here; it is clamped below.
            Case Paging.GotoPrevPage : CurPage -= 1
            Case Paging.GotoNextPage : CurPage += 1
            Case Paging.GotoLastPage : CurPage = PageCount
        End Select
        ' An explicit GotoPage overrides whatever PagingFunc chose.
        If GotoPage > 0 Then CurPage = GotoPage
        ' For example, page 4 of 3 becomes 3 and page 0 becomes 1.
        CurPage = Math.Max(1, Math.Min(CurPage, PageCount))

        If cmbPage IsNot Nothing Then
            ' The list is rebuilt so that its entries always match the current PageCount.
            cmbPage.Items.Clear()
            For i As Integer = 1 To PageCount
                cmbPage.Items.Add(CStr(i))
            Next
            cmbPage.SelectedValue = CStr(CurPage)
        End If
        SetText("lblTotalPages", CStr(PageCount))
        SetText("lblResultCount", CStr(RowCount))
        SetEnabled("FirstPage", CurPage > 1)
        SetEnabled("PrevPage", CurPage > 1)
        SetEnabled("NextPage", CurPage < PageCount)
        SetEnabled("LastPage", CurPage < PageCount)

        ' For page 3 at 10 per page, this skips 20 rows and fetches 10. The page is fetched even
        ' when binding is skipped, so GetPagingDT still returns it.
        ExecSQLDR(GetAllDataSQL() & " OFFSET @p0 ROWS FETCH NEXT @p1 ROWS ONLY", dtPaging, 240, False, strError, {(CurPage - 1) * PageSize, PageSize})

        If PagingFunc <> Paging.RegenPagingOnly And Not NoBind Then
            If dg IsNot Nothing Then
                dg.DataSource = dtPaging
                dg.DataBind()
            ElseIf rpt IsNot Nothing Then
                rpt.DataSource = dtPaging
                rpt.DataBind()
            End If
        End If

        pnlPaging.Visible = RowCount > 0
        ' strError collects the messages from both queries.
        If Len(strError) > 0 And lblError IsNot Nothing Then lblError.Text = strError
    End Sub

    Public Function GetPagingDT() As DataTable
        Return dtPaging
    End Function

    '##Function GetAllDataSQL: the unpaged SELECT in its order, as the grid shows it
    Public Function GetAllDataSQL() As String
        Return "SELECT " & strFields & SQLFromWhereGroup() & " ORDER BY " & IIf(Len(Trim(strOrderBy)) > 0, strOrderBy, strKeyField)
    End Function

    Private Function SQLFromWhereGroup() As String
        ' WHERE and GROUP BY are added only when their text is not blank.
        Return " FROM " & strFrom & IIf(Len(Trim(strWhere)) > 0, " WHERE " & strWhere, "") & IIf(Len(Trim(strGroupBy)) > 0, " GROUP BY " & strGroupBy, "")
    End Function

    Private Sub SetText(ByVal ID As String, ByVal Text As String)
        Dim lbl As Label = TryCast(pnlPaging.FindControl(ID), Label)
        If lbl IsNot Nothing Then lbl.Text = Text
    End Sub

    ''' <summary>
    ''' This accepts any WebControl, so the navigation controls can be buttons or link buttons.
    ''' Missing controls are skipped.
    ''' </summary>
    Private Sub SetEnabled(ByVal ID As String, ByVal Enabled As Boolean)
        Dim ctl As WebControl = TryCast(pnlPaging.FindControl(ID), WebControl)
        If ctl IsNot Nothing Then ctl.Enabled = Enabled
    End Sub

End Class
