' Provides a user control that shows shell folders as a tree that fills in as nodes are expanded
' and, when a list view is attached, lists the selected folder's subfolders and files with size,
' type and modified columns. BuildTree and MakeNode build the tree from a root CShItem, and each
' folder node gets a " : " placeholder child; tv1_BeforeExpand swaps that placeholder for the real
' subfolders on first expansion, and RefreshNode later reconciles loaded children with the disk.
' Selecting a node starts a worker thread that marshals RefreshSelectedNode onto the UI thread;
' that raises ExpTreeNodeSelected, which AfterNodeSelect handles by starting another worker that
' marshals FillListView to fill the list. Root, AnotherCSI, anotherNode, EnableEventPost and
' processQueueThread carry the state between these steps. Shell drag and drop is served through
' DragDropHandler events, with a timer that expands a node hovered during a drag.
#Region " Imports "

Imports System.ComponentModel
Imports System.Threading

#End Region

<DefaultProperty("InitialDirectory"), DefaultEvent("InitialDirectoryChanged")> _
Public Class DirectoryTreeview
    Inherits System.Windows.Forms.UserControl

#Region " Enums "
    ''' <summary>
    ''' OnInitialDirectoryChanged casts each value to ShellDll.CSIDL, so a member's number must
    ''' match that enum. InitialDirectory refuses any number not listed here; for example, 1 falls
    ''' between Desktop and Programs and is rejected.
    ''' </summary>
    Public Enum InitialDir As Integer
        Desktop = 0
        Programs = 2
        ControlPanel = 3
        Printers = 4
        Personal = 5
        Favorites = 6
        Startup = 7
        Recent = 8
        SendTo = 9
        StartMenu = 11
        MyDocuments = 12
        MyMusic = 13
        MyVideo = 14
        DesktopDirectory = 16
        MyComputer = 17
        My_Network_Places = 18
        ApplicatationData = 26
        Internet_Cache = 32
        Cookies = 33
        History = 34
        Windows = 36
        System = 37
        Program_Files = 38
        MyPictures = 39
        Profile = 40
        Systemx86 = 41
        AdminTools = 48
    End Enum

    ''' <summary>
    ''' InitialView chooses a member and DirectoryTreeview_Load applies it through setView. setView
    ''' maps each member to the list view's own View value, so these numbers are never passed to the
    ''' list view.
    ''' </summary>
    Public Enum ViewType As Integer
        Details = 0
        List = 16
        SmallIcons = 32
        LargeIcons = 48
        Tile = 64
    End Enum

#End Region

#Region " Def "
    ''' <summary>
    ''' Holds the default DateTime unless assigned. FillListView and AfterSelect leave the Modified
    ''' cell empty for items whose LastWriteTime equals it.
    ''' </summary>
    Private noWriteTime As DateTime
    Private LastSelectedCSI As CShItem
    ''' <summary>
    ''' The single top node, whose Tag holds the root CShItem. ExpandANode and FindAncestorNode
    ''' measure depth from it, and BuildTree adds children to it.
    ''' </summary>
    Private Root As TreeNode
    Public Event InitialDirectoryChanged(ByVal newDirectory As InitialDir)
    Public Event ExpTreeNodeSelected(ByVal SelPath As String, ByVal Item As CShItem)
    ''' <summary>
    ''' RefreshTree clears this for the length of its rebuild and sets it back on both its normal
    ''' and its error path.
    ''' </summary>
    Private EnableEventPost As Boolean = True
    Private chk As Boolean
    Private BackList As ArrayList
    ''' <summary>
    ''' Shared by every instance and created signaled. The list view's MouseUp handler waits on it
    ''' before changing the tree, and the wait returns at once while it stays signaled.
    ''' </summary>
    Private Shared Event1 As New ManualResetEvent(True)

    ''' <summary>
    ''' InitializeComponent must run first because OnInitialDirectoryChanged adds nodes to tv1 and
    ''' uses lblloading.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The designer never writes InitialDirectory's default, so its tree is built here.
        OnInitialDirectoryChanged(m_StartUpDirectory)
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Applies InitialView to the attached list view once the control loads. A value outside the
    ''' five cases leaves the list view's view as it is, errors are swallowed, and the loading label
    ''' is hidden in Finally.
    ''' </summary>
    Private Sub DirectoryTreeview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call ShowLoadingLabel()
        Try
            Select Case m_startView
                Case ViewType.Details
                    setView(ViewType.Details)
                Case ViewType.LargeIcons
                    setView(ViewType.LargeIcons)
                Case ViewType.List
                    setView(ViewType.List)
                Case ViewType.SmallIcons
                    setView(ViewType.SmallIcons)
                Case ViewType.Tile
                    setView(ViewType.Tile)
            End Select
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' The getter reads the item on the root node's Tag, so a tree must have been built first.
    ''' </summary>
    <Browsable(False)> _
    Public Property RootItem() As CShItem
        Get
            Return CType(Root.Tag, CShItem)
        End Get
        Set(ByVal Value As CShItem)
            ' A non-folder value is ignored and the current tree stays. Value must not be Nothing,
            ' because IsFolder is read before anything else.
            If Value.IsFolder Then
                If Not IsNothing(Root) Then ClearTree()

                ' Root is assigned before BuildTree because BuildTree adds the child nodes to
                ' Root.
                Root = New TreeNode(Value.DisplayName)

                BuildTree(Value.GetDirectories(True))

                Root.ImageIndex = SystemImageListManager.GetIconIndex(Value, False, False)
                Root.SelectedImageIndex = Root.ImageIndex
                Root.Tag = Value
                ' The root is added, expanded and then selected. Selecting it raises tv1's
                ' AfterSelect, which refreshes the node and fills the list for the new root.
                tv1.Nodes.Add(Root)
                Root.Expand()
                tv1.SelectedNode = Root
            End If
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property SelectedItem() As CShItem
        Get
            ' Returns Nothing when no node is selected.
            If Not IsNothing(tv1.SelectedNode) Then
                Return CType(tv1.SelectedNode.Tag(), CShItem)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Read each time children are added, so a change only affects nodes built or refreshed
    ''' afterwards. The setter does not rebuild existing nodes.
    ''' </summary>
    Private m_showHiddenFolders As Boolean
    <Browsable(True), Category("Settings"), DefaultValue(False), Description("Show Hidden Directories.")> _
    Public Property ShowHiddenFolders() As Boolean
        Get
            Return m_showHiddenFolders
        End Get
        Set(ByVal value As Boolean)
            m_showHiddenFolders = value
        End Set
    End Property

    ''' <summary>
    ''' Has no field of its own: the value is tv1.ShowRootLines. tv1_BeforeCollapse also reads it to
    ''' keep the root from collapsing when it is False.
    ''' </summary>
    <Browsable(True), Category("Settings"), DefaultValue(False), Description("Can Root Directory Collapse.")> _
    Public Property CollapseRoot() As Boolean
        Get
            Return tv1.ShowRootLines
        End Get
        Set(ByVal value As Boolean)
            If value <> tv1.ShowRootLines Then
                tv1.ShowRootLines = value
                tv1.Refresh()
            End If
        End Set
    End Property

    Private m_StartUpDirectory As InitialDir
    <Browsable(True), Category("Settings"), DefaultValue(0), Description("The Initial Start Directory")> _
    Public Property InitialDirectory() As InitialDir
        Get
            Return m_StartUpDirectory
        End Get
        Set(ByVal Value As InitialDir)
            ' Only declared members pass the IndexOf check. The event raised here is handled by
            ' OnInitialDirectoryChanged, which rebuilds the tree at once.
            If _
             System.Array.IndexOf(System.Enum.GetValues(Value.GetType()), Value) >= 0 Then
                m_StartUpDirectory = Value
                RaiseEvent InitialDirectoryChanged(Value)

            Else
                Throw New ApplicationException("Invalid Initial StartUpDirectory")

            End If

        End Set

    End Property

    ''' <summary>
    ''' Declared WithEvents so that m_ChildListView_MouseUp receives clicks. Because the field is
    ''' public, assigning it directly skips the Label1 handling done by ChildListView.
    ''' </summary>
    Public WithEvents m_ChildListView As ListView
    <Description("Sets the Initial Listview to use for displaying the files and folders"), Category("Settings")> _
    Public Property ChildListView() As ListView
        Get
            Return Me.m_ChildListView
        End Get
        Set(ByVal Value As ListView)
            ' Nothing shows Label1 and keeps the list view already set; any other value hides
            ' Label1. FillListView sets Label1 the same way on each fill.
            If IsNothing(Value) Then
                Me.Label1.Visible = True
            Else
                Me.Label1.Visible = False
                Me.m_ChildListView = Value
            End If

        End Set

    End Property

    ''' <summary>
    ''' FillListView writes the status text only when this is True and StatusLabel is set.
    ''' </summary>
    Private m_useLabel As Boolean
    <Description("Whether to use a status label or not."), Category("Settings"), DefaultValue(False)> _
    Public Property UseLabel() As Boolean
        Get
            Return m_useLabel
        End Get
        Set(ByVal Value As Boolean)
            m_useLabel = Value
        End Set
    End Property

    Private m_StatusLabel As ToolStripStatusLabel
    <Description("Sets the initial Status Strip label to use for displaying the amount of files and folders contained within the selected directory. "), Category("Settings"), DefaultValue("")> _
    Public Property StatusLabel() As ToolStripStatusLabel
        Get
            Return Me.m_StatusLabel
        End Get
        Set(ByVal Value As ToolStripStatusLabel)
            Me.m_StatusLabel = Value
        End Set

    End Property

    Private m_startView As ViewType
    ''' <summary>
    ''' DefaultValue(0) matches ViewType.Details, the view the list starts in.
    ''' </summary>
    <Category("Settings"), Description("Sets the initial view for the selected childlistview."), DefaultValue(0)> _
    Public Property InitialView() As ViewType
        Get
            Return m_startView
        End Get
        Set(ByVal value As ViewType)
            m_startView = value
        End Set

    End Property

    ''' <summary>
    ''' Rebuilds the whole tree from rootCSI, or from the current root when none is given. It then
    ''' tries to reselect the item that was selected before and reruns the selection handling for
    ''' it.
    ''' </summary>
    <Description("Refresh the Tree and all nodes through the currently selected item")> _
    Public Sub RefreshTree(Optional ByVal rootCSI As CShItem = Nothing)
        Try
            Dim theNode As TreeNode
            Call ShowLoadingLabel()
            ' Suppresses ExpTreeNodeSelected while the tree is rebuilt; it is set back to True
            ' below.
            EnableEventPost = False

            ' With no selection, the root is the node to restore.
            If IsNothing(tv1.SelectedNode) Then
                theNode = Root
            Else
                theNode = tv1.SelectedNode
            End If

            Try
                tv1.BeginUpdate()

                Dim SelectedCSI As CShItem
                ' The item is read before RootItem is set, because setting it clears the tree. The
                ' old node objects stay referenced here, and their Tag and Parent values drive the
                ' fallback below.
                SelectedCSI = CType(theNode.Tag, CShItem)

                If IsNothing(rootCSI) Then
                    ' Assigning the current root to itself runs the RootItem setter, which clears
                    ' the tree and rebuilds it from the same item.
                    Me.RootItem = Me.RootItem
                Else
                    Me.RootItem = rootCSI
                End If

                ' If the old selection can no longer be reached, its ancestors are tried nearest
                ' first and the first one reached becomes the selection. For a node three levels
                ' down, the parent is tried before the grandparent and then the root.
                If Not ExpandANode(SelectedCSI) Then
                    Dim nAncestor As New ArrayList
                    Do While Not IsNothing(theNode.Parent)
                        nAncestor.Add(theNode.Parent)
                        theNode = theNode.Parent
                    Loop

                    For Each theNode In nAncestor
                        If ExpandANode(CType(theNode.Tag, CShItem)) Then Exit For
                    Next

                End If
            Finally
                tv1.EndUpdate()
            End Try
            ' The flag is restored before AfterSelect is run by hand, so the refresh and list fill
            ' for the reselected node can raise ExpTreeNodeSelected.
            EnableEventPost = True
            Call tv1_AfterSelect(Me, New TreeViewEventArgs(tv1.SelectedNode))
        Catch ex As Exception
            EnableEventPost = True
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try

    End Sub

#End Region

#Region " PublicSub "
    ''' <summary>
    ''' Resolves a path to a shell item and returns False without touching the tree when the path
    ''' cannot be resolved, is not a folder, or the lookup throws. Exit Function leaves the default
    ''' False as the result, and the Finally hides the label before the other overload shows it
    ''' again.
    ''' </summary>
    Public Overloads Function ExpandANode(ByVal newPath As String) As Boolean
        Dim NodeCSI As CShItem
        Call ShowLoadingLabel()

        Try
            NodeCSI = CShItem.GetCShItem(newPath)

            If NodeCSI Is Nothing Then Exit Function
            If Not NodeCSI.IsFolder Then Exit Function

        Catch
            Exit Function

        Finally

            lblloading.Visible = False
            lblloading.SendToBack()
        End Try

        Return ExpandANode(NodeCSI)
    End Function

    ''' <summary>
    ''' Walks down from Root one level per loop, choosing the child whose item is an ancestor of
    ''' newItem and refreshing and expanding it, until the level count reaches zero. It then selects
    ''' that node and returns True; errors are swallowed and leave success False.
    ''' </summary>
    Public Overloads Function ExpandANode(ByVal newItem As CShItem) As Boolean
        Dim success As Boolean
        Try
            Dim theNode As TreeNode
            Call ShowLoadingLabel()
            success = False
            theNode = Root
            Dim tempNode As TreeNode
            Dim tempCSI As CShItem
            Dim i As Integer

            tv1.BeginUpdate()
            theNode.Expand()

            ' i is the number of levels to descend. If PidlCount gives 1 for the root and 3 for
            ' the item, i is 2 and two levels are walked. An item no deeper than the root gives 0
            ' or less, so the root itself is selected.
            i = CShItem.PidlCount(newItem.PIDL) - CShItem.PidlCount(CType(theNode.Tag.pidl, IntPtr))
            Do While i > 0
                For Each tempNode In theNode.Nodes
                    tempCSI = CType(tempNode.Tag, CShItem)

                    If CShItem.IsAncestorOf(tempCSI, newItem, False) Then
                        theNode = tempNode
                        ' Each node on the path is refreshed before it is expanded, so its
                        ' children match the disk when the next level is searched. A node still
                        ' holding its placeholder is skipped by RefreshNode and loaded by
                        ' tv1_BeforeExpand when Expand runs.
                        RefreshNode(theNode)
                        theNode.Expand()

                        i -= 1
                        GoTo nextLevel
                    End If
                Next
                'no child node leads to the item: leave the selection as it is
                GoTo finishUpdate
nextLevel:
            Loop

            ' HideSelection False keeps the selection visible while focus is elsewhere. Select
            ' gives this control focus before the node is selected, and selecting it raises
            ' AfterSelect.
            tv1.HideSelection = False
            Me.Select()
            tv1.SelectedNode = theNode
            success = True

finishUpdate:

        Catch ex As Exception
        Finally
            tv1.EndUpdate()
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the special folder in m_StartUpDirectory. It runs from the
    ''' constructor and each time InitialDirectory raises InitialDirectoryChanged, and unlike the
    ''' RootItem setter it does not select the root. If the lookup throws, the tree stays cleared.
    ''' </summary>
    Private Sub OnInitialDirectoryChanged(ByVal newDirectory As InitialDir) Handles Me.InitialDirectoryChanged
        Dim CSI As CShItem

        Try
            Call ShowLoadingLabel()
            If Not IsNothing(Root) Then ClearTree()

            CSI = CShItem.GetCShItem(CType(m_StartUpDirectory, ShellDll.CSIDL))

            Root = New TreeNode(CSI.DisplayName)
            Root.ImageIndex = SystemImageListManager.GetIconIndex(CSI, False, False)
            Root.SelectedImageIndex = Root.ImageIndex
            Root.Tag = CSI
            BuildTree(CSI.GetDirectories(True))

            tv1.Nodes.Add(Root)
            Root.Expand()
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one node per folder directly under Root, in the order given by the items' own
    ''' comparison, skipping hidden folders unless ShowHiddenFolders is set. Sort reorders the
    ''' caller's list in place, and Root must already be assigned.
    ''' </summary>
    Private Sub BuildTree(ByVal folders As ArrayList)
        folders.Sort()

        For Each Child As CShItem In folders
            If m_showHiddenFolders Or Child.IsHidden = False Then
                Root.Nodes.Add(MakeNode(Child))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a node that carries the item in Tag, with separate icons for the normal and selected
    ''' states. A " : " placeholder child gives the node an expand button; tv1_BeforeExpand and
    ''' RefreshNode recognise the placeholder by that exact text.
    ''' </summary>
    Private Function MakeNode(ByVal item As CShItem) As TreeNode
        Dim NewNode As New TreeNode(item.DisplayName)

        NewNode.Tag = item
        NewNode.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)
        NewNode.SelectedImageIndex = SystemImageListManager.GetIconIndex(item, True, False)

        ' The checks run in order, so GetDirectories is read only when the item is neither
        ' removable nor reports subfolders.
        If item.IsRemovable Then
            NewNode.Nodes.Add(New TreeNode(" : "))
        ElseIf item.HasSubFolders Then
            NewNode.Nodes.Add(New TreeNode(" : "))
        ElseIf item.GetDirectories(True).Count > 0 Then
            NewNode.Nodes.Add(New TreeNode(" : "))
        End If

        Return NewNode

    End Function

    ''' <summary>
    ''' Removes every node and drops Root; the callers build a new Root right after.
    ''' </summary>
    Private Sub ClearTree()
        tv1.Nodes.Clear()
        Root = Nothing

    End Sub

    ''' <summary>
    ''' On first expansion, the placeholder is replaced by the real subfolders, sorted and filtered
    ''' as in BuildTree. A node that is already loaded is reconciled with the disk through
    ''' RefreshNode instead.
    ''' </summary>
    Private Sub tv1_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tv1.BeforeExpand
        Try

            Dim newT As System.Threading.Thread
            newT = New Thread(AddressOf After3)
            newT.SetApartmentState(System.Threading.ApartmentState.STA)
            newT.Start()
            Call ShowLoadingLabel()

            ' Exactly one child with the text " : " marks a node whose subfolders have not been
            ' read yet.
            If e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes.Item(0).Text.Equals(" : ") Then
                Dim Item As CShItem
                Dim folders As ArrayList

                e.Node.Nodes.Clear()
                Item = CType(e.Node.Tag, CShItem)
                folders = Item.GetDirectories(True)

                If folders.Count > 0 Then
                    folders.Sort()
                    For Each Child As CShItem In folders
                        If m_showHiddenFolders Or Child.IsHidden = False Then
                            e.Node.Nodes.Add(MakeNode(Child))
                        End If
                        ' DoEvents after each child keeps the window responsive while a large
                        ' folder is read, so other events can run in the middle of this loop.
                        Application.DoEvents()
                    Next
                End If
            Else
                RefreshNode(e.Node)
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    Private Sub After3()
    End Sub

    Private anotherNode As TreeNode
    Public AnotherCSI As CShItem
    ''' <summary>
    ''' The node and item are stored in fields because the work runs later, on the UI thread,
    ''' through RefreshSelectedNode. A second selection before that runs overwrites them, and
    ''' RefreshSelectedNode then works on the newer node.
    ''' </summary>
    Private Sub tv1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv1.AfterSelect

        AnotherCSI = CType(e.Node.Tag, CShItem)
        anotherNode = e.Node
        Dim newT As System.Threading.Thread
        ' The STA worker only forwards to the UI thread, so this handler returns before the
        ' refresh and the list fill take place.
        newT = New Thread(AddressOf AfterSelect2)
        newT.SetApartmentState(System.Threading.ApartmentState.STA)
        newT.Start()
    End Sub

    Private Sub AfterSelect2()
        ' Invoke runs RefreshSelectedNode on the thread that owns this control and blocks this
        ' thread until it returns, so every tree and list change stays on the UI thread.
        InvokeUnlessClosed(AddressOf RefreshSelectedNode)
    End Sub

    ''' <summary>
    ''' Runs work on the UI thread for the worker threads. Invoke throws once the form has closed
    ''' and disposed this control, and then nothing is left to update.
    ''' </summary>
    Private Sub InvokeUnlessClosed(ByVal work As MethodInvoker)
        Try
            Me.Invoke(work)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Brings an already loaded node's children in line with the item's current subfolders. It does
    ''' nothing for a node that still holds only its placeholder, or when Item.RefreshDirectories
    ''' returns False.
    ''' </summary>
    Private Sub RefreshNode(ByVal thisRoot As TreeNode)
        Try
            Dim Item As CShItem
            Call ShowLoadingLabel()
            If thisRoot.Nodes.Count = 1 AndAlso thisRoot.Nodes.Item(0).Text.Equals(" : ") Then
                Exit Sub
            End If

            Item = CType(thisRoot.Tag, CShItem)

            If Item.RefreshDirectories Then
                Dim SubFolders As ArrayList
                Dim ToRemove As ArrayList
                Dim Node As TreeNode

                'get subfolders and renew file system calculations
                SubFolders = Item.GetDirectories(False)
                ToRemove = New ArrayList()

                ' Each existing node is matched to an equal item, and the match is removed from
                ' SubFolders; nodes without a match are queued for removal. Afterwards SubFolders
                ' holds only new folders: nodes A and B against folders B and C leave A to remove
                ' and C to add.
                For Each Node In thisRoot.Nodes
                    For i As Integer = 0 To SubFolders.Count - 1
                        If CType(SubFolders.Item(i), CShItem).Equals(Node.Tag) Then
                            SubFolders.RemoveAt(i)
                            GoTo nextNode
                        End If
                    Next i
                    ToRemove.Add(Node)
nextNode:
                Next Node

                ' The tree is only touched when something was added or removed.
                If ToRemove.Count + SubFolders.Count > 0 Then
                    Try
                        Dim Folder As CShItem
                        tv1.BeginUpdate()
                        'there is an antecedent needings to be added or removed
                        'remove all dirty nodes
                        For Each Node In ToRemove
                            thisRoot.Nodes.Remove(Node)
                        Next Node

                        ' New folders pass the same hidden filter as BuildTree.
                        For Each Folder In SubFolders
                            If m_showHiddenFolders Or Folder.IsHidden = False Then
                                thisRoot.Nodes.Add(MakeNode(Folder))
                            End If
                        Next Folder

                        ' New nodes were appended at the end, so when any were added the children
                        ' are copied out, sorted with CShItem.TagComparer and put back. A change
                        ' that only removes nodes keeps the existing order.
                        If SubFolders.Count > 0 Then
                            Dim nodes(thisRoot.Nodes.Count - 1) As TreeNode
                            thisRoot.Nodes.CopyTo(nodes, 0)
                            Array.Sort(nodes, New CShItem.TagComparer)
                            thisRoot.Nodes.Clear()
                            thisRoot.Nodes.AddRange(nodes)
                        End If

                    Catch e As Exception
                        Debug.WriteLine("Error in RefreshNode -- " & _
                            e.ToString & vbNewLine & e.StackTrace)
                    Finally
                        tv1.EndUpdate()
                    End Try
                End If
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Defers ShowTree through a worker thread and Invoke, so it runs on the UI thread after this
    ''' event has returned.
    ''' </summary>
    Private Sub tv1_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv1.VisibleChanged
        Dim newT As System.Threading.Thread
        newT = New Thread(AddressOf VisibleChanged1)
        newT.SetApartmentState(System.Threading.ApartmentState.STA)
        newT.Start()
    End Sub

    Public Sub VisibleChanged1()
        InvokeUnlessClosed(AddressOf ShowTree)
    End Sub

    ''' <summary>
    ''' Cancels collapsing the root while root lines are hidden; other nodes collapse normally.
    ''' </summary>
    Private Sub tv1_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tv1.BeforeCollapse
        Try
            Call ShowLoadingLabel()
            If _
             Not tv1.ShowRootLines AndAlso e.Node Is Root Then
                e.Cancel = True
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    Private Sub tv1_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv1.HandleCreated, Me.Load
        ' Also at Load: the tree's handle can exist before the host has set AllowDrop. A handle
        ' registered at both is revoked first, so the newest handler is the registered one.
        If AllowDrop AndAlso tv1.IsHandleCreated Then
            ShellDll.RevokeDragDrop(tv1.Handle)
            ' A new wrapper is made for each registration and kept in DragDropHandler, whose
            ' events the DragWrapper_ methods below handle.
            DragDropHandler = New TVDragWrapper(tv1)
            ShellDll.RegisterDragDrop(tv1.Handle, DragDropHandler)
        End If
    End Sub

    ''' <summary>
    ''' Revokes the registration made in tv1_HandleCreated. A non-zero result is only written to the
    ''' debug output.
    ''' </summary>
    Private Sub tv1_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv1.HandleDestroyed
        If AllowDrop Then
            Dim lRes As Integer
            lRes = ShellDll.RevokeDragDrop(tv1.Handle)
            If lRes <> 0 Then Debug.WriteLine("RevokeDragDrop returned " & lRes)
        End If
    End Sub

    ''' <summary>
    ''' Returns the deepest node that is an ancestor of CSI, expanding each node on the way, and
    ''' stops one level above the item because the loop runs while i is above 1. If PidlCount gives
    ''' 1 for the root and 3 for CSI, one step is taken and the child of Root above CSI is returned.
    ''' Non-folders give Nothing, and if no deeper ancestor is found the node reached so far is
    ''' returned.
    ''' </summary>
    Private Function FindAncestorNode(ByVal CSI As CShItem) As TreeNode
        Dim theNode As TreeNode

        theNode = Root

        Try
            Call ShowLoadingLabel()
            If Not CSI.IsFolder Then Return Nothing

            Dim i As Integer
            Dim tempNode As TreeNode
            Dim tempCSI As CShItem

            i = CShItem.PidlCount(CSI.PIDL) - CShItem.PidlCount(CType(theNode.Tag.pidl, IntPtr))
            Do While i > 1
                For Each tempNode In theNode.Nodes
                    tempCSI = CType(tempNode.Tag, CShItem)

                    If CShItem.IsAncestorOf(tempCSI, CSI, False) Then
                        theNode = tempNode
                        theNode.Expand()

                        i -= 1
                        GoTo nextLevel
                    End If
                Next

                'no deeper ancestor found: theNode is the closest one
                Return theNode
nextLevel:
            Loop
        Catch s As System.Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try

        Return theNode

    End Function

    ''' <summary>
    ''' Starts a shell drag for the dragged node's item. The item is offered as the item list
    ''' itself, as a Shell IDList Array stream when one could be built, and as a FileDrop path.
    ''' </summary>
    Private Sub tv1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tv1.ItemDrag
        Dim DragList As ArrayList
        Dim DragTreeItem As CShItem
        Dim dataObj As DataObject
        Dim effect As DragDropEffects
        Dim stream As IO.MemoryStream
        Dim arrayFiles() As String

        DragList = New ArrayList
        DragTreeItem = CType(CType(e.Item, TreeNode).Tag, CShItem)
        DragList.Add(DragTreeItem)

        stream = CProcDataObject.MakeShellIDArray(DragList)
        ReDim arrayFiles(0)
        arrayFiles(0) = DragTreeItem.Path

        dataObj = New DataObject

        With dataObj
            .SetData(DragList)
            If Not IsNothing(stream) Then .SetData("Shell IDList Array", True, stream)
            .SetData("FileDrop", True, arrayFiles)
        End With

        effect = tv1.DoDragDrop(dataObj, DragDropEffects.Copy Or DragDropEffects.Move)
        ' DoDragDrop returns only when the drag ends. The node above the item is then refreshed,
        ' so a move elsewhere shows up in the tree.
        RefreshNode(FindAncestorNode(DragTreeItem))

    End Sub

    ''' <summary>
    ''' DragWrapper_ShDragOver starts this with a 1200 ms interval when a collapsed node is hovered.
    ''' Leaving, dropping, moving to another node or its own first tick stops it, so it fires at
    ''' most once per hovered node.
    ''' </summary>
    Private WithEvents expandNodeTimer As New System.Windows.Forms.Timer

    Private Sub expandNodeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles expandNodeTimer.Tick
        'expandNodeTimer_Tick triggers when the timer interval (1.2 seconds) has passed since the 
        '  dragged object has crossed the node
        expandNodeTimer.Stop()

        If Not IsNothing(dropNode) _
         Then
            ' The drag-over handler is detached while the node expands, because ShowLoadingLabel
            ' pumps messages; drag-over notifications arriving meanwhile are not handled. The
            ' handler is attached again afterwards.
            RemoveHandler DragDropHandler.ShDragOver, AddressOf DragWrapper_ShDragOver

            Try
                Call ShowLoadingLabel()
                tv1.BeginUpdate()
                dropNode.Expand()
                dropNode.EnsureVisible()
            Finally
                tv1.EndUpdate()
                lblloading.Visible = False
                lblloading.SendToBack()
            End Try

            AddHandler DragDropHandler.ShDragOver, AddressOf Me.DragWrapper_ShDragOver
        End If

    End Sub

    Private Sub DragWrapper_ShDragEnter(ByVal Draglist As ArrayList, ByVal pDataObj As IntPtr, _
     ByVal grfKeyState As Integer, ByVal pdwEffect As Integer) _
     Handles DragDropHandler.ShDragEnter

    End Sub

    ''' <summary>
    ''' Clears the hover state so the timer cannot expand a node after the drag has left the tree.
    ''' </summary>
    Private Sub DragWrapper_ShDragLeave() Handles DragDropHandler.ShDragLeave
        expandNodeTimer.Stop()

        If Not IsNothing(dropNode) _
         Then ResetTreeviewNodeColor(dropNode)
        dropNode = Nothing

    End Sub

    Private dropNode As TreeNode

    ''' <summary>
    ''' Tracks the node under the cursor during a shell drag. Nothing clears the hover, the same
    ''' node leaves the running timer alone, and a new node gets scrolling, a highlight and a fresh
    ''' timer. Node arrives as Object, so its members are bound at run time.
    ''' </summary>
    Private Sub DragWrapper_ShDragOver(ByVal Node As Object, ByVal pt As System.Drawing.Point, ByVal grfKeyState As Integer, _
     ByVal pdwEffect As Integer) _
     Handles DragDropHandler.ShDragOver

        If IsNothing(Node) _
         Then
            'cursor left the node bounds during drag
            expandNodeTimer.Stop()

            If dropNode IsNot Nothing _
             Then
                ResetTreeviewNodeColor(dropNode)
                dropNode = Nothing
            End If
            Exit Sub
        ElseIf Node Is dropNode _
         Then
            'cursor entered different area in the same node: just exit
            Exit Sub
        Else
            'cursor entered a different node
            expandNodeTimer.Stop()
            Try
                Dim pteY As Integer
                tv1.BeginUpdate()

                ' pteY is the distance from the cursor to the bottom edge. With a height of 400,
                ' pt.Y 300 gives 100, which is in the lower half, so the next visible node is
                ' scrolled in; pt.Y 100 gives 300, and the previous node is scrolled in. At
                ' exactly the middle, or outside the box, neither happens.
                pteY = tv1.Height - pt.Y
                If pteY < tv1.Height / 2 And pteY > 0 Then
                    'cursor in the lower half of the treeview box

                    If Not IsNothing(Node) AndAlso Not Node.NextVisibleNode Is Nothing Then
                        Node.NextVisibleNode.EnsureVisible()
                    End If

                ElseIf pteY > tv1.Height / 2 And pteY < tv1.Height Then
                    'cursor in the upper half of the treeview box

                    If Not IsNothing(Node) AndAlso Not Node.PrevVisibleNode Is Nothing Then
                        Node.PrevVisibleNode.EnsureVisible()
                    End If

                End If

                ' Before highlighting, all colours are reset starting from tv1.Nodes(0), so only
                ' one node stays highlighted.
                If Not Node.BackColor.Equals(SystemColors.Highlight) Then
                    'highlight the node under the cursor
                    ResetTreeviewNodeColor(tv1.Nodes(0))

                    Node.BackColor = SystemColors.Highlight
                    Node.ForeColor = SystemColors.HighlightText
                End If

            Finally
                tv1.EndUpdate()
            End Try

            dropNode = Node

            ' Only a collapsed node starts the timer, and expandNodeTimer_Tick expands it when the
            ' timer fires.
            If Not dropNode.IsExpanded Then
                expandNodeTimer.Interval = 1200
                expandNodeTimer.Start()
            End If
        End If


    End Sub

    ''' <summary>
    ''' After a drop, the highlight is cleared and the parent node of each dropped folder is
    ''' refreshed, so a moved folder disappears from its old place.
    ''' </summary>
    Private Sub DragWrapper_ShDragDrop(ByVal DragList As ArrayList, ByVal Node As Object, _
     ByVal grfKeyState As Integer, ByVal pdwEffect As Integer) _
     Handles DragDropHandler.ShDragDrop

        expandNodeTimer.Stop()

        If dropNode IsNot Nothing _
         Then
            ResetTreeviewNodeColor(dropNode)
        Else
            ResetTreeviewNodeColor(tv1.Nodes(0))
        End If

        For Each CSI As CShItem In DragList
            If CSI.IsFolder Then
                RefreshNode(FindAncestorNode(CSI))
            End If
        Next

        ' When the drop target is the selected node, running AfterSelect again refreshes it and
        ' refills the list; otherwise only the target node is refreshed.
        If tv1.SelectedNode Is dropNode Then
            tv1_AfterSelect(tv1, New TreeViewEventArgs(tv1.SelectedNode, TreeViewAction.Unknown))
        Else

            RefreshNode(dropNode)

            ' For an effect other than Copy or Link, the list is refilled when the selected node
            ' is an ancestor of the first dragged item, since that item may have left the folder
            ' being shown.
            If Not pdwEffect = DragDropEffects.Copy AndAlso Not pdwEffect = DragDropEffects.Link Then
                If DragList.Count > 0 Then
                    If Not IsNothing(tv1.SelectedNode) Then
                        Dim selection As CShItem
                        Dim dragitem As CShItem
                        selection = CType(tv1.SelectedNode.Tag(), CShItem)
                        dragitem = CType(DragList(0), CShItem)
                        If CShItem.IsAncestorOf(selection, dragitem, False) Then
                            tv1_AfterSelect(tv1, New TreeViewEventArgs(tv1.SelectedNode, TreeViewAction.Unknown))

                        End If
                    End If
                End If
            End If

        End If

        dropNode = Nothing
    End Sub

    ''' <summary>
    ''' Clears custom colours on the node and on the children of expanded nodes, recursing only
    ''' through expanded ones, since children of collapsed nodes are not displayed. Color.Empty
    ''' makes a node use the tree's own colours again.
    ''' </summary>
    Private Sub ResetTreeviewNodeColor(ByVal node As TreeNode)
        'recursively reset all background and foreground colors of the children nodes
        If Not node.BackColor.Equals(Color.Empty) Then
            node.BackColor = Color.Empty
            node.ForeColor = Color.Empty
        End If

        If Not node.FirstNode Is Nothing AndAlso node.IsExpanded Then
            For Each child As TreeNode In node.Nodes
                If Not child.BackColor.Equals(Color.Empty) Then
                    child.BackColor = Color.Empty
                    child.ForeColor = Color.Empty
                End If

                If Not child.FirstNode Is Nothing AndAlso child.IsExpanded Then
                    ResetTreeviewNodeColor(child)
                End If
            Next
        End If
    End Sub

#End Region

#Region " DoEvents "

    Private selectedPath As String
    Private processQueueThread As Thread
    ''' <summary>
    ''' Each call aborts the previous queue thread and starts a new one. On the first call there is
    ''' no thread yet, and the resulting exception is absorbed by the empty Catch. FillListView
    ''' keeps adding rows only while the thread referenced here is alive.
    ''' </summary>
    Public Sub AfterNodeSelect(ByVal pathName As String, ByVal CSI As CShItem) Handles Me.ExpTreeNodeSelected

        selectedPath = pathName
        AnotherCSI = CSI
        Try
            If processQueueThread.IsAlive = True Then
                processQueueThread.Abort()
            End If
        Catch ex As Exception

        End Try
        processQueueThread = New Thread(AddressOf AfterSelect1)
        processQueueThread.Start()
    End Sub

    ''' <summary>
    ''' Shows the loading label and paints it at once. Application.DoEvents then processes pending
    ''' messages, so any caller can be re-entered by other events before it continues. The callers
    ''' here hide the label again in their Finally blocks.
    ''' </summary>
    Private Sub ShowLoadingLabel()
        lblloading.Visible = True
        lblloading.BringToFront()
        lblloading.Update()
        Application.DoEvents()
    End Sub

    Public Sub AfterSelect1()
        InvokeUnlessClosed(AddressOf FillListView)
    End Sub



    ''' <summary>
    ''' Acts on the list's first selected item after a click that lands on an item. A right click on
    ''' a folder makes it the new RootItem, and a left click expands the tree down to it; clicks on
    ''' files or with other buttons change nothing.
    ''' </summary>
    Private Sub m_ChildListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ChildListView.MouseUp
        Try
            Call ShowLoadingLabel()
            Dim SelectedItem As ListViewItem = m_ChildListView.GetItemAt(e.X, e.Y)
            If IsNothing(SelectedItem) Then
                Exit Sub
            ElseIf Not IsNothing(m_ChildListView.SelectedItems) _
             AndAlso m_ChildListView.SelectedItems.Count >= 1 Then
                Dim SelectedCSI As CShItem = CType(m_ChildListView.SelectedItems(0).Tag, CShItem)

                If SelectedCSI.IsFolder Then
                    If e.Button = MouseButtons.Right Then
                        Event1.WaitOne()

                        Me.RootItem = SelectedCSI

                    ElseIf e.Button = MouseButtons.Left Then
                        Event1.WaitOne()

                        Call ExpandANode(SelectedCSI)
                    End If
                End If
            End If

        Catch ex As Exception

        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

#End Region

#Region " ListView "

    ''' <summary>
    ''' Does nothing when no list view is attached.
    ''' </summary>
    Public Sub setView(ByVal ListViewType As ViewType)
        Try
            Call ShowLoadingLabel()
            If IsNothing(m_ChildListView) Then
                Exit Sub
            End If

            Select Case ListViewType
                Case ViewType.Details
                    m_ChildListView.View = View.Details
                    ' Columns are set anew on each call, in the order Name, Size, Type, Modified,
                    ' to match the subitems filled in AfterSelect. A width of -2 sizes each column
                    ' to its header.
                    m_ChildListView.Columns.Clear()
                    m_ChildListView.Columns.Add("Name", -2, HorizontalAlignment.Left)
                    m_ChildListView.Columns.Add("Size", -2, HorizontalAlignment.Right)
                    m_ChildListView.Columns.Add("Type", -2, HorizontalAlignment.Left)
                    m_ChildListView.Columns.Add("Modified", -2, HorizontalAlignment.Right)
                    'creates the listbox icons in memory
                    SystemImageListManager.SetListViewImageList(m_ChildListView, False, False)
                    Exit Sub
                    ' The list view control aligns list view items to the left. no details, icons small.        
                Case ViewType.List
                    m_ChildListView.View = View.List
                    SystemImageListManager.SetListViewImageList(m_ChildListView, False, False)
                    Exit Sub
                Case ViewType.SmallIcons
                    m_ChildListView.View = View.SmallIcon
                    SystemImageListManager.SetListViewImageList(m_ChildListView, False, False)
                    Exit Sub
                Case ViewType.LargeIcons
                    m_ChildListView.View = View.LargeIcon
                    ' LargeIcons and Tile pass True as the first argument of SetListViewImageList;
                    ' the other views pass False.
                    SystemImageListManager.SetListViewImageList(m_ChildListView, True, False)
                    Exit Sub
                Case ViewType.Tile
                    m_ChildListView.View = View.Tile
                    SystemImageListManager.SetListViewImageList(m_ChildListView, True, False)
                    Exit Sub
            End Select
        Catch ex As Exception

        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Sets each list item's icon from the CShItem in its Tag, calling DoEvents after each one so
    ''' the window stays responsive.
    ''' </summary>
    Private Sub LoadIcons()
        Try
            Dim li As ListViewItem
            lblloading.Text = "Adding..."
            lblloading.Update()
            For Each li In m_ChildListView.Items
                'set the listviewitem image index
                li.ImageIndex = SystemImageListManager.GetIconIndex(CType(li.Tag, CShItem), False, False)
                Application.DoEvents()
            Next
        Catch ex As Exception
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background worker's thread and hands AfterSelect to the UI thread with Invoke,
    ''' blocking the worker until the fill finishes.
    ''' </summary>
    Private Sub bg_worker_addinlistview_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bg_worker_addinlistview.DoWork
        Me.Invoke(New MethodInvoker(AddressOf AfterSelect))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after tv1_AfterSelect. It refreshes the selected node's children, then
    ''' raises ExpTreeNodeSelected, which starts the list fill through AfterNodeSelect.
    ''' </summary>
    Private Sub RefreshSelectedNode()
        Try
            Call ShowLoadingLabel()

            ' When the root is selected and root lines are hidden, ShowRootLines is turned on only
            ' for the refresh and off again, inside BeginUpdate and EndUpdate so the switch is not
            ' painted.
            If AnotherCSI Is Root.Tag AndAlso Not tv1.ShowRootLines Then
                With tv1
                    Try
                        .BeginUpdate()
                        .ShowRootLines = True

                        RefreshNode(anotherNode)

                        .ShowRootLines = False
                    Finally
                        .EndUpdate()
                    End Try
                End With
            Else
                RefreshNode(anotherNode)
            End If

            ' ExpTreeNodeSelected is not raised while RefreshTree rebuilds the tree.
            If EnableEventPost Then
                ' For a Path that starts with a colon, the display name is passed instead of the
                ' path.
                If AnotherCSI.Path.StartsWith(":") Then
                    RaiseEvent ExpTreeNodeSelected(AnotherCSI.DisplayName, AnotherCSI)
                Else
                    RaiseEvent ExpTreeNodeSelected(AnotherCSI.Path, AnotherCSI)
                End If

            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after each visibility change. When the tree is visible, it attaches
    ''' the system image list and expands the root and the selection; with nothing selected it
    ''' selects the root, which starts the usual AfterSelect path.
    ''' </summary>
    Private Sub ShowTree()
        'VisibleChanged
        Try
            Call ShowLoadingLabel()
            If tv1.Visible Then
                SystemImageListManager.SetTreeViewImageList(tv1, False)

                If Not Root Is Nothing Then
                    Root.Expand()

                    If Not IsNothing(tv1.SelectedNode) Then
                        tv1.SelectedNode.Expand()
                    Else
                        tv1.SelectedNode = Root
                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the list view for AnotherCSI with folders first and then files, each group sorted on
    ''' its own, and Name, Size, Type and Modified on every row. For the item whose display name
    ''' equals CShItem.strMyComputer, only folders are read.
    ''' </summary>
    Private Sub FillListView()
        'After Select
        Try
            Call ShowLoadingLabel()
            If IsNothing(m_ChildListView) Then
                Label1.Visible = True
                Exit Sub
            Else
                Label1.Visible = False
            End If
            Dim directories As New ArrayList()
            Dim files As New ArrayList()
            LastSelectedCSI = AnotherCSI
            lblloading.Text = "      Loading Directory..."
            lblloading.Update()
            Dim totalItems As Integer
            If AnotherCSI.DisplayName.Equals(CShItem.strMyComputer) Then
                directories = AnotherCSI.GetDirectories(True)
            Else
                directories = AnotherCSI.GetDirectories(True)
                Application.DoEvents()
                files = AnotherCSI.GetFiles()

            End If

            totalItems = directories.Count + files.Count
            ' With no folders and no files, the list is cleared and zero counts go to the status
            ' label.
            If totalItems > 0 Then
                directories.Sort()
                files.Sort()

                'combine file system item array sorted alphabetically
                Dim combinedArray As New ArrayList(totalItems)
                combinedArray.AddRange(directories)
                combinedArray.AddRange(files)

                'add items in listview
                If processQueueThread.IsAlive = True Then
                    m_ChildListView.Items.Clear()
                    For Each item As CShItem In combinedArray
                        Dim newItem As New ListViewItem(item.DisplayName)

                        With newItem
                            ' Size is shown only for file system items that are neither disks nor
                            ' folders. Lengths above 1024 are divided by 1024 and shown in
                            ' kilobytes, so 1536 bytes shows as 2 KB; 1024 bytes or fewer show in
                            ' bytes, such as 1024 Bytes.
                            If Not item.IsDisk And item.IsFileSystem And Not item.IsFolder Then
                                If item.Length > 1024 Then
                                    .SubItems.Add(Format(item.Length / 1024, "#,### KB"))
                                Else
                                    .SubItems.Add(Format(item.Length, "##0 Bytes"))
                                End If
                            Else
                                .SubItems.Add("")
                            End If
                            .SubItems.Add(item.TypeName)
                            ' Disks, and items whose LastWriteTime equals noWriteTime, get an
                            ' empty Modified cell.
                            If item.IsDisk Then
                                .SubItems.Add("")
                            ElseIf DateTime.Compare(item.LastWriteTime, noWriteTime) = 0 Then
                                .SubItems.Add("")
                            Else
                                .SubItems.Add(item.LastWriteTime)
                            End If

                            .Tag = item
                            ' Name is the item's path, so a row can be found by path through the
                            ' Items collection's key lookup.
                            .Name = item.Path
                        End With

                        'set the listviewitem image index
                        newItem.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)

                        If processQueueThread.IsAlive = True Then
                            m_ChildListView.Items.Add(newItem)
                            If lblloading.Visible = False Then ShowLoadingLabel()
                            lblloading.Text = "Adding..."
                            lblloading.Update()
                            Application.DoEvents()
                        Else
                            Exit For
                        End If
                    Next
                End If
                ' The label text is reset for the next fill before Finally hides the label.
                lblloading.Text = "      Loading Directory..."
            Else
                m_ChildListView.Items.Clear()
            End If

            'Updating StatusLabel
            If m_useLabel = True Then
                If Not IsNothing(m_StatusLabel) Then
                    ' The text reads, for example, "C:\Data      '3' Directories       '12'
                    ' Files". selectedPath is set only by AfterNodeSelect.
                    m_StatusLabel.Text = selectedPath & "      '" & CStr(directories.Count) & _
                    "' Directories       '" & CStr(files.Count) & "' Files"
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the list the same way as FillListView, but adds every row without checking the queue
    ''' thread. It is reached through the background worker's DoWork and Invoke.
    ''' </summary>
    Private Sub AfterSelect()
        'After Select
        Try
            Call ShowLoadingLabel()
            If IsNothing(m_ChildListView) Then
                Label1.Visible = True
                Exit Sub
            Else
                Label1.Visible = False
            End If
            Dim directories As New ArrayList()
            Dim files As New ArrayList()
            LastSelectedCSI = AnotherCSI
            lblloading.Text = "      Loading Directory..."
            lblloading.Update()
            Dim totalItems As Integer
            If AnotherCSI.DisplayName.Equals(CShItem.strMyComputer) Then
                directories = AnotherCSI.GetDirectories(True)
            Else
                directories = AnotherCSI.GetDirectories(True)
                Application.DoEvents()
                files = AnotherCSI.GetFiles()

            End If

            totalItems = directories.Count + files.Count
            If totalItems > 0 Then
                directories.Sort()
                files.Sort()

                'combine file system item array sorted alphabetically
                Dim combinedArray As New ArrayList(totalItems)
                combinedArray.AddRange(directories)
                combinedArray.AddRange(files)

                'add items in listview
                m_ChildListView.Items.Clear()
                For Each item As CShItem In combinedArray
                    Dim newItem As New ListViewItem(item.DisplayName)

                    With newItem
                        If Not item.IsDisk And item.IsFileSystem And Not item.IsFolder Then
                            If item.Length > 1024 Then
                                .SubItems.Add(Format(item.Length / 1024, "#,### KB"))
                            Else
                                .SubItems.Add(Format(item.Length, "##0 Bytes"))
                            End If
                        Else
                            .SubItems.Add("")
                        End If
                        .SubItems.Add(item.TypeName)
                        If item.IsDisk Then
                            .SubItems.Add("")
                        ElseIf DateTime.Compare(item.LastWriteTime, noWriteTime) = 0 Then
                            .SubItems.Add("")
                        Else
                            .SubItems.Add(item.LastWriteTime)
                        End If

                        .Tag = item
                        .Name = item.Path
                    End With

                    'set the listviewitem image index
                    newItem.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)

                    m_ChildListView.Items.Add(newItem)
                    If lblloading.Visible = False Then ShowLoadingLabel()
                    lblloading.Text = "Adding..."
                    lblloading.Update()
                    Application.DoEvents()
                Next

                lblloading.Text = "      Loading Directory..."
            Else
                m_ChildListView.Items.Clear()
            End If

            'Updating StatusLabel
            If m_useLabel = True Then
                If Not IsNothing(m_StatusLabel) Then
                    m_StatusLabel.Text = selectedPath & "      '" & CStr(directories.Count) & _
                    "' Directories       '" & CStr(files.Count) & "' Files"
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
        Finally
            lblloading.Visible = False
            lblloading.SendToBack()
        End Try
    End Sub

#End Region


End Class
