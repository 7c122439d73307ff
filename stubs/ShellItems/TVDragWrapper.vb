' Stand-in for the Windows shell library: the shell's drop target for a TreeView. Once registered
' through ShellDll.RegisterDragDrop, it turns the control's Windows Forms drag events into its own
' and carries out a drop onto a folder node: a move, or a copy while Ctrl is held.
Imports Microsoft.VisualBasic.FileIO

Public Class TVDragWrapper

    Private Const CtrlKey As Integer = 8
    Private m_Tree As TreeView
    Private m_Control As Control
    Private m_Items As New ArrayList

    Public Event ShDragEnter(ByVal items As ArrayList, ByVal pDataObj As IntPtr, ByVal grfKeyState As Integer, ByVal pdwEffect As Integer)
    Public Event ShDragOver(ByVal node As Object, ByVal pt As Point, ByVal grfKeyState As Integer, ByVal pdwEffect As Integer)
    Public Event ShDragLeave()
    Public Event ShDragDrop(ByVal items As ArrayList, ByVal node As Object, ByVal grfKeyState As Integer, ByVal pdwEffect As Integer)

    Public Sub New(ByVal tree As TreeView)
        m_Tree = tree
    End Sub

    Friend Sub Hook(ByVal target As Control)
        m_Control = target
        target.AllowDrop = True
        AddHandler target.DragEnter, AddressOf OnDragEnter
        AddHandler target.DragOver, AddressOf OnDragOver
        AddHandler target.DragLeave, AddressOf OnDragLeave
        AddHandler target.DragDrop, AddressOf OnDragDrop
    End Sub

    Friend Sub Unhook()
        RemoveHandler m_Control.DragEnter, AddressOf OnDragEnter
        RemoveHandler m_Control.DragOver, AddressOf OnDragOver
        RemoveHandler m_Control.DragLeave, AddressOf OnDragLeave
        RemoveHandler m_Control.DragDrop, AddressOf OnDragDrop
    End Sub

    Private Function NodeAt(ByVal e As DragEventArgs) As TreeNode
        Return m_Tree.GetNodeAt(m_Tree.PointToClient(New Point(e.X, e.Y)))
    End Function

    Private Function Effect(ByVal e As DragEventArgs) As DragDropEffects
        If m_Items.Count = 0 OrElse NodeAt(e) Is Nothing Then Return DragDropEffects.None
        If (e.KeyState And CtrlKey) <> 0 Then Return e.AllowedEffect And DragDropEffects.Copy
        Return e.AllowedEffect And DragDropEffects.Move
    End Function

    Private Sub OnDragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        ' The dragged CShItems, else the items of the dropped paths.
        m_Items = TryCast(e.Data.GetData(GetType(ArrayList)), ArrayList)
        If m_Items Is Nothing Then
            m_Items = New ArrayList
            Dim paths As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If paths IsNot Nothing Then
                For Each item As CShItem In paths.Select(Function(path) CShItem.GetCShItem(path))
                    If item IsNot Nothing Then m_Items.Add(item)
                Next
            End If
        End If
        e.Effect = Effect(e)
        ' pDataObj is always IntPtr.Zero in this stub, where a real shell drop target receives the
        ' dragged IDataObject pointer. The items come instead as CShItems from an ArrayList or
        ' from FileDrop paths.
        RaiseEvent ShDragEnter(m_Items, IntPtr.Zero, e.KeyState, e.Effect)
    End Sub

    Private Sub OnDragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        e.Effect = Effect(e)
        RaiseEvent ShDragOver(NodeAt(e), m_Tree.PointToClient(New Point(e.X, e.Y)), e.KeyState, e.Effect)
    End Sub

    Private Sub OnDragLeave(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ShDragLeave()
    End Sub

    Private Sub OnDragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim node As TreeNode = NodeAt(e)
        e.Effect = Effect(e)
        If e.Effect <> DragDropEffects.None AndAlso CType(node.Tag, CShItem).IsFileSystem Then
            For Each item As CShItem In m_Items
                Dim target As String = Path.Combine(CType(node.Tag, CShItem).Path, Path.GetFileName(item.Path))
                Try
                    If e.Effect = DragDropEffects.Copy AndAlso item.IsFolder Then
                        FileSystem.CopyDirectory(item.Path, target)
                    ElseIf e.Effect = DragDropEffects.Copy Then
                        FileSystem.CopyFile(item.Path, target)
                    ElseIf item.IsFolder Then
                        FileSystem.MoveDirectory(item.Path, target)
                    Else
                        FileSystem.MoveFile(item.Path, target)
                    End If
                Catch ex As IOException
                    Debug.WriteLine("Drop of " & item.Path & " failed: " & ex.Message)
                End Try
            Next
        Else
            e.Effect = DragDropEffects.None
        End If
        RaiseEvent ShDragDrop(m_Items, node, e.KeyState, e.Effect)
    End Sub

End Class
