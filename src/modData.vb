Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

' The project's data module: the connection to the database (web.config connectionStrings "ConnStr")
' and the SQL helpers every page calls. The first commit's SQL inlines its values through SQLQuotes; new SQL
' passes them in Params, as the parameters @p0, @p1... in order.
Public Module modData

    Public Enum DBType
        DBString
        DBStringN
        DBNumeric
        DBDate
        DBDateTime
    End Enum

    Public ReadOnly Property ConnStr() As String
        Get
            Return ConfigurationManager.ConnectionStrings("ConnStr").ConnectionString
        End Get
    End Property

    '##Function SQLQuotes: the SQL literal of a value. Strings keep '' when empty; empty numbers and dates are NULL.
    Public Function SQLQuotes(ByVal Value As Object, Optional ByVal Type As DBType = DBType.DBStringN) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"

        Select Case Type
            Case DBType.DBNumeric
                If Not IsNumeric(Value) Then Return "NULL"
                Return CDec(Value).ToString(Globalization.CultureInfo.InvariantCulture)
            Case DBType.DBDate, DBType.DBDateTime
                If Not IsDate(Value) Then Return "NULL"
                Return "'" & Format(CDate(Value), IIf(Type = DBType.DBDate, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss")) & "'"
            Case DBType.DBString
                Return "'" & Replace(CStr(Value), "'", "''") & "'"
            Case Else
                Return "N'" & Replace(CStr(Value), "'", "''") & "'"
        End Select
    End Function

    '##Function ExecSQLScalar: the first column of the first row; Nothing when there is no row, DBNull for NULL
    Public Function ExecSQLScalar(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal UseCache As Boolean = False, Optional ByRef strError As String = "", Optional ByVal Params As Object() = Nothing) As Object
        Try
            Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
                cmd.CommandTimeout = Timeout
                AddParams(cmd, Params)
                cn.Open()
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            strError &= "SQL Err: " & ex.Message
            iProject.FileLog2("modData->ExecSQLScalar->" & ex.Message & "->" & SQL, 0)
            Return Nothing
        End Try
    End Function

    '##Function ExecSQLNonQuery: rows affected; -1 when no INSERT, UPDATE or DELETE ran; 0 on error
    Public Function ExecSQLNonQuery(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal UseCache As Boolean = False, Optional ByRef strError As String = "", Optional ByVal Params As Object() = Nothing) As Integer
        Try
            Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
                cmd.CommandTimeout = Timeout
                AddParams(cmd, Params)
                cn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            strError &= "SQL Err: " & ex.Message
            iProject.FileLog2("modData->ExecSQLNonQuery->" & ex.Message & "->" & SQL, 0)
            Return 0
        End Try
    End Function

    '##Function ExecSQLDR: fills dt (always created) from the first result set and returns its row count
    Public Function ExecSQLDR(ByVal SQL As String, ByRef dt As DataTable, Optional ByVal Timeout As Integer = 240, Optional ByVal UseCache As Boolean = False, Optional ByRef strError As String = "", Optional ByVal Params As Object() = Nothing) As Integer
        dt = New DataTable
        FillSQL(SQL, dt, Timeout, strError, Params)
        Return dt.Rows.Count
    End Function

    '##Function ExecSQLDR: fills one table of ds per result set and returns the row count of the first
    Public Function ExecSQLDR(ByVal SQL As String, ByRef ds As DataSet, Optional ByVal Timeout As Integer = 240, Optional ByVal UseCache As Boolean = False, Optional ByRef strError As String = "", Optional ByVal Params As Object() = Nothing) As Integer
        ds = New DataSet
        FillSQL(SQL, ds, Timeout, strError, Params)
        Return IIf(ds.Tables.Count > 0, ds.Tables(0).Rows.Count, 0)
    End Function

    ' Fills a DataTable or a DataSet (late bound to the adapter's Fill of that type).
    Private Sub FillSQL(ByVal SQL As String, ByVal Target As Object, ByVal Timeout As Integer, ByRef strError As String, ByVal Params As Object())
        Try
            Using da As New SqlDataAdapter(SQL, ConnStr)
                da.SelectCommand.CommandTimeout = Timeout
                AddParams(da.SelectCommand, Params)
                da.Fill(Target)
            End Using
        Catch ex As Exception
            strError &= "SQL Err: " & ex.Message
            iProject.FileLog2("modData->ExecSQLDR->" & ex.Message & "->" & SQL, 0)
        End Try
    End Sub

    ' Params as @p0, @p1... in order; Nothing is NULL.
    Private Sub AddParams(ByVal cmd As SqlCommand, ByVal Params As Object())
        If Params Is Nothing Then Exit Sub
        For i As Integer = 0 To Params.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, IIf(Params(i) Is Nothing, DBNull.Value, Params(i)))
        Next
    End Sub

    Public Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return CStr(Value)
    End Function

    Public Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return DefaultValue
        Return CInt(Value)
    End Function

    ' Text such as "$1,234.50" is read as currency.
    Public Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        Dim d As Decimal
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        If Not TypeOf Value Is String Then Return IIf(IsNumeric(Value), CDec(Value), DefaultValue)
        If Decimal.TryParse(CStr(Value), Globalization.NumberStyles.Currency, Globalization.CultureInfo.GetCultureInfo("en-US"), d) Then Return d
        Return DefaultValue
    End Function

    Public Function NZDbl(ByVal Value As Object, Optional ByVal DefaultValue As Double = 0) As Double
        Return CDbl(NZDec(Value, DefaultValue))
    End Function

    ' Lookup text "1", "True" or "Yes" is True.
    Public Function NZBool(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Len(Trim(CStr(Value))) = 0 Then Return DefaultValue
        If IsNumeric(Value) Then Return CDec(Value) <> 0
        Return InStr(",TRUE,YES,Y,", "," & UCase(Trim(CStr(Value))) & ",") > 0
    End Function

    '##Sub AddUpdField: appends "Field=literal" to an UPDATE SET list. EmptyAsNull writes NULL for ""; GETDATE() stays SQL.
    Public Sub AddUpdField(ByRef SQLSet As String, ByVal Value As Object, ByVal FieldName As String, ByVal Type As DBType, Optional ByVal EmptyAsNull As Boolean = False)
        Dim strValue As String

        If (Type = DBType.DBDate Or Type = DBType.DBDateTime) And UCase(NZStr(Value)) = "GETDATE()" Then
            strValue = "GETDATE()"
        ElseIf EmptyAsNull And Len(NZStr(Value)) = 0 Then
            strValue = "NULL"
        Else
            strValue = SQLQuotes(Value, Type)
        End If

        SQLSet &= IIf(Len(SQLSet) > 0, ", ", "") & FieldName & "=" & strValue
    End Sub

    '##Sub AssignDDL: as iProject.AssignDDLValue; ClearSelection first clears the list's selection
    Public Sub AssignDDL(ByVal Value As Object, ByVal DDL As ListControl, ByVal AddIfNotPresent As Boolean, ByVal Text As String, ByVal Index As Integer, ByVal ClearSelection As Boolean)
        If ClearSelection Then DDL.ClearSelection()
        iProject.AssignDDLValue(Value, DDL, AddIfNotPresent, Text, Index)
    End Sub

    '##Function GetNextNo: the value of Expr over Table (WhereClause holds its WHERE) plus one
    Public Function GetNextNo(ByVal Expr As String, ByVal Table As String, ByVal WhereClause As String, Optional ByVal Timeout As Integer = 240) As Integer
        Return NZInt(ExecSQLScalar("SELECT " & Expr & " FROM " & Table & " " & WhereClause, Timeout), 0) + 1
    End Function

    '##Function CheckSanitizeSelectSQL: the SQL text from configuration, or "" when it could chain another statement
    Public Function CheckSanitizeSelectSQL(ByVal SQL As String) As String
        Dim strOutside As String = System.Text.RegularExpressions.Regex.Replace(SQL, "'[^']*'", "''")
        If strOutside.Contains(";") Or strOutside.Contains("--") Or strOutside.Contains("/*") Then Return ""
        Return SQL
    End Function

    '##Function MakeFieldNameSafe: keeps only the characters of a (qualified) column name
    Public Function MakeFieldNameSafe(ByVal FieldName As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(NZStr(FieldName), "[^\w\.\[\]]", "")
    End Function

End Module
