''' <summary>
''' The console's commands as MainForm.ProcessCommand runs them against the program's classes,
''' with the program's config, the placeholder media that start.sh writes from it and the lobby
''' level; and the game picker's wrap. Memory's level path is joined with "\", so the tests run
''' with MONO_IOMAP=all, as test.sh sets it.
''' </summary>
Public Class MenuAndConsoleTests
    Implements IDisposable

    ''' <summary>
    ''' Length of one simulated frame in seconds, written to g_deltaTime and added to g_elapsedTime
    ''' each frame, so a 10-second limit is about 500 frames.
    ''' </summary>
    Private Const C_FRAME As Single = 0.02F

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets fresh globals from SetUpGlobals
    ''' and a freshly loaded lobby. If the load fails, the test fails with the loader's error text.
    ''' </summary>
    Public Sub New()
        Dim sError As String = ""
        ' The size becomes the client size of the device window, which the orthographic projection
        ' reads.
        SetUpGlobals(New Size(1014, 732))
        ' The mole's model loading repaints the loading bar.
        G.g_BaseForm.ProgressBar_Loading = New ProgressBar()
        G.g_world = New CWorld()
        Assert.True(G.g_world.LoadMap(Path.Combine(ProgramFolder, "levels", "lobby.vmf"), sError), sError)
    End Sub

    ''' <summary>
    ''' Runs after each test. It purges every object the test spawned and disposes the world that
    ''' the constructor loaded.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        G.g_ObjectManager.PurgeAllObjects()
        G.g_world.Dispose()
    End Sub

    ''' <summary>
    ''' The console keeps everything written to it, so most assertions use Contains on this text
    ''' rather than Equal.
    ''' </summary>
    Private Shared Function ConsoleText() As String
        Return G.g_Console.RichTextBox1.Text
    End Function

    ''' <summary>
    ''' The number of entries GetObjectsByType returns for t. The spawn test expects exactly 1 or 0.
    ''' </summary>
    Private Shared Function Count(ByVal t As Type) As Integer
        Return G.g_ObjectManager.GetObjectsByType(t).Length
    End Function

    <Fact>
    Public Sub WinLoseAndDieEndTheRunningGameAndRestartLoadsItAgain()
        Dim sError As String = ""
        ' Index 0 of m_games is Memory, as the picker test's title list shows.
        Dim game As New CMemory(CBaseGame.m_games(0).m_details(0))
        game.m_scoreMultiplier = 1
        Assert.True(game.Startup(sError), sError)

        Dim commands() As String = {"win", "lose", "die"}
        Dim results() As ELevelState = {ELevelState.PlayerSucceeded, ELevelState.PlayerFailed, ELevelState.PlayerFailed}
        For i As Integer = 0 To commands.Length - 1
            ' The interrupt is set again each round because the previous command ended the level;
            ' the loop below then runs through Get Ready.
            CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
            ' The game gets 10 seconds, about 500 frames of 0.02 s, to reach Running before the
            ' assertion reports that it did not.
            Dim limit As Single = G.g_elapsedTime + 10.0F
            Do
                G.g_deltaTime = C_FRAME
                G.g_elapsedTime += C_FRAME
                ' The object manager is updated before the game, the same order GameTests.Frame
                ' uses when m_updateObjects is set.
                G.g_ObjectManager.OnFrameUpdate()
                game.OnFrameUpdate()
            Loop Until game.LevelState = ELevelState.Running OrElse G.g_elapsedTime > limit
            Assert.Equal(ELevelState.Running, game.LevelState)

            G.g_BaseForm.ProcessCommand(commands(i))
            ' The level state is read only after one more game frame has run following the
            ' command.
            game.OnFrameUpdate()
            Assert.Equal(results(i), game.LevelState)
        Next

        ' restart is checked through the form's ideal game state, not through the game's level
        ' state.
        G.g_BaseForm.ProcessCommand("restart")
        Assert.Equal(EGameState.InLevelLoad, G.g_BaseForm.m_idealGameState)
        ' The class's Dispose does not know about this game, so the test disposes it itself.
        game.Dispose()
    End Sub

    <Fact>
    Public Sub SpawnMakesEachObjectByItsNameUnlessItWouldIntersect()
        ' names and types are parallel arrays, one entry per index. Each name is sent in upper
        ' case, so the test expects the spawn command to match names regardless of case.
        Dim names() As String = {"acetylenetank", "barrel", "breenbust", "citizen", "crate", "headcrab", "healthkit", "itemcrate", "mole", "powerup", "propdoorrotating", "rollermine", "toilet", "watermelon"}
        Dim types() As Type = {GetType(CAcetyleneTank), GetType(CBarrel), GetType(CBreenBust), GetType(CCitizen), GetType(CCrate), GetType(CHeadCrab), GetType(CHealthKit), GetType(CItemCrate), GetType(CMole), GetType(CPowerUp), GetType(CPropDoorRotating), GetType(CRollerMine), GetType(CToilet), GetType(CWatermelon)}

        ' The spawn point is 384 units along Y from the player: here the middle of the lobby, 100
        ' units above its floor.
        G.g_player.m_Position = New Vector3(0, -384, 100)
        For i As Integer = 0 To names.Length - 1
            G.g_BaseForm.ProcessCommand("spawn " & names(i).ToUpper())
            Assert.Equal(1, Count(types(i)))
            ' The object is fetched by the first entry GetObjectsByType returns. m_BRemoveMe being
            ' False shows the spawn did not flag it for removal.
            Dim obj As CInteractingObject = CType(G.g_ObjectManager.GetObject(G.g_ObjectManager.GetObjectsByType(types(i))(0)), CInteractingObject)
            Assert.False(obj.m_BRemoveMe, names(i))
            ' The player at (0, -384, 100), plus 384 along Y, gives (0, 0, 100).
            Assert.Equal(New Vector3(0, 0, 100), obj.m_Position)
            ' Purging after each spawn keeps the next object at the same point from meeting this
            ' one.
            G.g_ObjectManager.PurgeAllObjects()
        Next

        ' A second barrel at the same point meets the first; a crate on the floor, away from them,
        ' meets the world.
        G.g_BaseForm.ProcessCommand("spawn barrel")
        G.g_BaseForm.ProcessCommand("spawn barrel")
        Assert.Contains("barrel would intersect another object", ConsoleText())
        ' The spawn point becomes (0, -250, 0), at floor height.
        G.g_player.m_Position = New Vector3(0, -384 - 250, 0)
        G.g_BaseForm.ProcessCommand("spawn crate")
        Assert.Contains("crate would intersect world", ConsoleText())
        ' The rejected spawns added nothing: only the first barrel remains.
        Assert.Equal(1, Count(GetType(CBarrel)))
        Assert.Equal(0, Count(GetType(CCrate)))

        G.g_BaseForm.ProcessCommand("spawn nothing")
        Assert.Contains("Unable to spawn objects of: nothing", ConsoleText())
    End Sub

    <Fact>
    Public Sub ThePeanutGalleryReactsToBVbGAndVg()
        ' The gallery is enabled and registered with the object manager, so the dialogues it
        ' starts are counted by Count.
        G.g_peanutGalleryEnabled = True
        Dim gallery As New CPeanutGallery(False)
        G.g_ObjectManager.AddObject(gallery)

        ' Parallel to commands; only the last entry is checked.
        Dim lines() As String = {"snd_action_bad", "snd_action_verybad", "snd_action_good", "snd_action_verygood"}
        Dim commands() As String = {"b", "vb", "g", "vg"}
        For i As Integer = 0 To commands.Length - 1
            ' Each command sets the player's recent action away from Neutral. One Think resets it
            ' to Neutral and adds one CScriptedDialog, so after the fourth command ("vg") there
            ' are 4.
            G.g_BaseForm.ProcessCommand(commands(i))
            Assert.NotEqual(EPlayerRecentAction.Neutral, G.g_player.m_recentAction)
            gallery.Think()
            Assert.Equal(EPlayerRecentAction.Neutral, G.g_player.m_recentAction)
            Assert.Equal(i + 1, Count(GetType(CScriptedDialog)))
        Next
        Dim dialog As CScriptedDialog = CType(G.g_ObjectManager.GetObject(G.g_ObjectManager.GetObjectsByType(GetType(CScriptedDialog)).Last()), CScriptedDialog)
        Assert.StartsWith(lines(3), dialog.m_scripts(0).m_sentence)
    End Sub

    <Fact>
    Public Sub TheConsoleRunsCommandsOnEnterWalksItsHistoryAndAnswersUnknownOnes()
        ' The handler is private, so it is reached by reflection and invoked with the text box as
        ' sender, as the form would call it.
        Dim keyDown As MethodInfo = GetType(CConsole).GetMethod("TextBox_Command_KeyDown", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim box As TextBox = G.g_Console.TextBox_Command
        Dim press = Sub(key As Keys) keyDown.Invoke(G.g_Console, New Object() {box, New KeyEventArgs(key)})

        box.Text = "g_debugai 1"
        press(Keys.Enter)
        Assert.True(G.g_debugAI)
        Assert.Equal("", box.Text)
        box.Text = "g_debugai 0"
        press(Keys.Enter)
        Assert.False(G.g_debugAI)

        ' An empty line does nothing; an unknown command is answered.
        Dim before As String = ConsoleText()
        press(Keys.Enter)
        Assert.Equal(before, ConsoleText())
        box.Text = "jump high"
        press(Keys.Enter)
        Assert.Contains("Unknown command: jump high", ConsoleText())

        ' Up starts at the most recently entered line. After four presses the box shows the oldest
        ' command, and Down then steps one toward the newer ones.
        press(Keys.Up)
        Assert.Equal("jump high", box.Text)
        press(Keys.Up)
        press(Keys.Up)
        press(Keys.Up)
        Assert.Equal("g_debugai 1", box.Text)
        press(Keys.Down)
        Assert.Equal("g_debugai 0", box.Text)
    End Sub

    <Fact>
    Public Sub ReloadConfigKeepsEveryDialogueLineASound()
        ' Reloads the G.g_config that SetUpGlobals read from the program's config file.
        G.g_config.ReloadConfig()
        Assert.Contains("Config file reloaded successfully", ConsoleText())

        ' m_dialogues is private; FieldOf finds it on CConfig or its base types.
        Dim dialogues = CType(FieldOf(GetType(CConfig), "m_dialogues").GetValue(G.g_config), List(Of CConfig.Dialogue))
        Assert.NotEmpty(dialogues)
        For Each dialogue As CConfig.Dialogue In dialogues
            For Each line As CConfig.Utterance In dialogue.utterances
                ' Every utterance name has to resolve to a sound entry with a path.
                Assert.NotNull(G.g_config.GetSound(line.name).path)
            Next
        Next
    End Sub

    <Fact>
    Public Sub TheGamePickerWrapsAtBothEnds()
        ' m_games is in the order that FillGameNames, called by SetUpGlobals, filled it.
        Dim titles As List(Of String) = CBaseGame.m_games.Select(Function(game) game.m_title).ToList()
        Assert.Equal({"Memory", "Snake", "Headcrab Invaders", "Pwn-the-Tool", "Cratetris", "Breakout"}, titles)

        ' Previous and Next step the index the way Button_Previous and Button_Next do.
        CBaseGame.m_currentGameNameIndex = 0
        ' From index 0, a step of -1 wraps to index 5 (Breakout); a step of +1 from 5 wraps back
        ' to 0 (Memory).
        CBaseGame.IncrementIndex(-1)
        Assert.Equal("Breakout", CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_title)
        CBaseGame.IncrementIndex(1)
        Assert.Equal("Memory", CBaseGame.m_games(CBaseGame.m_currentGameNameIndex).m_title)
    End Sub

End Class
