' Lets a user view and change a project's status. Every request first checks edit permission. The
' first request then fills the status dropdown and date picker and loads both the status history
' and the records tied to the selected stage. The related-records grid is driven by the stage's
' configured record types. Each bound row gets a status dropdown, popup links and up to ten custom
' conversion buttons, whose settings are worked out per row into shared page fields. Saving
' applies changed row statuses, logs a project status change when the status differs or remarks
' were typed, and reloads. CurStatus lives in ViewState so postbacks can compare the chosen status
' with the saved one.
Option Explicit On

Imports IGWebAppSecure
Imports iCtcFinance
Imports BizCubeMain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PJTStatus
    Inherits System.Web.UI.Page

    Protected WithEvents sr1 As Global.iControls.SkinResource
    Protected WithEvents RadStyleSheetManager2 As Global.Telerik.Web.UI.RadStyleSheetManager
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents lbnRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblErrMsg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlPJTStatus As Global.iControls.iDropDownList
    Protected WithEvents dtpStatus As Global.Telerik.Web.UI.RadDateTimePicker
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblRelRecords As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlTemplates As Global.iControls.iDropDownList
    Protected WithEvents btnNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents GridViewRelRecords As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnUpdateSts As Global.iControls.SingleClickConfirmationButton
    Protected WithEvents lblNotifySaveFirst As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblNotifyL As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hlNotify As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblNotifyR As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dgStatusHistory As Global.System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' ProjectID comes from the PID query value on every request. CurStatus is the project's saved
    ''' status, restored from ViewState each load and refreshed by _LoadStatusHistory.
    ''' </summary>
    Private ProjectID As String
    Private CurStatus As String

    ''' <summary>
    ''' Working state shared between RowDataBound calls. Each data row overwrites these with its own
    ''' type's status list, permissions, URLs and button settings before setting its controls, so
    ''' after binding they hold only the last row's values.
    ''' </summary>
    Private GridViewRelRecords_CurRecType As String
    Private GridViewRelRecords_CurFinCenter As String
    Private GridViewRelRecords_ddlStatusItems As DataTable
    ''' <summary>
    ''' Ten slots, indices 0 to 9, matched by index to the Gen0 to Gen9 buttons looked up in each
    ''' grid row.
    ''' </summary>
    Private GridViewRelRecords_Btns(9) As BtnInfo
    Private GridViewRelRecords_CanView As Boolean
    Private GridViewRelRecords_CanAddEdit As Boolean
    Private GridViewRelRecords_ViewURL As String
    Private GridViewRelRecords_PrintURL As String

    ''' <summary>
    ''' Settings for one custom button, filled either from a stored procedure's output or from the
    ''' tab row itself, then copied onto the row's Gen button.
    ''' </summary>
    Private Structure BtnInfo
        Public Visible As Boolean
        Public Enabled As Boolean
        Public Text As String
        Public CommandArgument As String
        Public ToolTip As String
    End Structure

    ''' <summary>
    ''' Popup size in pixels, passed to every view, print, edit and conversion popup call on this
    ''' page.
    ''' </summary>
    Private Const DefaultEditWidth As Integer = 950
    Private Const DefaultEditHeight As Integer = 630
    '   Const for grids
    Private Const RecIDColIndex As Integer = 1

    ''' <summary>
    ''' The permission check runs on every request, postbacks included, and Response.End stops
    ''' processing there, so a user without edit permission never reaches population or any event
    ''' handler. Data is loaded only on the first request; postbacks rely on view state and the
    ''' handlers below to reload.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ProjectID = modData.NZStr(Request.QueryString("PID"), "")
        ' The field itself does not survive between requests, so it is read back from ViewState
        ' here before any handler compares it with the dropdown.
        CurStatus = modData.NZStr(ViewState("CurStatus"), "")
        lblErrMsg.Text = ""

        If HavePermission(ProjectID, GetCurrentLoginID(), Permission.Edit) = False Then
            Response.Clear()
            ' ProjectID is HTML-encoded because it is echoed straight from the query string into
            ' the response.
            Response.Write("You do not have permission to access this page for ProjectID " & HttpUtility.HtmlEncode(ProjectID))
            Response.End()
        End If

        If Not Page.IsPostBack Then
            PopulatePage()
            LoadData()
        End If
    End Sub

    Private Sub PopulatePage()
        ' Errors are logged and swallowed; a failure part-way leaves the later controls with their
        ' markup defaults.
        On Error GoTo ErrHandler
        With ddlPJTStatus
            .ConnectionString = ConnStr
            ' Adds a "-Select-" first item with an empty value ahead of the loaded statuses.
            .Populate(True, "-Select-", "")
        End With
        With dtpStatus
            .SelectedDate = DateTime.Now
            .DateInput.DateFormat = "d MMM yyyy hh:mm tt"
            .DateInput.DisplayDateFormat = "d MMM yyyy hh:mm tt"
            ' The format shows day, abbreviated month, four-digit year and 12-hour time with
            ' AM/PM; UCase rewrites the text already displayed so the month and AM/PM appear in
            ' capitals.
            .DateInput.Text = UCase(.DateInput.Text)
        End With

        Exit Sub
ErrHandler:
        FileLog2("PJTStatus.aspx PopulatePage() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    Private Sub LoadData()
        On Error GoTo ErrHandler
        ' History must load first: it sets CurStatus and the dropdown selection, which
        ' _LoadStatusRelRecords then reads to pick the stage and decide whether the notification
        ' link shows.
        _LoadStatusHistory()
        _LoadStatusRelRecords()

        Exit Sub
ErrHandler:
        FileLog2("PJTStatus.aspx LoadData() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    Private Sub _LoadStatusHistory()
        On Error GoTo ErrHandler
        Dim dtData As DataTable = Nothing
        Dim sSQL As String
        Dim sError As String = ""

        ' One row per log entry, newest effective date first. Remarks is composed as "Changed on "
        ' plus the created date in style 113 cut to 17 characters (day, month, year,
        ' hours:minutes), followed by ": " and the remarks only when remarks has length.
        sSQL = "SELECT SL.LogID, SL.ProjectID, " & _
            "PS.ItemKey AS StatusKey, " & _
            "PS.Description AS Status, " & _
            "SL.DateEffFrom, " & _
            "VL.DispName AS CreatedBy, " & _
            "N'Changed on ' + CONVERT(nvarchar(17), SL.CreatedDate, 113) + CASE WHEN LEN(SL.Remarks)>0 THEN N': ' + SL.Remarks ELSE N'' END AS Remarks " & _
            "FROM tblPJTStatusLog AS SL " & _
            "LEFT OUTER JOIN tblPJTProjects AS P ON P.ProjectID = SL.ProjectID " & _
            "LEFT OUTER JOIN tblPJTProjectStages AS PS ON PS.ItemKey = SL.Status " & _
            "LEFT OUTER JOIN vwPJTSecLogins AS VL ON VL.LoginID = SL.CreatedBy " & _
            "WHERE SL.[ProjectID]=" & modData.SQLQuotes(ProjectID, modData.DBType.DBStringN) & " " & _
            "ORDER BY SL.[DateEffFrom] DESC"
        ' Only when the project has log rows are CurStatus and the dropdown refreshed; otherwise
        ' they keep their earlier values, while the grid is bound to whatever dtData holds either
        ' way.
        If modData.ExecSQLDR(sSQL, dtData, 240, False, sError) > 0 Then
            'Load current status and history
            CurStatus = modData.NZStr(modData.ExecSQLScalar("SELECT Status FROM tblPJTProjects WHERE [ProjectID]=" & modData.SQLQuotes(ProjectID, modData.DBType.DBStringN), 240, False, ""), "")
            ViewState("CurStatus") = CurStatus
            ' Selects CurStatus in the status dropdown, passing the newest log row's status
            ' description as an extra argument.
            Call modData.AssignDDL(CurStatus, ddlPJTStatus, True, modData.NZStr(dtData.Rows(0)("Status"), ""), 0, True)
        End If
        dgStatusHistory.DataSource = dtData
        dgStatusHistory.DataBind()

        Exit Sub
ErrHandler:
        FileLog2("PJTStatus.aspx _LoadStatusHistory() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    Private Sub _LoadStatusRelRecords()
        On Error GoTo ErrHandler
        ' Every part of the related section starts hidden and is switched on below only when its
        ' data exists, so a stage without configuration shows none of it.
        lblRelRecords.Visible = False
        GridViewRelRecords.Visible = False
        lblNotifySaveFirst.Visible = False
        lblNotifyL.Visible = False
        lblNotifyR.Visible = False
        hlNotify.Visible = False
        ddlTemplates.Visible = False
        btnNew.Visible = False

        Dim dtData As DataTable = Nothing
        Dim sSQL As String
        Dim sError As String = ""
        Dim sCheck As String
        Dim sURL As String
        Dim sRecTypes() As String
        Dim sIN As String
        Dim i As Integer
        ' Reads the configuration of the stage currently selected in the dropdown, which after a
        ' dropdown change may differ from the saved status.
        sSQL = "SELECT TOP 1 RelatedBPRecordTypes, StageNotificationURL FROM tblPJTProjectStages PS WHERE ItemKey=" & modData.SQLQuotes(ddlPJTStatus.SelectedValue, modData.DBType.DBStringN)
        If modData.ExecSQLDR(sSQL, dtData, 240, False, sError) > 0 Then
            sCheck = modData.NZStr(dtData.Rows(0)("RelatedBPRecordTypes"), "")
            sURL = modData.NZStr(dtData.Rows(0)("StageNotificationURL"), "")
            If Len(sCheck) > 0 Then
                sIN = String.Empty
                ' Example: "A| B |" splits into "A", " B " and a blank; blanks are dropped and the
                ' others trimmed and quoted, giving two quoted values joined by a comma for the IN
                ' lists below.
                sRecTypes = Split(sCheck, "|")
                For i = 0 To UBound(sRecTypes)
                    If Len(Trim(sRecTypes(i))) > 0 Then
                        sIN &= IIf(Len(sIN) > 0, ",", "") & modData.SQLQuotes(Trim(sRecTypes(i)), modData.DBType.DBStringN)
                    End If
                Next

                'Fill templates
                If Len(sIN) > 0 Then
                    With ddlTemplates
                        .Items.Clear()
                        ' Lists templates of the stage's record types that the current login
                        ' reaches through a role tag with permission 2 or 3. The 'TMPL:' prefix is
                        ' stripped from titles, and RecID stands in for an empty title.
                        .SQLString = "SELECT DISTINCT REPLACE(CASE WHEN LEN(M.RecTitle)=0 THEN M.RecID ELSE M.RecTitle END,'TMPL:','') AS RecTitle, M.RecID " & _
                            "FROM tblBPRecMain M " & _
                            "INNER JOIN tblBPRecMainTemplates RMT ON M.RecID=RMT.RecID " & _
                            "INNER JOIN tblBPRecTypeSecurity BPS ON RMT.RecType=BPS.RecType " & _
                            "INNER JOIN tblCtcRoleTags RT ON BPS.TagName=RT.TagName " & _
                            "INNER JOIN tblCtcRoles R ON RT.RoleID=R.RoleID " & _
                            "INNER JOIN tblCtcPersons P ON R.PersonID=P.PersonID " & _
                            "WHERE RMT.RecType IN (" & sIN & ") AND (BPS.Permission=2 OR BPS.Permission=3) AND P.LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID()
                        Call .Populate(False, "", "")
                        ' The template picker and New button show only when at least one template
                        ' came back.
                        If .Items.Count > 0 Then
                            ddlTemplates.Visible = True
                            btnNew.Visible = True
                        End If
                    End With

                    'Fill related records
                    sSQL = "SELECT FinCenter, RecType, dbo.fnBP_GetRecTypeDescription(RecType,0) RecTypeDescription, RecID, RecDate, Recipient, RecTitle, IssuedBy, Status, StatusDate, Main_PhaseGrandTotal " & _
                        "FROM vwBPRecMainListing WHERE RecID IN (" & _
                        "SELECT DISTINCT M.RecID FROM tblBPRecMain M " & _
                        "INNER JOIN tblBPRecItems I ON M.RecID=I.RecID " & _
                        "WHERE M.RecType IN (" & sIN & ") AND (M.ProjectID=" & modData.SQLQuotes(ProjectID, modData.DBType.DBStringN) & _
                        " OR I.ProjectID=" & modData.SQLQuotes(ProjectID, modData.DBType.DBStringN) & ")) ORDER BY LastModifiedDate DESC"

                    dtData = Nothing
                    ' The label is shown whether or not records match; with no match its text is
                    ' replaced by the no-records message.
                    lblRelRecords.Text = "Related records for <b>" & ddlPJTStatus.SelectedItem.Text & "</b> status:"
                    lblRelRecords.Visible = True
                    If modData.ExecSQLDR(sSQL, dtData, 240, False, sError) > 0 Then
                        GridViewRelRecords.Visible = True
                        ' Reset before binding so RowDataBound starts each bind without a record
                        ' type carried over.
                        GridViewRelRecords_CurRecType = ""
                        GridViewRelRecords.DataSource = dtData
                        GridViewRelRecords.DataBind()
                    Else
                        lblRelRecords.Text = "<i>No related records for current project.</i><br />"
                    End If
                End If
            End If

            'Stage Notification URL
            If Len(sURL) > 0 Then
                ' The notification link appears only when the selected status is the saved one. If
                ' the user has picked another status without saving, a save-first prompt shows
                ' instead.
                If ddlPJTStatus.SelectedValue = CurStatus Then
                    lblNotifyL.Visible = True
                    lblNotifyR.Visible = True
                    hlNotify.Visible = True
                    ' Example: a URL "n.aspx?x=1" gets "&PID=..." appended, while "n.aspx" gets
                    ' "?PID=..."; all three appended values are URL-encoded.
                    If InStr(sURL, "?") > 0 Then
                        hlNotify.NavigateUrl = sURL & "&PID=" & HttpUtility.UrlEncode(ProjectID) & "&CurStatus=" & HttpUtility.UrlEncode(CurStatus) & "&CurStatusTxt=" & HttpUtility.UrlEncode(ddlPJTStatus.SelectedItem.Text)
                    Else
                        hlNotify.NavigateUrl = sURL & "?PID=" & HttpUtility.UrlEncode(ProjectID) & "&CurStatus=" & HttpUtility.UrlEncode(CurStatus) & "&CurStatusTxt=" & HttpUtility.UrlEncode(ddlPJTStatus.SelectedItem.Text)
                    End If
                Else
                    lblNotifySaveFirst.Visible = True
                End If
            End If
        End If

        Exit Sub
ErrHandler:
        FileLog2("PJTStatus.aspx _LoadStatusRelRecords() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    ''' <summary>
    ''' Row changes are applied one by one. Each failure's message is appended to lblErrMsg after a
    ''' line break, and a failure on one row does not stop the rest. lblErrMsg also collects
    ''' ChangeStatus errors by reference, so the success text is set only if nothing wrote to it.
    ''' </summary>
    Private Sub UpdatedStatus(Optional ByRef strError As String = "")
        On Error GoTo ErrHandler
        lblErrMsg.Text = ""

        'Update related records
        Dim iRow As GridViewRow
        Dim CurRecStatus As HiddenField
        Dim ddlStatus As DropDownList
        Dim sRecID As String
        Dim sErr As String

        For Each iRow In GridViewRelRecords.Rows
            If iRow.RowType = DataControlRowType.DataRow Then
                CurRecStatus = CType(iRow.FindControl("CurRecStatus"), HiddenField)
                ddlStatus = CType(iRow.FindControl("ddlStatus"), DropDownList)
                ' Rows lacking either control are skipped. A record is updated only when its
                ' dropdown differs from the status held in the hidden field since binding.
                If Not (CurRecStatus Is Nothing Or ddlStatus Is Nothing) Then
                    If ddlStatus.SelectedValue <> CurRecStatus.Value Then
                        ' RecID is taken from the grid's second cell and HTML-decoded, because
                        ' bound field text is encoded when rendered.
                        sRecID = HttpUtility.HtmlDecode(iRow.Cells(RecIDColIndex).Text)
                        sErr = String.Empty
                        ' Every changed record gets the date chosen in the page's date picker.
                        Call iCtcFinance.modBPFinance.UpdateStatus(sRecID, ddlStatus.SelectedValue, dtpStatus.SelectedDate, Nothing, True, sErr)
                        If Len(sErr) > 0 Then
                            lblErrMsg.Text &= IIf(Len(lblErrMsg.Text) > 0, "<br />", "") & sErr
                        End If
                    End If
                End If
            End If
        Next

        ' A project log entry is written when the status changed or remarks were typed, so remarks
        ' alone can be recorded against an unchanged status. Remarks are cleared only when
        ' ChangeStatus reports success.
        If CurStatus <> ddlPJTStatus.SelectedValue Or Len(txtRemarks.Text) > 0 Then
            If ChangeStatus(ProjectID, ddlPJTStatus.SelectedValue, dtpStatus.DateInput.SelectedDate, True, txtRemarks.Text, lblErrMsg.Text) Then
                txtRemarks.Text = ""
            End If
        End If
        If Len(lblErrMsg.Text) = 0 Then
            lblErrMsg.Text = "Record status updated."
        End If

        ' Reloading rebuilds history, CurStatus and the grid, so the hidden fields hold the new
        ' statuses before the next save.
        Call LoadData()

        Exit Sub
ErrHandler:
        ' Errors here go to ModuleLog at ErrorNotify severity rather than FileLog2.
        ModuleLog("PJTStatus.aspx UpdatedStatus() Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub


    Protected Sub btnUpdateSts_Click(sender As Object, e As EventArgs) Handles btnUpdateSts.Click
        UpdatedStatus()
    End Sub

    Protected Sub ddlPJTStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPJTStatus.SelectedIndexChanged
        ' Rebuilds only the related section for the newly picked stage; history and CurStatus keep
        ' their values until a save.
        _LoadStatusRelRecords()
    End Sub

    Private Sub GridViewRelRecords_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles GridViewRelRecords.RowCommand
        ' The argument is built in RowDataBound as RecID|FinCenter|target type. Only exactly three
        ' parts (UBound 2) start a conversion, for example "R1|F|T" gives DoConvert("R1", "F",
        ' "T"); any other count is ignored.
        Dim cmdArgs As String() = Split(e.CommandArgument, "|")
        If UBound(cmdArgs) = 2 Then Call DoConvert(cmdArgs(0), cmdArgs(1), cmdArgs(2))
    End Sub

    Private Sub DoConvert(RecID As String, FinCenter As String, ToRecType As String)
        If Len(ToRecType) > 0 Then
            Dim sScript As String
            ' Asks the database function whether this login may create ToRecType from FinCenter at
            ' level 2. A non-empty result is used as the finance center for the conversion; an
            ' empty one shows the access message.
            Dim sFinCenter As String = modData.NZStr(modData.ExecSQLScalar("SELECT dbo.fnBP_CanAccessRecType(" & modData.SQLQuotes(ToRecType, modData.DBType.DBStringN) & ", " & modData.SQLQuotes(FinCenter, modData.DBType.DBStringN) & ", 2, " & IGWebAppSecure.Main.GetCurrentLoginID() & ")", 240, False, ""), "")
            If Len(sFinCenter) > 0 Then
                ' Conversion errors are written into lblErrMsg by reference. A positive temp ID
                ' means a checked-out copy exists and is opened in an edit popup named after that
                ' ID.
                Dim iTempID As Integer = iCtcFinance.modBPFinance.CheckOutAndConvertRecord(RecID, sFinCenter, lblErrMsg.Text)
                If iTempID > 0 Then
                    sScript = IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/BPEditMain.aspx?TempID=" & iTempID, "Edit" & iTempID, DefaultEditWidth, DefaultEditHeight, True, True, True, True)
                    ' The script key includes the temp ID, so each conversion registers its own
                    ' popup script.
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "Edit" & iTempID, sScript, True)
                End If
            Else
                lblErrMsg.Text = "Cannot generate " & ToRecType & " record as you do not have access to its templates. Please check with your security administrator."
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each data row, works out the row type's status list, permissions, view and print URLs
    ''' and custom buttons into the shared fields, then applies them to that row's controls. Header
    ''' and footer rows are ignored. An error ends only the current row's call, leaving its
    ''' remaining controls at template defaults.
    ''' </summary>
    Private Sub GridViewRelRecords_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles GridViewRelRecords.RowDataBound
        On Error GoTo ErrHandler

        Select Case e.Row.RowType
            Case DataControlRowType.DataRow
                Dim bReload As Boolean = False
                Dim drv As DataRowView = e.Row.DataItem
                Dim RecType As String = modData.NZStr(drv.Item("RecType"), "")
                Dim RecID As String = modData.NZStr(drv.Item("RecID"), "")
                Dim FinCenter As String = modData.NZStr(drv.Item("FinCenter"), "")

                '   Work out the finance center status items:
                GridViewRelRecords_ddlStatusItems = Nothing
                ' Status choices come from the lookup category named after the type plus "Status",
                ' for example type "X" reads "XStatus", ordered by DispOrder then key.
                Call ExecSQLDR("SELECT LookupKey FROM tblBPLookup WHERE LookupCat=" & modData.SQLQuotes(RecType & "Status", modData.DBType.DBStringN) & _
                            " ORDER BY DispOrder, LookupKey", GridViewRelRecords_ddlStatusItems, 240, False, "")

                '   Check the permissions for the control:
                GridViewRelRecords_CanView = modBPFinance.CanAccess(RecType, FinCenter, SecPermission.ViewOnly)
                ' Draft-only access counts as edit access here, enabling the status dropdown and
                ' the Edit, Revision and Duplicate links.
                GridViewRelRecords_CanAddEdit = modBPFinance.CanAccess(RecType, FinCenter, SecPermission.AddEdit) Or modBPFinance.CanAccess(RecType, FinCenter, SecPermission.DraftOnly)

                '   Get the view/print URL:
                GridViewRelRecords_ViewURL = modData.NZStr(modData.ExecSQLScalar("SELECT Url FROM tblMainTabs WHERE TabKey=1 AND Module=" & modData.SQLQuotes("BPView." + RecType, modData.DBType.DBStringN), 240, False, ""), "")
                GridViewRelRecords_PrintURL = modData.NZStr(modData.ExecSQLScalar("SELECT Url FROM tblMainTabs WHERE TabKey=1 AND Module=" & modData.SQLQuotes("BPPrint." + RecType, modData.DBType.DBStringN), 240, False, ""), "")

                '   Get the custom buttons:
                Dim dtBtns As DataTable = Nothing
                ' Slots past the table's row count stay hidden, and table rows beyond the tenth
                ' are never read.
                Call modTabs.GetTabs(dtBtns, "BPConv", RecType, "")
                For i As Integer = 0 To 9
                    GridViewRelRecords_Btns(i).Visible = False
                    If Not (dtBtns Is Nothing) Then
                        If dtBtns.Rows.Count > i Then
                            ' A CustomData2 value names a procedure that decides the button. It
                            ' gets the login ID, RecID, RecType, "BPConv." plus the type, TabKey
                            ' and CustomData1, and returns Visible, Enabled, Text, ToolTip and
                            ' CommandArgument through OUTPUT parameters, selected back as one row.
                            If Len(modData.NZStr(dtBtns.Rows(i)("CustomData2"), "")) > 0 Then
                                Dim dtBtnOptions As DataTable = Nothing
                                Dim sSQLBtnOptions As String = _
                                    "DECLARE @Visible bit,@Enabled bit,@Text nvarchar(50),@ToolTip nvarchar(100),@CommandArgument nvarchar(50); " & _
                                    "EXEC " & modData.CheckSanitizeSelectSQL(modData.NZStr(dtBtns.Rows(i)("CustomData2"), "") & " " & IGWebAppSecure.Main.GetCurrentLoginID() & "," & modData.SQLQuotes(RecID, modData.DBType.DBStringN) & "," & _
                                    modData.SQLQuotes(RecType, modData.DBType.DBStringN) & "," & _
                                    modData.SQLQuotes("BPConv." + RecType, modData.DBType.DBStringN) & "," & _
                                    modData.NZInt(dtBtns.Rows(i)("TabKey"), 0) & "," & _
                                    modData.SQLQuotes(modData.NZStr(dtBtns.Rows(i)("CustomData1"), ""), modData.DBType.DBStringN)) & _
                                    ",@Visible OUTPUT,@Enabled OUTPUT,@Text OUTPUT,@ToolTip OUTPUT,@CommandArgument OUTPUT; " & _
                                    "SELECT @Visible AS Visible,@Enabled AS Enabled,@Text AS Text,@ToolTip AS ToolTip, @CommandArgument AS CommandArgument;"
                                ' If the procedure returns no row, the slot stays hidden as set at
                                ' the top of the loop.
                                If modData.ExecSQLDR(sSQLBtnOptions, dtBtnOptions, 240, False, "") > 0 Then
                                    GridViewRelRecords_Btns(i).Visible = (modData.NZInt(dtBtnOptions.Rows(0)("Visible"), 0) <> 0)
                                    GridViewRelRecords_Btns(i).Enabled = (modData.NZInt(dtBtnOptions.Rows(0)("Enabled"), 0) <> 0)
                                    GridViewRelRecords_Btns(i).Text = modData.NZStr(dtBtnOptions.Rows(0)("Text"), "")
                                    GridViewRelRecords_Btns(i).CommandArgument = modData.NZStr(dtBtnOptions.Rows(0)("CommandArgument"), "")
                                    GridViewRelRecords_Btns(i).ToolTip = modData.NZStr(dtBtnOptions.Rows(0)("ToolTip"), "")
                                End If
                            Else
                                ' Without a procedure the button is shown and enabled, labelled
                                ' with the tab name. CustomData1 becomes the target record type,
                                ' placed third in the command argument.
                                GridViewRelRecords_Btns(i).Visible = True
                                GridViewRelRecords_Btns(i).Enabled = True
                                GridViewRelRecords_Btns(i).Text = modData.NZStr(dtBtns.Rows(i)("TabName"), "")
                                GridViewRelRecords_Btns(i).CommandArgument = modData.NZStr(dtBtns.Rows(i)("CustomData1"), "")
                                GridViewRelRecords_Btns(i).ToolTip = ""
                            End If
                        End If
                    End If
                Next

                '   Detect changes to RecType and FinCenter:
                GridViewRelRecords_CurRecType = RecType
                bReload = True
                If GridViewRelRecords_CurFinCenter <> FinCenter Then
                    If Not bReload Then
                        '   Reload the options:
                        GridViewRelRecords_CanView = modBPFinance.CanAccess(RecType, FinCenter, SecPermission.ViewOnly)
                        GridViewRelRecords_CanAddEdit = modBPFinance.CanAccess(RecType, FinCenter, SecPermission.AddEdit) Or modBPFinance.CanAccess(RecType, FinCenter, SecPermission.DraftOnly)
                        bReload = True
                    End If
                    ' Remembers the finance center of the row just bound, for comparison with the
                    ' next row.
                    GridViewRelRecords_CurFinCenter = FinCenter
                End If

                ' The dropdown gets the type's status list and is set to the record's current
                ' status. It is enabled only with add/edit or draft access.
                Dim ddlStatus As DropDownList = CType(e.Row.FindControl("ddlStatus"), DropDownList)
                If Not ddlStatus Is Nothing Then
                    ddlStatus.DataSource = GridViewRelRecords_ddlStatusItems
                    ddlStatus.DataBind()
                    Dim sStatus As String = modData.NZStr(drv.Item("Status"), "")
                    Call modData.AssignDDL(sStatus, ddlStatus, True, "", 0, True)
                    ddlStatus.Enabled = GridViewRelRecords_CanAddEdit
                End If

                Dim lnkBtn As LinkButton = Nothing

                '   View button:
                lnkBtn = CType(e.Row.FindControl("lnkView"), LinkButton)
                If Not lnkBtn Is Nothing Then
                    lnkBtn.Visible = GridViewRelRecords_CanView
                    ' Each popup link's onclick opens a window and returns false, so clicking
                    ' never posts back. Window names drop hyphens from RecID, so "AB-12" gives
                    ' "ViewAB12".
                    lnkBtn.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/" & GridViewRelRecords_ViewURL & "?RecID=" & HttpUtility.UrlEncode(RecID), "View" & Replace(RecID, "-", ""), DefaultEditWidth, DefaultEditHeight, True, True, True, True) & "; return false")
                End If
                '   Print button:
                lnkBtn = CType(e.Row.FindControl("lnkPrint"), LinkButton)
                If Not lnkBtn Is Nothing Then
                    lnkBtn.Visible = GridViewRelRecords_CanView
                    lnkBtn.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/" & GridViewRelRecords_PrintURL & "?RecID=" & HttpUtility.UrlEncode(RecID), "Print" & Replace(RecID, "-", ""), DefaultEditWidth, DefaultEditHeight, True, True, True, True) & "; return false")
                End If
                '   Edit button:
                lnkBtn = CType(e.Row.FindControl("lnkEdit"), LinkButton)
                If Not lnkBtn Is Nothing Then
                    lnkBtn.Visible = GridViewRelRecords_CanAddEdit
                    lnkBtn.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/BPEditMain.aspx?EditRecID=" & HttpUtility.UrlEncode(RecID), "Edit" & Replace(RecID, "-", ""), DefaultEditWidth, DefaultEditHeight, True, True, True, True) & "; return false")
                End If
                '   Revision button:
                lnkBtn = CType(e.Row.FindControl("lnkRevision"), LinkButton)
                If Not lnkBtn Is Nothing Then
                    lnkBtn.Visible = GridViewRelRecords_CanAddEdit
                    ' Edit, revision and duplicate each have their own window name for a record,
                    ' so one does not load into another's open window.
                    lnkBtn.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/BPEditMain.aspx?RevRecID=" & HttpUtility.UrlEncode(RecID), "Rev" & Replace(RecID, "-", ""), DefaultEditWidth, DefaultEditHeight, True, True, True, True) & "; return false")
                End If
                '   Duplicate button:
                lnkBtn = CType(e.Row.FindControl("lnkDuplicate"), LinkButton)
                If Not lnkBtn Is Nothing Then
                    lnkBtn.Visible = GridViewRelRecords_CanAddEdit
                    lnkBtn.Attributes.Add("onclick", IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/BPEditMain.aspx?DupRecID=" & HttpUtility.UrlEncode(RecID), "Dup" & Replace(RecID, "-", ""), DefaultEditWidth, DefaultEditHeight, True, True, True, True) & "; return false")
                End If

                'Set Custom Button properties:
                For i As Integer = 0 To 9
                    ' Buttons are matched to slots by index. Example: RecID "R1", FinCenter "F"
                    ' and slot argument "T" give "R1|F|T", which RowCommand splits back into the
                    ' three parts.
                    Dim cBtn As Button = CType(e.Row.FindControl("Gen" & i), Button)
                    If Not cBtn Is Nothing Then
                        If GridViewRelRecords_Btns(i).Visible Then
                            cBtn.Visible = True
                            cBtn.Enabled = GridViewRelRecords_Btns(i).Enabled
                            cBtn.Text = GridViewRelRecords_Btns(i).Text
                            cBtn.CommandArgument = RecID & "|" & FinCenter & "|" & GridViewRelRecords_Btns(i).CommandArgument
                            cBtn.ToolTip = GridViewRelRecords_Btns(i).ToolTip
                        Else
                            cBtn.Visible = False
                        End If
                    End If
                Next
        End Select

        Exit Sub
ErrHandler:
        FileLog2("PJTStatus.aspx GridViewRelRecords.RowDataBound() Err " & Err.Number & ": " & Err.Description, 0)
    End Sub

    Protected Sub lbnRefresh_Click(sender As Object, e As EventArgs) Handles lbnRefresh.Click
        ' Reloads history and related records from the database, discarding unsaved choices in the
        ' grid's dropdowns.
        LoadData()
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Checks out the chosen template, looks up the role target for this login and project,
        ' attaches the project to the checked-out copy, then opens it in an edit popup. Errors
        ' from each call go into lblErrMsg by reference; a non-positive checkout ID stops after
        ' the checkout.
        If Len(ddlTemplates.SelectedValue) > 0 Then
            Dim ProjectType As String = Nothing
            Dim sTargetObject As String = Nothing

            Dim iCheckOutID As Integer
            Dim iTargetID As Integer = 0
            iCheckOutID = iCtcFinance.modBPFinance.CheckOutRecord(ddlTemplates.SelectedValue, True, False, lblErrMsg.Text)
            If iCheckOutID > 0 Then
                ' The target ID falls back to 0 when the function returns nothing.
                iTargetID = modData.NZInt(modData.ExecSQLScalar("SELECT dbo.fnBP_GetRoleTgtForTempID(" & iCheckOutID & "," & IGWebAppSecure.Main.GetCurrentLoginID() & "," & modData.SQLQuotes(ProjectID, modData.DBType.DBStringN) & ")", 240, False, ""), 0)
                Call iCtcFinance.modBPFinance.TempRecordUpdate1(iCheckOutID, Nothing, ProjectID, Nothing, ProjectType, sTargetObject, iTargetID, lblErrMsg.Text)

                Dim sScript As String = IGWebAppSecure.Main.JSPopupWindowCall("../../iBiz/BPEditMain.aspx?TempID=" & iCheckOutID, "Edit" & iCheckOutID, DefaultEditWidth, DefaultEditHeight, True, True, True, True)
                ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "Edit" & iCheckOutID, sScript, True)
            End If
        End If
    End Sub

End Class
