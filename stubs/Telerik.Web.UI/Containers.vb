' Stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI): the managers and the splitter, as plain controls.
' RadScriptManager is an ordinary ScriptManager, RadStyleSheetManager renders nothing, RadSplitter lays out
' its RadPane and RadSplitBar children side by side in plain divs.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadStyleSheetManager
        Inherits Control

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    <ParseChildren(False), PersistChildren(True)>
    Public Class RadSplitter
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute("display", "flex")
        End Sub
    End Class

    ' A pane keeps its Width when set; otherwise it takes the room left in the splitter.
    <ParseChildren(False), PersistChildren(True)>
    Public Class RadPane
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Width.IsEmpty Then writer.AddStyleAttribute("flex", "1")
            writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "auto")
        End Sub
    End Class

    <ParseChildren(False), PersistChildren(True)>
    Public Class RadSplitBar
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "4px")
            writer.AddStyleAttribute(HtmlTextWriterStyle.BackgroundColor, "#ccc")
        End Sub
    End Class

    ' Only imported as a type (Imports Telerik.Web.UI.RadComboBoxItem); nothing of it is used.
    Public Class RadComboBoxItem
    End Class

End Namespace
