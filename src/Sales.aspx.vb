' On first load the page fills three count messages and two top-five lists of projects the current
' user may view, then shows the main panel and points the admin links at admin pages when the user
' has access. The counts come from ProjStatusCount and ProjCount and the lists from LoadData. Each
' query filters on the session's "recipientstring" clause, the role clause and the ViewAll lookup
' setting. Active means a status display order from 0 to 99 under the iProject module. Pending
' means a negative display order under the Sales module, limited to roles whose type starts with
' SalesP. Postbacks rebuild nothing.
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Imports bizCubeMain
Imports iControls

Imports System.Data
Imports System.Drawing

Imports ICtcFinance
Imports IGWebAppSecure

Imports Telerik.Web.UI

Imports iContact
Imports FarPoint.Web.Spread
Imports System.Web.UI.HtmlControls

Public Class SalesHome
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lbnMainNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnShowAllPending As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnShowActive As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnShowPending As System.Web.UI.WebControls.LinkButton
    Protected WithEvents rlbnActiveProjects As IGWebAppSecure.RedirectLinkButton
    Protected WithEvents rlbnPendingProjects As IGWebAppSecure.RedirectLinkButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private iColTitle As Int16 = 0, iColVer As Int16 = 1, iColCmd As Int16 = 4
    Private TemplateFlag As String = "<SPAN class='TmpltFlag'>(Template)</SPAN>"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            GenStats()
            LoadData()
            ' This value does not last: LoadBookmarksQS on the next line replaces it with the
            ' decoded "g" query value.
            Me.ViewState("CurGroup") = "Main"
            LoadContentPage(LoadBookmarksQS())
            ' The funnel frame is checked only when the user can reach the admin listing. Without
            ' that access, both the link and the frame keep the targets set in markup.
            if CheckMyAccess("/iProject/Projects/SalesListing(Admin).aspx", True) then
                rlbnShowAllPending.URL = "Projects/SalesListing(Admin).aspx?Type=Sales"
                If CheckMyAccess("/iProject/Projects/SalesFunnel(Admin).aspx", True) Then 
                    ifSF.Attributes("src") = "Projects/SalesFunnel(Admin).aspx?Type=Sales"
                End if
            End if 
        End If
    End Sub

    Private Sub LoadData()
        'Load projects
        Dim dt As DataTable = Nothing, dt1 As DataTable = nothing 
        ' The security join keeps projects the session's recipients may view under iProject. The
        ' left join to roles lets either the role clause or the ViewAll setting admit a project.
        ' The lookup join supplies the status text and the DispOrder used for the active range.
        Dim strSQL As String = "SELECT DISTINCT Top 5 P.ProjectID, tblPJTLookup.Description as Status FROM tblPJTProjects P " & _
            "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID " & _
            "And ModName = 'iProject' AND Permission = " & Permission.View & " AND " & Session.Item("recipientstring") & _
            " LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " & _
            "INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " & _
            "WHERE (" & GetRolecipientString2("RoleID", -1) & _
                "  OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Description") & "))" & _
            " AND DispOrder <= 99 and DispOrder >= 0"

        Dim strError As String = ""
        ' The repeater is bound only when ExecSQLDR returns a positive value. Otherwise it keeps
        ' its markup content, and the message from GenActiveCount stands alone.
        If ExecSQLDR(strSQL, dt, 240, False, strError) > 0 Then
            rptActiveProjects.DataSource = dt
            rptActiveProjects.DataBind()
        End If

        ' Pending list uses the same joins with negative display orders, and the pending count's
        ' Sales module and sales-person roles.
        strSQL = "SELECT DISTINCT Top 5 P.ProjectID, tblPJTLookup.Description as Status FROM tblPJTProjects P " & _
            "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID " & _
            "And ModName = 'Sales' AND Permission = " & Permission.View & " AND " & Session.Item("recipientstring") & _
            " LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " & _
            "INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " & _
            "WHERE ((" & GetRolecipientString2("RoleID", -1) & " AND RoleType LIKE N'SalesP%')" & _
            "  OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Description") & "))" & _
            " AND DispOrder < 0"

        ' This is reset so that the pending query starts with an empty error string.
        strError = ""
        If ExecSQLDR(strSQL, dt1, 240, False, strError) > 0 Then
            rptPendingProjects.DataSource = dt1
            rptPendingProjects.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Any status other than "Active" or "Pending" exits early, so the function returns the Integer
    ''' default of 0. For "Pending", the module becomes Sales, the range becomes DispOrder &lt; 0
    ''' and the SalesP role test is appended. That test sits inside the parentheses, so it narrows
    ''' only the role branch and not the ViewAll branch.
    ''' </summary>
    Private Function ProjStatusCount(byval status As String) As Integer
        Dim strSQL As String , cache as integer = 240
        Dim app As String
        dim roleType As String = string.Empty
        Dim strStatus As String

        if status = "Active" then
            strStatus = "DispOrder <= 99 and DispOrder >= 0"
            app = "iProject"
        ElseIf status = "Pending" then
            strStatus = "DispOrder < 0"
            app = "Sales"
            roleType = " AND RoleType LIKE N'SalesP%'"
        Else
            Exit Function
        End If
        strSQL = "SELECT Count(Distinct P.ProjectID) FROM tblPJTProjects P " & _
        "INNER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = P.ProjectID And ModName = " & SQLQuotes(app, DBType.DBStringN) & _
                " AND Permission = " & Permission.View & " AND " & Session.Item("recipientstring") & _
       " INNER JOIN tblPJTLookup ON P.Status = tblPJTLookup.LookupKey AND tblPJTLookup.LookupCat = 'Status' " & _
        "LEFT OUTER JOIN tblPJTProjectRoles PR ON P.ProjectID = PR.ProjectID " & _
        "WHERE ((" & GetRolecipientString2("RoleID", -1) & roleType & ")" & _
        " OR EXISTS (SELECT TOP 1 LookupKey FROM tblPJTLookup WHERE LookupKey = 'ViewAll' AND LookupCat = 'ProjectSecSetting' AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Description") & ")) AND " & strStatus

        Dim strError As String = ""
        ' The scalar passes through NZInt with 0 as the fallback, so the Gen methods always
        ' receive a number to compare.
        return NZInt(ExecSQLScalar(strSQL, cache, False, strError), 0)
    End Function
    Private Sub GenPendingStats()
        Dim iCount As Integer = ProjStatusCount("Pending")
        ' Zero or less gives the "no" text. From 1 to 5 only the count is shown, since the list
        ' holds all of them. Above 5, the "top 5" line is added because LoadData caps each list at
        ' five rows. For example, 7 gives "There are 7 Pending Sales.<br>These are your top 5:".
        If iCount <= 0 Then
            litProjPending.Text = "You have currently no Pending Sales"
        ElseIf iCount <= 5 Then
            litProjPending.Text = "There are " & iCount.ToString() & " Pending Sales."
        Else
            litProjPending.Text = "There are " & iCount.ToString() & " Pending Sales.<br>These are your top 5:"
        End If
    End Sub
    Private Sub GenActiveCount()
        Dim iCount As Integer = ProjStatusCount("Active")
        ' This uses the same thresholds as GenPendingStats, fed by the Active branch of
        ' ProjStatusCount.
        If iCount <= 0 Then
            litProjActive.Text = "You have currently no Active Projects"
        ElseIf iCount <= 5 Then
            litProjActive.Text = "There are " & iCount.ToString() & " Active Projects."
        Else
            litProjActive.Text = "There are " & iCount.ToString() & " Active Projects.<br>These are your top 5:"
        End If
    End Sub
    Private Sub GenProjCount()
        Dim iCount As Integer = ProjCount()
        If iCount <= 0 Then
            litProjCount.Text = "You have currently no Projects"
        Else
            litProjCount.Text = "You have " & iCount.ToString() & " Projects in total."
        End If
    End Sub
    ''' <summary>
    ''' Unlike ProjStatusCount, this count uses neither the role clause, the ViewAll setting nor a
    ''' status range, and checks only the iProject module. So the total need not equal active plus
    ''' pending.
    ''' </summary>
    Private Function ProjCount() As Integer
        Dim strSQL As String, cache As Integer = 240
        Dim strError As String = ""
        strSQL = "SELECT COUNT(DISTINCT tblPJTProjects.ProjectID) FROM tblPJTProjects " & _
                "INNER JOIN tblPJTProjectSecurity ON tblPJTProjects.ProjectID = tblPJTProjectSecurity.ProjectID " & _
                    "WHERE tblPJTProjectSecurity.ModName = 'iProject' " _
                    & "AND tblPJTProjectSecurity.Permission = " & Permission.View & " AND " & Session.Item("recipientstring")

        Return NZInt(ExecSQLScalar(strSQL, cache, False, strError), 0)
    End Function
    ''' <summary>
    ''' The order matters only for readability; each call sets its own literal independently.
    ''' </summary>
    Private Sub GenStats()
        GenActiveCount()
        GenPendingStats()
        GenProjCount()
    End Sub
    ''' <summary>
    ''' The CSS class is the ViewState "OrigGroupCss" value with "Cur" in front, so "Tab" would
    ''' become "CurTab".
    ''' </summary>
    Private Sub SetActiveTab(ByVal CurTab As LinkButton)
        CurTab.CssClass = "Cur" & Me.ViewState("OrigGroupCss")
    End Sub
    ''' <summary>
    ''' This only makes the main panel visible. Because Page_Load calls it on first load only, the
    ''' panel keeps its state across postbacks through view state.
    ''' </summary>
    Private Sub LoadContentPage(Optional ByVal BookmarkQS As String = Nothing)
        divMain.Visible = True
    End Sub
    ''' <summary>
    ''' This also stores the decoded "g" value as the current group. Each missing query key becomes
    ''' an empty segment, so "?pg=2" returns "&amp;pg=2&amp;s=&amp;d=".
    ''' </summary>
    Private Function LoadBookmarksQS() As String
        Me.ViewState("CurGroup") = Web.HttpUtility.UrlDecode(Request.QueryString("g"))
        LoadBookmarksQS = "&pg=" & Web.HttpUtility.UrlDecode(Request.QueryString("pg")) & _
        "&s=" & Web.HttpUtility.UrlDecode(Request.QueryString("s")) & _
        "&d=" & Web.HttpUtility.UrlDecode(Request.QueryString("d"))
    End Function
End Class
