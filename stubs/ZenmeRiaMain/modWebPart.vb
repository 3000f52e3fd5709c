' Stand-in for the ZenmeRiaMain library of the product family: the JSON web-part helpers that the
' iProject handler JSON.ashx calls. PreprocessWebPart checks the sign-in and parses the request into
' a late-bindable object (ExpandoObject); SendJSON/SendJSON_Dynamic answer {"code":n,"msg":"...",
' "data":{...}} (JavaScriptSerializer); SendXLSX answers a DataTable as an .xlsx file (ClosedXML).
Imports System.Data
Imports System.Dynamic
Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization
Imports ClosedXML.Excel

Namespace ZenmeRiaMain

    ''' <summary>The "code" of a JSON answer.</summary>
    Public Enum ResultCodes
        Success = 0
        ErrorGeneric = 1
        ErrSystemError = 2
        ErrGetProjectList = 3
    End Enum

    ''' <summary>A DataTable as JSON: {"columns":["Col",...],"rows":[[v,...],...]}, column names as
    ''' spelled in the table, DBNull as null, dates as "yyyy-MM-dd HH:mm:ss".</summary>
    Public Class JSONRetTbl
        Private ReadOnly _columns As New List(Of String)
        Private ReadOnly _rows As New List(Of Object())

        ''' <param name="Flag">Not used by the stand-in.</param>
        Public Sub New(ByVal dt As DataTable, Optional ByVal Flag As Boolean = False)
            If dt Is Nothing Then Exit Sub
            For Each dc As DataColumn In dt.Columns
                _columns.Add(dc.ColumnName)
            Next
            For Each dr As DataRow In dt.Rows
                Dim vals(dt.Columns.Count - 1) As Object
                For i As Integer = 0 To dt.Columns.Count - 1
                    Dim v As Object = dr(i)
                    If IsDBNull(v) Then
                        v = Nothing
                    ElseIf TypeOf v Is Date Then
                        v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
                    End If
                    vals(i) = v
                Next
                _rows.Add(vals)
            Next
        End Sub

        Public ReadOnly Property columns() As List(Of String)
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property rows() As List(Of Object())
            Get
                Return _rows
            End Get
        End Property
    End Class

    Public Module modWebPart

        ''' <summary>Returns False, having answered an error JSON, when no login is signed in or the request
        ''' can't be read. Otherwise fills ReqParam with the request: the JSON body (an object) or, for
        ''' other requests, the query-string and form values (a value that is a JSON object is parsed),
        ''' as an ExpandoObject (nested objects too), so that ReqParam.Name binds late.</summary>
        Public Function PreprocessWebPart(ByVal context As HttpContext, ByRef ReqParam As Object) As Boolean
            Try
                If StubLoginID() <= 0 Then
                    SendJSON(ResultCodes.ErrorGeneric, "You are not signed in. Please sign in again.")
                    Return False
                End If
                Dim Req As HttpRequest = context.Request
                Dim js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
                Dim sBody As String = ""
                If InStr(Req.ContentType, "form", CompareMethod.Text) = 0 AndAlso Req.ContentLength > 0 Then
                    Dim sr As New StreamReader(Req.InputStream)
                    sBody = sr.ReadToEnd().Trim()
                    Req.InputStream.Position = 0
                End If
                If sBody.StartsWith("{") Then
                    ReqParam = ToExpando(js.DeserializeObject(sBody))
                Else
                    Dim exp As IDictionary(Of String, Object) = New ExpandoObject
                    For Each col As Specialized.NameValueCollection In New Specialized.NameValueCollection() {Req.QueryString, Req.Form}
                        For Each sKey As String In col.AllKeys
                            If sKey Is Nothing Then Continue For
                            Dim sVal As String = col(sKey)
                            If sVal IsNot Nothing AndAlso sVal.Trim().StartsWith("{") Then
                                exp(sKey) = ToExpando(js.DeserializeObject(sVal))
                            Else
                                exp(sKey) = sVal
                            End If
                        Next
                    Next
                    ReqParam = exp
                End If
                Return True
            Catch ex As Exception
                SendJSON(ResultCodes.ErrorGeneric, "The request could not be read: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>The member Name of Obj (a dictionary/ExpandoObject key, else a public property; the
        ''' exact name first, then ignoring case); Nothing when missing.</summary>
        Public Function GetProperty(ByVal Obj As Object, ByVal Name As String) As Object
            Dim Value As Object = Nothing
            FindProperty(Obj, Name, Value)
            Return Value
        End Function

        ''' <summary>True when Obj has the member Name (see GetProperty).</summary>
        Public Function HasProperty(ByVal Obj As Object, ByVal Name As String) As Boolean
            Return FindProperty(Obj, Name, Nothing)
        End Function

        ''' <summary>Answers {"code":Code,"msg":Msg}.</summary>
        Public Sub SendJSON(ByVal Code As ResultCodes, ByVal Msg As String)
            Dim d As New Dictionary(Of String, Object)
            d("code") = CInt(Code)
            d("msg") = Msg
            WriteJSON(d)
        End Sub

        ''' <summary>Answers {"code":Code,"msg":Msg,"data":Data}; Data is usually an ExpandoObject whose
        ''' members hold JSONRetTbl, lists, dictionaries and plain values.</summary>
        Public Sub SendJSON_Dynamic(ByVal Code As ResultCodes, ByVal Msg As String, ByVal Data As Object)
            Dim d As New Dictionary(Of String, Object)
            d("code") = CInt(Code)
            d("msg") = Msg
            d("data") = ToSerializable(Data)
            WriteJSON(d)
        End Sub

        ''' <summary>Answers the table as an .xlsx attachment named FileName (one sheet, a header row).</summary>
        Public Sub SendXLSX(ByVal dt As DataTable, ByVal FileName As String)
            Dim bytes() As Byte
            Using wb As New XLWorkbook
                wb.Worksheets.Add(dt, "Export")
                Using ms As New MemoryStream
                    wb.SaveAs(ms)
                    bytes = ms.ToArray()
                End Using
            End Using
            Dim Response As HttpResponse = HttpContext.Current.Response
            Response.Clear()
            Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Response.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(FileName, """", "") & """")
            Response.BinaryWrite(bytes)
        End Sub

        Private Sub WriteJSON(ByVal Value As Object)
            Dim js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
            Dim Response As HttpResponse = HttpContext.Current.Response
            Response.Clear()
            Response.ContentType = "application/json"
            Response.ContentEncoding = Text.Encoding.UTF8
            Response.Write(js.Serialize(Value))
        End Sub

        Private Function FindProperty(ByVal Obj As Object, ByVal Name As String, ByRef Value As Object) As Boolean
            If Obj Is Nothing OrElse Name Is Nothing Then Return False
            Dim d As IDictionary(Of String, Object) = TryCast(Obj, IDictionary(Of String, Object))
            If d IsNot Nothing Then
                If d.TryGetValue(Name, Value) Then Return True
                For Each kv As KeyValuePair(Of String, Object) In d
                    If String.Equals(kv.Key, Name, StringComparison.OrdinalIgnoreCase) Then
                        Value = kv.Value
                        Return True
                    End If
                Next
                Return False
            End If
            Dim p As Reflection.PropertyInfo = Obj.GetType().GetProperty(Name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If p Is Nothing OrElse p.GetIndexParameters().Length > 0 Then Return False
            Value = p.GetValue(Obj, Nothing)
            Return True
        End Function

        ' JSON objects (dictionaries from JavaScriptSerializer) become ExpandoObjects, at any depth.
        Private Function ToExpando(ByVal Value As Object) As Object
            Dim d As IDictionary(Of String, Object) = TryCast(Value, IDictionary(Of String, Object))
            If d IsNot Nothing Then
                Dim exp As IDictionary(Of String, Object) = New ExpandoObject
                For Each kv As KeyValuePair(Of String, Object) In d
                    exp(kv.Key) = ToExpando(kv.Value)
                Next
                Return exp
            End If
            Dim arr As Object() = TryCast(Value, Object())
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Length - 1
                    arr(i) = ToExpando(arr(i))
                Next
            End If
            Return Value
        End Function

        ' ExpandoObjects become plain dictionaries, at any depth, so that any serializer writes them as objects.
        Private Function ToSerializable(ByVal Value As Object) As Object
            If TypeOf Value Is ExpandoObject Then
                Dim d As New Dictionary(Of String, Object)
                For Each kv As KeyValuePair(Of String, Object) In CType(Value, IDictionary(Of String, Object))
                    d(kv.Key) = ToSerializable(kv.Value)
                Next
                Return d
            End If
            Return Value
        End Function

    End Module

End Namespace
