Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class NewProject
    Inherits System.Web.UI.Page

    Protected WithEvents sr1 As Global.iControls.SkinResource
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents rfvTitle As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlType As Global.iControls.iDropDownList
    Protected WithEvents ddlStatus As Global.iControls.iDropDownList
    Protected WithEvents txtDateEffFrom As Global.Telerik.Web.UI.RadDateTimePicker
    ''' <summary>
    ''' Hidden with display:none when PType is not "Sales", so the sales-only inputs stay on the
    ''' page but are not shown.
    ''' </summary>
    Protected WithEvents tbSales As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Customvalidator1 As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents revEstValue As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtEstValue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revDragOnSales As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtDragOnSales As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtClosure As Global.Telerik.Web.UI.RadDatePicker
    Protected WithEvents ddlConfidence As Global.iControls.iDropDownList
    Protected WithEvents txtSource As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Besides checking required roles, its server validation stores the client name and client
    ''' role ID in ViewState, which btnSave_Click reads afterwards.
    ''' </summary>
    Protected WithEvents cvRoles As Global.System.Web.UI.WebControls.CustomValidator
    ''' <summary>
    ''' One row per role type from LoadRoles; its DataKeys are compared with "Client" during
    ''' validation and passed to CreateProjectRole when saving.
    ''' </summary>
    Protected WithEvents dgRoles As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label
    Protected WithEvents vsThisPage As Global.System.Web.UI.WebControls.ValidationSummary
    ''' <summary>
    ''' Rows come from LoadFields, including group header rows; on save, cell 2 is read as the field
    ''' type and DataKeys give the field name to write.
    ''' </summary>
    Protected WithEvents dgField As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnSave As Global.iControls.SingleClickButton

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

    ''' <summary>
    ''' lblError is cleared on every request, but the lists and grids are filled only on the first
    ''' load; after that they keep their contents across postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        If Not IsPostBack Then
            ' Only PType=Sales fills the confidence list and sets the title to "Sale"; any other
            ' value, or no PType at all, hides the sales section instead.
            If Request.QueryString("PType") = "Sales" Then
                ddlConfidence.ConnectionString = ConnStr
                ddlConfidence.Populate(True, "Select Confidence", "")
                lblTitle.Text = "Sale"
            Else
                tbSales.Style.Add("display", "none")
            End If

            ' Client validation runs first and cancels the click if it fails. Because the same
            ' script disables the button, the postback is raised through the generated reference
            ' so the server Click handler still fires.
            btnSave.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} this.value = 'Please wait...';this.disabled = true;" & Page.ClientScript.GetPostBackEventReference(btnSave, "") & ";")

            ddlType.ConnectionString = ConnStr
            ddlType.Populate()
            ddlStatus.ConnectionString = ConnStr
            ddlStatus.Populate()
            ' Must follow ddlType.Populate, because LoadFields filters fields by the selected
            ' project type.
            LoadData()
            ' The status date defaults to the server's current date and time.
            txtDateEffFrom.SelectedDate = Now()
        End If
    End Sub

    Private Sub LoadData()
        LoadRoles()
        LoadFields()
    End Sub

    ''' <summary>
    ''' Joins the lookup table to itself: lookup category 'NSRType' for Sales or 'NPRType'
    ''' otherwise, matched on LookupKey to the 'RType' entries and ordered by their DispOrder.
    ''' </summary>
    Private Sub LoadRoles()
        Dim strSQLQuery As String
        Dim dt As DataTable
        strSQLQuery = "SELECT RT.Description AS RoleType, RT.LookupKey AS RoleTypeKey, " & _
                    "NRT.Description AS FieldType FROM tblPJTLookup NRT INNER JOIN tblPJTLookup RT ON NRT.LookupKey = RT.LookupKey AND NRT.LookupCat = 'N" & _
                    IIf(Request.QueryString("PType") = "Sales", "S", "P") & _
                    "RType' AND RT.LookupCat = 'RType' ORDER BY RT.DispOrder"
        dt = New DataTable
        ' A result greater than zero binds the grid. Otherwise the grid stays unbound and the
        ' PType value is HTML-encoded before being echoed in the message.
        If ExecSQLDR(strSQLQuery, dt, 240, False, "") > 0 Then
            dgRoles.DataSource = dt
            dgRoles.DataBind()
        Else
            lblError.Text = HttpUtility.HtmlEncode(Request.QueryString("PType")) & " Roles are not configure properly."
        End If
        dt = Nothing
    End Sub

    Private Sub LoadFields()
        Dim strSQLQuery As String
        Dim dt As DataTable
        Dim lvName As String
        Dim lvRow As DataRow
        Dim intSlashPos, I As Integer
        strSQLQuery = "DECLARE @Fields TABLE (FieldName nvarchar(50) PRIMARY KEY); " & _
                      "INSERT INTO @Fields (FieldName) SELECT DISTINCT FNS.FieldName FROM tblPJTFieldNamesSecurity FNS INNER JOIN tblCtcRoleTags T ON FNS.TagName=T.TagName AND FNS.Permission=" & _
                      Permission.Edit & " INNER JOIN tblCtcRoles R ON T.RoleID=R.RoleID INNER JOIN tblCtcPersons P ON R.PersonID=P.PersonID WHERE P.LoginID=" & GetCurrentLoginID() & "; " & _
                      "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName " & _
                      "FROM tblPJTFieldNames FN INNER JOIN tblPJTTypeFieldNames TFN ON TFN.FieldName = FN.FieldName AND TFN.ProjectType = " & SQLQuotes(ddlType.SelectedValue, DBType.DBStringN) & _
                      " AND TFN.Fieldname IN (SELECT FieldName FROM @Fields) ORDER BY FN.DispOrder, CHARINDEX('\',FN.FieldName) DESC, FN.FieldName;"

        dt = New DataTable
        If ExecSQLDR(strSQLQuery, dt, 240, False, "") > 0 Then
            lvName = String.Empty
            I = 0
            ' Header rows are inserted while looping, so the Count in the loop test is read again
            ' on every pass. The loop is entered only when rows exist.
            Do
                ' The With target is fixed when the block starts, so after InsertAt shifts the
                ' index it still refers to the same data row, not the inserted header.
                With dt.Rows(I)
                    intSlashPos = NZInt(.Item("SlashPos"), 0)
                    ' For example, "Address\Street" has SlashPos 8: the group is "Address" and the
                    ' row becomes "Street". SlashPos 0 (no backslash) or 1 (a leading backslash)
                    ' goes to the uncategorised branch.
                    If intSlashPos > 1 Then
                        ' A header is added only when the prefix differs from the previous grouped
                        ' row, so consecutive rows with the same prefix share one header.
                        If lvName <> Left(NZStr(.Item("FieldName"), ""), intSlashPos - 1) Then
                            lvName = Left(NZStr(.Item("FieldName"), ""), intSlashPos - 1)
                            lvRow = dt.NewRow
                            lvRow("FieldName") = lvName
                            lvRow("FieldType") = 0
                            dt.Rows.InsertAt(lvRow, I)
                            lvRow = Nothing
                            I = I + 1
                        End If
                        .BeginEdit()
                        ' Keeps only the text after the first backslash; the prefix now lives in
                        ' the header row.
                        .Item("FieldName") = Mid(NZStr(.Item("FieldName"), ""), intSlashPos + 1)
                        .EndEdit()
                        .AcceptChanges()
                    Else
                        ' An unprefixed row that follows a grouped row gets an "Uncategorised"
                        ' header. Unprefixed rows at the very start get no header because lvName
                        ' begins empty.
                        If lvName <> "" Then
                            lvName = ""
                            lvRow = dt.NewRow
                            lvRow("FieldName") = "Uncategorised"
                            lvRow("FieldType") = 0
                            dt.Rows.InsertAt(lvRow, I)
                            lvRow = Nothing
                            I = I + 1
                        End If
                    End If
                End With
                I = I + 1
            Loop While I < dt.Rows.Count
        End If

        ' Binds even when there are no rows, so changing the type clears fields left over from the
        ' previous type.
        dgField.DataSource = dt
        dgField.DataBind()
        dt = Nothing
    End Sub

    ''' <summary>
    ''' For data rows whose type is LookupValue, fills ddllv from GetFieldValueList split on "|",
    ''' then puts an empty-valued "-- Select --" item first. Saving skips empty values, so leaving
    ''' it selected writes nothing.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        Dim drv As Object
        Dim ddl As DropDownList
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            drv = e.Item.DataItem

            Select Case NZInt(drv("FieldType"), 0)
                Case FldType.LookupValue
                    ddl = CType(e.Item.FindControl("ddllv"), DropDownList)
                    ddl.DataSource = Split(GetFieldValueList(NZStr(dgField.DataKeys(e.Item.ItemIndex), "")), "|")
                    ddl.DataBind()
                    ddl.Items.Insert(0, New ListItem("-- Select --", ""))
            End Select
        End If
    End Sub


    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Validation runs cvRoles_ServerValidate, which sets ViewState("Client") and
        ' ViewState("CRoleID") before the create calls below read them.
        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        Dim lvProjectID, lvEstVal, lvStatDate As String
        Dim lvClosureDate As String
        Dim lvDragVal As String
        Dim lvFld As Integer
        Dim lvValue As String
        Dim r As DataGridItem
        Dim txtRoleID As iContact.iContactPickerACTB

        If txtDateEffFrom.SelectedDate Is Nothing Then lblError.Text = "Status date is required." : Exit Sub

        lvEstVal = ""
        ' Non-numeric input stays an empty string; numeric input goes through NZDec and is turned
        ' back into a String on assignment.
        If IsNumeric(txtEstValue.Text) Then
            lvEstVal = NZDec(txtEstValue.Text, 0)
        End If

        lvDragVal = ""
        If IsNumeric(txtDragOnSales.Text) Then
            lvDragVal = NZDec(txtDragOnSales.Text, 0)
        End If

        lvProjectID = ""

        ' Pattern "d MMM yyyy HH:mm:ss": day without a leading zero, abbreviated month name,
        ' four-digit year, 24-hour time.
        lvStatDate = Format(txtDateEffFrom.SelectedDate, "d MMM yyyy HH:mm:ss")

        lvClosureDate = ""
        ' An empty closure picker passes Nothing, not an empty string, to the create calls.
        If txtClosure.SelectedDate Is Nothing Then
            lvClosureDate = Nothing
        Else
            lvClosureDate = Format(txtClosure.SelectedDate, "d MMM yyyy HH:mm:ss")
        End If

        ' A typed ID goes to CreateNewProject6, and a result greater than zero means the typed ID
        ' is used. With no ID, CreateNewProjectAutoIDWithStatus returns the new ID, and an empty
        ' result means nothing was created.
        If Len(txtID.Text) > 0 Then
            If CreateNewProject6(txtID.Text, txtTitle.Text, ViewState("Client"), ViewState("CRoleID"), _
             ddlType.SelectedValue, ddlStatus.SelectedValue, lvStatDate, _
             "Default", lvEstVal, lvDragVal, lvClosureDate, txtSource.Text, ddlConfidence.SelectedValue, lblError.Text) > 0 Then lvProjectID = txtID.Text
        Else
            lvProjectID = CreateNewProjectAutoIDWithStatus(txtTitle.Text, ViewState("Client"), ViewState("CRoleID"), _
                ddlType.SelectedValue, ddlStatus.SelectedValue, lvStatDate, _
                "Tmpl:DefaultPJT", lvEstVal, lvDragVal, lvClosureDate, txtSource.Text, ddlConfidence.SelectedValue, lblError.Text, True)
        End If

        ' Remarks, roles and field data are written only when a project ID was obtained.
        If Len(lvProjectID) > 0 Then

            If Len(txtRemarks.Text) > 0 Then UpdateJob(lvProjectID, "", Nothing, txtRemarks.Text, Nothing, lblError.Text)

            For Each r In dgRoles.Items
                txtRoleID = CType(r.FindControl("txtRoleID"), iContact.iContactPickerACTB)
                ' Only contacts that were picked (RoleID > 0) are added. The client role is
                ' skipped because its ID was already passed to the create call.
                If txtRoleID.RoleID > 0 And txtRoleID.RoleID <> ViewState("CRoleID") Then
                    CreateProjectRole(lvProjectID, "", txtRoleID.RoleID, dgRoles.DataKeys(r.ItemIndex), lblError.Text)
                End If
            Next

            Dim lvError As String = String.Empty
            Dim dgF As DataGridItem
            For Each dgF In dgField.Items
                lvValue = ""
                ' Text that is empty or not numeric falls back to FldType.blank, which reaches the
                ' Case Else text box.
                lvFld = NZInt(dgF.Cells(2).Text, FldType.blank)

                Select Case lvFld
                    Case FldType.DateOnly
                        Dim DatePk As Telerik.Web.UI.RadDatePicker = CType(dgF.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                        ' Date-only values are saved as "d MMM yyyy"; date-time values below use
                        ' 12-hour time with AM/PM.
                        If Not DatePk.IsEmpty Then lvValue = Format(DatePk.SelectedDate, "d MMM yyyy")
                    Case FldType.DateTime
                        Dim DateTimePk As Telerik.Web.UI.RadDateTimePicker = CType(dgF.FindControl("txtDteTime"), Telerik.Web.UI.RadDateTimePicker)
                        If Not DateTimePk.IsEmpty Then lvValue = Format(DateTimePk.SelectedDate, "d MMM yyyy hh:mm tt")
                    Case FldType.LookupValue
                        Dim ddl As DropDownList = CType(dgF.FindControl("ddllv"), DropDownList)
                        lvValue = ddl.SelectedValue
                    Case FldType.LongText
                        Dim ltxt As TextBox = CType(dgF.FindControl("txtLongTxt"), TextBox)
                        lvValue = ltxt.Text
                    Case Else
                        Dim ltxt As TextBox = CType(dgF.FindControl("txtTxt"), TextBox)
                        lvValue = ltxt.Text
                        If lvValue <> "" Then
                            Select Case lvFld
                                ' A currency value that is not numeric is saved as typed. A
                                ' numeric one is reformatted, e.g. "1234.5" becomes "$1,234.50".
                                Case FldType.Currency
                                    If Not IsNumeric(lvValue) Then Exit Select
                                    lvValue = Format(NZDec(lvValue, 0), "$#,##0.00")
                                Case FldType.CapsOnly
                                    lvValue = UCase(lvValue)
                            End Select
                        End If
                End Select
                ' Empty values are never written, so blank inputs and the "-- Select --" choice
                ' leave the field unset.
                If Len(lvValue) > 0 Then
                    If UpdateProjectData(lvProjectID, NZStr(dgField.DataKeys(dgF.ItemIndex), ""), lvValue, "", Nothing) <= 0 Then
                        ' Messages are joined with a literal \n and quotes are escaped, because
                        ' the text is placed inside a JavaScript alert string.
                        lvError &= IIf(lvError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgField.DataKeys(dgF.ItemIndex), "")) & "\' into other details field."
                    End If
                End If
            Next

            If Len(lvError) > 0 Then
                ' If any field fails, only the alert is sent: the window stays open and the opener
                ' is neither updated nor refreshed.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "Err", "<script>alert('" & lvError & "');</script>")
            Else
                Dim strScript As String
                strScript = "<script>"

                ' With both tid and hid present, the page acts as a picker and writes the result
                ' into the opener's form fields.
                If Request.QueryString("tid") <> "" And Request.QueryString("hid") <> "" Then
                    Dim lvDisp As iProjectPickerTextBox.DisplayType = CType(System.Web.HttpUtility.UrlDecode(Request.QueryString("disp")), iProjectPickerTextBox.DisplayType)
                    Dim lvReturnStr As String
                    ' Display types below ProjectID return the title, with " (ID)" added for Both.
                    ' For example, title "Roof", ID "P12" and Both give "Roof (P12)". Other types
                    ' return just the ID.
                    If lvDisp < iProjectPickerTextBox.DisplayType.ProjectID Then
                        lvReturnStr = txtTitle.Text & IIf(lvDisp = iProjectPickerTextBox.DisplayType.Both, " (" & lvProjectID & ")", "")
                    Else
                        lvReturnStr = lvProjectID
                    End If
                    ' The control names are URL-decoded and then JavaScript-string-encoded before
                    ' being placed inside the quoted form-field lookups.
                    Dim lvTid As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlDecode(Request.QueryString("Tid")))
                    Dim lvHid As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlDecode(Request.QueryString("hid")))
                    strScript = strScript & " if (window.parent.opener.document.forms[0]['" & _
                                lvTid & "'] != null) {" & _
                                "window.parent.opener.document.forms[0]['" & lvTid & _
                                "'].value = '" & ScriptQuotes(Trim(lvReturnStr)) & "';}"
                    strScript = strScript & " window.parent.opener.document.forms[0]['" & lvHid & _
                                "'].value = '" & ScriptQuotes(lvProjectID) & "';"
                    If Len(Request.QueryString("dtb")) > 0 Then
                        strScript = strScript & "window.parent.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlDecode(Request.QueryString("dtb"))) & _
                                                "'].value='" & ScriptQuotes(lvReturnStr) & "';"
                    End If

                    ' With PB=y the opener posts back using the tid control as event target;
                    ' otherwise the opener gets a generic postback or RefreshGrid if either
                    ' exists.
                    If Request.QueryString("PB") = "y" Then
                        strScript = strScript & " window.parent.opener.__doPostBack('" & lvTid & "','');"
                    Else
                        strScript &= " if (window.opener){if(window.opener.__doPostBack){window.opener.__doPostBack('','1');}else if(window.opener.RefreshGrid){window.opener.RefreshGrid();}}"
                    End If
                Else
                    ' Without picker parameters the opener is refreshed, and the user may open the
                    ' new project's summary in a popup before this window closes.
                    strScript &= "if (window.opener){if(window.opener.__doPostBack){window.opener.__doPostBack('','1');}else if(window.opener.RefreshGrid){window.opener.RefreshGrid();}}"
                    strScript &= "if (confirm('Record successfully saved.\nDo you wish to continue to edit this record?')) {" & _
                                JSPopupWindowCall("../../BCMain/tabs.htm?Prefix=PJ&Type=iProjectSum&PID=" & Server.UrlEncode(lvProjectID) & "&RoleID=" & ViewState("CRoleID"), lvProjectID, 800, 650, True, True, True, True) & "}"
                End If

                ' On every success path the window closes after the script above has run,
                ' including after the confirm prompt.
                strScript &= "top.close();" & _
                             "</script>"
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SuccessIn", strScript)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the field grid for the newly selected type; values already typed into the old rows
    ''' are discarded.
    ''' </summary>
    Private Sub ddlType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlType.SelectedIndexChanged
        LoadFields()
    End Sub

    ''' <summary>
    ''' Loops over every role row, collecting a message for each required role that was left empty.
    ''' Along the way it records the client details used by the save.
    ''' </summary>
    Private Sub cvRoles_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvRoles.ServerValidate
        Dim blnIsValid As Boolean = True
        Dim hFT As HtmlControls.HtmlInputHidden
        Dim lblRoleType As Label
        Dim strValidMsg As String = String.Empty
        Dim r As DataGridItem
        Dim txtRoleID As iContact.iContactPickerACTB
        For Each r In dgRoles.Items
            hFT = CType(r.FindControl("hFT"), HtmlControls.HtmlInputHidden)
            txtRoleID = CType(r.FindControl("txtRoleID"), iContact.iContactPickerACTB)
            lblRoleType = CType(r.FindControl("lblRoleType"), Label)
            ' A hidden value of "REQ" marks the role as required; a RoleID of zero or less means
            ' no contact was picked.
            If hFT.Value = "REQ" AndAlso txtRoleID.RoleID <= 0 Then
                blnIsValid = False
                strValidMsg &= "\n\'" & ScriptQuotes(lblRoleType.Text) & "\' is required."
            End If
            ' The row keyed "Client" supplies the client name and the client role ID used when
            ' creating the project.
            If dgRoles.DataKeys(r.ItemIndex) = "Client" Then
                Dim lvClient, lvCName As String
                lvClient = ""
                lvCName = ""
                Call iContact.iContact.GetRoleDetails(txtRoleID.RoleID, , , , , , lvCName, , , , , , , lvClient)
                If Len(lvClient) = 0 Then
                    ViewState("Client") = lvCName
                Else
                    ' If the client detail is empty, or is only "Main", "Bill To" or "Ship To",
                    ' the contact name is stored instead.
                    If lvClient = "Main" Or lvClient = "Bill To" Or lvClient = "Ship To" Then
                        ViewState("Client") = lvCName
                    Else
                        ViewState("Client") = lvClient
                    End If
                End If
                ViewState("CRoleID") = txtRoleID.RoleID
            End If
        Next
        args.IsValid = blnIsValid
        ' Each message starts with the two characters "\n", so a length above 2 means at least one
        ' message exists, and Mid from 3 drops the leading separator.
        If Len(strValidMsg) > 2 Then
            strValidMsg = "<script>alert('" & Mid(strValidMsg, 3) & "');</script>"
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "err", strValidMsg)
        End If
    End Sub
End Class
