' Projects/JSON.ashx (GenProjectTabs, GetProjectOverview, GetProjectList, ExportProjectList) as a
' browser's script posts to it; the scope, stage, type and text filters of GetProjectList.
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Xml.Linq

''' <summary>
''' Posts JSON bodies to the project handler and checks the code, msg and data members of each
''' answer.
''' </summary>
Public Class JsonHandlerTests

    ' The answer of JSON.ashx?Action=... ({"code","msg","data"}) read as XML: <root><code/><msg/><data>...</data></root>.
    Private Shared Function Ask(ByVal LoginID As Integer, ByVal Action As String, ByVal Body As String) As XElement
        ' CreateJsonReader maps the JSON answer onto XML: a root element, one element per member,
        ' and "item" elements for array entries. Max quotas keep large lists from hitting the
        ' reader's size limits.
        Using r As Xml.XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(PostJson(LoginID, "/iProject/Projects/JSON.ashx?Action=" & Action, Body), Xml.XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    ' The rows of a JSONRetTbl member of data, each joined with "|".
    Private Shared Function Rows(ByVal Answer As XElement, ByVal Member As String) As List(Of String)
        ' A table member holds columns and rows arrays, and each row is itself an array of items.
        ' The values are joined with "|", so the expected strings list the columns in their
        ' returned order.
        Return Answer.Element("data").Element(Member).Element("rows").Elements("item").Select(Function(r) String.Join("|", r.Elements("item").Select(Function(v) v.Value))).ToList()
    End Function

    ' The text of the answer's element at Path (e.g. "data/PID").
    Private Shared Function Val(ByVal Answer As XElement, ByVal Path As String) As String
        Dim x As XElement = Answer
        For Each strName As String In Path.Split("/"c)
            ' A missing step makes Element return Nothing, and the next step or .Value then
            ' throws. An absent path therefore fails the test instead of reading as empty.
            x = x.Element(strName)
        Next
        Return x.Value
    End Function

    <Fact>
    Public Sub ProjectTabsCarryThePIDAndTheTitleOnlyWithViewRight()
        ' Rows left by an earlier run are cleared first, so the insert cannot collide with keys
        ' already in use.
        ExecSQLNonQuery("DELETE FROM tblMainTabs WHERE Module = 'PJ.iProject' AND TabKey IN (1201, 1202)")
        ExecSQLNonQuery("INSERT INTO tblMainTabs (Module, TabKey, TabName, Url, DispOrder) VALUES ('PJ.iProject', 1201, 'Main12', '~/iProject/Projects/PJTMain.aspx', 1201), " &
                        "('PJ.iProject', 1202, 'Ext12', 'http://127.0.0.1/x.aspx?a=1', 1202)")
        Try
            Dim a As XElement = Ask(2, "GenProjectTabs", "{""PID"":""9001""}")
            Assert.Equal("0", Val(a, "code"))
            Assert.Equal("9001", Val(a, "data/PID"))
            Assert.Equal("Alpha", Val(a, "data/Title"))
            Dim tabs As List(Of String) = Rows(a, "Tbl")
            ' A "~/" URL comes back rooted at /iProject and gets "?PID=" appended.
            Assert.Contains(tabs, Function(r) r.StartsWith("PJ.iProject|1201|Main12|") And r.EndsWith("|/iProject/Projects/PJTMain.aspx?PID=9001"))
            ' An external URL that already has a query string gets "&PID=" appended instead.
            Assert.Contains(tabs, Function(r) r.StartsWith("PJ.iProject|1202|Ext12|") And r.EndsWith("|http://127.0.0.1/x.aspx?a=1&PID=9001"))
            ' The seeded tabs of a first start.
            Assert.Contains(tabs, Function(r) r.StartsWith("PJ.iProject|1|Main|") And r.EndsWith("|/iProject/Projects/PJTMain.aspx?PID=9001"))

            ' GetProjectDetails4's View check through its caller: without the View right the tabs come, the title does not.
            a = Ask(4, "GenProjectTabs", "{""PID"":""9001""}")
            ' Without the View right the call still answers code 0 and the tabs, with an empty
            ' title.
            Assert.Equal("0", Val(a, "code"))
            Assert.Equal("", Val(a, "data/Title"))
            ' No PID in the request: the system error answer.
            a = Ask(2, "GenProjectTabs", "{}")
            ' A missing PID gives code 2 and the generic retry message.
            Assert.Equal("2", Val(a, "code"))
            Assert.Equal("AJAX Error-Please retry. If this happens again, please inform support.", Val(a, "msg"))
        Finally
            ExecSQLNonQuery("DELETE FROM tblMainTabs WHERE Module = 'PJ.iProject' AND TabKey IN (1201, 1202)")
        End Try
    End Sub

    <Fact>
    Public Sub OverviewListsTypesStagesWithCountsAndTheScopesOfTheLogin()
        ' A type named before "- All -" and a stage numbered past 9.
        ExecSQLNonQuery("INSERT INTO tblPJTLookup (LookupCat, LookupKey, Description) VALUES ('ProjectType', 'T18', '(Abc)')")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectStages (ItemID, ItemKey, Description) VALUES (1801, 'T18S', 'Stage 18')")
        Dim a As XElement
        Try
            ' Only the call runs inside Try, so the lookup and stage rows are gone again before
            ' any assert can fail.
            a = Ask(1, "GetProjectOverview", "{}")
        Finally
            ExecSQLNonQuery("DELETE FROM tblPJTLookup WHERE LookupCat = 'ProjectType' AND LookupKey = 'T18'")
            ExecSQLNonQuery("DELETE FROM tblPJTProjectStages WHERE ItemID = 1801")
        End Try
        Assert.Equal("0", Val(a, "code"))
        ' The empty-key "- All -" entry stays first even though the inserted type's name would
        ' sort ahead of it.
        Assert.Equal("|- All -", Rows(a, "PjtTypes")(0))
        ' Stage 1801 sorts last, as a number, and no project is in it, so its label shows "(0)".
        Assert.Equal("T18S|Stage 18 (0)", Rows(a, "PjtStatus").Last())
        Assert.Contains("GEN|General", Rows(a, "PjtTypes"))
        Assert.Equal("|- All -", Rows(a, "PjtStatus")(0))
        Assert.Contains("QTD|Quoted (" & Count("tblPJTProjects WHERE Status = 'QTD'") & ")", Rows(a, "PjtStatus"))
        ' The Sales aggregate counts PRS and QTD projects together.
        Assert.Contains("Sales|Sales (" & Count("tblPJTProjects WHERE Status IN ('PRS', 'QTD')") & ")", Rows(a, "PjtStatus"))
        ' Admin login 1 is offered All (1) and My (3) but not Team (2).
        Assert.Equal("1|- All -,3|My", String.Join(",", a.Element("data").Element("ViewTypes").Elements("item").Select(Function(v) Val(v, "Val") & "|" & Val(v, "Txt"))))

        ' A non-admin gets only "My"; ProjectTypes narrows the types and the counts.
        a = Ask(2, "GetProjectOverview", "{""ProjectTypes"":""EVT""}")
        Assert.Equal(New List(Of String) From {"|- All -", "EVT|Event"}, Rows(a, "PjtTypes"))
        ' Type filtering uses the project's main job row (Job = ''), so the expected count joins
        ' on that row.
        Assert.Contains("WIP|In Progress (" & Count("tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = '' WHERE P.Status = 'WIP' AND J.Type = 'EVT'") & ")", Rows(a, "PjtStatus"))
        Assert.Equal("3|My", String.Join(",", a.Element("data").Element("ViewTypes").Elements("item").Select(Function(v) Val(v, "Val") & "|" & Val(v, "Txt"))))
    End Sub

    <Fact>
    Public Sub ProjectListGivesMyStageAndRejectsAnUnknownAggregate()
        ' Scope 3 with the Sales aggregate lists login 2's projects that are in a sales status.
        Dim a As XElement = Ask(2, "GetProjectList", "{""Scope"":3,""PjtStatus"":""Sales""}")
        Assert.Equal("0", Val(a, "code"))
        Assert.Equal("ProjectID", a.Element("data").Element("Tbl").Element("columns").Elements("item").First().Value)
        ' Each row starts with ProjectID, Title, Client, type key, status description and status
        ' code, in that order.
        Assert.Contains(Rows(a, "Tbl"), Function(r) r.StartsWith("9001|Alpha|Acme Pte Ltd|GEN|Quoted|QTD|"))
        Assert.DoesNotContain(Rows(a, "Tbl"), Function(r) r.StartsWith("9002|"))

        ' An unknown starred aggregate is refused with code 3 and its name in the message. A plain
        ' unknown value (see the Nope case below) only yields an empty list.
        a = Ask(2, "GetProjectList", "{""Scope"":3,""PjtStatus"":""**Nope**""}")
        Assert.Equal("3", Val(a, "code"))
        Assert.Equal("AJAX Error-Invalid PjtStatus (**Nope**). If this happens again, please inform support.", Val(a, "msg"))
    End Sub

    <Fact>
    Public Sub ProjectListFiltersByScopeStageAggregateTypeAndText()
        MakeProjects()
        Try
            ' The list is newest first; the four were made at once, so they are compared as sets.
            Dim fnSet = Function(strBody As String) T12Set(String.Join(",", Rows(Ask(PK, "GetProjectList", strBody), "Tbl")))
            Dim fnAll = Function(strBody As String) T12Set(String.Join(",", Rows(Ask(1, "GetProjectList", strBody), "Tbl")))
            Assert.Equal("T12A,T12B", fnSet("{""Scope"":3}"))
            ' All (1) is the admin's, Team (2) needs the team setting: this login gets its own projects.
            Assert.Equal("T12A,T12B", fnSet("{""Scope"":1}"))
            Assert.Equal("T12A,T12B", fnSet("{""Scope"":2}"))
            Assert.Equal("T12A,T12B", fnSet("{}"))
            ' All four test projects share a client containing "Kite", so the text filter matches
            ' every one of them.
            Assert.Equal("T12A,T12B,T12C,T12D", fnAll("{""Scope"":1,""PjtFilter"":""Kite""}"))
            Assert.Equal("T12C", fnAll("{""Scope"":1,""PjtFilter"":""T12C""}"))
            ' The Production aggregate keeps only the WIP project among login PK's two.
            Assert.Equal("T12B", fnSet("{""Scope"":3,""PjtStatus"":""Production""}"))
            Assert.Equal("T12B", fnAll("{""Scope"":1,""PjtStatus"":""WIP"",""PjtFilter"":""Kappa""}"))
            Assert.Equal("T12C,T12D", fnAll("{""Scope"":1,""PjtStatus"":""Closed"",""PjtFilter"":""Kappa""}"))
            ' The starred Open aggregate returns the two projects not in Closed.
            Assert.Equal("T12A,T12B", fnAll("{""Scope"":1,""PjtStatus"":""**Open**"",""PjtFilter"":""Kappa""}"))
            Assert.Equal("", fnAll("{""Scope"":1,""PjtStatus"":""Nope"",""PjtFilter"":""Kappa""}"))
            Assert.Equal("T12B", fnSet("{""Scope"":3,""PjtType"":""EVT""}"))
            Assert.Equal("T12A,T12B", fnSet("{""Scope"":3,""PjtType"":""GEN|EVT""}"))
            ' The filter members inside FNData take effect: GEN narrows the list to T12A, which
            ' the top-level members alone would not do.
            Assert.Equal("T12A", fnSet("{""FNData"":{""Scope"":3,""PjtType"":""GEN""},""Scope"":1}"))
        Finally
            RemoveProjects()
        End Try
    End Sub

    <Fact>
    Public Sub ExportSendsTheFilteredListAsAnXlsxFile()
        ' PostJson fills h with the response headers, so the content type and file name can be
        ' checked after the call.
        Dim h As WebHeaderCollection = Nothing
        Dim bytes As Byte() = PostJson(2, "/iProject/Projects/JSON.ashx?Action=ExportProjectList", "{""Scope"":3,""PjtStatus"":""Sales""}", h)
        Assert.StartsWith("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", h("Content-Type"))
        ' The file name carries an eight-digit and a four-digit stamp.
        Assert.Matches("attachment; filename=""Project_Export_\d{8}_\d{4}\.xlsx""", h("Content-Disposition"))
        Using wb As New ClosedXML.Excel.XLWorkbook(New IO.MemoryStream(bytes))
            Dim ws = wb.Worksheet(1)
            Assert.Equal("ProjectID", ws.Cell(1, 1).GetString())
            ' Row 1 is the header, so it is skipped before the first-column IDs are collected.
            Dim ids As List(Of String) = ws.RowsUsed().Skip(1).Select(Function(r) r.Cell(1).GetString()).ToList()
            Assert.Contains("9001", ids)
            Assert.DoesNotContain("9002", ids)
        End Using
        ' A bad stage aggregate answers the JSON error, not a file.
        Assert.Contains("Invalid PjtStatus (**Nope**)", Text.Encoding.UTF8.GetString(PostJson(2, "/iProject/Projects/JSON.ashx?Action=ExportProjectList", "{""PjtStatus"":""**Nope**""}", h)))
        ' The same header collection is refilled by the second call and now reports JSON.
        Assert.StartsWith("application/json", h("Content-Type"))
    End Sub

End Class
