' Lets a user with Edit rights on a project email a notice that the project has reached a stage to
' the people who hold roles on it. Page_Load reads the project ID from the query string on every
' request and checks the user's permission. On first load it fills the To and Cc role lists and
' drafts the subject and message. Both buttons go through SendEmail, which finds the sender's own
' address and then either mails only the sender or turns the ticked rows into addresses with
' GetRoleEmails.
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
    ''' Marker role type for the primary contact row. GetRoleEmails treats any ticked row with this
    ''' value as the primary contact, so it must not match a real role type.
    ''' </summary>
    Const PrimaryCtcRT = " --PrimaryContact--"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ProjectID = NZStr(Request.QueryString("PID"), "")
        CurStatus = NZStr(Request.QueryString("CurStatus"), "")
        lblStatus.Text = ""

        ' The Edit right is checked on every request: a postback sends mail for this project.
        If Not Page.IsPostBack OrElse HavePermission(ProjectID, IGWebAppSecure.Main.GetCurrentLoginID(), Permission.Edit) = False Then
            ' The check is repeated because first loads also enter this block. Response.End stops
            ' the request, so a user without the right never reaches the list binding below.
            If HavePermission(ProjectID, IGWebAppSecure.Main.GetCurrentLoginID(), Permission.Edit) = False Then
                Response.Clear()
                Response.Write("You do not have permission to access this page for ProjectID " & HttpUtility.HtmlEncode(ProjectID))
                Response.End()
            End If


            ' Binding happens only on first load, so the rows the user ticks are not rebound away
            ' before a postback sends mail.
            PopulatePage()
            LoadData()
        End If
    End Sub
    Private Sub PopulatePage()
        Try
            lblTitle.Text = String.Concat("Notification for <b>", HttpUtility.HtmlEncode(NZStr(Request.QueryString("CurStatusTxt"), "")), "</b> project")

            Dim DT As DataTable = Nothing
            ' Returns one row per role type with its count of distinct roles, such as "Manager
            ' (3)", plus one marker row that shows the primary contact's name and email. The inner
            ' join drops the marker row when the project has no matching contact.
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
                ' Only the To list starts with the primary contact ticked. The lookup is guarded
                ' because the row may be absent.
                If .Items.FindByValue(PrimaryCtcRT) IsNot Nothing Then
                    .Items.FindByValue(PrimaryCtcRT).Selected = True
                End If
            End With
            With chkPjtRolesCc
                .DataSource = DT
                .DataBind()
            End With
        Catch ex As Exception
            ' A failure is only logged and both lists stay empty, so a later send finds no To
            ' address.
            FileLog2("PJTNotifyMsg->PopulatePage->ex.Message=" & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' For example, title "Bridge", ID "P12" and stage "Closed" give the subject "Notification for
    ''' Bridge (P12) - Closed". Any error is logged and the fields stay as they were.
    ''' </summary>
    Private Sub LoadData()
        On Error GoTo ErrHandler

        ' The subject and message name the project and the stage it is now at.
        Dim Title As String = NZStr(ExecSQLScalar("SELECT Title FROM tblPJTProjects WHERE ProjectID=@p0", 240, False, "", {ProjectID}), "")
        Dim StatusTxt As String = NZStr(Request.QueryString("CurStatusTxt"), "")
        txtSubject.Text = "Notification for " & Title & " (" & ProjectID & ") - " & StatusTxt
        txtMsg.Text = "Project " & Title & " (" & ProjectID & ") is now at stage " & StatusTxt & "."

        Exit Sub
ErrHandler:
        FileLog2("PJTNotifyMsg.aspx LoadData() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub


    Protected Sub cfmEmailClient_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cfmEmailClient.Click
        SendEmail(False)
    End Sub

    Protected Sub btnEmailMe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEmailMe.Click
        SendEmail(True)
    End Sub

    ''' <summary>
    ''' Each validation failure sets lblStatus and returns before any mail goes out. The success
    ''' text is set only if the send helper left the label empty.
    ''' </summary>
    Private Sub SendEmail(ToMeOnly As Boolean)
        On Error GoTo ErrHandler
        lblStatus.Text = ""

        If Len(txtSubject.Text) <= 0 Then
            lblStatus.Text = "Please specify a subject before sending."
            Exit Sub
        End If

        ' The sender is the current user's personal role (no organisation), who also gets a Bcc.
        Dim MyEmail As String = NZStr(ExecSQLScalar("SELECT TOP 1 ISNULL(Email1,Email2) FROM vwCtcPRoles WHERE LoginID=@p0 AND LEN(ISNULL(Organisation,''))=0", 240, False, "", {IGWebAppSecure.Main.GetCurrentLoginID()}), "")
        If Len(MyEmail) <= 0 Then
            lblStatus.Text = "You have no email address to send from (check your Email records)."
            Exit Sub
        End If

        ' Sends to the sender alone, with no Cc or Bcc, and passes -1 where the full send passes
        ' the primary contact's role ID.
        If ToMeOnly Then
            If iContact.iContact.SendEmailFromTemplateFilesAndContent(txtSubject.Text, New String() {"Content:" & txtMsg.Text}, Nothing, Nothing, MyEmail, MyEmail, "", "", -1, lblStatus.Text) Then
                If Len(lblStatus.Text) = 0 Then lblStatus.Text = "Email sent to you only."
            End If
            Exit Sub
        End If

        Dim ToList As String = GetRoleEmails(chkPjtRolesTo)
        Dim CcList As String = GetRoleEmails(chkPjtRolesCc)
        ' Typed Cc addresses are added after a ";" as entered, with no checks.
        If Len(Trim(txtCc.Text)) > 0 Then CcList &= ";" & Trim(txtCc.Text)
        ' Ticked rows whose roles have no Email1 add no address, so ticking such rows alone still
        ' fails here.
        If Len(ToList) <= 0 Then
            lblStatus.Text = "Please tick at least 1 role with an email address to send to."
            Exit Sub
        End If

        ' The mail is logged against the project's primary contact.
        Dim CRoleID As Integer = NZInt(ExecSQLScalar("SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=@p0", 240, False, "", {ProjectID}), -1)
        If iContact.iContact.SendEmailFromTemplateFilesAndContent(txtSubject.Text, New String() {"Content:" & txtMsg.Text}, Nothing, Nothing, MyEmail, ToList, CcList, MyEmail, CRoleID, lblStatus.Text) Then
            If Len(lblStatus.Text) = 0 Then lblStatus.Text = "Email sent! (Bcc to " & MyEmail & ")"
        End If

        Exit Sub
ErrHandler:
        FileLog2("PJTNotifyMsg.aspx SendEmail() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    ' The distinct email addresses of the ticked rows, joined with ";": every role of a ticked role type
    ' on the project, and the project's primary contact for the primary contact row.
    Private Function GetRoleEmails(ByVal cbl As CheckBoxList) As String
        ' Starting from "1=0" lets each ticked row add an " OR " clause. With nothing ticked, no
        ' row matches and the result is an empty string.
        Dim Cond As String = "1=0"
        Dim Params As New List(Of Object) From {ProjectID}
        For Each li As ListItem In cbl.Items
            If li.Selected Then
                If li.Value = PrimaryCtcRT Then
                    Cond &= " OR RoleID IN (SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=@p0)"
                Else
                    ' @p0 is the project ID, and each role type takes the next index. For example,
                    ' ticking Manager then Tester gives @p1='Manager' and @p2='Tester'.
                    Cond &= " OR RoleID IN (SELECT RoleID FROM tblPJTProjectRoles WHERE ProjectID=@p0 AND RoleType=@p" & Params.Count & ")"
                    Params.Add(li.Value)
                End If
            End If
        Next

        Dim DT As DataTable = Nothing
        Dim Emails As String = ""
        ExecSQLDR("SELECT DISTINCT Email1 FROM vwCtcPRoles WHERE LEN(ISNULL(Email1,''))>0 AND (" & Cond & ")", DT, 240, False, "", Params.ToArray())
        ' DT can still be Nothing if the query fails, and then an empty string is returned.
        If DT IsNot Nothing Then
            For Each dr As DataRow In DT.Rows
                ' The separator goes only between addresses, so the list has no leading or
                ' trailing ";".
                Emails &= IIf(Len(Emails) > 0, ";", "") & NZStr(dr("Email1"), "")
            Next
        End If
        Return Emails
    End Function

End Class
