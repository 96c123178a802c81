''' <summary>
''' Headcrab Invaders as the program runs it: started from its level, driven frame by frame through
''' OnFrameUpdate with the keys the window forwards, with the program's config and the placeholder
''' media that start.sh writes from it.
''' </summary>
Public Class InvadersTests
    Inherits GameTests

    Private ReadOnly m_game As CSpaceInvaders

    Public Sub New()
        ResetLevelState()
        ' Headcrab Invaders, "normal game", as MainForm makes it on Start Game!
        m_game = New CSpaceInvaders(CBaseGame.m_games(2).m_details(0))
        Start(m_game)
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Function Crab(ByVal row As Integer, ByVal col As Integer) As CHeadCrab
        Return CType(GetField(Of Array)("m_invaders").GetValue(row, col), CHeadCrab)
    End Function

    Private Function PlayerPosition() As Vector3
        Return GetField(Of Vector3)("m_playerPosition")
    End Function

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
        StartRound(1.1F)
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
        StartRound(1.1F)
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
    Public Sub AHeadcrabOnTheTongueWhenTheBarnacleDiesLeavesTheGrid()
        StartRound(1.1F)
        Dim target As CHeadCrab = Crab(0, 5)
        SetField("m_playerPosition", New Vector3(0, target.m_Position.Y, PlayerPosition().Z))
        m_game.OnKeyDown(New KeyEventArgs(Keys.F))
        Frame()
        m_game.OnKeyUp(New KeyEventArgs(Keys.F))
        ' The tongue pulls it up close under the barnacle, and a cleaver kills the barnacle.
        While target.m_Position.Z + target.m_bbMax.Z < PlayerPosition().Z - 80
            Frame()
        End While
        CleaverAtBarnacle()
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)

        Assert.Null(Crab(0, 5))
        Assert.True(target.m_BRemoveMe)
        Assert.Equal(1, GetField(Of Integer)("m_invadersDestroyed"))
        For Each c As CHeadCrab In GetField(Of Array)("m_invaders")
            If c IsNot Nothing Then Assert.True(c.m_Position.Z <= Crab(0, 4).m_Position.Z)
        Next

        ' The grid steps on, up once at the edge, and the wave goes on after the death phase.
        Dim stepInvaders As MethodInfo = GetType(CSpaceInvaders).GetMethod("StepInvaders", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim steppedUp As Boolean
        Do
            steppedUp = GetField(Of Boolean)("m_steppingUp")
            stepInvaders.Invoke(m_game, Nothing)
        Loop Until steppedUp
        RunFor(5.1F)
        Assert.Equal(ELevelState.Running, m_game.LevelState)
    End Sub

    <Fact>
    Public Sub ACitizenOnTheTongueWhenTheBarnacleDiesFallsOff()
        StartRound(1.1F)
        ' A citizen standing still under the barnacle, left of the grid, which marches right.
        SetField("m_playerPosition", New Vector3(0, -420, PlayerPosition().Z))
        Dim citizen As New CCitizen(ECitizenBody.Male1, New Vector3(0, -420, -316))
        SetField("m_citizen", citizen)
        SetField("m_citizenRemoveTime", 1000.0F)
        SetField("m_citizenNextCleaverTime", 1000.0F)
        m_game.OnKeyDown(New KeyEventArgs(Keys.F))
        Frame()
        m_game.OnKeyUp(New KeyEventArgs(Keys.F))
        While citizen.m_citizenStatus = ECitizenStatus.WaitingForTheBus
            Frame()
        End While
        Frame()
        CleaverAtBarnacle()
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)

        ' He drops from the tongue and falls off the screen.
        Assert.True(citizen.m_affectedByGravity)
        RunFor(3)
        Assert.True(citizen.m_Position.Z < -400)
        Assert.Null(GetField(Of CCitizen)("m_citizen"))
    End Sub

    <Fact>
    Public Sub LosingTheLastLifeEndsTheGame()
        StartRound(1.1F)
        SetField("m_playerExtraLives", 0)
        CleaverAtBarnacle()
        Frame()
        Frame()
        Assert.Equal(ELevelState.PlayerKilled, m_game.LevelState)

        RunFor(5.1F)
        Assert.Equal(ELevelState.PlayerFailed, m_game.LevelState)
    End Sub

End Class
