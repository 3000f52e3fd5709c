Imports System.Web

Public Class OtherModules
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Only the first request builds the tab links and the iframe address; postbacks leave them as
    ''' they were rendered.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            LoadData2()
        End If
    End Sub

    ''' <summary>
    ''' Builds the same links and iframe address as LoadData2, but from tblPJTLookup rows whose
    ''' category equals the tab-key query value, with the key and description exposed as dtf and
    ''' dvf, and it looks the role up with the tab key itself instead of a parent module.
    ''' </summary>
    Private Sub LoadData()
        Dim dt As DataTable
        Dim strSQL As String
        Dim sUrl As String
        Dim drTemp As DataRow

        hRoleID.Value = NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblPJTProjectRoles INNER JOIN tblPJTLookup lka ON lka.Description = tblPJTProjectRoles.RoleType AND lka.LookupCat = 'RTypeModule' AND lka.LookupKey = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("«pnTabKey»")), DBType.DBStringN) & " WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN)), 0)

        dt = Nothing
        strSQL = "SELECT a.LookupKey AS dtf, a.Description AS dvf FROM tblPJTLookup a WHERE a.LookupCat = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("«pnTabKey»")), DBType.DBStringN)
        If ExecSQLDR(strSQL, dt) > 1 Then
            rptLinks.DataSource = dt
            rptLinks.DataBind()
        Else
            rptLinks.Visible = False
        End If

        sUrl = ""
        If Request.QueryString("OM") <> "" Then
            Dim foundRows() As DataRow = dt.Select("dtf = " & SQLQuotes(HttpUtility.UrlDecode(Request.QueryString("OM")), DBType.DBString))
            For Each drTemp In foundRows
                sUrl = drTemp("dvf") & IIf(InStr(drTemp("dvf"), "?") > 0, "&", "?")
                Exit For
            Next
        Else
            sUrl = dt.Rows(0).Item("dvf") & IIf(InStr(dt.Rows(0).Item("dvf"), "?") > 0, "&", "?")
        End If
        ifrOMPage.Attributes("src") = Request.Url.Scheme & "://" & Request.Url.Host & ":" & Request.Url.Port & Request.ApplicationPath & sUrl & "PJID=" & NZStr(Request.QueryString("PID"), "") & "&RID=" & hRoleID.Value


    End Sub

    Private Sub LoadData2()
        Dim dt As DataTable
        Dim strSQL As String = String.Empty
        Dim strSQL2 As String = String.Empty
        Dim tabKey As String = String.Empty
        Dim sUrl As String = String.Empty
        Dim drTemp As DataRow

        dt = Nothing

        Try
            tabKey = NZStr(Request.QueryString("«pnTabKey»"))
            ' Picks the child tabs of the tab key. A module such as A.B.X qualifies when its last
            ' dot segment (X) equals the key and its parent A.B has that TabKey; MainMod is the
            ' parent after its first dot (B). Access rows with an empty TagName match every role
            ' tag, only the current login's roles count, and GROUP BY folds the duplicates that
            ' several matching roles would give.
            strSQL = "SELECT mt.Module, mt.TabKey, mt.TabName, mt.Url, mt.Disabled, mt.Css, mt.Js, mt.DispOrder, RIGHT(mt2.Module, LEN(mt2.Module) - CHARINDEX('.', mt2.Module)) AS MainMod FROM tblMainTabs mt INNER JOIN tblMainTabs mt2 ON LEFT(mt.Module, LEN(mt.Module) - CHARINDEX('.', REVERSE(mt.Module))) = mt2.Module INNER JOIN tblMainTabAC mta ON mt.Module = mta.Module INNER JOIN tblCtcRoleTags rt ON ((LEN(mta.TagName) = 0) OR (mta.TagName = rt.TagName)) INNER JOIN vwCtcPRoles vpr ON rt.RoleID = vpr.RoleID WHERE REPLACE(RIGHT(mt.Module, CHARINDEX('.', REVERSE(mt.Module))), '.', '') = " & SQLQuotes(tabKey, DBType.DBStringN) & " AND CAST(mt2.TabKey AS NVARCHAR) = " & SQLQuotes(tabKey, DBType.DBStringN) & " AND vpr.LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " GROUP BY mt.Module, mt.TabKey, mt.TabName, mt.Url, mt.Disabled, mt.Css, mt.Js, mt.DispOrder, mt2.Module ORDER BY mt.DispOrder ASC"

            ' The link repeater is bound only when ExecSQLDR returns more than one; otherwise it
            ' is hidden and the query text is logged.
            If ExecSQLDR(strSQL, dt) > 1 Then
                rptLinks.DataSource = dt
                rptLinks.DataBind()
            Else
                rptLinks.Visible = False

                FileLog2("OtherModules", "LoadData2", "strSQL: " & strSQL)
            End If

            ' With no permitted tab rows, the iframe is sent to the no-permission page instead.
            If dt.Rows.Count > 0 Then
                ' The role comes from the project role whose type matches the RTypeModule lookup
                ' keyed by the first row's MainMod. A missing role becomes 0, and a value of 0 or
                ' less is logged but still sent on as RID.
                strSQL2 = "SELECT TOP 1 RoleID FROM tblPJTProjectRoles INNER JOIN tblPJTLookup lka ON lka.Description = tblPJTProjectRoles.RoleType AND lka.LookupCat = 'RTypeModule' AND lka.LookupKey = " & SQLQuotes(NZStr(dt.Rows(0).Item("MainMod"), ""), DBType.DBStringN) & " WHERE ProjectID = " & SQLQuotes(Request.QueryString("PID"), DBType.DBStringN)
                hRoleID.Value = NZInt(ExecSQLScalar(strSQL2), 0)

                If NZInt(hRoleID.Value, 0) <= 0 Then
                    FileLog2("OtherModules", "LoadData2", "strSQL2: " & strSQL2)
                End If

                If Request.QueryString("OM") <> "" Then
                    ' OM selects a tab by TabName, and only the first match is used. With no match
                    ' sUrl stays empty, so the address ends with the application path followed
                    ' directly by PJID.
                    Dim foundRows() As DataRow = dt.Select("TabName = " & SQLQuotes(Request.QueryString("OM"), DBType.DBString))
                    For Each drTemp In foundRows
                        ' The separator lets PJID join any existing query: Mod/Page.aspx becomes
                        ' Mod/Page.aspx?PJID=..., while Mod/Page.aspx?x=1 becomes
                        ' Mod/Page.aspx?x=1&PJID=....
                        sUrl = drTemp("Url") & IIf(InStr(drTemp("Url"), "?") > 0, "&", "?")
                        Exit For
                    Next
                Else
                    sUrl = dt.Rows(0).Item("Url") & IIf(InStr(dt.Rows(0).Item("Url"), "?") > 0, "&", "?")
                End If
                ' The absolute address reuses this request's scheme, host and port, so the frame
                ' loads from the same origin as the page.
                ifrOMPage.Attributes("src") = Request.Url.Scheme & "://" & Request.Url.Host & ":" & Request.Url.Port & Request.ApplicationPath & sUrl & "PJID=" & NZStr(Request.QueryString("PID"), "") & "&RID=" & hRoleID.Value
            Else
                ifrOMPage.Attributes("src") = "../../iProject/NoPermission.htm"
            End If
        Catch ex As Exception
            ' Failures are only logged, and the page still renders with whatever src and role had
            ' been set before the error.
            FileLog2("OtherModules", "LoadData2", "ex.Message: " & ex.Message)
        End Try


    End Sub

End Class
