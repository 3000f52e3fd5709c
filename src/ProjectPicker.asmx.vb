Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

''' <summary>
''' Summary description for ProjectPicker
''' </summary>
<System.Web.Script.Services.ScriptService()> _
<System.Web.Services.WebService(Namespace:="http://zenmeria.com.sg/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class ProjectPicker
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Number of items sent per combo request, which also limits how far GetComboData reads past
    ''' the client's current item count.
    ''' </summary>
    Public Shared ItemsPerRequest As Integer = 20
    ''' <summary>
    ''' Upper limit on the rows the search query returns, applied through TOP.
    ''' </summary>
    Public Shared MaxItemsFound As Integer = 100

    <WebMethod(EnableSession:=True)> _
    Public Function GetDescription(ID As String) As String
        Return sub_GetDescription(ID)
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetCurActiveProjects(context As _RadComboBoxContext) As Object
        Return GetComboData(context, False, True, False)
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetCurActiveSales(context As _RadComboBoxContext) As Object
        Return GetComboData(context, True, False, False)
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetCurActiveSalesProjects(context As _RadComboBoxContext) As Object
        Return GetComboData(context, True, True, False)
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetAllSalesProjects(context As _RadComboBoxContext) As Object
        Return GetComboData(context, True, True, True)
    End Function

    ''' <summary>
    ''' Looks up the search text for one project ID, quoted as a Unicode string, and returns an
    ''' empty string when NZStr gets no value.
    ''' </summary>
    Public Shared Function sub_GetDescription(ID As String) As String
        Return modData.NZStr(modData.ExecSQLScalar("SELECT SearchText FROM tblPJTProjectsSearch1 WHERE ProjectID=" & modData.SQLQuotes(ID, modData.DBType.DBStringN), 240, False, ""), "")
    End Function

    ' Our service uses this method to get the numberOfItems additional items that match the Text criteria
    Private Shared Function GetComboData(ByRef context As _RadComboBoxContext, Sales As Boolean, Projects As Boolean, AllData As Boolean) As IEnumerable
        ' The full match set is queried again on every request, and paging happens in memory.
        Dim dt As DataTable = GetData(context.Text, Sales, Projects, AllData)
        Dim itemOffset As Integer = context.NumberOfItems
        ' For example, with 20 items already loaded and 45 matching rows, items 20 to 39 are
        ' returned; the next call returns 40 to 44.
        Dim endOffset As Integer = Math.Min(itemOffset + ItemsPerRequest, dt.Rows.Count)
        Dim items As New List(Of _ListItemData)(endOffset - itemOffset)

        For i As Integer = itemOffset To endOffset - 1
            Dim itemData As New _ListItemData()

            itemData.Text = dt.Rows(i)("SearchText").ToString()
            itemData.Value = dt.Rows(i)("ProjectID").ToString()

            items.Add(itemData)
        Next

        Return items
    End Function

    Private Shared Function GetData(text As String, Sales As Boolean, Projects As Boolean, AllData As Boolean) As DataTable
        Dim dsProjects As DataTable = Nothing
        Dim SQL As String
        Dim strWhere As String = ""
        Dim strWhere2 As String = ""
        Dim Words() As String
        Dim n As Integer

        ' Each non-empty space-separated word becomes its own LIKE condition joined with AND, so a
        ' row must contain every word in any order. For "abc  def", the double space produces an
        ' empty word, which is skipped.
        Words = Split(text, " ")
        For n = LBound(Words) To UBound(Words)
            If Len(Trim(Words(n))) > 0 Then
                strWhere = IIf(Len(strWhere) > 0, strWhere & " AND ", "") & _
                           "SearchText LIKE " & SQLQuotes("%" & Trim(Words(n)) & "%", DBType.DBStringN)
            End If
        Next

        If Len(strWhere) > 0 Then

            ' With the Sales flag alone the filter keeps StatusIndex below 0, with Projects alone
            ' it keeps 0 to 99, and with both it keeps anything up to 99. AllData skips this
            ' filter.
            If Not AllData Then
                If Sales And Not Projects Then
                    strWhere2 = strWhere2 & " AND StatusIndex<0"
                ElseIf Projects And Not Sales Then
                    strWhere2 = strWhere2 & " AND StatusIndex>=0 AND StatusIndex<=99"
                ElseIf Sales And Projects Then
                    strWhere2 = strWhere2 & " AND StatusIndex<=99"
                End If
            End If

            SQL = "SELECT TOP " & MaxItemsFound & " ProjectID, SearchText " & _
                "FROM tblPJTProjectsSearch1 " & _
                "WHERE " & strWhere & strWhere2 & _
                " ORDER BY SearchText"
        Else
            ' A blank search still runs a query, one that matches only a ProjectID equal to an
            ' empty string.
            SQL = "SELECT TOP 1 ProjectID, SearchText FROM tblPJTProjectsSearch1 WHERE ProjectID=''"
        End If

        dsProjects = Nothing
        ' ExecSQLDR fills dsProjects, which becomes the result.
        ExecSQLDR(SQL, dsProjects, 240, False, "")

        Return dsProjects

    End Function

End Class

' Define our custom objects to be populated and serialized as ItemData 
' By default the combo will use the properties of our object which implement 
' It is possible to use custom serialization (serializing to string), but usually that provide unwanted complexity

Public Class _ListItemData
    Public Text As String
    Public Value As String
End Class

''' <summary>
''' Sent by the combo with the typed text and the number of items it already holds; GetComboData
''' uses that number as its starting row.
''' </summary>
Public Class _RadComboBoxContext
    Public Text As String
    Public NumberOfItems As Integer
End Class
