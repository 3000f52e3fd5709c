Imports System.Text.RegularExpressions
Imports System.Web
Imports IGWebAppSecure
Imports System.Web.UI.WebControls

Public Class PJTSecurity
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""

        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        'Regardless of what permission has been set, the user MUST be part of a security which has view permission

        'Okay let's first get the distinct modnames the user is allowed to view
        Dim strSQL As String = "SELECT ModName FROM tblPJTProjectSecurity PS" & _
            " INNER JOIN tblPJTLookup LK ON PS.ModName = LK.LookupKey AND LK.LookupCat = 'ModName'" & _
            " WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN) & _
            " AND Permission = " & Permission.Security & _
            " AND " & Session("recipientstring") & _
            " GROUP BY ModName, DispOrder" & _
            " ORDER BY DispOrder DESC"

        Dim dt As New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")

        dgProjectSec.DataSource = dt
        dgProjectSec.DataBind()

    End Sub

    Private Sub dgProjectSec_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgProjectSec.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'modName is the key of dg
            Dim strSQL As String = "SELECT Description, Target, Permission FROM tblPJTProjectSecurity" & _
                " INNER JOIN tblPJTLookup ON tblPJTLookup.LookupCat = 'Permission' AND tblPJTLookup.LookupKey = tblPJTProjectSecurity.Permission" & _
                " WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN) & _
                " AND ModName = " & SQLQuotes(e.Item.DataItem("ModName"), DBType.DBStringN) & _
                " ORDER BY Permission"

            Dim dt As New DataTable
            ExecSQLDR(strSQL, dt, 240, False, "")

            Dim tmpDG As DataGrid = e.Item.FindControl("dgModPermission")

            tmpDG.Columns(0).HeaderText = NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'ModName' AND LookupKey = " & SQLQuotes(e.Item.DataItem("ModName"), DBType.DBStringN), 240, False, ""), "")
            tmpDG.DataSource = dt
            tmpDG.DataBind()
        End If
    End Sub

    Private Sub dgProjectSec_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles dgProjectSec.ItemCreated
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim tmpDG As DataGrid = e.Item.FindControl("dgModPermission")
            AddHandler tmpDG.ItemCreated, AddressOf dgModPermission_ItemCreated
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            Dim tmpbtn As Button = e.Item.FindControl("btnAllUpdate")
            AddHandler tmpbtn.Click, AddressOf btnAllUpdate_Click
        End If
    End Sub

    'I got this line by checking that the cell was header. If you know some other way please let me know
    Private Sub dgModPermission_ItemCreated(sender As Object, e As DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.Header Then
            Dim tmpbtn As Button = CType(e.Item.FindControl("btnUpdate"), Button)
            tmpbtn.Text = "Update " & e.Item.Cells(0).Text & " Security"
            AddHandler tmpbtn.Click, AddressOf btnUpdate_Click
        End If
    End Sub

    Private Sub btnAllUpdate_Click(sender As Object, e As EventArgs)
        'Here I am going to assume that this is called when All Update button is clicked
        'For each datagrid, call UpdateDgSecurity if the return is false hide the all update is successful statement
        Dim AllSuccess As Boolean = True
        For Each tmpItem As DataGridItem In dgProjectSec.Items
            If Not UpdateDgSecurity(tmpItem.FindControl("dgModPermission"), dgProjectSec.DataKeys(tmpItem.ItemIndex)) Then AllSuccess = False
        Next

        If AllSuccess Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "", "<script>alert('All Settings Update Successfully');</script>")
    End Sub

    'The generic Update button
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs)
        Dim curdg As DataGrid = sender.parent.parent.parent.parent
        Dim CurModName As String = dgProjectSec.DataKeys(CType(curdg.Parent.Parent, DataGridItem).ItemIndex)

        If UpdateDgSecurity(curdg, CurModName) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "", "<script>alert('" & _
                NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'ModName' AND LookupKey = " & SQLQuotes(CurModName, DBType.DBStringN), 240, False, ""), "") & _
                " Security Settings Update Successfully');</script>")
        End If
    End Sub


    Private Function UpdateDgSecurity(dg As DataGrid, ModName As String) As Boolean
        Dim result As Boolean = True

        Dim CurPermission As Integer
        Dim LastTarget, CurTarget As String
        LastTarget = ""
        CurTarget = ""

        For Each dgItem As DataGridItem In dg.Items
            CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).AppendTarget(LastTarget)

            CurTarget = CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).Text

            'CurPermission is the key
            CurPermission = dg.DataKeys(dgItem.ItemIndex)

            If UpdateSecurity(ModName, CurPermission, CurTarget) = 0 Then
                lblError.Text &= "Error Updating " & NZStr(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'Permission' AND LookupKey = " & CurPermission, 240, False, ""), "") & " for " & ModName & ".<br>"
                result = False
            End If

            LastTarget = CurTarget
        Next

        Return result
    End Function

    Private Function UpdateSecurity(ModName As String, CurPermission As iProject.Permission, NewTarget As String) As Integer
        Dim sql As String = "UPDATE tblPJTProjectSecurity SET Target = " & SQLQuotes(NewTarget, DBType.DBStringN) & _
            " WHERE ProjectID = " & SQLQuotes(HttpUtility.UrlDecode(NZStr(Request.QueryString("PID"), "")), DBType.DBStringN) & _
            " AND ModName = " & SQLQuotes(ModName, DBType.DBStringN) & _
            " AND Permission = " & CurPermission
        Return ExecSQLNonQuery(sql, 240, False, "")
    End Function

End Class
