' A shown Form that hosts a DirectoryTreeview beside a ListView and a ToolStripStatusLabel, as a
' program would, over a folder tree made in a temporary folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Host
    Implements IDisposable

    Public Form As New Form
    Public Control As New DirectoryTreeview.DirectoryTreeview
    Public List As New ListView
    Public Label As New ToolStripStatusLabel
    Public Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' setup runs before the form is shown; each name ending in "/" is made a folder, else a file.
    Public Sub New(ByVal setup As Action(Of DirectoryTreeview.DirectoryTreeview), ByVal ParamArray names As String())
        Dim status As New StatusStrip
        Directory.CreateDirectory(Dir)
        For Each name As String In names
            If name.EndsWith("/") Then Directory.CreateDirectory(Item(name)) Else File.WriteAllText(Item(name), "")
        Next
        Control.Dock = DockStyle.Left
        List.Dock = DockStyle.Fill
        status.Items.Add(Label)
        Control.ChildListView = List
        Control.StatusLabel = Label
        Control.UseLabel = True
        If setup IsNot Nothing Then setup(Control)
        Form.Controls.AddRange(New Control() {List, Control, status})
        Form.Show()
        Pump(Function() List.Items.Count > 0)
    End Sub

    Public Function Item(ByVal name As String) As String
        Return Path.Combine(Dir, name.TrimEnd("/"c))
    End Function

    Public ReadOnly Property Tree() As TreeView
        Get
            Return Control.Controls.OfType(Of TreeView)().First()
        End Get
    End Property

    ' The tree's node for a file system path, or Nothing.
    Public Function Node(ByVal name As String, Optional ByVal nodes As TreeNodeCollection = Nothing) As TreeNode
        For Each child As TreeNode In If(nodes, Tree.Nodes)
            If TypeOf child.Tag Is CShItem AndAlso CType(child.Tag, CShItem).Path = Item(name) Then Return child
            Dim found As TreeNode = Node(name, child.Nodes)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Function Texts(ByVal nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ' Makes Dir the root and waits for the list to show it.
    Public Sub Root()
        Control.RootItem = CShItem.GetCShItem(Dir)
        Pump(Function() Label.Text.StartsWith(Dir))
    End Sub

    ' Processes messages while the control's threads finish, until done is True.
    Public Shared Sub Pump(ByVal done As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        Do Until done() OrElse DateTime.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.True(done())
    End Sub

    ' Raises a control's protected event, as Windows Forms does on mouse and drag input.
    Public Shared Sub Raise(ByVal target As Control, ByVal name As String, ByVal e As EventArgs)
        target.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, New Object() {e})
    End Sub

    ' A drag of the items over the node: enter and over, then the drop when drop is True.
    Public Sub Drag(ByVal items As ArrayList, ByVal target As TreeNode, ByVal keys As Integer, ByVal drop As Boolean)
        Dim data As New DataObject
        Dim pt As Drawing.Point = Tree.PointToScreen(target.Bounds.Location + New Drawing.Size(2, 2))
        data.SetData(items)
        For Each name As String In If(drop, {"OnDragEnter", "OnDragOver", "OnDragDrop"}, {"OnDragEnter", "OnDragOver"})
            Raise(Tree, name, New DragEventArgs(data, keys, pt.X, pt.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None))
        Next
    End Sub

    Public Function Rows() As String()
        Return List.Items.Cast(Of ListViewItem)().Select(Function(r) r.Text).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim drained As DateTime = DateTime.Now.AddMilliseconds(300)
        Pump(Function() DateTime.Now > drained)
        Form.Dispose()
        Directory.Delete(Dir, True)
    End Sub

End Class
