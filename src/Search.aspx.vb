Public Class Search
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim key, strTop, strBottom As String

        If Not IsPostBack Then
            ' expected parameters are tp & bp for iFrame URLs, taken only when they stay on this site
            If Request.QueryString("tp") <> "" AndAlso OnThisSite(HttpUtility.UrlDecode(Request.QueryString("tp"))) Then frmTop.Attributes("src") = HttpUtility.UrlDecode(Request.QueryString("tp"))
            If Request.QueryString("bp") <> "" AndAlso OnThisSite(HttpUtility.UrlDecode(Request.QueryString("bp"))) Then frmBottom.Attributes("src") = HttpUtility.UrlDecode(Request.QueryString("bp"))

            strTop = frmTop.Attributes("src")
            strBottom = frmBottom.Attributes("src")

            ' allow each frame to have access to the URL of the other
            frmTop.Attributes("src") &= "&bp=" & Server.UrlEncode(strBottom)
            frmBottom.Attributes("src") &= "&tp=" & Server.UrlEncode(strTop)

            For Each key In Request.QueryString.Keys
                Select Case key
                    Case "bp", "tp"
                        ' ignore these
                    Case Else
                        ' pass all other parameters to both frames
                        frmTop.Attributes("src") &= "&" & key & "=" & Server.UrlEncode(Request.QueryString(key))
                        frmBottom.Attributes("src") &= "&" & key & "=" & Server.UrlEncode(Request.QueryString(key))
                End Select
            Next

            ' the first "&" starts the query string, unless the URL already has one
            If InStr(frmTop.Attributes("src"), "?") = 0 Then frmTop.Attributes("src") = Replace(frmTop.Attributes("src"), "&", "?", 1, 1)
            If InStr(frmBottom.Attributes("src"), "?") = 0 Then frmBottom.Attributes("src") = Replace(frmBottom.Attributes("src"), "&", "?", 1, 1)
        End If
    End Sub

    ' A frame URL on this site: relative, or with this request's scheme and host.
    Private Function OnThisSite(ByVal Url As String) As Boolean
        Dim u As Uri = Nothing
        Return Uri.TryCreate(Request.Url, Url, u) AndAlso u.Scheme = Request.Url.Scheme AndAlso u.Authority = Request.Url.Authority
    End Function

End Class
