' Lets a user view and edit security templates, where each template holds, per module, a list of
' permissions with a target text. Choosing a template in ddlSecTemplate reloads the outer grid of
' modules. Binding each module row runs its own query to fill a nested permission grid, whose
' ItemDataBound handler is attached in ItemCreated. Saving walks every module row and every nested
' permission row: it inserts all rows under the name in hNewTemplateName when that name is not yet
' in the list, and otherwise updates the selected template. Failures collect in lblError, while
' full success reloads the data and shows a browser alert.
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class TemplateSecurity
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button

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
        If Not IsPostBack Then
            ddlSecTemplate.ConnectionString = ConnStr
            ddlSecTemplate.Populate(False, "", "")
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim strSQL As String
        Dim dtModName As DataTable

        ' Lists each module that has template rows in any template, since there is no TemplateID
        ' filter, highest DispOrder first. Modules with no 'ModName' lookup entry drop out through
        ' the inner join.
        strSQL = "SELECT ModName FROM tblPJTTemplateSecurity PS " &
            "INNER JOIN tblPJTLookup LK ON PS.ModName = LK.LookupKey AND LK.LookupCat = 'ModName' " &
            "GROUP BY ModName, DispOrder ORDER BY DispOrder DESC"
        dtModName = New DataTable
        ExecSQLDR(strSQL, dtModName, 240, False, "")
        dgProjectSec.DataSource = dtModName
        dgProjectSec.DataBind()

        ' The session's recipient string is appended as a raw condition to the WHERE clause. Both
        ' save buttons show only when GetNextNo, minus 1, is above 0, that is, when it returns 2
        ' or more.
        btnSaveTemplate.Visible = GetNextNo("COUNT(TemplateID)", "tblPJTTemplateSecurity", _
                                               "WHERE TemplateID = " & SQLQuotes(ddlSecTemplate.SelectedValue, DBType.DBStringN) & " AND Permission = " & CInt(Permission.Security) & " AND " & Session("recipientstring"), 240) - 1 > 0
        btnSaveAsTemplate.Visible = btnSaveTemplate.Visible
    End Sub

    Private Sub ddlSecTemplate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlSecTemplate.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub dgProjectSec_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgProjectSec.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' ItemCreated also runs for rows rebuilt on postback, so the nested grid's handler is
            ' attached whenever the row exists, not only after a fresh bind.
            AddHandler DirectCast(e.Item.FindControl("dgModPermission"), DataGrid).ItemDataBound, AddressOf Me.dgModPermission_ItemDataBound
        End If
    End Sub

    Private Sub dgProjectSec_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgProjectSec.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim strSQL As String
            Dim dtSqlDR As DataTable
            Dim dgModPermission As DataGrid

            ' Loads this module's permission rows for the selected template, ordered by
            ' Permission. Rows whose permission has no 'Permission' lookup entry are dropped by
            ' the join.
            strSQL = "SELECT Description, Target, Permission FROM tblPJTTemplateSecurity " & _
                   "INNER JOIN tblPJTLookup ON tblPJTLookup.LookupCat = 'Permission' AND tblPJTLookup.LookupKey = tblPJTTemplateSecurity.Permission " & _
                   "WHERE TemplateID = " & SQLQuotes(ddlSecTemplate.SelectedValue, DBType.DBStringN) & _
                   " AND ModName = " & SQLQuotes(e.Item.DataItem("ModName"), DBType.DBStringN) & _
                   " ORDER BY Permission"
            dtSqlDR = New DataTable
            ExecSQLDR(strSQL, dtSqlDR, 240, False, "")
            dgModPermission = CType(e.Item.FindControl("dgModPermission"), DataGrid)
            With dgModPermission
                ' The first column's header is the module's lookup description, or an empty string
                ' when the lookup returns nothing.
                .Columns(0).HeaderText = NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup " & _
                    "WHERE LookupCat = 'ModName' AND LookupKey = " & _
                    SQLQuotes(e.Item.DataItem("ModName"), DBType.DBStringN), 240, False, ""), "")
                ' Unlike the buttons' test, these rows are editable only when GetNextNo returns
                ' exactly 2, counting this module's Security row. Enabled is set before DataBind
                ' so that dgModPermission_ItemDataBound can read it.
                .Enabled = GetNextNo("COUNT(TemplateID)", "tblPJTTemplateSecurity", _
                        "WHERE TemplateID = " & SQLQuotes(ddlSecTemplate.SelectedValue, DBType.DBStringN) & _
                        " AND ModName = " & SQLQuotes(e.Item.DataItem("ModName"), DBType.DBStringN) & _
                        " AND Permission = " & CInt(Permission.Security) & " AND " & _
                        Session("recipientstring"), 240) - 1 = 1
                .DataSource = dtSqlDR
                .DataBind()
            End With
        End If
    End Sub

    Private Sub dgModPermission_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' Reads Enabled from the nested grid that raised the event. For a disabled grid, each data
        ' row's picker image gets the NoDisplay class and its text box becomes read-only.
        If Not CType(sender, DataGrid).Enabled Then
            If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
                CType(e.Item.FindControl("txtTarget"), TargetPickerTextBox).PickerImageCssClass = "NoDisplay"
                CType(e.Item.FindControl("txtTarget"), TargetPickerTextBox).ReadOnly = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes every row of one module's permission grid to the selected template and returns False
    ''' if any row failed.
    ''' </summary>
    Private Function UpdateDgSecurity(ByVal dg As DataGrid, ByVal ModName As String) As Boolean
        Dim dgItem As DataGridItem
        Dim CurPermission As Permission
        Dim TargetClause As String
        Dim CurTarget As String
        Dim blnRet As Boolean = True

        TargetClause = ""
        CurTarget = ""

        For Each dgItem In dg.Items
            ' Gives AppendTarget the previous row's text, which is empty for the first row, before
            ' this row's Text is read. TargetClause then takes this row's text at the end of the
            ' pass.
            CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).AppendTarget(TargetClause)
            CurTarget = CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).Text

            ' The nested grid's data key for the row is cast to Permission and picks the database
            ' row that is written.
            CurPermission = CType(dg.DataKeys(dgItem.ItemIndex), Permission)
            ' A return of 0 counts as failure. The permission's description is added to lblError
            ' and the loop goes on, so one failed row does not stop the rest.
            If UpdateSecurity(ModName, CurPermission, CurTarget) = 0 Then
                lblError.Text &= "Error Updating " & NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup " & _
                                                               "WHERE LookupCat = 'Permission' AND LookupKey = " & _
                                                               CurPermission, 240, False, ""), "") & " for " & ModName & ".<br>"
                blnRet = False
            End If
            TargetClause = CurTarget
        Next
        Return blnRet
    End Function

    Private Function UpdateSecurity(ByVal ModName As String, ByVal CurPermission As Permission, ByVal NewTarget As String) As Integer
        Dim strSQL As String
        ' The template comes from ddlSecTemplate.SelectedValue, so TemplateInsertUpdate must set
        ' the selection before this runs.
        strSQL = "UPDATE tblPJTTemplateSecurity SET Target = " & SQLQuotes(NewTarget, DBType.DBStringN) & " " & _
               "WHERE TemplateID = " & SQLQuotes(ddlSecTemplate.SelectedValue, DBType.DBStringN) & _
               " AND ModName = " & SQLQuotes(ModName, DBType.DBStringN) & _
               " AND Permission = " & CurPermission
        Return ExecSQLNonQuery(strSQL, 240, False, "")
    End Function

    ''' <summary>
    ''' Same walk as UpdateDgSecurity, but each row is inserted as a new record.
    ''' </summary>
    Private Function InsertDgSecurity(ByVal dg As DataGrid, ByVal ModName As String) As Boolean
        Dim dgItem As DataGridItem
        Dim CurPermission As Permission
        Dim TargetClause As String
        Dim CurTarget As String
        Dim blnRet As Boolean = True

        TargetClause = ""
        CurTarget = ""

        For Each dgItem In dg.Items
            CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).AppendTarget(TargetClause)
            CurTarget = CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).Text

            CurPermission = CType(dg.DataKeys(dgItem.ItemIndex), Permission)
            If InsertSecurity(ModName, CurPermission, CurTarget) = 0 Then
                lblError.Text &= "Error Inserting " & NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup " & _
                                                               "WHERE LookupCat = 'Permission' AND LookupKey = " & _
                                                               CurPermission, 240, False, ""), "") & " for " & ModName & ".<br>"
                blnRet = False
            End If
            TargetClause = CurTarget
        Next
        Return blnRet
    End Function

    Private Function InsertSecurity(ByVal ModName As String, ByVal CurPermission As Permission, ByVal NewTarget As String) As Integer
        Dim strSQL As String

        ' TemplateID comes from hNewTemplateName rather than the dropdown, so the grid contents on
        ' screen are copied into the new template.
        strSQL = "INSERT INTO tblPJTTemplateSecurity (TemplateID, ModName, Permission, Target) " &
               "VALUES(" & SQLQuotes(hNewTemplateName.Value, DBType.DBStringN) & _
               ", " & SQLQuotes(ModName, DBType.DBStringN) & _
               ", " & CurPermission & _
               ", " & SQLQuotes(NewTarget, DBType.DBStringN) & _
               ")"
        Return ExecSQLNonQuery(strSQL, 240, False, "")
    End Function

    Private Sub TemplateInsertUpdate()
        Dim dgModName As DataGridItem
        Dim dgModRow As DataGridItem
        Dim blnRetVal As Boolean

        ' Names over 20 characters are refused before any write; a 21-character name only sets
        ' lblError. The hidden field is still cleared at the end.
        If Len(hNewTemplateName.Value) > 20 Then
            lblError.Text = "TemplateID can only be 20 characters long."
        Else
            blnRetVal = True
            ' A non-empty name that is missing from the dropdown means a new template. An empty
            ' name (plain Save) or an existing name falls through to the update branch.
            If ddlSecTemplate.Items.FindByValue(hNewTemplateName.Value) Is Nothing And hNewTemplateName.Value <> "" Then
                'Insert New Template Security
                For Each dgModName In dgProjectSec.Items
                    If Not InsertDgSecurity(CType(dgModName.FindControl("dgModPermission"), DataGrid), _
                                            dgProjectSec.DataKeys(dgModName.ItemIndex)) Then
                        blnRetVal = False
                    End If
                Next
            Else
                If hNewTemplateName.Value <> "" Then
                    ' Saving as an existing name such as 'Std' selects 'Std' and clears the field.
                    ' The updates below then overwrite 'Std' with the values shown, and the
                    ' success step skips the repopulate.
                    ddlSecTemplate.SelectedValue = ddlSecTemplate.Items.FindByValue(hNewTemplateName.Value).Value
                    hNewTemplateName.Value = ""
                End If
                For Each dgModRow In dgProjectSec.Items
                    If Not UpdateDgSecurity(CType(dgModRow.FindControl("dgModPermission"), DataGrid), _
                                            dgProjectSec.DataKeys(dgModRow.ItemIndex)) Then
                        blnRetVal = False
                    End If
                Next
            End If

            If blnRetVal Then
                ' Only the insert branch still has a name here, so the list is refilled to include
                ' the new template and that template is selected before LoadData rebinds.
                If hNewTemplateName.Value <> "" Then
                    ddlSecTemplate.ConnectionString = ConnStr
                    ddlSecTemplate.Populate(False, "", "")
                    'Adding New Security Template, select new template.
                    ddlSecTemplate.SelectedValue = ddlSecTemplate.Items.FindByValue(hNewTemplateName.Value).Value
                End If

                LoadData()
                ' The selected template name is JavaScript-encoded before it is placed in the
                ' alert text.
                ClientScript.RegisterClientScriptBlock([GetType](), "", "<script>alert('" & System.Web.HttpUtility.JavaScriptStringEncode(ddlSecTemplate.SelectedValue) & " Saved Successfully');</script>")
            End If
        End If

        ' Cleared on every path so that a later plain Save does not reuse the name.
        hNewTemplateName.Value = ""
    End Sub

    Private Sub btnSaveTemplate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveTemplate.Click
        TemplateInsertUpdate()
    End Sub

    Private Sub btnSaveAsTemplate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAsTemplate.Click
        ' Save As needs a name; TemplateInsertUpdate then inserts or updates depending on whether
        ' that name already exists.
        If hNewTemplateName.Value = "" Then Exit Sub
        TemplateInsertUpdate()
    End Sub

End Class
