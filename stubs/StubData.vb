' Stand-in helper, compiled into each stand-in library of stubs/ that reads or writes the database
' (linked by <Compile Include="..\StubData.vb" />). The sibling modules of the product family run their
' SQL through their own data layer; this is the small part of it they need: the app's connection
' string (web.config connectionStrings "ConnStr") and plain SQL calls through System.Data.SqlClient, whose
' values go in as the parameters @p0, @p1... in order (Nothing is NULL).
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Friend Module StubData

    Friend Function StubConnStr() As String
        Return ConfigurationManager.ConnectionStrings("ConnStr").ConnectionString
    End Function

    Friend Function StubQuote(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        Return "N'" & CStr(Value).Replace("'", "''") & "'"
    End Function

    Friend Function StubStr(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function

    Friend Function StubTable(ByVal SQL As String, ByVal ParamArray Params() As Object) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(SQL, StubConnStr())
            StubParams(da.SelectCommand, Params)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Function StubScalar(ByVal SQL As String, ByVal ParamArray Params() As Object) As Object
        Using cn As New SqlConnection(StubConnStr()), cmd As New SqlCommand(SQL, cn)
            StubParams(cmd, Params)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The signed-in login of the request, as the IGWebAppSecure stand-in sets it (Session("LoginID"), else the
    ' `LoginID` cookie); 0 = not signed in.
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
        If CInt(StubScalar("SELECT COUNT(*) FROM tblSecLogins WHERE LoginID=@p0", LoginID)) = 0 Then Return 0
        Return LoginID
    End Function

    Friend Function StubExec(ByVal SQL As String, ByVal ParamArray Params() As Object) As Integer
        Using cn As New SqlConnection(StubConnStr()), cmd As New SqlCommand(SQL, cn)
            StubParams(cmd, Params)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Sub StubParams(ByVal cmd As SqlCommand, ByVal Params() As Object)
        For i As Integer = 0 To Params.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(Params(i), DBNull.Value))
        Next
    End Sub

End Module
