' Stand-in for the Windows shell library: an item of the shell namespace, read from System.IO.
' Desktop is the root; its children are My Computer and the desktop directory's subfolders. My
' Computer is a virtual folder holding the file system's roots, so every folder on disk is reached
' through it. An item's ID list holds one name per level below Desktop; virtual ones start "::".
Imports System.Runtime.InteropServices

Public Class CShItem
    Implements IComparable

    Public Shared ReadOnly strMyComputer As String = "My Computer"
    Private Const Virtual As String = "::"

    Private m_IDs As String()
    Private m_Dir As String
    Private m_Path As String
    Private m_DisplayName As String
    Private m_TypeName As String
    Private m_IsFolder As Boolean
    Private m_IsFileSystem As Boolean
    Private m_IsDisk As Boolean
    Private m_IsRemovable As Boolean
    Private m_IsHidden As Boolean
    Private m_Length As Long
    Private m_LastWriteTime As DateTime
    Private m_Directories As ArrayList
    Private m_PIDL As IntPtr

    ' A virtual folder: its contents are those of folder dir on disk, if any.
    Private Sub New(ByVal ids As String(), ByVal name As String, ByVal dir As String)
        m_IDs = ids
        m_DisplayName = name
        m_Path = Virtual & name
        m_Dir = dir
        m_TypeName = "System Folder"
        m_IsFolder = True
    End Sub

    ' A disk, folder or file on the file system.
    Private Sub New(ByVal ids As String(), ByVal path As String)
        Dim info As FileSystemInfo
        m_IDs = ids
        m_Path = path
        m_IsFileSystem = True
        m_IsFolder = Directory.Exists(path)
        m_IsDisk = ids.Length = 2 AndAlso ids(0) = Virtual & strMyComputer
        If m_IsFolder Then
            m_Dir = path
            info = New DirectoryInfo(path)
            m_TypeName = "File Folder"
        Else
            info = New FileInfo(path)
            m_TypeName = If(info.Extension = "", "File", info.Extension.Substring(1).ToUpper() & " File")
        End If
        ' A disk's display name here is its root path, such as C:\. The Windows shell shows the
        ' volume label with the drive letter instead.
        m_DisplayName = If(m_IsDisk, path, info.Name)
        ' Names starting with a dot count as hidden here too. The Windows shell does not do this;
        ' it goes only by the Hidden attribute.
        m_IsHidden = Not m_IsDisk AndAlso m_DisplayName.StartsWith(".")
        Try
            m_IsHidden = m_IsHidden OrElse (info.Attributes And FileAttributes.Hidden) <> 0
            m_LastWriteTime = info.LastWriteTime
            If Not m_IsFolder Then m_Length = CType(info, FileInfo).Length
        Catch
        End Try
        If m_IsDisk Then
            m_TypeName = "Local Disk"
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                If drive.Name = path Then m_IsRemovable = drive.DriveType = DriveType.Removable OrElse drive.DriveType = DriveType.CDRom
            Next
        End If
    End Sub

    Protected Overrides Sub Finalize()
        If m_PIDL <> IntPtr.Zero Then Marshal.FreeHGlobal(m_PIDL)
        MyBase.Finalize()
    End Sub

    Public Shared Function GetCShItem(ByVal path As String) As CShItem
        If Not (File.Exists(path) OrElse Directory.Exists(path)) Then Return Nothing
        Dim full As String = IO.Path.GetFullPath(path)
        Dim root As String = IO.Path.GetPathRoot(full)
        Dim ids As New List(Of String) From {Virtual & strMyComputer, root}
        ids.AddRange(full.Substring(root.Length).Split(New Char() {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries))
        Return New CShItem(ids.ToArray(), root & String.Join(IO.Path.DirectorySeparatorChar, ids.GetRange(2, ids.Count - 2)))
    End Function

    Public Shared Function GetCShItem(ByVal id As ShellDll.CSIDL) As CShItem
        Dim folder As String = ""
        Select Case id
            Case ShellDll.CSIDL.DESKTOP
                Return New CShItem(New String() {}, "Desktop", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            Case ShellDll.CSIDL.DRIVES
                Return New CShItem(New String() {Virtual & strMyComputer}, strMyComputer, Nothing)
        End Select
        Try
            folder = Environment.GetFolderPath(CType(id, Environment.SpecialFolder))
        Catch
        End Try
        If folder <> "" AndAlso Directory.Exists(folder) Then Return GetCShItem(folder)
        ' Special folders such as CONTROLS or PRINTERS, which have no folder on disk, come back
        ' here as virtual folders that are always empty. The Windows shell lists their virtual
        ' items.
        Return New CShItem(New String() {Virtual & id.ToString()}, id.ToString(), Nothing)
    End Function

    Friend ReadOnly Property IDs() As String()
        Get
            Return m_IDs
        End Get
    End Property

    ' The ID list: a 2-byte size and the name's UTF-8 bytes per level, then a 2-byte zero.
    Friend Shared Function IDList(ByVal ids As String(), ByVal first As Integer, ByVal count As Integer) As Byte()
        Dim stream As New MemoryStream
        For i As Integer = first To first + count - 1
            Dim name As Byte() = Text.Encoding.UTF8.GetBytes(ids(i))
            stream.Write(BitConverter.GetBytes(CUShort(name.Length + 2)), 0, 2)
            stream.Write(name, 0, name.Length)
        Next
        stream.Write(New Byte() {0, 0}, 0, 2)
        Return stream.ToArray()
    End Function

    Public ReadOnly Property PIDL() As IntPtr
        Get
            If m_PIDL = IntPtr.Zero Then
                Dim bytes As Byte() = IDList(m_IDs, 0, m_IDs.Length)
                m_PIDL = Marshal.AllocHGlobal(bytes.Length)
                Marshal.Copy(bytes, 0, m_PIDL, bytes.Length)
            End If
            Return m_PIDL
        End Get
    End Property

    Public Shared Function PidlCount(ByVal pidl As IntPtr) As Integer
        Dim count As Integer = 0
        Dim offset As Integer = 0
        Dim size As Integer = Marshal.ReadInt16(pidl, offset) And &HFFFF
        Do While size <> 0
            count += 1
            offset += size
            size = Marshal.ReadInt16(pidl, offset) And &HFFFF
        Loop
        Return count
    End Function

    Public Shared Function IsAncestorOf(ByVal ancestor As CShItem, ByVal item As CShItem, ByVal fParent As Boolean) As Boolean
        If ancestor.m_IDs.Length > item.m_IDs.Length Then Return False
        If fParent AndAlso ancestor.m_IDs.Length <> item.m_IDs.Length - 1 Then Return False
        For i As Integer = 0 To ancestor.m_IDs.Length - 1
            If ancestor.m_IDs(i) <> item.m_IDs(i) Then Return False
        Next
        Return True
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As CShItem = TryCast(obj, CShItem)
        Return other IsNot Nothing AndAlso other.m_IDs.Length = m_IDs.Length AndAlso IsAncestorOf(Me, other, False)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return String.Join(vbNullChar, m_IDs).GetHashCode()
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(m_DisplayName, CType(obj, CShItem).m_DisplayName, True)
    End Function

    Public Class TagComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return CType(CType(x, TreeNode).Tag, CShItem).CompareTo(CType(y, TreeNode).Tag)
        End Function
    End Class

    Public ReadOnly Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return m_Path
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            Return m_TypeName
        End Get
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return m_IsFolder
        End Get
    End Property

    Public ReadOnly Property IsFileSystem() As Boolean
        Get
            Return m_IsFileSystem
        End Get
    End Property

    Public ReadOnly Property IsDisk() As Boolean
        Get
            Return m_IsDisk
        End Get
    End Property

    Public ReadOnly Property IsRemovable() As Boolean
        Get
            Return m_IsRemovable
        End Get
    End Property

    Public ReadOnly Property IsHidden() As Boolean
        Get
            Return m_IsHidden
        End Get
    End Property

    Public ReadOnly Property Length() As Long
        Get
            Return m_Length
        End Get
    End Property

    Public ReadOnly Property LastWriteTime() As DateTime
        Get
            Return m_LastWriteTime
        End Get
    End Property

    Public ReadOnly Property HasSubFolders() As Boolean
        Get
            If Not m_IsFileSystem Then Return ReadDirectories().Count > 0
            Try
                Return m_IsFolder AndAlso Directory.EnumerateDirectories(m_Path).GetEnumerator().MoveNext()
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Function GetDirectories(ByVal doRefresh As Boolean) As ArrayList
        If doRefresh OrElse m_Directories Is Nothing Then m_Directories = ReadDirectories()
        Return New ArrayList(m_Directories)
    End Function

    Public Function GetFiles() As ArrayList
        Return ReadItems(False)
    End Function

    ' Re-reads the subfolders and tells whether they differ from those read before.
    Public Function RefreshDirectories() As Boolean
        Dim before As ArrayList = m_Directories
        m_Directories = ReadDirectories()
        If before Is Nothing OrElse before.Count <> m_Directories.Count Then Return True
        For Each item As CShItem In m_Directories
            If Not before.Contains(item) Then Return True
        Next
        Return False
    End Function

    Private Function ReadDirectories() As ArrayList
        Dim list As ArrayList = ReadItems(True)
        If m_IDs.Length = 0 Then
            list.Add(GetCShItem(ShellDll.CSIDL.DRIVES))
        ElseIf m_IDs.Length = 1 AndAlso m_DisplayName = strMyComputer Then
            For Each root As String In DriveInfo.GetDrives().Select(Function(drive) IO.Path.GetPathRoot(drive.Name)).Distinct()
                list.Add(GetCShItem(root))
            Next
        End If
        Return list
    End Function

    ' The subfolders, or the files, of the folder on disk behind this item; none if unreadable.
    Private Function ReadItems(ByVal folders As Boolean) As ArrayList
        Dim list As New ArrayList
        Try
            If m_Dir = "" OrElse Not Directory.Exists(m_Dir) Then Return list
            For Each entry As String In If(folders, Directory.GetDirectories(m_Dir), Directory.GetFiles(m_Dir))
                Dim ids As New List(Of String)(m_IDs)
                ids.Add(IO.Path.GetFileName(entry))
                list.Add(New CShItem(ids.ToArray(), entry))
            Next
        Catch
        End Try
        Return list
    End Function

End Class
