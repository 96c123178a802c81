Imports System.Reflection
Imports System.Windows.Forms
Imports CratesandBarrels
Imports HostMedia
Imports Microsoft.DirectX.Direct3D
Imports Xunit
Imports G = CratesandBarrels.My.Globals

''' <summary>
''' Memory as the program runs it: started from its level (the 4x4 board), played by left clicks
''' on the doors as the window forwards them, frame by frame, with the program's config and the
''' placeholder media that start.sh writes from it.
''' </summary>
Public Class MemoryTests
    Implements IDisposable

    Private Const C_FRAME As Single = 0.02F
    Private Const C_WIDTH As Integer = 1014
    Private Const C_HEIGHT As Integer = 732

    Private ReadOnly m_archives As String = Path.Combine(Path.GetTempPath(), "memorytests_" & Guid.NewGuid().ToString("N"))
    Private m_game As CMemory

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

        ' The globals MainForm sets up. The device's viewport takes the size of the main window's
        ' client area.
        G.g_Console = New CConsole()
        G.g_config = New CConfig(configFile)
        Assert.True(G.g_config.ReadConfigFile(sError), sError)
        G.g_Device = New Device(0, DeviceType.Hardware, New Control() With {.ClientSize = New Size(C_WIDTH, C_HEIGHT)}, CreateFlags.SoftwareVertexProcessing, New PresentParameters())
        G.g_ObjectManager = New CObjectManager()
        G.g_SoundManager = New CSoundManager()
        G.g_GUIManager = New CGUIManager()
        G.g_player = New CPlayer()
        G.g_BaseForm = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MainForm)), MainForm)
        GC.SuppressFinalize(G.g_BaseForm)
        G.g_elapsedTime = 0
        G.g_deltaTime = 0

        CBaseGame.FillGameNames()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        G.g_ObjectManager.PurgeAllObjects()
        Directory.Delete(m_archives, True)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    ''' <summary>
    ''' Memory's variant as MainForm makes it on Start Game!, started. The window that lends its
    ''' client size to the orthographic view is not made here, so the view OnResetDevice builds
    ''' from that size is set as a 1014x732 window gives it.
    ''' </summary>
    Private Sub StartGame(ByVal detailIndex As Integer)
        Dim sError As String = ""
        m_game = New CMemory(CBaseGame.m_games(0).m_details(detailIndex))
        m_game.m_scoreMultiplier = 1
        Assert.True(m_game.Startup(sError), sError)
        FieldOf("m_mainViewProjection").SetValue(m_game, Matrix.OrthoRH(C_WIDTH, C_HEIGHT, 1.0F, 10000.0F))
    End Sub

    Private Shared Function FieldOf(ByVal name As String) As FieldInfo
        Dim t As Type = GetType(CMemory)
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

    Private Sub Frame()
        G.g_deltaTime = C_FRAME
        G.g_elapsedTime += C_FRAME
        G.g_ObjectManager.OnFrameUpdate()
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

    Private Shared Function Doors() As List(Of CPropDoorRotating)
        Return (From index In G.g_ObjectManager.GetObjectsByType(GetType(CPropDoorRotating))
                Select CType(G.g_ObjectManager.GetObject(index), CPropDoorRotating)).ToList()
    End Function

    ''' <summary>
    ''' A left click on the middle of the door, in the window's client coordinates.
    ''' </summary>
    Private Sub Click(ByVal door As CPropDoorRotating)
        Dim x, y As Integer
        m_game.ScreenCoordinates(door.m_Position + 0.5F * (door.m_bbMin + door.m_bbMax), x, y)
        m_game.MouseDown(Nothing, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Private Sub RunUntil(ByVal condition As Func(Of Boolean))
        Dim limit As Single = G.g_elapsedTime + 5.0F
        While Not condition() AndAlso G.g_elapsedTime < limit
            Frame()
        End While
        Assert.True(condition())
    End Sub

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub ARoundOpensMatchingPairsByClickingUntilItIsWon()
        StartGame(0)
        Assert.Equal(16, Doors().Count)
        ' Every type code hides behind exactly two doors.
        Dim codes = (From d In Doors() Group d By d.m_hiddenObject.m_typeCode Into g = Group Select g.Count()).ToList()
        Assert.Equal(8, codes.Count)
        Assert.All(codes, Sub(n) Assert.Equal(2, n))

        StartRound()
        For pair As Integer = 1 To 8
            Dim code As Integer = Doors()(0).m_hiddenObject.m_typeCode
            Dim both = Doors().Where(Function(d) d.m_hiddenObject.m_typeCode = code).ToList()
            Click(both(0))
            Click(both(1))
            Assert.Equal(EDoorState.Opening, both(1).DoorState)

            ' Once both stand open they go and the found count rises; what they hid breaks (an
            ' explosive barrel a moment later).
            RunUntil(Function() both(0).m_BRemoveMe AndAlso both(1).m_BRemoveMe)
            Assert.Equal(pair, GetField(Of Integer)("m_found"))
            RunUntil(Function() both(0).m_hiddenObject.m_BRemoveMe AndAlso both(1).m_hiddenObject.m_BRemoveMe)
            Frame()
            Assert.Equal(16 - 2 * pair, Doors().Count)
        Next

        Assert.Equal(ELevelState.PlayerSucceeded, m_game.LevelState)
        Assert.Equal(8, GetField(Of Integer)("m_totalChoices"))
        Assert.Equal(0, GetField(Of Integer)("m_wrongChoices"))
    End Sub

    <Fact>
    Public Sub AMismatchClosesBothDoorsAndNoThirdDoorOpensMeanwhile()
        StartGame(0)
        StartRound()
        Dim first As CPropDoorRotating = Doors()(0)
        Dim others = Doors().Where(Function(d) d.m_hiddenObject.m_typeCode <> first.m_hiddenObject.m_typeCode).ToList()
        Dim second As CPropDoorRotating = others(0)
        Dim third As CPropDoorRotating = others.First(Function(d) d.m_hiddenObject.m_typeCode <> second.m_hiddenObject.m_typeCode)

        Click(first)
        Click(second)
        Click(third)
        Assert.Equal(EDoorState.Closed, third.DoorState)

        RunUntil(Function() first.DoorState = EDoorState.Closed AndAlso second.DoorState = EDoorState.Closed)
        Assert.False(first.m_BRemoveMe Or second.m_BRemoveMe)
        Assert.False(first.m_hiddenObject.m_BRemoveMe Or second.m_hiddenObject.m_BRemoveMe)
        Assert.Equal(0, GetField(Of Integer)("m_found"))
        Assert.Equal(1, GetField(Of Integer)("m_wrongChoices"))

        ' The pair is judged, so a new one can start.
        Click(third)
        Assert.Equal(EDoorState.Opening, third.DoorState)
    End Sub

    <Fact>
    Public Sub TheClockWarnsAtTwentyAndTenSecondsAndFailsTheLevelAtZero()
        ' "4x4 game, 30 seconds on the clock"
        StartGame(1)
        StartRound()
        Dim start As Single = G.g_elapsedTime

        While m_game.LevelState = ELevelState.Running
            Frame()
        End While
        Assert.Equal(ELevelState.FirstWarning, m_game.LevelState)
        Assert.InRange(G.g_elapsedTime - start, 10.0F - 2 * C_FRAME, 10.0F + 2 * C_FRAME)

        While m_game.LevelState = ELevelState.FirstWarning
            Frame()
        End While
        Assert.Equal(ELevelState.SecondWarning, m_game.LevelState)
        Assert.InRange(G.g_elapsedTime - start, 20.0F - 2 * C_FRAME, 20.0F + 2 * C_FRAME)

        While m_game.LevelState = ELevelState.SecondWarning
            Frame()
        End While
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
        Assert.InRange(G.g_elapsedTime - start, 30.0F - 2 * C_FRAME, 30.0F + 2 * C_FRAME)
        Assert.False(CBaseGame.UserInputAllowed)
    End Sub

End Class
