' Application start-up: sets up the module (iProject.InitModule) and logs a failure; every request answers in UTF-8.
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim strError As String = ""
        If Not InitModule(strError) Then
            modLogging.Log("iproject", "Application_Start: " & strError, modLogging.SeverityLvl.ErrorNotify, True, False)
        End If
    End Sub

    ' Every answer names its charset, UTF-8 as web.config's globalization sends and reads it (Mono adds
    ' the charset to Content-Type only when one is set).
    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Response.Charset = "utf-8"
    End Sub

End Class
