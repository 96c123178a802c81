' Holds the common framework for the mini-games. GameDetails describes one selectable variant, and
' CBaseGame keeps the catalogue of games, the level state and the animated score shared by all of
' them. FillGameNames builds the catalogue, and IncrementIndex cycles through it. Derived games
' must supply Startup, Render and OnResetDevice, and may override the empty input, Think and
' powerup hooks. The collision callbacks here decide which of two colliding objects handles the
' hit. IncrementScore raises a target that OnFrameUpdate counts the visible score toward.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' One playable variant: menu text, level file and allowed time. The allowed time matches the
''' seconds named in its text, e.g. 60 for "60 seconds on the clock". m_options tells apart variants
''' that share a level, such as 0 for the 4x4 memory games and 1 for the 6x6 ones.
''' </summary>
Friend Structure GameDetails
    Friend m_desc As String
    Friend m_levelName As String
    Friend m_allowedTime As Integer
    Friend m_parTime As Integer
    Friend m_options As Integer

    Friend Sub New(ByVal description As String, ByVal levelName As String, ByVal allowedTime As Integer, ByVal parTime As Integer, ByVal options As Integer)
        m_desc = description
        m_levelName = levelName
        m_allowedTime = allowedTime
        m_parTime = parTime
        m_options = options
    End Sub
End Structure


Friend MustInherit Class CBaseGame
    Implements IDisposable

    ''' <summary>
    ''' Menu catalogue in display order, filled by FillGameNames. m_currentGameNameIndex points into
    ''' it and wraps through IncrementIndex.
    ''' </summary>
    Friend Shared m_games As New List(Of Games)

    Friend Shared m_currentGameNameIndex As Integer

    Protected m_fullLevelPath As String
    Protected m_gameName As EGameNames
    Friend Shared m_allowExplosions As Boolean = True

    'scoring
    Protected m_targetScore As Integer
    Protected m_currentScore As Integer
    ''' <summary>
    ''' Applied by IncrementScore to every award; while it is 0, awards add nothing.
    ''' </summary>
    Friend m_scoreMultiplier As Integer

    'event tracking
    Protected Shared m_levelState As ELevelState = ELevelState.LevelDone
    Protected m_idealLevelState As ELevelState
    ''' <summary>
    ''' Like m_levelState, this is Shared, so every game instance reads the same value, and
    ''' SetInterrupt can set it without an instance.
    ''' </summary>
    Protected Shared m_interrupt As ELevelInterrupt
    Protected m_eventTime As Single

    Protected m_ViewMatrix As Matrix
    ''' <summary>
    ''' Passed as the projection argument to Project and Unproject, with m_ViewMatrix as the view.
    ''' </summary>
    Protected m_mainViewProjection As Matrix

    Protected m_xZoom As Integer  'used to capture mouse wheel adjustments
    Protected m_zooming As Integer

    Protected m_cameraPosition As Vector3
    'pick-ray starting and end points
    Protected m_pickRayStart As Vector3
    Protected m_pickRayEnd As Vector3


    Friend MustOverride Sub OnResetDevice(ByRef device As Device)

    Friend MustOverride Sub Render(ByVal device As Device)


    Friend MustOverride Function Startup(ByRef sError As String) As Boolean

    Friend Shared m_duration As Integer = 60
    Friend Shared m_partime As Integer = 30

    Friend Shared m_requestFireWeaponPrimary As Boolean = False
    Friend Shared m_requestFireWeaponSecondary As Boolean = False

    Friend Overridable Sub OnFrameUpdate()

        ' Counts the shown score toward the target by Random(1, 9) per frame without overshooting.
        ' For example, current 109 and target 115 with a step of 7 gives 116, which is clamped to
        ' 115.
        If m_currentScore = m_targetScore Then Exit Sub
        If m_currentScore < m_targetScore Then
            m_currentScore += Random(1, 9)
            If m_currentScore > m_targetScore Then m_currentScore = m_targetScore
        Else
            m_currentScore -= Random(1, 9)
            If m_currentScore < m_targetScore Then m_currentScore = m_targetScore
            ' A negative score or target resets both to zero, so the display never shows a
            ' negative number.
            If m_currentScore < 0 Or m_targetScore < 0 Then
                m_targetScore = 0
                m_currentScore = 0
            End If
        End If
        ' The GUI score is written only on frames where the shown score still differs from the
        ' target.
        g_GUIManager(EControlName.Score) = m_currentScore

    End Sub

    Friend ReadOnly Property CameraPosition() As Vector3
        Get
            Return m_cameraPosition
        End Get
    End Property

    Friend ReadOnly Property ViewMatrix() As Matrix
        Get
            Return m_ViewMatrix
        End Get
    End Property

#Region "mouse and keyboard events"

    Friend Overridable Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Friend Overridable Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)

    End Sub


    Friend Overridable Sub MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub

    Friend Overridable Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub


    Friend Overridable Sub MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub


    Friend Overridable Sub MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

#End Region

    Friend Overridable Sub Initialize()

    End Sub

    ''' <summary>
    ''' Keeps var as a -1, 0 or 1 axis for two opposed keys. inc 1 pushes toward 1, and any other
    ''' value pushes toward -1. Pressing the opposite direction while one is held gives 0; for
    ''' example var -1 followed by inc 1 gives 0.
    ''' </summary>
    Protected Sub ToggleInput(ByVal inc As Integer, ByRef var As Integer)
        Select Case inc
            Case 1
                If var = -1 Then
                    var = 0
                Else
                    var = 1
                End If
            Case Else
                If var = 1 Then
                    var = 0
                Else
                    var = -1
                End If
        End Select
    End Sub


    Friend Sub ScreenCoordinates(ByVal vecPoint As Vector3, ByRef X As Integer, ByRef Y As Integer)
        Dim vecScreen As Vector3
        ' The world matrix is identity, so vecPoint must already be in world space. The fractional
        ' screen position is rounded by CInt.
        vecScreen = Vector3.Project(vecPoint, g_Device.Viewport, m_mainViewProjection, m_ViewMatrix, Matrix.Identity)
        X = CInt(vecScreen.X)
        Y = CInt(vecScreen.Y)
    End Sub

    Friend Sub GetWorldCoordinates(ByRef vecPoint As Vector3, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        ' Z is viewport depth. With the default 0 to 1 depth range, Z = 0 gives a point on the
        ' near plane and Z = 1 one on the far plane; such a pair can form the two ends of a pick
        ' ray.
        vecPoint = Vector3.Unproject(New Vector3(X, Y, Z), g_Device.Viewport, m_mainViewProjection, m_ViewMatrix, Matrix.Identity)
    End Sub

    Friend Shared Sub FillGameNames()
        ' Clearing first means repeated calls rebuild the list rather than append to it.
        m_games.Clear()
        Dim game As Games
        game = New Games
        game.m_title = "Memory"
        game.m_description = "Find the matching object pairs hidden behind the doors.  Use your" & vbCrLf & _
        "brain but watch the clock - time is of the essence!"
        game.m_imageName = "memory_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("4x4 game, 60 seconds on the clock", "memory.vmf", 60, 0, 0))
        game.m_details.Add(New GameDetails("4x4 game, 30 seconds on the clock", "memory.vmf", 30, 0, 0))
        game.m_details.Add(New GameDetails("6x6 game, 90 seconds on the clock", "memory.vmf", 90, 0, 1))
        game.m_details.Add(New GameDetails("6x6 game, 60 seconds on the clock", "memory.vmf", 60, 0, 1))
        m_games.Add(game)

        game.m_title = "Snake"
        game.m_description = "Maneuver the snake and gobble up the health packs.  Be careful as you" & vbCrLf & _
        "grow longer - don't hit the walls, roller mines, or yourself!"
        game.m_imageName = "snake_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("small arena", "snake_small.vmf", 20, 0, 0))
        game.m_details.Add(New GameDetails("large arena", "snake_large.vmf", 25, 0, 1))
        m_games.Add(game)

        game.m_title = "Headcrab Invaders"
        game.m_description = "A barnacle's delight - all the tasty headcrabs (and the occasional humans)" & vbCrLf & _
        "you can eat!  But watch out for the cleavers and don't let them get too high!"
        game.m_imageName = "invaders_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("normal game", "invaders.vmf", 20, 0, 0))
        m_games.Add(game)


        game.m_title = "Pwn-the-Tool"
        game.m_description = "Villains keep popping up everywhere.  Bash 'em with a crate, barrel, or" & vbCrLf & _
        "other object of choice.  Don't hit your friends!"
        game.m_imageName = "whack_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("normal game", "whack.vmf", 60, 0, 0))
        m_games.Add(game)

        game.m_title = "Cratetris"
        game.m_description = "Drop the falling pieces and make complete rows to break them." & vbCrLf & _
        "Don't allow the playing field to fill to the top!"
        game.m_imageName = "cratetris_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("normal game", "cratetris.vmf", 60, 0, 0))
        m_games.Add(game)

        game.m_title = "Breakout"
        game.m_description = "Smash all of the colored crates to clear the level." & vbCrLf & _
        "Catch the falling powerups, but beware of the roller mines!"
        game.m_imageName = "breakout_thumb.png"
        game.m_details = New List(Of GameDetails)
        game.m_details.Add(New GameDetails("normal game", "breakout.vmf", 60, 0, 0))
        m_games.Add(game)

    End Sub

    ''' <summary>
    ''' Only steps of +1 or -1 are accepted, and the index wraps. With six games, 5 + 1 gives 0, and
    ''' 0 - 1 gives 5.
    ''' </summary>
    Friend Shared Sub IncrementIndex(ByVal amt As Integer)
        If amt <> -1 And amt <> 1 Then Exit Sub
        m_currentGameNameIndex += amt
        If m_currentGameNameIndex > m_games.Count - 1 Then m_currentGameNameIndex = 0
        If m_currentGameNameIndex < 0 Then m_currentGameNameIndex = m_games.Count - 1
    End Sub


    Friend Shared ReadOnly Property UserInputAllowed() As Boolean
        Get
            ' Input is allowed only while the level is running or in either warning state.
            ' m_levelState starts at LevelDone, so input is refused until a game changes it.
            If m_levelState = ELevelState.Running OrElse m_levelState = ELevelState.SecondWarning OrElse m_levelState = ELevelState.FirstWarning Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property LevelState() As ELevelState
        Get
            Return m_levelState
        End Get
    End Property


    Friend Sub IncrementTime(ByVal time As Integer)
        ' Time is added only while play is live, and the result is capped at 3599.
        If m_levelState = ELevelState.Running OrElse m_levelState = ELevelState.FirstWarning OrElse m_levelState = ELevelState.SecondWarning Then
            m_eventTime += time
            If m_eventTime > 3599 Then
                m_eventTime = 3599
            End If
            ' More than 20 clears any warning, and 11 to 20 drops back to the first warning. Lower
            ' values leave the state as it is, so adding 10 at 5 in SecondWarning gives 15 and
            ' FirstWarning.
            If m_eventTime > 20 Then
                m_levelState = ELevelState.Running
            ElseIf m_eventTime > 10 Then
                m_levelState = ELevelState.FirstWarning
            End If
        End If
    End Sub


    Friend Shared Sub SetInterrupt(ByVal condition As ELevelInterrupt)
        m_interrupt = condition
    End Sub

    Protected Overridable Sub GetIdealState()

    End Sub

    Protected Overridable Sub Think()

    End Sub

    Overridable Sub SoundFinished(ByVal index As Integer)

    End Sub

    Friend Sub IncrementScore(ByVal value As Integer)
        ' Only the target moves here; OnFrameUpdate animates the shown score toward it.
        m_targetScore += value * m_scoreMultiplier
    End Sub

    Friend Overridable Function LoadPlayerGraphics() As Boolean

    End Function

    Friend Overridable Sub PlayerHitWorld(ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3)
        g_player.IHitSomething(Nothing, vecHitNormal, vecHitPoint, ECollidedObjectType.WORLD)
    End Sub

    Friend Overridable Sub PlayerHitObject(ByVal iobj As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3)
        ' A projectile fired by someone else is told it hit the player. The player's own
        ' projectiles are ignored, and the player's handler is not called.
        If TypeOf iobj Is CProjectile Then
            Dim p As CProjectile = CType(iobj, CProjectile)
            If p.m_owner Is g_player = False Then iobj.IHitSomething(g_player, vecHitNormal, vecHitPoint, ECollidedObjectType.INTERACTINGOBJECT)
            Exit Sub
        End If
        g_player.IHitSomething(iobj, vecHitNormal, vecHitPoint, ECollidedObjectType.INTERACTINGOBJECT)
    End Sub

    Friend Overridable Sub ObjectHitWorld(ByVal iobj As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3)
        iobj.IHitSomething(Nothing, vecHitNormal, vecHitPoint, ECollidedObjectType.WORLD)
    End Sub

    Friend Overridable Sub ObjectHitObject(ByVal iobj As CInteractingObject, ByVal iobj2 As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3)

        ' A projectile or a moving second object handles the hit itself with the first as victim;
        ' otherwise the first object handles it. Or evaluates both sides, so Speed is read even
        ' for projectiles.
        If TypeOf iobj2 Is CProjectile Or iobj2.Speed > 0 Then
            iobj2.IHitSomething(iobj, vecHitNormal, vecHitPoint, ECollidedObjectType.INTERACTINGOBJECT)

        Else
            iobj.IHitSomething(iobj2, vecHitNormal, vecHitPoint, ECollidedObjectType.INTERACTINGOBJECT)
        End If
    End Sub

    Friend Overridable Sub GivePlayerPowerup(ByVal powerupType As EPowerUpType)
    End Sub

#Region "IDisposable"


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Detaches SoundFinished from the sound manager's shared event so a disposed game no
            ' longer receives its callbacks; disposedValue keeps this to the first call.
            RemoveHandler CSoundManager.SoundFinished, AddressOf SoundFinished
            'no other cleanup needed
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
