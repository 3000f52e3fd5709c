Imports System.Web
Imports System.Web.UI.WebControls
Imports iKnowledgeBase
Imports iKnowledgeBase.KBAPI

Public Class PJTFiles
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
        'Put user code to initialize the page here
        lblError.Text = ""
        If Not IsPostBack Then
            ' The files are the project's: only those with the View right on it see them.
            If Not HavePermission(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), "iProject", Permission.View) Then qafAdd.Visible = False : lblError.Text = "You do not have permission to view this record." : Exit Sub
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim sSecurity As String

        ' The project's InfoID ties the attach control to it; a missing project gives 0, which
        ' LoadFIDG treats as nothing to show.
        qafAdd.InfoID = NZInt(ExecSQLScalar("SELECT InfoID FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN)), 0)
        sSecurity = "SELECT InfoID FROM tblKBNuggetSecurity WHERE (" & HttpContext.Current.Session("RecipientString") & ") AND (Permission = 4) AND InfoID =" & qafAdd.InfoID
        LoadFIDG()
    End Sub

    Private Sub LoadFIDG()
        Dim dt As DataTable
        Dim dr As DataRow
        Dim sProjTitle As String
        If qafAdd.InfoID > 0 Then
            dt = Nothing
            GetNuggetFilesDT2(qafAdd.InfoID, dt)
            For Each dr In dt.Rows
                ' DName is rewritten in place into the HTML the grid shows, for example Downloaded
                ' <B>3</B> times with the last downloader and a date formatted as d MMM yyyy
                ' HH:mm.
                If NZInt(dr("TotalDLs")) > 0 Then
                    dr("DName") = "Downloaded <B>" & dr("TotalDLs") & "</B> times;<BR>Last D/L by <B>" & dr("DName") & "</B> on <B>" & Format(dr("LastDate"), "d MMM yyyy HH:mm") & "</B>"
                Else
                    dr("DName") = "No downloads"
                End If
            Next
            dgFiles.DataSource = dt
            dgFiles.DataBind()

            ' Postbacks reach here only through upload, delete or InfoID-change events, and only
            ' those refresh the nugget text from the current file list.
            If IsPostBack Then
                Dim sSummary As String = String.Empty

                For Each dr In dt.Rows
                    ' Each entry is built as ", name (details)", so Mid from position 3 drops the
                    ' leading comma and space and caps the summary at 1500 characters.
                    sSummary = sSummary & ", " & dr("FileName")
                    If Len(NZStr(dr("Details"), "")) > 0 Then
                        sSummary = sSummary & " (" & NZStr(dr("Details"), "") & ")"
                    End If
                Next

                ' The title is trimmed so the whole string stays within 90 characters. With
                ' ProjectID P1 and a 90-character title, 90 > 85, so 82 characters plus "..." plus
                ' " (P1)" give 90.
                sProjTitle = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(Title) > 87 - LEN(ProjectID) THEN LEFT(Title,84 - LEN(ProjectID)) + '...' ELSE Title END + ' (' + ProjectID + ')' FROM tblPJTProjects WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN)), "")
                UpdateNugget(qafAdd.InfoID, "Files for " & sProjTitle, sProjTitle, Mid(sSummary, 3, 1500), lblError.Text)
            End If
        End If
    End Sub

    Private Sub dgFiles_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' ItemCreated also runs when rows are rebuilt from view state on postback, so each
            ' row's upload control gets its handler again before its upload event can fire and
            ' reload the grid.
            AddHandler CType(e.Item.FindControl("qafUpdate"), QuickAttachFile).OnFileUploaded, AddressOf qafUpdate_OnFileUploaded
        End If
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Dim sKeys() As String
        Select Case e.CommandName
            Case "Download"
                KBAPI.DownloadFile(NZInt(e.CommandArgument))
            Case "Delete"
                ' Delete arguments carry two keys joined by |, such as 12|34. Reloading
                ' afterwards, on this postback, also refreshes the nugget summary.
                sKeys = Split(NZStr(e.CommandArgument, ""), "|")
                KBAPI.DelNuggetFile(sKeys(0), sKeys(1))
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
        ' -1 is ignored. Any other InfoID is stored on the project as the eighth argument of
        ' UpdateProject5, and the grid reloads only when that call returns a positive value.
        If qafAdd.InfoID = -1 Then
            Exit Sub
        End If

        If UpdateProject5(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), , , , , , , qafAdd.InfoID, , , , , , lblError.Text) > 0 Then
            LoadFIDG()
        End If
    End Sub
End Class
