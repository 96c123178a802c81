''' <summary>
''' MFCore's own jobs through its public calls, each on small files written into a folder of the
''' test's own. The FGD include is joined with "\", so the tests run with MONO_IOMAP=all.
''' </summary>
Public Class MFCoreJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh instance, so each test gets its own folder. The GUID in "N" format is
    ''' 32 hex digits with no hyphens. Runs never share files, and Dispose deletes the folder
    ''' recursively.
    ''' </summary>
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), "mfcorejobstests_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The two globals are captured before a test can change them, so that Dispose can put them
    ''' back for whatever runs next in the process.
    ''' </summary>
    Private ReadOnly m_installDirectory As String = MFCore.Globals.g_InstallDirectory
    Private ReadOnly m_fgdLibrary As CFGDEntityLibrary_HalfLife = MFCore.Globals.g_FGDLibrary

    Public Sub New()
        ' CreateDirectory also creates the missing parent, so one call makes the test folder and
        ' its "cache" subfolder. The cache test expects pak0.cache to appear there.
        Directory.CreateDirectory(Path.Combine(m_folder, "cache"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is shared. It is turned off after every test, whichever test turned it on.
        CMediaLibrary.m_useCache = False
        MFCore.Globals.g_InstallDirectory = m_installDirectory
        MFCore.Globals.g_FGDLibrary = m_fgdLibrary
        ' The recursive delete removes the pak, wad, fgd, language and config files together with
        ' the cache subfolder.
        Directory.Delete(m_folder, True)
    End Sub

    ''' <summary>
    ''' "PACK", the directory's offset and length, one 64-byte entry per file (a 56-byte name, the
    ''' data's offset and its size), then the data.
    ''' </summary>
    Private Function WritePak(ByVal name As String, ByVal ParamArray namesAndTexts() As String) As String
        ' Arguments come in name/text pairs. With three pairs, count is 3, the directory is 192
        ' bytes at offset 12, and the first data starts at 204.
        Dim fileName As String = Path.Combine(m_folder, name)
        Using writer As New BinaryWriter(File.Create(fileName))
            ' Integer division, so an unpaired last string is dropped.
            Dim count As Integer = namesAndTexts.Length \ 2
            ' Write(Byte()) writes the raw bytes with no length prefix, unlike Write(String), so
            ' the magic stays exactly four bytes.
            writer.Write(System.Text.Encoding.ASCII.GetBytes("PACK"))
            ' An Integer literal picks the Int32 overload: four little-endian bytes. This is the
            ' directory's offset, straight after the 12-byte header.
            writer.Write(12)
            writer.Write(64 * count)
            ' Data follows the whole directory, so the first file's offset is 12 + 64 * count.
            Dim offset As Integer = 12 + 64 * count
            For i As Integer = 0 To count - 1
                ' An upper bound of 55 gives 56 zero-filled bytes, so shorter names end in null
                ' bytes. A name longer than 56 ASCII characters makes GetBytes throw.
                Dim entryName(55) As Byte
                System.Text.Encoding.ASCII.GetBytes(namesAndTexts(2 * i), 0, namesAndTexts(2 * i).Length, entryName, 0)
                writer.Write(entryName)
                writer.Write(offset)
                ' The string length is the byte count, since ASCII writes one byte per character.
                writer.Write(namesAndTexts(2 * i + 1).Length)
                offset += namesAndTexts(2 * i + 1).Length
            Next
            ' The data is written in directory order, so the running offsets computed above land
            ' on each text. For the first test: 204, then 212 after "RIFFbeep", then 216 after
            ' "IDST".
            For i As Integer = 0 To count - 1
                writer.Write(System.Text.Encoding.ASCII.GetBytes(namesAndTexts(2 * i + 1)))
            Next
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' ToArray copies the whole buffer whatever the stream's Position is, so a stream already read
    ''' to its end still gives its full text.
    ''' </summary>
    Private Shared Function Text(ByVal stream As MemoryStream) As String
        Return System.Text.Encoding.ASCII.GetString(stream.ToArray())
    End Function

    <Fact>
    Public Sub PakDirectoryIsReadAndAFileTakenOut()
        Dim pakName As String = WritePak("pak0.pak", "sound/beep.wav", "RIFFbeep", "models/crate.mdl", "IDST", "notes.txt", "skipped")
        Dim pak As New CUtilityPAK
        Dim sError As String = ""

        ' Passing sError as the assertion message shows the loader's reason if it fails.
        Assert.True(pak.LoadDirectoryFromPAK(pakName, sError), sError)

        ' Only models, sounds and sprites are listed.
        Assert.Equal(2, pak.m_directory.Count)
        Assert.True(pak.Contains("models/crate.mdl"))
        Assert.False(pak.Contains("notes.txt"))
        Assert.Equal("RIFFbeep", Text(pak.GetMemoryStreamFromFileName("sound/beep.wav")))
        Assert.Equal("IDST", Text(pak.GetMemoryStreamFromFileName("models/crate.mdl")))
    End Sub

    <Fact>
    Public Sub PakWithAMissingFileAnswersNothingAndAMissingPakFalse()
        Dim pak As New CUtilityPAK
        Dim sError As String = ""
        ' With one entry the data sits at 12 + 64 = 76.
        Assert.True(pak.LoadDirectoryFromPAK(WritePak("pak0.pak", "sound/beep.wav", "RIFF"), sError), sError)

        Assert.False(pak.Contains("sound/none.wav"))
        ' A name not in the directory gives Nothing rather than an exception.
        Assert.Null(pak.GetMemoryStreamFromFileName("sound/none.wav"))

        ' A fresh instance and a path that was never written.
        Assert.False(New CUtilityPAK().LoadDirectoryFromPAK(Path.Combine(m_folder, "none.pak"), sError))
        ' Only the prefix of the message is checked.
        Assert.StartsWith("Unable to find:", sError)
    End Sub

    <Fact>
    Public Sub PakDirectoryCacheGivesTheSameDirectory()
        ' With the install directory pointed at the test folder, the cache file is read back from
        ' its "cache" subfolder as pak0.cache, named after the archive.
        MFCore.Globals.g_InstallDirectory = m_folder
        CMediaLibrary.m_useCache = True
        Dim pakName As String = WritePak("pak0.pak", "sound/beep.wav", "RIFFbeep", "sprites/glow.spr", "IDSP")
        Dim sError As String = ""
        Assert.True(New CUtilityPAK().LoadDirectoryFromPAK(pakName, sError), sError)

        Dim cached As New CUtilityPAK
        ' The second instance never opens the pak's directory itself; it fills from the cache file
        ' that the first load left behind.
        Assert.True(cached.LoadDirectoryFromCache(Path.Combine(m_folder, "cache", "pak0.cache"), sError), sError)

        ' The cache keeps the archive's full path, which is what lets the stream below read the
        ' data from the original pak.
        Assert.Equal(pakName, cached.FileName)
        Assert.Equal(2, cached.m_directory.Count)
        Assert.Equal("IDSP", Text(cached.GetMemoryStreamFromFileName("sprites/glow.spr")))

        ' Without a cache folder the directory still loads; only the cache is not written.
        Directory.Delete(Path.Combine(m_folder, "cache"), True)
        ' No message argument here: only the True result matters.
        Assert.True(New CUtilityPAK().LoadDirectoryFromPAK(pakName, sError))
    End Sub

    <Fact>
    Public Sub WadTextureNameEndsAtItsNullByte()
        ' "WAD3", one entry, its directory at 12: the texture's offset, 12 bytes of sizes and type,
        ' a 16-byte name; then the texture at 44: a name, width and height 1, four offsets, a pixel.
        Dim fileName As String = Path.Combine(m_folder, "textures.wad")
        ' The offsets add up as follows. The header is 12 bytes. The entry is 4 + 12 + 16 bytes,
        ' so the texture starts at 44.
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(System.Text.Encoding.ASCII.GetBytes("WAD3"))
            writer.Write(1)
            writer.Write(12)
            writer.Write(44)
            writer.Write(New Byte(11) {})
            ' Exactly 16 bytes: "brick" (5), the null (1) and "leftover12" (10). The bytes after
            ' the null must not reach the key.
            writer.Write(System.Text.Encoding.ASCII.GetBytes("brick" & ChrW(0) & "leftover12"))
            ' The texture's own name is all zeros, so the "brick" key can only have come from the
            ' directory entry's name.
            writer.Write(New Byte(15) {})
            writer.Write(1)
            writer.Write(1)
            ' A bound of 16 gives 17 bytes: four zero Int32 offsets and the single pixel.
            writer.Write(New Byte(16) {})
        End Using
        Dim wad As New CUtilityWAD
        ' Invoke writes a ByRef parameter's new value back into this array, so args(1) holds the
        ' error text afterwards.
        Dim args() As Object = {fileName, ""}
        ' The loader is a non-public instance method, so it is reached through reflection with
        ' these binding flags.
        Assert.True(CBool(GetType(CUtilityWAD).GetMethod("LoadDirectoryFromWAD", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(wad, args)), CStr(args(1)))
        Assert.Equal({"brick"}, wad.m_materials.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub PakReloadedFromAnotherArchiveListsOnlyThatArchive()
        Dim pak As New CUtilityPAK
        Dim sError As String = ""
        Assert.True(pak.LoadDirectoryFromPAK(WritePak("first.pak", "sound/first.wav", "first data"), sError), sError)

        ' The same instance loads a second archive. The assertions below show the first directory
        ' is replaced, not merged.
        Assert.True(pak.LoadDirectoryFromPAK(WritePak("second.pak", "sound/second.wav", "second"), sError), sError)

        Assert.False(pak.Contains("sound/first.wav"))
        ' "second" sits at offset 76 in second.pak and is read from that file.
        Assert.Equal("second", Text(pak.GetMemoryStreamFromFileName("sound/second.wav")))
    End Sub

    ''' <summary>
    ''' The include names only "base.fgd", so the parser must find it beside game.fgd. The model
    ''' path has an upper-case letter and the sprite path has a .vmt extension; the lookups later
    ''' show how both are normalised. The skin field's choices default to 1.
    ''' </summary>
    Private Function ParseGameFgd(ByVal library As CFGDEntityLibrary_HalfLife, ByRef message As String) As Boolean
        File.WriteAllLines(Path.Combine(m_folder, "base.fgd"), New String() {
            "@BaseClass = Breakable",
            "[",
            "    health(integer) : ""Health"" : 25 : ""Damage it takes.""",
            "]",
            "@BaseClass size(-8 -8 0, 8 8 32) color(0 255 0) = Sized []"})
        File.WriteAllLines(Path.Combine(m_folder, "game.fgd"), New String() {
            "// the game's classes",
            "@include ""base.fgd""",
            "@PointClass base(Breakable, Sized) studio(""models/Crate.mdl"") = prop_crate : ""A crate.""",
            "[",
            "    skin(choices) : ""Skin"" : 1 =",
            "    [",
            "        0 : ""Wood""",
            "        1 : ""Metal""",
            "    ]",
            "]",
            "@PointClass iconsprite(""editor/info_target.vmt"") = info_target : ""A target."" []"})
        ' Returns the parse result; message carries the reason when it is False.
        Return library.f_ParseFGD(Path.Combine(m_folder, "game.fgd"), message)
    End Function

    <Fact>
    Public Sub FgdWithAnIncludeFillsAnEntityAndNamesItsModelSpriteAndSize()
        Dim library As New CFGDEntityLibrary_HalfLife
        ' Dispose restores the global afterwards.
        MFCore.Globals.g_FGDLibrary = library
        Dim message As String = ""

        Assert.True(ParseGameFgd(library, message), message)

        ' The keys run B, i, p, S, so the classes are ordered without regard to case. The two base
        ' classes from the include are kept as classes too.
        Assert.Equal(New String() {"Breakable", "info_target", "prop_crate", "Sized"}, library.m_EntityClasses.Keys.ToArray())
        Dim entity As New CMapEntity(True)
        library.LoadEntity(entity, "prop_crate")
        Assert.Equal("prop_crate", entity.GetClassName())
        ' The value is the choices field's default.
        Assert.Equal("1", entity.GetPropertyValue("skin"))
        ' "models/Crate.mdl" in the file comes back lower-cased.
        Assert.Equal("models/crate.mdl", library.GetModelName("prop_crate"))
        ' The ".vmt" extension is dropped from the icon sprite.
        Assert.Equal("editor/info_target", library.GetIconSpriteName("info_target"))
        Dim min, max As Vector3
        ' prop_crate declares no size; the box comes from the Sized base's size(-8 -8 0, 8 8 32).
        library.GetSizeOfEntity("prop_crate", min, max)
        Assert.Equal(New Vector3(-8, -8, 0), min)
        Assert.Equal(New Vector3(8, 8, 32), max)
        ' An unknown class leaves the entity alone and has no model.
        Dim other As New CMapEntity(True)
        library.LoadEntity(other, "no_such_class")
        Assert.Equal(0, other.PropertyCount())
        ' An unknown class gives an empty string, not Nothing.
        Assert.Equal("", library.GetModelName("no_such_class"))
    End Sub

    <Fact>
    Public Sub FgdChildInheritsItsBaseClassFields()
        Dim library As New CFGDEntityLibrary_HalfLife
        MFCore.Globals.g_FGDLibrary = library
        Dim message As String = ""
        Assert.True(ParseGameFgd(library, message), message)

        Dim crate As CFGDEntity = library.m_EntityClasses("prop_crate")
        ' The health field from the Breakable base is copied into the child's own field table,
        ' with its default of "25".
        Assert.True(crate.m_fields.ContainsKey("health"))
        Assert.Equal("25", crate.m_fields("health").m_defaultvalue)
        ' color(0 255 0) is inherited from Sized, so green is 255.
        Assert.Equal(255, crate.m_color.G)
        Dim entity As New CMapEntity(True)
        library.LoadEntity(entity, "prop_crate")
        Assert.Equal("25", entity.GetPropertyValue("health"))

        ' A base class that was never defined fails the parse and names the fault.
        File.WriteAllText(Path.Combine(m_folder, "orphan.fgd"), "@PointClass base(Missing) = orphan : ""No parent."" []")
        ' A fresh library, so nothing parsed earlier can serve as the parent.
        Assert.False(New CFGDEntityLibrary_HalfLife().f_ParseFGD(Path.Combine(m_folder, "orphan.fgd"), message))
        ' Only the end of the message is checked.
        Assert.EndsWith("Class inheriting non-existing parent", message)
    End Sub

    <Fact>
    Public Sub LanguageFileIsParsedAndPhrasesLookedUp()
        Dim fileName As String = Path.Combine(m_folder, "english.txt")
        ' The second line's value is quoted. The third line's value is not quoted and holds
        ' further "=" signs.
        File.WriteAllLines(fileName, New String() {"// menu", "jobs_open = ""Open""", "jobs_sum = 1 + 1 = 2"})
        Dim sError As String = ""

        Assert.True(CLanguage.f_ParseLanguage(fileName, sError, False), sError)

        ' The surrounding quotes are stripped.
        Assert.Equal("Open", CLanguage.f_GetPhrase("jobs_open"))
        ' The line splits at its first "=" only; the rest is kept whole, trimmed of the spaces
        ' around it.
        Assert.Equal("1 + 1 = 2", CLanguage.f_GetPhrase("jobs_sum"))
        ' A missing key gives this text rather than an empty string or Nothing.
        Assert.Equal("Unknown key: jobs_close", CLanguage.f_GetPhrase("jobs_close"))
        Assert.False(CLanguage.f_ParseLanguage(Path.Combine(m_folder, "none.txt"), sError, False))
        ' A missing file gives False and this exact message.
        Assert.Equal("File does not exist", sError)
    End Sub

    <Fact>
    Public Sub GameConfigurationIsReadClonedSavedAndReadBack()
        Dim fileName As String = Path.Combine(m_folder, "config_demo.cfg")
        File.WriteAllLines(fileName, New String() {"// demo", "gamename=""Demo Game""", "gamecontentfile=""pak0.pak""", "defaultpointentity=""info_target""", "<models>", "crate=""models/crate.mdl""", "</models>"})
        Dim game As New CGame(fileName)
        Dim sError As String = ""

        Assert.True(game.f_ReadConfigFile(sError), sError)
        ' The name comes from the file name: "config_demo.cfg" gives "demo".
        Assert.Equal("demo", game.m_name)
        Assert.Equal("Demo Game", game.m_gameName)
        Assert.Equal(New String() {"pak0.pak"}, game.m_gameContentFiles.ToArray())
        ' Lines between <models> and </models> become key/value pairs in m_modelMatches.
        Assert.Equal("models/crate.mdl", game.m_modelMatches("crate"))

        ' The clone takes the new path and derives its name from it, so "config_copy.cfg" gives
        ' "copy".
        Dim copy As CGame = game.Clone(Path.Combine(m_folder, "config_copy.cfg"))
        Assert.Equal("copy", copy.m_name)
        ' Saves to the clone's own m_FileName, which the reread below opens.
        Assert.True(copy.f_SaveConfiguration(sError), sError)
        Dim reread As New CGame(copy.m_FileName)
        Assert.True(reread.f_ReadConfigFile(sError), sError)
        Assert.Equal("Demo Game", reread.m_gameName)
        Assert.Equal("info_target", reread.m_defaultPE)
        Assert.Equal("models/crate.mdl", reread.m_modelMatches("crate"))

        ' The original file is overwritten. Its second line has no "=", and the error names that
        ' line counting from 1.
        File.WriteAllLines(fileName, New String() {"gamename=""Demo""", "no equals sign"})
        Assert.False(New CGame(fileName).f_ReadConfigFile(sError))
        Assert.Equal("Error in configuration file at line number 2", sError)
    End Sub

    ''' <summary>
    ''' A box brush from six facets, each three points ordered so that the plane's normal points
    ''' into the box.
    ''' </summary>
    Private Shared Function BoxBrush(ByVal min As Vector3, ByVal max As Vector3, ByVal texture As String) As CBrush
        ' The facets come in this order: y = min, z = max (the top), x = max, y = max, z = min
        ' (the bottom) and x = min. The realignment test reads the top as m_Faces(1).
        Dim brush As New CBrush
        Dim planes As Vector3()() = {
            New Vector3() {New Vector3(max.X, min.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, min.Y, max.Z)},
            New Vector3() {New Vector3(min.X, min.Y, max.Z), New Vector3(min.X, max.Y, max.Z), New Vector3(max.X, max.Y, max.Z)},
            New Vector3() {New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, min.Y, min.Z), New Vector3(max.X, min.Y, max.Z)},
            New Vector3() {New Vector3(min.X, max.Y, min.Z), New Vector3(max.X, max.Y, min.Z), New Vector3(max.X, max.Y, max.Z)},
            New Vector3() {New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, min.Y, min.Z), New Vector3(max.X, min.Y, min.Z)},
            New Vector3() {New Vector3(min.X, min.Y, min.Z), New Vector3(min.X, max.Y, min.Z), New Vector3(min.X, max.Y, max.Z)}}
        For Each p As Vector3() In planes
            ' Every facet gets the same texture name and the same texture axes.
            brush.AddFacet(New CFacet(p(0), p(1), p(2), texture, New CTextureUV(1, 0, 0, 0), New CTextureUV(0, 0, -1, 0), 1, 1, 0))
        Next
        Dim sError As String = ""
        ' A False result fails whichever test is building the box.
        Assert.True(brush.BuildBrushFaces(sError, True, True), sError)
        Return brush
    End Function

    Private Shared Sub AssertBox(ByVal min As Vector3, ByVal max As Vector3, ByVal brush As CBrush)
        ' A tolerance of 0.01 allows for float error after scaling and rotation. The message shows
        ' both boxes when it fails.
        Assert.True((brush.BoundBoxMin - min).Length < 0.01F AndAlso (brush.BoundBoxMax - max).Length < 0.01F,
                    "expected " & min.ToString() & " to " & max.ToString() & ", got " & brush.BoundBoxMin.ToString() & " to " & brush.BoundBoxMax.ToString())
    End Sub

    <Fact>
    Public Sub MapHoldsEntitiesByKeyAndAlphabeticallyWithTexturesAndVisgroups()
        Dim map As New CMap
        Assert.Equal(0, map.WorldBrushCount)
        Dim names() As String = {"light", "info_target", "ambient_generic"}
        For i As Integer = 0 To 2
            Dim point As New CMapEntity(True)
            point.AddProperty("classname", names(i))
            ' The time stamp serves as the key: key 2 below returns the second entity,
            ' info_target.
            point.TimeStamp = i + 1
            map.AddPointEntity(point)
        Next
        Dim door As New CMapEntity(True)
        door.AddProperty("classname", "func_door")
        door.TimeStamp = 10
        ' AddBrush returns the key under which the brush can be fetched again.
        Dim key As Integer = door.AddBrush(BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door"))
        map.AddBrushEntity(door)
        map.AddTextureName("metal/door")
        ' The duplicate and the empty name add nothing: only one name is stored.
        map.AddTextureName("metal/door")
        map.AddTextureName("")
        map.m_visGroups.Add(New CGroup With {.m_name = "doors", .m_ID = 7, .m_visible = True})
        ' Only the added box joins visgroup 7. CMapEntity(True) already holds a brush of its own,
        ' at index 0.
        door.GetBrush(key).m_editor.m_visgroups.Add(7)

        ' Hides every object in group 7.
        map.SetObjectVisibility(New List(Of Integer) From {7}, False)

        Assert.Equal(3, map.PointEntityCount)
        Assert.Equal("info_target", map.f_GetPointEntityByKey(2).GetClassName())
        ' Ordered by class name: ambient_generic, info_target, light.
        Assert.Equal("ambient_generic", map.GetPointEntityByAlpha(0).GetClassName())
        Assert.Equal("light", map.GetPointEntityByAlpha(2).GetClassName())
        Assert.Same(door, map.f_GetBrushEntityByKey(10))
        ' No brush entity has time stamp 11, so the lookup gives Nothing.
        Assert.Null(map.f_GetBrushEntityByKey(11))
        Assert.Equal(New Object() {"metal/door"}, map.m_TextureNames.ToArray())
        ' The box in group 7 is hidden, while the entity's first brush, in no group, stays shown.
        Assert.Equal(0, door.GetBrush(key).m_editor.m_visGroupShown)
        Assert.Equal(1, door.GetBrushByIndex(0).m_editor.m_visGroupShown)
    End Sub

    <Fact>
    Public Sub BrushMovesScalesRotatesAndClones()
        Dim brush As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door")

        ' The box moves from 0..64 to 16..80 along X.
        brush.Move(New Vector3(16, 0, 0), False)
        AssertBox(New Vector3(16, 0, 0), New Vector3(80, 64, 64), brush)
        ' The box scales about its centre. X's centre is 48 and the half-width of 32 becomes 64,
        ' giving -16..112.
        brush.Scale(New Vector3(2, 1, 1))
        AssertBox(New Vector3(-16, 0, 0), New Vector3(112, 64, 64), brush)
        ' A quarter turn about Z around the centre (48, 32). The 128-wide X extent becomes Y: 32 ±
        ' 64 gives -32..96. The 64-wide Y extent becomes X: 48 ± 32 gives 16..80.
        brush.Rotate(New Vector3(0, 0, CSng(Math.PI / 2)))
        AssertBox(New Vector3(16, -32, 0), New Vector3(80, 96, 64), brush)

        Dim copy As CBrush = brush.f_Clone()
        ' The clone holds its own geometry: moving it leaves the original where it was.
        copy.Move(New Vector3(0, 0, 100), False)
        AssertBox(New Vector3(16, -32, 0), New Vector3(80, 96, 64), brush)
        AssertBox(New Vector3(16, -32, 100), New Vector3(80, 96, 164), copy)
    End Sub

    <Fact>
    Public Sub ClipCutsABrushInTwoAndKeepsTheFrontHalf()
        Dim brush As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door")

        ' The three points span the plane x = 32. Their order sets which side is kept.
        Dim result As String = brush.Clip(New Vector3() {New Vector3(32, 0, 64), New Vector3(32, 64, 64), New Vector3(32, 0, 0)})

        ' An empty string means the cut succeeded.
        Assert.Equal("", result)
        ' The cut face replaces part of the box, so six faces remain.
        Assert.Equal(6, brush.m_Faces.Length)
        AssertBox(New Vector3(0, 0, 0), New Vector3(32, 64, 64), brush)
        ' Swapping two points keeps the other half.
        Dim other As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door")
        ' The first two points are swapped, which reverses the plane's normal.
        Assert.Equal("", other.Clip(New Vector3() {New Vector3(32, 64, 64), New Vector3(32, 0, 64), New Vector3(32, 0, 0)}))
        AssertBox(New Vector3(32, 0, 0), New Vector3(64, 64, 64), other)
        ' A plane that misses the brush leaves it whole.
        Assert.Equal("Plane does not intersect selected brush.", brush.Clip(New Vector3() {New Vector3(500, 0, 64), New Vector3(500, 64, 64), New Vector3(500, 0, 0)}))
        AssertBox(New Vector3(0, 0, 0), New Vector3(32, 64, 64), brush)
    End Sub

    <Fact>
    Public Sub TraceHitsTheNearestFaceOrMisses()
        Dim brush As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door")
        Dim distance As Single
        Dim faceIndex As Integer = -1

        ' The ray goes down from z = 200 and meets the top at z = 64: 200 - 64 = 136.
        Assert.True(brush.f_TraceVector(New Vector3(32, 32, 200), New Vector3(0, 0, -1), distance, faceIndex))
        Assert.Equal(136.0F, distance, 3)
        Assert.Equal(64.0F, brush.m_Faces(faceIndex).m_Origin.Z, 3)

        faceIndex = -1
        ' Upward the ray meets nothing. Distance is set to Single.MaxValue and the face index is
        ' left as it was.
        Assert.False(brush.f_TraceVector(New Vector3(32, 32, 200), New Vector3(0, 0, 1), distance, faceIndex))
        Assert.Equal(Single.MaxValue, distance)
        Assert.Equal(-1, faceIndex)
        ' At x = 100 the ray passes beside the box. This overload takes no face index.
        Assert.False(brush.f_TraceVector(New Vector3(100, 32, 200), New Vector3(0, 0, -1), distance))
    End Sub

    <Fact>
    Public Sub TextureRealignmentRenamesEveryFaceAndSetsItsCoordinates()
        Dim brush As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "metal/door")

        ' Setting the brush's texture renames every face and recomputes their texture coordinates.
        brush.TextureName = "metal/rust"

        Assert.Equal("metal/rust", brush.TextureName)
        For i As Integer = 0 To brush.m_Faces.Length - 1
            Assert.Equal("metal/rust", brush.m_Faces(i).TextureName)
        Next
        ' Without a library entry the texture counts as 128 wide: on the top face U is X / 128.
        For Each vertex As Direct3D.CustomVertex.PositionTextured In brush.m_Faces(1).m_vertices
            Assert.Equal(vertex.X / 128.0F, vertex.Tu, 4)
        Next
    End Sub

    <Fact>
    Public Sub MapEntityAddsRemovesMovesAndClonesBrushes()
        Dim entity As New CMapEntity(True)
        entity.AddProperty("classname", "func_wall")
        ' CMapEntity(True) starts with a brush of its own. It is removed so that only the two
        ' boxes are counted.
        entity.RemoveBrush(entity.BrushKeys(0))
        Dim first As Integer = entity.AddBrush(BoxBrush(New Vector3(0, 0, 0), New Vector3(32, 32, 32), "a"))
        Dim second As Integer = entity.AddBrush(BoxBrush(New Vector3(64, 0, 0), New Vector3(96, 32, 32), "b"))

        ' Moving the entity moves each of its brushes 8 up in Z.
        entity.Move(New Vector3(0, 0, 8))
        ' The clone is taken before the removal, so it still holds both brushes.
        Dim twin As CMapEntity = entity.Clone()
        ' RemoveBrush returns the brush it took out. A second removal under the same key gives
        ' Nothing.
        Dim removed As CBrush = entity.RemoveBrush(first)

        Assert.Equal(second, first + 1)
        AssertBox(New Vector3(0, 0, 8), New Vector3(32, 32, 40), removed)
        Assert.Null(entity.RemoveBrush(first))
        Assert.Equal(1, entity.BrushCount)
        Assert.Equal("func_wall", twin.GetClassName())
        Assert.Equal(2, twin.BrushCount)
        ' The clone keeps the same keys but holds its own brush objects.
        Assert.NotSame(removed, twin.GetBrush(first))
        AssertBox(New Vector3(64, 0, 8), New Vector3(96, 32, 40), twin.GetBrush(second))
    End Sub

    <Fact>
    Public Sub FgdClassWhoseBracketOpensOnItsHeaderLineKeepsEveryField()
        Dim library As New CFGDEntityLibrary_HalfLife
        Dim message As String = ""
        File.WriteAllLines(Path.Combine(m_folder, "signs.fgd"), New String() {
            "@PointClass = info_sign : ""A sign."" [",
            "    message(string) : ""Message"" : ""Hello""",
            "    health(integer) : ""Health"" : 10",
            "    skin(integer) : ""Skin"" : 2",
            "]",
            "@PointClass = info_after : ""After."" []"})

        ' The "[" ends the header line. All three fields must still be read, and the class after
        ' it too.
        Assert.True(library.f_ParseFGD(Path.Combine(m_folder, "signs.fgd"), message), message)

        Assert.Equal(New String() {"info_after", "info_sign"}, library.m_EntityClasses.Keys.ToArray())
        Dim sign As CFGDEntity = library.m_EntityClasses("info_sign")
        ' Sorted, because the order of the field table is not what is being checked.
        Assert.Equal(New String() {"health", "message", "skin"}, sign.m_fields.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("10", sign.m_fields("health").m_defaultvalue)
        Assert.Equal("2", sign.m_fields("skin").m_defaultvalue)
    End Sub

    <Fact>
    Public Sub FgdFlagsWithADefaultOfZeroStartOff()
        Dim library As New CFGDEntityLibrary_HalfLife
        MFCore.Globals.g_FGDLibrary = library
        Dim message As String = ""
        File.WriteAllLines(Path.Combine(m_folder, "switch.fgd"), New String() {
            "@PointClass = light_switch : ""A switch.""",
            "[",
            "    spawnflags(flags) =",
            "    [",
            "        1 : ""Starts on"" : 1",
            "        2 : ""Starts locked"" : 0",
            "        4 : ""Silent""",
            "    ]",
            "]"})
        Assert.True(library.f_ParseFGD(Path.Combine(m_folder, "switch.fgd"), message), message)

        Dim flags As List(Of CFGDFlags) = library.m_EntityClasses("light_switch").m_fields("spawnflags").m_flags
        ' A third column of 1 sets the flag on, 0 sets it off, and a missing one counts as off.
        Assert.Equal(New Boolean() {True, False, False}, flags.Select(Function(f) f.m_defaultSetting).ToArray())
        Dim entity As New CMapEntity(False)
        entity.AddProperty("classname", "light_switch")
        ' No library is passed. The global one set above supplies the class.
        entity.FillPropertiesFromFGD()
        ' Only flag 1 starts on, so the value is 1. If flag 2 were on as well it would read 3.
        Assert.Equal("1", entity.GetPropertyValue("spawnflags"))
    End Sub

    <Fact>
    Public Sub MapEntityTraceNamesTheFaceOfTheNearestBrush()
        Dim entity As New CMapEntity(True)
        entity.RemoveBrush(entity.BrushKeys(0))
        ' The near box spans z 100..164, so the downward ray meets it first, at 200 - 164 = 36.
        Dim near As CBrush = BoxBrush(New Vector3(0, 0, 100), New Vector3(64, 64, 164), "a")
        ' The farther box is turned a quarter about X, so its top is a face of another index.
        Dim far As CBrush = BoxBrush(New Vector3(0, 0, 0), New Vector3(64, 64, 64), "b")
        ' The quarter turn about X is around the cube's centre, so the box still fills 0..64. Only
        ' the order of its faces changes.
        far.Rotate(New Vector3(CSng(Math.PI / 2), 0, 0))
        entity.AddBrush(near)
        entity.AddBrush(far)
        Dim distance As Single
        Dim brush As CBrush = Nothing
        Dim face As CFace = Nothing
        Dim faceIndex As Integer = -1

        Assert.True(entity.f_TraceVector(New Vector3(32, 32, 200), New Vector3(0, 0, -1), distance, brush, face, faceIndex))

        Assert.Equal(36.0F, distance, 3)
        Assert.Same(near, brush)
        ' The face returned is the one at faceIndex within the brush returned.
        Assert.Same(face, brush.m_Faces(faceIndex))
        Assert.Equal(164.0F, face.m_Origin.Z, 3)
    End Sub

End Class
