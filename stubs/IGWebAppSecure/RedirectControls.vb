' Stand-in for the redirect controls of the IGWebAppSecure security module of the product family:
' a link, a button and an image button that go to URL (or open it in a popup) on the client,
' without a postback. With Redirect False or AutoPostBack True they post back like their base class.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace IGWebAppSecure

    Friend Module RedirectScript

        ' onclick script of a redirect control: open URL in the same window, or in a popup named after the
        ' control, then cancel the postback. URL is put into a single-quoted JavaScript string as it is.
        Friend Function ClickScript(ByVal ctl As WebControl, ByVal VS As StateBag) As String
            Dim URL As String = VS("URL") & ""
            If URL.StartsWith("~") Then URL = ctl.ResolveUrl(URL)
            If GetFlag(VS, "IsPopup", False) Then
                Return Main.JSPopupWindowCall(URL, ctl.ClientID, VS("PWidth"), VS("PHeight"), GetFlag(VS, "Resizable", True), _
                    GetFlag(VS, "Scrollable", True), GetFlag(VS, "Statusbar", False)) & "return false;"
            End If
            Return Main.JSPopupWindowCall(URL, "_self", 0, 0) & "return false;"
        End Function

        ' True when the control navigates on the client (Redirect, not AutoPostBack, a URL given).
        Friend Function IsClientRedirect(ByVal VS As StateBag) As Boolean
            Return GetFlag(VS, "Redirect", True) AndAlso Not GetFlag(VS, "AutoPostBack", False) AndAlso (VS("URL") & "") <> ""
        End Function

        Friend Function GetFlag(ByVal VS As StateBag, ByVal Key As String, ByVal DefaultValue As Boolean) As Boolean
            If VS(Key) Is Nothing Then Return DefaultValue
            Return CBool(VS(Key))
        End Function

    End Module

    ''' <summary>LinkButton that goes to URL (or pops it up) on the client.</summary>
    Public Class RedirectLinkButton
        Inherits LinkButton

        Public Property URL As String
            Get
                Return ViewState("URL") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Public Property IsPopup As Boolean
            Get
                Return GetFlag(ViewState, "IsPopup", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("IsPopup") = Value
            End Set
        End Property
        Public Property PWidth As Integer
            Get
                Return CInt(ViewState("PWidth"))
            End Get
            Set(ByVal Value As Integer)
                ViewState("PWidth") = Value
            End Set
        End Property
        Public Property PHeight As Integer
            Get
                Return CInt(ViewState("PHeight"))
            End Get
            Set(ByVal Value As Integer)
                ViewState("PHeight") = Value
            End Set
        End Property

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If IsClientRedirect(ViewState) Then OnClientClick = ClickScript(Me, ViewState)
            MyBase.Render(writer)
        End Sub
    End Class

    ''' <summary>Button that goes to URL (or pops it up) on the client.</summary>
    Public Class RedirectButton
        Inherits Button

        Public Property URL As String
            Get
                Return ViewState("URL") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If IsClientRedirect(ViewState) Then OnClientClick = ClickScript(Me, ViewState)
            MyBase.Render(writer)
        End Sub
    End Class

    ''' <summary>ImageButton that goes to URL (or pops it up) on the client.</summary>
    Public Class RedirectImageButton
        Inherits ImageButton

        Public Property URL As String
            Get
                Return ViewState("URL") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Public Property Redirect As Boolean
            Get
                Return GetFlag(ViewState, "Redirect", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Redirect") = Value
            End Set
        End Property
        Public Property AutoPostBack As Boolean
            Get
                Return GetFlag(ViewState, "AutoPostBack", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("AutoPostBack") = Value
            End Set
        End Property
        Public Property IsPopup As Boolean
            Get
                Return GetFlag(ViewState, "IsPopup", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("IsPopup") = Value
            End Set
        End Property
        Public Property Resizable As Boolean
            Get
                Return GetFlag(ViewState, "Resizable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Resizable") = Value
            End Set
        End Property
        Public Property Scrollable As Boolean
            Get
                Return GetFlag(ViewState, "Scrollable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Scrollable") = Value
            End Set
        End Property
        Public Property Statusbar As Boolean
            Get
                Return GetFlag(ViewState, "Statusbar", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Statusbar") = Value
            End Set
        End Property
        Public Property PWidth As Integer
            Get
                Return CInt(ViewState("PWidth"))
            End Get
            Set(ByVal Value As Integer)
                ViewState("PWidth") = Value
            End Set
        End Property
        Public Property PHeight As Integer
            Get
                Return CInt(ViewState("PHeight"))
            End Get
            Set(ByVal Value As Integer)
                ViewState("PHeight") = Value
            End Set
        End Property

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If IsClientRedirect(ViewState) Then OnClientClick = ClickScript(Me, ViewState)
            MyBase.Render(writer)
        End Sub
    End Class

End Namespace
