Imports System.IO

''' <summary>
''' Indexes a GCF archive by file name and pulls single files, texture previews and DDS texture
''' streams out of its data blocks. LoadDirectoryFromGCF parses the archive's block table,
''' fragmentation map and directory tree into m_files, and can write that index to a cache file;
''' LoadDirectoryFromCache restores the same index from such a file. Every reader looks a name up in
''' m_files and starts at m_firstBlockOffset + m_dataBlockSize × first block index. When a file is
''' longer than one block, the reader follows m_fragMap from block to block. Either load must run
''' before any reader, because the block size, offset and map are set only by a load.
''' </summary>
Public Class CUtilityGCF
  ''' <summary>
  ''' Path of the archive that every reader reopens; it is stored in and restored from the cache.
  ''' </summary>
  Private m_GCFFileName As String
  ''' <summary>
  ''' For each data block index, the index of the block that continues the same file; the readers
  ''' follow it once a block is used up.
  ''' </summary>
  Private m_fragMap As New List(Of Integer)

  'internal list of available files - hashtable of fileName/foldername + filename to a FileInGCF structure
  Friend m_files As New Dictionary(Of String, CFileInGCF)

  Friend ReadOnly Property FileName() As String
    Get
      Return m_GCFFileName
    End Get
  End Property

  'returns all WAV filenames
  Friend ReadOnly Property AvailableWAVFileNames() As List(Of String)
    Get
      Dim fil As CFileInGCF
      Dim li As New List(Of String)
      For Each fil In m_files.Values
        ' WAV keys are paths below the sound folder with the extension kept, for example
        ' "ambient/wind.wav".
        If fil.m_fileType = EFileInGCFExtension.WAV Then
          li.Add(fil.m_fullName)
        End If
      Next
      Return li
    End Get
  End Property

  'returns all MDL filenames
  Friend ReadOnly Property AvailableMDLFileNames() As List(Of String)
    Get
      Dim fil As CFileInGCF
      Dim li As New List(Of String)
      For Each fil In m_files.Values
        ' MDL keys carry the "models/" prefix and the extension, so they can be passed straight to
        ' GetMemoryStreamFromFileName.
        If fil.m_fileType = EFileInGCFExtension.MDL Then
          li.Add(fil.m_fullName)
        End If
      Next
      Return li
    End Get
  End Property


  ''' <summary>
  ''' Checks only that some entry exists under the lowercased name, whatever its type; an empty name
  ''' is never looked up.
  ''' </summary>
  Friend Function ContainsMaterial(ByRef name As String) As Boolean
    If name = "" Then Return False
    If m_files.ContainsKey(name.ToLower) Then
      Return True
    End If
    Return False
  End Function

  Friend Function ContainsSound(ByVal name As String) As Boolean
    If name = "" Then Return False
    ' The entry must exist and be typed WAV or MP3, so a model or material with the same key does
    ' not count as a sound.
    If m_files.ContainsKey(name.ToLower) AndAlso (m_files.Item(name.ToLower).m_fileType = EFileInGCFExtension.WAV Or m_files.Item(name.ToLower).m_fileType = EFileInGCFExtension.MP3) Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Reads the fields in exactly the order LoadDirectoryFromGCF writes them, so the two layouts
  ''' must change together; returns False with the exception text in sError if the file is missing
  ''' or short.
  ''' </summary>
  Friend Function LoadDirectoryFromCache(ByVal cacheName As String, ByRef messages As String, ByRef sError As String) As Boolean
    Dim bin As BinaryReader = Nothing
    Dim fs As FileStream = Nothing
    Dim bOK As Boolean = True
    Try
      Dim i As Integer
      Dim iSize As Integer
      Dim fil As CFileInGCF
      ' Only the map is cleared; entries already in m_files stay, and a cached name that is
      ' already present is skipped.
      m_fragMap.Clear()
      fs = New FileStream(cacheName, FileMode.Open, FileAccess.Read)
      bin = New BinaryReader(fs)
      m_GCFFileName = bin.ReadString
      m_dataBlockSize = bin.ReadInt32
      m_firstBlockOffset = bin.ReadInt32
      iSize = bin.ReadInt32
      For i = 0 To iSize - 1
        m_fragMap.Add(bin.ReadInt32)
      Next
      iSize = bin.ReadInt32
      For i = 0 To iSize - 1
        fil = New CFileInGCF
        With fil
          .m_fullName = bin.ReadString
          .m_firstDataBlockIndex = bin.ReadInt32
          .m_fileSize = bin.ReadInt32
          ' The type was saved as a single byte because the enum is declared As Byte, which
          ' matches this ReadByte.
          .m_fileType = bin.ReadByte
        End With
        If Not m_files.ContainsKey(fil.m_fullName) Then m_files.Add(fil.m_fullName, fil)
      Next
    Catch e As Exception
      bOK = False
      sError = e.Message
    Finally
      ' Closing the reader also closes the FileStream under it.
      If bin IsNot Nothing Then bin.Close()
    End Try
    Return bOK
  End Function

  'loads the GCF's directory
  Friend Function LoadDirectoryFromGCF(ByVal fileName As String, ByRef messages As String, ByRef sError As String) As Boolean
    ' A missing archive returns False without setting sError.
    If fileName = "" OrElse IO.File.Exists(fileName) = False Then

      Return False
    End If

    Dim bin As BinaryReader = Nothing
    Dim fs As FileStream = Nothing
    Dim bOK As Boolean = True

    'this are not supposed to be depend on the directory itself to exist. Whether
    'they are available or not in the game, any part of the engine can request a material
    'and therefore they are available at all times.
    Dim vtfs As New Dictionary(Of String, CFileInGCF)
    ' VTF and VMT entries are gathered in these two local tables first; only VMTs whose base
    ' texture resolves get into m_files, after the data offsets are known.
    Dim vmts As New Dictionary(Of String, CFileInGCF)

    Try
      Dim id As Int32
      Dim directoryOffset As Int32
      m_fragMap.Clear()
      ' A fresh load replaces the whole index, unlike a cache load.
      m_files.Clear()
      m_GCFFileName = fileName
      fs = New FileStream(fileName, FileMode.Open, FileAccess.Read)
      bin = New BinaryReader(fs)
      ' Only the counts at these fixed header offsets are used; the other header fields are not
      ' read.
      fs.Position = 16
      Dim noOfFileInGCF As Integer = bin.ReadInt32
      fs.Position = 36
      Dim noOfHeaderBlocks As Integer = bin.ReadInt32
      Dim gcfBlockEntries As New List(Of GCFBlockEntry)
      fs.Position = 76
      ' Each header block entry is 28 bytes (seven Int32 reads), and only size, first data block
      ' and directory index are kept; the list index is what the directory map refers to.
      For blocks As Integer = 0 To noOfHeaderBlocks - 1
        Dim gcfBlockEntry As New GCFBlockEntry
        id = bin.ReadInt32
        id = bin.ReadInt32
        gcfBlockEntry.fileDataSize = bin.ReadInt32
        gcfBlockEntry.firstDataBlockIndex = bin.ReadInt32
        id = bin.ReadInt32
        id = bin.ReadInt32
        gcfBlockEntry.directoryIndex = bin.ReadInt32
        gcfBlockEntries.Add(gcfBlockEntry)
      Next
      ' These four reads skip the 16 bytes in front of the fragmentation map entries.
      id = bin.ReadInt32
      id = bin.ReadInt32
      id = bin.ReadInt32
      id = bin.ReadInt32

      For blocks As Integer = 0 To noOfHeaderBlocks - 1
        m_fragMap.Add(bin.ReadInt32)
      Next
      ' Skips the header, the 28-byte entries, the 16 bytes and the 4-byte map entries; for
      ' example, 10 blocks gives 76 + 280 + 16 + 40 = 412.
      directoryOffset = 76 + 28 * noOfHeaderBlocks + 16 + noOfHeaderBlocks * 4
      fs.Position = directoryOffset + 12
      Dim noOfDirectoryEntries As Integer = bin.ReadInt32
      id = bin.ReadInt32
      id = bin.ReadInt32
      Dim posdirectoryMap As Integer = bin.ReadInt32

      Dim directoryEntries As New List(Of GCFDirectoryEntry)
      ' Directory entries begin 56 bytes into the directory and are also 28 bytes each, so the
      ' name table starts right after them.
      fs.Position = directoryOffset + 56
      For ids As Integer = 0 To noOfDirectoryEntries - 1
        Dim directoryEntry As New GCFDirectoryEntry
        directoryEntry.NameOffset = bin.ReadInt32
        id = bin.ReadInt32
        id = bin.ReadInt32
        directoryEntry.DirectoryType = bin.ReadInt32
        directoryEntry.ParentIndex = bin.ReadInt32
        id = bin.ReadInt32
        id = bin.ReadInt32
        directoryEntries.Add(directoryEntry)
      Next
      ' Entry 0 gets a fixed name instead of one read from the name table, and the name loop
      ' starts at 1.
      directoryEntries(0).name = "root"
      Dim j As Byte
      For ids As Integer = 1 To noOfDirectoryEntries - 1
        ' Names are zero-terminated byte strings, read one byte at a time at the entry's offset
        ' into the name table.
        fs.Position = directoryOffset + 56 + noOfDirectoryEntries * 28 + directoryEntries(ids).NameOffset
        j = bin.ReadByte
        While j <> 0
          directoryEntries(ids).name &= Chr(j)
          j = bin.ReadByte
        End While
      Next
      ' The directory map sits at posdirectoryMap from the directory start; the two reads after
      ' the seek skip its 8-byte lead-in.
      fs.Position = directoryOffset + posdirectoryMap
      id = bin.ReadInt32
      id = bin.ReadInt32
      For ids As Integer = 0 To noOfDirectoryEntries - 1
        id = bin.ReadInt32
        ' A map value equal to the block count is treated as "no data block", and such entries get
        ' no file record.
        If id <> noOfHeaderBlocks Then
          Dim index As Integer = id
          Dim shortFileName As String = directoryEntries(ids).name.ToLower
          ' Only the listed extensions are indexed; entries of any other type are ignored.
          If shortFileName.EndsWith(".vtf") Then
            Dim parentIndex As Integer = directoryEntries(ids).ParentIndex
            Dim folderPath As String = ""
            ' Walks up the parents to build the folder path, stopping below a folder named
            ' "materials" or at an entry with parent -1; every folder passed becomes part of the
            ' key.
            While parentIndex <> -1
              If directoryEntries(parentIndex).name.ToLower = "materials" Then Exit While
              folderPath = directoryEntries(parentIndex).name.ToLower & "/" & folderPath
              parentIndex = directoryEntries(parentIndex).ParentIndex
            End While
            Dim vtf As New CFileInGCF
            With vtf
              ' Material keys drop both the folder above them and the extension, for example
              ' materials/brick/wall01.vtf becomes "brick/wall01", which is the form the VMT base
              ' texture lookup below uses.
              .m_fullName = folderPath & shortFileName.Replace(".vtf", "")
              .m_firstDataBlockIndex = gcfBlockEntries(index).firstDataBlockIndex
              .m_fileSize = gcfBlockEntries(index).fileDataSize
              .m_fileType = EFileInGCFExtension.VTF
            End With
            If Not vtfs.ContainsKey(vtf.m_fullName) Then vtfs.Add(vtf.m_fullName, vtf)
          ElseIf shortFileName.EndsWith(".vmt") Then
            Dim parentIndex As Integer = directoryEntries(ids).ParentIndex
            Dim folderPath As String = ""
            While parentIndex <> -1
              If directoryEntries(parentIndex).name.ToLower = "materials" Then Exit While
              folderPath = directoryEntries(parentIndex).name.ToLower & "/" & folderPath
              parentIndex = directoryEntries(parentIndex).ParentIndex
            End While
            Dim vmt As New CFileInGCF
            With vmt
              .m_fullName = folderPath & shortFileName.Replace(".vmt", "")
              .m_firstDataBlockIndex = gcfBlockEntries(index).firstDataBlockIndex
              .m_fileSize = gcfBlockEntries(index).fileDataSize
              .m_fileType = EFileInGCFExtension.VMT
            End With
            If Not vmts.ContainsKey(vmt.m_fullName) Then vmts.Add(vmt.m_fullName, vmt)
          ElseIf shortFileName.EndsWith(".mdl") OrElse shortFileName.EndsWith(".vvd") OrElse shortFileName.EndsWith(".dx80.vtx") Then
            Dim parentIndex As Integer = directoryEntries(ids).ParentIndex
            Dim folderPath As String = ""
            While parentIndex <> -1
              If directoryEntries(parentIndex).name.ToLower = "models" Then Exit While
              folderPath = directoryEntries(parentIndex).name.ToLower & "/" & folderPath
              parentIndex = directoryEntries(parentIndex).ParentIndex
            End While
            Dim modelFile As New CFileInGCF
            With modelFile
              ' The walk stops below "models", and the prefix is then added back, so
              ' models/props/crate.mdl keeps the key "models/props/crate.mdl".
              .m_fullName = "models/" & folderPath & shortFileName
              .m_firstDataBlockIndex = gcfBlockEntries(index).firstDataBlockIndex
              .m_fileSize = gcfBlockEntries(index).fileDataSize
              If shortFileName.EndsWith(".mdl") Then
                .m_fileType = EFileInGCFExtension.MDL
              ElseIf shortFileName.EndsWith(".vvd") Then
                .m_fileType = EFileInGCFExtension.VVD
              Else
                .m_fileType = EFileInGCFExtension.DX80
              End If
            End With
            If Not m_files.ContainsKey(modelFile.m_fullName) Then m_files.Add(modelFile.m_fullName, modelFile)
          ElseIf shortFileName.EndsWith(".wav") Then  'sounds
            Dim parentIndex As Integer = directoryEntries(ids).ParentIndex
            Dim folderPath As String = ""
            While parentIndex <> -1
              If directoryEntries(parentIndex).name.ToLower = "sound" Then Exit While
              folderPath = directoryEntries(parentIndex).name.ToLower & "/" & folderPath
              parentIndex = directoryEntries(parentIndex).ParentIndex
            End While
            Dim wav As New CFileInGCF
            With wav
              ' Sounds are keyed relative to the "sound" folder with the extension kept, so
              ' sound/ambient/wind.wav becomes "ambient/wind.wav".
              .m_fullName = folderPath & shortFileName
              .m_firstDataBlockIndex = gcfBlockEntries(index).firstDataBlockIndex
              .m_fileSize = gcfBlockEntries(index).fileDataSize
              .m_fileType = EFileInGCFExtension.WAV
            End With
            If Not m_files.ContainsKey(wav.m_fullName) Then m_files.Add(wav.m_fullName, wav)
          ElseIf shortFileName.EndsWith(".mp3") Then  'sounds
            Dim parentIndex As Integer = directoryEntries(ids).ParentIndex
            Dim folderPath As String = ""
            While parentIndex <> -1
              If directoryEntries(parentIndex).name.ToLower = "sound" Then Exit While
              folderPath = directoryEntries(parentIndex).name.ToLower & "/" & folderPath
              parentIndex = directoryEntries(parentIndex).ParentIndex
            End While
            Dim mp3 As New CFileInGCF
            With mp3
              .m_fullName = folderPath & shortFileName
              .m_firstDataBlockIndex = gcfBlockEntries(index).firstDataBlockIndex
              .m_fileSize = gcfBlockEntries(index).fileDataSize
              .m_fileType = EFileInGCFExtension.MP3
            End With
            If Not m_files.ContainsKey(mp3.m_fullName) Then m_files.Add(mp3.m_fullName, mp3)
          End If
        End If
      Next
      ' After the directory map, the stream reads a value, the size of the next map and then skips
      ' that map, so that the block size and first block offset that follow can be read.
      id = bin.ReadInt32
      Dim mapsize As Int32 = bin.ReadInt32
      fs.Position += mapsize
      id = bin.ReadInt32
      id = bin.ReadInt32
      m_dataBlockSize = bin.ReadInt32
      m_firstBlockOffset = bin.ReadInt32

      Dim delimiters As String = "\/_-"
      Dim vmtText As String
      ' Each VMT is read as text to find the texture it names; when that VTF was found, an m_files
      ' entry is added under the VMT's key that points at the VTF's data.
      For Each vmt As CFileInGCF In vmts.Values
        ' The text is read only from the VMT's first data block, without following the
        ' fragmentation map.
        fs.Position = m_firstBlockOffset + m_dataBlockSize * vmt.m_firstDataBlockIndex
        vmtText = ""
        For ids As Integer = 1 To vmt.m_fileSize
          vmtText &= bin.ReadChar
        Next
        vmtText = vmtText.ToLower
        ' Matching works on the lowercased text, so "$BaseTexture" is found too.
        Dim pos As Integer = vmtText.IndexOf("$basetexture")
        Dim size As Integer = 1
        If pos > 0 Then
          ' Moves past the 12-character key and one more character, then the loop below skips
          ' quotes and spaces up to the first letter or digit.
          pos += 13
          For pos = pos To vmtText.Length - 1
            If Char.IsLetterOrDigit(vmtText.Chars(pos)) Then Exit For
          Next
          ' size starts at 1 because the character at pos is already a letter or digit; letters,
          ' digits, slashes, underscores and hyphens extend the name, so a "." ends it before any
          ' extension.
          While pos + size < vmtText.Length AndAlso (Char.IsLetterOrDigit(vmtText.Chars(pos + size)) Or delimiters.IndexOf(vmtText.Chars(pos + size)) >= 0)
            size += 1
          End While
          ' Traced example: the text `"$basetexture" "Brick\Wall01"` is lowercased and yields
          ' "brick\wall01", which becomes "brick/wall01" below and matches the VTF key built
          ' above.
          If pos < vmtText.Length AndAlso pos + size <= vmtText.Length Then
            Dim vtfName As String = vmtText.Substring(pos, size).ToLower
            If vtfName <> "" Then
              vtfName = vtfName.Replace("\", "/")
              If vtfs.ContainsKey(vtfName) Then
                Dim file As CFileInGCF = vtfs.Item(vtfName)
                Dim nfil As New CFileInGCF
                nfil.m_fullName = vmt.m_fullName
                nfil.m_firstDataBlockIndex = file.m_firstDataBlockIndex
                nfil.m_fileSize = file.m_fileSize
                nfil.m_fileType = EFileInGCFExtension.VMT
                m_files.Add(nfil.m_fullName, nfil)
              End If
            Else
              Console.WriteLine(vmt.m_fullName)
            End If
          End If
        End If
      Next
    Catch e As Exception
      sError = e.Message
      bOK = False
    Finally
      If bin IsNot Nothing Then bin.Close()
      If fs IsNot Nothing Then fs.Close()
    End Try
    ' The cache is written only after a successful load and only when caching is enabled in
    ' CMediaLibrary.
    If bOK AndAlso CMediaLibrary.m_useCache Then
      Dim binw As BinaryWriter = Nothing
      Dim gcfInfo As New FileInfo(fileName)
      ' The cache file takes the archive's file name with a ".cache" extension, inside the install
      ' directory's cache folder.
      Dim cacheName As String = Globals.g_InstallDirectory & "\cache\" & Path.ChangeExtension(gcfInfo.Name, ".cache")
      Dim cacheWritten As Boolean = False
      Try
        fs = New FileStream(cacheName, FileMode.Create, FileAccess.Write)
        binw = New BinaryWriter(fs)
        ' Strings are written with a length prefix and the type as one byte, which is what
        ' ReadString and ReadByte in LoadDirectoryFromCache expect.
        binw.Write(m_GCFFileName)
        binw.Write(m_dataBlockSize)
        binw.Write(m_firstBlockOffset)
        binw.Write(m_fragMap.Count)
        For Each fragment As Integer In m_fragMap
          binw.Write(fragment)
        Next
        binw.Write(m_files.Count)
        For Each fileGCF As CFileInGCF In m_files.Values
          binw.Write(fileGCF.m_fullName)
          binw.Write(fileGCF.m_firstDataBlockIndex)
          binw.Write(fileGCF.m_fileSize)
          binw.Write(fileGCF.m_fileType)
        Next
        cacheWritten = True
      Catch e As Exception
        ' The directory itself has loaded, so a cache that can't be written is no failure.
        sError = e.Message
        If e.InnerException IsNot Nothing Then messages = e.InnerException.Message
      Finally
        If binw IsNot Nothing Then
          binw.Close()
          ' Only a whole cache gets the archive's date, which marks it current.
          If cacheWritten Then
            Dim cacheinf As New FileInfo(cacheName)
            cacheinf.LastWriteTime = gcfInfo.LastWriteTime
          End If
        End If
      End Try
    End If
    Return bOK
  End Function

  Friend Class CFileInGCF
    Friend m_fullName As String   'internal name
    Friend m_fileType As EFileInGCFExtension
    Friend m_firstDataBlockIndex As Integer
    Friend m_fileSize As Integer
  End Class

  ''' <summary>
  ''' Rebuilds one indexed file byte by byte with the same block walk as the other readers and
  ''' writes it to a fixed path on disk; it returns False if the name is unknown or on any
  ''' exception, which is shown in a message box.
  ''' </summary>
  Friend Function DumpVTF(ByVal fullName As String) As Boolean
    Dim name As String = ""
    If m_files.ContainsKey(fullName) = False Then
      Return False
    End If
    Dim fil As CFileInGCF = m_files.Item(fullName)
    ' Byte offset of the file's first block in the archive.
    Dim sector As Integer = m_firstBlockOffset + m_dataBlockSize * fil.m_firstDataBlockIndex
    Dim bw As BinaryWriter = Nothing
    Dim br As BinaryReader = Nothing
    Dim infs As FileStream = Nothing
    Dim bOK As Boolean = True
    Try
      Dim count As Integer
      Dim id As Integer
      Dim outfs As FileStream
      infs = New FileStream(m_GCFFileName, FileMode.Open, FileAccess.Read)
      br = New BinaryReader(infs)
      outfs = New FileStream("C:\crap.vtf", FileMode.Create, FileAccess.Write)
      bw = New BinaryWriter(outfs)
      infs.Position = sector
      ' A file that fits in one block is copied straight; a longer one needs the block chain.
      If fil.m_fileSize <= m_dataBlockSize Then
        For ids As Integer = 1 To fil.m_fileSize
          bw.Write(br.ReadByte)
        Next
      Else
        Dim k As Integer = fil.m_firstDataBlockIndex
        Do
          bw.Write(br.ReadByte)
          count += 1
          If count = m_dataBlockSize Then
            count = 0
            ' Once a whole block is copied, the walk jumps to the block that m_fragMap lists after
            ' block k. For example, with 8192-byte blocks, a 20000-byte file starting at block 5,
            ' fragMap(5) = 9 and fragMap(9) = 12, bytes 0–8191 come from block 5, 8192–16383 from
            ' block 9 and the rest from block 12.
            infs.Position = m_firstBlockOffset + m_fragMap.Item(k) * m_dataBlockSize
            k = m_fragMap.Item(k)
          End If
          id += 1
        Loop Until id = fil.m_fileSize
      End If
    Catch e As Exception
      MsgBox(e.Message)
      bOK = False
    Finally
      If bw IsNot Nothing Then bw.Close()
      If br IsNot Nothing Then
        br.Close()
        infs.Close()
      End If
    End Try
    Return bOK
  End Function

  'used to get a material's image
  'the image is retrieved from a VTF (GCF file)
  Friend Function GetImage(ByRef tex As CMaterialLibraryEntry, ByVal maxSize As Integer) As System.Drawing.Image
    Dim br As BinaryReader = Nothing
    Dim br2 As BinaryReader
    Dim addThumbnail As Boolean = True
    Dim bwBMPmem As BinaryWriter = Nothing
    Dim outMem As BinaryWriter = Nothing
    Dim sector, fileSize As Integer
    Dim firstDataBlockIndex As Integer
    Dim id As Integer
    Dim fs As FileStream = Nothing
    Dim memImage As System.Drawing.Image = Nothing
    Dim bytesInBlock As Integer
    Dim returnImage As System.Drawing.Image = Nothing
    Dim ms As MemoryStream = Nothing
    ' Decodes the VTF's full-size DXT1 or DXT5 image into a 32-bit BMP in memory and returns it as
    ' a Bitmap, shrunk to fit maxSize when needed. It also stores the size in tex, and returns
    ' Nothing for unknown names, other formats or any error.
    If Me.m_files.ContainsKey(tex.m_name) Then
      firstDataBlockIndex = m_files(tex.m_name).m_firstDataBlockIndex
      sector = m_firstBlockOffset + firstDataBlockIndex * m_dataBlockSize
      fileSize = m_files(tex.m_name).m_fileSize
    Else
      Return Nothing
    End If
    ' A computed offset of 0 is taken as "nothing to read".
    If sector <> 0 Then
      Try
        fs = New FileStream(m_GCFFileName, FileMode.Open, FileAccess.Read)
        br = New BinaryReader(fs)
        ms = New MemoryStream
        outMem = New BinaryWriter(ms)
        br2 = New BinaryReader(ms)
        ' A size that is negative or larger than the whole archive is rejected before any bytes
        ' are copied; the Finally block still closes the streams.
        If fileSize < 0 OrElse fileSize > fs.Length Then Return Nothing
        fs.Position = sector
        If fileSize <= m_dataBlockSize Then
          For id = 1 To fileSize
            outMem.Write(br.ReadByte)
          Next
        Else
          Dim k As Integer = firstDataBlockIndex
          Do
            outMem.Write(br.ReadByte)
            bytesInBlock += 1
            If bytesInBlock = m_dataBlockSize Then
              bytesInBlock = 0
              fs.Position = m_firstBlockOffset + m_fragMap.Item(k) * m_dataBlockSize
              k = m_fragMap.Item(k)
            End If
            id += 1
          Loop Until id = fileSize
        End If
        ' The reassembled file is parsed from its start; the header fields are read in order even
        ' when they are not used, so that the reads below land on the right bytes.
        ms.Position = 0
        Dim signature As Byte() = br2.ReadBytes(4)
        Dim versionMajor As Integer = br2.ReadInt32
        Dim versionMinor As Integer = br2.ReadInt32
        Dim headerSize As UInt32 = br2.ReadUInt32
        Dim wWidth As Short = br2.ReadInt16
        Dim wHeight As Short = br2.ReadInt16
        Dim flags As Integer = br2.ReadInt32
        Dim frames As UInt16 = br2.ReadUInt16
        Dim firstFrame As UInt16 = br2.ReadUInt16
        Dim padding0 As Byte() = br2.ReadBytes(4)
        Dim reflectivityX As Single = br2.ReadSingle
        Dim reflectivityY As Single = br2.ReadSingle
        Dim reflectivityZ As Single = br2.ReadSingle
        Dim padding1 As Byte() = br2.ReadBytes(4)
        Dim bumpmapScale As Single = br2.ReadSingle
        Dim iImageFormat As UInt32 = br2.ReadUInt32
        Dim iMipMapCount As Byte = br2.ReadByte
        Dim iLowResImageFormat As UInt32 = br2.ReadUInt32
        Dim iLowResImageWidth As Byte = br2.ReadByte
        Dim iLowResImageHeight As Byte = br2.ReadByte
        tex.m_height = wHeight
        tex.m_width = wWidth

        'DXT1 or DXT5
        Dim sizeDivisor As Integer
        ' DXT1 takes half a byte per pixel, so the divisor is 2; DXT5 takes one byte per pixel, so
        ' it is 1.
        If iImageFormat = EImageFormat.FORMAT_DXT1 Then
          sizeDivisor = 2
        ElseIf iImageFormat = EImageFormat.IMAGE_FORMAT_DXT5 Then
          sizeDivisor = 1
        Else
          Return Nothing
        End If
        If wWidth <= 0 OrElse wHeight <= 0 Then Return Nothing
        ' For example, 256×256 DXT1 gives 65536 / 2 = 32768 bytes, and DXT5 gives 65536.
        Dim imSize As Integer = CInt(wWidth) * wHeight / sizeDivisor
        If imSize > ms.Length Then Return Nothing
        ' The image data is read from the last imSize bytes of the file.
        ms.Position = ms.Length - imSize

        'dest
        ms = New MemoryStream
        ' br2 still reads the VTF stream, because it was built on the first MemoryStream; ms now
        ' holds only the BMP that is being written.
        bwBMPmem = New BinaryWriter(ms)
        bwBMPmem.Write(CType(Asc("B"), Byte))
        bwBMPmem.Write(CType(Asc("M"), Byte))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CShort(0))
        bwBMPmem.Write(CShort(0))
        ' 54 is where the pixels start: the file header written here is 2+4+2+2+4 = 14 bytes and
        ' the info header that follows is 40.
        bwBMPmem.Write(CInt(54))
        bwBMPmem.Write(CInt(40))
        bwBMPmem.Write(CInt(wWidth))
        bwBMPmem.Write(CInt(wHeight))
        bwBMPmem.Write(CShort(1))
        ' 32 bits per pixel, written as blue, green, red and a zero byte for each pixel below.
        bwBMPmem.Write(CShort(32))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CInt(0))
        bwBMPmem.Write(CInt(0))
        ' Indexed [row, column]. VB bounds are inclusive, so there is one spare row and column.
        Dim colors(wHeight, wWidth) As CColorRGB
        Dim row As Integer = 0
        Dim col As Integer = 0
        ' One 4×4 block per pass: a 256×256 image has 65536 / 16 = 4096 blocks of 8 bytes each in
        ' DXT1, which adds up to imSize.
        For k As Integer = 0 To CInt(CInt(wWidth) * wHeight / 16) - 1
          ' DXT5 blocks start with 8 bytes of alpha, which are skipped here, so alpha is not
          ' decoded.
          If sizeDivisor = 1 Then
            br2.ReadInt32()
            br2.ReadInt32()
          End If
          m_color0 = GetRGB(br2.ReadUInt16)
          m_color1 = GetRGB(br2.ReadUInt16)
          ' The two extra colours are mixes of the stored endpoints at 2/3 and 1/3; this instance
          ' state is what PaletteColor returns for indices 2 and 3.
          m_color2 = 0.6666 * m_color0 + 0.3333 * m_color1
          m_color3 = 0.3333 * m_color0 + 0.6666 * m_color1
          Dim indicesRows01 As UInt16 = br2.ReadUInt16
          Dim indicesRows23 As UInt16 = br2.ReadUInt16
          ' Each pixel has a 2-bit index, lowest bits first: the first UInt16 holds rows 0 and 1
          ' and the second holds rows 2 and 3. For example, 0x00E4 gives row 0 the indices 0, 1,
          ' 2, 3.
          colors(row, col) = PaletteColor(indicesRows01 And 3)
          colors(row, col + 1) = PaletteColor((indicesRows01 And 12) >> 2)
          colors(row, col + 2) = PaletteColor((indicesRows01 And 48) >> 4)
          colors(row, col + 3) = PaletteColor((indicesRows01 And 192) >> 6)
          colors(row + 1, col) = PaletteColor((indicesRows01 And 768) >> 8)
          colors(row + 1, col + 1) = PaletteColor((indicesRows01 And 3072) >> 10)
          colors(row + 1, col + 2) = PaletteColor((indicesRows01 And 12288) >> 12)
          colors(row + 1, col + 3) = PaletteColor((indicesRows01 And 49152) >> 14)
          colors(row + 2, col) = PaletteColor(indicesRows23 And 3)
          colors(row + 2, col + 1) = PaletteColor((indicesRows23 And 12) >> 2)
          colors(row + 2, col + 2) = PaletteColor((indicesRows23 And 48) >> 4)
          colors(row + 2, col + 3) = PaletteColor((indicesRows23 And 192) >> 6)
          colors(row + 3, col) = PaletteColor((indicesRows23 And 768) >> 8)
          colors(row + 3, col + 1) = PaletteColor((indicesRows23 And 3072) >> 10)
          colors(row + 3, col + 2) = PaletteColor((indicesRows23 And 12288) >> 12)
          colors(row + 3, col + 3) = PaletteColor((indicesRows23 And 49152) >> 14)
          col += 4
          ' Moves to the next band of four rows once col reaches the width exactly, which happens
          ' when the width is a multiple of 4.
          If col = wWidth Then
            col = 0
            row += 4
          End If
        Next
        ' BMP rows with a positive height run bottom-up, so writing starts at the last decoded
        ' row.
        row = wHeight - 1
        col = 0
        For k As Integer = 0 To CInt(wWidth) * wHeight - 1
          bwBMPmem.Write(colors(row, col).blue)
          bwBMPmem.Write(colors(row, col).green)
          bwBMPmem.Write(colors(row, col).red)
          bwBMPmem.Write(CByte(0))
          col += 1
          If col >= wWidth Then
            col = 0
            row -= 1
          End If
        Next
        Dim createThumbnail As Boolean = False
        Dim ratio As Single = 1
        ' A maxSize of 0 or less turns off shrinking, and the full-size image is returned.
        If maxSize <= 0 Then addThumbnail = False
        If wHeight > maxSize Then
          ratio = maxSize / wHeight
          createThumbnail = True
        End If
        ' The smaller of the two scale factors wins, so both sides fit: for 512×256 with maxSize
        ' 128, the height gives 0.5 and the width gives 0.25, and the result is 128×64.
        If wWidth > maxSize And maxSize / wWidth < ratio Then
          ratio = maxSize / wWidth
          createThumbnail = True
        End If
        ms.Position = 0
        If createThumbnail And addThumbnail Then
          memImage = Drawing.Bitmap.FromStream(ms)
          returnImage = memImage.GetThumbnailImage(CInt(wWidth * ratio), CInt(wHeight * ratio), Nothing, Nothing)
          memImage.Dispose()
          memImage = Nothing
        Else
          ' A copy, since an image read from a stream needs the stream, which is closed below.
          memImage = Drawing.Bitmap.FromStream(ms)
          returnImage = New Drawing.Bitmap(memImage)
          memImage.Dispose()
          memImage = Nothing
        End If
      Catch e As Exception
        ' Errors are shown to the user, and returnImage is still Nothing here, so the caller gets
        ' Nothing.
        MsgBox(e.Message)
      Finally
        If bwBMPmem IsNot Nothing Then bwBMPmem.Close()
        If br IsNot Nothing Then br.Close()
        If fs IsNot Nothing Then fs.Close()
        If outMem IsNot Nothing Then outMem.Close()
      End Try
    End If
    Return returnImage
  End Function

  'just gets a VTF image and returns its DirectX Enumeration
  Friend Sub FillVTFData(ByRef tex As CMaterialLibraryEntry)
    Dim br As BinaryReader = Nothing
    Dim sector As Integer
    Dim firstDataBlockIndex As Integer
    Dim fs As FileStream = Nothing
    ' Reads only the VTF header to fill in the texture's width, height and Direct3D format; an
    ' unknown name does nothing.
    If Me.m_files.ContainsKey(tex.m_name) Then
      firstDataBlockIndex = m_files.Item(tex.m_name).m_firstDataBlockIndex
      sector = m_firstBlockOffset + firstDataBlockIndex * m_dataBlockSize
    Else
      Exit Sub
    End If
    If sector <> 0 Then
      Try
        fs = New FileStream(m_GCFFileName, FileMode.Open, FileAccess.Read)
        br = New BinaryReader(fs)
        ' The header is read straight from the first data block with no block walk, so only the
        ' header bytes need to lie in that block.
        fs.Position = sector
        Dim signature As Byte() = br.ReadBytes(4)
        Dim versionMajor As Integer = br.ReadInt32
        Dim versionMinor As Integer = br.ReadInt32
        Dim headerSize As UInt32 = br.ReadUInt32
        Dim wWidth As Short = br.ReadInt16
        Dim wHeight As Short = br.ReadInt16
        Dim flags As Integer = br.ReadInt32
        Dim frames As UInt16 = br.ReadUInt16
        Dim firstFrame As UInt16 = br.ReadUInt16
        Dim padding0 As Byte() = br.ReadBytes(4)
        Dim reflectivityX As Single = br.ReadSingle
        Dim reflectivityY As Single = br.ReadSingle
        Dim reflectivityZ As Single = br.ReadSingle
        Dim padding1 As Byte() = br.ReadBytes(4)
        Dim bumpmapScale As Single = br.ReadSingle
        Dim iImageFormat As UInt32 = br.ReadUInt32

        ' For formats other than these two, m_imageFormat keeps whatever value it had before.
        Select Case iImageFormat
          Case EImageFormat.FORMAT_DXT1 'dxt1
            tex.m_imageFormat = Microsoft.DirectX.Direct3D.Format.Dxt1
          Case EImageFormat.IMAGE_FORMAT_DXT5 'dxt5
            tex.m_imageFormat = Microsoft.DirectX.Direct3D.Format.Dxt5
        End Select
        tex.m_height = wHeight
        tex.m_width = wWidth
      Catch e As Exception
        UTILITY.ConsoleMessage("Unable to read the texture header of " & tex.m_name & ": " & e.Message, EConsoleMessageType.Warning)
      Finally
        If br IsNot Nothing Then br.Close()
        If fs IsNot Nothing Then fs.Close()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Values compared with the image format field of the VTF header; only DXT1 and DXT5 are decoded
  ''' by the methods here.
  ''' </summary>
  Private Enum EImageFormat As Integer
    FORMAT_NONE = -1
    FORMAT_DXT1 = 13
    FORMAT_DXT3 = 14
    IMAGE_FORMAT_DXT5 = 15
  End Enum

  'used to convert a VTF to a DDS memory stream 
  Friend Function GetDDSMemoryStream(ByRef tex As CMaterialLibraryEntry) As MemoryStream
    Dim br As BinaryReader = Nothing
    Dim br2 As BinaryReader
    Dim bwDDSmem As BinaryWriter = Nothing
    Dim outMem As BinaryWriter = Nothing
    Dim sector, fileSize As Integer
    Dim firstDataBlockIndex As Integer
    Dim id As Integer
    Dim fs As FileStream = Nothing
    Dim bytesInBlock As Integer
    Dim ms As MemoryStream = Nothing
    Dim s As MemoryStream = Nothing
    ' Returns the texture's full-size image as an in-memory DDS file positioned at 0, and sets the
    ' size and format on tex; it returns Nothing for unknown names or any error.
    If Me.m_files.ContainsKey(tex.m_name) Then
      firstDataBlockIndex = m_files(tex.m_name).m_firstDataBlockIndex
      sector = m_firstBlockOffset + firstDataBlockIndex * m_dataBlockSize
      fileSize = m_files(tex.m_name).m_fileSize
    Else
      Return Nothing
    End If
    If sector <> 0 Then
      Try
        fs = New FileStream(m_GCFFileName, FileMode.Open, FileAccess.Read)
        br = New BinaryReader(fs)
        s = New MemoryStream
        outMem = New BinaryWriter(s)
        br2 = New BinaryReader(s)
        ' These checks throw instead of returning so that the Catch block discards the
        ' half-written output in ms.
        If fileSize < 0 OrElse fileSize > fs.Length Then Throw New InvalidDataException("File size exceeds archive size.")
        fs.Position = sector
        If fileSize <= m_dataBlockSize Then
          For id = 1 To fileSize
            outMem.Write(br.ReadByte)
          Next
        Else
          Dim k As Integer = firstDataBlockIndex
          Do
            outMem.Write(br.ReadByte)
            bytesInBlock += 1
            If bytesInBlock = m_dataBlockSize Then
              bytesInBlock = 0
              fs.Position = m_firstBlockOffset + m_fragMap.Item(k) * m_dataBlockSize
              k = m_fragMap.Item(k)
            End If
            id += 1
          Loop Until id = fileSize
        End If
        s.Position = 0
        Dim signature As Byte() = br2.ReadBytes(4)
        Dim versionMajor As Integer = br2.ReadInt32
        Dim versionMinor As Integer = br2.ReadInt32
        Dim headerSize As UInt32 = br2.ReadUInt32
        Dim wWidth As Short = br2.ReadInt16
        Dim wHeight As Short = br2.ReadInt16
        Dim flags As Integer = br2.ReadInt32
        Dim frames As UInt16 = br2.ReadUInt16
        Dim firstFrame As UInt16 = br2.ReadUInt16
        Dim padding0 As Byte() = br2.ReadBytes(4)
        Dim reflectivityX As Single = br2.ReadSingle
        Dim reflectivityY As Single = br2.ReadSingle
        Dim reflectivityZ As Single = br2.ReadSingle
        Dim padding1 As Byte() = br2.ReadBytes(4)
        Dim bumpmapScale As Single = br2.ReadSingle
        Dim iImageFormat As UInt32 = br2.ReadUInt32
        'DXT1 or DXT5
        Dim sizeDivisor As Integer
        ' Other formats leave sizeDivisor at 0, so the imSize conversion below throws and the
        ' method ends in the Catch with Nothing.
        Select Case iImageFormat
          Case EImageFormat.FORMAT_DXT1 'dxt1
            sizeDivisor = 2
            tex.m_imageFormat = Microsoft.DirectX.Direct3D.Format.Dxt1
          Case EImageFormat.IMAGE_FORMAT_DXT5 'dxt5
            sizeDivisor = 1
            tex.m_imageFormat = Microsoft.DirectX.Direct3D.Format.Dxt5
        End Select

        If wWidth <= 0 OrElse wHeight <= 0 Then Throw New InvalidDataException("Invalid image dimensions.")
        ' The byte count is worked out the same way as in GetImage, and the data is again taken as
        ' the last imSize bytes of the VTF.
        Dim imSize As Integer = CInt(wWidth) * wHeight / sizeDivisor
        If imSize > s.Length Then Throw New InvalidDataException("Image data exceeds file size.")
        s.Position = s.Length - imSize
        'dest
        ms = New MemoryStream
        bwDDSmem = New BinaryWriter(ms)
        ' BinaryWriter writes these characters as single bytes, so the magic number takes 4 bytes.
        bwDDSmem.Write("D"c)
        bwDDSmem.Write("D"c)
        bwDDSmem.Write("S"c)
        bwDDSmem.Write(ChrW(32))

        ' The fields after the magic number add up to 124 bytes: 16 for size, flags, height and
        ' width, 56 of zeros, 8, 4 characters, 20, 4, then 16, which matches this value.
        bwDDSmem.Write(CInt(124)) 'size

        bwDDSmem.Write(CInt(&H1007))
        bwDDSmem.Write(CInt(wHeight)) 'height
        bwDDSmem.Write(CInt(wWidth)) 'width

        ' Fourteen zero Int32 fields fill the space between the width and the pixel format fields.
        For k As Int32 = 1 To 14
          bwDDSmem.Write(CInt(0))
        Next

        bwDDSmem.Write(CInt(32))
        bwDDSmem.Write(CInt(4))
        bwDDSmem.Write("D"c)
        bwDDSmem.Write("X"c)
        bwDDSmem.Write("T"c)

        ' Completes the four-character compression code with "1" or "5" after "DXT".
        If iImageFormat = EImageFormat.FORMAT_DXT1 Then
          bwDDSmem.Write("1"c)
        ElseIf iImageFormat = EImageFormat.IMAGE_FORMAT_DXT5 Then
          bwDDSmem.Write("5"c)
        End If
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(4096))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))
        bwDDSmem.Write(CInt(0))

        ' The blocks are copied unchanged: 8 alpha bytes first for DXT5, then four Int16 values
        ' that hold the colour endpoints and the indices.
        For k As Integer = 0 To CInt(CInt(wWidth) * wHeight / 16) - 1
          If sizeDivisor = 1 Then
            bwDDSmem.Write(br2.ReadInt32)
            bwDDSmem.Write(br2.ReadInt32)
          End If

          bwDDSmem.Write(br2.ReadInt16)
          bwDDSmem.Write(br2.ReadInt16)
          bwDDSmem.Write(br2.ReadInt16)
          bwDDSmem.Write(br2.ReadInt16)
        Next

      Catch e As Exception
        ' On failure the partly built DDS stream is closed and dropped, so the caller receives
        ' Nothing.
        If bwDDSmem IsNot Nothing Then bwDDSmem.Close()
        If ms IsNot Nothing Then
          ms.Close()
          ms = Nothing
        End If
      Finally
        If br IsNot Nothing Then br.Close()
        If fs IsNot Nothing Then fs.Close()
        If outMem IsNot Nothing Then outMem.Close()
      End Try
    End If
    ' The reassembled VTF is no longer needed once the DDS copy exists.
    If s IsNot Nothing Then
      s.Dispose()
      s = Nothing
    End If
    If ms IsNot Nothing Then ms.Position = 0
    Return ms
  End Function

  Friend Function GetMemoryStreamFromFileName(ByVal fileName As String) As MemoryStream
    Dim br As BinaryReader = Nothing
    Dim bw As BinaryWriter = Nothing
    Dim sector, fileSize As Integer
    Dim fil As CFileInGCF
    Dim firstDataBlockIndex As Integer
    Dim fs As FileStream = Nothing
    Dim ms As MemoryStream = Nothing
    Dim bOK As Boolean = True
    Dim count As Integer
    Dim id As Integer
    ' Keys are stored in lowercase, so the lookup lowercases too; an unknown name leaves sector at
    ' 0, and Nothing is returned.
    fileName = fileName.ToLower
    If m_files.ContainsKey(fileName) Then
      fil = m_files.Item(fileName)
      firstDataBlockIndex = fil.m_firstDataBlockIndex
      fileSize = fil.m_fileSize
      sector = m_firstBlockOffset + firstDataBlockIndex * m_dataBlockSize
    End If
    If sector <> 0 Then
      Try
        fs = New FileStream(m_GCFFileName, FileMode.Open, FileAccess.Read)
        br = New BinaryReader(fs)
        ms = New MemoryStream
        bw = New BinaryWriter(ms)
        ' A bad size becomes an exception so that bOK turns False and Nothing is returned.
        If fileSize < 0 OrElse fileSize > fs.Length Then Throw New InvalidDataException("File size exceeds archive size.")
        fs.Position = sector
        If fileSize <= m_dataBlockSize Then
          For ids As Integer = 1 To fileSize
            bw.Write(br.ReadByte)
          Next
        Else
          Dim k As Integer = firstDataBlockIndex
          Do
            bw.Write(br.ReadByte)
            count += 1
            If count = m_dataBlockSize Then
              count = 0
              fs.Position = m_firstBlockOffset + m_fragMap.Item(k) * m_dataBlockSize
              k = m_fragMap.Item(k)
            End If
            id += 1
          Loop Until id = fileSize
        End If
        ms.Position = 0
      Catch e As Exception
        bOK = False
      Finally
        If br IsNot Nothing Then
          ' Flushes the writer so that every copied byte is in ms before it is returned; the
          ' MemoryStream itself stays open for the caller.
          bw.Flush()
          br.Close()
        End If
      End Try
    End If
    If bOK Then
      Return ms
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' The field order differs from the constructor's order (r, g, b), so always set colours through
  ''' the named fields or the constructor.
  ''' </summary>
  Private Structure CColorRGB
    Friend red As Byte
    Friend blue As Byte
    Friend green As Byte
    Public Sub New(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte)
      red = r
      blue = b
      green = g
    End Sub
    ''' <summary>
    ''' Scales each channel by x when x is at most 1, and the result is rounded back into a byte; a
    ''' factor above 1 returns the colour unchanged.
    ''' </summary>
    Public Shared Operator *(ByVal x As Single, ByVal val2 As CColorRGB) As CColorRGB
      If x <= 1 Then
        Return New CColorRGB(x * val2.red, x * val2.green, x * val2.blue)
      Else
        Return val2
      End If
    End Operator

    ''' <summary>
    ''' Adds channel by channel; the 2/3 and 1/3 mixes used in GetImage add up to at most 255 for
    ''' each channel.
    ''' </summary>
    Public Shared Operator +(ByVal val1 As CColorRGB, ByVal val2 As CColorRGB) As CColorRGB
      Return New CColorRGB(val1.red + val2.red, val1.green + val2.green, val1.blue + val2.blue)
    End Operator
  End Structure

  ''' <summary>
  ''' Palette of the DXT block that is being decoded, set in GetImage and read by PaletteColor.
  ''' </summary>
  Private m_color0 As CColorRGB
  Private m_color1 As CColorRGB
  Private m_color2 As CColorRGB
  Private m_color3 As CColorRGB

  ''' <summary>
  ''' Maps a 2-bit index to a palette entry; any value above 2 gives colour 3.
  ''' </summary>
  Private Function PaletteColor(ByVal val As Integer) As CColorRGB
    Select Case val
      Case 0
        Return m_color0
      Case 1
        Return m_color1
      Case 2
        Return m_color2
      Case Else
        Return m_color3
    End Select
  End Function

  ''' <summary>
  ''' Unpacks a 16-bit 5-6-5 colour and scales each field to 0–255. For example, 0xF800 gives red 31
  ''' × 255 / 31 = 255, and 0x07E0 gives green 63 × 255 / 63 = 255.
  ''' </summary>
  Private Function GetRGB(ByVal color565 As UInt16) As CColorRGB
    Dim mRed As UInt16 = 63488 '0b1111100000000000
    Dim mGreen As UInt16 = 2016 '0b0000011111100000
    Dim mBlue As UInt16 = 31 '0b11111
    Dim red As Byte = CByte((color565 And mRed) >> 11) * 255 / 31
    Dim green As Byte = CByte((color565 And mGreen) >> 5) * 255 / 63
    Dim blue As Byte = CByte((color565 And mBlue) * 255 / 31)
    Return New CColorRGB(red, green, blue)
  End Function

  ''' <summary>
  ''' Data block layout read from the archive or cache: the byte offset of block 0 and the size of
  ''' each block.
  ''' </summary>
  Private m_firstBlockOffset As Integer
  Private m_dataBlockSize As Integer
  ''' <summary>
  ''' Stored as a single byte in the cache file, and used in m_files to tell materials, model parts
  ''' and sounds apart.
  ''' </summary>
  Friend Enum EFileInGCFExtension As Byte
    VTF = 1
    VMT = 2
    MDL = 3
    VVD = 4
    DX80 = 5
    WAV = 6
    MP3 = 7
  End Enum

  ''' <summary>
  ''' Only the fields the loader keeps from each 28-byte header block entry.
  ''' </summary>
  Private Structure GCFBlockEntry
    Dim fileDataSize As Integer
    Dim firstDataBlockIndex As Integer
    Dim directoryIndex As Integer
  End Structure

  ''' <summary>
  ''' One entry of the GCF directory tree; name and ParentIndex are used to rebuild the folder paths
  ''' that make up the keys.
  ''' </summary>
  Private Class GCFDirectoryEntry
    Public NameOffset As Integer
    Public DirectoryType As Integer
    Public ParentIndex As Integer
    Public name As String
    Public fullFileName As String
    Public firstBlockIndex As Integer
  End Class

End Class
