' Create a project or sale, open the viewer, edit the header, custom fields and estimates, log a note,
' change the stage and work its business records on the running site; then the rules beneath them
' (rights and field rights, the stage's notification only for the saved stage). Data: tests/fixture.sql.
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Each test signs in through a Browser built from a login number, posts form fields by name to the
''' running pages, then checks the returned HTML and reads the database directly through Count and
''' Value. Going by the tests' own comments and results, login 1 acts as the admin, 2 as ed (edits),
''' 3 as vw (views) and 4 as no (no rights). The tests share the fixture projects and several change
''' them, so counts by title use NewText titles and counts of logs are taken before and after. One
''' test calls a non-public creator through reflection, and the rights test calls the permission
''' checks directly.
''' </summary>
Public Class ProjectRecordTests

    Private Shared Function Value(ByVal SQL As String, ByVal ParamArray Params() As Object) As String
        Return NZStr(ExecSQLScalar(SQL, Params:=Params))
    End Function

    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens, so the result looks like "Gamma
    ''' 3f2a9c1b"; a fresh title each run lets tests count rows by title from zero.
    ''' </summary>
    Private Shared Function NewText(ByVal Prefix As String) As String
        Return Prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub SaleIsCreatedWithRolesAndFields()
        Dim strTitle As String = NewText("Gamma")
        Dim b As New Browser(1)
        b.GetPage("/iProject/Projects/NewProject.aspx?PType=Sales")
        ' The type is chosen by its own postback before any save, so the later saves are made for
        ' type T10 and its field grid.
        b.PostBack("__EVENTTARGET", "ddlType", "ddlType", "T10")
        b.PostBack("__EVENTTARGET", "btnSave", "txtTitle", strTitle, "ddlStatus", "PRS")
        ' The first save carries no client role row, so it is refused with an alert.
        Assert.Contains("alert('\'Client\' is required.')", b.Html)
        ' A client role is now given but the status date is blanked, which is refused next.
        b.PostBack("__EVENTTARGET", "btnSave", "txtTitle", strTitle, "dgRoles$ctl01$txtRoleID$hfRoleID", "100", "txtDateEffFrom", "")
        Assert.Contains("Status date is required.", b.Html)
        ' Neither refused save may leave a project row behind.
        Assert.Equal(0, Count("tblPJTProjects WHERE Title = @p0", strTitle))

        ' Price (currency) and Code (caps only) are the T10 fields the admin's tag may edit.
        b.PostBack("__EVENTTARGET", "btnSave", "txtTitle", strTitle, "txtEstValue", "500", "txtDateEffFrom", "1 Mar 2025 10:00", "txtRemarks", "Gamma notes",
                   "dgRoles$ctl01$txtRoleID$hfRoleID", "100", "dgRoles$ctl02$txtRoleID$hfRoleID", "1010",
                   "dgField$ctl02$txtTxt", "1234", "dgField$ctl03$txtTxt", "ab12")
        ' A successful save answers with a confirm asking whether to keep editing.
        Assert.Contains("confirm('Record successfully saved.\nDo you wish to continue to edit this record?')", b.Html)
        ' The new project ID is taken from the tab-page link in the reply; the RoleID=100 in it is
        ' the client role posted in the first grid row.
        Dim pid As String = Regex.Match(b.Html, "'\.\./\.\./BCMain/tabs\.htm\?Prefix=PJ&Type=iProjectSum&PID=(\w+)&RoleID=100'").Groups(1).Value
        Dim strWhere As String = " WHERE ProjectID = @p0"
        ' Client name and CRoleID come from role 100, and StatusDate is the posted "1 Mar 2025
        ' 10:00".
        Assert.Equal(1, Count("tblPJTProjects" & strWhere & " AND Title = @p1 AND Client = 'Acme Pte Ltd' AND CRoleID = 100" &
                              " AND EstValue = 500 AND Status = 'PRS' AND StatusDate = '2025-03-01 10:00:00'", pid, strTitle))
        ' The header job row has an empty Job and holds the type and remarks.
        Assert.Equal(1, Count("tblPJTProjectJobs" & strWhere & " AND Job = '' AND Type = 'T10' AND Remarks = 'Gamma notes'", pid))
        ' Grid rows ctl01 and ctl02 become the Client and SalesPerson role rows.
        Assert.Equal(2, Count("tblPJTProjectRoles" & strWhere & " AND ((RoleID = 100 AND RoleType = 'Client') OR (RoleID = 1010 AND RoleType = 'SalesPerson'))", pid))
        ' The posted "1234" for the currency field is stored already formatted.
        Assert.Equal("$1,234.00", Value("SELECT FieldData FROM tblPJTProjectData" & strWhere & " AND FieldName = 'Spec\Price'", pid))
        ' The caps-only field stores "ab12" as "AB12".
        Assert.Equal("AB12", Value("SELECT FieldData FROM tblPJTProjectData" & strWhere & " AND FieldName = 'Spec\Code'", pid))
        ' Creating the project also logs its first status against the creating login.
        Assert.Equal(1, Count("tblPJTStatusLog" & strWhere & " AND Status = 'PRS' AND CreatedBy = 1", pid))
        ' The security template's rows are copied for the project, including a target naming the
        ' admin.
        Assert.True(Count("tblPJTProjectSecurity" & strWhere & " AND Target LIKE '%c{admin}%'", pid) > 0)

        ' ed may not use the default security template.
        b = New Browser(2)
        ' Same title again, as login 2, which may not use the default template.
        b.GetPage("/iProject/Projects/NewProject.aspx?PType=Sales")
        b.PostBack("__EVENTTARGET", "btnSave", "txtTitle", strTitle, "dgRoles$ctl01$txtRoleID$hfRoleID", "100")
        Assert.Contains("<li>You do not have sufficient permission to use that security template.</li>", b.Html)
        ' The refused create adds no row: the one row is the admin's from above.
        Assert.Equal(1, Count("tblPJTProjects WHERE Title = @p0", strTitle))
    End Sub

    ' Another module's auto-ID create (no page makes it), run behind its template check: when only the security
    ' copy fails (a template with no rows), the project row exists, so no further ID is tried.
    <Fact>
    Public Sub AutoIDCreateStopsWhenOnlyTheSecurityCopyFails()
        Dim strTitle As String = NewText("No security")
        ' Thirteen arguments; the last slot receives the error text after the call, as reflection
        ' copies ByRef results back into the array. "Tmpl:None" is a template with no security
        ' rows.
        Dim Args() As Object = {strTitle, "", "0", "GEN", "PRS", "1 Mar 2025", "Tmpl:None", "", "", "", "", "", ""}
        ' The method is private and shared, so it is found with NonPublic and Static binding flags
        ' and invoked with no instance; an empty string is returned when the create fails.
        Assert.Equal("", GetType(iProject).GetMethod("_CreateNewProjectAutoID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Args))
        ' The security-copy error is followed by the general create error in the message.
        Assert.Contains("Error inserting records into tblPJTProjectSecurity.Error creating project record.<br>", CStr(Args(12)))
        ' Exactly one row with the title shows the project row was kept and no second auto ID was
        ' tried.
        Assert.Equal(1, Count("tblPJTProjects WHERE Title = @p0", strTitle))
    End Sub

    <Fact>
    Public Sub ViewerOpensTheProjectTabs()
        ' The .htm page passes its own query string on to PJTViewer.aspx in script.
        Assert.Contains("'PJTViewer.aspx' + window.location.search", New Browser(2).GetPage("/iProject/Projects/PJTViewer.htm?PID=9001"))
        ' A plain ID, no query at all, and an ID holding an encoded "&".
        For Each strQuery As String In {"?PID=9001", "", "?PID=A%26B"}
            ' A raw request is used with redirects turned off so the 302 and its Location header
            ' can be read.
            Dim req As HttpWebRequest = CType(WebRequest.Create(Browser.BaseUrl & "/iProject/Projects/PJTViewer.aspx" & strQuery), HttpWebRequest)
            req.AllowAutoRedirect = False
            ' The cookie signs the request in as login 2.
            req.Headers.Add(HttpRequestHeader.Cookie, "LoginID=2")
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Assert.Equal(HttpStatusCode.Found, resp.StatusCode)
                ' Mid from position 6 drops the five characters of "?PID=", so "?PID=A%26B"
                ' expects "PID=A%26B" still encoded and "" expects a Location ending in "PID=".
                Assert.EndsWith("/BCMain/tabs.htm?Prefix=PJ&Type=iProjectSum&PID=" & Mid(strQuery, 6), resp.Headers("Location"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HeaderIsSavedByEditorsOnly()
        Dim strTitle As String = NewText("Main")
        Dim b As New Browser(3)
        b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-M")
        b.PostBack("btnSave", "Save", "btnRevert", Nothing, "txtTitle", strTitle)
        ' Login 3 may only view, so the header save is refused and nothing changes.
        Assert.Contains("You do not have sufficient permission to edit the record.", b.Html)
        Assert.Equal(0, Count("tblPJTProjects WHERE Title = @p0", strTitle))

        b = New Browser(2)
        b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-M")
        b.PostBack("btnSave", "Save", "btnRevert", Nothing, "txtTitle", strTitle, "txtRemarks", strTitle & " remarks")
        Assert.Contains("alert('Project has been updated successfully.')", b.Html)
        ' After saving, the page shows the new title in its text box.
        Assert.Contains("value=""" & strTitle & """", b.Html)
        ' Title goes to the project row and remarks to the header job row (Job = '').
        Assert.Equal(1, Count("tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = ''" &
                              " WHERE P.ProjectID = 'I10-M' AND P.CRoleID = 100 AND J.Type = 'T10' AND P.Title = @p0" &
                              " AND J.Remarks = @p1", strTitle, strTitle & " remarks"))

        ' PJTMain2 also saves the status, and says so.
        Dim intLogs As Integer = Count("tblPJTStatusLog WHERE ProjectID = 'I10-N' AND Status = 'PRS' AND CreatedBy = 2")
        b.GetPage("/iProject/Projects/PJTMain2.aspx?PID=I10-N")
        b.PostBack("__EVENTTARGET", "btnPJTSave", "txtPJTTitle", strTitle, "ddlPJTStatus", "PRS")
        ' PJTMain2 reports its own success message, different from PJTMain's.
        Assert.Contains("alert('Project Details Successfully Saved!')", b.Html)
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = 'I10-N' AND Status = 'PRS' AND Title = @p0", strTitle))
        ' Saving the status through PJTMain2 adds exactly one log row.
        Assert.Equal(intLogs + 1, Count("tblPJTStatusLog WHERE ProjectID = 'I10-N' AND Status = 'PRS' AND CreatedBy = 2"))
        ' Reloaded (as the page does), a save without a stage change logs no status.
        b.GetPage("/iProject/Projects/PJTMain2.aspx?PID=I10-N")
        ' No status is posted here, so the stage is unchanged and no log may be added.
        b.PostBack("__EVENTTARGET", "btnPJTSave", "txtPJTTitle", strTitle & " 2")
        Assert.Equal(intLogs + 1, Count("tblPJTStatusLog WHERE ProjectID = 'I10-N' AND Status = 'PRS' AND CreatedBy = 2"))
        ' A project without a client loads too.
        Assert.Contains("value=""Zircon Bulk 9950""", New Browser(1).GetPage("/iProject/Projects/PJTMain2.aspx?PID=9950"))
        ' A stored title with a line break stays inside the string of the title script, on both pages.
        ExecSQLNonQuery("UPDATE tblPJTProjects SET Title = @p0 WHERE ProjectID = 'I10-N'", Params:={strTitle & vbLf & "line 2"})
        ' The break must appear as the two characters \n inside the quoted script string, not as a
        ' real newline.
        Assert.Contains("SetPageTitle(""" & strTitle & "\nline 2"")", b.GetPage("/iProject/Projects/PJTMain2.aspx?PID=I10-N"))
        Assert.Contains("SetPageTitle(""" & strTitle & "\nline 2"")", b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-N"))
    End Sub

    <Fact>
    Public Sub CustomFieldsAreCheckedByTypeAndFormatted()
        ' Reads one custom field of I10-M's header job by its name under the Spec category.
        Dim Data As Func(Of String, String) = Function(Name) Value("SELECT FieldData FROM tblPJTProjectData WHERE ProjectID = 'I10-M' AND Job = '' AND FieldName = @p0", "Spec\" & Name)
        ' Picks the colour the field does not hold now, so a save is visible in the data.
        Dim strColour As String = If(Data("Colour") = "Red", "Blue", "Red")
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-M")
        ' Grid rows: ctl01 category Spec, then Start, Qty, Price, Due, Colour, Notes, Code. Rows after a refused one are saved too.
        b.PostBack("btnFieldSave", "Save details", "btnRevert", Nothing, "dgField$ctl03$txtTxt", "x2", "dgField$ctl04$txtTxt", "abc", "dgField$ctl06$ddllv", strColour)
        ' Each refused field gets its own message in grid order, each ending in a line break.
        Assert.Contains("Invalid Spec\Qty Data Type(Numeric expected).<br>Invalid Spec\Price Data Type(Currency expected).<br>", b.Html)
        ' The refused price is not stored.
        Assert.NotEqual("abc", Data("Price"))
        ' The colour after the refused rows is saved anyway.
        Assert.Equal(strColour, Data("Colour"))

        b.PostBack("btnFieldSave", "Save details", "btnRevert", Nothing, "dgField$ctl02$txtDte", "7 Feb 2025", "dgField$ctl03$txtTxt", "4",
                   "dgField$ctl04$txtTxt", "2500", "dgField$ctl05$txtDteTime", "8 Feb 2025 2:30 PM")
        Assert.DoesNotContain("Invalid", b.Html)
        ' The stored currency is shown formatted in the box again.
        Assert.Contains("value=""$2,500.00""", b.Html)
        Assert.Equal("$2,500.00", Data("Price"))
        Assert.Equal("4", Data("Qty"))
        ' Dates are stored as day, short month name and year.
        Assert.Equal("7 Feb 2025", Data("Start"))
        ' "2:30 PM" is stored with a padded hour as "02:30 PM".
        Assert.Equal("8 Feb 2025 02:30 PM", Data("Due"))

        ' vw sees the fields, formatted, but cannot save them.
        b = New Browser(3)
        b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-M")
        ' The viewer gets the formatted values as plain spans, not inputs.
        Assert.Contains(">$2,500.00</span>", b.Html)
        Assert.Contains(">8 Feb 2025 02:30 PM</span>", b.Html)
        ' With no edit rights on the fields the save button is not rendered at all.
        Assert.DoesNotContain("btnFieldSave", b.Html)
    End Sub

    <Fact>
    Public Sub NoteIsLoggedAndListedFirst()
        Dim strNote As String = NewText("Called client")
        Dim intNotes As Integer = Count("tblCtcContacts WHERE ProjectID = 'I10-M'")
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTMain.aspx?PID=I10-M")
        ' A note of only spaces is not logged.
        b.PostBack("__EVENTTARGET", "btnPJTCommsSave", "btnRevert", Nothing, "txtPJTComms", "  ")
        Assert.Equal(intNotes, Count("tblCtcContacts WHERE ProjectID = 'I10-M'"))

        b.PostBack("__EVENTTARGET", "btnPJTCommsSave", "btnRevert", Nothing, "rblPJTComType", "Email", "txtPJTComms", strNote)
        ' The subject is built from the chosen type, and the contact info links the note to role
        ' 100, I10-M's client.
        Assert.Equal(1, Count("tblCtcContacts C INNER JOIN tblCtcContactInfo I ON I.ContactID = C.ContactID AND I.RoleID = 100 AND I.RefType = 'P'" &
                              " WHERE C.ProjectID = 'I10-M' AND C.RefType = 'P' AND C.UserID = 2 AND C.ComType = 'Email'" &
                              " AND C.Subject = 'Communication via Email' AND C.Remarks = @p0", strNote))
        ' Regex.Match takes the first matching row of the notes table, so the new note must be
        ' listed first.
        Assert.Equal(strNote, Regex.Match(b.Html, "<td>Communication via \w+</td>\s*<td>([^<]*)</td>\s*<td>Ed Editor</td>").Groups(1).Value)
        ' After a note is saved, the text box is emptied.
        Assert.Matches("id=""txtPJTComms"">\s*</textarea>", b.Html)
    End Sub

    <Fact>
    Public Sub EstimatesAreSavedAndFilledFromQuotes()
        Dim strRemarks As String = NewText("Estimate")
        ' Finds I10-S's header job carrying the test's remarks, so it only matches once a save
        ' succeeds.
        Dim strSaved As String = "tblPJTProjects P INNER JOIN tblPJTProjectJobs J ON J.ProjectID = P.ProjectID AND J.Job = '' WHERE P.ProjectID = 'I10-S'" &
                                 " AND J.Remarks = @p0"
        Dim b As New Browser(3)
        b.GetPage("/iProject/Projects/SalesInfo.aspx?PID=I10-S")
        ' Login 3 can view the sales page but its save is refused.
        b.PostBack("__EVENTTARGET", "lbnSave", "txtEstValue", "999", "txtDateClosure", "3 Mar 2020", "txtRemarks", strRemarks)
        Assert.Contains("You do not have sufficient permission to edit the record.", b.Html)

        b = New Browser(2)
        b.GetPage("/iProject/Projects/SalesInfo.aspx?PID=I10-S")
        ' Filling from quotes sets the estimate to the quoted $650.00 without saving.
        b.PostBack("__EVENTTARGET", "lbnGetFromQuote")
        Assert.Contains("value=""$650.00"" name=""txtEstValue""", b.Html)
        ' A non-number estimate is refused by the page's validation.
        b.PostBack("__EVENTTARGET", "lbnSave", "txtEstValue", "abc", "txtDateClosure", "3 Mar 2020", "txtRemarks", strRemarks)
        Assert.Contains("<li>Estimated value must be a number.</li>", b.Html)
        ' An empty closure date is refused.
        b.PostBack("__EVENTTARGET", "lbnSave", "txtEstValue", "1500", "txtDateClosure", "", "txtRemarks", strRemarks)
        Assert.Contains("Invalid Estimated Closure of Sales Date", b.Html)
        ' None of the refused saves stored the remarks.
        Assert.Equal(0, Count(strSaved, strRemarks))

        ' The drag-on value is accepted with its currency sign and comma and stored as 1234.5.
        b.PostBack("__EVENTTARGET", "lbnSave", "txtEstValue", "1500", "txtDragOn", "$1,234.50", "txtDateClosure", "3 Mar 2020",
                   "ddlConfidence", "75", "txtSource", "Fair", "txtRemarks", strRemarks)
        Assert.Contains("alert('Values have been saved successfully.')", b.Html)
        ' The saved estimate is shown back formatted as currency.
        Assert.Contains("value=""$1,500.00"" name=""txtEstValue""", b.Html)
        Assert.Equal(1, Count(strSaved & " AND P.EstValue = 1500 AND P.DragOnSales = 1234.5 AND P.EstSaleClosure = '2020-03-03'" &
                              " AND P.Source = 'Fair' AND P.EstSaleConfidence = 75", strRemarks))

        ' Revert shows the stored values again, empty ones too.
        ExecSQLNonQuery("UPDATE tblPJTProjects SET Source = NULL, DragOnSales = NULL WHERE ProjectID = 'I10-S'")
        ' Typed, unsaved values are posted with the revert.
        b.PostBack("__EVENTTARGET", "lbnRevert", "txtDragOn", "5", "txtSource", "Typed", "txtRemarks", "Typed")
        Assert.DoesNotContain("value=""5"" name=""txtDragOn""", b.Html)
        ' None of the typed values survive revert; empty stored values show as empty.
        Assert.DoesNotContain("Typed", b.Html)
        ' The stored remarks from the earlier save are shown instead.
        Assert.Contains(strRemarks, b.Html)
    End Sub

    <Fact>
    Public Sub StageIsChangedWithDateAndRemarks()
        ' Logins 3 and 4 get only a plain refusal text as the whole page.
        For Each LoginID As Integer In {3, 4}
            Assert.Equal("You do not have permission to access this page for ProjectID I10-U", New Browser(LoginID).GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-U"))
        Next
        Dim strRemarks As String = NewText("kick-off")
        Dim strLog As String = "tblPJTStatusLog WHERE ProjectID = 'I10-U' AND Status = 'DONE' AND CreatedBy = 2 AND Remarks = @p0"
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-U")
        ' The new stage is chosen by its own postback before saving.
        b.PostBack("__EVENTTARGET", "ddlPJTStatus", "ddlPJTStatus", "DONE")
        ' With an empty date the stage save is refused: no message and no log row.
        b.PostBack("__EVENTTARGET", "btnUpdateSts", "txtRemarks", strRemarks, "dtpStatus", "")
        Assert.DoesNotContain("Record status updated.", b.Html)
        Assert.Equal(0, Count(strLog, strRemarks))

        b.PostBack("__EVENTTARGET", "btnUpdateSts", "txtRemarks", strRemarks, "dtpStatus", "20 Jan 2025 10:15 AM")
        Assert.Contains(">Record status updated.<", b.Html)
        ' The history row shows the stage name for DONE, the date, the user and the remarks after
        ' a "Changed on ...:" prefix.
        Assert.Matches("<td>Completed</td><td>20 Jan 2025 10:15 AM</td><td>Ed Editor</td><td>Changed on [^<]*: " & Regex.Escape(strRemarks) & "</td>", b.Html)
        ' The log row stores the posted time "10:15 AM" as 10:15:00.
        Assert.Equal(1, Count(strLog & " AND DateEffFrom = '2025-01-20 10:15:00'", strRemarks))
        ' The project row takes the new stage and its date too.
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = 'I10-U' AND Status = 'DONE' AND StatusDate = '2025-01-20 10:15:00'"))
    End Sub

    <Fact>
    Public Sub StageRecordsAreCreatedConvertedAndUpdated()
        ' Reads the TempID from the script that opens the record editor; an empty string means no
        ' editor was opened.
        Dim TempID As Func(Of String, String) = Function(Html) Regex.Match(Html, "'\.\./\.\./iBiz/BPEditMain\.aspx\?TempID=(\d+)'").Groups(1).Value
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-T")
        ' The template list offers I10-QT for this stage.
        Assert.Matches("<option[^>]*value=""I10-QT"">Ten quote</option>", b.Html)
        ' Links in script are HTML-encoded, so single quotes appear as &#39;.
        Assert.Contains("(&#39;../../iBiz/BPView.aspx?RecID=I10-Q1&#39;", b.Html)
        Assert.Contains("(&#39;../../iBiz/BPPrint.aspx?RecID=I10-Q1&#39;", b.Html)
        ' Revision and duplicate open in windows of their own, not in the Edit window.
        Assert.Contains("?RevRecID=I10-Q1&#39;,&#39;RevI10Q1&#39;", b.Html)
        Assert.Contains("?DupRecID=I10-Q1&#39;,&#39;DupI10Q1&#39;", b.Html)

        ' New from a template makes a temporary record checked out to login 2, for client 100 and
        ' this project.
        b.PostBack("btnNew", "New", "ddlTemplates", "I10-QT")
        Assert.Equal(1, Count("tblBPRecMainTemp WHERE TempID = @p0 AND SrcRecID = 'I10-QT' AND ProjectID = 'I10-T' AND TargetID = 100 AND CheckedOutBy = 2", NZInt(TempID(b.Html))))
        ' Gen0 on the first related row asks for an X10 record, whose templates login 2 cannot
        ' use.
        b.PostBack("GridViewRelRecords$ctl02$Gen0", "x")
        Assert.Contains("Cannot generate X10 record as you do not have access to its templates. Please check with your security administrator.", b.Html)
        ' The refused generate opens no editor.
        Assert.Equal("", TempID(b.Html))
        ' Gen1 converts I10-Q1 into a Y10 record, keeping its finance centre and project.
        b.PostBack("GridViewRelRecords$ctl02$Gen1", "x")
        Assert.Equal(1, Count("tblBPRecMainTemp WHERE TempID = @p0 AND ConvertFrom = 'I10-Q1' AND RecType = 'Y10' AND FinCenter = 'SG' AND ProjectID = 'I10-T'", NZInt(TempID(b.Html))))

        ' Only the related record's status is posted; the project's stage select is left as it is.
        b.PostBack("__EVENTTARGET", "btnUpdateSts", "GridViewRelRecords$ctl02$ddlStatus", "Confirmed")
        Assert.Contains(">Record status updated.<", b.Html)
        Assert.Equal(1, Count("tblBPRecMain WHERE RecID = 'I10-Q1' AND Status = 'Confirmed'"))
        ' The project stays at stage QTD while its record is confirmed.
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = 'I10-T' AND Status = 'QTD'"))
    End Sub

    <Fact>
    Public Sub StageSaveKeepsTheErrorOfARelatedRecord()
        ' A related record deleted after the page loaded cannot take its new status; the stage remarks still save.
        Dim strRemarks As String = NewText("Stage note")
        ' A record is added before the page loads so it is listed in the related grid.
        ExecSQLNonQuery("INSERT INTO tblBPRecMain (RecID, RecType, FinCenter, ProjectID, Status, LastModifiedDate) VALUES ('I16-Q', 'Q', 'SG', 'I10-T', 'Draft', '2099-01-01')")
        ExecSQLNonQuery("INSERT INTO tblBPRecItems (RecID, ProjectID, Description, Amount) VALUES ('I16-Q', 'I10-T', 'Gone', 1)")
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-T")
        ' Items are removed before the record itself, after the page has loaded.
        ExecSQLNonQuery("DELETE FROM tblBPRecItems WHERE RecID = 'I16-Q'")
        ExecSQLNonQuery("DELETE FROM tblBPRecMain WHERE RecID = 'I16-Q'")
        ' The page still posts a status for the record it listed.
        b.PostBack("__EVENTTARGET", "btnUpdateSts", "GridViewRelRecords$ctl02$ddlStatus", "Confirmed", "txtRemarks", strRemarks)
        ' The missing record's error is shown and the success message is not.
        Assert.Contains("Record I16-Q not found.", b.Html)
        Assert.DoesNotContain("Record status updated.", b.Html)
        ' The stage remarks are logged despite the related record's error.
        Assert.Equal(1, Count("tblPJTStatusLog WHERE ProjectID = 'I10-T' AND Remarks = @p0", strRemarks))
    End Sub

    ' Project rights: a security target naming the login (ed edits, vw views, no has none), else the project admin;
    ' field rights: a tag of the login (Sales edits and views, Viewers views).
    <Fact>
    Public Sub RightsFollowTargetsTagsAndTheAdmin()
        ' Login 2 edits I10-M through a target naming it.
        Assert.True(iProject.HavePermission("I10-M", 2, iProject.Permission.Edit))
        Assert.True(iProject.HavePermission("I10-M", 3, iProject.Permission.View))
        ' Login 3 may view I10-M but not edit it.
        Assert.False(iProject.HavePermission("I10-M", 3, iProject.Permission.Edit))
        ' Login 4 has no target, so not even view.
        Assert.False(iProject.HavePermission("I10-M", 4, iProject.Permission.View))
        ' Field rights come from tags, not from the project's targets.
        Assert.True(iProject.HaveFieldPermission("Spec\Price", 2, iProject.Permission.Edit))
        Assert.True(iProject.HaveFieldPermission("Spec\Price", 3, iProject.Permission.View))
        Assert.False(iProject.HaveFieldPermission("Spec\Price", 3, iProject.Permission.Edit))
        Assert.False(iProject.HaveFieldPermission("Spec\Price", 4, iProject.Permission.View))
        ' No target names the admin on I10-U; the admin fallback (for the signed-in login) opens the stage page.
        Assert.Equal(0, Count("tblPJTProjectSecurity WHERE ProjectID = 'I10-U' AND Target LIKE '%c{admin}%'"))
        ' The update button shows that the admin still reaches the stage page through the
        ' fallback.
        Assert.Contains("id=""btnUpdateSts""", New Browser(1).GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-U"))
    End Sub

    <Fact>
    Public Sub StageNotificationIsOfferedOnlyForTheSavedStage()
        Dim b As New Browser(2)
        b.GetPage("/iProject/Projects/PJTStatus.aspx?PID=I10-T")
        ' The notify link carries the saved stage QTD and its name.
        Assert.Contains("href=""PJTNotifyMsg_C.aspx?PID=I10-T&amp;CurStatus=QTD&amp;CurStatusTxt=Quoted""", b.Html)
        Assert.DoesNotContain("lblNotifySaveFirst", b.Html)

        ' Choosing DONE without saving replaces the link with a prompt to save first.
        b.PostBack("__EVENTTARGET", "ddlPJTStatus", "ddlPJTStatus", "DONE")
        Assert.Contains(">Save the stage first to send its notification.<", b.Html)
        Assert.DoesNotContain("id=""hlNotify""", b.Html)
        ' The related records follow the chosen stage; DONE has none.
        Assert.Contains("<i>No related records for current project.</i>", b.Html)
        ' Choosing QTD again lists its related records.
        Assert.Contains("Related records for <b>Quoted</b> status:", b.PostBack("__EVENTTARGET", "ddlPJTStatus", "ddlPJTStatus", "QTD"))
        ' Choosing stages in the list never saves one; the project stays at QTD.
        Assert.Equal(1, Count("tblPJTProjects WHERE ProjectID = 'I10-T' AND Status = 'QTD'"))
    End Sub

End Class
