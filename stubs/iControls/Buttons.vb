' Stand-in for the iControls library of the product family: SingleClickButton (disables itself after one
' click, then posts back), SingleClickConfirmationButton (asks confirm() first) and ConfirmationLinkButton.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace iControls

    Public Class SingleClickButton
        Inherits Button

        Public Sub New()
            ' A disabled submit button would not submit: post back through __doPostBack instead,
            ' which the Button appends to the onclick script itself when UseSubmitBehavior is False.
            UseSubmitBehavior = False
        End Sub

        ' Script put before the single-click part (the confirmation button's confirm()).
        Protected Overridable Function BeforeClickScript() As String
            Return ""
        End Function

        Private Function SingleClickScript() As String
            ' A page that writes its own onclick (insert.aspx: validation, disable, post back) keeps it.
            If Attributes("onclick") IsNot Nothing Then Return ""
            Dim s As String = ""
            If CausesValidation Then
                s = "if(typeof(Page_ClientValidate)=='function'&&!Page_ClientValidate('" & HttpUtility.JavaScriptStringEncode(ValidationGroup) & "'))return false;"
            End If
            Return s & "this.disabled=true;"
        End Function

        ' Done at render time only, so nothing of it is saved in the view state.
        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim saved As String = OnClientClick
            OnClientClick = BeforeClickScript() & saved & IIf(Len(saved) > 0 AndAlso Not saved.TrimEnd().EndsWith(";"), ";", "") & SingleClickScript()
            MyBase.AddAttributesToRender(writer)
            OnClientClick = saved
        End Sub

    End Class

    Public Class SingleClickConfirmationButton
        Inherits SingleClickButton

        ' The question asked by confirm() (set in markup).
        Public Property ConfirmText As String
            Get
                Dim s As Object = ViewState("ConfirmText")
                If s Is Nothing Then Return "Are you sure?"
                Return CStr(s)
            End Get
            Set(ByVal value As String)
                ViewState("ConfirmText") = value
            End Set
        End Property

        Protected Overrides Function BeforeClickScript() As String
            Return "if(!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmText) & "'))return false;"
        End Function

    End Class

    Public Class ConfirmationLinkButton
        Inherits LinkButton

        ' The question asked by confirm() (set in markup).
        Public Property ConfirmText As String
            Get
                Dim s As Object = ViewState("ConfirmText")
                If s Is Nothing Then Return "Are you sure?"
                Return CStr(s)
            End Get
            Set(ByVal value As String)
                ViewState("ConfirmText") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim saved As String = OnClientClick
            OnClientClick = "if(!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmText) & "'))return false;" & saved
            MyBase.AddAttributesToRender(writer)
            OnClientClick = saved
        End Sub

    End Class

End Namespace
