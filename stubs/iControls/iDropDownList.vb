' Stand-in for the iControls library of the product family: iDropDownList, a DropDownList whose items come
' from an SQL query (SQLString, run on ConnectionString by Populate).
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Namespace iControls

    Public Class iDropDownList
        Inherits DropDownList

        ' Plain properties (not view state): the page sets them before every Populate, or markup sets them.
        ' The connection string must not travel to the browser in the view state.
        Public Property ConnectionString As String = ""
        Public Property SQLString As String = ""

        ' Clears the items and refills them from SQLString. One column: value = text = that column.
        ' Two or more: value = first column, text = second, unless DataValueField/DataTextField name columns.
        ' AddBlank puts (BlankText, BlankValue) first.
        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            Dim dt As New DataTable
            Dim cs As String = ConnectionString
            If Len(cs) = 0 Then cs = StubConnStr()

            Items.Clear()
            If Len(Trim(SQLString)) > 0 Then
                Using da As New SqlDataAdapter(SQLString, cs)
                    da.Fill(dt)
                End Using
            End If

            If dt.Columns.Count > 0 Then
                Dim vCol As Integer = 0
                Dim tCol As Integer = IIf(dt.Columns.Count > 1, 1, 0)
                If Len(DataValueField) > 0 Then vCol = dt.Columns(DataValueField).Ordinal
                If Len(DataTextField) > 0 Then tCol = dt.Columns(DataTextField).Ordinal
                For Each r As DataRow In dt.Rows
                    Items.Add(New ListItem(CellText(r(tCol)), CellText(r(vCol))))
                Next
            End If

            If AddBlank Then Items.Insert(0, New ListItem(BlankText & "", BlankValue & ""))
        End Sub

        Private Shared Function CellText(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function

    End Class

End Namespace
