Imports System.Reflection
Imports System.Windows.Forms
Imports CratesandBarrels
Imports HostMedia
Imports Microsoft.DirectX.Direct3D
Imports Xunit
Imports G = CratesandBarrels.My.Globals

''' <summary>
''' Snake as the program runs it: started from its level (the small arena), driven frame by frame
''' through OnFrameUpdate with the keys the window forwards, with the program's config and the
''' placeholder media that start.sh writes from it.
''' </summary>
Public Class SnakeTests
    Implements IDisposable

    Private Const C_FRAME As Single = 0.02F
    Private Const C_STEP As Single = 25.0F

    Private ReadOnly m_archives As String = Path.Combine(Path.GetTempPath(), "snaketests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_game As CSnake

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

        CBaseGame.FillGameNames()
        ' Snake, "small arena", as MainForm makes it on Start Game!
        m_game = New CSnake(CBaseGame.m_games(1).m_details(0))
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
        Dim t As Type = GetType(CSnake)
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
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

    Private Function CallPrivate(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(CSnake).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(m_game, args)
    End Function

    Private Function Snake() As List(Of CInteractingObject)
        Return GetField(Of List(Of CInteractingObject))("m_snake")
    End Function

    Private Function Head() As Vector3
        Return Snake()(0).m_Position
    End Function

    Private Sub Frame()
        G.g_deltaTime = C_FRAME
        G.g_elapsedTime += C_FRAME
        m_game.OnFrameUpdate()
    End Sub

    Private Sub StartRound()
        CBaseGame.SetInterrupt(ELevelInterrupt.StartGame)
        Frame()
        Assert.Equal(ELevelState.GetReady, m_game.LevelState)
        While m_game.LevelState = ELevelState.GetReady
            Frame()
        End While
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    ''' <summary>
    ''' Runs frames until the head has taken one more step (or the level has failed).
    ''' </summary>
    Private Sub NextStep()
        Dim before As Vector3 = Head()
        While Head() = before AndAlso m_game.LevelState = ELevelState.Running
            Frame()
        End While
    End Sub

    Private Sub Press(ByVal key As Keys)
        m_game.OnKeyDown(New KeyEventArgs(key))
        m_game.OnKeyUp(New KeyEventArgs(key))
    End Sub

    Private Sub RunUntilFailed()
        Dim limit As Single = G.g_elapsedTime + 10.0F
        While m_game.LevelState = ELevelState.Running AndAlso G.g_elapsedTime < limit
            Frame()
        End While
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub ARoundStepsUpEatsAHealthKitAndGrows()
        Assert.Equal(3, Snake().Count)
        StartRound()

        ' The snake starts on the centre square heading up; the kit goes two squares ahead.
        Dim kit As CHealthKit = GetField(Of CHealthKit)("m_healthKit")
        kit.m_Position = New Vector3(0, 0, 2 * C_STEP)

        NextStep()
        Assert.Equal(New Vector3(0, 0, C_STEP), Head())
        Assert.Equal(3, Snake().Count)

        NextStep()
        Assert.Equal(New Vector3(0, 0, 2 * C_STEP), Head())
        Assert.Equal(4, Snake().Count)
        Assert.True(GetField(Of Integer)("m_targetScore") >= 100)
        Assert.NotEqual(Head(), kit.m_Position)
        Assert.DoesNotContain(kit.m_Position, From s In Snake() Select s.m_Position)

        ' The body follows the head square by square; the new segment waits on the tail's square.
        NextStep()
        Assert.Equal({New Vector3(0, 0, 3 * C_STEP), New Vector3(0, 0, 2 * C_STEP), New Vector3(0, 0, C_STEP), New Vector3(0, 0, 0)},
                     (From s In Snake() Select s.m_Position).ToArray())
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub AReversalIsIgnoredAndOnlyOneTurnIsTakenPerStep()
        StartRound()
        NextStep()

        ' Heading up, Down would turn the snake back onto itself.
        Press(Keys.Down)
        NextStep()
        Assert.Equal(New Vector3(0, 0, 2 * C_STEP), Head())

        ' Left, then Down before the next step: Down would pass as a turn from Left, but only one
        ' turn is taken per step, so the snake goes left rather than back onto its neck.
        Press(Keys.Left)
        Press(Keys.S)
        NextStep()
        Assert.Equal(New Vector3(0, -C_STEP, 2 * C_STEP), Head())
        NextStep()
        Assert.Equal(New Vector3(0, -2 * C_STEP, 2 * C_STEP), Head())
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub RunningIntoTheArenasEdgeFailsTheLevel()
        StartRound()

        ' The small arena's top row is at 325; the step beyond it fails and the snake stays put.
        RunUntilFailed()
        Assert.Equal(New Vector3(0, 0, 325), Head())
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub RunningIntoItselfFailsTheLevel()
        CallPrivate("AddSegments", 3)
        StartRound()
        For i As Integer = 1 To 5
            NextStep()
        Next
        Assert.Equal(New Vector3(0, 0, 5 * C_STEP), Head())

        ' Right, down, left: a tight loop back into the body.
        Press(Keys.Right)
        NextStep()
        Press(Keys.Down)
        NextStep()
        Assert.Equal(New Vector3(0, C_STEP, 4 * C_STEP), Head())
        Press(Keys.Left)
        RunUntilFailed()
        Assert.Equal(New Vector3(0, C_STEP, 4 * C_STEP), Head())
    End Sub

    <Fact>
    Public Sub AnOpenSquareIsNeverOnTheSnakeNorInTheLineAhead()
        ' The snake fills the left half of the small arena, its head at the centre, heading right.
        Dim body As List(Of CInteractingObject) = Snake()
        body.Clear()
        Dim headSquare As New CWatermelon()
        headSquare.m_Position = New Vector3(0, 0, 0)
        body.Add(headSquare)
        For y As Integer = -475 To -25 Step 25
            For z As Integer = -325 To 325 Step 25
                Dim square As New CWatermelon()
                square.m_Position = New Vector3(0, y, z)
                body.Add(square)
            Next
        Next
        Dim direction As FieldInfo = FieldOf("m_snakeDirection")
        direction.SetValue(m_game, [Enum].Parse(direction.FieldType, "Right"))

        Dim occupied As List(Of Vector3) = (From s In body Select s.m_Position).ToList()
        For i As Integer = 1 To 300
            Dim square As Vector3 = CType(CallPrivate("GetOpenSquare", True), Vector3)
            Assert.DoesNotContain(square, occupied)
            ' Heading right, the row ahead of the head is Z = 0.
            Assert.NotEqual(0.0F, square.Z)
            Assert.Equal(0.0F, square.X)
            Assert.Equal(0.0F, square.Y Mod C_STEP)
            Assert.Equal(0.0F, square.Z Mod C_STEP)
        Next
    End Sub

End Class
