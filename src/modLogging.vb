Imports System.Configuration
Imports System.Web.Hosting

' The project's log: a row in tblMainLog and, when asked or when the database can't take it, a line in
' the text log under LogDir (web.config appSettings "LogDir", an app-relative folder).
Public Module modLogging

    Public Enum SeverityLvl
        ErrorNotify = 1
    End Enum

    Public ReadOnly Property LogDir() As String
        Get
            Dim strDir As String = NZStr(ConfigurationManager.AppSettings("LogDir"), "~/App_Data/Logs")
            strDir = IIf(HostingEnvironment.IsHosted, HostingEnvironment.MapPath(strDir), IO.Path.GetTempPath())
            IO.Directory.CreateDirectory(strDir)
            Return strDir
        End Get
    End Property

    Public Sub Log(ByVal ModuleName As String, ByVal Data As String, ByVal Severity As SeverityLvl, ByVal ForceLogToTxtFile As Boolean, ByVal ForceDoNotLogToDB As Boolean)
        On Error Resume Next
        Dim strError As String = ""

        If Not ForceDoNotLogToDB Then
            ExecSQLNonQuery("INSERT INTO tblMainLog (ModuleName, Data, Severity) VALUES (@p0, @p1, @p2)", 240, False, strError, {ModuleName, Data, CInt(Severity)})
        End If

        If ForceLogToTxtFile Or ForceDoNotLogToDB Or Len(strError) > 0 Then
            IO.File.AppendAllText(IO.Path.Combine(LogDir, ModuleName & "Log_" & Format(Today, "yyyyMMdd") & ".txt"), _
                                  Now() & " -> " & Severity.ToString() & " -> " & Data & vbCrLf)
        End If
    End Sub

End Module
