' Stand-in for the IGWebAppSecure security module of the product family: the module Main with the
' sign-in facts of the request (login from the cookie "LoginID", no password), recipient predicates,
' popup scripts, page access, the audit trail and the app's absolute URL.
Imports System.Data
Imports System.Web

Namespace IGWebAppSecure

    Public Module Main

        ' Per-request cache in HttpContext.Items.
        Private Const ItemLoginID As String = "IGWebAppSecure.LoginID"
        Private Const ItemUserName As String = "IGWebAppSecure.UserName"
        Private Const ItemTokens As String = "IGWebAppSecure.Tokens"

        ''' <summary>LoginID named by the request cookie "LoginID"; 0 when there is no cookie or no such login.</summary>
        Public Function GetCurrentLoginID() As Integer
            If HttpContext.Current Is Nothing Then Return 0
            SignIn(HttpContext.Current)
            Return HttpContext.Current.Items(ItemLoginID)
        End Function

        ''' <summary>tblSecLogins.UserName of the current login ("" when not signed in).</summary>
        Public Function GetCurrentUserName() As String
            If HttpContext.Current Is Nothing Then Return ""
            SignIn(HttpContext.Current)
            Return HttpContext.Current.Items(ItemUserName)
        End Function

        ''' <summary>SQL predicate over FieldName that matches the recipient tokens of the login:
        ''' (F LIKE N'%c{UserName}%' OR F LIKE N'%t{Tag}%' ...); (1=0) for a login with none.</summary>
        Public Function GenerateRecipientQueryStringForLoginID(ByVal LoginID As Integer, ByVal FieldName As String) As String
            Dim Tokens As List(Of String)
            If HttpContext.Current IsNot Nothing AndAlso LoginID = GetCurrentLoginID() Then
                Tokens = HttpContext.Current.Items(ItemTokens)
            Else
                Tokens = LoadTokens(LoginID, Nothing)
            End If
            Return RecipientPredicate(Tokens, FieldName)
        End Function

        ''' <summary>JavaScript that opens URL in the window WindowName. With a size, a popup of Width x Height
        ''' (resizable, scrollbars, status bar, centred on the screen as the flags say); without a size, the URL
        ''' is opened in the named window or frame (_self, _parent ...). URL goes into a single-quoted string as
        ''' given, so callers may splice '+expr+' into it.</summary>
        Public Function JSPopupWindowCall(ByVal URL As String, ByVal WindowName As String, ByVal Width As Integer, ByVal Height As Integer, _
                Optional ByVal Resizable As Boolean = True, Optional ByVal Scrollbars As Boolean = True, _
                Optional ByVal Statusbar As Boolean = True, Optional ByVal Centered As Boolean = True) As String
            Dim Name As String = Replace(Replace(WindowName & "", "\", "\\"), "'", "\'")
            If Width <= 0 OrElse Height <= 0 Then
                Return "window.open('" & URL & "','" & Name & "');"
            End If
            Dim Features As String = "'width=" & Width & ",height=" & Height
            If Centered Then Features &= ",left='+Math.max(0,(screen.width-" & Width & ")/2)+',top='+Math.max(0,(screen.height-" & Height & ")/2)+'"
            Features &= ",resizable=" & IIf(Resizable, "yes", "no") & ",scrollbars=" & IIf(Scrollbars, "yes", "no") & _
                ",status=" & IIf(Statusbar, "yes", "no") & "'"
            Return "var igwWin=window.open('" & URL & "','" & Name & "'," & Features & ");if(igwWin){igwWin.focus();}"
        End Function

        ''' <summary>scheme://host[:port] plus the application path, without a trailing slash.</summary>
        Public Function GetReqFullAppPath() As String
            Dim Req As HttpRequest = HttpContext.Current.Request
            Return Req.Url.Scheme & "://" & Req.Url.Authority & Req.ApplicationPath.TrimEnd("/"c)
        End Function

        ''' <summary>True when the current login may open the page PagePath (as "/iProject/Projects/X.aspx"):
        ''' a signed-in login may open a page without rows in tblSecPageAccess; a page with rows only by a
        ''' login holding one of their role tags. Flag True (the only use) = just answer.</summary>
        Public Function CheckMyAccess(ByVal PagePath As String, ByVal Flag As Boolean) As Boolean
            If GetCurrentLoginID() = 0 Then Return False
            Dim dt As DataTable = StubTable("SELECT TagName FROM tblSecPageAccess WHERE PagePath = @p0", PagePath)
            If dt.Rows.Count = 0 Then Return True
            Dim Tokens As List(Of String) = HttpContext.Current.Items(ItemTokens)
            For Each r As DataRow In dt.Rows
                For Each t As String In Tokens
                    If String.Equals(t, "t{" & r("TagName") & "}", StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>Writes an audit row (who, when, table, key, action) to tblSecAuditLog.</summary>
        Public Sub LogChanges(ByVal Table As String, ByVal Key As String, ByVal Action As String)
            StubExec("INSERT INTO tblSecAuditLog (LoginID, TableName, RecKey, Action) VALUES (@p0, @p1, @p2, @p3)", _
                GetCurrentLoginID(), Table, Key, Action)
        End Sub

        ' Reads the cookie once per request and caches LoginID, UserName and the recipient tokens.
        Friend Sub SignIn(ByVal ctx As HttpContext)
            If ctx.Items.Contains(ItemLoginID) Then Exit Sub
            Dim LoginID As Integer = 0
            Dim UserName As String = ""
            Dim Tokens As New List(Of String)
            Dim c As HttpCookie = ctx.Request.Cookies("LoginID")
            If c IsNot Nothing AndAlso Integer.TryParse(c.Value, LoginID) AndAlso LoginID > 0 Then
                Tokens = LoadTokens(LoginID, UserName)
                If UserName = "" Then LoginID = 0
            Else
                LoginID = 0
            End If
            ctx.Items(ItemLoginID) = LoginID
            ctx.Items(ItemUserName) = UserName
            ctx.Items(ItemTokens) = Tokens
        End Sub

        ' Recipient tokens of a login: c{UserName} and t{Tag} for each tag on the roles of its persons.
        ' UserName comes back "" when there is no such login.
        Private Function LoadTokens(ByVal LoginID As Integer, ByRef UserName As String) As List(Of String)
            Dim Tokens As New List(Of String)
            UserName = ""
            Dim dt As DataTable = StubTable("SELECT L.UserName, RT.TagName FROM tblSecLogins L" & _
                " LEFT OUTER JOIN tblCtcPersons P ON P.LoginID = L.LoginID" & _
                " LEFT OUTER JOIN tblCtcRoles R ON R.PersonID = P.PersonID" & _
                " LEFT OUTER JOIN tblCtcRoleTags RT ON RT.RoleID = R.RoleID" & _
                " WHERE L.LoginID = @p0", LoginID)
            If dt.Rows.Count = 0 Then Return Tokens
            UserName = dt.Rows(0)("UserName") & ""
            Tokens.Add("c{" & UserName & "}")
            For Each r As DataRow In dt.Rows
                Dim Tag As String = r("TagName") & ""
                If Tag <> "" AndAlso Not Tokens.Exists(Function(t) String.Equals(t, "t{" & Tag & "}", StringComparison.OrdinalIgnoreCase)) Then
                    Tokens.Add("t{" & Tag & "}")
                End If
            Next
            Return Tokens
        End Function

        ' SQL text that the pages put into their own statements, so its values are literals.
        Private Function RecipientPredicate(ByVal Tokens As List(Of String), ByVal FieldName As String) As String
            If Tokens Is Nothing OrElse Tokens.Count = 0 Then Return "(1=0)"
            Dim Parts As New List(Of String)
            For Each t As String In Tokens
                Parts.Add(FieldName & " LIKE " & StubQuote("%" & t & "%"))
            Next
            Return "(" & String.Join(" OR ", Parts) & ")"
        End Function

    End Module

End Namespace
