' Stand-in for FarPoint Spread for ASP.NET (FarPoint.Web.Spread): the sheet model (SheetView with its cells,
' column header and columns, and the Sheets collection). Cell values are kept in the owning FpSpread's ViewState.
Imports System.Globalization

Namespace FarPoint.Web.Spread

    Public Class SheetView
        ' Cell values and column-header texts keyed by (row << 20) + column.
        Friend ReadOnly Values As New Dictionary(Of Long, Object)
        Friend ReadOnly HeaderValues As New Dictionary(Of Long, Object)
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Integer)
        Friend ReadOnly LockedColumns As New HashSet(Of Integer)
        Private _dataSource As Object

        Public Property RowCount As Integer
        Public Property ColumnCount As Integer
        Public Property DefaultRowHeight As Integer = 22

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(Values)
            End Get
        End Property

        Public ReadOnly Property ColumnHeader As ColumnHeader
            Get
                Return New ColumnHeader(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property

        ' Setting a DataTable, DataView or DataSet (first table) copies it into the sheet at once: one column
        ' per data column (header = column name), one row per data row; DBNull becomes Nothing.
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                If value Is Nothing Then Exit Property
                Dim view As DataView
                If TypeOf value Is DataSet Then
                    view = DirectCast(value, DataSet).Tables(0).DefaultView
                ElseIf TypeOf value Is DataTable Then
                    view = DirectCast(value, DataTable).DefaultView
                Else
                    view = DirectCast(value, DataView)
                End If
                Values.Clear()
                HeaderValues.Clear()
                ColumnCount = view.Table.Columns.Count
                RowCount = view.Count
                For c As Integer = 0 To ColumnCount - 1
                    HeaderValues(Key(0, c)) = view.Table.Columns(c).ColumnName
                Next
                For r As Integer = 0 To RowCount - 1
                    For c As Integer = 0 To ColumnCount - 1
                        Dim v As Object = view(r)(c)
                        If Not IsDBNull(v) Then Values(Key(r, c)) = v
                    Next
                Next
            End Set
        End Property

        Friend Shared Function Key(row As Integer, column As Integer) As Long
            Return (CLng(row) << 20) + column
        End Function

        ' The text a value shows as: "" for Nothing/DBNull, dates as "d MMM yyyy" (plus " HH:mm" when the time
        ' is not midnight), anything else as CStr would give it.
        Friend Shared Function FormatValue(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("d MMM yyyy", CultureInfo.InvariantCulture)
                Return d.ToString("d MMM yyyy HH:mm", CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(v)
        End Function

        ' ViewState form: ArrayList {RowCount, ColumnCount, DefaultRowHeight, values, headers, widths, locked},
        ' values/headers as flat (row, column, value) lists, widths as (column, width), locked as columns.
        Friend Function SaveState() As Object
            Dim vals As New ArrayList, heads As New ArrayList, widths As New ArrayList, locked As New ArrayList
            For Each kv As KeyValuePair(Of Long, Object) In Values
                If kv.Value IsNot Nothing Then vals.Add(CInt(kv.Key >> 20)) : vals.Add(CInt(kv.Key And &HFFFFF)) : vals.Add(kv.Value)
            Next
            For Each kv As KeyValuePair(Of Long, Object) In HeaderValues
                If kv.Value IsNot Nothing Then heads.Add(CInt(kv.Key >> 20)) : heads.Add(CInt(kv.Key And &HFFFFF)) : heads.Add(kv.Value)
            Next
            For Each kv As KeyValuePair(Of Integer, Integer) In ColumnWidths
                widths.Add(kv.Key) : widths.Add(kv.Value)
            Next
            For Each c As Integer In LockedColumns
                locked.Add(c)
            Next
            Return New ArrayList From {RowCount, ColumnCount, DefaultRowHeight, vals, heads, widths, locked}
        End Function

        Friend Shared Function LoadState(state As Object) As SheetView
            Dim a As ArrayList = DirectCast(state, ArrayList)
            Dim sheet As New SheetView
            sheet.RowCount = CInt(a(0))
            sheet.ColumnCount = CInt(a(1))
            sheet.DefaultRowHeight = CInt(a(2))
            Dim vals As ArrayList = DirectCast(a(3), ArrayList), heads As ArrayList = DirectCast(a(4), ArrayList)
            For i As Integer = 0 To vals.Count - 1 Step 3
                sheet.Values(Key(CInt(vals(i)), CInt(vals(i + 1)))) = vals(i + 2)
            Next
            For i As Integer = 0 To heads.Count - 1 Step 3
                sheet.HeaderValues(Key(CInt(heads(i)), CInt(heads(i + 1)))) = heads(i + 2)
            Next
            Dim widths As ArrayList = DirectCast(a(5), ArrayList)
            For i As Integer = 0 To widths.Count - 1 Step 2
                sheet.ColumnWidths(CInt(widths(i))) = CInt(widths(i + 1))
            Next
            For Each c As Object In DirectCast(a(6), ArrayList)
                sheet.LockedColumns.Add(CInt(c))
            Next
            Return sheet
        End Function
    End Class

    ' Cells(row, column) of a sheet or of its column header.
    Public Class Cells
        Private ReadOnly _store As Dictionary(Of Long, Object)

        Friend Sub New(store As Dictionary(Of Long, Object))
            _store = store
        End Sub

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return New Cell(_store, row, column)
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly _store As Dictionary(Of Long, Object)
        Private ReadOnly _key As Long

        Friend Sub New(store As Dictionary(Of Long, Object), row As Integer, column As Integer)
            _store = store
            _key = SheetView.Key(row, column)
        End Sub

        ' Nothing for a cell never set.
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                _store.TryGetValue(_key, v)
                Return v
            End Get
            Set(value As Object)
                If value Is Nothing OrElse IsDBNull(value) Then
                    _store.Remove(_key)
                Else
                    _store(_key) = value
                End If
            End Set
        End Property

        ' The value as shown in the grid; setting it stores the string as the value.
        Public Property Text As String
            Get
                Return SheetView.FormatValue(Value)
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property
    End Class

    ' One header row: ColumnHeader.Cells(0, column).Text is the column's caption.
    Public Class ColumnHeader
        Private ReadOnly _sheet As SheetView

        Friend Sub New(sheet As SheetView)
            _sheet = sheet
        End Sub

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(_sheet.HeaderValues)
            End Get
        End Property
    End Class

    Public Class Columns
        Private ReadOnly _sheet As SheetView

        Friend Sub New(sheet As SheetView)
            _sheet = sheet
        End Sub

        Default Public ReadOnly Property Item(column As Integer) As Column
            Get
                Return New Column(_sheet, column)
            End Get
        End Property
    End Class

    Public Class Column
        Private ReadOnly _sheet As SheetView
        Private ReadOnly _index As Integer

        Friend Sub New(sheet As SheetView, index As Integer)
            _sheet = sheet
            _index = index
        End Sub

        ' The column's header text (same as ColumnHeader.Cells(0, column).Text).
        Public Property Label As String
            Get
                Return _sheet.ColumnHeader.Cells(0, _index).Text
            End Get
            Set(value As String)
                _sheet.ColumnHeader.Cells(0, _index).Text = value
            End Set
        End Property

        ' Width in pixels; 0 = not set.
        Public Property Width As Integer
            Get
                Dim w As Integer = 0
                _sheet.ColumnWidths.TryGetValue(_index, w)
                Return w
            End Get
            Set(value As Integer)
                _sheet.ColumnWidths(_index) = value
            End Set
        End Property

        ' A locked column is shown read-only and never reported as edited.
        Public Property Locked As Boolean
            Get
                Return _sheet.LockedColumns.Contains(_index)
            End Get
            Set(value As Boolean)
                If value Then _sheet.LockedColumns.Add(_index) Else _sheet.LockedColumns.Remove(_index)
            End Set
        End Property
    End Class

    Public Class SheetViewCollection
        Private ReadOnly _list As New List(Of SheetView)

        Default Public ReadOnly Property Item(index As Integer) As SheetView
            Get
                Return _list(index)
            End Get
        End Property

        ' Setting Count adds empty sheets or removes sheets from the end.
        Public Property Count As Integer
            Get
                Return _list.Count
            End Get
            Set(value As Integer)
                While _list.Count < value
                    _list.Add(New SheetView)
                End While
                If _list.Count > value Then _list.RemoveRange(value, _list.Count - value)
            End Set
        End Property

        Public Sub Add(sheet As SheetView)
            _list.Add(sheet)
        End Sub

        Public Sub Clear()
            _list.Clear()
        End Sub
    End Class

End Namespace
