Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main
Imports iContact.iContact
Imports iControls.modControls
Imports iProject.iProject
Imports BizCubeMain
Imports System.Web.HttpUtility
Public Class PJTNotifyMsg_C_Quotient
    Inherits System.Web.UI.Page

    Protected WithEvents sr1 As Global.iControls.SkinResource
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hlBack As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents cfmEmailClient As Global.iControls.SingleClickConfirmationButton
    Protected WithEvents btnEmailMe As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkUpdEmail As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtCc As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDepositAmt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkPayOptions As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents txtMsg As Global.System.Web.UI.WebControls.TextBox

    Private ProjectID As String
    Private CurStatus As String
    Private ConfirmedRecIDs As String
    Private Const PrimaryCtcRT As String = " --PrimaryContact--"

    ''' <summary>
    ''' Runs on every request. A first visit with Edit rights fills the form. A first visit without
    ''' Edit rights, or any postback without them, is answered with a plain message and the response
    ''' ends. A postback with rights skips the block and leaves the form as the user posted it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblStatus.Text = ""
        ProjectID = NZStr(Request.QueryString("PID"))
        CurStatus = NZStr(Request.QueryString("CurStatus"))
        ' Recomputed on each request, including postbacks, so SendEmail always builds quote links
        ' from the current set of confirmed quotes.
        ConfirmedRecIDs = GetConfirmedRecIDs()
        ' The Edit right is checked on every request: a postback sends mail for this project.
        If Not Page.IsPostBack OrElse HavePermission(ProjectID, GetCurrentLoginID(), Permission.Edit) = False Then
            If HavePermission(ProjectID, GetCurrentLoginID(), Permission.Edit) = False Then
                Response.Clear()
                Response.Write("You do not have permission to access this page for ProjectID " + HtmlEncode(ProjectID))
                Response.End()
            Else
                ' An empty string means the project has no confirmed quotes, so a notice and a
                ' back link replace the form.
                If Len(ConfirmedRecIDs) <= 0 Then
                    Response.Clear()
                    Response.Write("To send the confirmation notification, you need to have at least 1 confirmed quote. <a href=""javascript: history.go(-1)"">back</a>")
                    Response.End()
                Else
                    PopulatePage()
                    LoadData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the project's confirmed quote RecIDs joined with "|". For example, confirmed quotes
    ''' Q1 and Q2 give "Q1|Q2", and none gives an empty string.
    ''' </summary>
    Private Function GetConfirmedRecIDs() As String
        'gets all the confirmed RecIDs (quotes) for the project
        Dim strSQL As String
        strSQL = "DECLARE @RecIDs nvarchar(500); SELECT @RecIDs=COALESCE(@RecIDs+'|','')+RecID FROM tblBPRecMain " & _
          "WHERE RecType='Q' AND ProjectID=" & SQLQuotes(ProjectID) & " AND Status='Confirmed'; SELECT @RecIDs;"
        GetConfirmedRecIDs = NZStr(ExecSQLScalar(strSQL), "") '@RecIDs will be empty if no confirmed quotes in the project
    End Function

    Private Sub PopulatePage()
        ' Any error is logged and the rest of the method is skipped, but the page still renders.
        On Error GoTo PopulatePageErr
        lblTitle.Text = "Notification for <b>" & HtmlEncode(NZStr(Request.QueryString("CurStatusTxt"))) & "</b> project"
        hlBack.NavigateUrl = "PJTStatus.aspx?PID=" + UrlEncode(ProjectID)
        Exit Sub

PopulatePageErr:
        ModuleLog("ZensaTo.PJTNotifyMsg_C.aspx PopulatePage() Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

    Private Sub LoadData()
        On Error GoTo LoadDataErr

        Dim strSQL As String
        Dim strClientName As String

        txtSubject.Text = "Holiday Booking Confirmation for " + ProjectID

        'get the primary client name
        strSQL = "SELECT TOP 1 PR.DisplayName FROM vwCtcPRoles PR INNER JOIN tblPJTProjects P ON PR.RoleID=P.CRoleID" & _
          " WHERE P.ProjectID=" & SQLQuotes(ProjectID)
        ' Trimmed so that a name made only of spaces counts as blank in the warning check below.
        strClientName = Trim(NZStr(ExecSQLScalar(strSQL)))

        ' Errors from loading the template are written into lblStatus.Text, and the blank-name
        ' warning is then appended after them.
        txtMsg.Text = GetFileTextAndProcessTokens("QuoteConfirmationToClient.txt", New String() {"««ClientName»»"}, New String() {strClientName}, Nothing, , lblStatus.Text)
        If Len(strClientName) <= 0 Then lblStatus.Text &= "Warning - Client Name is blank!"

        'get the primary client's email address
        strSQL = "SELECT Email1 FROM vwCtcPRoles PR INNER JOIN tblPJTProjects P ON PR.RoleID=P.CRoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID)
        ' Prefills To with the primary client role's Email1. The user may edit it, and
        ' CheckUpdateEmail can save the edited address back.
        txtTo.Text = NZStr(ExecSQLScalar(strSQL))

        'set CCList to all the client roles except for the primary
        strSQL = "DECLARE @Email nvarchar(MAX); SELECT @Email=COALESCE(@Email+';','')+Email1 FROM " & _
          "(SELECT DISTINCT Email1 FROM tblPJTProjectRoles P INNER JOIN vwCtcPRoles PR ON P.RoleID=PR.RoleID" & _
          " WHERE P.ProjectID=" & SQLQuotes(ProjectID) & " AND RoleType IN ('Client') AND P.RoleID NOT IN" & _
          " (SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=" & SQLQuotes(ProjectID) & ")) Res; SELECT @Email;"
        ' Cc holds the distinct Email1 values of the project's other Client roles, joined with ";"
        ' and excluding the primary client role. With no such roles it is empty.
        txtCc.Text = NZStr(ExecSQLScalar(strSQL))
        Exit Sub

LoadDataErr:
        ModuleLog("ZensaTo.PJTNotifyMsg_C.aspx LoadData() Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

    Protected Sub cfmEmailClient_Click(sender As Object, e As EventArgs) Handles cfmEmailClient.Click
        SendEmail(False)
    End Sub

    Protected Sub btnEmailMe_Click(sender As Object, e As EventArgs) Handles btnEmailMe.Click
        SendEmail(True)
    End Sub

    ''' <summary>
    ''' Checks run in this order: subject, consultant details, deposit amount, payment options. Each
    ''' failure sets a message and returns before any mail is built or sent. ToMeOnly sends only to
    ''' the consultant's own address.
    ''' </summary>
    Private Sub SendEmail(ToMeOnly As Boolean)
        lblStatus.Text = ""
        If Len(txtSubject.Text) <= 0 Then
            lblStatus.Text = "Please specify a subject before sending."
            Exit Sub
        End If
        Dim strTCName As String = String.Empty
        Dim strTCEmail As String = String.Empty
        Dim strTCTel As String = String.Empty
        GetTCInfo(strTCName, strTCEmail, strTCTel)
        ' GetTCInfo's Boolean result is not used here. If no row is found, the three values stay
        ' String.Empty and this check catches it.
        If Not (Len(strTCName) > 0 And Len(strTCEmail) > 0 And Len(strTCTel) > 0) Then
            lblStatus.Text = "Travel Consultant is missing required settings to send (check Name, Email, Tel records)."
            Exit Sub
        Else
            strTCName = strTCName.ToUpper
        End If
        ' Text that does not parse to a positive number, such as "" or "abc", is expected to end
        ' up at or below zero and be rejected below.
        Dim decAmt As Double = NZDbl(txtDepositAmt.Text)
        If decAmt <= 0 Then
            lblStatus.Text = "Deposit amount is required."
            Exit Sub
        End If
        If chkPayOptions.SelectedIndex < 0 Then
            lblStatus.Text = "At least 1 payment option is required."
            Exit Sub
        End If

        'get the ctcRoleID, strToAccountName, ClientEmail
        Dim strTerms As String = "<a href=""http://enterprise.example/App/ZensaTo/TravelConfirmationTnCv1.02.pdf"">Terms and Conditions</a>"
        ' The Chk parameter is the keyed hash of the ProjectID, built the same way as the hash in
        ' the quote PDF links.
        Dim strDetails As String = "<a href=""" + GetReqFullAppPath() + "/iContact/Contacts/QTravellerDetails.aspx?PID=" + UrlEncode(ProjectID) + "&Chk=" + GetQuotientHASH_B64UE(ProjectID) + """>Traveller's Details Form</a>"
        Dim strList As String = "<a href=""http://enterprise.example/App/ZensaTo/TravelInsurersv1.00.pdf"">this list</a>"
        Dim ctcRoleID As Integer = NZInt(ExecSQLScalar("SELECT CRoleID FROM tblPJTProjects WHERE ProjectID=" & SQLQuotes(ProjectID)))
        Dim strToAccountName As String = Trim(NZStr(ExecSQLScalar("SELECT TOP 1 DisplayName FROM vwCtcPRoles WHERE RoleID=" & ctcRoleID)))

        ' Only the first letter is raised, so "tan ah kow" becomes "Tan ah kow".
        If Len(strToAccountName) > 0 Then strToAccountName = UCase(Left(strToAccountName, 1)) + Mid(strToAccountName, 2)

        Dim arrRecIDs As String() = Split(ConfirmedRecIDs, "|")
        ' Split a second time only to get an array of the same length, whose entries are
        ' overwritten with URLs in the loop.
        Dim arrLinks As String() = Split(ConfirmedRecIDs, "|")
        Dim q As Integer
        Dim strLinks As String = ""
        If UBound(arrRecIDs) >= 0 Then
            For q = 0 To UBound(arrRecIDs)
                ' Each quote URL holds the keyed hash of its RecID followed by the RecID itself.
                arrLinks(q) = GetReqFullAppPath() + "/vURL/Quotes/" + GetQuotientHASH_B64UE(arrRecIDs(q)) + "/" + HtmlEncode(arrRecIDs(q)) + ".pdf"
                If Len(strLinks) > 0 Then
                    ' The first link reads "copy of the itinerary quote and inclusions". Later
                    ' links are numbered from q+1, so with "Q1|Q2" the second link reads "quote
                    ' and inclusions (2)".
                    strLinks &= "&nbsp;and&nbsp;<a href=""" + arrLinks(q) + """>quote and inclusions (" & q + 1 & ")</a>"
                Else
                    strLinks = "<a href=""" & arrLinks(q) & """>copy of the itinerary quote and inclusions</a>"
                End If
            Next
        End If

        Dim strPayOptions As String = String.Empty
        Dim i As Integer = 1
        ' Both gateway links carry the deposit amount and payment type "D".
        Dim strLink As String = "<a href=""" + GetQuotientPaymentLinkCS("D", ProjectID, decAmt) + """>here</a>"
        Dim strLink_Stripe As String = "<a href=""" + GetQuotientPaymentLinkStripe("D", ProjectID, decAmt) + """>here</a>"
        ' Each selected item's Value picks a template file. For example, Value "Bank" loads
        ' "QuoteConfirmationToClient_Bank.txt". Numbering counts only the selected items, so
        ' choosing the first and third options numbers them 1 and 2.
        For Each li As ListItem In chkPayOptions.Items
            If li.Selected Then
                ' ««PaymentLink»» is replaced with an empty string, ««PaymentLink_Citi»» with the
                ' CyberSource link, and ««PaymentLink_Stripe»» with the Stripe link.
                strPayOptions &= GetFileTextAndProcessTokens("QuoteConfirmationToClient_" & li.Value & ".txt", New String() {"««Numbering»»", "««PaymentLink»»", "««PaymentLink_Citi»»", "««PaymentLink_Stripe»»"}, New String() {i, "", strLink, strLink_Stripe}, Nothing, , lblStatus.Text)
                ' Any text in lblStatus after loading a template stops the send, so a missing
                ' option file aborts before any mail goes out.
                If Len(lblStatus.Text) > 0 Then Exit Sub
                i += 1
            End If
        Next
        If Len(Trim(strPayOptions)) <= 0 Then
            lblStatus.Text = "Payment options could not be generated."
            Exit Sub
        End If

        ' Drops only the last line break. For example, "A" & vbCrLf & "B" & vbCrLf becomes "A" &
        ' vbCrLf & "B".
        If strPayOptions.EndsWith(vbCrLf) Then strPayOptions = Left(strPayOptions, strPayOptions.LastIndexOf(vbCrLf))

        'send emails
        If ToMeOnly = False Then
            If Len(Trim(txtTo.Text)) > 0 Then
                ' Tokens and values are passed as two arrays in matching order, so an entry added
                ' to one array must be added to the other at the same position. The download and
                ' details label tokens get the same link values as their link tokens. The
                ' consultant's address fills both the first and the last address slots, and the
                ' success text reports it as the Bcc.
                If SendEmailFromTemplateFilesAndContent(txtSubject.Text, New String() {"QuoteConfirmationToClient_Pre.txt", "Content:" + txtMsg.Text, "QuoteConfirmationToClient_Post.txt", "TCSignature.html"}, New String() {"««PaymentOptions»»", "««ProjectID»»", "««DownloadLink»»", "««copy of the itinerary quote and inclusions»»", "««ClientName»»", "««TCName»»", "««TCEmail»»", "««TCTel»»", "««PayAmount»»", "««TravelDetailsLink»»", "««Traveller's Details Form»»", "««TnCLink»»", "««Terms and Conditions»»", "««this list»»"}, New String() {strPayOptions, ProjectID, strLinks, strLinks, strToAccountName, strTCName, UCase(strTCEmail), strTCTel, "S$ " + Format(decAmt, "#,##0.00"), strDetails, strDetails, strTerms, strTerms, strList}, strTCEmail, txtTo.Text, txtCc.Text, strTCEmail, ctcRoleID, lblStatus.Text) Then
                    ' A message already written during sending is kept instead of the success
                    ' text.
                    If Len(lblStatus.Text) = 0 Then lblStatus.Text = "Email sent! (Bcc to " & strTCEmail & ")"
                    'update email address
                    CheckUpdateEmail()
                End If
            Else
                lblStatus.Text = "Please enter in an email address to send to."
            End If
        Else
            ' Same templates and token values as the client send, but the consultant's address is
            ' the only recipient, Cc and Bcc are empty, and the contact role ID is -1. The stored
            ' email is never updated on this path.
            If SendEmailFromTemplateFilesAndContent(txtSubject.Text, New String() {"QuoteConfirmationToClient_Pre.txt", "Content:" + txtMsg.Text, "QuoteConfirmationToClient_Post.txt", "TCSignature.html"}, New String() {"««PaymentOptions»»", "««ProjectID»»", "««DownloadLink»»", "««copy of the itinerary quote and inclusions»»", "««ClientName»»", "««TCName»»", "««TCEmail»»", "««TCTel»»", "««PayAmount»»", "««TravelDetailsLink»»", "««Traveller's Details Form»»", "««TnCLink»»", "««Terms and Conditions»»", "««this list»»"}, New String() {strPayOptions, ProjectID, strLinks, strLinks, strToAccountName, strTCName, UCase(strTCEmail), strTCTel, "S$ " + Format(decAmt, "#,##0.00"), strDetails, strDetails, strTerms, strTerms, strList}, strTCEmail, strTCEmail, "", "", -1, lblStatus.Text) Then
                If Len(lblStatus.Text) = 0 Then lblStatus.Text = "Email sent to TC only - please remember to contact the client!"
            End If
        End If
    End Sub

    Private Function GetQuotientHASH_B64UE(Input As String) As String
        ' The key is fixed, so the same input always gives the same hash. The Base64 text is taken
        ' from the UTF-8 bytes of the hash string returned by cHASH.
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(cHASH.GetHASH_MD5(Input, "YOUR_HASH_KEY")))
    End Function

    ''' <summary>
    ''' Called only after a successful send to the client. When the box is ticked and the To text is
    ''' non-empty and differs from the stored Email1, the old Email1 moves to Email2 and the trimmed
    ''' To text becomes the new Email1.
    ''' </summary>
    Private Sub CheckUpdateEmail()
        If chkUpdEmail.Checked = True Then
            Dim dt As System.Data.DataTable = Nothing
            If ExecSQLDR("SELECT PR.RoleID, PR.Email1 FROM tblPJTProjects P INNER JOIN vwCtcPRoles PR ON P.CRoleID=PR.RoleID WHERE P.ProjectID=" & SQLQuotes(ProjectID), dt) > 0 Then
                ' The comparison uses the untrimmed To text, so a stored address that differs only
                ' by surrounding spaces still counts as changed.
                If Not txtTo.Text = NZStr(dt.Rows(0)("Email1")) And Len(Trim(txtTo.Text)) > 0 Then
                    Dim lngCtcRoleID As Integer = NZInt(dt.Rows(0)("RoleID"))
                    If lngCtcRoleID > 0 Then
                        ExecSQLNonQuery("UPDATE tblCtcRoles SET ModifiedDate=GETDATE(),ModifiedBy=" & GetCurrentLoginID() & _
                                    ",Email2=Email1,Email1=" & SQLQuotes(Trim(txtTo.Text)) & " WHERE RoleID=" & lngCtcRoleID)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the current login's contact role that has no organisation. Tel falls back to Tel2 and
    ''' Email falls back to Email2 when the first field is NULL or empty.
    ''' </summary>
    Private Function GetTCInfo(ByRef TCName As String, ByRef TCEmail As String, ByRef TCTel As String) As Boolean
        Dim strSQL As String = "SELECT TOP(1) DisplayName,ISNULL(NULLIF(Tel1,''),Tel2) Tel,ISNULL(NULLIF(Email1,''),Email2) Email FROM vwCtcPRoles WHERE LoginID=" & GetCurrentLoginID() & " AND LEN(ISNULL(Organisation,''))=0"

        Dim dt As System.Data.DataTable = Nothing
        If ExecSQLDR(strSQL, dt) > 0 Then
            TCName = NZStr(dt.Rows(0)("DisplayName"))
            TCEmail = NZStr(dt.Rows(0)("Email"))
            TCTel = NZStr(dt.Rows(0)("Tel"))
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the CyberSource payment URL. Amt is left out when the amount is zero. A non-zero
    ''' amount is formatted without thousands separators, so 1500 becomes "1500.00", while the mail
    ''' shows it as "S$ 1,500.00".
    ''' </summary>
    Private Function GetQuotientPaymentLinkCS(PayType As String, RefProjectID As String, Amount As Decimal, Optional RetURL As String = "") As String
        Dim strURL As String = GetReqFullAppPath() + "/ZensaTo/OnlinePayment.aspx?GW=CyberSource"
        Dim strPID As String = "&PID=" + UrlEncode(RefProjectID)
        Dim strPayType As String = "&Type=" + UrlEncode(PayType)
        Dim strAmt As String = ""
        If NZDec(Amount) <> 0 Then strAmt = "&Amt=" + Format(Amount, "########0.00")

        If Len(RetURL) > 0 Then
            Return strURL + strPID + strPayType + strAmt + "&RetURL=" + UrlEncode(RetURL)
        Else
            Return strURL + strPID + strPayType + strAmt
        End If
    End Function

    ''' <summary>
    ''' Same query layout as the CyberSource link, differing only in GW=Stripe.
    ''' </summary>
    Private Function GetQuotientPaymentLinkStripe(PayType As String, RefProjectID As String, Amount As Decimal, Optional RetURL As String = "") As String
        Dim strURL As String = GetReqFullAppPath() + "/ZensaTo/OnlinePayment.aspx?GW=Stripe"
        Dim strPID As String = "&PID=" + UrlEncode(RefProjectID)
        Dim strPayType As String = "&Type=" + UrlEncode(PayType)
        Dim strAmt As String = ""
        If NZDec(Amount) <> 0 Then strAmt = "&Amt=" + Format(Amount, "########0.00")

        If Len(RetURL) > 0 Then
            Return strURL + strPID + strPayType + strAmt + "&RetURL=" + UrlEncode(RetURL)
        Else
            Return strURL + strPID + strPayType + strAmt
        End If
    End Function
End Class
