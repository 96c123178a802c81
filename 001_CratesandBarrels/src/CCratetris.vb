' Runs a falling-block puzzle on a 10-column, 20-row board laid out in the Y-Z plane, and draws
' every settled block with one shared crate model. The key handlers only record a pending
' ETetradAction. Each frame, OnFrameUpdate runs Think to advance the level state, applies the
' pending action, lets gravity move the active piece once per tick interval, and then animates
' cells that are still falling after a clear. When a piece lands, AddActiveTetradToMatrix freezes
' it into m_matrix, clears full rows, scores, speeds up the tick and spawns the next piece, or
' raises PlayerFailed when the stack overflows or the spawn spot is blocked. GetIdealState and
' Think together move the level through GetReady, Running, PlayerFailed and LevelDone using timers
' and interrupts.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing
Imports MFCore
Imports CratesandBarrels.My

Partial Friend Class CCratetris
    Inherits CBaseGame

    ''' <summary>
    ''' One settled block: m_position is where it is drawn, m_floor is the row Z it rests on once
    ''' its fall ends, and m_fallAmount is the distance it still has to fall; the recompute after a
    ''' landing sets m_floor to Z minus m_fallAmount.
    ''' </summary>
    Private Class CCell
        Public m_position As Vector3
        Public m_color As Color
        Public m_fallAmount As Single
        Public m_floor As Integer
    End Class

    ''' <summary>
    ''' A one-shot request from the keys that OnFrameUpdate applies and then resets to None;
    ''' SoftDrop is the exception and stays set until the key is released or the piece lands.
    ''' </summary>
    Private Enum ETetradAction
        None
        Rotate
        MoveLeft
        MoveRight
        SoftDrop
        HardDrop
    End Enum

    Private m_activeTetrad As CTetrad
    Private m_nextTetrad As CTetrad

    Private m_tetradAction As CCratetris.ETetradAction = ETetradAction.None

    ''' <summary>
    ''' The top row's Z is hard-coded as 570. That only lines up with the boundaries and the
    ''' fall steps when this spacing is 60.
    ''' </summary>
    Private m_spacing As Integer
    ''' <summary>
    ''' With spacing 60 these are 270 and -570: the outermost Y and the lowest Z a cell may take.
    ''' </summary>
    Private m_sideBoundary As Integer
    Private m_bottomBoundary As Integer

    ''' <summary>
    ''' Game-time deadlines: gravity moves the piece one row once g_elapsedTime passes
    ''' m_nextTickTime, which then advances by m_tickInterval, and soft-drop steps are spaced 0.06 s
    ''' apart through m_nextSoftDropTime.
    ''' </summary>
    Private m_nextTickTime As Single
    Private m_tickInterval As Single = 1
    Private m_nextSoftDropTime As Single

    ''' <summary>
    ''' Settled cells in no particular order; every lookup is a linear pass.
    ''' </summary>
    Private m_matrix As New List(Of CCell)

    Private m_crate As CCrate

    ''' <summary>
    ''' Cell count per row, keyed by the row's integer Z and rebuilt on every landing.
    ''' </summary>
    Private m_rowTally As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Total rows cleared this game; it selects the tick interval and is shown in the Ammo GUI
    ''' slot.
    ''' </summary>
    Private m_completedLines As Integer

    ''' <summary>
    ''' Explosions are turned off for the base game. The boundaries are stored as Integers, so 4.5
    ''' and 9.5 spacings come out whole only when the spacing is even.
    ''' </summary>
    Friend Sub New(ByVal details As GameDetails)
        MyBase.New()
        Me.m_fullLevelPath = g_InstallDirectory + "\levels\" + details.m_levelName
        Me.m_gameName = EGameNames.Tetris
        CBaseGame.m_allowExplosions = False
        CBaseGame.m_duration = details.m_allowedTime
        Me.m_spacing = CTetrad.Spacing
        Me.m_sideBoundary = 4.5 * m_spacing
        Me.m_bottomBoundary = -9.5 * m_spacing
    End Sub

    ''' <summary>
    ''' The orthographic view spans 1.7 world units per client pixel in each direction, recomputed
    ''' on each reset from the current client size.
    ''' </summary>
    Friend Overrides Sub OnResetDevice(ByRef device As Device)
        Dim changeInZoom As Single = 1.7F
        Me.m_mainViewProjection = Matrix.OrthoRH(g_BaseForm.ClientRectangle.Width * changeInZoom, g_BaseForm.ClientRectangle.Height * changeInZoom, 1, 10000)
        device.Transform.Projection = Me.m_mainViewProjection
        g_GUIManager.OnResetDevice(device)
    End Sub

    Friend Overrides Sub Render(ByVal dev As Microsoft.DirectX.Direct3D.Device)
        dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black, 1, 0)
        dev.BeginScene()
        dev.Transform.Projection = Me.m_mainViewProjection
        dev.Transform.View = Me.m_ViewMatrix
        dev.Transform.World = Matrix.Identity

        dev.RenderState.SourceBlend = Blend.SourceAlpha
        dev.RenderState.DestinationBlend = Blend.InvSourceAlpha

        dev.RenderState.AmbientColor = Color.DarkGray.ToArgb

        dev.RenderState.AlphaBlendEnable = True
        dev.RenderState.Lighting = True

        g_world.Render(dev)

        If (Not (Me.m_activeTetrad Is Nothing)) Then
            Me.m_activeTetrad.Render(dev)
        End If

        If (Not (Me.m_nextTetrad Is Nothing)) Then
            Me.m_nextTetrad.Render(dev)
        End If

        ' m_crate is one shared model: each cell moves it and sets the material to the cell's
        ' colour before drawing, so after the loop it sits at the last cell drawn.
        Dim mat As New Material
        For Each c As CCell In Me.m_matrix
            mat.Ambient = c.m_color
            mat.Diffuse = c.m_color
            dev.Material = mat
            Me.m_crate.m_Position = c.m_position
            Me.m_crate.Render(dev)
        Next

        ' Set back to white so the objects drawn next are not tinted with the last cell's colour.
        mat.Ambient = Color.White
        mat.Diffuse = Color.White
        dev.Material = mat

        g_ObjectManager.RenderObjects(dev)

        ' Only the GUI pass is drawn unlit.
        dev.RenderState.Lighting = False

        g_GUIManager.Render(dev)
    End Sub

    Friend Overrides Sub OnFrameUpdate()
        MyBase.OnFrameUpdate()

        Me.Think()

        ' m_nextTetrad is used without a null check, so it must be set before the first frame;
        ' here it turns in place as the preview.
        Me.m_nextTetrad.OnFrameUpdate()

        If (Not (Me.m_activeTetrad Is Nothing)) Then
            Select Case Me.m_tetradAction
                Case ETetradAction.Rotate
                    ' Rotate first, then push the piece back inside the walls and above the floor
                    ' one spacing at a time, counting each push so it can be undone.
                    Me.m_activeTetrad.Rotate()
                    Dim correctionRight As Integer = 0
                    Dim correctionLeft As Integer = 0
                    Dim correctionDown As Integer = 0

                    Dim done As Boolean = False
                    Do
                        If (Me.m_activeTetrad.Left < -Me.m_sideBoundary) Then
                            Me.m_activeTetrad.MoveRight()
                            correctionLeft += 1
                        Else
                            done = True
                        End If
                    Loop Until done = True

                    done = False
                    Do
                        If (Me.m_activeTetrad.Right > Me.m_sideBoundary) Then
                            Me.m_activeTetrad.MoveLeft()
                            correctionRight += 1
                        Else
                            done = True
                        End If
                    Loop Until done = True

                    done = False
                    Do
                        If (Me.m_activeTetrad.Bottom < Me.m_bottomBoundary) Then
                            Me.m_activeTetrad.MoveUp()
                            correctionDown += 1
                        Else
                            done = True
                        End If
                    Loop Until done = True

                    ' On an overlap with settled cells, the pushes are undone before turning back,
                    ' because they were applied after the turn. The three further Rotate calls
                    ' make four turns in all, and the refusal sound plays.
                    If (Me.ActiveTetradInterferes() = True) Then
                        For i As Integer = 0 To correctionRight - 1
                            Me.m_activeTetrad.MoveRight()
                        Next
                        For i As Integer = 0 To correctionLeft - 1
                            Me.m_activeTetrad.MoveLeft()
                        Next
                        For i As Integer = 0 To correctionDown - 1
                            Me.m_activeTetrad.MoveDown()
                        Next

                        Me.m_activeTetrad.Rotate()
                        Me.m_activeTetrad.Rotate()
                        Me.m_activeTetrad.Rotate()
                        g_SoundManager.PlayStaticSound("snd_cratetris_nono", ESoundType.UI, False, 0)
                    Else
                        g_SoundManager.PlayStaticSound("snd_cratetris_move", ESoundType.UI, False, 0)
                    End If
                    Me.m_tetradAction = ETetradAction.None

                Case ETetradAction.MoveLeft
                    ' The wall is checked before moving. With Left at -210 the move to -270 is
                    ' allowed; at -270 it is refused with no sound. A move into a settled cell is
                    ' reversed and plays the refusal sound.
                    If (Me.m_activeTetrad.Left - Me.m_spacing >= -Me.m_sideBoundary) Then
                        Me.m_activeTetrad.MoveLeft()
                        If (Me.ActiveTetradInterferes() = True) Then
                            Me.m_activeTetrad.MoveRight()
                            g_SoundManager.PlayStaticSound("snd_cratetris_nono", ESoundType.UI, False, 0)
                        Else
                            g_SoundManager.PlayStaticSound("snd_cratetris_move", ESoundType.UI, False, 0)
                        End If
                    End If
                    Me.m_tetradAction = ETetradAction.None

                Case ETetradAction.MoveRight
                    ' Mirror of the MoveLeft case, checked against the right wall.
                    If (Me.m_activeTetrad.Right + Me.m_spacing <= Me.m_sideBoundary) Then
                        Me.m_activeTetrad.MoveRight()
                        If (Me.ActiveTetradInterferes() = True) Then
                            Me.m_activeTetrad.MoveLeft()
                            g_SoundManager.PlayStaticSound("snd_cratetris_nono", ESoundType.UI, False, 0)
                        Else
                            g_SoundManager.PlayStaticSound("snd_cratetris_move", ESoundType.UI, False, 0)
                        End If
                    End If
                    Me.m_tetradAction = ETetradAction.None

                Case ETetradAction.SoftDrop
                    ' Steps down every 0.06 s while the key is held. On hitting a cell or passing
                    ' the floor, the step is undone and the piece is locked. The action is then
                    ' cleared, so the next piece does not keep dropping until the key is pressed
                    ' again.
                    If (g_elapsedTime > Me.m_nextSoftDropTime) Then
                        Me.m_nextSoftDropTime = g_elapsedTime + 0.06F
                        Me.m_activeTetrad.MoveDown()
                        If (Me.ActiveTetradInterferes() = True OrElse Me.m_activeTetrad.Bottom < Me.m_bottomBoundary) Then
                            Me.m_activeTetrad.MoveUp()
                            Me.AddActiveTetradToMatrix()
                            Me.m_tetradAction = ETetradAction.None
                        End If
                    End If

                Case ETetradAction.HardDrop
                    ' Cells still falling are snapped to their floors so the stack is drawn
                    ' settled when the piece lands; collision already tests cells at their floors.
                    For i As Integer = 0 To Me.m_matrix.Count - 1
                        If (Me.m_matrix(i).m_fallAmount > 0) Then
                            Me.m_matrix(i).m_fallAmount = 0
                            Me.m_matrix(i).m_position.Z = Me.m_matrix(i).m_floor

                        End If

                    Next
                    ' Moves down until the piece overlaps a cell or passes the floor, then steps
                    ' back up one row to the last free row.
                    Do
                        Me.m_activeTetrad.MoveDown()
                    Loop While (Me.ActiveTetradInterferes() = False AndAlso Me.m_activeTetrad.Bottom >= Me.m_bottomBoundary)
                    Me.m_activeTetrad.MoveUp()
                    Me.AddActiveTetradToMatrix()

                    Me.m_tetradAction = ETetradAction.None

            End Select
        End If

        ' Gravity is skipped while soft drop is active, so the piece is not moved twice in one
        ' frame. The first tick after Running comes 2 s later.
        If (g_elapsedTime > Me.m_nextTickTime) Then
            Me.m_nextTickTime = g_elapsedTime + Me.m_tickInterval
            If (Not (Me.m_activeTetrad Is Nothing) AndAlso Me.m_tetradAction <> ETetradAction.SoftDrop) Then

                Me.m_activeTetrad.MoveDown()
                ' Landing is found by moving first and then undoing: ending below the floor or
                ' inside a cell means the previous row was the resting place.
                If (Me.m_activeTetrad.Bottom < Me.m_bottomBoundary) Then
                    Me.m_activeTetrad.MoveUp()
                    Me.AddActiveTetradToMatrix()
                ElseIf (Me.ActiveTetradInterferes() = True) Then
                    Me.m_activeTetrad.MoveUp()
                    Me.AddActiveTetradToMatrix()
                End If
            End If

        End If

        Dim creakSound As Boolean = False

        ' Cells left hanging by a clear fall at 200 units per second, so with spacing 60 one row
        ' takes 0.3 s.
        Dim fallDistance As Single = 200 * g_deltaTime

        For i As Integer = 0 To Me.m_matrix.Count - 1
            If (Me.m_matrix(i).m_fallAmount > 0) Then
                Me.m_matrix(i).m_fallAmount -= fallDistance
                Me.m_matrix(i).m_position.Z -= fallDistance

                ' On overshoot the cell snaps to its floor. The creak plays at most once per
                ' frame, however many cells land.
                If (Me.m_matrix(i).m_fallAmount < 0) Then
                    Me.m_matrix(i).m_fallAmount = 0
                    Me.m_matrix(i).m_position.Z = Me.m_matrix(i).m_floor
                    creakSound = True
                End If
            End If
        Next

        If (creakSound = True) Then
            Me.m_crate.ImpactSound()
        End If

    End Sub

    ''' <summary>
    ''' The Select runs each state's entry actions only on the frame the ideal state differs, and
    ''' then m_levelState catches up.
    ''' </summary>
    Protected Overrides Sub Think()
        Me.GetIdealState()

        If (Not (m_levelState = Me.m_idealLevelState)) Then
            Select Case Me.m_idealLevelState
                Case ELevelState.GetReady
                    Me.DialogGetReady()
                    ' GetReady lasts 1 s before GetIdealState moves to Running.
                    Me.m_eventTime = g_elapsedTime + 1

                Case ELevelState.Running
                    Me.m_nextTickTime = 2 + g_elapsedTime

                Case ELevelState.PlayerFailed
                    g_SoundManager.StopMP3()
                    Me.DialogFailed()
                    g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", 1, 5))

                    ' GetIdealState moves to LevelDone 11 s after the failure.
                    Me.m_eventTime = g_elapsedTime + 11

                Case ELevelState.LevelDone
                    ' MessageBox.Show is modal and waits for an answer, and the choice becomes the
                    ' next top-level game state. Exit Sub skips the interrupt reset at the end.
                    If (MessageBox.Show("Play again?", "Crates and Barrels", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes) Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If

                    m_levelState = ELevelState.LevelDone
                    Exit Sub
            End Select
            m_levelState = Me.m_idealLevelState
        End If

        If (Me.UserInputAllowed() = False) Then
            m_requestFireWeaponPrimary = False
            m_requestFireWeaponSecondary = False
        End If

        ' Interrupts are consumed once per Think; GetIdealState has already read them this frame.
        CBaseGame.m_interrupt = ELevelInterrupt.None
    End Sub

    ''' <summary>
    ''' Starts from the current state and applies the timed transitions. An interrupt is applied
    ''' last, so StartGame or PlayerFailed wins over a timer that expires on the same frame.
    ''' </summary>
    Protected Overrides Sub GetIdealState()
        ' The timed transitions fire once timeUntilEvent reaches zero.
        Dim timeUntilEvent As Single = Me.m_eventTime - g_elapsedTime
        Me.m_idealLevelState = m_levelState

        Select Case m_levelState
            Case ELevelState.GetReady
                If (timeUntilEvent <= 0) Then
                    Me.m_idealLevelState = ELevelState.Running
                End If

            Case ELevelState.PlayerFailed
                If (timeUntilEvent <= 0) Then
                    Me.m_idealLevelState = ELevelState.LevelDone
                End If

        End Select

        Select Case m_interrupt
            Case ELevelInterrupt.StartGame
                Me.m_idealLevelState = ELevelState.GetReady

            Case ELevelInterrupt.PlayerFailed
                Me.m_idealLevelState = ELevelState.PlayerFailed

        End Select
    End Sub

    ''' <summary>
    ''' A key sets an action only when none is pending. A second key before the next frame is
    ''' dropped, not queued, and while a soft drop is held the other keys are ignored.
    ''' </summary>
    Friend Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.W, Keys.Up
                If (Me.UserInputAllowed() = True AndAlso Me.m_tetradAction = ETetradAction.None) Then
                    Me.m_tetradAction = ETetradAction.Rotate
                End If

            Case Keys.D, Keys.Right
                If (Me.UserInputAllowed() = True AndAlso Me.m_tetradAction = ETetradAction.None) Then
                    Me.m_tetradAction = ETetradAction.MoveRight
                End If

            Case Keys.A, Keys.Left
                If (Me.UserInputAllowed() = True AndAlso Me.m_tetradAction = ETetradAction.None) Then
                    Me.m_tetradAction = ETetradAction.MoveLeft
                End If

            Case Keys.S, Keys.Down
                If (Me.UserInputAllowed() = True AndAlso Me.m_tetradAction = ETetradAction.None) Then
                    Me.m_tetradAction = ETetradAction.SoftDrop
                End If

            Case Keys.Space
                If (Me.UserInputAllowed() = True AndAlso Me.m_tetradAction = ETetradAction.None) Then
                    Me.m_tetradAction = ETetradAction.HardDrop
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Releasing S or Down clears whatever action is pending, which ends a soft drop.
    ''' </summary>
    Friend Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.S, Keys.Down
                Me.m_tetradAction = ETetradAction.None

        End Select
    End Sub

    ''' <summary>
    ''' Returns False when there is no active piece, and True as soon as any of its four positions
    ''' shares Y and row with a settled cell.
    ''' </summary>
    Private Function ActiveTetradInterferes() As Boolean
        If (Me.m_activeTetrad Is Nothing) Then
            Return False
        End If

        Dim result As Boolean = False

        ' Positions must hold four entries. The board lies in the Y-Z plane, so X is not
        ' compared. Each cell is compared at its floor, the grid row where it rests once any
        ' fall from a clear ends, so a piece cannot pass through a cell that is still falling.
        Dim positions As Vector3() = Me.m_activeTetrad.Positions

        For Each c As CCell In Me.m_matrix
            If ((c.m_position.Y = positions(0).Y AndAlso c.m_floor = positions(0).Z) OrElse
                (c.m_position.Y = positions(1).Y AndAlso c.m_floor = positions(1).Z) OrElse
                (c.m_position.Y = positions(2).Y AndAlso c.m_floor = positions(2).Z) OrElse
                (c.m_position.Y = positions(3).Y AndAlso c.m_floor = positions(3).Z)) Then

                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Callers must have moved the piece back to its last free row first. This freezes it into
    ''' m_matrix and handles everything a landing causes.
    ''' </summary>
    Private Sub AddActiveTetradToMatrix()
        Dim positions As Vector3() = Me.m_activeTetrad.Positions
        Dim c As CCell

        ' Cells still falling from an earlier clear are snapped to their floors, so every cell
        ' sits on a row key when the rows are tallied below.
        For i As Integer = 0 To Me.m_matrix.Count - 1
            If (Me.m_matrix(i).m_fallAmount > 0) Then
                Me.m_matrix(i).m_fallAmount = 0
                Me.m_matrix(i).m_position.Z = Me.m_matrix(i).m_floor
            End If
        Next

        For i As Integer = 0 To 3
            ' New cells get their m_floor only in the recompute loop further down.
            c = New CCell
            c.m_position = positions(i)
            c.m_color = Me.m_activeTetrad.Color

            Me.m_matrix.Add(c)
        Next

        ' Cleared before the overflow exit, so a game over leaves no piece to move.
        Me.m_activeTetrad = Nothing

        Dim row As Integer
        ' Holds the highest row that is not full but has more than one cell, for the commentary
        ' sounds; it stays Single.MinValue when no such row exists.
        Dim highRowZ As Single = Single.MinValue

        ' The 20 row keys run up from m_bottomBoundary in steps of m_spacing, -570 to 570. Every
        ' cell's Z must be one of them, or the tally lookup below fails.
        For i As Integer = 0 To 19
            row = Me.m_bottomBoundary + (i * Me.m_spacing)
            Me.m_rowTally.Item(row) = 0
        Next

        Dim rowZ As Integer
        For Each cell As CCell In Me.m_matrix
            ' Any cell above the top row ends the game before any row is cleared or scored.
            If (cell.m_position.Z > 570) Then
                Me.m_interrupt = ELevelInterrupt.PlayerFailed
                Exit Sub
            End If
            With Me.m_rowTally
                ' Assigning Z to an Integer rounds it to the nearest whole unit.
                rowZ = cell.m_position.Z
                .Item(rowZ) += 1
            End With
        Next

        Dim deadRows As New List(Of Integer)
        For y As Integer = 0 To 19
            row = Me.m_bottomBoundary + (y * Me.m_spacing)
            ' A count of 10 means the row is full. Its cells are removed walking backwards, so
            ' RemoveAt does not shift items not yet visited.
            If (Me.m_rowTally.Item(row) = 10) Then
                deadRows.Add(row)
                For x As Integer = Me.m_matrix.Count - 1 To 0 Step -1
                    If (Me.m_matrix(x).m_position.Z = row) Then
                        Me.SpawnCrateGibs(Me.m_matrix(x).m_position, Me.m_matrix(x).m_color)
                        Me.m_matrix.RemoveAt(x)
                    End If
                Next
            ElseIf (Me.m_rowTally.Item(row) > 1) Then
                If (row > highRowZ) Then
                    highRowZ = row
                End If
            End If
        Next

        ' Each surviving cell falls one spacing per cleared row beneath it, and its floor becomes
        ' its Z minus that fall. Example: with rows -570 and -510 cleared, a cell at -450 gets
        ' m_fallAmount 120 and m_floor -570.
        For i As Integer = Me.m_matrix.Count - 1 To 0 Step -1
            For Each deadRow As Integer In deadRows
                If (Me.m_matrix(i).m_position.Z > deadRow) Then
                    Me.m_matrix(i).m_fallAmount += Me.m_spacing
                End If
            Next
            Me.m_matrix(i).m_floor = Me.m_matrix(i).m_position.Z - Me.m_matrix(i).m_fallAmount
        Next

        ' Score grows faster than the row count: 100, 300, 900 and 1800 for one to four rows, and
        ' a landing with no clear gives 10.
        Select Case deadRows.Count
            Case 0
                Me.m_crate.ImpactSound()
                Me.m_targetScore += 10
                ' With spacing 60, highRowZ above 30 means a busy row at Z 90 or higher, and above
                ' -270 means Z -210 or higher. A second Random call picks the sound name's number.
                If (highRowZ > 30 AndAlso Random(1, 3) = 1) Then
                    g_SoundManager.PlayStaticSound("snd_cratetris_veryhigh" + Random(1, 3).ToString, ESoundType.UI, False, 0)
                ElseIf (highRowZ > -270 AndAlso Random(1, 3) = 1) Then
                    g_SoundManager.PlayStaticSound("snd_cratetris_high" + Random(1, 5).ToString, ESoundType.UI, False, 0)
                End If

            Case 1
                Me.m_crate.DeathSound()
                g_player.m_recentAction = EPlayerRecentAction.Good
                Me.m_targetScore += 100
                Me.m_completedLines += 1

            Case 2
                Me.m_crate.DeathSound()
                g_player.m_recentAction = EPlayerRecentAction.Good
                Me.m_targetScore += 300
                Me.m_completedLines += 2

            Case 3
                Me.m_crate.DeathSound()
                g_player.m_recentAction = EPlayerRecentAction.VeryGood
                Me.m_targetScore += 900
                Me.m_completedLines += 3

            Case 4
                Me.m_crate.DeathSound()
                g_player.m_recentAction = EPlayerRecentAction.VeryGood
                Me.m_targetScore += 1800
                Me.m_completedLines += 4

        End Select

        If (deadRows.Count > 0) Then
            g_GUIManager.Item(EControlName.Ammo) = Me.m_completedLines
            Dim newInterval As Single
            ' Example: going from 8 to 11 lines moves the interval from 0.75 to 0.5 s, and the
            ' level-up cue then plays twice. The line count only grows, so the interval only
            ' shrinks.
            Select Case Me.m_completedLines
                Case 0 To 4
                    newInterval = 1

                Case 5 To 9
                    newInterval = 0.75F

                Case 10 To 19
                    newInterval = 0.5F

                Case 20 To 25
                    newInterval = 0.3F

                Case 26 To 30
                    newInterval = 0.22F

                Case Else
                    newInterval = 0.16F
            End Select

            If (Me.m_tickInterval <> newInterval) Then
                Me.m_tickInterval = newInterval
                Dim levelUpDialog As New CScriptedDialog
                With levelUpDialog.m_scripts
                    Dim now As Single = g_elapsedTime
                    .Add(New CScriptedDialog.Script(now + 0.5F, "snd_cratetris_newlevel", ESoundType.UI))
                    .Add(New CScriptedDialog.Script(now + 1.5F, "snd_cratetris_newlevel", ESoundType.UI))
                End With
                g_ObjectManager.AddObject(levelUpDialog)
            End If
        End If

        ' The next piece's shape enters the top row at Y -30, Z 570 (with spacing 60). A fresh
        ' preview is made at a fixed spot outside the board's Y range.
        Me.m_activeTetrad = New CTetrad(Me.m_nextTetrad.Shape, New Vector3(0, (-Me.m_spacing) / 2, 10 * Me.m_spacing - (Me.m_spacing / 2)))
        Me.m_nextTetrad = New CTetrad(New Vector3(0, -620, 170))
        Me.m_nextTetrad.m_rotationSpeed = 0.5F

        ' If the spawn spot is already filled, the game is lost and no piece is left active.
        If (Me.ActiveTetradInterferes() = True) Then
            Me.m_interrupt = ELevelInterrupt.PlayerFailed
            Me.m_activeTetrad = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Bursts a removed cell into eight pieces, one per crate gib model. Each gets a random spin
    ''' axis with non-negative parts, a spin speed of about 0.75 to 2.5, and a speed of 300 to 600
    ''' along a burst direction with no negative Z, scaled like the crate.
    ''' </summary>
    Private Sub SpawnCrateGibs(ByVal pos As Vector3, ByVal col As Color)
        For i As Integer = 0 To 7
            Dim v As Vector3

            Dim rotAxis As New Vector3(Rnd(), Rnd(), Rnd())
            rotAxis = Vector3.Normalize(rotAxis)
            Dim rotSpeed As Single = Random(75, 250) / 100.0F
            v = CBurstVector.GetNextVectorNoNegZ * Random(300, 600)
            Dim g As New CGib(CCrate.m_gibModels(i), pos, v, rotAxis, rotSpeed, col)
            g.SetScalingMatrix(Me.m_crate.ScalingMatrix)
            g_ObjectManager.AddObject(g)
        Next
    End Sub

    ''' <summary>
    ''' The second voice line at 3 s falls when the first gravity tick comes: GetReady ends 1 s
    ''' after this call and the tick waits 2 s more.
    ''' </summary>
    Private Sub DialogGetReady()
        Dim sd As New CScriptedDialog
        Dim now As Single = g_elapsedTime
        sd.m_scripts.Add(New CScriptedDialog.Script(now + 1, "snd_cratetris_start1", ESoundType.UI))
        sd.m_scripts.Add(New CScriptedDialog.Script(now + 3, "snd_cratetris_start2", ESoundType.UI))
        g_ObjectManager.AddObject(sd)

        g_SoundManager.PlayMP3("snd_cratetris_theme1", False)
    End Sub

    ''' <summary>
    ''' Both dialog lines play within the 11 s PlayerFailed wait.
    ''' </summary>
    Private Sub DialogFailed()
        Dim sd As New CScriptedDialog
        Dim now As Single = g_elapsedTime
        sd.m_scripts.Add(New CScriptedDialog.Script(now + 0.1F, "snd_game_over", ESoundType.UI))
        sd.m_scripts.Add(New CScriptedDialog.Script(now + 1.5F, "snd_cratetris_end1", ESoundType.UI))
        g_ObjectManager.AddObject(sd)

        g_SoundManager.PlayStaticSound("snd_vox_gameover", ESoundType.UI, False, 0)
    End Sub
End Class
