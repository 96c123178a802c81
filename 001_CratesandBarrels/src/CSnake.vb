' Runs a snake round on a grid in the Y-Z plane. Each frame, OnFrameUpdate lets the base class and
' Think move through the GetReady, Running, PlayerFailed and LevelDone states. While input is
' allowed, it then scores survival, spawns mines, shows or moves the time bonus, and calls
' StepSnake once per m_stepInterval. OnKeyDown only records a turn, which StepSnake applies on its
' next step while it moves the body, tests the edge, body and mines, and handles pickups.
' GetOpenSquare places the health kit, mines and time bonus by random retry. Startup must run
' before the first update or Render, since it creates the snake, the health kit and the bonus.
Imports System.Threading
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Imports MFCore
Imports MFCore.Globals

''' <summary>
''' Every position in this mode has X fixed at zero, and Y and Z are whole multiples of C_STEP
''' counted from the origin.
''' </summary>
Friend Class CSnake
	Inherits CBaseGame

	''' <summary>
	''' Up and Down move the head along Z, and Left and Right move it along Y, by C_STEP per step.
	''' </summary>
	Private Enum ESnakeDirection
		Up
		Down
		Left
		Right
	End Enum

       ''' <summary>
       ''' Game time at which StepSnake next runs. It is set when Running begins and again after
       ''' each step.
       ''' </summary>
       Private m_nextUpdate As Single
       ''' <summary>
       ''' Body segments in order, with the head at index 0. StepSnake shifts positions from the
       ''' tail toward the head.
       ''' </summary>
       Private m_snake As List(Of CInteractingObject)
       Private m_snakeDirection As ESnakeDirection
       Private m_gameSize As EOrthoGameSize
       ''' <summary>
       ''' Multiplier on the orthographic view size. OnResetDevice raises it to 1.4 for the large
       ''' arena.
       ''' </summary>
       Private m_viewScale As Single
       ''' <summary>
       ''' Set on entering Running. Together with m_endTime, set on entering PlayerFailed, it gives
       ''' the elapsed time shown at LevelDone.
       ''' </summary>
       Private m_startTime As Single
       Private m_endTime As Single
       Private m_healthKit As CHealthKit
       ''' <summary>
       ''' Half-width of the arena on Y. StepSnake fails once the head's absolute Y exceeds it, and
       ''' GetOpenSquare draws Y from minus to plus this value.
       ''' </summary>
       Private m_width As Integer
       ''' <summary>
       ''' Half-height of the arena on Z, used the same way as m_width but for Z.
       ''' </summary>
       Private m_height As Integer
       ''' <summary>
       ''' Seconds between steps. It starts at C_STARTSTEPINTERVAL and is multiplied by 0.95 per
       ''' health kit, e.g. 0.27, then 0.2565, then about 0.2437.
       ''' </summary>
       Private m_stepInterval As Single
       Private m_mines As List(Of CInteractingObject)
       ''' <summary>
       ''' Set when a key turn is accepted and cleared by StepSnake, so at most one turn is taken
       ''' per step.
       ''' </summary>
       Private m_directionChangePending As Boolean
       Private m_themeMusicTrack As Integer
       ''' <summary>
       ''' Segments the next health kit adds. It starts at 1 and rises by one per kit, so after
       ''' three kits the snake has 3 + 1 + 2 + 3 = 9 segments.
       ''' </summary>
       Private m_growthAmount As Integer
       Private m_timeBonus As CPowerUp
       ''' <summary>
       ''' While the bonus is shown, the game time at which it jumps to a new square, 6 later each
       ''' time.
       ''' </summary>
       Private m_relocateTimeBonusTime As Single
       Private m_showTimeBonusTime As Single
       ''' <summary>
       ''' True while the bonus is off the board. Render skips it and StepSnake will not collect it.
       ''' </summary>
       Private m_timeBonusHidden As Boolean
       ''' <summary>
       ''' Game time of the next mine spawn, pushed 4 to 8 ahead via My.Globals.Random each time one
       ''' appears.
       ''' </summary>
       Private m_spawnMineTime As Single
       Private m_nextScoreTime As Single

       ''' <summary>
       ''' Grid spacing. The arena half-sizes 475, 325, 650 and 450 are exact multiples of it (19,
       ''' 13, 26 and 18 squares).
       ''' </summary>
       Private Const C_STEP As Integer = (25)
       Private Const C_STARTSTEPINTERVAL As Single = (0.27F)

       Friend Sub New(ByVal details As GameDetails)
           m_fullLevelPath = g_InstallDirectory + "\levels\" + details.m_levelName
           m_gameName = EGameNames.Snake
           m_snakeDirection = ESnakeDirection.Up

           ' An m_options of 1 picks the large arena; any other value gives the small one.
           If (details.m_options = 1) Then
               m_gameSize = EOrthoGameSize.Large
               m_width = 650
               m_height = 450
           Else
               m_gameSize = EOrthoGameSize.Small
               m_width = 475
               m_height = 325
           End If

           m_allowExplosions = False
           m_viewScale = 1.0F
           ' Round length, shown on the timer during Get Ready and used as the Running deadline.
           m_duration = details.m_allowedTime
           m_stepInterval = C_STARTSTEPINTERVAL
           m_mines = New List(Of CInteractingObject)()
       End Sub

       Friend Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
           If (m_gameSize = EOrthoGameSize.Large) Then
               m_viewScale = 1.4F
           End If

           ' The view spans the client size times m_viewScale, so at 1.4 an 800-wide client covers
           ' 1120 world units.
           m_mainViewProjection = Microsoft.DirectX.Matrix.OrthoRH((My.Globals.g_BaseForm.ClientRectangle.Width * m_viewScale), (My.Globals.g_BaseForm.ClientRectangle.Height * m_viewScale), 1.0F, 10000.0F)
           device.Transform.Projection = m_mainViewProjection
           My.Globals.g_GUIManager.OnResetDevice(device)
       End Sub

       Friend Overrides Function Startup(ByRef sError As String) As Boolean
           ' The camera looks along -X at the board in the Y-Z plane, with +Z as up, so +Y is to
           ' the right on screen.
           m_cameraPosition = New Vector3(1000.0F, 0.0F, 0.0F)
           m_ViewMatrix = Microsoft.DirectX.Matrix.LookAtRH(m_cameraPosition, New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 1.0F))
           ' This must precede BuildCameraFrustum, because it sets the m_mainViewProjection the
           ' frustum is built from.
           OnResetDevice(My.Globals.g_Device)
           My.Globals.BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

           My.Globals.g_world = New CWorld()
           ' A failed map load ends startup before the snake and pickups exist.
           If My.Globals.g_world.LoadMap(m_fullLevelPath, sError) = False Then Return False

           ' The snake starts as three melons on the centre square. The body unfolds behind the
           ' head over the first two steps.
           m_snake = New List(Of CInteractingObject)()
           Dim head As New CWatermelon()
           head.m_Position = New Vector3(0.0F, 0.0F, 0.0F)
           m_snake.Add(head)
           AddSegments(2)
           m_growthAmount = 1

           m_healthKit = New CHealthKit()
           ' False keeps the first kit at least 150 from the centre on both axes, off the snake's
           ' starting column.
           m_healthKit.m_Position = GetOpenSquare(False)

           m_timeBonus = New CPowerUp(EPowerUpType.TimeBonus, 0.75F)
           ' It stays hidden until the show timer, which is only armed when Running begins.
           m_timeBonusHidden = True

           Return True
       End Function

       Friend Overrides Sub OnFrameUpdate()
           ' Captured before the base update and Think can change m_levelState, so the
           ' GetReady-to-Running edge is detected below.
           Dim previousState As ELevelState = m_levelState

           MyBase.OnFrameUpdate()
           Think()

           ' The round's timers start with the round, after Get Ready.
           If previousState = ELevelState.GetReady AndAlso m_levelState = ELevelState.Running Then
               m_nextUpdate = My.Globals.g_elapsedTime + m_stepInterval
               m_nextScoreTime = My.Globals.g_elapsedTime + 1.0F
               m_spawnMineTime = My.Globals.g_elapsedTime + My.Globals.Random(4, 8)
               m_showTimeBonusTime = My.Globals.g_elapsedTime + My.Globals.Random(3, 6)
           End If

           ' These updates come before the input check, so the bonus and any exploding mine keep
           ' animating during Get Ready and after failure.
           m_timeBonus.OnFrameUpdate()
           ' A mine that was hit explodes in its own update and is then dropped.
           For i = m_mines.Count - 1 To 0 Step -1
               m_mines(i).OnFrameUpdate()
               If m_mines(i).m_BRemoveMe Then
                   m_mines.RemoveAt(i)
               End If
           Next

           ' Scoring, spawning, bonus movement and stepping all stop whenever UserInputAllowed is
           ' false.
           If UserInputAllowed = False Then Exit Sub

           ' Every second alive scores the snake's length.
           If My.Globals.g_elapsedTime > m_nextScoreTime Then
               m_nextScoreTime = My.Globals.g_elapsedTime + 1.0F
               ' For example, a 9-segment snake earns 9 points per second.
               IncrementScore(m_snake.Count)
           End If

           If My.Globals.g_elapsedTime > m_spawnMineTime Then
               m_spawnMineTime = My.Globals.g_elapsedTime + My.Globals.Random(4, 8)
               Dim mine As New CRollerMine()
               ' False keeps mines out of the central cross where either axis is under 150.
               mine.m_Position = GetOpenSquare(False)
               m_mines.Add(mine)
           End If

           ' The time bonus stays hidden until m_showTimeBonusTime and, once shown, moves to
           ' another square at each m_relocateTimeBonusTime.
           If m_timeBonusHidden Then
               If My.Globals.g_elapsedTime > m_showTimeBonusTime Then
                   m_timeBonus.m_Position = GetOpenSquare(True)
                   m_timeBonusHidden = False
                   m_relocateTimeBonusTime = My.Globals.g_elapsedTime + 6.0F
               End If
           ElseIf My.Globals.g_elapsedTime > m_relocateTimeBonusTime Then
               m_timeBonus.m_Position = GetOpenSquare(True)
               m_relocateTimeBonusTime = My.Globals.g_elapsedTime + 6.0F
           End If

           ' The next step is timed from this frame rather than from the missed deadline, so a
           ' late frame delays later steps instead of causing catch-up steps.
           If My.Globals.g_elapsedTime >= m_nextUpdate Then
               m_nextUpdate = My.Globals.g_elapsedTime + m_stepInterval
               StepSnake()
           End If
       End Sub

       Friend Overrides Sub Render(ByVal dev As Direct3D.Device)
           dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black, 1.0F, 0)
           dev.BeginScene()

           dev.Transform.Projection = m_mainViewProjection
           dev.Transform.View = m_ViewMatrix
           dev.Transform.World = Microsoft.DirectX.Matrix.Identity

           dev.RenderState.SourceBlend = Blend.SourceAlpha
           dev.RenderState.DestinationBlend = Blend.InvSourceAlpha
           dev.RenderState.AmbientColor = Color.DarkGray.ToArgb()
           dev.RenderState.AlphaBlendEnable = True
           dev.RenderState.Lighting = True

           My.Globals.g_world.Render(dev)

           Dim index As Integer
           dev.RenderState.Lighting = True

           index = 0
           ' Only the head gets the dark green material. The material is then set back to white
           ' for the body, mines and everything drawn afterward. index only marks the first
           ' element.
           For Each gameObject In m_snake
               If index = 0 Then
                   Dim mat As New Microsoft.DirectX.Direct3D.Material()

                   mat.Ambient = Color.DarkGreen
                   mat.Diffuse = Color.DarkGreen
                   dev.Material = mat

                   gameObject.Render(dev)

                   mat.Ambient = Color.White
                   mat.Diffuse = Color.White
                   dev.Material = mat

                   index += 1
               Else
                   gameObject.Render(dev)
               End If
           Next

           For Each gameObject In m_mines
               gameObject.Render(dev)
           Next

           ' m_snake, m_healthKit and m_timeBonus must all be set before Render is called.
           m_healthKit.Render(dev)

           ' A hidden bonus keeps its old position but is not drawn.
           If m_timeBonusHidden = False Then
               m_timeBonus.Render(dev)
           End If

           My.Globals.g_ObjectManager.RenderObjects(dev)

           ' Lighting is switched off so the GUI draws unlit.
           dev.RenderState.Lighting = False
           My.Globals.g_GUIManager.Render(dev)
       End Sub

       Friend Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
           ' One turn per step. Without this, when moving Right, quick Up then Left presses would
           ' pass the reverse check against Up and send the head into its own neck.
           If m_directionChangePending = True Then
               Exit Sub
           End If

           Select Case (e.KeyCode)
               Case Keys.Left, Keys.A
                   ' A turn directly opposite the current direction is ignored.
                   If UserInputAllowed AndAlso m_snakeDirection <> ESnakeDirection.Right Then
                       m_snakeDirection = ESnakeDirection.Left
                       m_directionChangePending = True
                   End If
               Case Keys.Right, Keys.D
                   If UserInputAllowed AndAlso m_snakeDirection <> ESnakeDirection.Left Then
                       m_snakeDirection = ESnakeDirection.Right
                       m_directionChangePending = True
                   End If
               Case Keys.Up, Keys.W
                   If UserInputAllowed AndAlso m_snakeDirection <> ESnakeDirection.Down Then
                       m_snakeDirection = ESnakeDirection.Up
                       m_directionChangePending = True
                   End If
               Case Keys.Down, Keys.S
                   If UserInputAllowed AndAlso m_snakeDirection <> ESnakeDirection.Up Then
                       m_snakeDirection = ESnakeDirection.Down
                       m_directionChangePending = True
                   End If
           End Select
       End Sub

       Protected Overrides Sub Think()
           GetIdealState()
           ' Entry actions run once, on the call where GetIdealState first picks a different
           ' state.
           If m_levelState <> m_idealLevelState Then
               Select Case m_idealLevelState
                   Case ELevelState.GetReady
                       My.Globals.g_GUIManager(EControlName.Timer) = m_duration
                       DialogGetReady()
                       ' Get Ready lasts one second of game time before GetIdealState moves to
                       ' Running.
                       m_eventTime = (My.Globals.g_elapsedTime + 1.0F)

                   Case ELevelState.Running
                       ' From here m_eventTime is the round deadline, which GetIdealState turns
                       ' into the countdown.
                       m_eventTime = (m_duration + My.Globals.g_elapsedTime)
                       m_startTime = My.Globals.g_elapsedTime
                       ' The theme loops, and its handle is kept so PlayerFailed can stop it.
                       m_themeMusicTrack = My.Globals.g_SoundManager.PlayStaticSoundWAV("\music\snake_theme.wav", 8, True)

                   Case ELevelState.PlayerFailed
                       My.Globals.g_SoundManager.StopSound(m_themeMusicTrack)
                       m_endTime = My.Globals.g_elapsedTime

                       DialogFailed()
                       My.Globals.g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", 1.0F, 3.0F))
                       ' LevelDone follows 11 seconds after failure, while the game-over dialog
                       ' and message play.
                       m_eventTime = (My.Globals.g_elapsedTime + 11.0F)

                   Case ELevelState.LevelDone
                       ' The time from Running's start to failure, about m_duration when the clock
                       ' ran out.
                       Dim sDisplay As String = "Elapsed time: " + CStr(m_endTime - m_startTime) & vbCrLf

                       sDisplay = sDisplay + "Play again?"
                       If (MessageBox.Show(sDisplay, "Crates and Barrels", MessageBoxButtons.YesNo) = DialogResult.Yes) Then
                           My.Globals.g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                       Else
                           My.Globals.g_BaseForm.m_idealGameState = EGameState.InLobby
                       End If

                       ' This path sets the state and returns, skipping both the shared assignment
                       ' and the interrupt reset below.
                       m_levelState = ELevelState.LevelDone
                       Exit Sub
               End Select

               m_levelState = m_idealLevelState
           End If

           ' The interrupt is cleared after each Think, so a failure from StepSnake is acted on
           ' once.
           CBaseGame.m_interrupt = ELevelInterrupt.None
       End Sub

       Protected Overrides Sub GetIdealState()
           ' m_eventTime means a different deadline in each state, as set by Think's entry
           ' actions.
           Dim TimeLeft As Single = m_eventTime - My.Globals.g_elapsedTime
           m_idealLevelState = m_levelState

           Select Case m_levelState
               Case ELevelState.GetReady
                   If TimeLeft <= 0.0F Then
                       m_idealLevelState = ELevelState.Running
                   End If

               Case ELevelState.Running
                   ' CInt rounds to the nearest whole number, so 4.6 seconds left shows as 5.
                   My.Globals.g_GUIManager(EControlName.Timer) = CInt(TimeLeft)
                   ' Running only leaves through PlayerFailed, either from the clock here or from
                   ' a StepSnake interrupt.
                   If TimeLeft <= 0.0F Then
                       m_idealLevelState = ELevelState.PlayerFailed
                   End If

               Case ELevelState.PlayerFailed
                   If (TimeLeft <= 0.0F) Then
                       m_idealLevelState = ELevelState.LevelDone
                   End If
           End Select

           ' Interrupts are applied last, so they override the timed transitions above.
           Select Case CBaseGame.m_interrupt
               Case ELevelInterrupt.StartGame
                   m_idealLevelState = ELevelState.GetReady
               Case ELevelInterrupt.PlayerFailed
                   m_idealLevelState = ELevelState.PlayerFailed
           End Select
       End Sub

       Private Sub AddSegments(ByVal amount As Integer)
           ' New segments share the tail's square and separate one per step as StepSnake shifts
           ' positions. Last needs at least one segment, which the head always provides.
           Dim lastSquarePosition As Vector3 = m_snake.Last.m_Position
           Dim snakeSquare As CWatermelon

           For i = (0) To (amount - 1)
               snakeSquare = New CWatermelon()
               snakeSquare.m_Position = lastSquarePosition
               m_snake.Add(snakeSquare)
           Next
       End Sub

       ''' <summary>
       ''' Moves the snake one square in its direction: each segment takes the square of the one
       ''' ahead of it. Running into the arena's edge, a mine or the body fails the level and
       ''' leaves the snake where it is.
       ''' </summary>
       Private Sub StepSnake()
           ' Vector3 is a structure, so this is a copy and the head stays put until the move
           ' below.
           Dim newHead As Vector3 = m_snake(0).m_Position
           Dim failed As Boolean = False

           Select Case m_snakeDirection
               Case ESnakeDirection.Up
                   newHead.Z += C_STEP
               Case ESnakeDirection.Down
                   newHead.Z -= C_STEP
               Case ESnakeDirection.Left
                   newHead.Y -= C_STEP
               Case ESnakeDirection.Right
                   newHead.Y += C_STEP
           End Select
           ' The next turn is taken from here on.
           m_directionChangePending = False

           ' The bounds are inclusive: with m_width 475, a Y of 475 is allowed and 500 fails.
           If Math.Abs(newHead.Y) > m_width OrElse Math.Abs(newHead.Z) > m_height Then
               failed = True
           End If

           ' The last segment leaves its square on this step, so only the others are tested. New
           ' segments still waiting on the tail's square are among them.
           For i = 0 To m_snake.Count - 2
               If m_snake(i).m_Position = newHead Then
                   failed = True
               End If
           Next

           ' Mines are tested even after an earlier failure, so a mine on the target square still
           ' gets destroyed.
           For Each mine In m_mines
               If mine.m_Position = newHead Then
                   mine.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                   failed = True
               End If
           Next

           If failed Then
               ' StepSnake only raises the interrupt; GetIdealState and Think turn it into
               ' PlayerFailed on a later frame.
               CBaseGame.SetInterrupt(ELevelInterrupt.PlayerFailed)
               Exit Sub
           End If

           ' Copying from the tail forward reads each old position before it is overwritten.
           ' Moving up, segments at 50, 25 and 0 become 75, 50 and 25.
           For i = m_snake.Count - 1 To 1 Step -1
               m_snake(i).m_Position = m_snake(i - 1).m_Position
           Next
           m_snake(0).m_Position = newHead

           ' Each health kit adds one segment more than the last and speeds the snake up.
           If newHead = m_healthKit.m_Position Then
               m_healthKit.DeathSound()
               AddSegments(m_growthAmount)
               m_growthAmount += 1
               m_stepInterval *= 0.95F
               IncrementScore(100)
               ' The new square is picked after the snake has moved, so it avoids the snake's
               ' current squares and the kit's own old square.
               m_healthKit.m_Position = GetOpenSquare(True)
           End If

           ' The hidden check stops an invisible bonus at its stale position from being collected.
           If m_timeBonusHidden = False AndAlso newHead = m_timeBonus.m_Position Then
               My.Globals.g_SoundManager.PlayStaticSound("snd_stretch_pickup", 10, False, 0)
               IncrementTime(5)
               m_timeBonusHidden = True
               ' This re-arms the show timer used by OnFrameUpdate's hidden branch.
               m_showTimeBonusTime = My.Globals.g_elapsedTime + My.Globals.Random(4, 8)
           End If
       End Sub

       Private Function GetOpenSquare(ByVal allowNearCenter As Boolean) As Vector3
           Dim location As Vector3
           Dim allowed As Boolean
           Dim yLoc As Integer
           Dim zLoc As Integer

           Do
               allowed = True

               ' The random value is snapped to the grid. For example, 137 gives 137 / 25 = 5.48,
               ' which rounds to 5 and so becomes 125.
               yLoc = CInt(C_STEP * Math.Round(My.Globals.Random((0 - m_width), m_width) / C_STEP))
               zLoc = CInt(C_STEP * Math.Round(My.Globals.Random((0 - m_height), m_height) / C_STEP))
               If allowNearCenter = False Then
                   ' This rejects a square if either axis is within 150 of the centre, so both
                   ' |y| and |z| must be at least 150.
                   If (Math.Abs(yLoc) < 150) OrElse (Math.Abs(zLoc) < 150) Then
                       allowed = False
                   End If
               End If

               ' X stays zero, like every other position in this mode.
               location = New Vector3(0.0F, yLoc, zLoc)

               ' Test against the snake.
               For Each square In m_snake
                   If square.m_Position = location Then
                       allowed = False
                   End If
               Next square

               ' Test against the health kit.
               If Not m_healthKit Is Nothing AndAlso m_healthKit.m_Position = location Then
                   allowed = False
               End If

               ' Test against any mines.
               For Each mine In m_mines
                   If mine.m_Position = location Then
                       allowed = False
                   End If
               Next

               ' Squares in the line the head is moving along are rejected: its row (same Z) when
               ' moving left or right, its column (same Y) when moving up or down.
               If m_snakeDirection = ESnakeDirection.Left OrElse m_snakeDirection = ESnakeDirection.Right Then
                   ' When moving sideways, no square in the head's row is accepted, whether ahead
                   ' of the head or behind it.
                   If location.Z = m_snake(0).m_Position.Z Then
                       allowed = False
                   End If
               End If

               If m_snakeDirection = ESnakeDirection.Up OrElse m_snakeDirection = ESnakeDirection.Down Then
                   If location.Y = m_snake(0).m_Position.Y Then
                       allowed = False
                   End If
               End If

           Loop While allowed = False

           Return location
       End Function

       Private Sub DialogGetReady()
           Dim dialog As New CScriptedDialog()

           ' The voice line is scheduled 2 seconds ahead, after the one-second Get Ready has
           ' already ended.
           dialog.m_scripts.Add(New CScriptedDialog.Script((My.Globals.g_elapsedTime + 2.0F), "snd_snake_start1", 10))
           My.Globals.g_ObjectManager.AddObject(dialog)
       End Sub

       Private Sub DialogFailed()
           Dim dialog As New CScriptedDialog()
           Dim time As Single

           time = My.Globals.g_elapsedTime

           ' The game-over sound plays at 0.1 seconds and the reaction at 3 seconds, alongside the
           ' vox line played at once below.
           dialog.m_scripts.Add(New CScriptedDialog.Script((time + 0.1F), "snd_game_over", 10))
           dialog.m_scripts.Add(New CScriptedDialog.Script((time + 3.0F), "snd_react_player_fail6", 10))

           My.Globals.g_ObjectManager.AddObject(dialog)
           My.Globals.g_SoundManager.PlayStaticSound("snd_vox_gameover", 10, False, 0)
       End Sub

   End Class
