' Builds a project dashboard the first time the page is requested. GenStats writes summary text
' into three literals, and LoadData binds up to five active and five pending projects to two
' repeaters. Both methods use the same visibility rule: the user needs a permission-4 security row
' for the module, plus either a matching role or the ViewAll lookup. Status comes from DispOrder,
' where 0 to 99 means active and negative means pending. Page_Load then shows the main panel and,
' depending on the user's access, retargets the admin link and the funnel frame.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iContact

Public Class Prjhome
    Inherits Page

    Dim iColTitle As Short = 0
    Dim iColVer As Short = 1
    Dim iColCmd As Short = 4
    ''' <summary>
    ''' HTML fragment with the TmpltFlag CSS class, used to mark a template in rendered output.
    ''' </summary>
    Dim TemplateFlag As String = "<SPAN class='TmpltFlag'>(Template)</SPAN>"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Everything runs only on the first request; on postbacks the literals and repeaters keep what
    ''' view state restored.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            'Load Stats
            GenStats()
            LoadData()
            ViewState("CurGroup") = "Main"
            LoadContentPage(LoadBookmarksQS())

            ' The checks are nested, so the frame's source changes only when both admin pages are
            ' allowed, and the link is retargeted whenever the listing page is allowed.
            If CheckMyAccess("/iProject/Projects/PJTListing(Admin).aspx", True) Then
                rlbnShowAllPending.URL = "Projects/PJTListing(Admin).aspx?Type=Productions"
                If CheckMyAccess("/iProject/Projects/SalesFunnel(Admin).aspx", True) Then
                    ifSF.Attributes("src") = "Projects/SalesFunnel(Admin).aspx?Type=Productions"
                End If
            End If
        End If
    End Sub

    Private Sub LoadData()
        Dim sSQL As String
        Dim DT As DataTable = Nothing
        Dim DT2 As DataTable = Nothing

        ' The LEFT join keeps projects that have no role rows, so the ViewAll branch can still
        ' admit them. TOP 5 has no ORDER BY, so the database picks which five rows appear.
        sSQL = "SELECT DISTINCT Top 5 P.ProjectID, tblPJTLookup.Description as Status " &
               "FROM tblPJTProjects P " &
               "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID And ModName = 'iProject' AND Permission = 4" &
               " AND " & Session("recipientstring") & " " &
               "LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " &
               "INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " &
               "WHERE (" & GetRolecipientString2("RoleID", -1) & " " &
               " OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Description") & ")) " &
               "AND DispOrder <= 99 and DispOrder >= 0"
        ' The repeater is bound only when rows come back; with zero rows it stays unbound and
        ' renders nothing.
        If ExecSQLDR(sSQL, DT, 240, False, "") > 0 Then
            rptActiveProjects.DataSource = DT
            rptActiveProjects.DataBind()
        End If

        ' The pending list takes the pending count's Sales module and sales-person roles.
        sSQL = "SELECT DISTINCT Top 5 P.ProjectID, tblPJTLookup.Description as Status " &
               "FROM tblPJTProjects P " &
               "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID And ModName = 'Sales' AND Permission = 4" &
               " AND " & Session("recipientstring") & " " &
               "LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " &
               "INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " &
               "WHERE ((" & GetRolecipientString2("RoleID", -1) & " AND RoleType LIKE N'SalesP%') " &
               " OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Description") & ")) " &
               "AND DispOrder < 0"
        If ExecSQLDR(sSQL, DT2, 240, False, "") > 0 Then
            rptPendingProjects.DataSource = DT2
            rptPendingProjects.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Builds the same filter as the matching LoadData query and counts distinct projects. For
    ''' example, "Active" gives module iProject and DispOrder 0 to 99, while "Pending" gives Sales
    ''' and DispOrder below 0.
    ''' </summary>
    Private Function ProjStatusCount(status As String) As Integer
        Dim ModName, Flt, RoleOnlyFlt As String
        RoleOnlyFlt = String.Empty

        If status = "Active" Then
            Flt = "DispOrder <= 99 and DispOrder >= 0"
            ModName = "iProject"
        ElseIf status = "Pending" Then
            Flt = "DispOrder < 0"
            ModName = "Sales"
            ' The leading space and AND let this text sit inside the role parentheses, so the
            ' sales-person limit applies to the role test but not to the ViewAll alternative.
            RoleOnlyFlt = " AND RoleType LIKE N'SalesP%'"
        Else
            ' Any other status leaves the function without a Return, so the caller gets Integer's
            ' default of 0.
            Exit Function
        End If

        Dim sSQL As String = "SELECT Count(Distinct P.ProjectID) " &
                            "FROM tblPJTProjects P " &
                            "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID And ModName = " & SQLQuotes(ModName, DBType.DBStringN) & " AND Permission = 4" &
                            " AND " & Session("recipientstring") & " " &
                            "INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " &
                            "LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " &
                            "WHERE ((" & GetRolecipientString2("RoleID", -1) & RoleOnlyFlt & ") OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Description") & ")) " &
                            "AND " & Flt
        ' The 0 passed to NZInt is the value used when the scalar result is empty.
        Return NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)
    End Function

    Private Sub GenPendingStats()
        Dim cnt As Integer = ProjStatusCount("Pending")

        ' Five is the size of the top lists. A count of 7, for example, produces the "top 5" line
        ' because the repeater shows only five of them.
        If cnt <= 0 Then
            litProjPending.Text = "You have currently no Pending Sales"
        ElseIf cnt <= 5 Then
            litProjPending.Text = "There are " & cnt.ToString & " Pending Sales."
        Else
            litProjPending.Text = "There are " & cnt.ToString & " Pending Sales.<br>These are your top 5:"
        End If
    End Sub

    Private Sub GenActiveCount()
        Dim cnt As Integer = ProjStatusCount("Active")

        If cnt <= 0 Then
            litProjActive.Text = "You have currently no Active Projects"
        ElseIf cnt <= 5 Then
            litProjActive.Text = "There are " & cnt.ToString & " Active Projects."
        Else
            litProjActive.Text = "There are " & cnt.ToString & " Active Projects.<br>These are your top 5:"
        End If
    End Sub

    Private Sub GenProjCount()
        Dim cnt As Integer = ProjCount()

        If cnt <= 0 Then
            litProjCount.Text = "You have currently no Projects"
        Else
            litProjCount.Text = "You have " & cnt.ToString & " Projects in total."
        End If
    End Sub

    ''' <summary>
    ''' Only the security join is applied here, with no role, ViewAll or DispOrder filter, so the
    ''' total can include projects that appear in neither list.
    ''' </summary>
    Private Function ProjCount() As Integer
        Dim sSQL As String = "SELECT COUNT(DISTINCT tblPJTProjects.ProjectID) " &
                             "FROM tblPJTProjects INNER JOIN " &
                             "tblPJTProjectSecurity ON tblPJTProjects.ProjectID = tblPJTProjectSecurity.ProjectID " &
                             "WHERE tblPJTProjectSecurity.ModName = 'iProject' AND tblPJTProjectSecurity.Permission = 4" &
                             " AND " & Session("recipientstring")
        Return NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' Each Gen method sets its own literal independently, so this order only fixes the sequence of
    ''' queries.
    ''' </summary>
    Private Sub GenStats()
        GenActiveCount()
        GenPendingStats()
        GenProjCount()
    End Sub

    Private Sub SetActiveTab(ByVal CurTab As LinkButton)
        ' The current tab's CSS class is "Cur" prefixed to the stored original class; if
        ' OrigGroupCss is absent, the class becomes just "Cur".
        CurTab.CssClass = "Cur" & ViewState("OrigGroupCss")
    End Sub

    Private Sub LoadContentPage(Optional BookmarkQS As String = Nothing)
        divMain.Visible = True
    End Sub

    ''' <summary>
    ''' A missing key makes UrlDecode return Nothing, which concatenates as empty. For example, a
    ''' request with no parameters returns "&amp;pg=&amp;s=&amp;d=".
    ''' </summary>
    Private Function LoadBookmarksQS() As String
        ViewState("CurGroup") = HttpUtility.UrlDecode(Request.QueryString("g"))
        Return "&pg=" & HttpUtility.UrlDecode(Request.QueryString("pg")) &
               "&s=" & HttpUtility.UrlDecode(Request.QueryString("s")) & "&d=" & HttpUtility.UrlDecode(Request.QueryString("d"))
    End Function
End Class
