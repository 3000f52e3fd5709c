' Stand-in helper, compiled into each stand-in library of stubs/ that reads or writes the database
' (linked by <Compile Include="..\StubData.vb" />). The sibling modules of the product family run their
' SQL through their own data layer; this is the small part of it they need: the app's connection
' string (web.config connectionStrings "ConnStr") and plain SQL calls through System.Data.SqlClient.
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Friend Module StubData

    Friend Function StubConnStr() As String
        Return ConfigurationManager.ConnectionStrings("ConnStr").ConnectionString
    End Function

    Friend Function StubQuote(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        Return "N'" & CStr(Value).Replace("'", "''") & "'"
    End Function

    Friend Function StubTable(ByVal SQL As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(SQL, StubConnStr())
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Function StubScalar(ByVal SQL As String) As Object
        Using cn As New SqlConnection(StubConnStr()), cmd As New SqlCommand(SQL, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Friend Function StubExec(ByVal SQL As String) As Integer
        Using cn As New SqlConnection(StubConnStr()), cmd As New SqlCommand(SQL, cn)
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

End Module
