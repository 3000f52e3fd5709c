' Renders a project picker: an autocomplete textbox that queries project rows, a hidden input, and
' two popup image buttons, one to add a new project and one to view the selected one. Most public
' properties pass through to the inner textbox or buttons after EnsureChildControls, while Type,
' RetType, ShowID and CookieID are kept in ViewState. OnInit turns Type, RetType and ShowID into
' the SQL display, from, where and key fragments the textbox queries with, so those settings must
' be in place before Init, as markup attributes are. PreRender and Render then build the
' client-side URLs and script that link the buttons to the textbox's script object, and a textbox
' change is raised again as OnChange.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports iControls
Imports IGWebAppSecure
Imports System.Web.UI.HtmlControls
Imports iContact
<DefaultProperty("ProjectID"), ToolboxData("<{0}:iProjectPickerACTB runat=server></{0}:iProjectPickerACTB>")> _
Public Class iProjectPickerACTB
    Inherits WebControl
    Implements INamingContainer
    'TextBox display
    Private WithEvents actb As AdvAutoCompleteTextBox = New AdvAutoCompleteTextBox
    ''' <summary>
    ''' Hidden input that starts empty each time child controls are created; only its client ID
    ''' leaves this class, as the lid value in the add popup's query string.
    ''' </summary>
    Private hLID As HtmlInputHidden = New HtmlInputHidden

    ''' <summary>
    ''' Add button; it is styled hidden when created, and its popup URL depends on Type and is
    ''' rebuilt in every Render.
    ''' </summary>
    Private imgAdd As RedirectImageButton = New RedirectImageButton
    Private imgView As RedirectImageButton = New RedirectImageButton
    ''' <summary>
    ''' Connection string captured when the control is constructed and handed to the textbox in
    ''' OnInit.
    ''' </summary>
    Private connStr As String = modData.ConnStr
    ''' <summary>
    ''' RetType values choose, in OnInit, how the project query is limited by the current user's
    ''' access.
    ''' </summary>
    Public Enum PickerReturnType
        ReturnAllProjects = 0
        ReturnMyProjects = 1
        ReturnAllProjects_DoNotEnforceSecurity = 2
    End Enum
    ''' <summary>
    ''' Type values map to Phase ranges in OnInit: PickAll adds none, PickAllActive keeps Phase &lt;
    ''' 100, PickProjects keeps 0 to 99, and PickSales keeps at most 0, so Phase 0 matches both
    ''' sales and projects.
    ''' </summary>
    Public Enum PickerType
        PickAll = -1
        PickAllActive = 0
        PickSales = 1
        PickProjects = 2

    End Enum
    <Category("Behavior"), _
            Bindable(True)> _
  Property AutoPostBack() As Boolean
        Get
            EnsureChildControls()
            Return actb.AutoPostBack
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            actb.AutoPostBack = Value
        End Set
    End Property
    <Bindable(False), _
   Category("Data")> _
    Property Text() As String
        Get
            EnsureChildControls()
            Return actb.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Selected project key, held as the textbox's KeyField; Render shows the view button only when
    ''' this is non-empty.
    ''' </summary>
    <Bindable(False), _
     Category("Data")> _
    Property ProjectID() As String
        Get
            EnsureChildControls()
            Return actb.KeyField
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.KeyField = Value
        End Set
    End Property
    <Bindable(True), _
    Category("Misc")> _
    Public Property CookieID() As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Falls back to the control's own ID when no cookie ID was stored or an empty one was;
            ' assigning to CookieID inside the getter sets the return value.
            If ViewState("CID") Is Nothing Then
                CookieID = ID
                Exit Property
            End If
            If ViewState("CID") = "" Then
                CookieID = ID
                Exit Property
            End If

            CookieID = ViewState("CID")
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            ViewState("CID") = Value
        End Set
    End Property
    <Bindable(True), _
   Category("Data")> _
    Public Property Type() As PickerType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry is Nothing, which converts to 0, so Type defaults to PickAllActive.
            Return CType(ViewState("PickerType"), PickerType)
            Type = PickerType.PickAllActive
        End Get
        Set(ByVal Value As PickerType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerType") = Value

        End Set
    End Property
    <Bindable(True), _
    Category("Data")> _
    Public Property RetType() As PickerReturnType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry converts to 0, so RetType defaults to ReturnAllProjects, the
            ' permission-filtered query.
            Return CType(ViewState("PickerReturnType"), PickerReturnType)
            RetType = PickerReturnType.ReturnAllProjects
        End Get
        Set(ByVal Value As PickerReturnType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerReturnType") = Value

        End Set
    End Property
    <Bindable(False), _
    Category("Appearance")> _
    Public ReadOnly Property HiddenFieldClientID() As String
        Get
            EnsureChildControls()
            Return actb.hfld_ClientID
        End Get
    End Property
    <Bindable(True), _
    Category("Behavior")> _
    Public Property ShowID() As Boolean
        Get
            On Error Resume Next
            ' ShowID defaults to True, so the project ID is appended to each display string unless
            ' it is turned off before OnInit.
            If ViewState("ShowID") IsNot Nothing Then Return ViewState("ShowID")
            ShowID = True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowID") = Value

        End Set
    End Property

    <Bindable(False), _
Category("Appearance")> _
    Public ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return actb.Actb_ClientID

        End Get
    End Property
    <Bindable(True), _
   Category("Behavior")> _
    Public Overloads Property Visible() As Boolean

        Get
            ' Hides through CSS display instead of the server Visible flag, so the control and its
            ' children are still rendered to the page; the getter reports False only when Display
            ' is exactly none.
            Return IIf(Style("Display") = "none", False, True)
        End Get

        Set(ByVal Value As Boolean)

            Style("Display") = IIf(Value = True, "", "none")

        End Set
    End Property

    <Bindable(True), Category("Appearance")> _
  Public Property PickerAddVisible() As Boolean

        Get
            EnsureChildControls()
            Return imgAdd.Visible
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            imgAdd.Visible = Value
            ' Keeps the add-new row under the suggestion list in step with the button's
            ' visibility.
            SetActbAdditionalRow()


        End Set
    End Property
    <Bindable(True), Category("Appearance")> _
    Public Property PickerViewVisible() As Boolean

        Get
            EnsureChildControls()
            Return imgView.Visible
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            imgView.Visible = Value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> _
   Public Property PickerAddPHeight() As Integer
        Get
            EnsureChildControls()
            Return imgAdd.PHeight
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PHeight = Value

        End Set
    End Property
    <Bindable(False), Category("Appearance")> _
  Public Property PickerAddPWidth() As Integer
        Get
            EnsureChildControls()
            Return imgAdd.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PWidth = Value

        End Set
    End Property
    <Bindable(False), Category("Appearance")> _
Public Property PickerViewPHeight() As Integer
        Get
            EnsureChildControls()
            Return imgView.PHeight
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PHeight = Value

        End Set
    End Property
    <Bindable(False), Category("Appearance")> _
 Public Property PickerViewPWidth() As Integer
        Get
            EnsureChildControls()
            Return imgView.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PWidth = Value

        End Set
    End Property
    <Bindable(False), _
    Category("DataBase")> _
    Public Property Match() As AdvAutoCompleteTextBox.Matching
        Get
            EnsureChildControls()
            Return actb.Match
        End Get
        Set(ByVal Value As AdvAutoCompleteTextBox.Matching)
            EnsureChildControls()
            actb.Match = Value
        End Set
    End Property
    <Bindable(False), _
    Category("DataBase"), Description("Define the number of result return. Default 10")> _
    Public Property ResultReturn() As Integer
        Get
            EnsureChildControls()
            Return actb.ResultReturn
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            actb.ResultReturn = Value
        End Set
    End Property
    <Bindable(False), _
    Category("DataBase"), Description("Define the field for the display to draw from.")> _
    Public Property DisplayField() As String
        Get
            EnsureChildControls()
            Return actb.strDisplay
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.strDisplay = Value
        End Set
    End Property
    <Bindable(False), _
    Category("Appearance")> _
    Public Property NoSelectionCssClass() As String
        Get
            EnsureChildControls()
            Return actb.NoSelectionCssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.NoSelectionCssClass = Value
        End Set
    End Property
    <Bindable(False), _
    Category("Appearance")> _
    Public Property ItemSelectedCssClass() As String
        Get
            EnsureChildControls()
            Return actb.ItemSelectedCssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.ItemSelectedCssClass = Value
        End Set
    End Property
    <Bindable(False), _
    Category("Appearance")> _
    Public Property ListItemCssClass() As String
        Get
            EnsureChildControls()
            Return actb.ListItemCssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.ListItemCssClass = Value
        End Set
    End Property
    <Bindable(False), _
    Category("Appearance")> _
    Public Property ListItemHoverCssClass() As String
        Get
            EnsureChildControls()
            Return actb.ListItemHoverCssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.ListItemHoverCssClass = Value
        End Set
    End Property
    ''' <summary>
    ''' Sizes the inner textbox, not the wrapper element; Height below does the same.
    ''' </summary>
    Public Overrides Property Width() As Unit
        Get
            EnsureChildControls()
            Return actb.Width
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            actb.Width = Value
        End Set
    End Property
    Public Overrides Property Height() As Unit
        Get
            EnsureChildControls()
            Return actb.Height
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            actb.Height = Value
        End Set
    End Property
    ''' <summary>
    ''' Raised again through Change with this picker as sender and empty event args, so OnChange
    ''' handlers never see the textbox or its original args.
    ''' </summary>
    Private Sub actb_Change(ByVal Sender As System.Object, ByVal E As System.EventArgs)
        Change(EventArgs.Empty)
    End Sub
    Public Delegate Sub OnChangeEventHandler(ByVal Sender As System.Object, ByVal E As System.EventArgs)
    Public Event OnChange As OnChangeEventHandler
    Protected Sub Change(ByVal e As System.EventArgs)
        RaiseEvent OnChange(Me, e)
    End Sub
    Protected Overrides Sub CreateChildControls()
        On Error Resume Next
        actb.ID = "actb"

        AddHandler actb.Change, AddressOf actb_Change
        Me.Controls.Add(actb)
        hLID.ID = "hLID"
        hLID.Value = ""
        Me.Controls.Add(hLID)
        imgAdd.ID = "imgadd"
        imgAdd.Redirect = True
        imgAdd.AutoPostBack = False
        imgAdd.IsPopup = True
        imgAdd.Resizable = True
        imgAdd.Scrollable = True
        imgAdd.Statusbar = True
        ' The add button starts hidden by inline style; Render hands its client element to the
        ' textbox script as AddNewBtn.
        imgAdd.Style.Add("display", "none")
        imgAdd.CausesValidation = False
        Me.Controls.Add(imgAdd)

        imgView.ID = "imgview"
        imgView.Redirect = True
        imgView.AutoPostBack = False
        imgView.IsPopup = True
        imgView.Resizable = True
        imgView.Scrollable = True
        imgView.Statusbar = True
        imgView.CausesValidation = False
        Me.Controls.Add(imgView)

    End Sub
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        On Error Resume Next
        Me.EnsureChildControls()
        ' Gives the textbox's client script object the add and view buttons, found by their client
        ' IDs, as AddNewBtn and ViewBtn.
        actb.AppendScript = actb.JsID & ".AddNewBtn = document.getElementById('" & imgAdd.ClientID & "');" & actb.JsID & ".ViewBtn = document.getElementById('" & imgView.ClientID & "');"
        If Type = PickerType.PickSales Then
            imgAdd.URL = Me.ResolveUrl("~/iProject/Projects/NewProject.aspx?PType=Sales&" & PopUpQueryString())
        Else
            imgAdd.URL = Me.ResolveUrl("~/iProject/Projects/NewProject.aspx?PType=Project&" & PopUpQueryString())
        End If
        ' The view button is hidden whenever no project is selected at render time.
        imgView.Style("display") = IIf(ProjectID <> "", "", "none")

        MyBase.Render(output)


    End Sub
    ''' <summary>
    ''' With AutoPostBack on, PB carries y: plus the textbox's postback button client ID; shid is 1
    ''' or 0 from ShowID, and cid falls back to the control ID as CookieID does.
    ''' </summary>
    Private Function PopUpQueryString() As String
        ' The result sits inside a single-quoted JavaScript string. The closing
        ' "'+encodeURIComponent(id.value)+'" splices in the textbox text, URL-escaped, at click
        ' time, so "...&PName=" sends whatever is typed when the button is clicked.
        PopUpQueryString = _
            "tid=" & TextboxClientID & _
            "&hid=" & HiddenFieldClientID & _
            IIf(AutoPostBack, "&PB=y:" & actb.PBbtn_ClientID, "") & _
            "&shid=" & IIf(ShowID, 1, 0) & _
            "&cid=" & CookieID & _
               "&lid=" & hLID.ClientID & _
            "&PName='+encodeURIComponent(" & actb.Actb_ClientID & _
            ".value)+'"


    End Function
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        EnsureChildControls()

        actb.ScriptPath = "~/Scripts/iPrjACTB.js"

        actb.connStr = connStr
        ' The display expression is SQL text over columns of alias P; a DisplayField set by the
        ' caller is kept, otherwise rows show title then client, e.g. 'Title, Client'.
        If Len(actb.strDisplay) = 0 Then actb.strDisplay = "P.Title+', '+P.Client"
        ' With ShowID the ID is appended in parentheses, giving e.g. 'Title, Client (ID)'; it is
        ' appended to whatever is there, so a caller's DisplayField gets the suffix too.
        If ShowID Then actb.strDisplay = actb.strDisplay & "+' ('+P.ProjectID+')'"
        actb.strFrom = "vwPJTProjects P"
        actb.strDirectAssignFrom = "vwPJTProjects P"
        ' DoNotEnforceSecurity leaves the where clause as it was; ReturnAllProjects keeps projects
        ' for which the security table grants view permission under the session's recipient
        ' condition; ReturnMyProjects instead narrows the rows through an inner join on project
        ' roles filtered by the role condition.
        Select Case RetType
            Case PickerReturnType.ReturnAllProjects_DoNotEnforceSecurity

            Case PickerReturnType.ReturnAllProjects

                actb.strWhere = "P.ProjectID IN (SELECT DISTINCT PS.ProjectID FROM tblPJTProjectSecurity PS WHERE PS.ModName = 'iProject' AND PS.Permission = " & Permission.View & " AND " & HttpContext.Current.Session("recipientstring") & ")"
            Case PickerReturnType.ReturnMyProjects
                actb.strFrom = actb.strFrom & " INNER JOIN tblPJTProjectRoles PR ON PR.ProjectID = P.ProjectID AND " & GetRolecipientString2("PR.RoleID", -1)
        End Select

        ' The joiner is added only when a where clause already exists and a phase filter will
        ' follow; e.g. ReturnAllProjects with PickSales gives 'P.ProjectID IN (...) AND (Phase <=
        ' 0)', while an empty clause with PickAllActive gives just '(Phase < 100)'.
        If Len(actb.strWhere) > 0 And Type <> PickerType.PickAll Then
            actb.strWhere = actb.strWhere & " AND "
        End If
        Select Case Type
            Case PickerType.PickAllActive
                actb.strWhere = actb.strWhere & "(Phase < 100)"
            Case PickerType.PickProjects
                actb.strWhere = actb.strWhere & "(Phase >= 0 AND Phase < 100)"
            Case PickerType.PickSales
                actb.strWhere = actb.strWhere & "(Phase <= 0)"
        End Select
        actb.strKeyField = "P.ProjectID"

        ' Without an HTTP context there is no session, so a fixed default image path is used;
        ' otherwise the image comes from the session's skin path. An image URL that is already set
        ' is kept in both cases.
        If HttpContext.Current Is Nothing Then
            If Len(imgAdd.ImageUrl) = 0 Then imgAdd.ImageUrl = "~/styles/default/images/add+.gif"
        Else
            If Len(imgAdd.ImageUrl) = 0 Then imgAdd.ImageUrl = Me.ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/add+.gif")
        End If
        ' Popup sizes are defaults applied only while still 0: 700 by 530 for the sales form, 800
        ' by 480 otherwise.
        If Type = PickerType.PickSales Then
            If PickerAddPHeight = 0 Then PickerAddPHeight = 530
            If PickerAddPWidth = 0 Then PickerAddPWidth = 700
        Else
            If PickerAddPHeight = 0 Then PickerAddPHeight = 480
            If PickerAddPWidth = 0 Then PickerAddPWidth = 800
        End If
        ' Sets the add-new row from PickerAddVisible and Type as they stand at Init.
        SetActbAdditionalRow()
        If HttpContext.Current Is Nothing Then
            If Len(imgView.ImageUrl) = 0 Then imgView.ImageUrl = "~/styles/default/images/view.gif"
        Else
            If Len(imgView.ImageUrl) = 0 Then imgView.ImageUrl = Me.ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/view.gif")
        End If
        ' The view popup defaults to 800 by 650 when no size was set.
        If PickerViewPHeight = 0 Then PickerViewPHeight = 650
        If PickerViewPWidth = 0 Then PickerViewPWidth = 800

    End Sub
    ''' <summary>
    ''' The row is HTML shown below the suggestion list: a rule, then 'add new sale' for PickSales
    ''' and 'add new project' for other types; an empty string removes it.
    ''' </summary>
    Private Sub SetActbAdditionalRow()
        If PickerAddVisible Then
            actb.AdditionalRowDisplay = "<hr>add new " & IIf(Type = PickerType.PickSales, "sale", "project")
            actb.AdditionalRowPosition = AdvAutoCompleteTextBox.Position.BelowList
        Else
            actb.AdditionalRowDisplay = ""

        End If

    End Sub
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)

        ' The URL sits inside a JavaScript string: the quotes splice in the textbox script
        ' object's value, escaped, when the button is clicked, so the viewer opens the project
        ' selected at that moment rather than at render.
        imgView.URL = Me.ResolveUrl("~/iProject/Projects/PJTViewer.htm?PID='+escape(" & actb.JsID & ".GetValue())+'")


    End Sub
End Class
