' Shows and sends an invoice notification email for a project that has at least one issued,
' non-cancelled invoice. Page_Load reads the project ID from the query string, collects the
' pipe-joined invoice IDs and checks edit permission. On first load it also fills in the title,
' subject, message, recipients and outstanding amount. Both send buttons go through SendEmail,
' which checks the form and the current login's consultant details and builds invoice links and
' payment-option text from template files. It then mails either the client, with the consultant in
' Bcc, or the consultant alone. ProjectID and IssuedInvRecIDs are set again on every request, and
' the later methods read them.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports BizCubeMain

Public Class PJTNotifyMsg_I_Quotient
    Inherits System.Web.UI.Page

    Private ProjectID As String
    Private CurStatus As String
    ''' <summary>
    ''' Pipe-joined RecIDs of the project's non-cancelled invoices, e.g. "A|B" for two of them, or
    ''' empty when there are none. SendEmail splits it to build one download link per invoice.
    ''' </summary>
    Private IssuedInvRecIDs As String
    Private Const PrimaryCtcRT As String = " --PrimaryContact--"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblStatus.Text = ""

        ProjectID = NZStr(Request.QueryString("PID"), "")
        CurStatus = NZStr(Request.QueryString("CurStatus"), "")
        ' Loaded before the checks because both the first-load guard and SendEmail on postback
        ' read it.
        IssuedInvRecIDs = GetIssuedInvRecIDs()
        ' The permission and issued-invoice checks run on the first load, and the permission check on
        ' every postback too, which sends mail for this project. Response.End stops the page before
        ' PopulatePage and LoadData run.
        If Not Page.IsPostBack OrElse Not HavePermission(ProjectID, Main.GetCurrentLoginID(), Permission.Edit) Then
            ' Checked again here because the outer condition is also true on a first load where
            ' permission is granted.
            If Not HavePermission(ProjectID, Main.GetCurrentLoginID(), Permission.Edit) Then
                Response.Clear()
                Response.Write("You do not have permission to access this page for ProjectID " & HttpUtility.HtmlEncode(ProjectID))
                Response.End()
                Exit Sub
            End If

            ' This check only runs on a first load, so a postback with permission goes straight to
            ' the event handlers.
            If Len(IssuedInvRecIDs) <= 0 Then
                Response.Clear()
                Response.Write("To send the invoice notification, you need to have at least 1 issued invoice. <a href=""javascript: history.go(-1)"">back</a>")
                Response.End()
                Exit Sub
            End If

            PopulatePage()
            LoadData()
        End If
    End Sub

    Private Function GetIssuedInvRecIDs() As String
        Dim SQL As String = "DECLARE @RecIDs nvarchar(500); SELECT @RecIDs=COALESCE(@RecIDs+'|','')+RecID FROM tblBPRecMain WHERE RecType='I' AND ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & " AND Status<>'Cancelled'; SELECT @RecIDs;"
        Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
    End Function

    ''' <summary>
    ''' An error here is logged, not raised, so the page still renders with the title or back link
    ''' left unset.
    ''' </summary>
    Private Sub PopulatePage()
        On Error GoTo ErrHandler

        ' The status text is HTML-encoded because it is placed inside markup that the label
        ' renders as HTML.
        lblTitle.Text = "Notification for <b>" & HttpUtility.HtmlEncode(NZStr(Request.QueryString("CurStatusTxt"), "")) & "</b> project"
        hlBack.NavigateUrl = "PJTStatus.aspx?PID=" & HttpUtility.UrlEncode(ProjectID)

        Exit Sub

ErrHandler:
        ModuleLog("ZensaTo.PJTNotifyMsg_C.aspx PopulatePage() Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub

    ''' <summary>
    ''' Fills the editable fields on first load only. These are server controls, so the user's edits
    ''' survive the postback, and SendEmail reads those edits rather than querying again.
    ''' </summary>
    Private Sub LoadData()
        On Error GoTo ErrHandler

        txtSubject.Text = "Invoice for booking confirmation " & ProjectID

        Dim ClientName As String = Trim(NZStr(ExecSQLScalar("SELECT TOP 1 PR.DisplayName FROM vwCtcPRoles PR INNER JOIN tblPJTProjects P ON PR.RoleID=P.CRoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN), 240, False, ""), ""))
        ' lblStatus.Text is passed so the template call can report a problem there, and the
        ' blank-name warning below is appended after it.
        txtMsg.Text = GetFileTextAndProcessTokens("InvoiceIssuedToClient.txt", New String() {"««ClientName»»"}, New String() {ClientName}, "", "", lblStatus.Text)
        If Len(ClientName) <= 0 Then
            lblStatus.Text &= "Warning - Client Name is blank!"
        End If

        ' Retrieve default email address
        txtTo.Text = NZStr(ExecSQLScalar("SELECT Email1 FROM vwCtcPRoles PR INNER JOIN tblPJTProjects P ON PR.RoleID=P.CRoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN), 240, False, ""), "")
        ' Cc joins, with semicolons, the distinct Email1 values of the project's other Client
        ' roles. The main client role is excluded because its address already goes in To.
        txtCc.Text = NZStr(ExecSQLScalar("DECLARE @Email nvarchar(MAX); SELECT @Email=COALESCE(@Email+';','')+Email1 FROM (SELECT DISTINCT Email1 FROM tblPJTProjectRoles P INNER JOIN vwCtcPRoles PR ON P.RoleID=PR.RoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & " AND RoleType IN ('Client') AND P.RoleID NOT IN (SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & ")) Res; SELECT @Email;", 240, False, ""), "")

        ' Outstanding total is the sum of Remainder over non-cancelled invoices, and no rows give
        ' 0. The user may overwrite it before sending.
        txtPayAmt.Text = CStr(NZDbl(ExecSQLScalar("SELECT SUM(Remainder) FROM tblBPRecMain M INNER JOIN vwBPRecMainAmtCalcInvoice I ON M.RecID=I.RecID WHERE M.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN) & " AND M.Status<>'Cancelled' AND RecType='I'", 240, False, ""), 0))

        Exit Sub
ErrHandler:
        ModuleLog("ZensaTo.PJTNotifyMsg_C.aspx LoadData() Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub

    Protected Sub cfmEmailClient_Click(sender As Object, e As EventArgs) Handles cfmEmailClient.Click
        SendEmail(False)
    End Sub

    Protected Sub btnEmailMe_Click(sender As Object, e As EventArgs) Handles btnEmailMe.Click
        SendEmail(True)
    End Sub

    ''' <summary>
    ''' Each check stops at the first failure and leaves its message in lblStatus. Nothing is sent
    ''' unless the subject, consultant details, a positive amount and at least one payment option
    ''' are all present.
    ''' </summary>
    Private Sub SendEmail(ToMeOnly As Boolean)
        lblStatus.Text = ""

        If Len(txtSubject.Text) <= 0 Then
            lblStatus.Text = "Please specify a subject before sending."
            Exit Sub
        End If

        ' Do we have enough info to send out?
        Dim TCName As String = String.Empty, TCEmail As String = String.Empty, TCTel As String = String.Empty
        GetTCInfo(TCName, TCEmail, TCTel)
        ' GetTCInfo's Boolean result is not needed here, because a failed lookup leaves the three
        ' values at their empty start, which fails this test.
        If Not (Len(TCName) > 0 And Len(TCEmail) > 0 And Len(TCTel) > 0) Then
            lblStatus.Text = "Travel Consultant is missing required settings to send (check Name, Email, Tel records)."
            Exit Sub
        End If

        TCName = TCName.ToUpper()

        ' Grab amount required paying
        Dim PayAmt As Double = NZDbl(txtPayAmt.Text, 0)
        If Not (PayAmt > 0) Then
            lblStatus.Text = "Deposit amount is required."
            Exit Sub
        End If

        ' SelectedIndex is -1 when no item in the list is checked.
        If chkPayOptions.SelectedIndex < 0 Then
            lblStatus.Text = "At least 1 payment option is required."
            Exit Sub
        End If

        ' The client role is read from the project record and is 0 when it is absent. The same ID
        ' is later passed to the send call for the client branch.
        Dim ClientRoleID As Integer = NZInt(ExecSQLScalar("SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN), 240, False, ""), 0)
        Dim ClientName As String = Trim(NZStr(ExecSQLScalar("SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE RoleID=" & ClientRoleID, 240, False, ""), ""))
        If Len(ClientName) > 0 Then
            ' Only the first letter is raised, e.g. "abc ltd" becomes "Abc ltd".
            ClientName = Left(ClientName, 1).ToUpper & Mid(ClientName, 2)
        End If

        Dim IDs() As String = Split(IssuedInvRecIDs, "|")
        ' Split again only to get an array with one slot per ID, and each slot is overwritten in
        ' the loop.
        Dim Links() As String = Split(IssuedInvRecIDs, "|")
        Dim lnk As String = ""
        For i As Integer = 0 To UBound(IDs)
            ' The path carries a hash segment derived from the RecID, followed by the escaped
            ' RecID as the PDF file name.
            Links(i) = Main.GetReqFullAppPath() & "/vURL/Invoices/" & GetQuotientHASH_B64UE(IDs(i)) & "/" & Uri.EscapeDataString(IDs(i)) & ".pdf"
            ' The first invoice gets "click here" and later ones get "&nbsp;and&nbsp;here", e.g.
            ' two IDs give "<a>click here</a>&nbsp;and&nbsp;<a>here</a>".
            If Len(lnk) > 0 Then
                lnk &= "&nbsp;and&nbsp;<a href=""" & Links(i) & """>here</a>"
            Else
                lnk = "<a href=""" & Links(i) & """>click here</a>"
            End If
        Next

        ' Content depends on the payment options chosen for the client, each coming from its own template.
        Dim PayContent As String = String.Empty
        Dim PayIDX As Integer = 1
        ' Both gateway links use payment type "D" and the checked amount, and CDec converts the
        ' Double to the Decimal the builders take.
        Dim PayLinkCitiBank As String = "<a href=""" & GetQuotientPaymentLinkCS("D", ProjectID, CDec(PayAmt), "") & """>here</a>"
        Dim PayLinkStripe As String = "<a href=""" & GetQuotientPaymentLinkStripe("D", ProjectID, CDec(PayAmt), "") & """>here</a>"

        For Each itm As ListItem In chkPayOptions.Items
            If itm.Selected Then
                ' Each selected item loads the template named after its Value, e.g. Value X loads
                ' InvoiceIssuedToClient_X.txt. Numbering counts only selected items, so picking
                ' the first and third of three numbers them 1 and 2. PaymentLink is blanked while
                ' the two gateway tokens get the links.
                PayContent &= GetFileTextAndProcessTokens("InvoiceIssuedToClient_" & itm.Value & ".txt", New String() {"««Numbering»»", "««PaymentLink»»", "««PaymentLink_Citi»»", "««PaymentLink_Stripe»»"}, New String() {CStr(PayIDX), "", PayLinkCitiBank, PayLinkStripe}, "", "", lblStatus.Text)
                ' lblStatus was cleared at the top and earlier checks exit, so any text here came
                ' from the template call.
                If Len(lblStatus.Text) > 0 Then
                    ' Error happened, so quit
                    Exit Sub
                End If
                PayIDX += 1
            End If
        Next
        If Len(Trim(PayContent)) <= 0 Then
            lblStatus.Text = "Payment options could not be generated."
            Exit Sub
        Else
            ' Drops the final line break so the options block adds no trailing blank line where it
            ' is inserted.
            If PayContent.EndsWith(vbNewLine) Then
                PayContent = Left(PayContent, PayContent.LastIndexOf(vbNewLine))
            End If
        End If

        ' In the client branch, To and Cc come from the textboxes and the consultant's address is
        ' both sender and Bcc target. In the consultant-only branch, mail goes to the consultant
        ' with empty Cc and Bcc and role -1. Both pass the edited message as "Content:" between
        ' the Pre and Post templates.
        If Not ToMeOnly Then
            If Len(Trim(txtTo.Text)) > 0 Then
                If iContact.iContact.SendEmailFromTemplateFilesAndContent(txtSubject.Text,
                                                                    New String() {"InvoiceIssuedToClient_Pre.txt", "Content:" & txtMsg.Text, "InvoiceIssuedToClient_Post.txt", "TCSignature.html"},
                                                                    New String() {"««PaymentOptions»»", "««ProjectID»»", "««DownloadLink»»", "««ClientName»»", "««TCName»»", "««TCEmail»»", "««TCTel»»", "««PayAmount»»"},
                                                                    New String() {PayContent, ProjectID, lnk, ClientName, TCName, UCase(TCEmail), TCTel, "S$ " & Format(PayAmt, "#,##0.00")},
                                                                    TCEmail,
                                                                    txtTo.Text,
                                                                    txtCc.Text,
                                                                    TCEmail,
                                                                    ClientRoleID, lblStatus.Text) Then
                    ' The send call can write to lblStatus and still return True, so the success
                    ' text only replaces an empty status.
                    If Len(lblStatus.Text) = 0 Then
                        lblStatus.Text = "Email sent! (Bcc to " & TCEmail & ")"
                    End If
                    ' Do we need to update the email address using the one in the textbox? We are assuming the person sending out the email would want to have an action to want to update the email address if they decided to key in a different one.
                    CheckUpdateEmail()
                End If
            Else
                lblStatus.Text = "Please enter in an email address to send to."
            End If
        Else
            ' CheckUpdateEmail is not called here, because the client's address was not used.
            If iContact.iContact.SendEmailFromTemplateFilesAndContent(txtSubject.Text,
                                                                    New String() {"InvoiceIssuedToClient_Pre.txt", "Content:" & txtMsg.Text, "InvoiceIssuedToClient_Post.txt", "TCSignature.html"},
                                                                    New String() {"««PaymentOptions»»", "««ProjectID»»", "««DownloadLink»»", "««ClientName»»", "««TCName»»", "««TCEmail»»", "««TCTel»»", "««PayAmount»»"},
                                                                    New String() {PayContent, ProjectID, lnk, ClientName, TCName, UCase(TCEmail), TCTel, "S$ " & Format(PayAmt, "#,##0.00")},
                                                                    TCEmail,
                                                                    TCEmail,
                                                                    "",
                                                                    "",
                                                                    -1, lblStatus.Text) Then
                ' We're sending the email to the TC only
                If Len(lblStatus.Text) = 0 Then
                    lblStatus.Text = "Email sent to TC only - please remember to contact the client!"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hashes the RecID through cHASH with a salt, then Base64-encodes the UTF-8 bytes of the
    ''' returned string. The same link segment can therefore be rebuilt from the RecID alone.
    ''' </summary>
    Private Function GetQuotientHASH_B64UE(Input As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(cHASH.GetHASH_MD5(Input, "YOUR_HASH_SALT")))
    End Function

    ''' <summary>
    ''' Changes the main client role only when the box is ticked and To is not blank and differs
    ''' from the stored Email1. In SQL Server, SET reads pre-update values, so Email2 receives the
    ''' old Email1 in the same statement.
    ''' </summary>
    Private Sub CheckUpdateEmail()
        If chkUpdEmail.Checked Then
            Dim dt As DataTable = Nothing
            If ExecSQLDR("SELECT PR.RoleID, PR.Email1 FROM tblPJTProjects P INNER JOIN vwCtcPRoles PR ON P.CRoleID=PR.RoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID, DBType.DBStringN), dt, 240, False, "") > 0 Then
                If txtTo.Text <> NZStr(dt.Rows(0)("Email1"), "") And Len(Trim(txtTo.Text)) > 0 Then
                    Dim ClientRoleID As Integer = NZInt(dt.Rows(0)("RoleID"), 0)
                    If ClientRoleID > 0 Then
                        ' Update Email address for client role
                        ExecSQLNonQuery("UPDATE tblCtcRoles SET ModifiedDate=GETDATE(),ModifiedBy=" & Main.GetCurrentLoginID() & ",Email2=Email1,Email1=" & SQLQuotes(Trim(txtTo.Text), DBType.DBStringN) & " WHERE RoleID=" & ClientRoleID, 240, False, "")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the three ByRef values from the first matching role and returns True. With no row it
    ''' leaves them untouched and returns False.
    ''' </summary>
    Private Function GetTCInfo(ByRef TCName As String, ByRef TCEmail As String, ByRef TCTel As String) As Boolean
        ' Tel2 or Email2 is taken when the first value is NULL or empty. Only roles of the current
        ' login with no Organisation match.
        Dim SQL As String = "SELECT TOP(1) DisplayName,ISNULL(NULLIF(Tel1,''),Tel2) Tel,ISNULL(NULLIF(Email1,''),Email2) Email FROM vwCtcPRoles WHERE LoginID=" & Main.GetCurrentLoginID() & " AND LEN(ISNULL(Organisation,''))=0"
        Dim dt As DataTable = Nothing
        If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
            TCName = NZStr(dt.Rows(0)("DisplayName"), "")
            TCEmail = NZStr(dt.Rows(0)("Email"), "")
            TCTel = NZStr(dt.Rows(0)("Tel"), "")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Generates the CyberSource gateway payment link.
    ''' </summary>
    ''' <param name="PayType">The payment type.</param>
    ''' <param name="RefProjectID">The project ID.</param>
    ''' <param name="Amount">The amount.</param>
    ''' <param name="RetURL">[Optional] A return URL.</param>
    ''' <returns>Generated link.</returns>
    Private Function GetQuotientPaymentLinkCS(PayType As String, RefProjectID As String, Amount As Decimal, Optional RetURL As String = "") As String
        ' The query string is the same as the Stripe builder's apart from GW. Amt is left out when
        ' the amount is zero and otherwise has two decimals and no grouping, e.g. 1234.5 gives
        ' Amt=1234.50.
        Dim Link As String = Main.GetReqFullAppPath() & "/ZensaTo/OnlinePayment.aspx?GW=CyberSource"
        Dim ConfigRefID As String = "&PID=" & HttpUtility.UrlEncode(RefProjectID)
        Dim fPayType As String = "&Type=" & HttpUtility.UrlEncode(PayType)
        Dim fAmount As String = ""

        If NZDec(Amount, 0) <> 0 Then
            fAmount = "&Amt=" & Format(Amount, "########0.00")
        End If

        ' RetURL is appended, URL-encoded, only when given, and every call in this page passes "".
        If Len(RetURL) > 0 Then
            Return Link & ConfigRefID & fPayType & fAmount & "&RetURL=" & HttpUtility.UrlEncode(RetURL)
        Else
            Return Link & ConfigRefID & fPayType & fAmount
        End If
    End Function

    ''' <summary>
    ''' Generates the Stripe gateway payment link.
    ''' </summary>
    ''' <param name="PayType">The payment type.</param>
    ''' <param name="RefProjectID">The project ID.</param>
    ''' <param name="Amount">The amount.</param>
    ''' <param name="RetURL">[Optional] A return URL.</param>
    ''' <returns>Generated link.</returns>
    Private Function GetQuotientPaymentLinkStripe(PayType As String, RefProjectID As String, Amount As Decimal, Optional RetURL As String = "") As String
        ' Only the GW value differs from the CyberSource builder, so a change to one link format
        ' likely belongs in both.
        Dim Link As String = Main.GetReqFullAppPath() & "/ZensaTo/OnlinePayment.aspx?GW=Stripe"
        Dim ConfigRefID As String = "&PID=" & HttpUtility.UrlEncode(RefProjectID)
        Dim fPayType As String = "&Type=" & HttpUtility.UrlEncode(PayType)
        Dim fAmount As String = ""

        ' A zero amount omits Amt entirely rather than sending 0.00.
        If NZDec(Amount, 0) <> 0 Then
            fAmount = "&Amt=" & Format(Amount, "########0.00")
        End If

        If Len(RetURL) > 0 Then
            Return Link & ConfigRefID & fPayType & fAmount & "&RetURL=" & HttpUtility.UrlEncode(RetURL)
        Else
            Return Link & ConfigRefID & fPayType & fAmount
        End If
    End Function
End Class
