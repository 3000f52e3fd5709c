' The search-and-pick popup (Search.aspx, GeneralCRM_LSPicker.aspx, LSResult.aspx), the two picker
' controls on TestPicker.aspx and ProjectPicker.asmx, as a browser drives them; the picker's phase predicates.
Imports System.Net
Imports System.Text.RegularExpressions

' The picker, JSON and module-call tests' own projects, made by each test and removed after it: T12A sale (PRS),
' T12B production (WIP, type EVT), T12C completed (DONE), T12D cancelled (CX), seen by login 1201 (tag Pick12) only;
' 1201 is sales person on T12A and project manager on T12B; T12B's Info\Budget is $7,125.00.
Friend Module PickerProjects
    Public Const PK As Integer = 1201

    Public Sub MakeProjects()
        RemoveProjects()
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, Client, CRoleID, Status, StatusDate, EstSaleClosure, CreatedBy) VALUES " &
            "('T12A', 'Kappa One', 'Kite Co', 1201, 'PRS', @p0, @p0, 1201), ('T12B', 'Kappa Two', 'Kite Co', 1201, 'WIP', @p0, NULL, 1201), " &
            "('T12C', 'Kappa Done', 'Kite Co', 1201, 'DONE', @p0, NULL, 1201), ('T12D', 'Kappa Void', 'Kite Co', 1201, 'CX', @p0, NULL, 1201)", Params:={Now})
        ExecSQLNonQuery("INSERT INTO tblPJTProjectJobs (ProjectID, Job, Type) SELECT ProjectID, '', CASE WHEN ProjectID = 'T12B' THEN 'EVT' ELSE 'GEN' END FROM tblPJTProjects WHERE ProjectID LIKE 'T12%'")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target, TagName) SELECT ProjectID, 'iProject', 4, 't{Pick12}', 'Pick12' FROM tblPJTProjects WHERE ProjectID LIKE 'T12%'")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES ('T12A', 'iProject', 2, 't{Pick12}')")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectRoles (ProjectID, Job, RoleID, RoleType) VALUES ('T12A', '', 1201, 'SalesPerson'), ('T12B', '', 1201, 'PM')")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectData (ProjectID, Job, FieldName, FieldData, CreatedBy) VALUES ('T12B', '', 'Info\Budget', '$7,125.00', 1201)")
    End Sub

    Public Sub RemoveProjects()
        ExecSQLNonQuery("DELETE FROM tblPJTShortlist WHERE LoginID = 1201")
        For Each strTable As String In {"tblPJTProjectRoles", "tblPJTProjectSecurity", "tblPJTProjectData", "tblPJTStatusLog", "tblPJTProjectJobs", "tblPJTProjects"}
            ExecSQLNonQuery("DELETE FROM " & strTable & " WHERE ProjectID LIKE 'T12%'")
        Next
    End Sub

    ' POSTs a JSON body, signed in as LoginID; the answer's bytes (Headers gets the response headers).
    Public Function PostJson(ByVal LoginID As Integer, ByVal Path As String, ByVal Json As String, Optional ByRef Headers As WebHeaderCollection = Nothing) As Byte()
        Dim req As HttpWebRequest = CType(WebRequest.Create(Browser.BaseUrl & Path), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/json; charset=utf-8"
        req.Headers.Add("Cookie", "LoginID=" & LoginID)
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(Json)
        Using s As IO.Stream = req.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), ms As New IO.MemoryStream
            resp.GetResponseStream().CopyTo(ms)
            Headers = resp.Headers
            Return ms.ToArray()
        End Using
    End Function

    Public Function PostJsonText(ByVal LoginID As Integer, ByVal Path As String, ByVal Json As String) As String
        Return Text.Encoding.UTF8.GetString(PostJson(LoginID, Path, Json))
    End Function

    ' The T12 project IDs in a text, in order of appearance, once each.
    Public Function T12In(ByVal s As String) As String
        Return String.Join(",", Regex.Matches(s, "T12[A-D]").Cast(Of Match)().Select(Function(m) m.Value).Distinct())
    End Function

    ' The same, sorted.
    Public Function T12Set(ByVal s As String) As String
        Return String.Join(",", T12In(s).Split(","c).OrderBy(Function(x) x))
    End Function
End Module

Public Class PickerTests
    Private Const Popup As String = "/iProject/Pickers/Search.aspx?tid=t&hid=h&disp=0&cid=c&Phase=All"

    ' The two frame addresses Search.aspx builds (search bar, result list).
    Private Shared Function Frames(ByVal b As Browser, Optional ByVal Path As String = Popup) As String()
        Return Regex.Matches(b.GetPage(Path), "<iframe[^>]*src=""([^""]+)""").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    <Fact>
    Public Sub PopupSearchReturnsTheSingleMatchAndAsksForACriterion()
        MakeProjects()
        Try
            Dim b As New Browser(PK)
            Dim strFrames() As String = Frames(b)
            Assert.Equal("GeneralCRM_LSPicker.aspx?bp=LSResult.aspx&tid=t&hid=h&disp=0&cid=c&Phase=All", strFrames(0))
            Assert.Equal("LSResult.aspx?tp=GeneralCRM_LSPicker.aspx&tid=t&hid=h&disp=0&cid=c&Phase=All", strFrames(1))
            ' A frame address with its own query string stays whole, in its frame and in the other's; another site's is not framed.
            Dim strGiven() As String = Frames(b, "/iProject/Pickers/Search.aspx?tid=t&tp=" & WebUtility.UrlEncode("GeneralCRM_LSPicker.aspx?gsid=0&sid=2") & "&bp=" & WebUtility.UrlEncode("http://example.test/list.aspx"))
            Assert.Equal("GeneralCRM_LSPicker.aspx?gsid=0&sid=2&bp=LSResult.aspx&tid=t", strGiven(0))
            Assert.Equal("LSResult.aspx?tp=GeneralCRM_LSPicker.aspx%3fgsid%3d0%26sid%3d2&tid=t", strGiven(1))

            b.GetPage("/iProject/Pickers/" & strFrames(0))
            Assert.Contains("alert('Please select a search criteria to perform search')", b.PostBack("btnSearch", "Search"))
            ' Text under the category prompt (value "") is no criterion either.
            Assert.Contains("alert('Please select a search criteria to perform search')", b.PostBack("txtSearch1", "Kappa", "btnSearch", "Search"))
            b.PostBack("ddlSearch1", "tlk|Title", "txtSearch1", "Kappa One", "btnSearch", "Search")
            Assert.Contains("+ '&csid=1';", b.Html)
            Assert.Equal("T12A", NZStr(ExecSQLScalar("SELECT ProjectID FROM tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 1")))

            ' The result frame: one hit goes straight back to the opener and closes the popup.
            b.GetPage("/iProject/Pickers/LSResult.aspx?" & strFrames(0).Split("?"c)(1) & "&csid=1")
            Assert.Contains("forms[0][""t""].value = 'Kappa One (T12A)';window.parent.opener.document.forms[0][""h""].value = 'T12A';}}window.parent.close();", b.Html)
            Assert.Equal(0, Count("tblPJTShortlist WHERE LoginID = 1201"))
            ' The picked title is the cell's text: "&" as itself, a blank title as nothing.
            ExecSQLNonQuery("UPDATE tblPJTProjects SET Title = CASE ProjectID WHEN 'T12A' THEN 'Kappa & One' ELSE '' END WHERE ProjectID IN ('T12A', 'T12C')")
            For Each strPick As String() In {New String() {"T12A", "'Kappa & One (T12A)'"}, New String() {"T12C", "'(T12C)'"}}
                ExecSQLNonQuery("INSERT INTO tblPJTShortlist (LoginID, ProjectID, SearchID) VALUES (1201, @p0, 1)", Params:={strPick(0)})
                Assert.Contains("forms[0][""t""].value = " & strPick(1) & ";", b.GetPage("/iProject/Pickers/LSResult.aspx?" & strFrames(0).Split("?"c)(1) & "&csid=1"))
            Next
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub PickerRefinesResultsListsByLetterAndKeepsDefaultsPerPicker()
        MakeProjects()
        Try
            Dim b As New Browser(PK)
            Dim strBar As String = "/iProject/Pickers/" & Frames(b)(0)
            b.GetPage(strBar)
            ' Search by a role's person, by a custom field, then by title.
            b.PostBack("ddlSearch1", "tpr|Sales Person|DisplayName|Organisation", "txtSearch1", "Pia", "btnSearch", "Search")
            Assert.Equal("T12A", T12Set(NZStr(ExecSQLScalar("SELECT STRING_AGG(ProjectID, ',') FROM tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 1"))))
            b.PostBack("ddlSearch1", "tfn|Info\Budget|0", "txtSearch1", "7,125", "btnSearch", "Search")
            Assert.Equal("T12B", T12Set(NZStr(ExecSQLScalar("SELECT STRING_AGG(ProjectID, ',') FROM tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 1"))))
            b.PostBack("ddlSearch1", "tlk|Title", "txtSearch1", "Kappa", "btnSearch", "Search")
            Assert.Equal(4, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 1"))
            ' Refine within the results: the second search joins the first; a single hit resets the option to a new search.
            b.PostBack("rblSearchOptions", "2", "txtSearch1", "Two", "btnSearch", "Search")
            Assert.Equal("T12B", NZStr(ExecSQLScalar("SELECT ProjectID FROM tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 2")))
            Assert.Equal(1, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 2"))
            Assert.Matches("value=""1"" checked=""checked""", b.Html)

            ' A-Z list: letter K lists the four, Z none.
            b.PostBack("ddlLTitleFilter", "K", "__EVENTTARGET", "ddlLTitleFilter")
            Assert.Contains("'&csid=-2'", b.Html)
            Assert.Equal(4, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = -1"))
            b.PostBack("ddlLTitleFilter", "Z", "__EVENTTARGET", "ddlLTitleFilter")
            Assert.Equal(0, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = -1"))

            ' Defaults are saved per picker (cid) in one cookie; saving the second keeps the first.
            b.GetPage(strBar.Replace("cid=c", "cid=one"))
            b.PostBack("ddlSearch1", "tlk|Title", "__EVENTTARGET", "lbnSetDefault")
            b.GetPage(strBar.Replace("cid=c", "cid=two"))
            b.PostBack("ddlSearch1", "tlk|Client", "cbxAHide", "on", "__EVENTTARGET", "lbnSetDefault")
            Assert.Matches("<option selected=""selected"" value=""tlk\|Title"">", b.GetPage(strBar.Replace("cid=c", "cid=one")))
            Assert.DoesNotMatch("id=""cbxAHide""[^>]*checked", b.Html)
            Assert.Matches("<option selected=""selected"" value=""tlk\|Client"">", b.GetPage(strBar.Replace("cid=c", "cid=two")))
            Assert.Matches("id=""cbxAHide""[^>]*checked", b.Html)
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub PickerShortlistModeAddsAndRemovesPicksForAnotherList()
        MakeProjects()
        Try
            ' sid: picks go to the caller's shortlist (SearchID = sid) and the list stays open; csid -1 lists all visible.
            Dim b As New Browser(PK)
            Assert.Equal("T12A,T12B,T12C,T12D", T12In(b.GetPage("/iProject/Pickers/LSResult.aspx?disp=0&tid=t&hid=h&sid=7&csid=-1")))
            Dim strPick As String = b.FieldName("ctl01$cbxPick")
            b.PostBack(strPick, "on", "__EVENTTARGET", strPick)
            Assert.DoesNotContain("alert(", b.Html)
            Assert.Equal(1, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 7 AND ProjectID = 'T12A'"))
            b.PostBack(strPick, Nothing, "__EVENTTARGET", strPick)
            Assert.DoesNotContain("alert(", b.Html)
            Assert.Equal(0, Count("tblPJTShortlist WHERE LoginID = 1201"))
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub PickerPhaseFiltersFollowTheStageBands()
        MakeProjects()
        Try
            Dim b As New Browser(PK)
            Dim strBar As String = "/iProject/Pickers/" & Frames(b)(0)
            For Each p As String() In {New String() {"Sales", "T12A"}, New String() {"Production", "T12B"}, New String() {"Completed", "T12C"}, New String() {"Cancelled", "T12D"}}
                ' Phase= preselects the filter by its name; the List tab lists what its predicate admits.
                b.GetPage(strBar.Replace("Phase=All", "Phase=" & p(0)))
                Dim strPredicate As String = WebUtility.HtmlDecode(Regex.Match(b.Html, "<select name=""ddlLPhaseFilter"".*?<option selected=""selected"" value=""([^""]*)"">" & p(0) & "<", RegexOptions.Singleline).Groups(1).Value)
                Assert.NotEqual("", strPredicate)
                b.PostBack("ddlLPhaseFilter", strPredicate, "__EVENTTARGET", "ddlLPhaseFilter")
                Assert.Equal(p(1), T12In(NZStr(ExecSQLScalar("SELECT STRING_AGG(ProjectID, ',') FROM tblPJTShortlist WHERE LoginID = 1201 AND SearchID = -1"))))
                ' The result list names the phase of each row.
                b.GetPage("/iProject/Pickers/LSResult.aspx?disp=2&tid=t&hid=h&csid=-2")
                Assert.Contains("<td>" & p(1) & "</td>", b.Html)
                Assert.Contains("<td>" & p(0) & "</td>", b.Html)
            Next
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub AutocompleteSuggestsVisibleActiveProjectsAndShowsTheViewButton()
        MakeProjects()
        Try
            ' The module writes a project's security as Target only.
            ExecSQLNonQuery("UPDATE tblPJTProjectSecurity SET TagName = NULL WHERE ProjectID LIKE 'T12%'")
            Dim b As New Browser(PK)
            Const Suggest As String = "/iProject/Pickers/TestPicker.aspx?__ACTB=test%24actb&__ACTBQ="
            Assert.Equal("[{""Txt"":""Kappa One, Kite Co (T12A)"",""Val"":""T12A""},{""Txt"":""Kappa Two, Kite Co (T12B)"",""Val"":""T12B""}]", b.GetPage(Suggest & "Kappa"))
            Assert.Equal("[]", b.GetPage(Suggest & "Zzz"))
            Assert.Equal("[]", New Browser(3).GetPage(Suggest & "Kappa"))

            b.GetPage("/iProject/Pickers/TestPicker.aspx")
            Assert.Matches("id=""test_imgadd""[^>]*window.open\(&#39;/iProject/Projects/NewProject.aspx\?PType=Project&amp;tid=test_actb_txt&amp;hid=test_actb_hfld", b.Html)
            Assert.Matches("id=""test_imgview""[^>]*style=""display:none;""", b.Html)
            ' The client object is made after the add and view buttons it reaches.
            Assert.True(b.Html.IndexOf("var actb_test_actb=") > b.Html.IndexOf("id=""test_imgview"""))
            b.PostBack("test$actb", "Kappa One, Kite Co", "test$actb$hfld", "T12A")
            Dim strView As String = Regex.Match(b.Html, "<input type=""image"" name=""test\$imgview""[^>]*>").Value
            Assert.Contains("window.open(&#39;/iProject/Projects/PJTViewer.htm?PID=&#39;+escape(actb_test_actb.GetValue())", strView)
            Assert.DoesNotContain("display:none", strView)
            Assert.Contains("value=""T12A""", b.Html)
            Assert.Contains("<html", b.GetPage("/iProject/Projects/PJTViewer.htm?PID=T12A"))
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub PickerTextBoxSearchesFromTheLinkedBoxPopsUpOnManyAndClears()
        MakeProjects()
        Try
            Dim b As New Browser(PK)
            b.GetPage("/iProject/Pickers/TestPicker.aspx")
            Assert.Contains("window.open(&#39;/iProject/Pickers/Search.aspx?tid=IProjectPickerTextBox1_txtDisplay&amp;hid=IProjectPickerTextBox1_hfld&amp;PB=y&amp;disp=0&amp;cid=IProjectPickerTextBox1&amp;Phase=All&amp;dtb=txtxt&#39;,&#39;iProjectPicker&#39;,&#39;width=800,height=550", b.Html)
            Assert.Contains("window.open(&#39;/iProject/Projects/NewProject.aspx?PType=Project&amp;tid=IProjectPickerTextBox1_txtDisplay&amp;", b.Html)
            ' The page defines the __doPostBack that the clear image and the search window call.
            Assert.Contains("window.__doPostBack = function", b.Html)

            ' Part of a title typed in the linked box + the search image: one match is picked at once.
            b.PostBack("txtxt", "Kappa On", "IProjectPickerTextBox1$htxtxt", "1", "IProjectPickerTextBox1$img.x", "2", "IProjectPickerTextBox1$img.y", "2")
            Assert.Matches("value=""T12A"" name=""IProjectPickerTextBox1\$hfld""", b.Html)
            Assert.Matches("value=""Kappa One \(T12A\)""[^>]*name=""IProjectPickerTextBox1\$txtDisplay""", b.Html)
            Assert.Matches("value=""Kappa One \(T12A\)"" name=""txtxt""", b.Html)
            ' The clear image empties both boxes and posts back.
            b.PostBack("IProjectPickerTextBox1$hfld", "", "IProjectPickerTextBox1$txtDisplay", "", "txtxt", "", "__EVENTTARGET", "IProjectPickerTextBox1_txtDisplay")
            Assert.Matches("<input type=""text"" name=""IProjectPickerTextBox1\$hfld""", b.Html)
            Assert.DoesNotContain("(T12A)", b.Html)

            ' Two matches: the search popup opens on them (gsid=1); ticking one returns it to the box and posts back.
            b.PostBack("txtxt", "Kappa One or Kappa Two", "IProjectPickerTextBox1$htxtxt", "1", "IProjectPickerTextBox1$img.x", "2", "IProjectPickerTextBox1$img.y", "2")
            Dim strUrl As String = Regex.Match(b.Html, "<script>var igwWin=window.open\('(/iProject/Pickers/Search.aspx\?[^']*gsid=1[^']*)'").Groups(1).Value
            Assert.Contains("&disp=0&", strUrl)
            Assert.Equal(2, Count("tblPJTShortlist WHERE LoginID = 1201 AND SearchID = 1"))
            b.GetPage(strUrl)
            Dim strBar As String = WebUtility.HtmlDecode(Regex.Match(b.Html, "<iframe[^>]*src=""([^""]+)""").Groups(1).Value)
            Assert.Contains("'&csid=1'", b.GetPage("/iProject/Pickers/" & strBar))
            b.GetPage("/iProject/Pickers/LSResult.aspx?" & strBar.Split("?"c)(1) & "&csid=1")
            Assert.Equal("T12A,T12B", T12In(b.Html))
            b.PostBack(b.FieldName("ctl02$cbxPick"), "on", "__EVENTTARGET", b.FieldName("ctl02$cbxPick"))
            Assert.Contains("[""IProjectPickerTextBox1_txtDisplay""].value = 'Kappa Two (T12B)';window.parent.opener.document.forms[0][""IProjectPickerTextBox1_hfld""].value = 'T12B';window.parent.opener.document.forms[0][""txtxt""].value='Kappa Two (T12B)'; window.parent.opener.__doPostBack(""IProjectPickerTextBox1_txtDisplay"",'');", b.Html)
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub ComboServiceListsByStageBandAndEveryWord()
        MakeProjects()
        Try
            Dim fnList = Function(strMethod As String, strText As String, iSkip As Integer) _
                PostJsonText(PK, "/iProject/Projects/ProjectPicker.asmx/" & strMethod, "{""context"":{""Text"":""" & strText & """,""NumberOfItems"":" & iSkip & "}}")
            Assert.Contains("{""Text"":""T12A Kappa One - Kite Co"",""Value"":""T12A""}", fnList("GetCurActiveSales", "Kappa", 0))
            Assert.Equal("T12A", T12In(fnList("GetCurActiveSales", "Kappa", 0)))
            Assert.Equal("T12B", T12In(fnList("GetCurActiveProjects", "Kappa", 0)))
            Assert.Equal("T12A,T12B", T12Set(fnList("GetCurActiveSalesProjects", "Kappa", 0)))
            Assert.Equal("T12C,T12D", T12In(fnList("GetAllSalesProjects", "Kappa T12", 2)))
            Assert.Equal("T12B", T12In(fnList("GetAllSalesProjects", "Kite Two", 0)))
            Assert.Equal("{""d"":[]}", fnList("GetAllSalesProjects", " ", 0))
        Finally
            RemoveProjects()
        End Try
    End Sub

End Class
