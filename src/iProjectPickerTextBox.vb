' A server control for picking a project. A hidden textbox holds the selected ProjectID, and a
' read-only textbox shows that project's title and/or ID, read from vwPJTProjects. The search
' button opens the Search.aspx popup, and the query string carries this control's client IDs so
' the popup can write its choice back into those fields. When the control is linked to a
' DataTextBox, that box's text is searched on the server into tblPJTShortlist: one match sets
' ProjectID and raises OnChange, and any other count opens the popup on the shortlist. Settings
' live in ViewState or in the child controls; OnInit creates the children and image defaults,
' OnLoad wires the key scripts, and Render builds the click scripts.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports IGWebAppSecure


''' <summary>
''' INamingContainer prefixes the child IDs with this control's ID, so each instance's hfld and
''' txtDisplay get distinct client IDs, which the popup URLs and click scripts depend on.
''' </summary>
<ToolboxData("<{0}:iProjectPickerTextBox Runat=Server></{0}:iProjectPickerTextBox>")> _
<DefaultProperty("ProjectID")> _
Public Class iProjectPickerTextBox
    Inherits WebControls.WebControl
    Implements INamingContainer

    ''' <summary>
    ''' Except for All, the value is sent to the popup by its name and used as the LookupKey in
    ''' tblPJTLookup, whose Description is added as a SQL condition; All skips that filter.
    ''' </summary>
    Public Enum PhaseType
        All = 0
        Sales = 1
        Production = 2
        Completed = 3
        Cancelled = 4
    End Enum

    ''' <summary>
    ''' Holds the selected ProjectID; WithEvents lets its TextChanged on postback raise OnChange.
    ''' </summary>
    Private WithEvents hfld As New TextBox
    Private txtDisplay As New TextBox
    ''' <summary>
    ''' Cached result of the DataTextBox lookup; set back to Nothing whenever DataTextBoxID changes
    ''' so the next read searches again.
    ''' </summary>
    Private txtDTB As TextBox
    ''' <summary>
    ''' Flag that the DataTextBox keyup script sets to 1 and the server sets back to 0; the search
    ''' button posts back only while it is 1, and otherwise opens the popup.
    ''' </summary>
    Private hDTBOC As New HtmlInputHidden
    Private WithEvents img As New ImageButton
    Private imgClear As New ImageButton
    ''' <summary>
    ''' Opens the new-project page in a popup window when PickerAddVisible is set.
    ''' </summary>
    Private imgAdd As New RedirectImageButton
    Private connStr As String = modData.ConnStr

    Public Event OnChange As EventHandler

    ''' <summary>
    ''' The getter reads the hidden field. The setter looks the ID up through GetDispData, which
    ''' fills txtDisplay.Text; an ID that is not found leaves the hidden field empty, and an empty
    ''' value clears both boxes.
    ''' </summary>
    <Category("Data"), Bindable(True)> _
    Public Property ProjectID() As String

        Get
            On Error Resume Next
            EnsureChildControls()
            ProjectID = hfld.Text

        End Get

        Set(ByVal Value As String)

            On Error Resume Next
            EnsureChildControls()

            If Value <> "" Then
                If GetDispData(Value, txtDisplay.Text) Then
                    hfld.Text = Value
                Else
                    hfld.Text = ""
                End If
            Else
                txtDisplay.Text = ""
                hfld.Text = ""
            End If

        End Set

    End Property

    ''' <summary>
    ''' Falls back to the control's ID when unset or empty; the result is passed to the popup as
    ''' cid.
    ''' </summary>
    <Category("Misc"), Bindable(True)> _
    Public Property CookieID() As String

        Get

            On Error Resume Next

            EnsureChildControls()

            If ViewState("CID") Is Nothing Then
                Return Me.ID
            ElseIf ViewState("CID") = "" Then
                Return Me.ID
            Else
                Return ViewState("CID")
            End If

        End Get

        Set(ByVal Value As String)

            On Error Resume Next

            EnsureChildControls()

            ViewState("CID") = Value

        End Set

    End Property

    <Category("Appearance"), Bindable(False)> _
    Public ReadOnly Property HiddenFieldClientID() As String

        Get

            EnsureChildControls()

            Return hfld.ClientID

        End Get

    End Property

    <Category("Appearance"), Bindable(True)> _
    Public ReadOnly Property Text() As String
        Get

            EnsureChildControls()
            Return txtDisplay.Text

        End Get
    End Property

    ''' <summary>
    ''' Reads True until ViewState holds a value.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Property ShowTextbox() As Boolean

        Get

            On Error Resume Next

            If ViewState("ShowTextbox") IsNot Nothing Then Return ViewState("ShowTextbox")
            Return True

        End Get

        Set(ByVal Value As Boolean)

            ViewState("ShowTextbox") = Value

        End Set

    End Property

    ''' <summary>
    ''' The order matters: GetDispData treats anything below ProjectID (Both and Title) as a title
    ''' lookup, and the value goes into the popup URL as its number, e.g. disp=0 for Both.
    ''' </summary>
    Enum DisplayType
        Both
        Title
        ProjectID
    End Enum

    ''' <summary>
    ''' An unset ViewState entry converts to 0, so Display reads as Both until it is set.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Property Display() As DisplayType

        Get

            On Error Resume Next

            Return ViewState("Display")
            Return DisplayType.Both

        End Get

        Set(ByVal Value As DisplayType)

            ViewState("Display") = Value

        End Set

    End Property

    <Category("Appearance"), Bindable(False)> _
    Public ReadOnly Property TextboxClientID() As String

        Get

            EnsureChildControls()

            Return txtDisplay.ClientID

        End Get

    End Property

    ''' <summary>
    ''' These picker properties pass straight through to the child buttons, which exist from field
    ''' initialisation, so values set in markup are in place before OnInit fills any still-empty
    ''' image URL with a default.
    ''' </summary>
    <Category("Appearance"), Bindable(True)> _
    Public Property PickerImageUrl() As String

        Get

            Return img.ImageUrl

        End Get

        Set(ByVal Value As String)

            img.ImageUrl = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerImageCssClass() As String

        Get

            Return img.CssClass

        End Get

        Set(ByVal Value As String)

            img.CssClass = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerClearUrl() As String

        Get

            Return imgClear.ImageUrl

        End Get

        Set(ByVal Value As String)

            imgClear.ImageUrl = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerClearCssClass() As String

        Get

            Return imgClear.CssClass

        End Get

        Set(ByVal Value As String)

            imgClear.CssClass = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerAddUrl() As String

        Get

            Return imgAdd.ImageUrl

        End Get

        Set(ByVal Value As String)

            imgAdd.ImageUrl = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerAddCssClass() As String

        Get

            Return imgAdd.CssClass

        End Get

        Set(ByVal Value As String)

            imgAdd.CssClass = Value

        End Set
    End Property

    <Category("Appearance"), Bindable(True)> _
    Public Property PickerAddVisible() As Boolean
        Get
            Return imgAdd.Visible
        End Get
        Set(ByVal Value As Boolean)
            imgAdd.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' Size of the add-project popup; OnInit sets 480 by 800 while these read 0.
    ''' </summary>
    <Category("Appearance"), Bindable(False)> _
    Public Property PickerAddPHeight() As Integer
        Get
            Return imgAdd.PHeight
        End Get
        Set(ByVal Value As Integer)
            imgAdd.PHeight = Value
        End Set
    End Property

    <Category("Appearance"), Bindable(False)> _
    Public Property PickerAddPWidth() As Integer
        Get
            Return imgAdd.PWidth
        End Get
        Set(ByVal Value As Integer)
            imgAdd.PWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Render appends "&amp;" and the popup parameters to this path, so the value is expected to
    ''' carry its own "?"; the OnInit default does.
    ''' </summary>
    <Category("Appearance"), Bindable(False)> _
    Public Property PickerAddPage() As String
        Get
            Return ViewState("AddPage")
        End Get
        Set(ByVal Value As String)
            ViewState("AddPage") = Value
        End Set
    End Property

    ''' <summary>
    ''' With a DataTextBox linked this always reads True, because the search postback needs it;
    ''' setting False while linked forces True and then throws.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Overloads Property AutoPostBack() As Boolean
        Get
            Return IIf(DataTextBox Is Nothing, txtDisplay.AutoPostBack, True)
        End Get
        Set(ByVal Value As Boolean)
            If DataTextBox IsNot Nothing And Not Value Then
                txtDisplay.AutoPostBack = True
                Throw New Exception("When picker is link with a textbox, AutoPostBack must always be true")
            Else
                txtDisplay.AutoPostBack = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always reads True and refuses to be disabled; ReadOnly is the way to lock the picker.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Overrides Property Enabled() As Boolean
        Get
            Enabled = True
        End Get
        Set(ByVal Value As Boolean)
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property

    ''' <summary>
    ''' Unset reads as False. When True, Render disables the display box and hides the search and
    ''' clear buttons.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Property [ReadOnly]() As Boolean
        Get
            On Error Resume Next
            Return ViewState("RO")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("RO") = Value
        End Set
    End Property

    ''' <summary>
    ''' Hides through the CSS display style instead of Control.Visible, so the control and its
    ''' fields are still rendered and still post their values.
    ''' </summary>
    <Category("Behavior"), Bindable(True)> _
    Public Shadows Property Visible() As Boolean
        Get
            Return IIf(Style("Display") = "none", False, True)
        End Get
        Set(ByVal Value As Boolean)
            Style("Display") = IIf(Value, "", "none")
        End Set
    End Property

    ''' <summary>
    ''' Setting this clears the cached textbox so the lookup runs again; if the new box is found,
    ''' AutoPostBack is forced to True.
    ''' </summary>
    <Category("SearchOptions"), Bindable(True), Description("Raise onChange Event upon single result return matching textbox.text")> _
    Public Property DataTextBoxID() As String
        Get

            On Error Resume Next
            Return ViewState("dtbID")
            Return ""

        End Get
        Set(ByVal Value As String)
            ViewState("dtbID") = Value
            txtDTB = Nothing
            If DataTextBox IsNot Nothing Then
                AutoPostBack = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starting at Parent, each level's FindControl is tried with DataTextBoxID until a match is
    ''' found. Past the top of the tree ctl is Nothing, the next call errors and jumps to Err_, so
    ''' an unknown ID returns Nothing. A match also names the flag field "h" plus the textbox ID.
    ''' </summary>
    <Category("SearchOptions"), Bindable(False)> _
    Public ReadOnly Property DataTextBox() As TextBox
        Get

            On Error GoTo Err_

            Dim ctl As Control = Me.Parent
            While txtDTB Is Nothing
                txtDTB = ctl.FindControl(DataTextBoxID)
                ctl = ctl.Parent
                If txtDTB IsNot Nothing Then hDTBOC.ID = "h" & txtDTB.ID
            End While

            Err_:
            Return txtDTB

        End Get
    End Property

    ''' <summary>
    ''' A pipe-separated list of column names to search, e.g. "Title|Client".
    ''' </summary>
    <Category("SearchOptions"), Bindable(True)> _
    Public Property FieldName() As String
        Get
            On Error Resume Next
            Return ViewState("FN")
            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("FN") = Value
        End Set
    End Property

    Enum Matching
        LikeMatch
        ExactMatch
    End Enum

    ''' <summary>
    ''' Unset reads as 0, which is LikeMatch.
    ''' </summary>
    <Category("SearchOptions"), Bindable(True)> _
    Public Property CondOperator() As Matching
        Get
            On Error Resume Next
            Return ViewState("CO")
            Return Matching.LikeMatch
        End Get
        Set(ByVal Value As Matching)
            ViewState("CO") = Value
        End Set
    End Property

    <Category("SearchOptions"), Bindable(True)> _
    Public Property AutoWildCard() As Boolean
        Get
            On Error Resume Next
            If ViewState("AWC") IsNot Nothing Then Return ViewState("AWC")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AWC") = Value
        End Set
    End Property

    ''' <summary>
    ''' Unset converts to False, so grouping by the search fields is off until set.
    ''' </summary>
    <Category("SearchOptions"), Bindable(True)> _
    Public Property GroupBySearchField() As Boolean
        Get
            On Error Resume Next
            Return ViewState("GBSF")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("GBSF") = Value
        End Set
    End Property

    ''' <summary>
    ''' Unset reads as 0, which is All.
    ''' </summary>
    <Category("SearchOptions"), Bindable(True)> _
    Public Property Phase() As PhaseType
        Get
            Return ViewState("Phase")
        End Get
        Set(ByVal Value As PhaseType)
            ViewState("Phase") = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the popup script straight into the response, so the window opens when the browser
    ''' loads the page.
    ''' </summary>
    Public Sub PopUpSelection()
        _PopUpSelection()
    End Sub

    Public Sub DoSearch(ByVal Data As String, Optional ByVal Field As String = Nothing, Optional ByVal CondMatch As Matching = Matching.LikeMatch, Optional ByVal AddWildCard As Boolean = True, Optional ByVal GroupByField As Boolean = True)
        _DoSearch(Data, Field, CondMatch, AddWildCard, GroupByField)
    End Sub

    ''' <summary>
    ''' Returns True only when the project exists, and returns its display text through DispOutput;
    ''' an empty ID jumps straight to Err_ and returns False without touching DispOutput.
    ''' </summary>
    Private Function GetDispData(ByVal strProjectID As String, ByRef DispOutput As String) As Boolean

        On Error GoTo Err_

        If Len(strProjectID) = 0 Then GoTo Err_

        Dim cmd As SqlCommand
        Dim cn As New SqlConnection(connStr)
        Dim dr As SqlDataReader

        If Display < DisplayType.ProjectID Then
            ' An ID that is not found leaves no text of an earlier project behind.
            DispOutput = ""
            cmd = New SqlCommand("SELECT Title FROM vwPJTProjects WHERE (ProjectID=" & SQLQuotes(strProjectID, DBType.DBStringN) & ")", cn)
            cn.Open()
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dr.Read Then
                ' Example: title "Bridge", ID "P100": Both gives "Bridge (P100)", Title gives
                ' "Bridge". A null title under Both gives " (P100)", which Trim turns into
                ' "(P100)".
                DispOutput = Trim(NZStr(dr(0), "") & IIf(Display = DisplayType.Both, " (" & strProjectID & ")", ""))
                GetDispData = True
            End If
            dr.Close()
            cn.Close()
        Else
            ' In ProjectID mode the query only confirms the ID exists: DispOutput is the ID when
            ' found and "" otherwise.
            DispOutput = NZStr(ExecSQLScalar("SELECT ProjectID FROM vwPJTProjects WHERE ProjectID = " & SQLQuotes(strProjectID, DBType.DBStringN), 240, False, ""), "")
            GetDispData = Len(DispOutput) > 0
        End If

        If DataTextBox IsNot Nothing Then DataTextBox.Text = DispOutput 'In some situations, viewstate is lost after certain postback events causing "ReadOnly/Required" to disappear, thus setting its value manually.

        ' Both the normal path and the error path pass through here, so the connection is closed
        ' even after a failure that follows Open.
        Exit_:

        If cn IsNot Nothing Then cn.Close()
        dr = Nothing
        cmd = Nothing
        cn = Nothing

        Exit Function

        Err_:

        GetDispData = False
        GoTo Exit_

    End Function

    ''' <summary>
    ''' Scripts are attached here because they use ClientIDs, which are settled only once the
    ''' control sits in its final place in the page.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        On Error Resume Next

        EnsureChildControls()
        ' The clear script and the search window (PB=y) call __doPostBack on this page.
        If AutoPostBack Then Page.ClientScript.GetPostBackEventReference(Me, "")

        ' For a pixel width the display box gets 60 pixels less to leave room for the buttons,
        ' e.g. 300px gives 240px; other units are passed on unchanged.
        If Width.IsEmpty = False Then
            Select Case Width.Type
                Case UnitType.Pixel
                    txtDisplay.Width = Unit.Pixel(CInt(Width.Value - 60))
                Case Else
                    txtDisplay.Width = Width
            End Select
        Else
            txtDisplay.Width = Width
        End If
        txtDisplay.Height = Height()
        txtDisplay.CssClass = CssClass()
        ' An unset ShowTextbox reads as True, so the display textbox is shown unless
        ' ShowTextbox is set to False.
        If ShowTextbox Then
            txtDisplay.Style.Remove("Display")
        Else
            txtDisplay.Style.Add("Display", "None")
        End If

        If [ReadOnly] = False Then
            txtDisplay.Enabled = True
            If DataTextBox Is Nothing Then
                img.ToolTip = "Click here to select a Project"
                img.Attributes.Add("OnClick", PopUpCode() & "return false;")
            Else
                img.ToolTip = "Click here to perform search"
                ' If the data textbox has text and has been typed in since the last reset,
                ' returning true lets the button post back so imgSearch_Clicked searches on the
                ' server; otherwise the popup opens.
                img.Attributes.Add("OnClick", "if (document.getElementById('" & DataTextBox.ClientID & "').value != '' && document.getElementById('" & hDTBOC.ClientID & "').value == 1) {return true;}" & PopUpCode() & "return false;")
            End If
            imgAdd.ToolTip = "Click here to add new project"
            If PickerAddVisible Then
                imgAdd.Redirect = True
                imgAdd.AutoPostBack = False
                ' Example: application path "/App" with the default page gives
                ' "/App/iProject/Projects/NewProject.aspx?PType=Project&tid=...".
                imgAdd.URL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & PickerAddPage & "&" & PopUpQueryString()
                imgAdd.IsPopup = True
                imgAdd.Resizable = True
                imgAdd.Scrollable = True
                imgAdd.Statusbar = True
            End If
            ' The clear button shows only when a project is selected and it has an image.
            If (ProjectID = "") Or (imgClear.ImageUrl = "") Then
                imgClear.Style.Add("Display", "None")
            Else
                imgClear.Style.Remove("Display")
            End If
            imgClear.ToolTip = "Click here to clear the textbox"
            ' The clear script empties both fields and hides itself. It posts back only when
            ' AutoPostBack is on and a value was actually cleared, so the server sees hfld change
            ' and raises OnChange.
            Dim s As String = "var oldid = " & hfld.ClientID & ".value;" & hfld.ClientID & ".value='';" & txtDisplay.ClientID & ".value='';this.style.display='none';"
            If DataTextBox IsNot Nothing Then s &= "document.getElementById('" & DataTextBox.ClientID & "').value='';"
            s &= IIf(AutoPostBack, "if (oldid != '') {__doPostBack('" & txtDisplay.ClientID & "','');}", "") & "return false;"
            imgClear.Attributes.Add("OnClick", s)
        Else
            txtDisplay.Enabled = False
            img.Visible = False
            imgClear.Visible = False
        End If

        MyBase.Render(output)

    End Sub

    ''' <summary>
    ''' The add order sets the render order. The fixed IDs keep client IDs the same from request to
    ''' request, so posted values match up.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        hfld.ID = "hfld"
        hfld.Text = ""
        hfld.Style.Add("Display", "None") 'Hide hidden-field instead of Visible = false - this grants our ability to read its value during postback
        Controls.Add(hfld)
        txtDisplay.ID = "txtDisplay"
        img.ID = "img"
        Controls.Add(txtDisplay)
        Controls.Add(img)
        Controls.Add(imgAdd)
        Controls.Add(imgClear)
        Controls.Add(hDTBOC)

    End Sub

    ''' <summary>
    ''' The same parameters as PopUpCode without the Search.aspx path; used to build the add-project
    ''' URL.
    ''' </summary>
    Private Function PopUpQueryString() As String

        Dim s As String = "tid=" & TextboxClientID() & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y", "") & "&disp=" & Display & "&cid=" & CookieID & "&Phase=" & [Enum].GetName(GetType(PhaseType), Phase)
        If DataTextBox IsNot Nothing Then s &= "&dtb=" & DataTextBox.ClientID

        PopUpQueryString = s

    End Function

    Private Sub _PopUpSelection()
        Page.Response.Write("<script>" & PopUpCode() & "</script>")
    End Sub

    Private Function PopUpCode() As String

        ' tid and hid tell the popup where to write its choice, PB=y makes it post back, and dtb
        ' names the linked data textbox.
        Dim s As String = (HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/iProject/Pickers/Search.aspx?tid=") & TextboxClientID & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y", "") & "&disp=" & Display & "&cid=" & CookieID & "&Phase=" & [Enum].GetName(GetType(PhaseType), Phase)
        If DataTextBox IsNot Nothing Then s &= "&dtb=" & DataTextBox.ClientID

        PopUpCode = JSPopupWindowCall(s, "iProjectPicker", 800, 550, True, True, True, True)

    End Function

    ''' <summary>
    ''' The display box is read-only, so it changes only through the popup or the scripts. A linked
    ''' data textbox gets Enter mapped to a click on the search button, and keyup setting the flag
    ''' to 1; the flag goes back to 0 on every load.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        txtDisplay.ReadOnly = True
        If DataTextBox IsNot Nothing Then
            hDTBOC.Value = 0
            DataTextBox.Attributes.Add("onKeyDown", "if (event.keyCode == 13) {document.getElementById('" & img.ClientID & "').click();return false;}")
            DataTextBox.Attributes.Add("onKeyUp", "document.getElementById('" & hDTBOC.ClientID & "').value=1;")
        End If

    End Sub

    ''' <summary>
    ''' Runs when the posted hidden value differs from the previous one; it clears the typed-in flag
    ''' and raises OnChange.
    ''' </summary>
    Private Sub txtDisplay_TextChanged(sender As Object, e As EventArgs) Handles hfld.TextChanged
        hDTBOC.Value = 0
        RaiseEvent OnChange(Me, e)
    End Sub

    ''' <summary>
    ''' Searches only when a data textbox is linked and has text, using the SearchOptions
    ''' properties.
    ''' </summary>
    Private Sub imgSearch_Clicked(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles img.Click
        If DataTextBox IsNot Nothing Then
            Dim sTmp As String = DataTextBox.Text
            If Len(sTmp) > 0 Then
                DoSearch(sTmp, FieldName, CondOperator, AutoWildCard, GroupBySearchField)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each pipe-separated field passes through MakeFieldNameSafe and is joined again:
    ''' "Title|Client" builds "|Title|Client", and Mid from 2 gives "Title|Client".
    ''' </summary>
    Private Sub _DoSearch(ByVal Data As String, ByVal Field As String, ByVal CondMatch As Matching, ByVal AddWildCard As Boolean, ByVal GroupByField As Boolean)

        Dim s As String = String.Empty
        Dim str As String = String.Empty
        Dim i As Integer
        Dim strFLD As String
        Dim strSQL As String
        Dim fld() As String = Split(Field, "|")
        For Each strFLD In fld
            s &= "|" & MakeFieldNameSafe(strFLD)
        Next
        Field = Mid(s, 2)

        If Len(Field) > 0 Then

            ' The where clause comes from GetStrWhere; the phase condition is then ANDed on, and
            ' GROUP BY adds the fields when GroupByField is set, e.g. ", Title, Client".
            str = GetStrWhere(Split(Field, "|"), Data, CondMatch, AddWildCard, True)

            'Manually set limit on the Phase of Projects
            If Phase <> PhaseType.All Then
                str &= " AND " & ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'Phase' AND LookupKey = " & SQLQuotes([Enum].GetName(GetType(PhaseType), Phase), DBType.DBStringN), 240, False, "")
            End If

            str &= " GROUP BY vwPJTProjects.ProjectID" & IIf(GroupByField, ", " & Replace(Field, "|", ", "), "")

        ElseIf Phase <> PhaseType.All Then

            str = ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'Phase' AND LookupKey = " & SQLQuotes([Enum].GetName(GetType(PhaseType), Phase), DBType.DBStringN), 240, False, "") & " GROUP BY vwPJTProjects.ProjectID"

        End If

        If Len(str) > 0 Then
            ' Clears this login's earlier shortlist rows, then inserts the matching projects with
            ' SearchID 1, keeping only projects the user can reach through a view permission or a
            ' project role; i is the number of rows inserted.
            ExecSQLNonQuery("DELETE FROM tblPJTShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND (SearchID > 0 OR SearchID = -1)", 240, False, "")
            strSQL = "INSERT INTO tblPJTShortlist (LoginID, ProjectID, SearchID) SELECT " & GetCurrentLoginID() & ", vwPJTProjects.ProjectID, 1 FROM vwPJTProjects LEFT OUTER JOIN tblPJTProjectSecurity PS ON PS.ProjectID = vwPJTProjects.ProjectID AND ModName = 'iProject' AND Permission = " & skPJTPermission.ViewPJTDetl & " AND " & HttpContext.Current.Session("recipientstring") & " LEFT OUTER JOIN tblPJTProjectRoles PR ON PR.ProjectID = vwPJTProjects.ProjectID AND " & iContact.iContact.GetRolecipientString2("PR.RoleID", -1) & " WHERE (PR.ProjectID IS NOT NULL OR PS.ProjectID IS NOT NULL) AND " & str
            i = ExecSQLNonQuery(strSQL, 240, False, "")
            ' Exactly one match is selected at once: setting ProjectID fills the display text, the
            ' shortlist is cleared and OnChange is raised. Zero or several matches open the popup
            ' with gsid=1.
            If i = 1 Then
                hDTBOC.Value = 0
                ProjectID = NZStr(ExecSQLScalar("SELECT TOP 1 ProjectID FROM tblPJTShortlist WHERE SearchID = 1 AND LoginID = " & GetCurrentLoginID(), 240, False, ""), "")
                ExecSQLNonQuery("DELETE FROM tblPJTShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & GetCurrentLoginID(), 240, False, "")
                RaiseEvent OnChange(Me, EventArgs.Empty)
            Else
                HttpContext.Current.Response.Write("<script>" & JSPopupWindowCall(HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/iProject/Pickers/Search.aspx?tid=" & TextboxClientID() & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y", "") & "&disp=" & Display & "&cid=" & CookieID & "&gsid=1" & "&Phase=" & [Enum].GetName(GetType(PhaseType), Phase) & "&dtb=" & DataTextBox.ClientID, "iProjectPicker", 800, 550, True, True, True, True) & "</script>") 'even in case of many, there might be another data textbox with conditional onChange event which will query single. single vs many is already check in search.aspx
            End If
        End If

    End Sub

    ''' <summary>
    ''' Child controls are created here, early, so they exist before posted data and view state are
    ''' applied. Without an HttpContext, relative default images are used; at run time the defaults
    ''' come from the session's SkinPath, along with the add page.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)

        EnsureChildControls()
        img.CausesValidation = False 'Priliminary test indicates that Search button will trigger entire page validators; if control is inside another usercontrol.
        imgAdd.CausesValidation = False
        imgClear.CausesValidation = False
        If HttpContext.Current Is Nothing Then
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = "../../images/find.gif"
            If Len(imgAdd.ImageUrl) = 0 Then imgAdd.ImageUrl = "../../images/add+.gif"
            If Len(imgClear.ImageUrl) = 0 Then imgClear.ImageUrl = "../../images/closex.gif"
        Else
            If Len(PickerAddPage) = 0 Then PickerAddPage = "/iProject/Projects/NewProject.aspx?PType=Project"
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/find.gif"
            If Len(imgAdd.ImageUrl) = 0 Then imgAdd.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/add+.gif"
            If Len(imgClear.ImageUrl) = 0 Then imgClear.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/closex.gif"
        End If

        If PickerAddPHeight = 0 Then PickerAddPHeight = 480
        If PickerAddPWidth = 0 Then PickerAddPWidth = 800

    End Sub

End Class
