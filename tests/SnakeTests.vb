''' <summary>
''' Snake as the program runs it: started from its level (the small arena), driven frame by frame
''' through OnFrameUpdate with the keys the window forwards, with the program's config and the
''' placeholder media that start.sh writes from it.
''' </summary>
Public Class SnakeTests
    Inherits GameTests

    Private Const C_STEP As Single = 25.0F

    Private ReadOnly m_game As CSnake

    Public Sub New()
        ' Snake, "small arena", as MainForm makes it on Start Game!
        m_game = New CSnake(CBaseGame.m_games(1).m_details(0))
        Start(m_game)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Function Snake() As List(Of CInteractingObject)
        Return GetField(Of List(Of CInteractingObject))("m_snake")
    End Function

    Private Function Head() As Vector3
        Return Snake()(0).m_Position
    End Function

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
