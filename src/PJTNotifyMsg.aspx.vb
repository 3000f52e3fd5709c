Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls
Imports iProject.iProject
Imports iProject.modData
Imports IGWebAppSecure
Public Class PJTNotifyMsg
    Inherits System.Web.UI.Page
    Dim ProjectID As String
    Dim CurStatus As String
    ''' <summary>
    ''' Row value that marks the primary contact among the role-type rows; it must match the value
    ''' searched for when preselecting.
    ''' </summary>
    Const PrimaryCtcRT = " --PrimaryContact--"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ProjectID = NZStr(Request.QueryString("PID"), "")
        CurStatus = NZStr(Request.QueryString("CurStatus"), "")
        lblStatus.Text = ""

        If Not Page.IsPostBack Then
            ' Response.End stops the request here, so the lists are never filled for users without
            ' edit rights.
            If HavePermission(ProjectID, IGWebAppSecure.Main.GetCurrentLoginID(), Permission.Edit) = False Then
                Response.Clear()
                Response.Write("You do not have permission to access this page for ProjectID " & HttpUtility.HtmlEncode(ProjectID))
                Response.End()
            End If


            PopulatePage()
            LoadData()
        End If
    End Sub
    Private Sub PopulatePage()
        Try
            ' The query text is encoded because the label renders HTML; only the bold tags stay
            ' markup.
            lblTitle.Text = String.Concat("Notification for <b>", HttpUtility.HtmlEncode(NZStr(Request.QueryString("CurStatusTxt"), "")), "</b> project")

            Dim DT As DataTable = Nothing
            ' One row per role type with its distinct role count, e.g. three roles of type "Owner"
            ' give "Owner (3)", plus one primary contact row when the project's contact is found.
            Dim SQL As String = "SELECT RoleType, Description FROM (" &
                                "SELECT RoleType, RoleType+' ('+CONVERT(nvarchar(5),Cnt)+')' AS Description FROM (" &
                                "SELECT RoleType, COUNT(DISTINCT RoleID) AS Cnt FROM tblPJTProjectRoles WHERE (ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & ") GROUP BY RoleType" &
                                ") Res " &
                                "UNION SELECT " & SQLQuotes(PrimaryCtcRT, DBType.DBStringN) & " AS RoleType, " &
                                "PR.DisplayName+' ('+PR.Email1+')' AS Description FROM tblPJTProjects P INNER JOIN vwCtcPRoles PR ON P.CRoleID=PR.RoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) &
                                ") Results ORDER BY RoleType"

            Dim ErrMsg As String = ""
            Call ExecSQLDR(SQL, DT, 240, False, ErrMsg)


            With chkPjtRolesTo
                .DataSource = DT
                .DataBind()
                ' A project without a found primary contact has no such row, so nothing is
                ' preselected.
                If .Items.FindByValue(PrimaryCtcRT) IsNot Nothing Then
                    .Items.FindByValue(PrimaryCtcRT).Selected = True
                End If
            End With
            With chkPjtRolesCc
                .DataSource = DT
                .DataBind()
            End With
        Catch ex As Exception
            FileLog2("PJTNotifyMsg->PopulatePage->ex.Message=" & ex.Message, 0)
        End Try

    End Sub

    Private Sub LoadData()
        On Error GoTo L0

        Exit Sub
L0:
        FileLog2("PJTNotifyMsg.aspx LoadData() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub


    Protected Sub cfmEmailClient_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cfmEmailClient.Click
    End Sub

    Protected Sub btnEmailMe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEmailMe.Click
    End Sub

    Private Sub SendEmail()
    End Sub

End Class
