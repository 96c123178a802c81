''' <summary>
''' Breakout as the program runs it: started from its level and driven frame by frame through
''' OnFrameUpdate, with the program's config and the placeholder media that start.sh writes from
''' it.
''' </summary>
Public Class BreakoutTests
    Inherits GameTests

    Private ReadOnly m_game As CBreakout

    Public Sub New()
        ResetLevelState()
        ' Breakout, "normal game", as MainForm makes it on Start Game!
        m_game = New CBreakout(CBaseGame.m_games(5).m_details(0))
        Start(m_game)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Function Ball() As CWatermelon
        Return GetField(Of CWatermelon())("m_balls")(0)
    End Function

    Private Function BlockCount() As Integer
        Return GetField(Of IList)("m_matrix").Count
    End Function

    ''' <summary>
    ''' Start Game!, ten seconds of Get Ready, then the ball is launched.
    ''' </summary>
    Private Sub StartLevel()
        StartRound(10.1F)
        Assert.NotNull(Ball())
    End Sub

    Private Sub Aim(ByVal position As Vector3, ByVal direction As Vector3)
        Ball().m_Position = position
        Ball().m_velocity = 400 * Vector3.Normalize(direction)
    End Sub

    ''' <summary>
    ''' A ball sent along direction in open space, below the blocks, for one frame: its path then
    ''' leans to the side of sideSign (Y) and heads the way of upSign (Z), at the ball's speed.
    ''' </summary>
    Private Sub OneFrameLeansAndHeads(ByVal direction As Vector3, ByVal sideSign As Integer, ByVal upSign As Integer)
        Aim(New Vector3(0, 0, -100), direction)
        Frame()
        Assert.Equal(sideSign, Math.Sign(Ball().m_velocity.Y))
        Assert.Equal(upSign, Math.Sign(Ball().m_velocity.Z))
        Assert.Equal(400, Ball().m_velocity.Length, 1)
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
        OneFrameLeansAndHeads(New Vector3(0, -0.05, 1), -1, 1)

        ' Straight up it is opened out to one side, not made NaN.
        OneFrameLeansAndHeads(New Vector3(0, 0, 1), 1, 1)
    End Sub

    <Fact>
    Public Sub ANearlySidewaysBallKeepsItsSideAndDirection()
        StartLevel()

        ' Right and slightly down in open space: the path is steepened, still right and down.
        OneFrameLeansAndHeads(New Vector3(0, 1, -0.1), 1, -1)

        ' Exactly sideways it is steepened too, not made NaN.
        OneFrameLeansAndHeads(New Vector3(0, -1, 0), -1, 1)
    End Sub

    <Fact>
    Public Sub TheBigPaddleAndTheGunsLastTenSeconds()
        StartLevel()
        m_game.GivePlayerPowerup(EPowerUpType.BigPaddle)
        m_game.GivePlayerPowerup(EPowerUpType.GunsAkimbo)
        ' No hazard falls meanwhile, so the guns shoot no power-up out of one.
        GetField(Of IList)("m_hazards").Clear()
        SetField("m_nextHazardTime", Single.MaxValue)

        ' The ball is kept circling in open space so that no life is lost meanwhile.
        Dim endTime As Single = G.g_elapsedTime + 9.9F
        While G.g_elapsedTime < endTime
            Aim(New Vector3(0, 0, -100), New Vector3(0, 0.3, 1))
            Frame()
        End While
        Assert.Equal(3.0F, GetField(Of Single)("m_paddleScale"))
        Assert.True(GetField(Of Boolean)("m_weaponActive"))

        For i As Integer = 1 To 10
            Aim(New Vector3(0, 0, -100), New Vector3(0, 0.3, 1))
            Frame()
        Next
        Assert.Equal(ELevelState.Running, m_game.LevelState)
        Assert.Equal(1.5F, GetField(Of Single)("m_paddleScale"))
        Assert.False(GetField(Of Boolean)("m_weaponActive"))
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
    Public Sub HazardsKeepTheirOwnClockWhenABallIsLost()
        StartLevel()
        Frame()
        Assert.Equal(1, GetField(Of IList)("m_hazards").Count)
        Dim nextHazard As Single = GetField(Of Single)("m_nextHazardTime")

        Aim(New Vector3(0, 300, -430), New Vector3(0, 0.3, -1))
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)
        RunFor(5.1F)
        Assert.NotNull(Ball())
        Assert.Equal(nextHazard, GetField(Of Single)("m_nextHazardTime"))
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
