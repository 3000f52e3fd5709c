Partial Public Class SLDownload

    '''<summary>
    '''rptProjects control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptProjects As Global.System.Web.UI.WebControls.Repeater
End Class
