' Stands in for the host game's media archives: writes a GCF archive (version 1.6) in the layout
' MFCore's CUtilityGCF reads: header, block entries, fragmentation map, directory (entries,
' names, info, map), checksums, data block header, then the data blocks.
Imports System.Text

Public Class CGCFWriter

    Private Const C_BLOCKSIZE As Integer = 8192
    Private Const C_FLAGFILE As Integer = &H4000
    Private Const C_FRAGMENTEND As Integer = &HFFFF

    Private Class CItem
        Public m_index As Integer
        Public m_name As String
        Public m_parent As Integer
        Public m_children As New List(Of Integer)
        Public m_data() As Byte             ' Nothing for a folder
        Public m_blockEntry As Integer
        Public m_firstBlock As Integer
    End Class

    Private ReadOnly m_items As New List(Of CItem)
    Private ReadOnly m_cacheId As Integer

    Public Sub New(ByVal cacheId As Integer)
        m_cacheId = cacheId
        Dim root As New CItem
        root.m_index = 0
        root.m_name = ""
        root.m_parent = -1
        m_items.Add(root)
    End Sub

    ''' <summary>
    ''' filePath is relative to the archive's root, with forward slashes: "sound/ui/click.wav".
    ''' </summary>
    Public Sub AddFile(ByVal filePath As String, ByVal data() As Byte)
        Dim parts() As String = filePath.Split("/"c)
        Dim parent As Integer = 0
        For i As Integer = 0 To parts.Length - 2
            parent = Child(parent, parts(i), True)
        Next
        Dim leaf As Integer = Child(parent, parts(parts.Length - 1), False)
        m_items(leaf).m_data = data
    End Sub

    Private Function Child(ByVal parent As Integer, ByVal name As String, ByVal isFolder As Boolean) As Integer
        For Each c As Integer In m_items(parent).m_children
            If m_items(c).m_name = name Then Return c
        Next
        Dim item As New CItem
        item.m_index = m_items.Count
        item.m_name = name
        item.m_parent = parent
        If Not isFolder Then item.m_data = New Byte() {}
        m_items.Add(item)
        m_items(parent).m_children.Add(m_items.Count - 1)
        Return m_items.Count - 1
    End Function

    Private Shared Function BlocksFor(ByVal size As Integer) As Integer
        Return Math.Max(1, (size + C_BLOCKSIZE - 1) \ C_BLOCKSIZE)
    End Function

    ''' <summary>
    ''' Each file gets one block entry and a run of consecutive data blocks chained through the
    ''' fragmentation map. There are as many block entries as data blocks, which is the count the
    ''' reader takes for both; the directory map gives each file its block entry, and a folder
    ''' the block count.
    ''' </summary>
    Public Sub Write(ByVal fileName As String)
        ' directory entries in depth-first order, so a folder's items follow it
        Dim order As New List(Of Integer)
        Dim stack As New Stack(Of Integer)
        stack.Push(0)
        While stack.Count > 0
            Dim i As Integer = stack.Pop()
            order.Add(i)
            For k As Integer = m_items(i).m_children.Count - 1 To 0 Step -1
                stack.Push(m_items(i).m_children(k))
            Next
        End While
        Dim indexOf As New Dictionary(Of Integer, Integer)
        For d As Integer = 0 To order.Count - 1
            indexOf(order(d)) = d
        Next

        Dim files As New List(Of CItem)
        Dim blockCount As Integer = 0
        For Each i As Integer In order
            Dim item As CItem = m_items(i)
            If item.m_data IsNot Nothing Then
                item.m_blockEntry = files.Count
                item.m_firstBlock = blockCount
                blockCount += BlocksFor(item.m_data.Length)
                files.Add(item)
            End If
        Next
        Dim itemCount As Integer = order.Count

        ' names
        Dim names As New MemoryStream
        Dim nameOffsets(itemCount - 1) As Integer
        For d As Integer = 0 To itemCount - 1
            nameOffsets(d) = CInt(names.Length)
            Dim b() As Byte = Encoding.ASCII.GetBytes(m_items(order(d)).m_name)
            names.Write(b, 0, b.Length)
            names.WriteByte(0)
        Next
        While names.Length Mod 4 <> 0
            names.WriteByte(0)
        End While

        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)

        ' header
        bw.Write(1)                                 ' always 1
        bw.Write(1) : bw.Write(6)                   ' major, minor version
        bw.Write(m_cacheId)
        bw.Write(0)                                 ' last version played
        bw.Write(0) : bw.Write(0)
        bw.Write(0)                                 ' file size, patched below
        bw.Write(C_BLOCKSIZE)
        bw.Write(blockCount)
        bw.Write(0)

        ' block entry header and block entries
        WriteWithChecksum(bw, {blockCount, blockCount, 0, 0, 0, 0, 0})
        For e As Integer = 0 To blockCount - 1
            If e < files.Count Then
                Dim f As CItem = files(e)
                bw.Write(&H8000)                    ' used
                bw.Write(0)                         ' file data offset
                bw.Write(f.m_data.Length)
                bw.Write(f.m_firstBlock)
                bw.Write(blockCount)                ' next block entry: none
                bw.Write(blockCount)                ' previous block entry: none
                bw.Write(indexOf(f.m_index))
            Else
                For k As Integer = 1 To 7 : bw.Write(0) : Next
            End If
        Next

        ' fragmentation map
        bw.Write(blockCount)
        bw.Write(blockCount)                        ' first unused
        bw.Write(0)                                 ' terminator is 0xFFFF
        bw.Write(blockCount + blockCount)           ' checksum
        Dim nextBlock(blockCount - 1) As Integer
        For Each f As CItem In files
            Dim n As Integer = BlocksFor(f.m_data.Length)
            For k As Integer = 0 To n - 1
                nextBlock(f.m_firstBlock + k) = If(k = n - 1, C_FRAGMENTEND, f.m_firstBlock + k + 1)
            Next
        Next
        For Each n As Integer In nextBlock
            bw.Write(n)
        Next

        ' directory: header, entries, names, info2 entries; its size runs from its header on
        Dim directorySize As Integer = 56 + itemCount * 28 + CInt(names.Length) + itemCount * 4
        WriteWithChecksum(bw, {4, m_cacheId, 0, itemCount, files.Count, &H8000, directorySize,
                               CInt(names.Length), 0, 0, 0, 0, 0})
        For d As Integer = 0 To itemCount - 1
            Dim item As CItem = m_items(order(d))
            bw.Write(nameOffsets(d))
            If item.m_data IsNot Nothing Then
                bw.Write(item.m_data.Length)
                bw.Write(-1)                        ' no checksum entry
                bw.Write(C_FLAGFILE)
            Else
                bw.Write(item.m_children.Count)
                bw.Write(-1)
                bw.Write(0)
            End If
            bw.Write(If(item.m_parent = -1, -1, indexOf(item.m_parent)))
            bw.Write(NextSibling(item, indexOf))
            bw.Write(If(item.m_children.Count > 0, indexOf(item.m_children(0)), 0))
        Next
        names.WriteTo(ms)
        For d As Integer = 1 To itemCount
            bw.Write(0)
        Next

        ' directory map
        bw.Write(1) : bw.Write(0)
        For d As Integer = 0 To itemCount - 1
            Dim item As CItem = m_items(order(d))
            bw.Write(If(item.m_data IsNot Nothing, item.m_blockEntry, blockCount))
        Next

        ' checksums: an empty map and a blank signature
        bw.Write(1)
        bw.Write(16 + 128)
        bw.Write(&H14893721) : bw.Write(1) : bw.Write(0) : bw.Write(0)
        bw.Write(New Byte(127) {})

        ' data block header and data
        Dim firstBlockOffset As Integer = CInt(ms.Position) + 24
        WriteWithChecksum(bw, {0, blockCount, C_BLOCKSIZE, firstBlockOffset, blockCount})
        For Each f As CItem In files
            bw.Write(f.m_data)
            Dim pad As Integer = BlocksFor(f.m_data.Length) * C_BLOCKSIZE - f.m_data.Length
            bw.Write(New Byte(pad - 1) {})
        Next
        bw.Flush()
        ms.Position = 28
        bw.Write(CInt(ms.Length))
        bw.Flush()

        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
        File.WriteAllBytes(fileName, ms.ToArray())
    End Sub

    Private Function NextSibling(ByVal item As CItem, ByVal indexOf As Dictionary(Of Integer, Integer)) As Integer
        If item.m_parent = -1 Then Return 0
        Dim siblings As List(Of Integer) = m_items(item.m_parent).m_children
        Dim k As Integer = siblings.IndexOf(item.m_index)
        If k < siblings.Count - 1 Then Return indexOf(siblings(k + 1))
        Return 0
    End Function

    ''' <summary>
    ''' The header's values followed by their sum, as GCF headers end.
    ''' </summary>
    Private Shared Sub WriteWithChecksum(ByVal bw As BinaryWriter, ByVal values() As Integer)
        Dim sum As Integer = 0
        For Each v As Integer In values
            bw.Write(v)
            sum += v
        Next
        bw.Write(sum)
    End Sub

End Class
