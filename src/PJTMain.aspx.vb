Imports IGWebAppSecure.Main
Imports System.Web
Imports iControls
Imports Telerik.Web
Imports Telerik.Web.UI.RadComboBoxItem
Imports ClosedXML.Excel
Imports System.Web.UI

Partial Class PJTMain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' PID holds the project key taken from the query string. Every query and save on the page
    ''' filters on it, and it is not kept in view state, so Page_Load must set it on each request,
    ''' postbacks included, before any click handler runs.
    ''' </summary>
    Dim PID As String = ""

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
        ' This is decoded on every request, with "" passed as the fallback when the PID parameter
        ' is absent.
        PID = HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), ""))
        lblError.Text = ""
        If Not IsPostBack Then
            ' The client-side handlers set hHaveChanged to 1 when the title or type is edited. If
            ' the user cancels the type-change warning, the script restores the list's
            ' selectedIndex from hTypeChanged, which LoadData fills with the index of the stored
            ' type.
            txtTitle.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlType.Attributes.Add("onChange", "if (confirm('Warning: By changing the Project Type, some of the project data might be lost.\n\nDo you wish to continue? (Ok = yes, Cancel = no)')) {document.getElementById('hHaveChanged').value=1;} else {this.selectedIndex = document.getElementById('hTypeChanged').value;}")
            ' The first communication type is preselected, so btnPJTCommsSave_Click finds a
            ' SelectedItem when it builds its subject.
            rblPJTComType.Items.Item(0).Selected = True
            btnMoreInfo.Visible = False
            ' The type list is populated before LoadData, because LoadData selects the stored type
            ' in it and records the resulting index.
            ddlType.ConnectionString = ConnStr
            ddlType.Populate(False, "", "")
            ' LoadData must run before the check below, because it is what fills hfCPersonID.
            LoadData()
            LoadComms()
            LoadField()

            ' The More Info button is shown only for a contact person ID greater than zero. Its
            ' popup URL carries that ID, and the ID is also passed as the window name.
            If NZInt(hfCPersonID.Value, 0) > 0 Then
                btnMoreInfo.Visible = True
                btnMoreInfo.Attributes.Add("onclick", JSPopupWindowCall("../../iContact/Contacts/ContactViewer.htm?PID=" & NZStr(hfCPersonID.Value, ""), NZStr(hfCPersonID.Value, ""), 915, 600, True, True, True, True))
            End If
        End If
    End Sub

    Private Sub LoadData()
        ' The query reads the project-level job row (Job = '') together with its contact role and
        ' status lookup. The status description falls back to the raw status code when no lookup
        ' entry matches. Phone and email fall back from the first column to the second.
        Dim SQL As String = "SELECT P.Title, P.Status, ISNULL(LK.Description,P.Status) AS StatusDesc, P.CreatedBy, P.CreatedDate, P.InfoID, P.StatusDate, P.CRoleID, P.Client, J.Remarks, J.Type, " & _
          "VPR.PersonID," & _
          " ISNULL(VPR.Tel1, VPR.Tel2) AS Tel," & _
          " VPR.Mobile," & _
          " ISNULL(VPR.Email1, VPR.Email2) AS Email" & _
        " FROM tblPJTProjects P" & _
          " INNER JOIN tblPJTProjectJobs J on P.ProjectID = J.ProjectID" & _
          " LEFT OUTER JOIN vwCtcPRoles VPR ON P.CRoleID = VPR.RoleID" & _
          " LEFT OUTER JOIN tblPJTLookup LK ON LK.LookupCat = 'Status' AND LK.LookupKey = P.Status" & _
        " WHERE Job = N''" & _
          " AND P.ProjectID =" & SQLQuotes(PID, DBType.DBStringN)
        Dim dt As New DataTable
        ' Only the first returned row is used. When ExecSQLDR reports no rows, the controls keep
        ' their current values.
        If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
            With dt.Rows(0)
                txtTitle.Text = NZStr(.Item("Title"), "")
                AssignDDLValue(.Item("Type"), ddlType, True, "", 0)
                ' hTypeChanged records the loaded index. The client script and btnSave_Click
                ' compare against it to tell whether the type was changed.
                hTypeChanged.Value = ddlType.SelectedIndex
                lblStatus.Text = NZStr(.Item("StatusDesc"), "")
                ' The status date is appended only when it parses as a date. It is shown as day,
                ' short month name, year and 24-hour time.
                If IsDate(.Item("StatusDate")) Then lblStatus.Text &= " Since " & Format(CDate(.Item("StatusDate")), "d MMM yyyy HH:mm:ss")
                txtRemarks.Text = NZStr(.Item("Remarks"), "")
                hfCPersonID.Value = NZInt(.Item("PersonID"), 0)
                hfCRoleID.Value = NZInt(.Item("CRoleID"), 0)
                lblCustName.Text = NZStr(.Item("Client"), "")
                lblCustMobile.Text = NZStr(.Item("Mobile"), "")
                lblCustTel.Text = NZStr(.Item("Tel"), "")
                lblCustEmail.Text = NZStr(.Item("Email"), "")
                ' Title and PID are JavaScript-encoded before they are placed inside the
                ' double-quoted literals. The parent window is called only when it exists and
                ' defines both title functions.
                Me.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "SetTbTitle", "if (window.parent && window.parent.SetPageTitle && window.parent.SetPageSubTitle) { window.parent.SetPageTitle(""" & HttpUtility.JavaScriptStringEncode(txtTitle.Text) & """); window.parent.SetPageSubTitle(""" & HttpUtility.JavaScriptStringEncode(PID) & """); }", True)
            End With
        End If
        ' The change flag is reset after every load, found or not, so initial load, revert and
        ' save all start clean.
        hHaveChanged.Value = 0
        dt = Nothing
    End Sub

#Region "Communication Log"
    Private Sub LoadComms()
        Dim SQL As String = String.Empty
        Dim dt As DataTable = Nothing

        Try
            ' The log comes from a table-valued function keyed on the project ID, with the newest
            ' target date first.
            SQL = "SELECT * FROM [dbo].[tfPJT_GetCommsLog](" & SQLQuotes(PID, DBType.DBStringN) & ") ORDER BY TargetDate DESC"

            ' When the function returns no rows, the repeater is not rebound here.
            If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
                rptPJTComms.DataSource = dt
                rptPJTComms.DataBind()
            End If
        Catch ex As Exception
            ' Failures are written to the file log only. Nothing is shown to the user.
            FileLog2("PJTMain->LoadComms->ex.Message=" & ex.Message, 0)
        End Try
    End Sub

    Protected Sub btnPJTCommsSave_Click(sender As Object, e As EventArgs) Handles btnPJTCommsSave.Click
        Dim roleID As String = String.Empty
        Dim newCommId As Integer = 0

        ' An empty or whitespace-only entry is ignored without a message.
        If Len(Trim(txtPJTComms.Text)) = 0 Then Exit Sub

        Try
            Dim ThisUserID As String = GetCurrentLoginID()
            Dim Salutation As String = ""
            Dim Initial As String = "", FamilyName As String = "", ContactDate As String = Now, LastAttemptDate As String = ""
            ' The subject is built from the selected type's text, for example "Communication via "
            ' followed by that item's label. The remarks are the raw, untrimmed text.
            Dim Subject As String = "Communication via " & rblPJTComType.SelectedItem.Text, Remarks As String = txtPJTComms.Text, ComType As String = rblPJTComType.SelectedValue
            ' Reference type "P" with the project ID ties the entry to this project. It is created
            ' with status "O".
            Dim ActionID As String = "", ReservedFor As String = "", Status As String = "O", givenTargetID As Integer = 1, givenProjectID As String = PID, givenRefType As String = "P", givenCommentType As String = "Default"

            ' The entry is created first. Only a positive returned ID leads to it being linked to
            ' the project's contact role. Otherwise the typed text stays in the box.
            newCommId = iContact.iContact.CreateContact2(ThisUserID, Salutation, Initial, FamilyName, ContactDate, LastAttemptDate, Subject, Remarks, ComType, roleID, ActionID, Status, ReservedFor, givenTargetID, Nothing, Nothing, Nothing, Nothing, givenProjectID, givenRefType, givenCommentType, lblError.Text)

            If newCommId > 0 Then
                Dim tmpStr As String = ""

                ' The box is cleared and the log reloaded only after the link succeeds, so a
                ' failed link keeps the text for another try.
                If iContact.iContact.CreateContactInfo2(newCommId, NZStr(hfCRoleID.Value, ""), "", "P", "", "", lblError.Text) > 0 Then
                    txtPJTComms.Text = ""
                    LoadComms()
                End If
            End If
        Catch ex As Exception
            FileLog2("PJTMain2", "btnPJTCommsSave_Click", "ex.Message: " & ex.Message, 0)
            ' The message is appended so that any text already placed in lblError is kept.
            lblError.Text &= "Error saving the communication entry."
        End Try
    End Sub
#End Region
#Region "Data"
    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.ServerClick
        ' Revert re-reads the header from the database, which discards unsaved edits and resets
        ' hHaveChanged.
        LoadData()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim NewType As String = IIf(hTypeChanged.Value <> ddlType.SelectedIndex, ddlType.SelectedValue, "")
        ' The save sends the title, selected type, displayed client name, contact role and
        ' remarks. A positive result is treated as success, and nothing is reloaded on failure.
        If UpdateProject5(PID, txtTitle.Text, ddlType.SelectedValue, lblCustName.Text, hfCRoleID.Value, Nothing, txtRemarks.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then
            ' When the client side has put a script in hScript, that script is emitted instead of
            ' the success alert. It is then cleared so it runs only once. In that branch neither
            ' the fields nor the header are reloaded.
            If hScript.Value <> "" Then
                '++Inform users involved for reassigning of tasks
                Me.ClientScript.RegisterClientScriptBlock(Me.GetType, "doscript", "<script>" & hScript.Value & "</script>")
                hScript.Value = ""
            Else
                Me.ClientScript.RegisterClientScriptBlock(Me.GetType, "alert", "<script>alert('Project has been updated successfully.')</script>")
                ' The field grid is rebuilt only when the selected index differs from the one
                ' recorded at load. This test must come before LoadData, which overwrites
                ' hTypeChanged with the new index.
                If hTypeChanged.Value <> ddlType.SelectedIndex Then
                    LoadField()
                End If
                LoadData()
            End If
        End If
    End Sub
#End Region
#Region "Field Data"
    ''' <summary>
    ''' The first statement collects every tag on any role of the current login's person. A field is
    ''' listed only if one of those tags grants View. CanEdit is non-empty when one of them also
    ''' grants Edit. Rows are ordered by display order, then names containing a backslash before
    ''' others, then name.
    ''' </summary>
    Private Sub LoadField()
        'NOTE: Common Project Fields are ProjectJobs(Job='')
        Dim SQL As String = "DECLARE @Tags TABLE (TagName nvarchar(50) PRIMARY KEY); INSERT INTO @Tags (TagName) SELECT DISTINCT TagName FROM tblCtcRoleTags T INNER JOIN tblCtcRoles R ON T.RoleID=R.RoleID INNER JOIN tblCtcPersons P ON R.PersonID=P.PersonID WHERE P.LoginID=" & GetCurrentLoginID() & "; " &
        "SELECT DISTINCT CHARINDEX('\',PD.FieldName) AS SlashPos, PD.FieldName, PD.FieldData, FN.FieldType, ISNULL(FN.DefaultValueURL,'') AS DefaultValueURL, ISNULL(FNSE.FieldName,'') AS CanEdit, PD.FieldName AS FullFieldName, FN.DispOrder FROM tblPJTProjectData PD" & _
        " INNER JOIN tblPJTFieldNames FN ON PD.FieldName = FN.FieldName" & _
          " INNER JOIN tblPJTFieldNamesSecurity FNSV ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = " & Permission.View & " AND FNSV.TagName IN (SELECT TagName FROM @Tags)" & _
        " LEFT OUTER JOIN tblPJTFieldNamesSecurity FNSE ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = " & Permission.Edit & " AND FNSE.TagName IN (SELECT TagName FROM @Tags)" & _
        " WHERE PD.ProjectID = " & SQLQuotes(PID, DBType.DBStringN) & _
         " AND PD.Job = ''" & _
         " ORDER BY FN.DispOrder, CHARINDEX('\',PD.FieldName) DESC, PD.FieldName"
        Dim PreText As String = ""
        Dim dt As New DataTable
        ' The loop rewrites the table in place. A field named "Category\Name" gets a category
        ' header row inserted before the first field of each run, and its own name is cut to the
        ' part after the first backslash. For example, "Site\Area" has SlashPos 5, so PreText
        ' becomes "Site" and the row shows "Area".
        If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
            Dim dr As DataRow = Nothing
            Dim r As Integer = 0
            Dim SlashPos As Integer
            Do
                dr = dt.Rows(r)
                SlashPos = NZInt(dr("SlashPos"), 0)
                ' A name with no backslash (0) or one starting with a backslash (1) is treated as
                ' uncategorised.
                If SlashPos > 1 Then
                    If PreText <> Left(NZStr(dr("FieldName"), ""), SlashPos - 1) Then
                        PreText = Left(NZStr(dr("FieldName"), ""), SlashPos - 1)
                        Dim CatRow = dt.NewRow
                        CatRow("FieldName") = PreText
                        CatRow("SlashPos") = -1
                        CatRow("FieldType") = 0
                        CatRow("CanEdit") = ""
                        CatRow("FullFieldName") = ""
                        CatRow("DefaultValueURL") = ""
                        ' InsertAt places the header at index r and pushes the current row to r+1.
                        ' The extra increment keeps the two counters in step, and the loop's end
                        ' test uses the grown Rows.Count.
                        dt.Rows.InsertAt(CatRow, r)
                        CatRow = Nothing
                        r += 1
                    End If
                    dr.BeginEdit()
                    'Note: SlashPos is the position of the first '\' character(first position is 1)
                    dr("FieldName") = Mid(NZStr(dr("FieldName"), ""), SlashPos + 1)
                    dr.EndEdit()
                    ' AcceptChanges makes the shortened name the row's committed value.
                    dr.AcceptChanges()
                Else
                    ' The "Uncatagorised" header is inserted only when an uncategorised field
                    ' follows a categorised run. Uncategorised fields that come before any
                    ' category get no header, because PreText starts empty.
                    If PreText <> "" Then
                        PreText = ""
                        'Insert category row
                        Dim CatRow = dt.NewRow
                        CatRow("FieldName") = "Uncatagorised"
                        CatRow("SlashPos") = -1
                        CatRow("FieldType") = 0
                        CatRow("CanEdit") = ""
                        CatRow("FullFieldName") = ""
                        CatRow("DefaultValueURL") = ""
                        dt.Rows.InsertAt(CatRow, r)
                        CatRow = Nothing
                        r += 1
                    End If
                End If
                dr = Nothing
                r += 1
            Loop Until r >= dt.Rows.Count
        End If
        dgField.DataSource = dt
        dgField.DataBind()
        ' An empty result hides the grid.
        dgField.Visible = (dt.Rows.Count <> 0)
        ' CheckMax is the final row count, headers included, plus one. For example, three fields
        ' under one header give 4 rows, so CheckMax is 5.
        Me.ClientScript.RegisterStartupScript(Me.GetType, "count", "<script>CheckMax = " & (dt.Rows.Count + 1) & ";</script>")
    End Sub

    Private Sub lbnRevertFields_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldRevert.Click
        LoadField()
    End Sub

    ''' <summary>
    ''' The edit flags depend on DataGrid binding order. The header clears them, each data row can
    ''' set them, and the footer applies them to the field buttons and then drops the keys.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        Dim lblData As System.Web.UI.WebControls.Label
        Dim ddllv As System.Web.UI.WebControls.DropDownList
        Dim txtTxt As System.Web.UI.WebControls.TextBox
        If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or _
            e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then
            If Len(NZStr(e.Item.DataItem("CanEdit"), "")) > 0 AndAlso Not ViewState("FieldCanEdit") Then
                ViewState("FieldCanEdit") = True
            End If
            If Len(NZStr(e.Item.DataItem("DefaultValueURL"), "")) > 0 AndAlso Not ViewState("HaveDefaultURL") Then
                ViewState("HaveDefaultURL") = True
            End If
            lblData = CType(e.Item.FindControl("lblData"), System.Web.UI.WebControls.Label)
            ' Each case fills the field's edit control and gives the read-only lblData the same
            ' text. Numbers fall back to 0 when empty. Currency uses the current culture's
            ' currency format.
            Select Case NZInt(e.Item.DataItem("FieldType"), 0)
                Case DataField.FieldType.ftDate
                    Dim dtpicker As Telerik.Web.UI.RadDatePicker = CType(e.Item.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                    If IsDate(e.Item.DataItem("FieldData")) Then
                        dtpicker.SelectedDate = CDate(e.Item.DataItem("FieldData"))
                        lblData.Text = Format(dtpicker.SelectedDate, "d MMM yyyy")
                    End If
                Case DataField.FieldType.ftNum
                    txtTxt = CType(e.Item.FindControl("txtTxt"), System.Web.UI.WebControls.TextBox)
                    txtTxt.CssClass = "RightAlignText"
                    txtTxt.Text = NZDec(e.Item.DataItem("FieldData"), 0)
                    lblData.CssClass = "RightAlignText"
                    lblData.Text = txtTxt.Text
                Case DataField.FieldType.ftCur
                    txtTxt = CType(e.Item.FindControl("txtTxt"), System.Web.UI.WebControls.TextBox)
                    txtTxt.CssClass = "RightAlignText"
                    txtTxt.Text = Format(NZDec(e.Item.DataItem("FieldData"), 0), "Currency")
                    lblData.CssClass = "RightAlignText"
                    lblData.Text = txtTxt.Text
                ' For NRIC, FIN, pick-lookup and link fields, nothing is set in this handler.
                Case DataField.FieldType.ftNRIC
                Case DataField.FieldType.ftFIN
                Case DataField.FieldType.ftListValue
                    ddllv = CType(e.Item.FindControl("ddllv"), System.Web.UI.WebControls.DropDownList)
                    ' Options come from the field's "|"-separated value list. The full name is
                    ' used because LoadField cut the displayed FieldName. The blank "-- Select --"
                    ' entry goes at index 0.
                    ddllv.DataSource = Split(GetFieldValueList(NZStr(e.Item.DataItem("FullFieldName"), "")), "|")
                    ddllv.DataBind()
                    ddllv.Items.Insert(0, New System.Web.UI.WebControls.ListItem("-- Select --", ""))
                    AssignDDLValue(NZStr(e.Item.DataItem("FieldData"), ""), ddllv, True, "", 1)
                    lblData.Text = ddllv.SelectedItem.Text
                Case DataField.FieldType.ftLongText
                    txtTxt = CType(e.Item.FindControl("txtLongTxt"), System.Web.UI.WebControls.TextBox)
                    txtTxt.Text = NZStr(e.Item.DataItem("FieldData"), "")
                    lblData.Text = txtTxt.Text
                Case DataField.FieldType.ftPickLookup
                Case DataField.FieldType.ftLink
                Case DataField.FieldType.ftDateTime
                    Dim dtpicker As Telerik.Web.UI.RadDateTimePicker = CType(e.Item.FindControl("txtDteTime"), Telerik.Web.UI.RadDateTimePicker)
                    If IsDate(e.Item.DataItem("FieldData")) Then
                        dtpicker.SelectedDate = CDate(e.Item.DataItem("FieldData"))
                        lblData.Text = Format(dtpicker.SelectedDate, "d MMM yyyy hh:mm tt")
                    End If
                Case Else
                    txtTxt = CType(e.Item.FindControl("txtTxt"), System.Web.UI.WebControls.TextBox)
                    txtTxt.Text = NZStr(e.Item.DataItem("FieldData"), "")
                    If IsNumeric(txtTxt.Text) Then
                        txtTxt.CssClass = "RightAlignText"
                        lblData.CssClass = "RightAlignText"
                    End If
                    lblData.Text = txtTxt.Text
            End Select
        ElseIf e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Header Then
            ' Flags start False at the header, so a rebind never inherits the previous binding's
            ' state.
            ViewState("FieldCanEdit") = False
            ViewState("HaveDefaultURL") = False
        ElseIf e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Footer Then
            'NOTE: btnFieldRevert and btnFieldSave will only exist if canedit = yes
            btnFieldRevert.Visible = ViewState("FieldCanEdit")
            btnFieldSave.Visible = ViewState("FieldCanEdit")
            ' The default-value button needs both edit permission and at least one field with a
            ' default URL.
            btnFieldDefault.Visible = ViewState("FieldCanEdit") And ViewState("HaveDefaultURL")
            ViewState.Remove("FieldCanEdit")
            ViewState.Remove("HaveDefaultURL")
        End If
    End Sub

    Private Sub btnFieldSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldSave.Click
        ' Validators run first. Nothing is saved when any of them fails.
        Page.Validate()
        If Page.IsValid Then
            DoUpdateField()
        End If
    End Sub

    Private Sub DoUpdateField()
        Dim dgi As System.Web.UI.WebControls.DataGridItem
        Dim ValidValue As Boolean
        Dim tmpStr As String
        Dim tmpInt As Integer
        Dim FieldName As String
        Dim Cnt As Integer = 0

        ' Only rows whose read-only label is hidden are saved. The field type is read from cell 2,
        ' and the field name from the grid's DataKeys.
        For Each dgi In dgField.Items()
            If dgi.FindControl("lblData").Visible = False Then
                ValidValue = True
                tmpStr = ""
                ' Non-numeric cell text gives type 0.
                tmpInt = NZInt(dgi.Cells(2).Text, 0)
                FieldName = NZStr(dgField.DataKeys(dgi.ItemIndex), "")
                Select Case tmpInt
                    Case DataField.FieldType.ftDate
                        Dim dtpicker As Telerik.Web.UI.RadDatePicker = CType(dgi.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                        ' An empty picker saves "", which clears the stored date.
                        If dtpicker.SelectedDate.HasValue Then
                            tmpStr = Format(dtpicker.SelectedDate, "d MMM yyyy")
                        End If
                    Case DataField.FieldType.ftDateTime
                        Dim dtpicker As Telerik.Web.UI.RadDateTimePicker = CType(dgi.FindControl("txtDteTime"), Telerik.Web.UI.RadDateTimePicker)
                        If Not dtpicker.IsEmpty Then
                            tmpStr = Format(dtpicker.SelectedDate, "d MMM yyyy hh:mm tt")
                        End If
                    Case DataField.FieldType.ftListValue
                        tmpStr = CType(dgi.FindControl("ddllv"), System.Web.UI.WebControls.DropDownList).SelectedValue
                    Case DataField.FieldType.ftLongText
                        tmpStr = Trim(CType(dgi.FindControl("txtLongTxt"), System.Web.UI.WebControls.TextBox).Text)
                    Case Else
                        tmpStr = Trim(CType(dgi.FindControl("txtTxt"), System.Web.UI.WebControls.TextBox).Text)
                        Select Case tmpInt
                            Case DataField.FieldType.ftNum
                                ' Blank is accepted for numbers and saved as "".
                                ValidValue = IsNumeric(tmpStr) Or tmpStr = ""
                            Case DataField.FieldType.ftCur
                                ValidValue = IsNumeric(tmpStr) Or tmpStr = ""
                                If IsNumeric(tmpStr) Then
                                    ' Currency input is normalised before saving. For example,
                                    ' "1234.5" becomes "$1,234.50".
                                    tmpStr = Format(NZDec(tmpStr, 0), "$#,##0.00")
                                End If
                        End Select
                End Select
                ' Cnt counts rows that were not saved: either UpdateProjectData returned 0 or the
                ' value failed its type check.
                If ValidValue Then
                    '++Update Field Data
                    If UpdateProjectData(PID, FieldName, tmpStr, "", lblError.Text) = 0 Then
                        Cnt += 1
                    End If
                Else
                    Cnt += 1
                    ' The message names the field and the expected type. Messages accumulate, one
                    ' line per bad row.
                    lblError.Text &= "Invalid " & FieldName & " Data Type(" & IIf(tmpInt = DataField.FieldType.ftNum, "Numeric", IIf(tmpInt = DataField.FieldType.ftCur, "Currency", "NRIC/FIN")) & " expected).<br>"
                End If
            End If
        Next
        ' The grid is reloaded from the database unless Cnt equals the grid's item count. When it
        ' is reloaded, typed values are replaced by the stored ones.
        If Cnt <> dgField.Items.Count Then LoadField()
    End Sub
#End Region

End Class
