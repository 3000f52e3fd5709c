' Stand-in for the iControls library of the product family: SkinResource, which puts the skin's style sheet
' link (<SkinPath>Style.css, SkinPath from Session("SkinPath")) into the page head.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace iControls

    Public Class SkinResource
        Inherits Control

        Private _inHead As Boolean

        Private Function LinkTag() As String
            Dim sp As String = ""
            If Context IsNot Nothing AndAlso Context.Session IsNot Nothing Then sp = CStr(Context.Session("SkinPath") & "")
            If Len(sp) = 0 Then Return ""
            If sp.StartsWith("~") Then sp = ResolveUrl(sp)
            Return "<link rel=""stylesheet"" type=""text/css"" href=""" & HttpUtility.HtmlAttributeEncode(sp.TrimEnd("/"c) & "/Style.css") & """ />"
        End Function

        Private Function IsInHead() As Boolean
            Dim c As Control = Parent
            While c IsNot Nothing
                If TypeOf c Is HtmlHead Then Return True
                c = c.Parent
            End While
            Return False
        End Function

        ' Placed outside a <head runat="server">: add the link to the head; otherwise it renders in place.
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If Page IsNot Nothing AndAlso Page.Header IsNot Nothing AndAlso Not IsInHead() Then
                Dim tag As String = LinkTag()
                If Len(tag) > 0 Then Page.Header.Controls.Add(New LiteralControl(tag))
                _inHead = True
            End If
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If Not _inHead Then writer.Write(LinkTag())
        End Sub

    End Class

End Namespace
