Imports System
Imports System.IO

Public Class CUtilityPAK
    ''' <summary>
    ''' Lookup is an exact, case-sensitive key match on the directory built by either loader; the
    ''' ByRef name is never changed.
    ''' </summary>
    Public Function Contains(ByRef name As String) As Boolean
        'Does this directory contain the given gamepacks name?
        If m_directory.ContainsKey(name) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property FileName() As String
        Get
            Return m_PAKFileName
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds m_directory from the PAK at fileName, then, if that worked and caching is on,
    ''' writes the directory to a cache file. Returns False with sError set when the file is
    ''' missing, too short or not PACK, and returns True with sError set when only the cache write
    ''' failed.
    ''' </summary>
    Public Function LoadDirectoryFromPAK(ByVal fileName As String, ByRef sError As String) As Boolean

        Dim bFile As BinaryReader = Nothing
        Dim fStream As FileStream = Nothing
        sError = ""
        Dim success As Boolean = True
        ' Cleared before anything can fail, so a failed load leaves an empty directory rather than
        ' a stale one.
        m_directory.Clear()

        Try
            'Check if file exists.
            If Not System.IO.File.Exists(fileName) Then
                Throw New Exception("Unable to find:" & vbNewLine & fileName)
            End If

            'Open up the file for reading...
            Me.m_PAKFileName = fileName
            fStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            bFile = New BinaryReader(fStream)

            'Read the header...
            Dim pakHeader As Byte()
            Dim directoryOffset As Integer, entryCount As Integer
            ' Header is 12 bytes: a 4-byte magic, an Int32 directory offset and an Int32 directory
            ' length in bytes. A file shorter than this makes ReadInt32 throw, which the Catch
            ' turns into False.
            pakHeader = bFile.ReadBytes(4)
            directoryOffset = bFile.ReadInt32 'Directory offset (usually 12).
            ' Each directory entry is 64 bytes (56 name, 4 offset, 4 size), so a directory length
            ' of 640 gives 10 entries; any remainder is dropped by the integer division.
            entryCount = bFile.ReadInt32 \ 64 'Number of lumps.
            If (f_BytesToString(pakHeader) <> "PACK") Then
                Throw New Exception("Invalid format - file is not PACK in header.")
            End If
            fStream.Position = directoryOffset 'Seek location.

            'Read the directory...
            Dim ii As Integer
            Dim sName As String
            Dim dataOffset As Integer, iSize As Integer
            For ii = 0 To entryCount - 1
                ' The name is cut at its first zero byte by f_BytesToString.
                sName = f_BytesToString(bFile.ReadBytes(56)) 'Name of pack entry, usually a file name including extension in lower case.
                dataOffset = bFile.ReadInt32 'Offset to the data.
                iSize = bFile.ReadInt32 'Size of the data in bytes.

                'Accept only specific file types...
                If sName.EndsWith(".mdl") OrElse sName.EndsWith(".wav") OrElse sName.EndsWith(".spr") Then
                    'Does not already exist...
                    If Not m_directory.ContainsKey(sName) Then
                        ' Only .mdl, .wav and .spr names reach here, matched case-sensitively;
                        ' when a name appears twice, the first entry in the directory wins.
                        Dim newEntry As CPAKEntry
                        newEntry.m_name = sName
                        newEntry.m_dataOffset = dataOffset
                        newEntry.m_fileSize = iSize
                        Me.m_directory.Add(sName, newEntry)
                    End If
                End If
            Next ii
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
        ' Cache layout is a length-prefixed PAK path, an Int32 count, then for each entry a
        ' length-prefixed name and two Int32 values (offset, size); LoadDirectoryFromCache reads
        ' back exactly this order.
        If success AndAlso CMediaLibrary.m_useCache Then
            'Save the PAK file directory struct to the cache.
            Dim writer As BinaryWriter = Nothing
            'the closed file...
            Dim info As FileInfo = New FileInfo(fileName)
            ' For example, pak0.pak becomes the install directory's cache\pak0.cache.
            cacheName = Globals.g_InstallDirectory & "\cache\" & Path.ChangeExtension(info.Name, ".cache")
            Try
                fStream = New FileStream(cacheName, FileMode.Create, FileAccess.Write)
                writer = New BinaryWriter(fStream)

                'Write name of PAK file.
                writer.Write(Me.m_PAKFileName)
                'Write number of entries...
                writer.Write(Me.m_directory.Count)
                'Write each entry...

                For Each entry As CPAKEntry In Me.m_directory.Values
                    writer.Write(entry.m_name)
                    writer.Write(entry.m_dataOffset)
                    writer.Write(entry.m_fileSize)
                Next

            Catch ex As Exception
                'The directory itself has loaded, so a cache that can't be written is no failure.
                sError = ex.Message
            Finally
                'Close the WRITER.
                If Not writer Is Nothing Then
                    writer.Close()
                    'Make the CACHE FILE the same DATE as the PAK we were caching, only when it was written whole.
                    Dim newInfo As FileInfo = New FileInfo(cacheName)
                    ' sError is still empty here only if neither the load nor the write failed, so
                    ' a partly written cache keeps its own time rather than the PAK's.
                    If sError = "" Then newInfo.LastWriteTime = info.LastWriteTime
                End If
            End Try
        End If

        Return success
    End Function

    ''' <summary>
    ''' Turns bytes into text with one Chr per byte, stopping at the first zero byte; for example,
    ''' the bytes for "ab", then 0, then "x" give "ab", and an array with no zero is converted
    ''' whole.
    ''' </summary>
    Public Function f_BytesToString(ByVal bytes As Byte()) As String
        Dim myByte As Byte
        Dim myString As String = ""
        For Each myByte In bytes
            If myByte <> 0 Then
                myString &= Chr(myByte)
            Else
                'END OF STRING.
                Return myString
            End If
        Next
        Return myString
    End Function

    ''' <summary>
    ''' Reopens the PAK on every call and copies one entry's bytes into a new MemoryStream
    ''' positioned at 0. Returns Nothing when the name is not in the directory or the read fails;
    ''' the caller owns the returned stream.
    ''' </summary>
    Public Function GetMemoryStreamFromFileName(ByVal fileName As String) As System.IO.MemoryStream
        Dim myMemoryStream As System.IO.MemoryStream = Nothing
        Dim myWriter As System.IO.BinaryWriter = Nothing
        Dim myReader As System.IO.BinaryReader = Nothing
        Dim myFileStream As FileStream = Nothing
        Dim success As Boolean = True

        If m_directory.ContainsKey(fileName) Then

            Dim myEntry As CPAKEntry = m_directory(fileName)

            Try
                myFileStream = New FileStream(Me.m_PAKFileName, FileMode.Open, FileAccess.Read)
                myReader = New BinaryReader(myFileStream)
                myMemoryStream = New System.IO.MemoryStream
                myWriter = New BinaryWriter(myMemoryStream)
                myFileStream.Position = myEntry.m_dataOffset
                ' If the PAK ends before m_fileSize bytes, ReadBytes returns fewer bytes and
                ' raises no error.
                myWriter.Write(myReader.ReadBytes(myEntry.m_fileSize))
                myMemoryStream.Position = 0
            Catch ex As Exception
                success = False
            Finally
                If Not myReader Is Nothing Then
                    ' Only flushed, not closed, because closing the BinaryWriter would also close
                    ' the MemoryStream being returned.
                    myWriter.Flush()
                End If
                If Not myReader Is Nothing Then
                    ' Closing the reader also closes myFileStream.
                    myReader.Close()
                End If
            End Try

        End If

        If success Then
            Return myMemoryStream
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Replaces m_directory and m_PAKFileName with the contents of a cache written by
    ''' LoadDirectoryFromPAK. sError is written only on failure, and a failure partway through
    ''' leaves the entries read so far.
    ''' </summary>
    Public Function LoadDirectoryFromCache(ByVal cacheName As String, ByRef sError As String) As Boolean
        Dim myFileStream As FileStream = Nothing
        Dim myReader As BinaryReader = Nothing
        Dim success As Boolean = True
        m_directory.Clear()
        Try
            myFileStream = New FileStream(cacheName, FileMode.Open, FileAccess.Read)
            myReader = New BinaryReader(myFileStream)

            'Read name of PAK file.
            m_PAKFileName = myReader.ReadString()
            'Read number of entries...
            Dim number As Int32 = myReader.ReadInt32
            'Read each entry...
            Dim n As Integer
            For n = 0 To number - 1
                Dim thisEntry As CPAKEntry = Nothing
                thisEntry.m_name = myReader.ReadString
                thisEntry.m_dataOffset = myReader.ReadInt32
                thisEntry.m_fileSize = myReader.ReadInt32
                If Not m_directory.ContainsKey(thisEntry.m_name) Then
                    m_directory.Add(thisEntry.m_name, thisEntry)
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

    ''' <summary>
    ''' Copies one entry to a fixed output file. Returns False when the name is unknown; when the
    ''' entry can't be read, the Nothing stream makes the BinaryReader constructor throw, which is
    ''' shown in a message box and also gives False.
    ''' </summary>
    Public Function DumpFile(ByVal fullName As String) As Boolean
        If Not Me.m_directory.ContainsKey(fullName) Then
            Return False
        End If

        Dim writer As BinaryWriter = Nothing
        Dim reader As BinaryReader = Nothing
        Dim wStream As FileStream = Nothing
        Dim memStream As MemoryStream = Nothing
        Dim success As Boolean = True
        Try
            memStream = GetMemoryStreamFromFileName(fullName)
            reader = New BinaryReader(memStream)

            wStream = New FileStream("C:\crap.crap", FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(wStream)
            writer.Write(reader.ReadBytes(CInt(memStream.Length)))

        Catch ex As Exception
            MsgBox(ex.Message)
            success = False
        Finally
            ' Closing each wrapper also closes the FileStream or MemoryStream under it.
            If Not writer Is Nothing Then
                writer.Close()
            End If
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Set by either loader and reopened by GetMemoryStreamFromFileName for each entry read.
    ''' </summary>
    Public m_PAKFileName As String
    ''' <summary>
    ''' Keyed by entry name with the default case-sensitive comparer.
    ''' </summary>
    Public m_directory As New Dictionary(Of String, CPAKEntry)
End Class
