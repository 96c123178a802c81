Imports System.Reflection
Imports System.Windows.Forms
Imports CratesandBarrels
Imports HostMedia
Imports Microsoft.DirectX.Direct3D
Imports Xunit
Imports G = CratesandBarrels.My.Globals

''' <summary>
''' Breakout as the program runs it: started from its level and driven frame by frame through
''' OnFrameUpdate, with the program's config and the placeholder media that start.sh writes from
''' it.
''' </summary>
Public Class BreakoutTests
    Implements IDisposable

    Private Const C_FRAME As Single = 0.02F

    Private ReadOnly m_archives As String = Path.Combine(Path.GetTempPath(), "breakouttests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_game As CBreakout

    Public Sub New()
        Dim install As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "001_CratesandBarrels", "src"))
        MFCore.Globals.g_InstallDirectory = install
        Dim configFile As String = Path.Combine(install, "config", "config.cfg")

        Dim list As New CMediaList()
        list.AddCodeNames()
        list.ReadConfig(configFile)
        list.ScanLevels(Path.Combine(install, "levels"))
        CHostMedia.WriteArchives(m_archives, list)
        Dim content As New MFCore.CGame()
        For Each archive As String In {CHostMedia.C_MATERIALSARCHIVE, CHostMedia.C_MODELSARCHIVE, CHostMedia.C_SOUNDSARCHIVE}
            content.m_gameContentFiles.Add(Path.Combine(m_archives, archive))
        Next
        Dim sError As String = ""
        Assert.True(MFCore.CMediaLibrary.FillLibrary(content, Nothing, False, sError), sError)

        G.g_Console = New CConsole()
        G.g_config = New CConfig(configFile)
        Assert.True(G.g_config.ReadConfigFile(sError), sError)
        G.g_Device = New Device(0, DeviceType.Hardware, New Control(), CreateFlags.SoftwareVertexProcessing, New PresentParameters())
        G.g_ObjectManager = New CObjectManager()
        G.g_SoundManager = New CSoundManager()
        G.g_GUIManager = New CGUIManager()
        G.g_player = New CPlayer()
        G.g_BaseForm = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MainForm)), MainForm)
        GC.SuppressFinalize(G.g_BaseForm)
        G.g_elapsedTime = 0
        G.g_deltaTime = 0

        GetType(CBaseGame).GetField("m_levelState", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, ELevelState.LevelDone)
        CBaseGame.m_requestFireWeaponPrimary = False
        CBaseGame.m_requestFireWeaponSecondary = False
        CBaseGame.FillGameNames()
        ' Breakout, "normal game", as MainForm makes it on Start Game!
        m_game = New CBreakout(CBaseGame.m_games(5).m_details(0))
        m_game.m_scoreMultiplier = 1
        Assert.True(m_game.Startup(sError), sError)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        G.g_ObjectManager.PurgeAllObjects()
        Directory.Delete(m_archives, True)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Shared Function FieldOf(ByVal name As String) As FieldInfo
        Dim t As Type = GetType(CBreakout)
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If f IsNot Nothing Then Return f
            t = t.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function

    Private Function GetField(Of T)(ByVal name As String) As T
        Return CType(FieldOf(name).GetValue(m_game), T)
    End Function

    Private Sub SetField(ByVal name As String, ByVal value As Object)
        FieldOf(name).SetValue(m_game, value)
    End Sub

    Private Function Ball() As CWatermelon
        Return GetField(Of CWatermelon())("m_balls")(0)
    End Function

    Private Function BlockCount() As Integer
        Return GetField(Of IList)("m_matrix").Count
    End Function

    Private Sub Frame()
        G.g_deltaTime = C_FRAME
        G.g_elapsedTime += C_FRAME
        m_game.OnFrameUpdate()
    End Sub

    Private Sub RunFor(ByVal seconds As Single)
        Dim endTime As Single = G.g_elapsedTime + seconds
        While G.g_elapsedTime < endTime
            Frame()
        End While
    End Sub

    ''' <summary>
    ''' Start Game!, ten seconds of Get Ready, then the ball is launched.
    ''' </summary>
    Private Sub StartLevel()
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Assert.Equal(ELevelState.GetReady, m_game.LevelState)
        RunFor(10.1F)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
        Assert.NotNull(Ball())
    End Sub

    Private Sub Aim(ByVal position As Vector3, ByVal direction As Vector3)
        Ball().m_Position = position
        Ball().m_velocity = 400 * Vector3.Normalize(direction)
    End Sub

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub ABallSentUpIntoABlockBreaksItScoresAndComesBack()
        StartLevel()
        Assert.Equal(65, BlockCount())

        ' Under the middle of the bottom row (its blocks are centred at Z 90), going up.
        Aim(New Vector3(0, 0, 20), New Vector3(0, 0.3, 1))
        Dim frames As Integer = 0
        While BlockCount() = 65 AndAlso frames < 50
            Frame()
            frames += 1
        End While

        Assert.Equal(64, BlockCount())
        Assert.Equal(1, GetField(Of Integer)("m_blocksDestroyed"))
        Assert.Equal(125, GetField(Of Integer)("m_targetScore"))
        Assert.True(Ball().m_velocity.Z < 0)
        ' Each block broken makes the ball 25 faster.
        Assert.Equal(425, Ball().m_velocity.Length, 1)
        Assert.Equal(ELevelState.Running, m_game.LevelState)

        RunFor(1)
        Assert.Equal(125, GetField(Of Integer)("m_currentScore"))
    End Sub

    <Fact>
    Public Sub TheBallBouncesOffTheWallsAndThePaddle()
        StartLevel()

        Aim(New Vector3(0, 470, -100), New Vector3(0, 1, -0.5))
        Frame()
        Assert.True(Ball().m_velocity.Y < 0)
        Assert.True(Ball().m_velocity.Z < 0)

        Aim(New Vector3(0, -200, 326), New Vector3(0, -0.5, 1))
        Frame()
        Assert.True(Ball().m_velocity.Z < 0)
        Assert.True(Ball().m_velocity.Y < 0)

        Dim paddle As CBarrel = GetField(Of CBarrel)("m_paddle")
        Dim top As Single = paddle.m_Position.Z + paddle.m_bbMax.Z
        Dim middle As Single = paddle.m_Position.Y + 0.5F * (paddle.m_bbMin.Y + paddle.m_bbMax.Y)
        Aim(New Vector3(0, middle, top + Ball().m_radius + 2), New Vector3(0, 0.3, -1))
        Frame()
        Assert.True(Ball().m_velocity.Z > 0)
    End Sub

    <Fact>
    Public Sub ANearlyVerticalBallKeepsItsSideAndDirection()
        StartLevel()

        ' Up and slightly to the left in open space: the path is opened out, not turned back.
        Aim(New Vector3(0, 0, -100), New Vector3(0, -0.05, 1))
        Frame()
        Assert.True(Ball().m_velocity.Y < 0)
        Assert.True(Ball().m_velocity.Z > 0)
        Assert.Equal(400, Ball().m_velocity.Length, 1)
    End Sub

    <Fact>
    Public Sub ALostBallCostsALifeAndTheLastOneEndsTheGame()
        StartLevel()

        Aim(New Vector3(0, 300, -430), New Vector3(0, 0.3, -1))
        Frame()
        Assert.Null(Ball())
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)

        ' Five seconds of dying, then a new ball with one life fewer.
        RunFor(5.1F)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
        Assert.Equal(2, GetField(Of Integer)("m_playerExtraLives"))
        Assert.NotNull(Ball())

        SetField("m_playerExtraLives", 0)
        Aim(New Vector3(0, 300, -430), New Vector3(0, 0.3, -1))
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)
        RunFor(5.1F)
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub EachBonusScoreGivesALifeUpToTheMostAllowed()
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Dim bonus As Integer = CInt(G.g_config.GetSkillSetting("sk_breakout_bonuslife"))
        Dim maxLives As Integer = CInt(G.g_config.GetSkillSetting("sk_breakout_maxlives"))

        SetField("m_targetScore", bonus + 1)
        SetField("m_currentScore", bonus + 1)
        Frame()
        Assert.Equal(4, GetField(Of Integer)("m_playerExtraLives"))
        Assert.Equal(2 * bonus, GetField(Of Integer)("m_bonusLifeScore"))

        SetField("m_playerExtraLives", maxLives)
        SetField("m_targetScore", 2 * bonus + 1)
        SetField("m_currentScore", 2 * bonus + 1)
        Frame()
        Assert.Equal(maxLives, GetField(Of Integer)("m_playerExtraLives"))
        Assert.Equal(3 * bonus, GetField(Of Integer)("m_bonusLifeScore"))
    End Sub

    <Fact>
    Public Sub AClearedLevelStartsTheNextAndThereIsNoLevelAfterTheLast()
        StartLevel()
        Dim smash As MethodInfo = GetType(CBreakout).GetMethod("SmashCrate", BindingFlags.Instance Or BindingFlags.NonPublic)

        ' Level 1 has no indestructible blocks: breaking every block completes it.
        While BlockCount() > 0
            smash.Invoke(m_game, New Object() {0})
        End While
        Frame()
        Assert.Equal(ELevelState.PlayerSucceeded, m_game.LevelState)
        RunFor(5.1F)
        Assert.Equal(ELevelState.GetReady, m_game.LevelState)
        Assert.Equal(2, GetField(Of Integer)("m_level"))
        Assert.Equal(46, BlockCount())

        ' The third level is the last: completing it ends the game.
        SetField("m_level", 3)
        CBaseGame.SetInterrupt(ELevelInterrupt.PlayerSucceeded)
        Frame()
        Assert.Equal(ELevelState.PlayerSucceeded, m_game.LevelState)
        RunFor(5.1F)
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

End Class
