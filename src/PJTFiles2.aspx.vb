Imports iKnowledgeBase
Imports iProject.modData
Imports iKnowledgeBase.KBAPI
Imports IGWebAppSecure.Main


''' <summary>
''' Shows a project's attached files in a grid and keeps the knowledge-base entry that holds them in
''' step with the project. On first load, Page_Load checks view permission for the project named by
''' the PID query string. It then puts the project's InfoID into qafAdd, sets column and attach-area
''' visibility from the session's recipient string, binds the grid and lists any overdue invoices.
''' Uploads, deletions and an InfoID change all rebind through LoadFIDG. On postbacks, LoadFIDG also
''' rewrites the entry's title and summary from the current file list. qafAdd.InfoID is the state
''' every handler reads.
''' </summary>
Public Class PJTFiles2
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request, so a message shows only on the request that set it.
        lblError.Text = ""
        If Not IsPostBack Then
            ' The files are the project's: only those with the View right on it see them.
            If Not HavePermission(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), "iProject", Permission.View) Then qafAdd.Visible = False : lblError.Text = "You do not have permission to view this record." : Exit Sub
            LoadData()
            ' litInvErr.Text and litRecID.Text are properties passed ByRef, so VB writes back
            ' whatever LoadInvoice assigns; with no overdue invoices they keep their earlier
            ' values.
            If Len(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), ""))) > 0 Then LoadInvoice(litInvErr.Text, litRecID.Text)
        End If
    End Sub

    Private Sub LoadData()
        ' A missing project or null InfoID gives 0, which makes LoadFIDG skip binding.
        qafAdd.InfoID = NZInt(ExecSQLScalar("SELECT InfoID FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN), 240, False, ""), 0)
        Dim sSQL As String = ("SELECT InfoID FROM tblKBNuggetSecurity WHERE (" & HttpContext.Current.Session("RecipientString") & ") AND (Permission = 4) AND InfoID =" & qafAdd.InfoID)
        ' InStr returns 0 when "Customer" is absent, so this branch serves non-customer sessions,
        ' which see columns 5 to 7 and the attach area; customers lose columns 6 and 7 and the
        ' attach area, while column 5 keeps its markup setting.
        If InStr(NZStr(HttpContext.Current.Session("RecipientString"), ""), "Customer") < 1 Then
            dgFiles.Columns(5).Visible = True
            dgFiles.Columns(6).Visible = True
            dgFiles.Columns(7).Visible = True
            attach.Attributes.Item("style") = ("DISPLAY: block; ")
        Else
            attach.Attributes.Item("style") = ("DISPLAY: none; ")
            dgFiles.Columns(6).Visible = False
            dgFiles.Columns(7).Visible = False
        End If
        LoadFIDG()
    End Sub

    Private Sub LoadFIDG()
        ' If we have a nugget, load to the File Attach grid.
        If qafAdd.InfoID > 0 Then
            Dim dtFiles As DataTable = Nothing
            ' GetNuggetFilesDT2 fills dtFiles through its ByRef argument.
            GetNuggetFilesDT2(qafAdd.InfoID, dtFiles, "")
            For Each drFile As DataRow In dtFiles.Rows
                If NZInt(drFile("TotalDLs"), 0) > 0 Then
                    ' DName is overwritten in place with HTML: the download count, the last
                    ' downloader, and the last date as day, short month, year and 24-hour time.
                    drFile("DName") = "Downloaded <B>" & drFile("TotalDLs") & "</B> times;<BR>Last D/L by <B>" & drFile("DName") & "</B> on <B>" & Format(drFile("LastDate"), "d MMM yyyy HH:mm") & "</B>"
                Else
                    drFile("DName") = "No downloads"
                End If
            Next
            dgFiles.DataSource = dtFiles
            dgFiles.DataBind()
            ' Only postbacks (upload, delete or InfoID change) rewrite the entry; the first load
            ' only displays.
            If IsPostBack Then
                Dim sSummary As String = String.Empty
                For Each drFile As DataRow In dtFiles.Rows
                    ' Each file adds ", name", plus " (details)" when details exist.
                    sSummary &= ", " & drFile("FileName")
                    If Len(NZStr(drFile("Details"), "")) > 0 Then
                        sSummary &= " (" & NZStr(drFile("Details"), "") & ")"
                    End If
                Next
                ' With a 7-character ProjectID, a title longer than 80 characters is cut to 77
                ' plus "...", so the result with " (ID)" is at most 90 characters.
                Dim ProjTitle As String = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(Title) > 87 - LEN(ProjectID) THEN LEFT(Title,84 - LEN(ProjectID)) + '...' ELSE Title END + ' (' + ProjectID + ')' FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN), 240, False, ""), "")
                ' Mid from position 3 drops the leading ", " and caps the summary at 1500
                ' characters; no files give an empty summary.
                UpdateNugget(qafAdd.InfoID, "Files for " & ProjTitle, ProjTitle, Mid(sSummary, 3, 1500), lblError.Text)
            End If
        End If
    End Sub

    Private Sub dgFiles_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' ItemCreated runs on every request, including postbacks that rebuild rows from view
            ' state, so each row's upload control is wired before its event fires.
            AddHandler CType(e.Item.FindControl("qafUpdate"), QuickAttachFile).OnFileUploaded, AddressOf qafUpdate_OnFileUploaded
        End If
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Select Case e.CommandName
            Case "Download"
                Dim FileID As Integer = NZInt(e.CommandArgument, 0)
                DownloadFile(FileID, False, "")
            Case "Delete"
                ' CommandArgument is expected as "InfoID|FileID"; CType throws if either part is
                ' missing or not numeric.
                Dim FileDetails As String() = Split(NZStr(e.CommandArgument, ""), "|")
                Dim InfoID As Integer = CType(FileDetails(0), Integer)
                DelNuggetFile(InfoID, CType(FileDetails(1), Integer), "")
                ' Rebinding here is a postback, so the entry summary is rewritten too.
                LoadFIDG()
        End Select
    End Sub

    Private Sub qafUpdate_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs)
        LoadFIDG()
    End Sub

    Private Sub qafAdd_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafAdd.OnFileUploaded
        LoadFIDG()
    End Sub

    Private Sub qafAdd_OnInfoIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafAdd.OnInfoIDChange
        ' -1 is ignored; any other value is written to the project.
        If qafAdd.InfoID = -1 Then
            Exit Sub
        End If
        ' The new InfoID goes into one argument slot with Nothing in the rest; the grid reloads
        ' only when the call returns a positive count.
        If UpdateProject5(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(qafAdd.InfoID), Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then
            LoadFIDG()
        End If
    End Sub

    Private Sub LoadInvoice(ByRef Invoices As String, ByRef Records As String)
        ' Selects this project's invoices that still have an unpaid remainder and whose pay-by
        ' date has passed.
        Dim strSQL As String = "SELECT i.RecID FROm tblBPInvoices i INNER JOIN vwBPInvoiceAmtCalc v ON v.RecID = i.RecID AND Remainder > 0 " &
            "WHERE PayByDate < GetDate() AND ProjectName = " + SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN)

        Dim dtIDs As DataTable = Nothing
        ExecSQLDR(strSQL, dtIDs, 240, False, "")
        If dtIDs.Rows.Count > 0 Then
            Invoices = "You currently have outstanding invoices for this project that are overdue (See below for list)." & _
            "<br>To minimize service disruption, please check with accounts about payment, thank you!"
            Records = "<br><br>"
            For i As Integer = 0 To dtIDs.Rows.Count - 1
                Records = Records & "Invoice No.: " & NZStr(dtIDs.Rows(i).Item("RecID"), "") & "<br>"
            Next i
        End If
    End Sub

End Class
