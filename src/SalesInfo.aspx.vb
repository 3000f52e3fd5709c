' Edits the sales estimates and remarks of one project, whose ID arrives in the PID query string
' and is held in a hidden field for later postbacks. LoadData fills the form from the project row
' and from the project's job with an empty Job name. Save validates, writes the project fields and
' then the remarks, and reformats the money boxes, while Revert reloads from the database. Get
' from Quote only fills the estimated value box, which Save must still store.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls

Public Class SalesInfo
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
    Protected WithEvents lblPageHeader As Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' The hidden field keeps the ID because Save, Revert and Get from Quote all run on
            ' postbacks that skip this block.
            hProjectID.Value = HttpUtility.UrlDecode(Request.QueryString("PID"))
            ddlConfidence.ConnectionString = ConnStr
            ddlConfidence.Populate(True, "Select Confidence", "")
            LoadData()
        End If
        ' Page_Load runs before click handlers, so a message shows only on the postback that set
        ' it.
        lblError.Text = ""
    End Sub
    Private Sub LoadData()
        Dim sSQL As String = "SELECT EstValue, DragOnSales, EstSaleClosure, Source, EstSaleConfidence FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(hProjectID.Value, DBType.DBStringN)
        Dim dt As DataTable
        Dim dtr As DataRow
        Dim sRemarks As String
        dt = New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            dtr = dt.Rows(0)
            ' Non-numeric or null amounts leave the box empty rather than showing zero.
            If IsNumeric(dtr("EstValue")) Then txtEstValue.Text = Format(dtr("EstValue"), "$#,##0.00") Else txtEstValue.Text = ""
            If IsNumeric(dtr("DragOnSales")) Then txtDragOn.Text = Format(dtr("DragOnSales"), "$#,##0.00") Else txtDragOn.Text = ""
            ' Round-tripping through d MMM yyyy text drops any time of day from the stored date.
            If IsDate(dtr("EstSaleClosure")) Then txtDateClosure.SelectedDate = CDate(Format(dtr("EstSaleClosure"), "d MMM yyyy")) Else txtDateClosure.SelectedDate = Nothing
            If Len(NZStr(dtr("Source"), "")) > 0 Then txtSource.Text = dtr("Source") Else txtSource.Text = ""
            AssignDDLValue(dtr("EstSaleConfidence"), ddlConfidence, True, "", 0)
            dtr = Nothing
        End If
        'Get the remarks
        sSQL = "SELECT Remarks FROM tblPJTProjectJobs WHERE Job = N'' AND ProjectID = " & SQLQuotes(hProjectID.Value, DBType.DBStringN)
        ' A missing job row and null remarks both leave the box empty.
        sRemarks = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        If Len(sRemarks) > 0 Then txtRemarks.Text = sRemarks Else txtRemarks.Text = ""
    End Sub
    Private Sub lbnSave_Click(sender As Object, e As EventArgs) Handles lbnSave.Click
        Me.Page.Validate()
        If Not Me.Page.IsValid Then Exit Sub
        Dim iRet
        ' The closure date is required even when the page validators pass.
        If txtDateClosure.SelectedDate Is Nothing Then
            lblError.Text = "Invalid Estimated Closure of Sales Date"
            Exit Sub
        End If
        Dim sEstValue As String = ""
        ' Non-numeric text is sent as an empty string, and numeric text as the decimal value.
        If IsNumeric(txtEstValue.Text) Then sEstValue = NZDec(txtEstValue.Text, Decimal.Zero)
        Dim sDragOn As String = ""
        If IsNumeric(txtDragOn.Text) Then sDragOn = NZDec(txtDragOn.Text, Decimal.Zero)
        iRet = UpdateProject5(hProjectID.Value, , , , , , , , sEstValue, sDragOn, IIf(txtDateClosure.SelectedDate Is Nothing, "", Format(txtDateClosure.SelectedDate, "d MMM yyyy")), txtSource.Text, ddlConfidence.SelectedValue, lblError.Text)
        ' Remarks are written only after the project update returns a positive result. The success
        ' alert needs both updates to succeed.
        If iRet > 0 Then
            iRet = UpdateJob(hProjectID.Value, "", , txtRemarks.Text, , lblError.Text)
            If iRet > 0 Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "saved", "<script>alert('Values have been saved successfully.');</script>")
        End If
        ' Reformatting runs whether or not the save succeeded.
        If IsNumeric(txtDragOn.Text) Then txtDragOn.Text = Format(NZDec(txtDragOn.Text, Decimal.Zero), "$#,##0.00")
        If IsNumeric(txtEstValue.Text) Then txtEstValue.Text = Format(NZDec(txtEstValue.Text, Decimal.Zero), "$#,##0.00")

    End Sub

    Private Sub lbnRevert_Click(sender As Object, e As EventArgs) Handles lbnRevert.Click
        LoadData()
    End Sub

    Private Sub lbnGetFromQuote_Click(sender As Object, e As EventArgs) Handles lbnGetFromQuote.Click
        Dim sQuoteTotal As String
        Dim sSQL As String

        ' This sums the grand totals of non-cancelled quotes whose ProjectName holds this project
        ' ID. If none match, GROUP BY returns no row, so the result is empty and the alert shows.
        sSQL = "SELECT SUM(vwBPQuoteAmtCalc.GrandTotal) AS QuoteTotal FROM vwBPQuoteAmtCalc INNER JOIN tblBPQuotes ON vwBPQuoteAmtCalc.RecID = tblBPQuotes.RecID WHERE (tblBPQuotes.ProjectName = " & SQLQuotes(hProjectID.Value, DBType.DBStringN) & ") AND (tblBPQuotes.Status <>  N'Cancelled') GROUP BY tblBPQuotes.ProjectName"

        sQuoteTotal = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        If Len(sQuoteTotal) > 0 Then
            txtEstValue.Text = Format(NZDec(sQuoteTotal, Decimal.Zero), "$#,##0.00")
        Else
            ' The ID is JavaScript-encoded because it sits inside a quoted alert string.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nonefound", "<script>alert('No valid Quotes are associated with " & HttpUtility.JavaScriptStringEncode(hProjectID.Value) & "');</script>")
        End If

    End Sub

End Class
