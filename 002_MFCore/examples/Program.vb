''' <summary>
''' Calls MFCore's own jobs on small files it writes into a temporary folder, and prints what they
''' return. Run with MONO_IOMAP=all under Mono, as the library builds paths with "\".
''' </summary>
Module Program

    ''' <summary>
    ''' Each job runs in turn against one folder of its own, and the Finally removes that folder
    ''' with everything the jobs wrote even when a job throws. The GUID in "N" form is 32 hex digits
    ''' with no dashes, so two runs never share a folder.
    ''' </summary>
    Sub Main()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mfcoreexample_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "cache"))
        ' CMediaLibrary builds cache paths as g_InstallDirectory & "\cache\", so the cache folder
        ' made just above is where a reader's cache lands when m_useCache is set.
        MFCore.Globals.g_InstallDirectory = folder
        Try
            PakJob(folder)
            FgdJob(folder)
            LanguageJob(folder)
            GameJob(folder)
            ' MapJob builds everything in memory and writes no files, so it needs no folder.
            MapJob()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A PAK: "PACK", the directory's offset and length, the files, then 64-byte entries (a
    ''' 56-byte name, the offset and the size of the data).
    ''' </summary>
    Sub WritePak(ByVal fileName As String, ByVal files As Dictionary(Of String, Byte()))
        ' For three files the 12-byte header is followed by their data at offsets 12, 20 and 24
        ' (8, 4 and 9 bytes), so the directory starts at 33 and the file ends at 33 + 3 * 64 =
        ' 225.
        Using writer As New BinaryWriter(File.Create(fileName))
            Dim offsets As New List(Of Integer)
            writer.Write(System.Text.Encoding.ASCII.GetBytes("PACK"))
            ' The directory offset is not known until the data is written, so 0 holds its place
            ' and is patched at the end. The length, files.Count * 64, is known now.
            writer.Write(0) : writer.Write(files.Count * 64)
            ' A Dictionary lists Keys and Values in the same order as each other. That is why
            ' offsets(index) in the second loop belongs to the same file as the data written here.
            For Each data As Byte() In files.Values
                offsets.Add(CInt(writer.BaseStream.Position))
                writer.Write(data)
            Next
            Dim directoryOffset As Integer = CInt(writer.BaseStream.Position)
            Dim index As Integer = 0
            For Each name As String In files.Keys
                ' An upper bound of 55 gives 56 bytes, left zero after the name as padding. A name
                ' longer than 56 characters makes GetBytes throw.
                Dim nameBytes(55) As Byte
                System.Text.Encoding.ASCII.GetBytes(name, 0, name.Length, nameBytes, 0)
                writer.Write(nameBytes) : writer.Write(offsets(index)) : writer.Write(files(name).Length)
                index += 1
            Next
            ' The header's second field starts at byte 4, after "PACK".
            writer.Seek(4, SeekOrigin.Begin)
            writer.Write(directoryOffset)
        End Using
    End Sub

    Sub PakJob(ByVal folder As String)
        Console.WriteLine("== PAK")
        Dim pakName As String = Path.Combine(folder, "pak0.pak")
        Dim files As New Dictionary(Of String, Byte())
        files.Add("sound/beep.wav", System.Text.Encoding.ASCII.GetBytes("RIFFbeep"))
        files.Add("models/crate.mdl", System.Text.Encoding.ASCII.GetBytes("IDST"))
        files.Add("readme.txt", System.Text.Encoding.ASCII.GetBytes("not taken"))
        WritePak(pakName, files)

        ' m_useCache is Shared, so it is set only around this job and cleared again at the end.
        ' The reader's cache is what LoadDirectoryFromCache reads below.
        CMediaLibrary.m_useCache = True
        Dim pak As New CUtilityPAK
        Dim sError As String = ""
        Console.WriteLine("LoadDirectoryFromPAK: " & pak.LoadDirectoryFromPAK(pakName, sError) & ", " & pak.m_directory.Count & " entries")
        Console.WriteLine("Contains sound/beep.wav: " & pak.Contains("sound/beep.wav") & ", readme.txt: " & pak.Contains("readme.txt"))
        Dim stream As MemoryStream = pak.GetMemoryStreamFromFileName("sound/beep.wav")
        Console.WriteLine("sound/beep.wav holds: " & System.Text.Encoding.ASCII.GetString(stream.ToArray()))
        Console.WriteLine("missing file gives Nothing: " & (pak.GetMemoryStreamFromFileName("sound/none.wav") Is Nothing))

        Dim cached As New CUtilityPAK
        ' The cache is named like FillLibrary names it, the archive's name with the extension
        ' changed to .cache, so pak0.pak gives pak0.cache.
        Console.WriteLine("LoadDirectoryFromCache: " & cached.LoadDirectoryFromCache(folder & "\cache\pak0.cache", sError) & ", " & cached.m_directory.Count & " entries from " & Path.GetFileName(cached.FileName))
        ' Replace keeps a multi-line error on one console line.
        Console.WriteLine("missing PAK: " & New CUtilityPAK().LoadDirectoryFromPAK(Path.Combine(folder, "none.pak"), sError) & ", " & sError.Replace(vbNewLine, " "))
        CMediaLibrary.m_useCache = False
    End Sub

    Sub FgdJob(ByVal folder As String)
        Console.WriteLine("== FGD")
        ' game.fgd reaches these two base classes only through its @include. prop_crate's
        ' base(Breakable, Sized) therefore resolves only if the include is followed. Breakable
        ' adds health with default 25, and Sized adds the box from (-8 -8 0) to (8 8 32).
        File.WriteAllLines(Path.Combine(folder, "base.fgd"), New String() {
            "// shared bases",
            "@BaseClass = Breakable",
            "[",
            "    health(integer) : ""Health"" : 25 : ""Damage it takes.""",
            "]",
            "@BaseClass size(-8 -8 0, 8 8 32) color(0 255 0) = Sized []"})
        File.WriteAllLines(Path.Combine(folder, "game.fgd"), New String() {
            "@include ""base.fgd""",
            "@PointClass base(Breakable, Sized) studio(""models/crate.mdl"") = prop_crate : ""A crate.""",
            "[",
            "    skin(choices) : ""Skin"" : 1 =",
            "    [",
            "        0 : ""Wood""",
            "        1 : ""Metal""",
            "    ]",
            "]",
            "@PointClass iconsprite(""editor/info_target.vmt"") = info_target : ""A target."" []"})
        ' orphan names a base that no file defines. It is parsed by a new library, so the classes
        ' parsed above cannot supply it.
        File.WriteAllLines(Path.Combine(folder, "orphan.fgd"), New String() {"@PointClass base(Missing) = orphan : ""No parent."" []"})

        Dim library As New CFGDEntityLibrary_HalfLife
        MFCore.Globals.g_FGDLibrary = library
        Dim message As String = ""
        Console.WriteLine("f_ParseFGD: " & library.f_ParseFGD(Path.Combine(folder, "game.fgd"), message) & ", classes: " & String.Join(" ", library.m_EntityClasses.Keys))
        Console.WriteLine("prop_crate fields: " & String.Join(" ", library.m_EntityClasses("prop_crate").m_fields.Keys))
        Dim entity As New CMapEntity(True)
        library.LoadEntity(entity, "prop_crate")
        Console.WriteLine("LoadEntity prop_crate: classname " & entity.GetClassName & ", health " & entity.GetPropertyValue("health") & ", skin " & entity.GetPropertyValue("skin"))
        Console.WriteLine("GetModelName: " & library.GetModelName("prop_crate") & ", GetIconSpriteName: " & library.GetIconSpriteName("info_target"))
        Dim min, max As Vector3
        library.GetSizeOfEntity("prop_crate", min, max)
        Console.WriteLine("GetSizeOfEntity: " & FormatVector(min) & " to " & FormatVector(max))
        Console.WriteLine("unknown class model: """ & library.GetModelName("nothing") & """")
        ' message is cleared so only the orphan parse's text is printed.
        message = ""
        Console.WriteLine("missing parent: " & New CFGDEntityLibrary_HalfLife().f_ParseFGD(Path.Combine(folder, "orphan.fgd"), message) & ", " & message.Replace(vbNewLine, " "))
    End Sub

    Sub LanguageJob(ByVal folder As String)
        Console.WriteLine("== Language")
        Dim fileName As String = Path.Combine(folder, "english.txt")
        ' "sum = 1 + 1 = 2" holds more than one "=", so the print shows how the line is split.
        ' "close" is defined nowhere, so its lookup at the next line shows what a missing phrase
        ' returns.
        File.WriteAllLines(fileName, New String() {"// menu", "open = ""Open""", "sum = 1 + 1 = 2"})
        Dim sError As String = ""
        Console.WriteLine("f_ParseLanguage: " & CLanguage.f_ParseLanguage(fileName, sError, False))
        Console.WriteLine("open: " & CLanguage.f_GetPhrase("open") & ", sum: " & CLanguage.f_GetPhrase("sum") & ", " & CLanguage.f_GetPhrase("close"))
        Console.WriteLine("missing file: " & CLanguage.f_ParseLanguage(Path.Combine(folder, "none.txt"), sError, False) & ", " & sError)
    End Sub

    Sub GameJob(ByVal folder As String)
        Console.WriteLine("== Game configuration")
        Dim fileName As String = Path.Combine(folder, "config_demo.cfg")
        ' The lines between <models> and </models> give the model matches read back as
        ' m_modelMatches("crate").
        File.WriteAllLines(fileName, New String() {"// demo", "gamename=""Demo Game""", "gamecontentfile=""pak0.pak""", "defaultpointentity=""info_target""", "<models>", "crate=""models/crate.mdl""", "</models>"})
        Dim game As New CGame(fileName)
        Dim sError As String = ""
        Console.WriteLine("f_ReadConfigFile: " & game.f_ReadConfigFile(sError) & ", " & game.m_name & ": " & game.m_gameName & ", " & game.m_gameContentFiles(0) & ", " & game.m_defaultPE & ", crate = " & game.m_modelMatches("crate"))
        ' The clone takes a new file name, so saving it leaves the original file as it is. The
        ' reread at the next lines checks that the saved text parses back to the same game name
        ' and match count.
        Dim copy As CGame = game.Clone(Path.Combine(folder, "config_copy.cfg"))
        Console.WriteLine("Clone then f_SaveConfiguration: " & copy.m_name & ", " & copy.f_SaveConfiguration(sError))
        Dim reread As New CGame(copy.m_FileName)
        Console.WriteLine("read back: " & reread.f_ReadConfigFile(sError) & ", " & reread.m_gameName & ", " & reread.m_modelMatches.Count & " model match")
        ' The original is overwritten with a line holding no "=", to show the error that
        ' f_ReadConfigFile reports.
        File.WriteAllLines(fileName, New String() {"gamename=""Demo""", "no equals sign"})
        Console.WriteLine("bad line: " & New CGame(fileName).f_ReadConfigFile(sError) & ", " & sError)
    End Sub

    ''' <summary>
    ''' A box brush from six facets, each three points ordered so that the plane's normal points
    ''' into the box.
    ''' </summary>
    Function BoxBrush(ByVal min As Vector3, ByVal max As Vector3, ByVal texture As String) As CBrush
        Dim brush As New CBrush
        ' Each row's three points lie on one side of the box, in the order -Y, +Z, +X, +Y, -Z, -X.
        ' The first row, for example, has Y = min.Y at every point.
        Dim corners As Vector3()() = {
            New Vector3() {New Vector3(max.X, min.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, min.Y, max.Z)},
            New Vector3() {New Vector3(min.X, min.Y, max.Z), New Vector3(min.X, max.Y, max.Z), New Vector3(max.X, max.Y, max.Z)},
            New Vector3() {New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, min.Y, min.Z), New Vector3(max.X, min.Y, max.Z)},
            New Vector3() {New Vector3(min.X, max.Y, min.Z), New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, max.Y, max.Z)},
            New Vector3() {New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(max.X, min.Y, min.Z)},
            New Vector3() {New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, max.Y, max.Z)}}
        For Each p As Vector3() In corners
            brush.AddFacet(New CFacet(p(0), p(1), p(2), texture, New CTextureUV(1, 0, 0, 0), New CTextureUV(0, 0, -1, 0), 1, 1, 0))
        Next
        Dim sError As String = ""
        brush.BuildBrushFaces(sError, True, True)
        Return brush
    End Function

    Function FormatVector(ByVal vec As Vector3) As String
        ' Rounding to two places keeps rounding noise out of the printed values, such as a
        ' coordinate near zero after the 90-degree rotation.
        Return "(" & Math.Round(vec.X, 2) & " " & Math.Round(vec.Y, 2) & " " & Math.Round(vec.Z, 2) & ")"
    End Function

    Function FormatBounds(ByVal brush As CBrush) As String
        Return FormatVector(brush.BoundBoxMin) & " to " & FormatVector(brush.BoundBoxMax)
    End Function

    Sub MapJob()
        Console.WriteLine("== Map and brushes")
        Dim map As New CMap
        ' Printed before anything is added, as the count for an empty map.
        Console.WriteLine("empty map WorldBrushCount: " & map.WorldBrushCount)
        Dim names() As String = {"light", "info_target", "ambient_generic"}
        For index As Integer = 0 To names.Length - 1
            Dim point As New CMapEntity(True)
            point.AddProperty("classname", names(index))
            ' TimeStamp serves as the entity's key: the three entities get 1, 2 and 3, and
            ' f_GetPointEntityByKey(1) below asks for the first one, "light".
            point.TimeStamp = index + 1
            map.AddPointEntity(point)
        Next
        Console.WriteLine("point entities by key 1: " & map.f_GetPointEntityByKey(1).GetClassName & ", alphabetical: " & String.Join(" ", Enumerable.Range(0, map.PointEntityCount).Select(Function(i) map.GetPointEntityByAlpha(i).GetClassName)))

        Dim door As New CMapEntity(True)
        door.AddProperty("classname", "func_door")
        door.TimeStamp = 10
        ' A new entity is shown here to hold at least one brush, BrushKeys(0). Removing it leaves
        ' the door with only the two boxes added next.
        door.RemoveBrush(door.BrushKeys(0))
        ' The key of the 64-unit cube at the origin is kept for the edits below. The second box
        ' spans X 100 to 132.
        Dim key As Integer = door.AddBrush(BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door"))
        door.AddBrush(BoxBrush(New Vector3(100, 0, 0), New Vector3(132, 32, 32), "metal/frame"))
        map.AddBrushEntity(door)
        ' The map's texture list is filled by hand from every name each brush uses: "metal/door"
        ' and "metal/frame".
        For Each brush As CBrush In door.Brushes
            For Each name As String In brush.AllTextureNames
                map.AddTextureName(name)
            Next
        Next
        Console.WriteLine("brush entity by key 10: " & map.f_GetBrushEntityByKey(10).GetClassName & ", " & door.BrushCount & " brushes, textures: " & String.Join(" ", map.m_TextureNames.ToArray()))

        ' The group's ID, 7, is what links it to the brush's m_visgroups. Hiding ID 7 is then read
        ' back through the brush's m_visGroupShown.
        map.m_visGroups.Add(New CGroup With {.m_name = "doors", .m_ID = 7, .m_visible = True})
        door.GetBrush(key).m_editor.m_visgroups.Add(7)
        map.SetObjectVisibility(New List(Of Integer) From {7}, False)
        Console.WriteLine("visgroup doors hidden: brush shown = " & door.GetBrush(key).m_editor.m_visGroupShown)

        Dim brushToEdit As CBrush = door.GetBrush(key)
        ' The cube's X range before the move is 0 to 64, so a move of +16 asks for 16 to 80. The
        ' bounds are printed after each of the three edits.
        brushToEdit.Move(New Vector3(16, 0, 0), False)
        Console.WriteLine("Move +16 X: " & FormatBounds(brushToEdit))
        brushToEdit.Scale(New Vector3(2, 1, 1))
        Console.WriteLine("Scale 2 X: " & FormatBounds(brushToEdit))
        ' The angle is in radians: PI / 2 about Z is a quarter turn.
        brushToEdit.Rotate(New Vector3(0, 0, CSng(Math.PI / 2)))
        Console.WriteLine("Rotate 90 about Z: " & FormatBounds(brushToEdit))

        ' The clip is done on a clone, and the original's bounds are printed next to it to show
        ' what the clip touched.
        Dim copy As CBrush = brushToEdit.f_Clone()
        ' The three points all have X = 48, so they define the plane X = 48. The second clip uses
        ' X = 500, a plane that misses the brush.
        Dim clipResult As String = copy.Clip(New Vector3() {New Vector3(48, 0, 32), New Vector3(48, 64, 32), New Vector3(48, 0, 0)})
        Console.WriteLine("Clip at X = 48: """ & clipResult & """, clone " & FormatBounds(copy) & ", original " & FormatBounds(brushToEdit))
        Console.WriteLine("Clip outside: " & copy.Clip(New Vector3() {New Vector3(500, 0, 32), New Vector3(500, 64, 32), New Vector3(500, 0, 0)}))

        Dim distance As Single
        Dim faceIndex As Integer = -1
        ' distance and faceIndex come back ByRef, and faceIndex starts at -1. The ray starts at Z
        ' = 200, above the brush, and points down.
        Console.WriteLine("f_TraceVector down from above: " & brushToEdit.f_TraceVector(New Vector3(40, 30, 200), New Vector3(0, 0, -1), distance, faceIndex) & ", distance " & distance & ", face " & faceIndex)
        ' The same start point, but the ray points up, away from the brush, through the overload
        ' without a face index.
        Console.WriteLine("f_TraceVector away: " & brushToEdit.f_TraceVector(New Vector3(40, 30, 200), New Vector3(0, 0, 1), distance))
        Console.WriteLine("PointInBrush centre: " & brushToEdit.PointInBrush(brushToEdit.m_Origin) & ", far away: " & brushToEdit.PointInBrush(New Vector3(1000, 0, 0)))

        brushToEdit.TextureName = "metal/rust"
        ' The UV of the first face's first vertex is printed to show the coordinates after the new
        ' name is set.
        Console.WriteLine("TextureName realigned: " & brushToEdit.TextureName & ", first corner UV " & brushToEdit.m_Faces(0).m_vertices(0).Tu & " " & brushToEdit.m_Faces(0).m_vertices(0).Tv)

        door.Move(New Vector3(0, 0, 8))
        Console.WriteLine("entity Move +8 Z: first brush " & FormatBounds(door.GetBrush(key)))
        ' The clone's class, brush count and TimeStamp are printed to show what Clone carries
        ' over.
        Dim twin As CMapEntity = door.Clone()
        Console.WriteLine("entity Clone: " & twin.GetClassName & ", " & twin.BrushCount & " brushes, key " & twin.TimeStamp)
        ' The same key is removed twice. The second call shows the result for a brush that is
        ' already gone, and the count shows what is left.
        Console.WriteLine("RemoveBrush: " & (door.RemoveBrush(key) IsNot Nothing) & ", again: " & (door.RemoveBrush(key) IsNot Nothing) & ", left " & door.BrushCount)
    End Sub

End Module
