' Application start-up: sets up the module (iProject.InitModule) and logs a failure.
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim strError As String = ""
        If Not InitModule(strError) Then
            modLogging.Log("iproject", "Application_Start: " & strError, modLogging.SeverityLvl.ErrorNotify, True, False)
        End If
    End Sub

End Class
