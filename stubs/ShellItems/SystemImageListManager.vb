' Stand-in for the Windows shell library: the system image list, here one small (16 px) and one
' large (32 px) ImageList with plain drawn images, in the same order in both.
Public Class SystemImageListManager

    Private Const FolderIcon As Integer = 0
    Private Const OpenFolderIcon As Integer = 1
    Private Const FileIcon As Integer = 2
    Private Const DiskIcon As Integer = 3
    Private Shared m_Small As ImageList
    Private Shared m_Large As ImageList

    Private Shared Function MakeList(ByVal size As Integer) As ImageList
        Dim list As New ImageList
        list.ColorDepth = ColorDepth.Depth32Bit
        list.ImageSize = New Size(size, size)
        For Each fill As Color In New Color() {Color.Goldenrod, Color.Gold, Color.White, Color.Silver}
            Dim image As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(image), brush As New SolidBrush(fill)
                g.FillRectangle(brush, size \ 8, size \ 4, size * 3 \ 4, size \ 2)
                g.DrawRectangle(Pens.DimGray, size \ 8, size \ 4, size * 3 \ 4, size \ 2)
            End Using
            list.Images.Add(image)
        Next
        Return list
    End Function

    Private Shared Function GetList(ByVal large As Boolean) As ImageList
        If m_Small Is Nothing Then
            m_Small = MakeList(16)
            m_Large = MakeList(32)
        End If
        Return If(large, m_Large, m_Small)
    End Function

    ''' <summary>
    ''' Gives one of four fixed indexes by kind of item and ignores large. The system image list
    ''' gives each file type its own shell icon.
    ''' </summary>
    Public Shared Function GetIconIndex(ByVal item As CShItem, ByVal open As Boolean, ByVal large As Boolean) As Integer
        If item.IsDisk Then Return DiskIcon
        If Not item.IsFolder Then Return FileIcon
        Return If(open, OpenFolderIcon, FolderIcon)
    End Function

    Public Shared Sub SetTreeViewImageList(ByVal tree As TreeView, ByVal large As Boolean)
        tree.ImageList = GetList(large)
    End Sub

    Public Shared Sub SetListViewImageList(ByVal list As ListView, ByVal large As Boolean, ByVal forceLoad As Boolean)
        If large Then
            list.LargeImageList = GetList(True)
        Else
            list.SmallImageList = GetList(False)
        End If
    End Sub

End Class
