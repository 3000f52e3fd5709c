' Stand-in for the iContact library of the product family: the iContact module, the contact and role
' services iProject calls (role predicates for a login, the communication log, role details, e-mail built
' from template files and sent through System.Net.Mail).
Imports System.Configuration
Imports System.Data
Imports System.IO
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Hosting

Namespace iContact

    Public Module iContact

#Region "Roles"
        ' SQL predicate: FieldName is one of the RoleIDs of the signed-in login, e.g. "PR.RoleID IN (3,7)".
        ' N is accepted as the callers pass it (-1) and not used.
        Public Function GetRolecipientString2(ByVal FieldName As String, Optional ByVal N As Integer = -1) As String
            Return GenerateRolecipientString2(StubLoginID(), FieldName, N)
        End Function

        ' The same predicate for a given login. A login without roles gets "FieldName IN (-1)" (matches nothing).
        Public Function GenerateRolecipientString2(ByVal LoginID As Integer, ByVal FieldName As String, Optional ByVal N As Integer = -1, Optional ByVal Reserved As Object = Nothing) As String
            Dim ids As String = ""
            If LoginID > 0 Then
                Dim dt As DataTable = StubTable("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID" &
                                                " WHERE P.LoginID = @p0 ORDER BY R.RoleID", LoginID)
                For Each r As DataRow In dt.Rows
                    ids &= IIf(ids = "", "", ",") & CStr(r(0))
                Next
            End If
            If ids = "" Then ids = "-1"
            Return FieldName & " IN (" & ids & ")"
        End Function

        ' The individual role (no organisation) of the signed-in login, or DefaultValue if it has none.
        Public Function GetCurrentRoleID(Optional ByVal DefaultValue As Integer = 0) As Integer
            Dim LoginID As Integer = StubLoginID()
            If LoginID <= 0 Then Return DefaultValue
            Dim v As Object = StubScalar("SELECT TOP 1 R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID" &
                                         " WHERE P.LoginID = @p0 AND LEN(ISNULL(R.Organisation,'')) = 0 ORDER BY R.RoleID", LoginID)
            If v Is Nothing OrElse IsDBNull(v) Then Return DefaultValue
            Return CInt(v)
        End Function

        ' The user ID of the signed-in login (the same ID CreateContact2 receives as UserID: the LoginID).
        Public Function GetCurrentUserID() As Integer
            Return StubLoginID()
        End Function

        ' Details of one role and its person. Outs the caller may omit; the ones not in the tables stay "".
        Public Sub GetRoleDetails(ByVal RoleID As Integer,
                                  Optional ByRef PersonID As String = Nothing,
                                  Optional ByRef LoginID As String = Nothing,
                                  Optional ByRef EntityType As String = Nothing,
                                  Optional ByRef Salutation As String = Nothing,
                                  Optional ByRef FamilyName As String = Nothing,
                                  Optional ByRef DisplayName As String = Nothing,
                                  Optional ByRef Email1 As String = Nothing,
                                  Optional ByRef Email2 As String = Nothing,
                                  Optional ByRef Tel1 As String = Nothing,
                                  Optional ByRef Tel2 As String = Nothing,
                                  Optional ByRef Mobile As String = Nothing,
                                  Optional ByRef ModifiedDate As String = Nothing,
                                  Optional ByRef Organisation As String = Nothing)
            PersonID = "" : LoginID = "" : EntityType = "" : Salutation = "" : FamilyName = "" : DisplayName = ""
            Email1 = "" : Email2 = "" : Tel1 = "" : Tel2 = "" : Mobile = "" : ModifiedDate = "" : Organisation = ""
            If RoleID <= 0 Then Exit Sub

            Dim dt As DataTable = StubTable("SELECT P.*, R.RoleID, R.Organisation, R.Email1, R.Email2, R.Tel1, R.Tel2, R.Mobile, R.ModifiedDate FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @p0", RoleID)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim dr As DataRow = dt.Rows(0)
            Dim Col = Function(Name As String) As String
                          If dt.Columns.Contains(Name) Then Return StubStr(dr(Name))
                          Return ""
                      End Function
            PersonID = Col("PersonID") : LoginID = Col("LoginID") : EntityType = Col("EntityType")
            Salutation = Col("Salutation") : FamilyName = Col("FamilyName") : DisplayName = Col("DisplayName")
            Email1 = Col("Email1") : Email2 = Col("Email2") : Tel1 = Col("Tel1") : Tel2 = Col("Tel2") : Mobile = Col("Mobile")
            ModifiedDate = Col("ModifiedDate") : Organisation = Col("Organisation")
        End Sub
#End Region

#Region "Communication log"
        ' Writes a communication-log record (tblCtcContacts) and returns its ContactID (> 0), or 0 with strError.
        ' ContactDate becomes TargetDate. Salutation, Initial, FamilyName, LastAttemptDate, ActionID,
        ' ReservedFor, TargetID and Extra1..4 have no column here and are not stored.
        Public Function CreateContact2(ByVal UserID As Integer, ByVal Salutation As String, ByVal Initial As String, ByVal FamilyName As String,
                                       ByVal ContactDate As Object, ByVal LastAttemptDate As Object, ByVal Subject As String, ByVal Remarks As String,
                                       ByVal ComType As String, ByVal RoleID As String, ByVal ActionID As String, ByVal Status As String,
                                       ByVal ReservedFor As String, ByVal TargetID As Integer,
                                       ByVal Extra1 As Object, ByVal Extra2 As Object, ByVal Extra3 As Object, ByVal Extra4 As Object,
                                       ByVal ProjectID As String, ByVal RefType As String, ByVal CommentType As String,
                                       ByRef strError As String) As Integer
            Try
                Dim sDate As String = "GETDATE()"
                If IsDate(ContactDate) Then sDate = "@p9"
                Dim Role As Object = Nothing
                If IsNumeric(RoleID) Then Role = CInt(RoleID)

                StubExec("INSERT INTO tblCtcContacts (UserID, Subject, Remarks, ComType, RoleID, TargetDate, CreatedBy, ProjectID, RefType, CommentType, Status) VALUES (" &
                         "@p0, @p1, @p2, @p3, @p4, " & sDate & ", @p0, @p5, @p6, @p7, @p8)",
                         UserID, Subject, Remarks, ComType, Role, ProjectID, RefType, CommentType, Status, If(IsDate(ContactDate), CObj(CDate(ContactDate)), Nothing))
                ' The newest record of this user is the one just written.
                Dim v As Object = StubScalar("SELECT MAX(ContactID) FROM tblCtcContacts WHERE CreatedBy = @p0", UserID)
                If v Is Nothing OrElse IsDBNull(v) Then
                    strError &= "The communication could not be saved."
                    Return 0
                End If
                Return CInt(v)
            Catch ex As Exception
                strError &= ex.Message
                Return 0
            End Try
        End Function

        ' Links a communication-log record to a role (tblCtcContactInfo). Returns the rows written (> 0 on success).
        Public Function CreateContactInfo2(ByVal ContactID As Integer, ByVal RoleID As String, ByVal Reserved1 As String, ByVal RefType As String,
                                           ByVal Reserved2 As String, ByVal Reserved3 As String, ByRef strError As String) As Integer
            Try
                Dim Role As Object = Nothing
                If IsNumeric(RoleID) Then Role = CInt(RoleID)
                Return StubExec("INSERT INTO tblCtcContactInfo (ContactID, RoleID, RefType) VALUES (@p0, @p1, @p2)", ContactID, Role, RefType)
            Catch ex As Exception
                strError &= ex.Message
                Return 0
            End Try
        End Function
#End Region

#Region "E-mail"
        ' Builds an HTML message from Parts (each a template file name in the appSettings "TemplateDir" folder,
        ' or "Content:<text>"), replaces each Tokens(i) (««Token»») by Values(i), and sends it through
        ' System.Net.Mail with the mailSettings of the config (here a pickup folder). Addresses are separated
        ' by ';' or ','. A sent message is logged as a communication record of RoleID (-1 = none).
        Public Function SendEmailFromTemplateFilesAndContent(ByVal Subject As String, ByVal Parts() As String, ByVal Tokens() As String, ByVal Values() As String,
                                                             ByVal From As String, ByVal [To] As String, ByVal Cc As String, ByVal Bcc As String,
                                                             ByVal RoleID As Integer, ByRef strError As String) As Boolean
            Dim body As String = ""
            Try
                For Each p As String In Parts
                    If p Is Nothing Then Continue For
                    If p.StartsWith("Content:", StringComparison.OrdinalIgnoreCase) Then
                        body &= AsHtml(p.Substring(8))
                    Else
                        Dim f As String = Path.Combine(MapAppPath(TemplateDir()), p)
                        If Not File.Exists(f) Then
                            strError = "Email template " & p & " was not found."
                            Return False
                        End If
                        Dim txt As String = File.ReadAllText(f)
                        If p.EndsWith(".htm", StringComparison.OrdinalIgnoreCase) OrElse p.EndsWith(".html", StringComparison.OrdinalIgnoreCase) Then
                            body &= txt
                        Else
                            body &= AsHtml(txt)
                        End If
                    End If
                Next

                Dim Mark1 As String = ChrW(171) & ChrW(171), Mark2 As String = ChrW(187) & ChrW(187)
                If Tokens IsNot Nothing Then
                    For i As Integer = 0 To UBound(Tokens)
                        Dim tk As String = Tokens(i) & ""
                        If Len(tk) = 0 Then Continue For
                        If Not tk.StartsWith(Mark1) Then tk = Mark1 & tk & Mark2
                        Dim v As String = ""
                        If Values IsNot Nothing AndAlso i <= UBound(Values) Then v = AsHtml(Values(i) & "")
                        body = body.Replace(tk, v)
                    Next
                End If

                Using msg As New MailMessage()
                    msg.From = New MailAddress(Trim(From))
                    AddAddresses(msg.To, [To])
                    AddAddresses(msg.CC, Cc)
                    AddAddresses(msg.Bcc, Bcc)
                    msg.Subject = Subject
                    msg.SubjectEncoding = System.Text.Encoding.UTF8
                    ' The HTML body as its only view, quoted-printable so that the pickup file stays readable.
                    Dim view As AlternateView = AlternateView.CreateAlternateViewFromString(body, System.Text.Encoding.UTF8, "text/html")
                    view.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
                    msg.AlternateViews.Add(view)
                    msg.IsBodyHtml = True

                    ' The config's system.net/mailSettings/smtp: Mono's SmtpClient does not take the pickup folder
                    ' from it by itself, and the folder may be named relative to the site ("~/App_Data/Mail").
                    Dim smtp As New SmtpClient()
                    Dim cfg As SmtpSection = TryCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
                    If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                        smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        smtp.PickupDirectoryLocation = MapAppPath(cfg.SpecifiedPickupDirectory.PickupDirectoryLocation)
                        Directory.CreateDirectory(smtp.PickupDirectoryLocation)
                    End If
                    smtp.Send(msg)
                End Using
            Catch ex As Exception
                strError = "Email could not be sent: " & ex.Message
                Return False
            End Try

            If RoleID > 0 Then
                Try
                    Dim uid As Integer = StubLoginID()
                    StubExec("INSERT INTO tblCtcContacts (UserID, Subject, Remarks, ComType, RoleID, CreatedBy, CommentType, Status) VALUES (" &
                             "@p0, @p1, @p2, N'Email', @p3, @p0, N'Default', N'C')", uid, Subject, body, RoleID)
                Catch ex As Exception
                    strError = "Email sent, but it could not be logged: " & ex.Message
                End Try
            End If
            Return True
        End Function

        ' Template folder: appSettings "TemplateDir" (app-relative), by default ~/iProject/Templates/.
        Private Function TemplateDir() As String
            Dim d As String = ConfigurationManager.AppSettings("TemplateDir")
            If Len(d) = 0 Then d = "~/iProject/Templates/"
            Return d
        End Function

        ' "~/x" and "x" are under the site root; an absolute file-system path stays as it is.
        Private Function MapAppPath(ByVal p As String) As String
            If p.StartsWith("~") Then
                If HostingEnvironment.IsHosted Then Return HostingEnvironment.MapPath(p)
                p = p.TrimStart("~"c, "/"c)
            End If
            If Path.IsPathRooted(p) Then Return p
            Dim root As String = AppDomain.CurrentDomain.BaseDirectory
            If HostingEnvironment.IsHosted Then root = HostingEnvironment.ApplicationPhysicalPath
            Return Path.Combine(root, p)
        End Function

        ' Plain-text line breaks as HTML line breaks (the message is HTML).
        Private Function AsHtml(ByVal s As String) As String
            Return s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br />" & vbCrLf)
        End Function

        Private Sub AddAddresses(ByVal list As MailAddressCollection, ByVal addresses As String)
            For Each a As String In Split(addresses & "", ";")
                For Each b As String In Split(a, ",")
                    If Len(Trim(b)) > 0 Then list.Add(New MailAddress(Trim(b)))
                Next
            Next
        End Sub
#End Region

    End Module

End Namespace
