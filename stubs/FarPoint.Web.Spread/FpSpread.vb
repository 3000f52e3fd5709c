' Stand-in for FarPoint Spread for ASP.NET (FarPoint.Web.Spread): FpSpread renders its active sheet as an HTML
' table of text inputs with a command bar; on the Update command it raises UpdateCommand once per edited row.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace FarPoint.Web.Spread

    ' Member order follows the product's documentation (ImageButton, LinkButton, PushButton).
    Public Enum ButtonType
        ImageButton = 0
        LinkButton = 1
        PushButton = 2
    End Enum

    Public Delegate Sub SpreadCommandEventHandler(sender As Object, e As SpreadCommandEventArgs)
    Public Delegate Sub CreateButtonEventHandler(sender As Object, e As CreateButtonEventArgs)

    ' CommandName "Update", CommandArgument the edited row (Integer), EditValues one entry per column: the
    ' posted text of an edited cell, else FpSpread.Unchanged.
    Public Class SpreadCommandEventArgs
        Inherits CommandEventArgs

        Private ReadOnly _editValues As ArrayList

        Public Sub New(commandName As String, row As Integer, editValues As ArrayList)
            MyBase.New(commandName, row)
            _editValues = editValues
        End Sub

        Public ReadOnly Property EditValues As ArrayList
            Get
                Return _editValues
            End Get
        End Property
    End Class

    Public Class CreateButtonEventArgs
        Inherits EventArgs

        Private ReadOnly _command As String

        Public Sub New(command As String)
            _command = command
        End Sub

        Public ReadOnly Property Command As String
            Get
                Return _command
            End Get
        End Property

        Public Property Visible As Boolean = True
    End Class

    Public Class CommandBarInfo
        Friend ReadOnly BarStyle As New Style()

        Public Property ButtonType As ButtonType = ButtonType.PushButton

        Public ReadOnly Property Font As FontInfo
            Get
                Return BarStyle.Font
            End Get
        End Property
    End Class

    Public Class FpSpread
        Inherits WebControl
        Implements IPostBackDataHandler, IPostBackEventHandler

        ' Marks an untouched cell in SpreadCommandEventArgs.EditValues.
        Public Shared ReadOnly Unchanged As Object = New Object()

        ' The command-bar buttons, in order. Update saves, Cancel drops the edits, Print prints the page.
        Private Shared ReadOnly Commands As String() = {"Update", "Cancel", "Print"}

        Private ReadOnly _sheets As New SheetViewCollection
        Private ReadOnly _commandBar As New CommandBarInfo
        ' Edits found in the posted cells: row -> (column -> posted text), for the active sheet.
        Private ReadOnly _edits As New SortedDictionary(Of Integer, Dictionary(Of Integer, String))

        Public Event UpdateCommand As SpreadCommandEventHandler
        Public Event CreateButton As CreateButtonEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public ReadOnly Property Sheets As SheetViewCollection
            Get
                Return _sheets
            End Get
        End Property

        Public Property ActiveSheetViewIndex As Integer
            Get
                Dim v As Object = ViewState("ActiveSheetViewIndex")
                If v Is Nothing Then Return 0
                Return CInt(v)
            End Get
            Set(value As Integer)
                ViewState("ActiveSheetViewIndex") = value
            End Set
        End Property

        ' Sheets(ActiveSheetViewIndex); a first sheet is added when there is none.
        Public ReadOnly Property ActiveSheetView As SheetView
            Get
                If _sheets.Count = 0 Then _sheets.Count = 1
                Return _sheets(Math.Max(0, Math.Min(ActiveSheetViewIndex, _sheets.Count - 1)))
            End Get
        End Property

        ' The active sheet's cells.
        Public ReadOnly Property Cells As Cells
            Get
                Return ActiveSheetView.Cells
            End Get
        End Property

        Public ReadOnly Property CommandBar As CommandBarInfo
            Get
                Return _commandBar
            End Get
        End Property

        Protected Overrides Function SaveViewState() As Object
            Dim sheets As New ArrayList
            For i As Integer = 0 To _sheets.Count - 1
                sheets.Add(_sheets(i).SaveState())
            Next
            Dim bar As New ArrayList From {CInt(_commandBar.ButtonType), _commandBar.Font.Name, _commandBar.Font.Size.ToString()}
            Return New Triplet(MyBase.SaveViewState(), sheets, bar)
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim t As Triplet = DirectCast(savedState, Triplet)
            MyBase.LoadViewState(t.First)
            _sheets.Clear()
            For Each s As Object In DirectCast(t.Second, ArrayList)
                _sheets.Add(SheetView.LoadState(s))
            Next
            Dim bar As ArrayList = DirectCast(t.Third, ArrayList)
            _commandBar.ButtonType = CType(CInt(bar(0)), ButtonType)
            If Len(CStr(bar(1))) > 0 Then _commandBar.Font.Name = CStr(bar(1))
            If Len(CStr(bar(2))) > 0 Then _commandBar.Font.Size = FontUnit.Parse(CStr(bar(2)), Globalization.CultureInfo.InvariantCulture)
        End Sub

        Private Function CellName(row As Integer, column As Integer) As String
            Return UniqueID & "$r" & row & "c" & column
        End Function

        ' Line breaks are left out of the comparison: a text input drops them from its value.
        Private Shared Function Comparable(s As String) As String
            Return Replace(Replace(s, vbCr, ""), vbLf, "")
        End Function

        ' Called because the hidden field named UniqueID is posted: notes every unlocked cell of the active
        ' sheet whose posted text differs from its stored text.
        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim sheet As SheetView = ActiveSheetView
            _edits.Clear()
            For r As Integer = 0 To sheet.RowCount - 1
                For c As Integer = 0 To sheet.ColumnCount - 1
                    Dim posted As String = postCollection(CellName(r, c))
                    If posted Is Nothing OrElse sheet.LockedColumns.Contains(c) Then Continue For
                    If Comparable(posted) <> Comparable(sheet.Cells(r, c).Text) Then
                        If Not _edits.ContainsKey(r) Then _edits.Add(r, New Dictionary(Of Integer, String))
                        _edits(r)(c) = posted
                    End If
                Next
            Next
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        ' "Update": raises UpdateCommand for each edited row (in row order; Cells still hold the old values
        ' while the handler runs), then stores the edits into the cells. Any other command drops the edits.
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            If eventArgument = "Update" Then
                Dim sheet As SheetView = ActiveSheetView
                For Each kv As KeyValuePair(Of Integer, Dictionary(Of Integer, String)) In _edits
                    Dim values As New ArrayList
                    For c As Integer = 0 To sheet.ColumnCount - 1
                        If kv.Value.ContainsKey(c) Then values.Add(kv.Value(c)) Else values.Add(Unchanged)
                    Next
                    RaiseEvent UpdateCommand(Me, New SpreadCommandEventArgs("Update", kv.Key, values))
                    For Each cell As KeyValuePair(Of Integer, String) In kv.Value
                        sheet.Cells(kv.Key, cell.Key).Value = cell.Value
                    Next
                Next
            End If
            _edits.Clear()
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Not Height.IsEmpty Then writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "auto")
        End Sub

        ' <input hidden name=UniqueID> + <table> (header row, then one row of text inputs per sheet row, with
        ' row numbers) + the command bar.
        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim sheet As SheetView = ActiveSheetView
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, "")
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()

            writer.AddAttribute(HtmlTextWriterAttribute.Border, "1")
            writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "1")
            writer.AddStyleAttribute(HtmlTextWriterStyle.BorderCollapse, "collapse")
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            writer.RenderBeginTag(HtmlTextWriterTag.Th)
            writer.RenderEndTag()
            For c As Integer = 0 To sheet.ColumnCount - 1
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(sheet.ColumnHeader.Cells(0, c).Text)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For r As Integer = 0 To sheet.RowCount - 1
                If sheet.DefaultRowHeight > 0 Then writer.AddStyleAttribute(HtmlTextWriterStyle.Height, sheet.DefaultRowHeight & "px")
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.Write(r + 1)
                writer.RenderEndTag()
                For c As Integer = 0 To sheet.ColumnCount - 1
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, CellName(r, c))
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, sheet.Cells(r, c).Text)
                    If sheet.LockedColumns.Contains(c) Then writer.AddAttribute(HtmlTextWriterAttribute.ReadOnly, "readonly")
                    If sheet.Columns(c).Width > 0 Then writer.AddStyleAttribute(HtmlTextWriterStyle.Width, sheet.Columns(c).Width & "px")
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            RenderCommandBar(writer)
        End Sub

        ' One button per command that CreateButton leaves visible: links for LinkButton, push buttons otherwise
        ' (there are no images for ImageButton). Each posts back with its command name as the argument.
        Private Sub RenderCommandBar(writer As HtmlTextWriter)
            _commandBar.BarStyle.AddAttributesToRender(writer)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            For Each cmd As String In Commands
                Dim e As New CreateButtonEventArgs(cmd)
                RaiseEvent CreateButton(Me, e)
                If Not e.Visible Then Continue For
                Dim script As String
                If cmd = "Print" Then
                    script = "window.print()"
                Else
                    script = Page.ClientScript.GetPostBackEventReference(Me, cmd)
                End If
                If _commandBar.ButtonType = ButtonType.LinkButton Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" & script)
                    writer.RenderBeginTag(HtmlTextWriterTag.A)
                    writer.WriteEncodedText(cmd)
                    writer.RenderEndTag()
                    writer.Write(" ")
                Else
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "button")
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, cmd)
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, script & ";return false;")
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                End If
            Next
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace
