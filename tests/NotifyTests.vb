' Stage notifications to the project's roles, booking confirmation with deposit payment links and
' invoice notice with payment links; the mail lands in the pickup folder web/App_Data/Mail.
Imports System.Text.RegularExpressions

''' <summary>
''' Every test drives the pages as a signed-in login through Browser, mostly against project 9401.
''' Each sent mail gets a subject holding a fresh Mark, so MailWith can pick that run's message out
''' of the shared pickup folder.
''' </summary>
Public Class NotifyTests

    <Fact>
    Public Sub StageNotificationGoesToTheTickedRoles()
        Dim b As New Browser(41)
        ' CurStatusTxt is the stage text the page shows in its heading and puts in the default
        ' subject. Here it is "Quoted".
        b.GetPage("/iProject/Projects/PJTNotifyMsg.aspx?PID=9401&CurStatus=QTD&CurStatusTxt=Quoted")
        Assert.Contains("Notification for <b>Quoted</b> project", b.Html)
        ' The primary contact's To box comes ticked when the page opens. Its value keeps the
        ' leading space exactly as the page renders it.
        Assert.Matches("checked=""checked"" value="" --PrimaryContact--"" /><label[^>]*>Mary Lim \(mary@example.test\)", b.Html)
        Assert.Contains(">Client (2)<", b.Html)
        Assert.Equal("Notification for Delta (9401) - Quoted", NotifyHelpers.Value(b.Html, "txtSubject"))

        ' Posting the confirm target with a blank subject stops at validation, so no mail is
        ' written.
        b.PostBack("__EVENTTARGET", "cfmEmailClient", "txtSubject", "")
        Assert.Contains("Please specify a subject before sending.", b.Html)

        Dim strSubject As String = "Delta news " & NotifyHelpers.Mark()
        ' This ticks the SalesPerson row under Cc and adds a typed Cc address. The expected Cc
        ' line puts the role's address before the typed one.
        b.PostBack("__EVENTTARGET", "cfmEmailClient", "txtSubject", strSubject, "chkPjtRolesCc$2", "SalesPerson", "txtCc", "boss@example.test")
        Assert.Contains("Email sent! (Bcc to tina@example.test)", b.Html)
        ' MailWith returns "" when no mail holds the subject, so a mail that was never sent fails
        ' the regex checks that follow.
        Dim strMail As String = NotifyHelpers.MailWith(strSubject)
        Assert.Matches("(?m)^From: tina@example\.test\r?$", strMail)
        Assert.Matches("(?m)^To: mary@example\.test\r?$", strMail)
        Assert.Matches("(?m)^Cc: tina@example\.test, boss@example\.test\r?$", strMail)
        Assert.Contains("Project Delta (9401) is now at stage Quoted.", strMail)
        Assert.Equal(1, Count("tblCtcContacts WHERE RoleID = 4110 AND Subject = @p0", strSubject))
    End Sub

    ' Who is on To and Cc: a role type row names every role of that type; "email me" sends to the sender only.
    <Fact>
    Public Sub RoleRowsPickTheAddressesAndEmailMeSendsToMeOnly()
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTNotifyMsg.aspx?PID=9401&CurStatus=QTD&CurStatusTxt=Quoted")
        Dim strSubject As String = "Delta clients " & NotifyHelpers.Mark()
        ' Nothing unticks the primary contact row and "Client" ticks the role type row. The To
        ' pattern accepts either order of the two client addresses.
        b.PostBack("__EVENTTARGET", "cfmEmailClient", "txtSubject", strSubject, "chkPjtRolesTo$0", Nothing, "chkPjtRolesTo$1", "Client")
        Assert.Matches("(?m)^To: (mary@example\.test, ken@example\.test|ken@example\.test, mary@example\.test)\r?$", NotifyHelpers.MailWith(strSubject))

        ' With both To rows unticked, the role check rejects the send.
        b.PostBack("__EVENTTARGET", "cfmEmailClient", "chkPjtRolesTo$0", Nothing, "chkPjtRolesTo$1", Nothing)
        Assert.Contains("Please tick at least 1 role with an email address to send to.", b.Html)

        strSubject = "Delta to me " & NotifyHelpers.Mark()
        ' Send to me only ignores the ticked To and Cc roles and addresses the sender alone.
        b.PostBack("btnEmailMe", "Send to me only", "txtSubject", strSubject, "chkPjtRolesTo$1", "Client", "chkPjtRolesCc$2", "SalesPerson")
        Assert.Contains("Email sent to you only.", b.Html)
        Dim strMail As String = NotifyHelpers.MailWith(strSubject)
        Assert.Matches("(?m)^To: tina@example\.test\r?$", strMail)
        Assert.DoesNotMatch("(?m)^Cc:", strMail)

        ' Login 3 has no right on project 9001, so the page answers with the refusal text.
        Assert.Contains("You do not have permission to access this page for ProjectID 9001",
                        New Browser(3).GetPage("/iProject/Projects/PJTNotifyMsg.aspx?PID=9001&CurStatusTxt=Quoted"))
    End Sub

    <Fact>
    Public Sub BookingConfirmationCarriesDepositLinks()
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTNotifyMsg_C.aspx?PID=9401&CurStatus=QTD&CurStatusTxt=Quoted")
        ' The confirmation page prefills the subject, To from the primary contact and Cc from the
        ' other client.
        Assert.Equal("Holiday Booking Confirmation for 9401", NotifyHelpers.Value(b.Html, "txtSubject"))
        Assert.Equal("mary@example.test", NotifyHelpers.Value(b.Html, "txtTo"))
        Assert.Equal("ken@example.test", NotifyHelpers.Value(b.Html, "txtCc"))
        Assert.Contains("Dear Mary Lim,", b.Html)

        ' Without a deposit amount the send is refused.
        b.PostBack("__EVENTTARGET", "cfmEmailClient")
        Assert.Contains("Deposit amount is required.", b.Html)

        Dim strSubject As String = "Holiday Booking Confirmation for 9401 " & NotifyHelpers.Mark()
        ' Card and Bank are boxes 0 and 2, yet the mail numbers them 1 and 2, so numbering follows
        ' the ticked options. The typed 300 appears as "S$ 300.00" in the text and as Amt=300.00
        ' in the link.
        b.PostBack("__EVENTTARGET", "cfmEmailClient", "txtSubject", strSubject, "txtDepositAmt", "300", "chkPayOptions$0", "Card", "chkPayOptions$2", "Bank")
        Assert.Contains("Email sent! (Bcc to tina@example.test)", b.Html)
        Dim strMail As String = NotifyHelpers.MailWith(strSubject)
        Assert.Matches("(?m)^To: mary@example\.test\r?$", strMail)
        Assert.Matches("(?m)^Cc: ken@example\.test\r?$", strMail)
        Assert.Contains("Dear Mary Lim,", strMail)
        Assert.Contains("A deposit of S$ 300.00 is now due.", strMail)
        Assert.Matches("1\. By credit card online: click <a href=""http://[^""]*/ZensaTo/OnlinePayment\.aspx\?GW=Stripe&PID=9401&Type=D&Amt=300\.00"">here</a>", strMail)
        Assert.Contains("2. By bank transfer: please quote 9401 as the reference.", strMail)
        ' The quote link carries a segment of letters, digits, "+", "/" and "=" before the
        ' Q9401.pdf file name.
        Assert.Matches("<a href=""http://[^""]*/vURL/Quotes/[A-Za-z0-9+/=]+/Q9401\.pdf"">copy of the itinerary quote and inclusions</a>", strMail)
        Assert.Matches("QTravellerDetails\.aspx\?PID=9401&Chk=[A-Za-z0-9+/=]+"">Traveller's Details Form</a>", strMail)
        Assert.Contains("TINA CONSULTANT", strMail)
        Assert.DoesNotContain(CStr(ChrW(171)), strMail)
        Assert.Equal(1, Count("tblCtcContacts WHERE RoleID = 4110 AND Subject = @p0", strSubject))
    End Sub

    <Fact>
    Public Sub InvoiceNoticeToMeCarriesTheAmountDue()
        Dim b As New Browser(41)
        b.GetPage("/iProject/Projects/PJTNotifyMsg_I.aspx?PID=9401&CurStatus=QTD&CurStatusTxt=Quoted")
        Assert.Equal("Invoice for booking confirmation 9401", NotifyHelpers.Value(b.Html, "txtSubject"))
        ' The invoice page prefills the amount due. The mail shows it with a thousands separator,
        ' as 1,200.00.
        Assert.Equal("1200", NotifyHelpers.Value(b.Html, "txtPayAmt"))

        b.PostBack("__EVENTTARGET", "cfmEmailClient")
        Assert.Contains("At least 1 payment option is required.", b.Html)

        Dim strSubject As String = "Invoice for booking confirmation 9401 " & NotifyHelpers.Mark()
        ' The Citi box alone becomes option 1, with the CyberSource gateway and Type=D in its
        ' link.
        b.PostBack("btnEmailMe", "Send to me only", "txtSubject", strSubject, "chkPayOptions$1", "Citi")
        Assert.Contains("Email sent to TC only - please remember to contact the client!", b.Html)
        Dim strMail As String = NotifyHelpers.MailWith(strSubject)
        Assert.Matches("(?m)^To: tina@example\.test\r?$", strMail)
        Assert.Contains("The amount of S$ 1,200.00 is now due.", strMail)
        Assert.Matches("1\. By credit card through Citibank: click <a href=""http://[^""]*/ZensaTo/OnlinePayment\.aspx\?GW=CyberSource&PID=9401&Type=D&Amt=1200\.00"">here</a>", strMail)
        Assert.Matches("<a href=""http://[^""]*/vURL/Invoices/[A-Za-z0-9+/=]+/I9401\.pdf"">click here</a>", strMail)
        Assert.DoesNotContain(CStr(ChrW(171)), strMail)
        ' Unlike the role sends, a send to me only writes no contact row.
        Assert.Equal(0, Count("tblCtcContacts WHERE Subject = @p0", strSubject))
    End Sub

    ' "Email me" takes the consultant's Tel2/Email2 where Tel1/Email1 are empty, URL-encodes the IDs in the
    ' links and leaves the client's stored address alone though "save this address" is ticked.
    <Fact>
    Public Sub EmailMeFallsBackToTel2AndEmail2AndKeepsTheClientsAddress()
        ' The project ID holds a space and an ampersand, so the links must encode it. The Finally
        ' block removes these rows again.
        ExecSQLNonQuery("INSERT INTO tblPJTProjects (ProjectID, Title, CRoleID, Status, CreatedBy) VALUES ('T17 A&B', 'Zeta', 4110, 'QTD', 41)")
        ExecSQLNonQuery("INSERT INTO tblPJTProjectSecurity (ProjectID, ModName, Permission, Target) VALUES ('T17 A&B', 'iProject', 2, 'c{tc4}')")
        ExecSQLNonQuery("INSERT INTO tblBPRecMain (RecID, RecType, ProjectID, Status) VALUES ('Q17 A', 'Q', 'T17 A&B', 'Confirmed'), ('I17 A', 'I', 'T17 A&B', 'Issued')")
        ' This empties role 4101's Tel1 and Email1 and moves their values into Tel2 and Email2, so
        ' the pages must fall back to the second pair. The Finally block reverses it, so later
        ' tests see the original data even if an assert fails.
        ExecSQLNonQuery("UPDATE tblCtcRoles SET Tel1 = '', Tel2 = Tel1, Email1 = '', Email2 = Email1 WHERE RoleID = 4101")
        Dim strMails As String = ""
        Try
            For Each strPage As String In {"PJTNotifyMsg_C", "PJTNotifyMsg_I"}
                Dim b As New Browser(41)
                ' The PID in the query string is URL-encoded: %20 for the space and %26 for the
                ' ampersand.
                b.GetPage("/iProject/Projects/" & strPage & ".aspx?PID=T17%20A%26B&CurStatusTxt=Quoted")
                Dim strSubject As String = "Zeta " & NotifyHelpers.Mark()
                ' Both pages get the same field set, including chkUpdEmail and a new To address.
                ' This shows that a send to me only does not save that address.
                b.PostBack("btnEmailMe", "Send to me only", "txtSubject", strSubject, "txtDepositAmt", "300", "txtPayAmt", "300", "chkPayOptions$0", "Card",
                           "chkUpdEmail", "on", "txtTo", "new@example.test")
                Assert.Contains("Email sent to TC only - please remember to contact the client!", b.Html)
                ' Mails from both pages are joined, so the checks after the loop may find each
                ' text in either mail.
                strMails &= NotifyHelpers.MailWith(strSubject)
            Next
        Finally
            ' The restore copies the second pair back and sets it to NULL, so it takes Tel2 and
            ' Email2 to have been NULL before the test.
            ExecSQLNonQuery("UPDATE tblCtcRoles SET Tel1 = Tel2, Tel2 = NULL, Email1 = Email2, Email2 = NULL WHERE RoleID = 4101")
            ExecSQLNonQuery("DELETE FROM tblBPRecMain WHERE ProjectID = 'T17 A&B'")
            ExecSQLNonQuery("DELETE FROM tblPJTProjectSecurity WHERE ProjectID = 'T17 A&B'")
            ExecSQLNonQuery("DELETE FROM tblPJTProjects WHERE ProjectID = 'T17 A&B'")
        End Try
        Assert.Contains("+65 6000 4101", strMails)
        ' The traveller form link form-encodes the ID: the space becomes "+" and "&" becomes %26.
        ' The invoice file name uses %20 instead.
        Assert.Contains("QTravellerDetails.aspx?PID=T17+A%26B&Chk=", strMails)
        Assert.Contains("/I17%20A.pdf", strMails)
        ' The client's stored Email1 is unchanged although chkUpdEmail was on.
        Assert.Equal(1, Count("tblCtcRoles WHERE RoleID = 4110 AND Email1 = 'mary@example.test'"))
    End Sub

    ' The pages open only with Edit rights and a confirmed quote (C) or an issued invoice (I).
    <Fact>
    Public Sub NeedEditRightsAndARecordToSendAbout()
        ' Login 2 can open project 9001 but gets the record messages, and is refused on 9401.
        Dim b As New Browser(2)
        Assert.StartsWith("To send the confirmation notification, you need to have at least 1 confirmed quote.",
                          b.GetPage("/iProject/Projects/PJTNotifyMsg_C.aspx?PID=9001&CurStatusTxt=Quoted"))
        Assert.StartsWith("To send the invoice notification, you need to have at least 1 issued invoice.",
                          b.GetPage("/iProject/Projects/PJTNotifyMsg_I.aspx?PID=9001&CurStatusTxt=Quoted"))
        Assert.StartsWith("You do not have permission to access this page for ProjectID 9401",
                          b.GetPage("/iProject/Projects/PJTNotifyMsg_C.aspx?PID=9401&CurStatusTxt=Quoted"))
        ' The right is checked on a postback too: a page the consultant opened, posted back by this login.
        Dim c As New Browser(41)
        For Each strPage As String In {"PJTNotifyMsg", "PJTNotifyMsg_C", "PJTNotifyMsg_I"}
            c.GetPage("/iProject/Projects/" & strPage & ".aspx?PID=9401&CurStatus=QTD&CurStatusTxt=Quoted")
            ' Copying c's page and address lets b post c's form as login 2, so the right is
            ' checked again on postback.
            b.Html = c.Html : b.Url = c.Url
            Assert.StartsWith("You do not have permission to access this page for ProjectID 9401", b.PostBack("btnEmailMe", "Send to me only"))
        Next
    End Sub

End Class

' Helpers of the notify tests.
Friend Module NotifyHelpers

    ' The value attribute of the text box named Name.
    Public Function Value(ByVal Html As String, ByVal Name As String) As String
        ' This takes the first input tag whose name attribute matches, wherever that attribute
        ' sits in the tag. A missing tag or value yields "", because a failed Match has an empty
        ' Value.
        Dim strTag As String = Regex.Match(Html, "<input\b[^>]*\bname=""" & Regex.Escape(Name) & """[^>]*>").Value
        ' The value is HTML-decoded, so "&amp;" comes back as "&".
        Return Net.WebUtility.HtmlDecode(Regex.Match(strTag, "\bvalue=""([^""]*)""").Groups(1).Value)
    End Function

    ' A short unique text, to find this run's mail.
    Public Function Mark() As String
        ' The result is "#" plus the first 8 hex digits of a new GUID, 9 characters in all.
        Return "#" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' The pickup-folder mail (quoted-printable decoded, soft breaks joined) whose text holds Marker; "" if none.
    Public Function MailWith(ByVal Marker As String) As String
        ' This climbs four directories from the test binaries' base directory to reach
        ' web/App_Data/Mail.
        Dim strDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web", "App_Data", "Mail")
        For Each strFile As String In IO.Directory.GetFiles(strDir, "*.eml")
            ' Soft breaks ("=" at a line end) are joined first, then each "=XX" of upper-case hex
            ' becomes one character; for example "=3D" gives "=". Each encoded byte becomes its
            ' own character.
            Dim strText As String = Regex.Replace(IO.File.ReadAllText(strFile).Replace("=" & vbCrLf, ""), "=([0-9A-F]{2})",
                                                  Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
            ' The first file holding the marker wins. Because Mark is unique per send, file order
            ' does not matter.
            If strText.Contains(Marker) Then Return strText
        Next
        Return ""
    End Function

End Module
