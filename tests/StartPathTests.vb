''' <summary>
''' The program's start path (config, level, world collisions) and the rules it rests on: the
''' config file's parse and the .vmf reader.
''' </summary>
Public Class StartPathTests

    ''' <summary>
    ''' Tests that never call SetUpGlobals still get a console for the messages the config and world
    ''' classes write; tests that do call it replace this one.
    ''' </summary>
    Public Sub New()
        If G.g_Console Is Nothing Then G.g_Console = New CConsole
    End Sub

    ''' <summary>
    ''' GetTempFileName creates an empty file with a unique name, which the text then overwrites.
    ''' The caller deletes the file.
    ''' </summary>
    Private Shared Function TempFile(ByVal text As String) As String
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllText(fileName, text)
        Return fileName
    End Function

    Private Shared Sub AssertNear(ByVal expected As Vector3, ByVal actual As Vector3)
        ' Passes when the two vectors are less than 0.001 apart; on failure the message prints
        ' both.
        Assert.True((actual - expected).Length < 0.001F, "expected (" & expected.X & ", " & expected.Y & ", " & expected.Z & "), got (" & actual.X & ", " & actual.Y & ", " & actual.Z & ")")
    End Sub

    ''' <summary>
    ''' The program set up and the invaders level loaded with text in it replaced by replacement.
    ''' </summary>
    Private Shared Function LoadInvaders(ByVal text As String, ByVal replacement As String) As CWorld
        ' Fresh globals give the level's entities, such as the doors, a new object manager to
        ' register in.
        SetUpGlobals()
        Dim sError As String = ""
        Dim level As String = File.ReadAllText(Path.Combine(ProgramFolder, "levels", "invaders.vmf"))
        ' String.Replace changes every occurrence of text. The file is deleted right after LoadMap
        ' returns.
        Dim fileName As String = TempFile(level.Replace(text, replacement))
        Dim world As New CWorld
        Assert.True(world.LoadMap(fileName, sError), sError)
        File.Delete(fileName)
        Return world
    End Function

    ''' <summary>
    ''' A sphere of radius 16 at position, moving at velocity, as the player is checked.
    ''' </summary>
    Private Shared Function Sphere(ByVal position As Vector3, ByVal velocity As Vector3) As CPlayer
        ' CPlayer serves as the carrier. With the SPHERE check type, collisions use the radius of
        ' 16.
        Dim obj As New CPlayer
        obj.m_collisionCheckType = ECollisionCheck.SPHERE
        obj.m_radius = 16
        obj.m_Position = position
        obj.m_velocity = velocity
        Return obj
    End Function

    <Fact>
    Public Sub ConfigAndLobbyLoadAndTheLobbyWallStopsASphere()
        Dim sError As String = ""
        ' The config is read here on its own, without the globals.
        Dim config As New CConfig(Path.Combine(ProgramFolder, "config", "config.cfg"))
        Assert.True(config.ReadConfigFile(sError), sError)
        Assert.NotNull(config.GetModelPath("mdl_crate"))

        Dim world As New CWorld
        Assert.True(world.LoadMap(Path.Combine(ProgramFolder, "levels", "lobby.vmf"), sError), sError)
        ' A point 8 units below the origin lies inside a brush; a point 100 units above it does
        ' not.
        Assert.True(world.IsSpawnPointInBrush(New Vector3(0, 0, -8)))
        Assert.False(world.IsSpawnPointInBrush(New Vector3(0, 0, 100)))

        ' The room's +X wall starts at X = 512. One tenth of a second ahead the sphere's centre is
        ' at X = 500, 12 units from the wall, so it touches it; CWorld writes the normal into the
        ' second argument and the contact point into the third, as CObjectManager passes them on.
        G.g_deltaTime = 0.1F
        Dim hitNormal, hitPoint As Vector3
        Assert.True(world.CheckCollisions(Sphere(New Vector3(490, 0, 100), New Vector3(100, 0, 0)), hitNormal, hitPoint))
        ' The normal points along -X, back into the room, and the contact lies on the wall plane X
        ' = 512 at the sphere's height.
        AssertNear(New Vector3(-1, 0, 0), hitNormal)
        AssertNear(New Vector3(512, 0, 100), hitPoint)

        ' Starting from the room's centre, 0.1 s at 100 units/s only reaches X = 10, far from
        ' every wall.
        Assert.False(world.CheckCollisions(Sphere(New Vector3(0, 0, 100), New Vector3(100, 0, 0)), hitNormal, hitPoint))
        world.Dispose()
    End Sub

    <Fact>
    Public Sub FacesGetTheirMaterialsTexturesFromTheArchivesAndAnUnknownMaterialNone()
        ' Renames the floor's material to one the archives do not hold.
        Dim world As CWorld = LoadInvaders("invaders/floor", "invaders/nosuchmaterial")

        ' The walls are world brushes, the doors brush entities.
        Assert.NotNull(world.GetTexture(CFace.m_textureNames.IndexOf("TOOLS/TOOLSBLACK")))
        Assert.NotNull(world.GetTexture(CFace.m_textureNames.IndexOf("invaders/door")))
        Assert.Null(world.GetTexture(CFace.m_textureNames.IndexOf("invaders/nosuchmaterial")))
        world.Dispose()
        ' Loading the level added its entities to the global object manager, so they are purged
        ' along with the world.
        G.g_ObjectManager.PurgeAllObjects()
    End Sub

    <Fact>
    Public Sub ADoorThatMovesDownOpensByItsHeightLessTheLip()
        ' Every door that carries movedir "0 0 0" in the level gets "0 180 0" instead.
        Dim world As CWorld = LoadInvaders("""movedir"" ""0 0 0""", """movedir"" ""0 180 0""")

        ' The door is 112 units high with a lip of 8.
        Dim door As CFuncDoorSliding = CType(G.g_ObjectManager.GetObject("door_left"), CFuncDoorSliding)
        ' The door's Open input is sent with an empty parameter.
        door.ProcessInput("Open", "")
        ' 20 frames of 0.1 s give the door 2 seconds of travel; the next assertion confirms it has
        ' finished opening.
        G.g_deltaTime = 0.1F
        For i As Integer = 1 To 20
            door.OnFrameUpdate()
        Next
        Assert.Equal(EDoorState.Open, door.DoorState)
        ' 112 units of height less the 8-unit lip gives 104 below its Origin.
        AssertNear(door.Origin - New Vector3(0, 0, 104), door.m_Position)
        world.Dispose()
        G.g_ObjectManager.PurgeAllObjects()
    End Sub

    <Fact>
    Public Sub TwoSpheresMeetHalfwayBetweenTheirCentres()
        SetUpGlobals()
        ' With a zero delta time neither sphere moves. Centres 20 apart with radii of 16 and 16
        ' (sum 32) already overlap, and the midpoint is X = 1010.
        G.g_deltaTime = 0
        G.g_ObjectManager.AddObject(Sphere(New Vector3(1000, 0, 100), New Vector3(0, 0, 0)))
        Dim mover As CPlayer = Sphere(New Vector3(1020, 0, 100), New Vector3(-10, 0, 0))
        ' The hit object, then the normal and the point, in the function's parameter order.
        Dim args() As Object = {mover, Nothing, Vector3.Empty, Vector3.Empty}
        ' Reflection copies the ByRef outputs back into args, so args(2) and args(3) hold the
        ' normal and the point after the call.
        Assert.True(CBool(GetType(CObjectManager).GetMethod("CheckCollisions", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(G.g_ObjectManager, args)))
        ' The normal points from the still sphere at 1000 toward the mover at 1020.
        AssertNear(New Vector3(1, 0, 0), CType(args(2), Vector3))
        AssertNear(New Vector3(1010, 0, 100), CType(args(3), Vector3))
        G.g_ObjectManager.PurgeAllObjects()
    End Sub

    <Fact>
    Public Sub AReloadThatFailsPartwayKeepsTheTablesItHad()
        ' A valid first file with one model and one sound, read successfully before the reload.
        Dim fileName As String = TempFile(String.Join(vbCrLf, New String() {
            "<models>", "mdl_box=models/box.mdl", "<sounds>", "snd_plain=ui/click.wav"}))
        Dim config As New CConfig(fileName)
        Dim sError As String = ""
        Assert.True(config.ReadConfigFile(sError), sError)

        ' The second sound's range is not a number, so the read stops after the first two lines.
        File.WriteAllText(fileName, String.Join(vbCrLf, New String() {
            "<models>", "mdl_box=models/other.mdl", "<sounds>", "snd_plain=ui/other.wav", "snd_bad=vo/x.wav,one,2"}))
        ' After the failed reload, neither the changed model path nor the changed sound path
        ' shows.
        config.ReloadConfig()
        Assert.Equal("models/box.mdl", config.GetModelPath("mdl_box"))
        Assert.Equal("ui/click.wav", config.GetSound("snd_plain").path)
        File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub ConfigReadsHeadingsCommentsRangesAndSkipsFaultyLines()
        Dim fileName As String = TempFile(String.Join(vbCrLf, New String() {
            "<models>",
            "mdl_box=models/box.mdl",
            "<SOUNDS>",
            "snd_plain=ui/click.wav",
            "snd_range=vo/line.wav,100,2000",
            "snd_two=vo/two.wav,5",
            "this line is faulty",
            "<skillsettings>",
            "sk_speed=2.5",
            "sk_old=1 // a comment, although it holds =",
            "sk_word=fast",
            "<dialogue>",
            "line1=vo/a.wav,0,100,0.0",
            "line2=vo/b.wav,0,100,2.5",
            "</dialogue>",
            "<unknown>",
            "sk_orphan=3"}))
        ' A fresh console assigned globally, so its text holds only what this read writes.
        Dim console As New CConsole
        G.g_Console = console
        Dim config As New CConfig(fileName)
        Dim sError As String = ""

        ' The read still returns True despite the faulty line and the non-numeric skill.
        Assert.True(config.ReadConfigFile(sError), sError)

        Assert.Equal("models/box.mdl", config.GetModelPath("mdl_box"))
        ' Headings are read in any case.
        Assert.Equal("ui/click.wav", config.GetSound("snd_plain").path)
        ' A sound's range: path, start, end; with only two parts the range stays 0, 0.
        Dim range As CConfig.SoundEntry = config.GetSound("snd_range")
        Assert.Equal("vo/line.wav", range.path)
        Assert.Equal(100, range.startPosition)
        Assert.Equal(2000, range.endPosition)
        Assert.Equal("vo/two.wav", config.GetSound("snd_two").path)
        Assert.Equal(0, config.GetSound("snd_two").endPosition)

        Assert.Equal(2.5F, config.GetSkillSetting("sk_speed"))
        ' A line holding "//" is a comment; an unknown heading stores nothing after it.
        Assert.Equal(0.0F, config.GetSkillSetting("sk_old"))
        Assert.Equal(0.0F, config.GetSkillSetting("sk_orphan"))

        ' The file holds only one dialogue, so the random pick can only return it.
        Dim dialogue As CConfig.Dialogue = config.RandomDialogue
        Assert.Equal(2, dialogue.utterances.Count)
        ' An utterance's time is the fourth comma-separated part.
        Assert.Equal(2.5F, dialogue.utterances(1).time)

        ' The faulty line (7) and the non-number skill are reported, and the read goes on.
        Dim consoleText As String = console.RichTextBox1.Text
        Assert.Contains("Error in configuration file at line number 7", consoleText)
        Assert.Contains("sk_word invalid", consoleText)
        File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub VmfReaderReadsABrushAndAnEntityWithConnections()
        ' The second connection separates its fields with ESC characters instead of commas; the
        ' reader is expected to split both the same way.
        Dim esc As String = Chr(27)
        ' A versioninfo block; a world with one solid whose six sides bound the cube from 0 to 64
        ' on each axis, plus an editor colour; a logic_relay entity with two connections and a
        ' visgroup; and a cameras block.
        Dim fileName As String = TempFile(String.Join(vbCrLf, New String() {
            "versioninfo", "{", vbTab & """formatversion"" ""100""", "}",
            "world", "{",
            vbTab & """id"" ""1""",
            vbTab & """classname"" ""worldspawn""",
            vbTab & "solid", vbTab & "{",
            vbTab & vbTab & """id"" ""7""",
            Side(1, "(0 64 64) (64 64 64) (64 0 64)", "[1 0 0 0] 0.25", "[0 -1 0 0] 0.25"),
            Side(2, "(0 0 0) (64 0 0) (64 64 0)", "[1 0 0 0] 0.25", "[0 -1 0 0] 0.25"),
            Side(3, "(0 64 64) (0 0 64) (0 0 0)", "[0 1 0 0] 0.25", "[0 0 -1 0] 0.25"),
            Side(4, "(64 64 0) (64 0 0) (64 0 64)", "[0 1 0 0] 0.25", "[0 0 -1 0] 0.25"),
            Side(5, "(64 64 64) (0 64 64) (0 64 0)", "[1 0 0 0] 0.25", "[0 0 -1 0] 0.25"),
            Side(6, "(64 0 0) (0 0 0) (0 0 64)", "[1 0 0 0] 0.25", "[0 0 -1 0] 0.25"),
            vbTab & vbTab & "editor", vbTab & vbTab & "{", vbTab & vbTab & vbTab & """color"" ""0 128 255""", vbTab & vbTab & "}",
            vbTab & "}",
            "}",
            "entity", "{",
            vbTab & """id"" ""20""",
            vbTab & """classname"" ""logic_relay""",
            vbTab & """targetname"" ""relay1""",
            vbTab & """origin"" ""32 32 96""",
            vbTab & "connections", vbTab & "{",
            vbTab & vbTab & """OnTrigger"" ""door1,Open,,0.5,1""",
            vbTab & vbTab & """OnTrigger"" ""door2" & esc & "Close" & esc & "fast" & esc & "2" & esc & "-1""",
            vbTab & "}",
            vbTab & "editor", vbTab & "{", vbTab & vbTab & """visgroupid"" ""3""", vbTab & "}",
            "}",
            "cameras", "{", vbTab & """activecamera"" ""-1""", "}"}))
        Dim map As New CMap
        Dim sError As String = ""

        Assert.True(CHL2Map.ReadMap(fileName, map, sError), sError)

        Assert.Equal("worldspawn", map.m_WorldSpawn.GetClassName)
        Assert.Equal(1, map.m_WorldSpawn.BrushCount)
        Dim brush As CBrush = map.m_WorldSpawn.GetBrushByIndex(0)
        Assert.Equal(7, brush.m_key)
        Assert.Equal(6, brush.m_Facets.Count)
        ' The editor colour "0 128 255" becomes a fully opaque colour.
        Assert.Equal(Drawing.Color.FromArgb(255, 0, 128, 255), brush.m_Color)
        Dim top As CFacet = brush.m_Facets(0)
        AssertNear(New Vector3(64, 64, 64), top.m_Points(1))
        Assert.Equal("wall", top.m_TextureName)
        Assert.Equal(0.25F, top.m_UScale)
        ' "[0 -1 0 0] 0.25" gives the axis (0, -1, 0) and a scale of 0.25.
        AssertNear(New Vector3(0, -1, 0), top.m_VAxis.m_axis)
        ' The faces are built from the six side planes before the point tests below.
        Assert.True(brush.BuildBrushFaces(sError, False, False), sError)
        ' (32, 32, 32) is the cube's centre; Z = 65 lies just above its top face at 64.
        Assert.True(brush.PointInBrush(New Vector3(32, 32, 32)))
        Assert.False(brush.PointInBrush(New Vector3(32, 32, 65)))

        ' The relay has no solid, so it counts as a point entity.
        Assert.Equal(0, map.BrushEntityCount)
        Assert.Equal(1, map.PointEntityCount)
        Dim relay As CMapEntity = map.f_GetPointEntityByKey(20)
        Assert.Equal("relay1", relay.Name)
        Assert.Equal("32 32 96", relay.GetPropertyValue("origin"))
        Assert.Contains(3, relay.m_editor.m_visgroups)
        Assert.Equal(2, relay.m_editor.m_connections.Count)
        Dim first As CConnection = relay.m_editor.m_connections(0)
        Assert.Equal("OnTrigger", first.m_myOutput)
        Assert.Equal("door1", first.m_targetEntity)
        Assert.Equal("Open", first.m_targetInput)
        Assert.Equal("", first.m_parameter)
        Assert.Equal("0.5", first.m_delay)
        ' The last field, 1, marks the connection once-only; -1 in the second connection does not.
        ' The delay is kept as the string "0.5".
        Assert.True(first.m_onlyOnce)
        Dim second As CConnection = relay.m_editor.m_connections(1)
        Assert.Equal("door2", second.m_targetEntity)
        Assert.Equal("fast", second.m_parameter)
        Assert.False(second.m_onlyOnce)
        File.Delete(fileName)
    End Sub

    ''' <summary>
    ''' Builds one side block at a two-tab indent. Its material is always "wall" and its rotation 0.
    ''' </summary>
    Private Shared Function Side(ByVal id As Integer, ByVal plane As String, ByVal uaxis As String, ByVal vaxis As String) As String
        Dim t As String = vbTab & vbTab
        Return String.Join(vbCrLf, New String() {
            t & "side", t & "{",
            t & vbTab & """id"" """ & id & """",
            t & vbTab & """plane"" """ & plane & """",
            t & vbTab & """material"" ""wall""",
            t & vbTab & """uaxis"" """ & uaxis & """",
            t & vbTab & """vaxis"" """ & vaxis & """",
            t & vbTab & """rotation"" ""0""",
            t & "}"})
    End Function

End Class
