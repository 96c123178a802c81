''' <summary>
''' Pwn-the-Tool as the program runs it: started from its level, driven frame by frame through
''' OnFrameUpdate with the keys the window forwards, with the program's config and the placeholder
''' media that start.sh writes from it.
''' </summary>
Public Class WhackAMoleTests
    Inherits GameTests

    Private ReadOnly m_game As CWhackAMole
    Private ReadOnly m_moleScore As Integer

    Public Sub New()
        ' The moles' first load repaints the loading bar between models; the moles score through
        ' the window's active game.
        G.g_BaseForm.ProgressBar_Loading = New ProgressBar()
        ' Pwn-the-Tool, "normal game", as MainForm makes it on Start Game!
        m_game = New CWhackAMole(CBaseGame.m_games(3).m_details(0))
        G.g_BaseForm.m_activeGame = m_game
        Start(m_game)
        m_moleScore = CInt(G.g_config.GetSkillSetting("sk_watermelon_score"))
    End Sub

    '---------------------------------------------------------------------
    ' helpers
    '---------------------------------------------------------------------
    Private Function Moles() As List(Of CMole)
        Return GetField(Of List(Of CMole))("m_moles")
    End Function

    Private Function TargetScore() As Integer
        Return GetField(Of Integer)("m_targetScore")
    End Function

    Private Shared Function BodyName(ByVal mole As CMole) As String
        Return FieldOf(GetType(CMole), "m_moleBody").GetValue(mole).ToString()
    End Function

    ''' <summary>
    ''' A new mole of the named body (the body is drawn at random).
    ''' </summary>
    Private Shared Function MoleOf(ByVal body As String) As CMole
        For i As Integer = 1 To 1000
            Dim mole As New CMole()
            If BodyName(mole) = body Then Return mole
        Next
        Throw New InvalidOperationException("no " & body)
    End Function

    ''' <summary>
    ''' The hammer the game would drop when wielding hammer hammerType.
    ''' </summary>
    Private Function Hammer(ByVal hammerType As Integer) As CInteractingObject
        Return CType(CallPrivate("NewHammer", hammerType), CInteractingObject)
    End Function

    ''' <summary>
    ''' The keypad key over a hole: 7-8-9 is the row at -X, 1-2-3 the row at +X, the left column -Y.
    ''' </summary>
    Private Shared Function KeyOver(ByVal hole As Vector3) As Keys
        Dim row As Integer = CInt(hole.X / 128)
        Dim col As Integer = CInt(hole.Y / 128)
        Return Keys.NumPad0 + (4 - 3 * row) + (col + 1)
    End Function

    ''' <summary>
    ''' The next mole to come up, once it has.
    ''' </summary>
    Private Function NextMole() As CMole
        Dim last As CMole = Moles().LastOrDefault()
        Do
            Frame()
        Loop While Moles().LastOrDefault() Is last
        Return Moles().Last()
    End Function

    ''' <summary>
    ''' The rising speed and hover time of the next mole but one, and the time between the two.
    ''' </summary>
    Private Sub MeasureMoles(ByRef speed As Single, ByRef hover As Single, ByRef interval As Single)
        NextMole()
        Dim firstTime As Single = G.g_elapsedTime
        Dim mole As CMole = NextMole()
        interval = G.g_elapsedTime - firstTime
        speed = mole.m_velocity.Z
        While mole.m_status <> EMoleStatus.Hovering
            Frame()
        End While
        Dim hoverStart As Single = G.g_elapsedTime
        While mole.m_status = EMoleStatus.Hovering
            Frame()
        End While
        hover = G.g_elapsedTime - hoverStart
        Assert.True(mole.m_velocity.Z < 0)
    End Sub

    Private Sub Press(ByVal key As Keys)
        m_game.OnKeyDown(New KeyEventArgs(key))
        m_game.OnKeyUp(New KeyEventArgs(key))
    End Sub

    '---------------------------------------------------------------------
    ' tests
    '---------------------------------------------------------------------
    <Fact>
    Public Sub MolesRiseHammersDroppedOnThemHitAndTheRoundEndsAfterAMinute()
        StartRound(1.1F)
        Press(Keys.D5)

        ' Whack hovering moles with the keypad until a villain is hit.
        Dim villainHit As Boolean = False
        While Not villainHit
            Assert.Equal(ELevelState.Running, m_game.LevelState)
            Frame()
            Dim target As CMole = Moles().FirstOrDefault(Function(m) m.m_status = EMoleStatus.Hovering)
            If target Is Nothing Then Continue While
            Assert.True(target.m_Position.Z > 0)
            Dim before As Integer = TargetScore()
            Press(KeyOver(target.m_spawnPoint.m_Position))
            Assert.Single(GetField(Of List(Of CInteractingObject))("m_hammers"))
            RunFor(0.4F)

            Assert.True(target.m_BRemoveMe)
            Assert.DoesNotContain(target, Moles())
            Assert.Empty(GetField(Of List(Of CInteractingObject))("m_hammers"))
            If target.IsBadGuy() Then
                Assert.Equal(before + m_moleScore, TargetScore())
                villainHit = True
            End If
        End While
        RunFor(1)
        Assert.True(GetField(Of Integer)("m_currentScore") > 0)

        ' The clock runs out: game over, and no more moles come up.
        While m_game.LevelState <> ELevelState.PlayerSucceeded
            Assert.True(G.g_elapsedTime < 70)
            Frame()
        End While
        RunFor(5)
        Assert.Empty(Moles())
    End Sub

    <Fact>
    Public Sub AVillainScoresAndAFriendCostsTheSame()
        SetField("m_targetScore", 100)

        Dim villain As CMole = MoleOf("Breen")
        villain.IHitSomething(Hammer(1), New Vector3(0, 0, 1), villain.m_Position, ECollidedObjectType.INTERACTINGOBJECT)
        Assert.True(villain.m_BRemoveMe)
        Assert.Equal(100 + m_moleScore, TargetScore())

        Dim pal As CMole = MoleOf("Alyx")
        pal.IHitSomething(Hammer(1), New Vector3(0, 0, 1), pal.m_Position, ECollidedObjectType.INTERACTINGOBJECT)
        Assert.True(pal.m_BRemoveMe)
        Assert.Equal(100, TargetScore())
    End Sub

    <Fact>
    Public Sub ASuperSoldierShrugsOffEveryHammerButTheBiggest()
        Dim soldier As CMole = MoleOf("CombineSuperSoldier")
        For hammerType As Integer = 1 To 4
            Dim smallHammer As CInteractingObject = Hammer(hammerType)
            soldier.IHitSomething(smallHammer, New Vector3(0, 0, 1), soldier.m_Position, ECollidedObjectType.INTERACTINGOBJECT)
            Assert.True(smallHammer.m_BRemoveMe)
            Assert.False(soldier.m_BRemoveMe)
        Next
        Assert.Equal(0, TargetScore())

        soldier.IHitSomething(Hammer(5), New Vector3(0, 0, 1), soldier.m_Position, ECollidedObjectType.INTERACTINGOBJECT)
        Assert.True(soldier.m_BRemoveMe)
        Assert.Equal(m_moleScore, TargetScore())
    End Sub

    <Fact>
    Public Sub TheWarningsMakeMolesRiseFasterHoverShorterAndComeMoreOften()
        StartRound(1.1F)
        Dim speed, hover, interval As Single

        ' Until 20 s are left: a mole every 1.5 s, rising at 75 and hovering 0.75 s.
        MeasureMoles(speed, hover, interval)
        Assert.Equal(75, speed, 3)
        Assert.InRange(hover, 0.74F, 0.8F)
        Assert.InRange(interval, 1.49F, 1.53F)

        While m_game.LevelState = ELevelState.Running
            Frame()
        End While
        Assert.Equal(ELevelState.FirstWarning, m_game.LevelState)
        MeasureMoles(speed, hover, interval)
        Assert.Equal(100, speed, 3)
        Assert.InRange(hover, 0.29F, 0.33F)
        Assert.InRange(interval, 0.99F, 1.03F)

        While m_game.LevelState = ELevelState.FirstWarning
            Frame()
        End While
        Assert.Equal(ELevelState.SecondWarning, m_game.LevelState)
        MeasureMoles(speed, hover, interval)
        Assert.Equal(150, speed, 3)
        Assert.InRange(hover, 0.29F, 0.33F)
        Assert.InRange(interval, 0.49F, 0.53F)
    End Sub

End Class
