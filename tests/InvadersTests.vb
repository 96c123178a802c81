Imports System.Reflection
Imports System.Windows.Forms
Imports CratesandBarrels
Imports HostMedia
Imports Microsoft.DirectX.Direct3D
Imports G = CratesandBarrels.My.Globals

''' <summary>
''' Headcrab Invaders as the program runs it: started from its level, driven frame by frame through
''' OnFrameUpdate with the keys the window forwards, with the program's config and the placeholder
''' media that start.sh writes from it.
''' </summary>
Public Class InvadersTests
    Implements IDisposable

    Private Const C_FRAME As Single = 0.02F

    Private ReadOnly m_archives As String = Path.Combine(Path.GetTempPath(), "invaderstests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_game As CSpaceInvaders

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

        ' The globals MainForm sets up; the window itself only lends its client size, which the
        ' orthographic projection reads.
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

        ' The level state is shared by all games; a game that has ended leaves it at LevelDone.
        GetType(CBaseGame).GetField("m_levelState", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, ELevelState.LevelDone)
        CBaseGame.m_requestFireWeaponPrimary = False
        CBaseGame.m_requestFireWeaponSecondary = False
        CBaseGame.FillGameNames()
        ' Headcrab Invaders, "normal game", as MainForm makes it on Start Game!
        m_game = New CSpaceInvaders(CBaseGame.m_games(2).m_details(0))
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
        Dim t As Type = GetType(CSpaceInvaders)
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

    Private Function Crab(ByVal row As Integer, ByVal col As Integer) As CHeadCrab
        Return CType(GetField(Of Array)("m_invaders").GetValue(row, col), CHeadCrab)
    End Function

    Private Function PlayerPosition() As Vector3
        Return GetField(Of Vector3)("m_playerPosition")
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

    Private Sub StartWave()
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Assert.Equal(ELevelState.GetReady, m_game.LevelState)
        RunFor(1.1F)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    ''' <summary>
    ''' A cleaver thrown by the front headcrab of the middle column, placed just under the
    ''' barnacle.
    ''' </summary>
    Private Sub CleaverAtBarnacle()
        Dim cleaver As New CCleaver(PlayerPosition() - New Vector3(0, 0, 40), New Vector3(0, 0, 1), 250, Crab(0, 5))
        GetField(Of List(Of CProjectile))("m_projectiles").Add(cleaver)
    End Sub

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub AWaveStartsAndTheTongueEatsTheFirstHeadcrabItReaches()
        StartWave()
        Dim count As Integer = 0
        For Each c As CHeadCrab In GetField(Of Array)("m_invaders")
            If c IsNot Nothing Then count += 1
        Next
        Assert.Equal(55, count)

        ' Line the barnacle up over the front headcrab of the middle column with the arrow keys.
        Dim target As CHeadCrab = Crab(0, 5)
        Dim key As Keys = If(target.m_Position.Y > PlayerPosition().Y, Keys.Right, Keys.Left)
        m_game.OnKeyDown(New KeyEventArgs(key))
        While Math.Abs(target.m_Position.Y - PlayerPosition().Y) > 5
            Frame()
        End While
        m_game.OnKeyUp(New KeyEventArgs(key))

        ' F shoots the tongue; it comes back with the headcrab, which is eaten and scored.
        m_game.OnKeyDown(New KeyEventArgs(Keys.F))
        Frame()
        m_game.OnKeyUp(New KeyEventArgs(Keys.F))
        RunFor(1)

        Assert.Null(Crab(0, 5))
        Assert.NotNull(Crab(1, 5))
        Assert.True(target.m_BRemoveMe)
        Assert.Equal(1, GetField(Of Integer)("m_invadersDestroyed"))
        Assert.Equal(CInt(G.g_config.GetSkillSetting("sk_headcrab_score")), GetField(Of Integer)("m_targetScore"))
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub TheGridStepsSidewaysThenUpAtTheEdgeAndTurnsBack()
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Dim stepInvaders As MethodInfo = GetType(CSpaceInvaders).GetMethod("StepInvaders", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim corner As CHeadCrab = Crab(0, 10)
        Dim start As Vector3 = corner.m_Position

        ' The right column starts at 300 and steps 20 a time; after 440 the next step would
        ' pass the 450 edge, so the grid climbs instead and then marches left.
        For i As Integer = 1 To 7
            stepInvaders.Invoke(m_game, Nothing)
            Assert.Equal(start.Y + 20 * i, corner.m_Position.Y, 3)
            Assert.Equal(start.Z, corner.m_Position.Z, 3)
        Next
        Assert.True(GetField(Of Boolean)("m_steppingUp"))

        stepInvaders.Invoke(m_game, Nothing)
        Assert.Equal(start.Y + 140, corner.m_Position.Y, 3)
        Assert.Equal(start.Z + 25, corner.m_Position.Z, 3)
        Assert.Equal(-1, GetField(Of Integer)("m_invaderDirection"))

        stepInvaders.Invoke(m_game, Nothing)
        Assert.Equal(start.Y + 120, corner.m_Position.Y, 3)
        Assert.Equal(start.Z + 25, corner.m_Position.Z, 3)
    End Sub

    <Fact>
    Public Sub ACleaverHittingTheBarnacleCostsALife()
        StartWave()
        CleaverAtBarnacle()
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)
        Assert.Equal(3, GetField(Of Integer)("m_playerExtraLives"))

        ' Five seconds of dying, then play resumes with one life fewer.
        RunFor(5.1F)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
        Assert.Equal(2, GetField(Of Integer)("m_playerExtraLives"))
    End Sub

    <Fact>
    Public Sub LosingTheLastLifeEndsTheGame()
        StartWave()
        SetField("m_playerExtraLives", 0)
        CleaverAtBarnacle()
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)

        RunFor(5.1F)
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

End Class
