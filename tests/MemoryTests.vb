''' <summary>
''' Memory as the program runs it: started from its level (the 4x4 board), played by left clicks
''' on the doors as the window forwards them, frame by frame, with the program's config and the
''' placeholder media that start.sh writes from it.
''' </summary>
Public Class MemoryTests
    Inherits GameTests

    Private Const C_WIDTH As Integer = 1014
    Private Const C_HEIGHT As Integer = 732

    Private m_game As CMemory

    ''' <summary>
    ''' The device's viewport takes the size of the main window's client area; the doors swing in
    ''' the object manager's frame.
    ''' </summary>
    Public Sub New()
        MyBase.New(New Size(C_WIDTH, C_HEIGHT))
        m_updateObjects = True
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
        m_game = New CMemory(CBaseGame.m_games(0).m_details(detailIndex))
        Start(m_game)
        FieldOf("m_mainViewProjection").SetValue(m_game, Matrix.OrthoRH(C_WIDTH, C_HEIGHT, 1.0F, 10000.0F))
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
    Public Sub TheCommentatorVoicesTheThirdMissInARowDuringPlay()
        G.g_peanutGalleryEnabled = True
        StartGame(0)
        StartRound()
        For miss As Integer = 1 To 3
            Dim first As CPropDoorRotating = Doors()(0)
            Dim second As CPropDoorRotating = Doors().First(Function(d) d.m_hiddenObject.m_typeCode <> first.m_hiddenObject.m_typeCode)
            Click(first)
            Click(second)
            RunUntil(Function() first.DoorState = EDoorState.Closed AndAlso second.DoorState = EDoorState.Closed)
        Next

        Dim reactions = Function() (From index In G.g_ObjectManager.GetObjectsByType(GetType(CScriptedDialog))
                                    Let dialog = CType(G.g_ObjectManager.GetObject(index), CScriptedDialog)
                                    Where dialog.m_scripts(0).m_sentence.StartsWith("snd_action_bad")).Count()
        RunUntil(Function() reactions() = 1)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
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
