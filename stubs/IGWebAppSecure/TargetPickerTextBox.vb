' Stand-in for the security target picker of the IGWebAppSecure security module of the product
' family: a text box holding a target (recipient tokens such as "c{admin};t{Staff}") with a picker
' image that asks for one more token and appends it.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace IGWebAppSecure

    Public Class TargetPickerTextBox
        Inherits TextBox

        ''' <summary>CSS class of the picker image ("NoDisplay" hides it).</summary>
        Public Property PickerImageCssClass As String
            Get
                Return ViewState("PickerImageCssClass") & ""
            End Get
            Set(ByVal Value As String)
                ViewState("PickerImageCssClass") = Value
            End Set
        End Property

        ''' <summary>Adds to Text the tokens of PrevTarget (the target of the row before, e.g. the higher
        ''' permission) that Text does not hold yet.</summary>
        Public Sub AppendTarget(ByRef PrevTarget As String)
            Dim Tokens As New List(Of String)
            For Each t As String In Split(Text & ";" & PrevTarget, ";")
                t = Trim(t)
                If t <> "" AndAlso Not Tokens.Exists(Function(x) String.Equals(x, t, StringComparison.OrdinalIgnoreCase)) Then Tokens.Add(t)
            Next
            Text = String.Join(";", Tokens)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            If [ReadOnly] OrElse Not Enabled Then Exit Sub
            Dim Img As String = "images/find.gif"
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then Img = HttpContext.Current.Session("SkinPath") & "/images/find.gif"
            writer.Write("<img src=""" & HttpUtility.HtmlAttributeEncode(Img) & """ alt=""Add"" title=""Add a recipient: c{user name} or t{tag}""" & _
                IIf(PickerImageCssClass <> "", " class=""" & HttpUtility.HtmlAttributeEncode(PickerImageCssClass) & """", "") & _
                " style=""cursor:pointer"" onclick=""var v=prompt('Add a recipient: c{user name} or t{tag}','');if(v){var t=document.getElementById('" & ClientID & _
                "');t.value=t.value?t.value+';'+v:v;}return false;"" />")
        End Sub

    End Class

End Namespace
