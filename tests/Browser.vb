' Test helper: drives the running site over HTTP as a browser would, signed in by the LoginID cookie:
' GET a page, then post its form back with __VIEWSTATE, __EVENTVALIDATION and the fields a browser sends.
Imports System.Net
Imports System.Text.RegularExpressions

Public Class Browser
    ''' <summary>
    ''' The site is reached on loopback at the port named by the PORT environment variable. When
    ''' PORT is unset, the two-argument If falls back to 8080.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080")
    ''' <summary>
    ''' One container serves every request this instance sends, so any cookie the site sets on a
    ''' response goes back on later GetPage, PostBack and PostFile calls.
    ''' </summary>
    Private ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' Html, Url, ContentType and Body hold the last response. PostBack and PostFile read the form
    ''' from Html and resolve its action against Url, so a GetPage must come first.
    ''' </summary>
    Public Html As String
    Public Url As String
    Public ContentType As String
    Public Body As Byte()

    Public Sub New(ByVal LoginID As Integer)
        ' A LoginID of zero or less adds no cookie, which leaves the browser signed out. The
        ' cookie's domain and path match BaseUrl's host, so it goes with every request.
        If LoginID > 0 Then Cookies.Add(New Cookie("LoginID", CStr(LoginID), "/", "127.0.0.1"))
    End Sub

    Public Function GetPage(ByVal Path As String) As String
        ' Path is resolved against BaseUrl, so a path starting with "/" replaces any path in
        ' BaseUrl. Passing Nothing as post data makes Send issue a GET.
        Return Send(New Uri(New Uri(BaseUrl), Path).ToString(), Nothing)
    End Function

    ' Posts the last page's form: its fields as the page holds them, changed by Fields (name, value, name, value...).
    ' A name with value Nothing is left out (an unticked box); __EVENTTARGET/__EVENTARGUMENT go in Fields too.
    Public Function PostBack(ByVal ParamArray Fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        ' Inputs are read in page order into one dictionary, so a later input with the same name
        ' overwrites an earlier one.
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim strType As String = LCase(Attr(m.Value, "type"))
            ' Nameless inputs and button-like or file inputs are dropped. A clicked button or a
            ' file is passed in through Fields, or through PostFile.
            If Attr(m.Value, "name") Is Nothing OrElse strType = "submit" OrElse strType = "reset" OrElse strType = "image" OrElse strType = "button" OrElse strType = "file" Then Continue For
            ' An unticked checkbox or radio is not posted, so of a radio group only the checked
            ' member reaches the dictionary.
            If (strType = "checkbox" Or strType = "radio") And Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' A ticked checkbox without a value attribute posts "on", and any other input without
            ' one posts "", e.g. <input type="checkbox" name="a" checked> gives a=on.
            form(Attr(m.Value, "name")) = If(Attr(m.Value, "value"), If(strType = "checkbox", "on", ""))
        Next
        ' Singleline lets the lazy .*? span line breaks and stop at the first </select>. The first
        ' option marked selected wins, otherwise the list's first option does.
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "<option\b[^>]*\bselected\b[^>]*>", RegexOptions.IgnoreCase)
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If opt.Success And Attr(m.Groups(1).Value, "name") IsNot Nothing Then form(Attr(m.Groups(1).Value, "name")) = Attr(opt.Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The text between the tags is HTML-decoded, and its leading line breaks are removed,
            ' matching the text a browser submits.
            form(Attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(vbCr, vbLf))
        Next
        ' Fields is read in pairs, and an odd last element is ignored: ("a","1","b") sets only
        ' a=1. A Nothing value removes the name instead of setting it.
        For i As Integer = 0 To Fields.Length - 2 Step 2
            If Fields(i + 1) Is Nothing Then form.Remove(Fields(i)) Else form(Fields(i)) = Fields(i + 1)
        Next
        ' Only the page's first form is used. With no form or no action attribute, Attr gives
        ' Nothing and the post goes back to Url; a relative action resolves against Url.
        Dim action As String = Attr(Regex.Match(Html, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value, "action")
        ' Every name and value is percent-encoded with EscapeDataString, so spaces go as %20 and
        ' "$" in control names as %24.
        Dim data As String = String.Join("&", form.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        Return Send(New Uri(New Uri(Url), If(action, Url)).ToString(), data)
    End Function

    ' The value of the control whose name ends with Name (ASP.NET prefixes names of controls in containers).
    Public Function FieldName(ByVal Name As String) As String
        ' The whole name attribute ending in Name is returned, e.g. "btnSave" on a page with
        ' name="ctl00$Main$btnSave" gives "ctl00$Main$btnSave". It is "" when nothing matches.
        ' Only double-quoted names are searched.
        Return Regex.Match(Html, "name=""([^""]*" & Regex.Escape(Name) & ")""").Groups(1).Value
    End Function

    ''' <summary>
    ''' A PostData of Nothing sends a GET; anything else is sent as a UTF-8 urlencoded POST. The
    ''' timeout of 300000 ms is five minutes.
    ''' </summary>
    Private Function Send(ByVal Address As String, ByVal PostData As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(Address), HttpWebRequest)
        req.CookieContainer = Cookies
        req.Timeout = 300000
        If PostData IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Using s As IO.Stream = req.GetRequestStream()
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(PostData)
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        ' GetResponse throws a WebException for error statuses, so a failing page surfaces as an
        ' exception in the test. Redirects are followed, so Url is the address finally reached.
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), ms As New IO.MemoryStream
            resp.GetResponseStream().CopyTo(ms)
            Body = ms.ToArray()
            ContentType = resp.ContentType
            Url = resp.ResponseUri.ToString()
        End Using
        ' Body is decoded as UTF-8 whatever charset ContentType names. Binary downloads remain
        ' available in Body.
        Html = Text.Encoding.UTF8.GetString(Body)
        Return Html
    End Function

    Private Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        ' Only quoted values are found, in double or single quotes; an unquoted value gives
        ' Nothing. Exactly one of groups 2 and 3 takes part, so joining them yields the value. An
        ' empty quoted value gives "".
        Dim m As Match = Regex.Match(Tag, "\b" & Name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        ' Entities are decoded, so value="a&amp;b" returns "a&b".
        Return WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value)
    End Function
End Class

' Test helper: counts rows through modData, as the app reads them.
Public Module InProcess
    Public Function Count(ByVal SQL As String, ByVal ParamArray Params() As Object) As Integer
        ' SQL is the text after "SELECT COUNT(*) FROM", so callers pass a table or join with its
        ' WHERE clause. Params fill @p0, @p1 and so on, in the order the tests write them.
        Return NZInt(ExecSQLScalar("SELECT COUNT(*) FROM " & SQL, Params:=Params))
    End Function
End Module

' ---- Posting the last page's form as multipart/form-data with one file, as a browser does
' for a file upload control. Same fields as PostBack (inputs only; the pages it serves have no lists).
Partial Public Class Browser
    ''' <summary>
    ''' Fields here only overwrite, with no removal. A checkbox without a value attribute posts ""
    ''' rather than "on", and radios are not filtered by their checked state.
    ''' </summary>
    Public Function PostFile(ByVal FileField As String, ByVal FileName As String, ByVal Content As String, ByVal ParamArray Fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim strType As String = LCase(Attr(m.Value, "type"))
            If Attr(m.Value, "name") Is Nothing OrElse strType = "submit" OrElse strType = "file" OrElse strType = "button" Then Continue For
            If strType = "checkbox" And Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            form(Attr(m.Value, "name")) = If(Attr(m.Value, "value"), "")
        Next
        For i As Integer = 0 To Fields.Length - 2 Step 2
            form(Fields(i)) = Fields(i + 1)
        Next
        ' A GUID's 32 hex digits make the boundary unique for each call, so it will not occur in
        ' field values or file content.
        Dim strBound As String = "----iProjectTest" & Guid.NewGuid().ToString("N")
        Dim sb As New Text.StringBuilder
        For Each kv In form
            ' Each part is a boundary line, a disposition, a blank line, then the value. Names and
            ' values are written as they are, with no escaping.
            sb.Append("--" & strBound & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        ' The file part comes last and is always declared text/plain. The closing boundary ends
        ' with "--".
        sb.Append("--" & strBound & vbCrLf & "Content-Disposition: form-data; name=""" & FileField & """; filename=""" & FileName & """" & vbCrLf &
                  "Content-Type: text/plain" & vbCrLf & vbCrLf & Content & vbCrLf & "--" & strBound & "--" & vbCrLf)
        Dim action As String = Attr(Regex.Match(Html, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value, "action")
        ' The form is chosen and resolved as in PostBack. This request sets no timeout, and
        ' ContentType keeps the value from the previous response.
        Dim req As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(Url), If(action, Url))), HttpWebRequest)
        req.CookieContainer = Cookies
        req.Method = "POST"
        req.ContentType = "multipart/form-data; boundary=" & strBound
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(sb.ToString())
        Using s As IO.Stream = req.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), ms As New IO.MemoryStream
            resp.GetResponseStream().CopyTo(ms)
            Body = ms.ToArray()
            Url = resp.ResponseUri.ToString()
        End Using
        Html = Text.Encoding.UTF8.GetString(Body)
        Return Html
    End Function
End Class
