Imports System
Imports iControls
Imports System.Web
Imports System.Data
Imports System.Data.sqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PJTMain2
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Project key taken from the PID query string; it is re-read on every request, including
    ''' postbacks, so both save handlers act on the project named in the current URL.
    ''' </summary>
    Private ProjectID As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ProjectID = NZStr(Request.QueryString("PID"), "")

        ' Controls are filled only on the first request; on a postback the view state keeps the
        ' user's edits, which the save handlers then read, so reloading here would overwrite them.
        If Not Page.IsPostBack Then

            BindControls()

            ' This needs rblPJTComType to already hold at least one item, because BindControls
            ' does not fill it.
            rblPJTComType.Items(0).Selected = True

            btnMoreInfo.Visible = False

            ' Without a PID the page shows only the populated lists and empty fields.
            If Len(Trim(ProjectID)) > 0 Then
                LoadData()
                LoadComms()

                ' LoadData sets hfCPersonID from the project's contact role, and 0 means no linked
                ' person, so the viewer button stays hidden.
                If NZInt(hfCPersonID.Value, 0) > 0 Then

                    btnMoreInfo.Visible = True
                    btnMoreInfo.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iContact/Contacts/ContactViewer.htm?PID=" + NZStr(hfCPersonID.Value, ""), NZStr(hfCPersonID.Value, ""), 915, 600, True, True, True, True))
                End If
            End If

        End If


    End Sub

    Private Sub LoadData()
        Dim sSQL As String = String.Empty
        Dim rsData As DataTable = Nothing

        Try

            ' The inner join keeps only the job row whose Job is an empty string, which supplies
            ' Remarks and Type. The left join keeps the project when its role has no contact,
            ' leaving those fields null. Tel and Email take the first non-null of the two stored
            ' values.
            sSQL = "SELECT pjt.ProjectID, " & _
                    "pjt.Title, " & _
                    "pjt.Status, " & _
                    "pjj.Remarks, " & _
                    "pjj.Type, " & _
                    "pjt.CRoleID, " & _
                    "pjt.Client, " & _
                    "vpr.PersonID, " & _
                    "ISNULL(vpr.Tel1, vpr.Tel2) AS Tel, " & _
                    "vpr.Mobile, " & _
                    "ISNULL(vpr.Email1, vpr.Email2) Email " & _
                "FROM tblPJTProjects pjt " & _
                    "INNER JOIN tblPJTProjectJobs pjj ON pjt.ProjectID = pjj.ProjectID AND pjj.Job = N'' " & _
                    "LEFT OUTER JOIN vwCtcPRoles vpr ON pjt.CRoleID = vpr.RoleID " & _
                "WHERE pjt.ProjectID = " + SQLQuotes(ProjectID, DBType.DBStringN)
            ' Only the first returned row is used.
            If ExecSQLDR(sSQL, rsData, 240) > 0 Then
                With rsData.Rows(0)
                    txtPJTTitle.Text = NZStr(.Item("Title"), "")
                    txtPJTRemarks.Text = NZStr(.Item("Remarks"), "")
                    ' When the stored value is not in the list, FindByValue gives Nothing, so
                    ' IndexOf returns -1 and the list is left with no selection.
                    ddlPJTStatus.SelectedIndex = ddlPJTStatus.Items.IndexOf(ddlPJTStatus.Items.FindByValue(NZStr(.Item("Status"), "")))
                    ' The loaded status is kept so that btnPJTSave_Click can tell whether the user
                    ' changed it.
                    ViewState("Status") = NZStr(.Item("Status"), "")
                    ddlPJTType.SelectedIndex = ddlPJTType.Items.IndexOf(ddlPJTType.Items.FindByValue(NZStr(.Item("Type"), "")))
                    hfCPersonID.Value = NZInt(.Item("PersonID"), 0)
                    hfCRoleID.Value = NZInt(.Item("CRoleID"), 0)
                    lblCustName.Text = NZStr(.Item("Client"), "")

                    lblCustMobile.Text = NZStr(.Item("Mobile"), "")
                    lblCustTel.Text = NZStr(.Item("Tel"), "")
                    lblCustEmail.Text = NZStr(.Item("Email"), "")

                    ' Both values are JavaScript-encoded before being embedded, and the parent
                    ' window's title functions are called only when all three exist.
                    ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "SetTbTitle", "if (window.parent && window.parent.SetPageTitle && window.parent.SetPageSubTitle) { window.parent.SetPageTitle(""" & HttpUtility.JavaScriptStringEncode(txtPJTTitle.Text) & """); window.parent.SetPageSubTitle(""" & HttpUtility.JavaScriptStringEncode(ProjectID) & """); }", True)
                End With

            Else
                ' When no row comes back, the query is logged and nothing is shown to the user.
                FileLog2("PJTMain2", "LoadData", "Sql: " & sSQL)
            End If
        Catch ex As Exception
            FileLog2("PJTMain2", "LoadData", "ex.Message: " & ex.Message)
        End Try

    End Sub

    Private Sub LoadComms()
        Dim sSQL As String = String.Empty
        Dim rsData As DataTable = Nothing

        Try

            ' The log is ordered newest TargetDate first. If no rows come back, the repeater is
            ' not rebound and keeps whatever it last displayed.
            sSQL = "SELECT * FROM [dbo].[tfPJT_GetCommsLog](" & SQLQuotes(ProjectID, DBType.DBStringN) & ") ORDER BY TargetDate DESC"

            If ExecSQLDR(sSQL, rsData, 240) > 0 Then
                rptPJTComms.DataSource = rsData
                rptPJTComms.DataBind()
            End If

        Catch ex As Exception
            FileLog2("PJTMain2->LoadComms->ex.Message=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Page_Load calls this before LoadData because the lists must hold their items before LoadData
    ''' can select the stored values.
    ''' </summary>
    Private Sub BindControls()

        With ddlPJTType
            .ConnectionString = ConnStr
            .Populate()
        End With

        With ddlPJTStatus
            .ConnectionString = ConnStr
            .Populate()
        End With

    End Sub

    Protected Sub btnPJTCommsSave_Click(sender As Object, e As EventArgs) Handles btnPJTCommsSave.Click
        Dim sMsg As String = String.Empty
        Dim lRetVal As Integer = 0
        ' Empty or whitespace-only text is ignored without any message.
        If Len(Trim(txtPJTComms.Text)) = 0 Then Exit Sub

        Try

            ' This creates a communication record tied to ProjectID with the chosen type, and a
            ' positive return is then used as that record's key.
            lRetVal = iContact.iContact.CreateContact2(IGWebAppSecure.Main.GetCurrentLoginID(), "", "", "", Now, "", "Communication via " & rblPJTComType.SelectedItem.Text, txtPJTComms.Text, rblPJTComType.SelectedValue, "", "", "O", "", 1, Nothing, Nothing, Nothing, Nothing, ProjectID, "P", "Default", lblError.Text)

            If lRetVal > 0 Then

                ' The new record is linked to the project's client role from hfCRoleID, and only
                ' when both calls succeed is the box cleared and the log reloaded.
                If iContact.iContact.CreateContactInfo2(lRetVal, NZStr(hfCRoleID.Value, ""), "", "P", "", "", lblError.Text) > 0 Then

                    txtPJTComms.Text = ""
                    LoadComms()
                End If

            End If
        Catch ex As Exception
            FileLog2("PJTMain2", "btnPJTCommsSave_Click", "ex.Message: " & ex.Message)
        End Try

    End Sub

    Protected Sub btnPJTSave_Click(sender As Object, e As EventArgs) Handles btnPJTSave.Click
        Dim sMsg As String = String.Empty

        Try

            ' Status is passed as Nothing when it is unchanged from the loaded value, otherwise as
            ' the new selection. On success the script alerts and reassigns window.location, which
            ' reloads the page as a fresh request so every field is read again.
            If UpdateProject5(ProjectID, txtPJTTitle.Text, ddlPJTType.SelectedValue, lblCustName.Text, hfCRoleID.Value, IIf(ddlPJTStatus.SelectedValue = NZStr(ViewState("Status"), ""), Nothing, ddlPJTStatus.SelectedValue), txtPJTRemarks.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "updated", "<script type='text/javascript'>alert('Project Details Successfully Saved!'); window.location = window.location;</script>")
            End If

        Catch ex As Exception
            FileLog2("PJTMain2", "btnPJTSave_Click", "ex.Message: " & ex.Message)
        End Try


    End Sub

    
End Class
