' Shows a sales outlook table with one column per month between two chosen dates, and for each
' month the summed estimated value and drag-on sales of projects expected to close then. On every
' request the page runs LoadData, which checks the dates, sums the figures per month into dtValue
' and then binds one row per month to rptMthName. As each month binds, rptMthName_ItemDataBound
' finds that month's totals in dtValue and appends one table cell to each of the two literals. So
' dtValue must be filled before the month repeater binds.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SalesOutlook
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents ddlConfidence As iControls.iDropDownList
    Protected WithEvents ddlProjectType As iControls.iDropDownList
    Protected WithEvents txtStartDate As Telerik.Web.UI.RadDatePicker
    Protected WithEvents txtEndDate As Telerik.Web.UI.RadDatePicker
    Protected WithEvents rptMthName As System.Web.UI.WebControls.Repeater
    Protected WithEvents litEstValue As System.Web.UI.WebControls.Literal
    Protected WithEvents litDragOn As System.Web.UI.WebControls.Literal
    Protected WithEvents rptSumEstValue As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptSumDragOn As System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' Holds the monthly totals; LoadData fills it and rptMthName_ItemDataBound reads it.
    ''' </summary>
    Protected dtValue As DataTable

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Moves back Now.Day - 1 days to the first of the current month, so on the 17th it
            ' subtracts 16 days.
            txtStartDate.SelectedDate = DateAdd(DateInterval.Day, 0 - Now.Day + 1, Now)
            ' The end date is the start date plus three months less one day, so a start of 1
            ' Mar gives an end of 31 May.
            txtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, CDate(txtStartDate.SelectedDate)))

            ddlProjectType.ConnectionString = ConnStr
            ddlProjectType.Populate(True, "All", "")

            ddlConfidence.ConnectionString = ConnStr
            ddlConfidence.Populate(True, "All", "")
        End If

        ' Runs on postbacks too, so a dropdown change calls LoadData here and again in its
        ' handler.
        LoadData()
    End Sub


    Private Sub LoadData()
        ' Clearing the label first means an earlier date error disappears once the dates are
        ' valid.
        lblError.Text = ""
        If txtEndDate.SelectedDate < txtStartDate.SelectedDate Then
            lblError.Text &= "Error! You cannot choose an end date earlier than the start date!"
            Exit Sub
        ElseIf txtStartDate.SelectedDate > txtEndDate.SelectedDate Then
            lblError.Text &= "Error! You cannot choose an start date later than the end date!"
            Exit Sub
        End If

        Dim confidence As String = String.Empty
        If Len(ddlConfidence.SelectedValue) > 0 Then confidence = " AND tblPJTProjects.EstSaleConfidence = " & SQLQuotes(ddlConfidence.SelectedValue, DBType.DBStringN)

        ' The inner query rebuilds each EstSaleClosure as the first of its month, so 17 Apr 2024
        ' becomes '1 APR 2024' and all April closures group together. Style 106 then renders
        ' Months as "01 Apr 2024" text.
        Dim strQuery As String = "SELECT SUM(DragOnSales) AS DragOnMthly, SUM(EstValue) AS EstValueMthly, CONVERT(NVARCHAR,Months,106) AS Months FROM " & _
            "(SELECT DragOnSales, EstValue, " & _
            "CAST('1 ' + CASE DATEPART(mm, EstSaleClosure) " & _
            "WHEN 1 THEN 'JAN' WHEN 2 THEN 'FEB' WHEN 3 THEN 'MAR' WHEN 4 THEN 'APR' WHEN 5 THEN 'MAY' WHEN 6 THEN 'JUN' " & _
            "WHEN 7 THEN 'JUL' WHEN 8 THEN 'AUG' WHEN 9 THEN 'SEP' WHEN 10 THEN 'OCT' WHEN 11 THEN 'NOV' WHEN 12 THEN 'DEC' " & _
            "END + ' ' + CAST(DATEPART(yyyy, EstSaleClosure) AS NVARCHAR) AS DATETIME) AS Months " & _
            "FROM dbo.tblPJTProjects" & IIf(Len(ddlProjectType.SelectedValue) > 0, " INNER JOIN tblPJTProjectJobs ON tblPJTProjects.ProjectID = tblPJTProjectJobs.ProjectID AND tblPJTProjectJobs.Job = N'' AND tblPJTProjectJobs.Type = " & SQLQuotes(ddlProjectType.SelectedValue, DBType.DBStringN), "") & _
            " INNER JOIN tblPJTLookup ON tblPJTProjects.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' AND tblPJTLookup.DispOrder < 0 WHERE (EstSaleClosure BETWEEN '" & Format(txtStartDate.SelectedDate, "d MMM yyyy") & "' AND '" & Format(txtEndDate.SelectedDate, " d MMM yyyy") & "')" & confidence & " ) a " & _
            "GROUP BY Months ORDER BY Months"

        ' Must come before the month binding below, because the item handler filters dtValue.
        ExecSQLDR(strQuery, dtValue, 240, False, "")

        Dim dtMth As DataTable = Nothing

        ' Each sno value gives the start date plus sno - 1 months. For 1 Mar to 31 May, sno 1 to 3
        ' give 1 Mar, 1 Apr and 1 May, and sno 4 gives 1 Jun, which falls outside the range.
        strQuery = "SELECT DATEADD(mm,sno-1,'" & Format(txtStartDate.SelectedDate, "d MMM yyyy") & "') as Mth FROM tblCtcSerialNo WHERE DATEADD(mm,sno-1,'" & Format(txtStartDate.SelectedDate, "d MMM yyyy") & "') BETWEEN '" & Format(txtStartDate.SelectedDate, "d MMM yyyy") & "' AND '" & Format(txtEndDate.SelectedDate, "d MMM yyyy") & "' ORDER BY DATEADD(mm,sno-1,'" & Format(txtStartDate.SelectedDate, "d MMM yyyy") & "')"
        If ExecSQLDR(strQuery, dtMth, 240, False, "") > 0 Then
            ' Emptied before binding because the item handler appends cells. Without this, the
            ' second LoadData on a postback would double the cells.
            litEstValue.Text = "" : litDragOn.Text = ""

            rptMthName.DataSource = dtMth
            rptMthName.DataBind()
        End If

    End Sub

    Private Sub ddlConfidence_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlConfidence.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub ddlProjectType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProjectType.SelectedIndexChanged
        LoadData()
    End Sub


    Private Sub rptMthName_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptMthName.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            ' Matches on the month-and-year tail, so "Apr 2024" finds the row whose Months is "01
            ' Apr 2024".
            Dim rows As DataRow() = dtValue.Select("Months LIKE '%" & Format(e.Item.DataItem("Mth"), "MMM yyyy") & "'")

            ' Months with no matching row or a null total show "(-)".
            Dim forecastValue As String = "(-)"
            Dim dragonValue As String = "(-)"

            If rows.Length > 0 Then
                If IsNumeric(rows(0)("EstValueMthly")) Then
                    forecastValue = Format(NZDec(rows(0)("EstValueMthly"), CDec(0)), "$#,##0.00")
                End If

                If Not IsDBNull(rows(0)("DragOnMthly")) Then
                    dragonValue = Format(NZDec(rows(0)("DragOnMthly"), CDec(0)), "$#,##0.00")
                End If
            End If

            ' Each bound month adds one right-aligned cell, so the cells line up with the month
            ' headings in order.
            litEstValue.Text &= "<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "cellOutLine" & Chr(34) & ">" & forecastValue & "</td>"
            litDragOn.Text &= "<td align=" & Chr(34) & "right" & Chr(34) & " class=" & Chr(34) & "cellOutLine" & Chr(34) & ">" & dragonValue & "</td>"
        End If
    End Sub
End Class
