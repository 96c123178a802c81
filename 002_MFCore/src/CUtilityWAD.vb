Imports System
Imports System.IO

Public Class CUtilityWAD
    Public m_WADFileName As String

    Public m_materials As New SortedList(Of String, CWADMaterial)

    Friend ReadOnly Property FileName() As String
        Get
            Return m_WADFileName
        End Get
    End Property

    Friend Function ContainsMaterial(ByRef name As String) As Boolean
        'Does this directory contain the given materials name?
        If m_materials.ContainsKey(name) Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function LoadDirectoryFromWAD(ByVal fileName As String, ByRef sError As String) As Boolean
        Dim bFile As BinaryReader = Nothing
        Dim fStream As FileStream = Nothing
        sError = ""
        Dim success As Boolean = True
        Try
            'Check if file exists.
            If Not System.IO.File.Exists(fileName) Then
                Throw New Exception("Unable to find:" & vbNewLine & fileName)
            End If

            'Open up the file for reading...
            Me.m_WADFileName = fileName
            fStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            bFile = New BinaryReader(fStream)

            If fStream.Length < 12 Then
                'This is not a valid format wad3 file...
                Throw New Exception("This is not a valid format file - header undersize.")
            End If

            'Read the header...
            Dim wadType As Byte()
            Dim directoryOffset As Integer, directoryEntries As Integer
            wadType = bFile.ReadBytes(4)
            directoryEntries = bFile.ReadInt32
            directoryOffset = bFile.ReadInt32
            If (f_BytesToString(wadType) <> "WAD3") Then
                Throw New Exception("This is not a valid WAD3 format file, or is an older WAD format.")
            End If
            If (fStream.Length < directoryOffset + directoryEntries * 32) Then
                Throw New Exception("This is not a valid format file - directory structure undersize.")
            End If

            'Read the directory...
            Dim i As Integer
            For i = 0 To directoryEntries - 1
                Dim width As Integer
                Dim height As Integer
                Dim textureOffset As Integer

                'Move through each directory entry...
                fStream.Position = directoryOffset + i * 32

                'Get texture header details.
                textureOffset = bFile.ReadInt32
                fStream.Position = directoryOffset + 16 + i * 32 'Skip 4 bytes to read name properly.
                Dim sName As String = f_BytesToString(bFile.ReadBytes(16)) 'Name of entry, usually the texture filename.

                'Does not already exist...
                If Not m_materials.ContainsKey(sName) Then
                    If (fStream.Length < textureOffset + 40) Then
                        Throw New Exception("This is not a valid format file - one or more texture headers undersize.")
                    End If
                    'Get texture header details.
                    fStream.Position = textureOffset + 16 'Skip headers to get dimension info.
                    width = bFile.ReadInt32
                    height = bFile.ReadInt32
                    If width < 0 OrElse height < 0 OrElse fStream.Length < CLng(textureOffset) + 40 + CLng(width) * CLng(height) Then
                        Throw New Exception("This is not a valid format file - one or more textures undersize.")
                    End If

                    Dim theTexture As CWADMaterial = Nothing
                    theTexture.m_dataOffset = textureOffset
                    theTexture.m_name = sName
                    theTexture.m_height = height
                    theTexture.m_width = width
                    'Add to our dictionary of theTextures.
                    Me.m_materials.Add(sName, theTexture)
                End If
            Next
        Catch ex As Exception
            sError = ex.Message
            success = False
        Finally
            'Close the BINARY READER.
            If bFile IsNot Nothing Then
                bFile.Close()
            End If
            If fStream IsNot Nothing Then
                fStream.Close()
            End If
        End Try

        Dim cacheName As String
        If success AndAlso CMediaLibrary.m_useCache Then
            'Save the WAD file directory struct to the cache.
            Dim writer As BinaryWriter = Nothing
            'the closed file...
            Dim info As FileInfo = New FileInfo(fileName)
            cacheName = Globals.g_InstallDirectory & "\cache\" & Path.ChangeExtension(info.Name, ".cache")
            Try
                fStream = New FileStream(cacheName, FileMode.Create, FileAccess.Write)
                writer = New BinaryWriter(fStream)

                'Write name of WAD file.
                writer.Write(Me.m_WADFileName)
                'Write number of entries...
                writer.Write(Me.m_materials.Count)
                'Write each entry...
                For Each entry As CWADMaterial In Me.m_materials.Values
                    writer.Write(entry.m_name)
                    writer.Write(entry.m_dataOffset)
                    writer.Write(CShort(entry.m_height))
                    writer.Write(CShort(entry.m_width))
                Next

            Catch ex As Exception
                'The directory itself has loaded, so a cache that can't be written is no failure.
                sError = ex.Message
            Finally
                'Close the WRITER.
                If Not writer Is Nothing Then
                    writer.Close()
                    'Make the CACHE FILE the same DATE as the WAD we were caching, only when it was written whole.
                    Dim newInfo As FileInfo = New FileInfo(cacheName)
                    If sError = "" Then newInfo.LastWriteTime = info.LastWriteTime
                End If
            End Try
        End If

        Return success
    End Function

    Public Function LoadDirectoryFromCache(ByVal cacheName As String, ByRef sError As String) As Boolean
        Dim myFileStream As FileStream = Nothing
        Dim myReader As BinaryReader = Nothing
        Dim success As Boolean = True
        Try
            myFileStream = New FileStream(cacheName, FileMode.Open, FileAccess.Read)
            myReader = New BinaryReader(myFileStream)

            'Read name of WAD file.
            m_WADFileName = myReader.ReadString()
            'Read number of entries...
            Dim number As Int32 = myReader.ReadInt32
            'Read each entry...
            Dim n As Integer
            For n = 0 To number - 1
                Dim thisMaterial As CWADMaterial = Nothing
                thisMaterial.m_name = myReader.ReadString
                thisMaterial.m_dataOffset = myReader.ReadInt32
                thisMaterial.m_height = myReader.ReadInt16
                thisMaterial.m_width = myReader.ReadInt16
                If Not m_materials.ContainsKey(thisMaterial.m_name) Then
                    m_materials.Add(thisMaterial.m_name, thisMaterial)
                End If
            Next
        Catch ex As Exception
            success = False
            sError = ex.Message()
        Finally
            If Not myReader Is Nothing Then
                myReader.Close()
            End If
        End Try
        Return success
    End Function

    Friend Function GetImage(ByVal tex As CMaterialLibraryEntry, ByVal maxSize As Integer) As Image
        If tex Is Nothing Then
            Return Nothing
        End If
        Dim myMaterial As CWADMaterial
        If Me.m_materials.ContainsKey(tex.m_name) Then
            myMaterial = m_materials.Item(tex.m_name)
        Else
            Return Nothing
        End If

        Dim myImage As Image = Nothing
        Dim allowThumbnail As Boolean = True
        Dim myFileStream As FileStream = Nothing
        Dim bFile As BinaryReader = Nothing
        Dim MemStream As MemoryStream = Nothing
        Dim writer As BinaryWriter = Nothing

        Try
            myFileStream = New FileStream(Me.FileName, FileMode.Open, FileAccess.Read)
            bFile = New BinaryReader(myFileStream)
            Dim pixelDataOffset As Integer = myMaterial.m_dataOffset + 40 '16bytes name + 4bytes height + 4bytes width + 16bytes offset.
            If myMaterial.m_width < 0 OrElse myMaterial.m_height < 0 OrElse myFileStream.Length < CLng(pixelDataOffset) + CLng(myMaterial.m_width) * CLng(myMaterial.m_height) Then
                Throw New Exception("This is not a valid format file - one or more textures undersize.")
            End If
            Dim paletteHeaderStartIndex As Integer = CInt(myMaterial.m_dataOffset + (85 * myMaterial.m_width * myMaterial.m_height / 64) + 40) '16bytes name + 4bytes height + 4bytes width + 16bytes offset.
            If (myFileStream.Length < paletteHeaderStartIndex + 2) Then
                'This is not a valid format wad3 file...
                Throw New Exception("This is not a valid format file - one or more texture MIPS undersize.")
            End If

            myFileStream.Position = paletteHeaderStartIndex
            Dim paletteColorCount As Int16 = bFile.ReadInt16()
            If (myFileStream.Length < paletteHeaderStartIndex + paletteColorCount) Then
                'This is not a valid format wad3 file...
                Throw New Exception("This is not a valid format file - one or more texture palettes undersize.")
            End If

            MemStream = New MemoryStream()
            writer = New BinaryWriter(MemStream)
            writer.Write(CByte(66))
            writer.Write(CByte(77))
            writer.Write(CInt(0)) 'Total size in bytes - can leave null, no need for image correctness.
            writer.Write(CShort(0)) 'Next four bytes supposedly have to be nought for compatibility reasons.
            writer.Write(CShort(0))
            writer.Write(CInt(1078)) 'Useful bit (total header size, i.e. the size of the palette offset).
            'Int32
            writer.Write(CInt(40)) 'BITMAPINFOHEADER which is argued should always be 40 bits (bah this is a pain).
            writer.Write(tex.m_width) 'Horizontal Resolution 32 bit Int32
            writer.Write(tex.m_height) 'Vertical Resolution 32 bit Int32
            writer.Write(CShort(1)) 'Colour planes 16 bit Int16 - MUST BE ONE.
            writer.Write(CShort(8)) 'Colour depth in bits - 24 for full.
            writer.Write(CInt(0)) 'Compression
            writer.Write(CInt(0)) 'Image size - can be null as image is uncompressed.
            writer.Write(CInt(0)) 'Horizontal Resolution Int32
            writer.Write(CInt(0)) 'Vertical Resolution Int32
            writer.Write(CInt(0)) 'Colour count - number of colours used in image.
            writer.Write(CInt(0)) 'Important colour count.
            'Write PALETTE.
            Dim index As Integer
            For index = 0 To paletteColorCount - 1

                Dim b As Byte = bFile.ReadByte()
                Dim g As Byte = bFile.ReadByte()
                Dim r As Byte = bFile.ReadByte()
                writer.Write(r)
                writer.Write(g)
                writer.Write(b)
                writer.Write(CByte(0))
            Next
            'Seek to data...
            myFileStream.Position = pixelDataOffset
            For index = 0 To (myMaterial.m_width * myMaterial.m_height) - 1
                writer.Write(bFile.ReadByte())
            Next

            'SIZE THUMBNAIL.
            'A copy, read from the start, since an image read from a stream needs the stream, which is closed below.
            MemStream.Position = 0
            Dim streamImage As Image = Image.FromStream(MemStream)
            myImage = New Bitmap(streamImage)
            streamImage.Dispose()
            'Ensure FLIPPED SO PIXELS MAP DIRECT IN DIRECT3D MODE (which possibly isn't properly supported under NVidia cards).
            myImage.RotateFlip(RotateFlipType.RotateNoneFlipY) ' RotateNoneFlipY

            'SIZE IMAGE.
            Dim actualHeight As Integer = myMaterial.m_height
            Dim actualWidth As Integer = myMaterial.m_width
            Dim createThumbnail As Boolean = False
            Dim scaleFactor As Single = 1.0

            If maxSize <= 0 Then
                'DO NOT CREATE THUMBNAIL.
                'Size image to be the original file texture size.
                allowThumbnail = False
            End If

            If actualHeight > maxSize Then
                scaleFactor = CSng(maxSize / actualHeight)
                createThumbnail = True
            End If
            If actualWidth > maxSize And CSng(maxSize / actualWidth) < scaleFactor Then
                scaleFactor = CSng(maxSize / actualWidth)
                createThumbnail = True
            End If

            If createThumbnail And allowThumbnail Then
                Dim fullImage As Image = myImage
                myImage = myImage.GetThumbnailImage(CInt(actualWidth * scaleFactor), CInt(actualHeight * scaleFactor), Nothing, IntPtr.Zero)
                fullImage.Dispose()
            End If

        Catch ex As Exception
            'nowt.
        Finally
            'CLOSE...
            If Not writer Is Nothing Then
                writer.Close()
            End If
            If Not MemStream Is Nothing Then
                MemStream.Close()
                MemStream.Dispose()
            End If
            If Not bFile Is Nothing Then
                bFile.Close()
            End If
            If Not myFileStream Is Nothing Then
                myFileStream.Close()
                myFileStream.Dispose()
            End If
        End Try

        'Return preloaded texture if available.
        Return myImage
    End Function

    Private Function f_BytesToString(ByVal bytes As Byte()) As String
        Dim myByte As Byte
        Dim myString As String = ""
        For Each myByte In bytes
            If myByte <> 0 Then
                myString &= Chr(myByte)
            Else
                'END OF STRING.
                Exit For
            End If
        Next
        Return myString
    End Function

    Friend Function GetImageMemoryStream(ByVal tex As CMaterialLibraryEntry) As System.IO.MemoryStream
        If tex Is Nothing Then
            Return Nothing
        End If

        Dim myMaterial As CWADMaterial
        If Me.m_materials.ContainsKey(tex.m_name) Then
            myMaterial = m_materials.Item(tex.m_name)
        Else
            Return Nothing
        End If

        Dim success As Boolean = True
        Dim myFileStream As FileStream = Nothing
        Dim bFile As BinaryReader = Nothing
        Dim MemStream As MemoryStream = Nothing
        Dim writer As BinaryWriter = Nothing

        Try
            myFileStream = New FileStream(Me.FileName, FileMode.Open, FileAccess.Read)
            bFile = New BinaryReader(myFileStream)
            Dim pixelDataOffset As Integer = myMaterial.m_dataOffset + 40 '16bytes name + 4bytes height + 4bytes width + 16bytes offset.
            If myMaterial.m_width < 0 OrElse myMaterial.m_height < 0 OrElse myFileStream.Length < CLng(pixelDataOffset) + CLng(myMaterial.m_width) * CLng(myMaterial.m_height) Then
                Throw New Exception("This is not a valid format file - one or more textures undersize.")
            End If
            Dim paletteHeaderStartIndex As Integer = CInt(myMaterial.m_dataOffset + (85 * myMaterial.m_width * myMaterial.m_height / 64) + 40) '16bytes name + 4bytes height + 4bytes width + 16bytes offset.
            If (myFileStream.Length < paletteHeaderStartIndex + 2) Then
                'This is not a valid format wad3 file...
                Throw New Exception("This is not a valid format file - one or more texture MIPS undersize.")
            End If

            myFileStream.Position = paletteHeaderStartIndex
            Dim paletteColorCount As Int16 = bFile.ReadInt16()
            If (myFileStream.Length < paletteHeaderStartIndex + paletteColorCount) Then
                'This is not a valid format wad3 file...
                Throw New Exception("This is not a valid format file - one or more texture palettes undersize.")
            End If

            MemStream = New MemoryStream()
            writer = New BinaryWriter(MemStream)
            writer.Write(CByte(66))
            writer.Write(CByte(77))
            writer.Write(CInt(0)) 'Total size in bytes - can leave null, no need for image correctness.
            writer.Write(CShort(0)) 'Next four bytes supposedly have to be nought for compatibility reasons.
            writer.Write(CShort(0))
            writer.Write(CInt(1078)) 'Useful bit (total header size, i.e. the size of the palette offset).
            'Int32
            writer.Write(CInt(40)) 'BITMAPINFOHEADER which is argued should always be 40 bits (bah this is a pain).
            writer.Write(tex.m_width) 'Horizontal Resolution 32 bit Int32
            writer.Write(tex.m_height) 'Vertical Resolution 32 bit Int32
            writer.Write(CShort(1)) 'Colour planes 16 bit Int16 - MUST BE ONE.
            writer.Write(CShort(8)) 'Colour depth in bits - 24 for full.
            writer.Write(CInt(0)) 'Compression
            writer.Write(CInt(0)) 'Image size - can be null as image is uncompressed.
            writer.Write(CInt(0)) 'Horizontal Resolution Int32
            writer.Write(CInt(0)) 'Vertical Resolution Int32
            writer.Write(CInt(0)) 'Colour count - number of colours used in image.
            writer.Write(CInt(0)) 'Important colour count.
            'Write PALETTE.
            Dim index As Integer
            For index = 0 To paletteColorCount - 1
                Dim b As Byte = bFile.ReadByte()
                Dim g As Byte = bFile.ReadByte()
                Dim r As Byte = bFile.ReadByte()
                writer.Write(r)
                writer.Write(g)
                writer.Write(b)
                writer.Write(CByte(0))
            Next

            'WRITE IMAGE DATA.
            'Seek to data...
            myFileStream.Position = pixelDataOffset
            Dim col As Integer
            Dim row As Integer
            Dim imageData(myMaterial.m_height, myMaterial.m_width) As Byte
            'READ IN ALL IMAGE DATA BACKWARDS, like the bitmap format expects it.
            For row = 0 To myMaterial.m_height - 1 'Down
                For col = 0 To myMaterial.m_width - 1 'Across
                    imageData(row, col) = bFile.ReadByte()
                Next
            Next

            'Write it out, reading data array backwards to make it flipped like the bitmap format expects it.
            For row = 0 To myMaterial.m_height - 1 'Down
                For col = 0 To myMaterial.m_width - 1 'Across
                    writer.Write(imageData(myMaterial.m_height - row - 1, col))
                Next
            Next

        Catch ex As Exception
            If Not writer Is Nothing Then
                writer.Close()
            End If
            If Not MemStream Is Nothing Then
                MemStream.Close()
                MemStream = Nothing
            End If
        Finally
            'CLOSE...
            If Not bFile Is Nothing Then
                bFile.Close()
            End If
            If Not myFileStream Is Nothing Then
                myFileStream.Close()
                myFileStream.Dispose()
            End If
        End Try

        'Return preloaded texture if available.
        Return MemStream
    End Function
End Class
