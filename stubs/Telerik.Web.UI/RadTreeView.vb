' Stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI): RadTreeView bound from a self-referencing table,
' rendered as nested lists whose links post back; a click selects the node and raises NodeClick.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    ''' <summary>
    ''' Builds the tree from a DataTable or DataView by matching each row's parent field to another
    ''' row's ID field. It keeps the tree across postbacks as a flat list in ViewState. It renders
    ''' nested lists whose links post back the node's Value, so RaisePostBackEvent can select that
    ''' node and raise NodeClick. Unlike Telerik's control, it draws no expand or collapse toggles,
    ''' so the children of a node that is not expanded are rendered hidden and cannot be opened on
    ''' the client.
    ''' </summary>
    Public Delegate Sub RadTreeViewEventHandler(sender As Object, e As RadTreeNodeEventArgs)

    Public Class RadTreeNodeEventArgs
        Inherits EventArgs

        Private ReadOnly _node As RadTreeNode

        Public Sub New(node As RadTreeNode)
            _node = node
        End Sub

        Public ReadOnly Property Node As RadTreeNode
            Get
                Return _node
            End Get
        End Property
    End Class

    Public Class RadTreeNode
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Selected As Boolean
        ''' <summary>
        ''' Expanded and Nodes are Friend here, while Telerik's RadTreeNode exposes both publicly
        ''' (Nodes as a RadTreeNodeCollection), so page code cannot reach child nodes or expand a
        ''' single node through them.
        ''' </summary>
        Friend Expanded As Boolean
        Friend ReadOnly Nodes As New List(Of RadTreeNode)

        Public Sub New()
        End Sub

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub
    End Class

    Public Class RadTreeView
        Inherits WebControl
        Implements IPostBackEventHandler

        Private ReadOnly _nodes As New List(Of RadTreeNode)

        Public Event NodeClick As RadTreeViewEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property DataSource As Object

        Public Property DataFieldID As String
            Get
                Return CStr(ViewState("DataFieldID"))
            End Get
            Set(value As String)
                ViewState("DataFieldID") = value
            End Set
        End Property

        Public Property DataFieldParentID As String
            Get
                Return CStr(ViewState("DataFieldParentID"))
            End Get
            Set(value As String)
                ViewState("DataFieldParentID") = value
            End Set
        End Property

        Public Property DataTextField As String
            Get
                Return CStr(ViewState("DataTextField"))
            End Get
            Set(value As String)
                ViewState("DataTextField") = value
            End Set
        End Property

        Public Property DataValueField As String
            Get
                Return CStr(ViewState("DataValueField"))
            End Get
            Set(value As String)
                ViewState("DataValueField") = value
            End Set
        End Property

        ' Rebuilds the nodes from DataSource (a DataTable or DataView): a row whose parent field names
        ' another row's ID field becomes that row's child, every other row is a root; row order is kept.
        Public Overrides Sub DataBind()
            MyBase.DataBind()
            If DataSource Is Nothing Then Exit Sub
            Dim view As DataView
            If TypeOf DataSource Is DataTable Then
                view = DirectCast(DataSource, DataTable).DefaultView
            Else
                ' Any DataSource other than a DataTable or DataView fails this cast, whereas
                ' Telerik's RadTreeView also binds other data sources such as lists of objects.
                view = DirectCast(DataSource, DataView)
            End If
            Dim all As New List(Of RadTreeNode), parentIDs As New List(Of String)
            Dim byID As New Dictionary(Of String, RadTreeNode)
            For Each drv As DataRowView In view
                Dim node As New RadTreeNode(FieldText(drv, DataTextField), FieldText(drv, DataValueField))
                Dim strID As String = FieldText(drv, DataFieldID)
                all.Add(node)
                parentIDs.Add(FieldText(drv, DataFieldParentID))
                If Len(strID) > 0 AndAlso Not byID.ContainsKey(strID) Then byID.Add(strID, node)
            Next
            _nodes.Clear()
            For i As Integer = 0 To all.Count - 1
                Dim parent As RadTreeNode = Nothing
                If byID.TryGetValue(parentIDs(i), parent) AndAlso parent IsNot all(i) Then
                    parent.Nodes.Add(all(i))
                Else
                    _nodes.Add(all(i))
                End If
            Next
        End Sub

        Private Shared Function FieldText(drv As DataRowView, field As String) As String
            If Len(field) = 0 Then Return ""
            Dim v As Object = drv(field)
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' First node, depth first, whose Value equals value; Nothing if none.
        Public Function FindNodeByValue(value As String) As RadTreeNode
            For Each node As RadTreeNode In AllNodes()
                If String.Equals(node.Value, value) Then Return node
            Next
            Return Nothing
        End Function

        Public ReadOnly Property SelectedNode As RadTreeNode
            Get
                For Each node As RadTreeNode In AllNodes()
                    If node.Selected Then Return node
                Next
                Return Nothing
            End Get
        End Property

        Public Sub ExpandAllNodes()
            For Each node As RadTreeNode In AllNodes()
                node.Expanded = True
            Next
        End Sub

        Private Function AllNodes() As List(Of RadTreeNode)
            Dim list As New List(Of RadTreeNode)
            AddNodes(_nodes, list)
            Return list
        End Function

        Private Shared Sub AddNodes(nodes As List(Of RadTreeNode), list As List(Of RadTreeNode))
            For Each node As RadTreeNode In nodes
                list.Add(node)
                AddNodes(node.Nodes, list)
            Next
        End Sub

        ' The nodes are kept in ViewState as a flat list (Text, Value, parent index, Selected, Expanded per
        ' node, depth first), so a postback finds the clicked node without binding again.
        Protected Overrides Function SaveViewState() As Object
            Dim flat As New ArrayList
            SaveNodes(_nodes, -1, flat)
            Return New Pair(MyBase.SaveViewState(), flat)
        End Function

        Private Shared Sub SaveNodes(nodes As List(Of RadTreeNode), parentIndex As Integer, flat As ArrayList)
            For Each node As RadTreeNode In nodes
                Dim myIndex As Integer = flat.Count \ 5
                flat.Add(node.Text)
                flat.Add(node.Value)
                flat.Add(parentIndex)
                flat.Add(node.Selected)
                flat.Add(node.Expanded)
                SaveNodes(node.Nodes, myIndex, flat)
            Next
        End Sub

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = DirectCast(savedState, Pair)
            MyBase.LoadViewState(p.First)
            Dim flat As ArrayList = DirectCast(p.Second, ArrayList)
            Dim all As New List(Of RadTreeNode)
            _nodes.Clear()
            For i As Integer = 0 To flat.Count - 1 Step 5
                Dim node As New RadTreeNode(CStr(flat(i)), CStr(flat(i + 1)))
                node.Selected = CBool(flat(i + 3))
                node.Expanded = CBool(flat(i + 4))
                all.Add(node)
                Dim parentIndex As Integer = CInt(flat(i + 2))
                If parentIndex < 0 Then _nodes.Add(node) Else all(parentIndex).Nodes.Add(node)
            Next
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            RenderNodes(writer, _nodes, True)
        End Sub

        ' <ul><li><a href="javascript:__doPostBack('tree','value')">Text</a> [child list]</li></ul>;
        ' the children of a node that is not expanded are rendered hidden.
        Private Sub RenderNodes(writer As HtmlTextWriter, nodes As List(Of RadTreeNode), visible As Boolean)
            If nodes.Count = 0 Then Exit Sub
            If Not visible Then writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
            writer.RenderBeginTag(HtmlTextWriterTag.Ul)
            For Each node As RadTreeNode In nodes
                writer.RenderBeginTag(HtmlTextWriterTag.Li)
                writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, node.Value))
                If node.Selected Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtSelected")
                    writer.AddStyleAttribute(HtmlTextWriterStyle.FontWeight, "bold")
                End If
                writer.RenderBeginTag(HtmlTextWriterTag.A)
                writer.WriteEncodedText(node.Text)
                writer.RenderEndTag()
                RenderNodes(writer, node.Nodes, node.Expanded)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub

        ' The event argument is the clicked node's Value.
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim node As RadTreeNode = FindNodeByValue(eventArgument)
            If node Is Nothing Then Exit Sub
            For Each other As RadTreeNode In AllNodes()
                other.Selected = False
            Next
            node.Selected = True
            RaiseEvent NodeClick(Me, New RadTreeNodeEventArgs(node))
        End Sub
    End Class

End Namespace
