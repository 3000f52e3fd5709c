' Stand-in helper of the ZenmeRiaMain library: the signed-in login of the request, as the
' IGWebAppSecure stand-in sets it (Session("LoginID"), else the `LoginID` cookie); 0 = not signed in.
Imports System.Web

Friend Module StubLogin

    Friend Function StubLoginID() As Integer
        Dim ctx As HttpContext = HttpContext.Current
        Dim v As Object = Nothing
        Dim LoginID As Integer
        If ctx Is Nothing Then Return 0
        If ctx.Session IsNot Nothing Then v = ctx.Session("LoginID")
        If v Is Nothing OrElse Val(v) = 0 Then
            If ctx.Request.Cookies("LoginID") Is Nothing Then Return 0
            v = ctx.Request.Cookies("LoginID").Value
        End If
        If Not Integer.TryParse(CStr(v), LoginID) OrElse LoginID <= 0 Then Return 0
        If CInt(StubScalar("SELECT COUNT(*) FROM tblSecLogins WHERE LoginID=" & LoginID)) = 0 Then Return 0
        Return LoginID
    End Function

End Module
