' Stand-in for the iContact library of the product family: iContactPickerACTB, the person/role picker.
' A text box with the browser's own autocomplete over the roles in the database (a <datalist> of
' "DisplayName (Organisation)"), and a hidden field holding the chosen RoleID. On postback, when the
' hidden field is empty, the typed text is resolved to a RoleID if it names exactly one role.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace iContact

    Public Class iContactPickerACTB
        Inherits CompositeControl

        Private Const ListID As String = "iContactPickerACTB_Roles"
        Private txt As TextBox
        Private hf As HiddenField

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            txt = New TextBox()
            txt.ID = "txt"
            hf = New HiddenField()
            hf.ID = "hfRoleID"
            Controls.Add(txt)
            Controls.Add(hf)
        End Sub

        ' The chosen RoleID; -1 when none. Setting a value <= 0 clears the picker.
        Public Property RoleID As Integer
            Get
                EnsureChildControls()
                Dim id As Integer
                If Integer.TryParse(hf.Value, id) AndAlso id > 0 Then Return id
                id = ResolveRoleID(Trim(txt.Text))
                If id > 0 Then hf.Value = CStr(id)
                Return id
            End Get
            Set(ByVal value As Integer)
                EnsureChildControls()
                If value > 0 Then
                    hf.Value = CStr(value)
                    txt.Text = ""
                    For Each r As DataRow In Roles().Rows
                        If CInt(r("RoleID")) = value Then txt.Text = CStr(r("Label"))
                    Next
                Else
                    hf.Value = ""
                    txt.Text = ""
                End If
            End Set
        End Property

        ' Every role with its label "DisplayName" or "DisplayName (Organisation)".
        Private Shared Function Roles() As DataTable
            Dim dt As DataTable = StubTable("SELECT R.RoleID, P.DisplayName, R.Organisation FROM tblCtcRoles R" &
                                            " INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID ORDER BY P.DisplayName, R.Organisation, R.RoleID")
            dt.Columns.Add("Label", GetType(String))
            For Each r As DataRow In dt.Rows
                Dim org As String = Trim(r("Organisation") & "")
                r("Label") = Trim(r("DisplayName") & "") & IIf(org = "", "", " (" & org & ")")
            Next
            Return dt
        End Function

        ' The RoleID whose label (or else display name) equals the text, if exactly one role has it; else -1.
        Private Shared Function ResolveRoleID(ByVal Text As String) As Integer
            If Len(Text) = 0 Then Return -1
            Dim dt As DataTable = Roles()
            For Each col As String In New String() {"Label", "DisplayName"}
                Dim found As Integer = -1, n As Integer = 0
                For Each r As DataRow In dt.Rows
                    If String.Equals(Trim(r(col) & ""), Text, StringComparison.OrdinalIgnoreCase) Then
                        found = CInt(r("RoleID"))
                        n += 1
                    End If
                Next
                If n = 1 Then Return found
                If n > 1 Then Return -1
            Next
            Return -1
        End Function

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            EnsureChildControls()
            ' Typing clears the chosen role, so the server resolves the new text.
            txt.Attributes("list") = ListID
            txt.Attributes("autocomplete") = "off"
            txt.Attributes("oninput") = "document.getElementById('" & hf.ClientID & "').value='';"
            If Not Width.IsEmpty Then txt.Width = Width
            MyBase.Render(writer)

            ' One list of roles per page, shared by all pickers on it.
            If Page IsNot Nothing AndAlso Page.Items(ListID) Is Nothing Then
                Page.Items(ListID) = True
                writer.Write("<datalist id=""" & ListID & """>")
                For Each r As DataRow In Roles().Rows
                    writer.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(CStr(r("Label"))) & """></option>")
                Next
                writer.Write("</datalist>")
            End If
        End Sub

    End Class

End Namespace
