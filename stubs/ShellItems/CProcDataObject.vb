' Stand-in for the Windows shell library: the "Shell IDList Array" (CIDA) of dragged items, that
' is the item count, the offsets of the ID lists, the common parent's ID list, then each item's
' ID list relative to that parent.
Public Class CProcDataObject

    Public Shared Function MakeShellIDArray(ByVal items As ArrayList) As MemoryStream
        Dim parent As String() = CType(items(0), CShItem).IDs
        Dim depth As Integer = parent.Length
        Dim lists As New List(Of Byte())
        Dim stream As New MemoryStream
        Dim writer As New BinaryWriter(stream)

        ' The parent is the longest ID list that begins every item's and leaves each a level.
        For Each item As CShItem In items
            depth = Math.Min(depth, Math.Max(item.IDs.Length - 1, 0))
            For i As Integer = 0 To depth - 1
                If item.IDs(i) <> parent(i) Then
                    depth = i
                    Exit For
                End If
            Next
        Next
        lists.Add(CShItem.IDList(parent, 0, depth))
        For Each item As CShItem In items
            lists.Add(CShItem.IDList(item.IDs, depth, item.IDs.Length - depth))
        Next

        writer.Write(items.Count)
        Dim offset As Integer = 4 * (lists.Count + 1)
        For Each list As Byte() In lists
            writer.Write(offset)
            offset += list.Length
        Next
        For Each list As Byte() In lists
            writer.Write(list)
        Next
        writer.Flush()
        stream.Position = 0
        Return stream
    End Function

End Class
