Imports DirectoryTreeview.DirectoryTreeview

Public Class DirectoryTreeviewTests

    ''' <summary>
    ''' Without setup, the tree starts at Desktop with My Computer among its children. Setting
    ''' InitialDirectory rebuilds the tree from the new root, and the value 1 is expected to raise
    ''' an ApplicationException.
    ''' </summary>
    <Fact>
    Public Sub NewControlShowsDesktopAndInitialDirectoryRebuildsTheTree()
        Using host As New Host(Nothing)
            Assert.Equal("Desktop", host.Tree.Nodes(0).Text)
            Assert.Contains(CShItem.strMyComputer, host.Texts(host.Tree.Nodes(0).Nodes))
            host.Control.InitialDirectory = InitialDir.MyComputer
            Assert.Equal(CShItem.strMyComputer, host.Tree.Nodes(0).Text)
            ' ReadDirectories passes every drive through Path.GetPathRoot and Distinct. So this
            ' expects a file system where all drives collapse to the single root "/".
            Assert.Equal(New String() {"/"}, host.Texts(host.Tree.Nodes(0).Nodes))
            Assert.Throws(Of ApplicationException)(Sub() host.Control.InitialDirectory = CType(1, InitialDir))
            ' The control's threads may run only after its form has closed.
            host.Form.Dispose()
            ' The test passes only if VisibleChanged1 and AfterSelect1 can be called with the form
            ' already disposed, without throwing.
            host.Control.VisibleChanged1()
            host.Control.AfterSelect1()
        End Using
    End Sub

    ''' <summary>
    ''' A folder that has subfolders shows them only after it is expanded, in sorted order. Folders
    ''' whose names start with a dot, such as .x and .h, appear only once ShowHiddenFolders is True.
    ''' </summary>
    <Fact>
    Public Sub ExpandingAFolderListsItsSubfoldersSortedAndHiddenOnesOnlyWhenAsked()
        Using host As New Host(Nothing, "top/b/", "top/A/", "top/.h/", ".x/")
            host.Root()
            Assert.Equal(New String() {"top"}, host.Texts(host.Tree.Nodes(0).Nodes))
            ' Before expansion, top carries only a placeholder child with the text " : ". Expand
            ' replaces it with the real subfolders.
            Assert.Equal(New String() {" : "}, host.Texts(host.Node("top/").Nodes))
            host.Node("top/").Expand()
            Assert.Equal(New String() {"A", "b"}, host.Texts(host.Node("top/").Nodes))
            host.Control.ShowHiddenFolders = True
            ' Root rebuilds the tree from Dir, so the nodes are read again after ShowHiddenFolders
            ' changes.
            host.Root()
            host.Node("top/").Expand()
            Assert.Equal(New String() {".x", "top"}, host.Texts(host.Tree.Nodes(0).Nodes))
            Assert.Equal(New String() {".h", "A", "b"}, host.Texts(host.Node("top/").Nodes))
        End Using
    End Sub

    ''' <summary>
    ''' Showing the root raises ExpTreeNodeSelected with its path. It then fills the list with
    ''' folders first, then files, and writes a label of the path and the folder and file counts.
    ''' </summary>
    <Fact>
    Public Sub SelectingAFolderRaisesTheEventAndFillsTheListAndLabel()
        Dim selected As String = Nothing
        Using host As New Host(Sub(c) AddHandler c.ExpTreeNodeSelected, Sub(p, i) selected = p, "sub/", "big.txt", "small")
            ' New Byte(5119) has 5120 bytes, which the list shows as 5 KB. The 1024 bytes of small
            ' still show as 1024 Bytes.
            File.WriteAllBytes(host.Item("big.txt"), New Byte(5119) {})
            File.WriteAllBytes(host.Item("small"), New Byte(1023) {})
            host.Root()
            Assert.Equal(host.Dir, selected)
            Dim rows = host.List.Items.Cast(Of ListViewItem)().Select(Function(r) r.Text & "|" & r.SubItems(1).Text & "|" & r.SubItems(2).Text)
            ' The Type column comes from CShItem.TypeName. A folder gives File Folder with an
            ' empty size, big.txt gives its upper-cased extension plus " File", and small, with no
            ' extension, gives just File.
            Assert.Equal(New String() {"sub||File Folder", "big.txt|5 KB|TXT File", "small|1024 Bytes|File"}, rows.ToArray())
            Assert.Equal(host.Dir & "      '1' Directories       '2' Files", host.Label.Text)
        End Using
    End Sub

    ''' <summary>
    ''' InitialView set before the form is shown takes effect at load and gives the list a small
    ''' image list. Calling setView(Details) again still leaves exactly four columns.
    ''' </summary>
    <Fact>
    Public Sub InitialViewAndSetViewSetTheListsViewWithDetailsColumnsOnce()
        Using host As New Host(Sub(c) c.InitialView = ViewType.Details)
            Assert.Equal(View.Details, host.List.View)
            Assert.NotNull(host.List.SmallImageList)
            host.Control.setView(ViewType.Details)
            Assert.Equal(New String() {"Name", "Size", "Type", "Modified"}, host.List.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray())
            host.Control.setView(ViewType.LargeIcons)
            Assert.Equal(View.LargeIcon, host.List.View)
        End Using
    End Sub

    ''' <summary>
    ''' RootItem takes a folder and makes it the tree's single top node. A file is ignored, and the
    ''' previous root stays.
    ''' </summary>
    <Fact>
    Public Sub RootItemTakesAFolderAndIgnoresAFile()
        Using host As New Host(Nothing, "a/", "f.txt")
            host.Control.RootItem = CShItem.GetCShItem(host.Item("a/"))
            host.Control.RootItem = CShItem.GetCShItem(host.Item("f.txt"))
            Assert.Equal(New String() {"a"}, host.Texts(host.Tree.Nodes))
            Assert.Equal(host.Item("a/"), host.Control.RootItem.Path)
        End Using
    End Sub

    ''' <summary>
    ''' ExpandANode takes a CShItem or a path. It returns False for a missing path or for a file,
    ''' and the selection stays where it was.
    ''' </summary>
    <Fact>
    Public Sub ExpandANodeSelectsAnExistingFolderOnly()
        Using host As New Host(Nothing, "a/b/c/", "f.txt")
            ' A failed expand must not leave the tree frozen, with new nodes out of view.
            host.Root()
            ' GetCShItem returns Nothing for a path that does not exist, so ExpandANode receives
            ' Nothing here.
            Assert.False(host.Control.ExpandANode(CShItem.GetCShItem(host.Item("missing/"))))
            Assert.True(host.Control.ExpandANode(host.Item("a/b/c/")))
            Assert.Same(host.Node("a/b/c/"), host.Tree.SelectedNode)
            Assert.True(host.Node("a/b/c/").IsVisible)
            Assert.False(host.Control.ExpandANode(host.Item("missing/")))
            Assert.False(host.Control.ExpandANode(host.Item("f.txt")))
            Assert.Same(host.Node("a/b/c/"), host.Tree.SelectedNode)
        End Using
    End Sub

    ''' <summary>
    ''' RefreshTree rereads the folders. A new folder appears in sorted order and the selection
    ''' stays. When the selected folder and its parent are deleted, the selection falls back to the
    ''' nearest ancestor that still exists.
    ''' </summary>
    <Fact>
    Public Sub RefreshTreeKeepsTheSelectionOrFallsBackToTheNearestAncestor()
        Using host As New Host(Nothing, "a/b/")
            host.Root()
            host.Control.ExpandANode(host.Item("a/"))
            Directory.CreateDirectory(host.Item("a/new/"))
            host.Control.RefreshTree()
            Assert.Equal(host.Item("a/"), host.Control.SelectedItem.Path)
            Assert.Equal(New String() {"b", "new"}, host.Texts(host.Node("a/").Nodes))
            host.Control.ExpandANode(host.Item("a/b/"))
            Directory.Delete(host.Item("a/"), True)
            host.Control.RefreshTree()
            ' Deleting a/ also removes the selected a/b/, so the nearest surviving ancestor is Dir
            ' itself.
            Assert.Equal(host.Dir, host.Control.SelectedItem.Path)
            Assert.Null(host.Node("a/"))
        End Using
    End Sub

    ''' <summary>
    ''' In the list, a left click on a folder row selects that folder in the tree, and a right click
    ''' makes it the tree's root.
    ''' </summary>
    <Fact>
    Public Sub ClicksOnAFolderRowSelectItOrMakeItTheRoot()
        Using host As New Host(Nothing, "sub/deep/")
            host.Root()
            Click(host, MouseButtons.Left)
            Assert.Equal(host.Item("sub/"), host.Control.SelectedItem.Path)
            ' The list is filled on the control's threads, so the test waits until it shows sub's
            ' contents before clicking row 0 again.
            Host.Pump(Function() host.Rows().SequenceEqual({"deep"}))
            Click(host, MouseButtons.Right)
            Assert.Equal(host.Item("sub/deep/"), host.Control.RootItem.Path)
        End Using
    End Sub

    ''' <summary>
    ''' Selects the first row and raises OnMouseUp 2 pixels inside its bounds, so the point lies on
    ''' that row.
    ''' </summary>
    Private Sub Click(ByVal host As Host, ByVal button As MouseButtons)
        Dim row As ListViewItem = host.List.Items(0)
        row.Selected = True
        Host.Raise(host.List, "OnMouseUp", New MouseEventArgs(button, 1, row.Bounds.X + 2, row.Bounds.Y + 2, 0))
    End Sub

    ''' <summary>
    ''' With no keys (0), a drop onto a folder node moves the dragged folder; with 8, the Ctrl bit,
    ''' it copies it. The tree and the list then show the result.
    ''' </summary>
    <Fact>
    Public Sub DroppingAFolderOnAFolderNodeMovesItOrCopiesItWithCtrl()
        Using host As New Host(Sub(c) c.AllowDrop = True, "src/", "src/f", "dst/", "other/")
            host.Root()
            host.Drag(New ArrayList({CShItem.GetCShItem(host.Item("src/"))}), host.Node("dst/"), 0, True)
            Assert.True(File.Exists(host.Item("dst/src/f")))
            Assert.False(Directory.Exists(host.Item("src/")))
            Assert.Null(host.Node("src/"))
            Assert.NotNull(host.Node("dst/src/"))
            ' The list updates on the control's threads, so the test waits for src to drop out of
            ' its rows.
            Host.Pump(Function() Not host.Rows().Contains("src"))
            ' Keys 8 makes the effect Copy, so other/ stays where it was and a copy of it appears
            ' under dst.
            host.Drag(New ArrayList({CShItem.GetCShItem(host.Item("other/"))}), host.Node("dst/"), 8, True)
            Assert.True(Directory.Exists(host.Item("other/")))
            Assert.Equal(New String() {"other", "src"}, host.Texts(host.Node("dst/").Nodes))
        End Using
    End Sub

    ''' <summary>
    ''' A drag over a node without a drop paints the node in the highlight colour and expands it
    ''' after a delay. DragLeave then resets its BackColor to Color.Empty.
    ''' </summary>
    <Fact>
    Public Sub DraggingOverANodeHighlightsItAndExpandsItAfterAWhile()
        Using host As New Host(Sub(c) c.AllowDrop = True, "a/b/")
            host.Root()
            host.Drag(New ArrayList({CShItem.GetCShItem(host.Dir)}), host.Node("a/"), 0, False)
            Assert.Equal(Drawing.SystemColors.Highlight, host.Node("a/").BackColor)
            Host.Pump(Function() host.Node("a/").IsExpanded)
            Host.Raise(host.Tree, "OnDragLeave", EventArgs.Empty)
            Assert.Equal(Drawing.Color.Empty, host.Node("a/").BackColor)
        End Using
    End Sub

    ''' <summary>
    ''' The root node stays expanded when Collapse is called, unless CollapseRoot is True.
    ''' </summary>
    <Fact>
    Public Sub TheRootCollapsesOnlyWithCollapseRoot()
        Using host As New Host(Nothing)
            host.Tree.Nodes(0).Collapse()
            Assert.True(host.Tree.Nodes(0).IsExpanded)
            host.Control.CollapseRoot = True
            host.Tree.Nodes(0).Collapse()
            Assert.False(host.Tree.Nodes(0).IsExpanded)
        End Using
    End Sub

End Class
