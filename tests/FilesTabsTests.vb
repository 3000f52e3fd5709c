' A project's files through the knowledge base, its folder in the file manager and the other
' modules' tabs for a project.
Imports System.Text.RegularExpressions

Public Class FilesTabsTests

    ' The postback name of the control Control in the file grid's row of file FileName.
    Private Function FileRow(ByVal Html As String, ByVal FileName As String, ByVal Control As String) As String
        ' The download link whose text is FileName gives a row id such as dgFiles_ctl03.
        ' Underscores become "$" to form the postback name, e.g. "dgFiles$ctl03$lbnDelete". With
        ' no match the result is "$" and Control.
        Return Regex.Match(Html, "id=""(dgFiles_ctl\d+)_lbnDownload""[^>]*>" & FileName & "<").Groups(1).Value.Replace("_", "$") & "$" & Control
    End Function

    <Fact>
    Public Sub FilesAreAttachedReplacedDownloadedAndDeleted()
        ' Login 41 on 9401, which has an overdue invoice, I9401.
        Dim b As New Browser(41)
        Dim strPage As String = "/iProject/Projects/PJTFiles2.aspx?PID=9401"
        b.GetPage(strPage)
        Assert.Contains("You currently have outstanding invoices for this project that are overdue", b.Html)
        Assert.Contains("Invoice No.: I9401<br>", b.Html)

        ' PostBack never sends file inputs, so the click reaches the server with no file.
        b.PostBack("qafAdd$btnUpload", "Upload")
        Assert.Contains("Please choose a file to upload.", b.Html)

        ' The file part carries the control's name, and the upload button pair is posted as
        ' clicked.
        b.PostFile("qafAdd$fuFile", "hello11.txt", "Hello Delta", "qafAdd$btnUpload", "Upload")
        Assert.Contains(">hello11.txt<", b.Html)
        ' A project's files are reached through its InfoID.
        Dim strFile As String = "tblKBFiles F INNER JOIN tblPJTProjects P ON P.InfoID = F.InfoID WHERE P.ProjectID = '9401' AND F.FileName = 'hello11.txt'"
        Dim intFileID As Integer = NZInt(ExecSQLScalar("SELECT F.FileID FROM " & strFile))
        Assert.True(intFileID > 0)

        ' The response is the file itself, so it is read from Body. Html now holds the file, so
        ' the page is loaded again before the next postback.
        b.PostBack("__EVENTTARGET", FileRow(b.Html, "hello11.txt", "lbnDownload"))
        Assert.Equal("Hello Delta", Text.Encoding.UTF8.GetString(b.Body))
        b.GetPage(strPage)
        Assert.Contains("Downloaded <B>1</B> times;<BR>Last D/L by <B>Tina Consultant</B>", b.Html)

        ' Replacing goes through the row's own update controls.
        b.PostFile(FileRow(b.Html, "hello11.txt", "qafUpdate$fuFile"), "hello11.txt", "Hello again", FileRow(b.Html, "hello11.txt", "qafUpdate$btnUpload"), "Upload")
        ' The replaced file keeps its FileID and its download count of 1.
        Assert.Equal(1, Count(strFile & " AND F.FileID = @p0 AND F.TotalDLs = 1", intFileID))
        b.PostBack("__EVENTTARGET", FileRow(b.Html, "hello11.txt", "lbnDownload"))
        Assert.Equal("Hello again", Text.Encoding.UTF8.GetString(b.Body))
        ' The second download raises the count to 2 and records login 41.
        Assert.Equal(1, Count(strFile & " AND F.TotalDLs = 2 AND F.LastDLBy = 41"))

        ' The stored file is found four folders up from the test output, under
        ' web/App_Data/KBFiles.
        Dim strStored As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web", "App_Data", "KBFiles",
                                                  NZStr(ExecSQLScalar("SELECT F.StoredName FROM " & strFile)))
        Assert.True(IO.File.Exists(strStored))
        ' The last response was the file, so the page is reloaded to get its form.
        b.GetPage(strPage)
        b.PostBack("__EVENTTARGET", FileRow(b.Html, "hello11.txt", "lbnDelete"))
        Assert.DoesNotContain(">hello11.txt<", b.Html)
        Assert.Equal(0, Count(strFile))
        ' Deleting removes both the row and the stored file.
        Assert.False(IO.File.Exists(strStored))
    End Sub

    ' The files need the View right on the project; the first upload ties the new nugget to the project only with
    ' Edit rights; the overdue notice needs an overdue invoice.
    <Fact>
    Public Sub FilesNeedViewRightsFirstUploadNeedsEditAndNoticeNeedsAnOverdueInvoice()
        ' Login 4 has no View right: only the message shows, with no notice and no upload control.
        Dim strHtml As String = New Browser(4).GetPage("/iProject/Projects/PJTFiles2.aspx?PID=9401")
        Assert.Contains("You do not have permission to view this record.", strHtml)
        Assert.DoesNotContain("outstanding invoices", strHtml)
        Assert.DoesNotContain("qafAdd", strHtml)

        Dim b As New Browser(3)
        ' Login 3 may view 9001 but not edit it.
        b.GetPage("/iProject/Projects/PJTFiles.aspx?PID=9001")
        b.PostFile("qafAdd$fuFile", "viewer.txt", "not mine", "qafAdd$btnUpload", "Upload")
        Assert.Contains("You do not have sufficient permission to edit the record.", b.Html)
        ' 9001 still has no InfoID, so no nugget was tied to it.
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = '9001' AND InfoID IS NULL"))
        Assert.DoesNotContain("viewer.txt", b.GetPage("/iProject/Projects/PJTFiles.aspx?PID=9001"))

        ' 9402 has no overdue invoice, so login 41 sees no notice there.
        Assert.DoesNotContain("outstanding invoices", New Browser(41).GetPage("/iProject/Projects/PJTFiles2.aspx?PID=9402"))
    End Sub

    <Fact>
    Public Sub FileManagerOpensTheProjectFolderForViewers()
        ' The frame's path is \Projects\9001 percent-encoded as %5c, and "&" is written as &amp;.
        Assert.Contains("src=""../../iFM/file_manager_embed.htm?RootID=1&amp;Path=%5cProjects%5c9001&amp;Embed=1&amp;BuildPath=1""",
                        New Browser(3).GetPage("/iProject/Projects/PJTFilesMgmt.aspx?PID=9001"))
        Dim strHtml As String = New Browser(4).GetPage("/iProject/Projects/PJTFilesMgmt.aspx?PID=9001")
        ' Without the right, a script alerts and closes the window, and no frame is sent.
        Assert.Contains("alert('You do not have permission to view this record.');top.close();", strHtml)
        Assert.DoesNotContain("file_manager_embed", strHtml)
    End Sub

    <Fact>
    Public Sub OtherModulesTabsOpenInTheFrame()
        Dim b As New Browser(41)
        ' The tab key parameter's name is wrapped in « and », sent UTF-8 encoded as %C2%AB and
        ' %C2%BB.
        Dim strPage As String = "/iProject/Projects/OtherModules.aspx?PID=9401&%C2%ABpnTabKey%C2%BB=9411"
        b.GetPage(strPage)
        Assert.Matches(">Open</a>\s*\|\s*<a href='OtherModules.aspx\?PID=9401&OM=All&%c2%abpnTabKey%c2%bb=9411'>All</a>", b.Html)
        ' The open tasks of 9401 are framed with RID 4101. The pattern accepts any port and extra
        ' slashes after it.
        Assert.Matches("<iframe id=""ifrOMPage""[^>]*src=""http://127\.0\.0\.1:\d+/+iTask/TaskList\.aspx\?Open=1&amp;PJID=9401&amp;RID=4101""", b.Html)
        b.GetPage(strPage & "&OM=All")
        ' OM=All drops Open=1 from the framed address.
        Assert.Matches("src=""http://[^""]*/iTask/TaskList\.aspx\?PJID=9401&amp;RID=4101""", b.Html)
        b.GetPage("/iProject/Projects/OtherModules.aspx?PID=9401&%C2%ABpnTabKey%C2%BB=9999")
        ' Unknown tab key 9999 frames the NoPermission page.
        Assert.Contains("src=""../../iProject/NoPermission.htm""", b.Html)
    End Sub

    ' The tabs follow the signed-in login's role tags; RID is the project's role of the module's role type (0 if none).
    <Fact>
    Public Sub TabsFollowTheLoginsTags()
        ' Logins 2 and 1 both get NoPermission for this tab, the admin too.
        Assert.Contains("src=""../../iProject/NoPermission.htm""", New Browser(2).GetPage("/iProject/Projects/OtherModules.aspx?PID=9401&%C2%ABpnTabKey%C2%BB=9411"))
        Assert.Contains("src=""../../iProject/NoPermission.htm""", New Browser(1).GetPage("/iProject/Projects/OtherModules.aspx?PID=9401&%C2%ABpnTabKey%C2%BB=9411"))
        ' 9402 has no role of the module's type, so RID is 0.
        Assert.Matches("PJID=9402&amp;RID=0""", New Browser(41).GetPage("/iProject/Projects/OtherModules.aspx?PID=9402&%C2%ABpnTabKey%C2%BB=9411"))
        ' A module with a single tab gets the role too.
        Assert.Matches("/iDoc/DocList\.aspx\?PJID=9401&amp;RID=4101""", New Browser(41).GetPage("/iProject/Projects/OtherModules.aspx?PID=9401&%C2%ABpnTabKey%C2%BB=9412"))
    End Sub

End Class
