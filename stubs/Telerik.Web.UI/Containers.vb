' Stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI): the managers and the splitter, as plain controls.
' RadScriptManager is an ordinary ScriptManager, RadStyleSheetManager renders nothing, RadSplitter, RadPane and
' RadSplitBar are plain divs holding their child controls.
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

    ' The splitter, its panes and bars are plain containers (divs holding their child controls).
    Public Class RadSplitter
        Inherits Panel
    End Class

    Public Class RadPane
        Inherits Panel
    End Class

    Public Class RadSplitBar
        Inherits Panel
    End Class

    ' Only imported as a type (Imports Telerik.Web.UI.RadComboBoxItem); nothing of it is used.
    Public Class RadComboBoxItem
    End Class

End Namespace
