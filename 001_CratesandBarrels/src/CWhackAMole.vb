' Implements a whack-a-mole mode: moles sit in holes, and the player drops hammers on them chosen
' by numpad key or mouse click. Think applies the state that GetIdealState derives from the level
' timer and from m_interrupt, and runs each state's entry actions once. Those actions are
' get-ready, running, two timed warnings that speed up the moles, game over, and a play-again
' prompt. Render redraws the arena, moles, hammers, the sample hammer, other managed objects and
' the GUI each frame. Input handlers are ignored while UserInputAllowed is False and route to
' DropHammer and ChangeHammer.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Friend Class CWhackAMole
    Inherits CBaseGame
#Region "Data"
    ''' <summary>
    ''' Grid step between holes. The numpad keys drop hammers at X and Y offsets of -128, 0 or 128,
    ''' forming a 3x3 grid.
    ''' </summary>
    Private Const C_SPACING As Integer = 128
    Private m_moles As System.Collections.Generic.List(Of CMole)

    'The fastest speed the moles will go up, down, left, right.
    Private m_moleMoveSpeed As Integer
    'How long the moles hover at the top before going back down.
    Private m_moleHoverTime As Single

    Private m_hammers As System.Collections.Generic.List(Of CInteractingObject)
    'The hammer that sample shows in the bottom right of the screen indicating the hammer the player is wielding.
    Private m_sampleHammer As CInteractingObject
    Private m_sampleHammerPosition As Vector3

    Private m_moleSpawnInterval As Single
    'Holes in the ground that hold the mole.
    Private m_moleHoles() As Vector3

    'How long the level has before the next mole is spawned.
    Private m_nextMoleTime As Single

    'Remember what the player did last time so we don't drop two hammers in the same hole consecutively.
    Private m_lastPlayerAction As EPlayerRecentAction

    'The type of hammer the player is wielding, the larger the value the bigger the hammer (and the more damage it does).
    'some moles can only be hit by a hammer of a certain level.
    Private m_hammerType As Integer
#End Region
    ''' <summary>
    ''' Uses a 45 degree field of view, the window's aspect ratio, and near and far planes at 1 and
    ''' 10000. The result is stored so Render can reapply it every frame.
    ''' </summary>
    Friend Overrides Sub OnResetDevice(ByRef device As Device)
        'Setup the projection matrix.
        m_mainViewProjection = Matrix.PerspectiveFovRH(System.Math.PI / 4,
                                                       g_BaseForm.ClientSize.Width / g_BaseForm.ClientSize.Height,
                                                       1.0F, 10000.0F)
        device.Transform.Projection = m_mainViewProjection
        g_GUIManager.OnResetDevice(device)
    End Sub

    Friend Overrides Sub Render(ByVal dev As Device)
        dev.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Black, 1.0F, 0)
        dev.BeginScene()

        dev.Transform.Projection = m_mainViewProjection

        'Setup the view matrix.
        dev.Transform.View = m_ViewMatrix
        dev.Transform.World = Matrix.Identity

        'Set the state blocks.
        dev.RenderState.SourceBlend = Blend.SourceAlpha
        dev.RenderState.DestinationBlend = Blend.InvSourceAlpha

        dev.RenderState.AmbientColor = Color.DarkGray.ToArgb
        dev.RenderState.AlphaBlendEnable = True

        ' Lighting is on for the 3D scene and switched off before the GUI, which is drawn last so
        ' it sits on top.
        dev.RenderState.Lighting = True
        'Render the arena.
        g_world.Render(dev)

        Dim mole As CMole
        For Each mole In m_moles
            mole.Render(dev)
        Next mole

        Dim hammer As CInteractingObject
        For Each hammer In m_hammers
            hammer.Render(dev)
        Next

        m_sampleHammer.Render(dev)
        g_ObjectManager.RenderObjects(dev)

        dev.RenderState.Lighting = False
        g_GUIManager.Render(dev)
    End Sub

    Protected Overrides Sub Think()
        ' Works out the target state first. The Select below runs only on the frame the state
        ' actually changes, so each entry action fires once.
        GetIdealState()

        If m_levelState <> m_idealLevelState Then
            Select Case m_idealLevelState
                Case ELevelState.GetReady
                    g_GUIManager(EControlName.Timer) = m_duration
                    DialogGetReady()
                    ' The get-ready pause lasts one second before GetIdealState moves to Running.
                    m_eventTime = g_elapsedTime + 1.0F
                Case ELevelState.Running
                    ' From here on, m_eventTime marks the level's end. With a 60 s duration
                    ' started at elapsed time 5, the timer reads 20 at time 45, which triggers
                    ' FirstWarning.
                    m_eventTime = m_duration + g_elapsedTime
                Case ELevelState.FirstWarning
                    g_SoundManager.PlayStaticSound("snd_vox_twentyseconds", 10, False, 0)

                    ' Each warning raises the difficulty: moles move faster and spawn more often,
                    ' going from one per second to one every half second.
                    m_moleMoveSpeed = 100
                    m_moleHoverTime = 0.3F
                    m_moleSpawnInterval = 1.0F
                Case ELevelState.SecondWarning
                    g_SoundManager.PlayStaticSound("snd_vox_tenseconds", 10, False, 0)

                    m_moleMoveSpeed = 150
                    m_moleHoverTime = 0.3F
                    m_moleSpawnInterval = 0.5F
                Case ELevelState.PlayerSucceeded
                    DialogGameOver()

                    m_currentScore = m_targetScore
                    g_SoundManager.StopMP3()
                    g_GUIManager(EControlName.Score) = m_currentScore
                    g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", New Vector3(0, 0, 75), 0.5F, 1.5F))

                    ' Gives the game-over dialog about 11 seconds to play before LevelDone.
                    m_eventTime = g_elapsedTime + 11.0F
                Case ELevelState.LevelDone
                    ' The modal prompt blocks this thread until the player answers. LevelDone is
                    ' then stored directly and the method exits, so the input reset and interrupt
                    ' clear below are skipped on this pass.
                    If (MessageBox.Show("Play again?", "Crates and Barrels", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes) Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If
                    m_levelState = ELevelState.LevelDone
                    Exit Sub
            End Select
            m_levelState = m_idealLevelState
        End If

        If UserInputAllowed = False Then
            ' Drops any fire requests queued while input was disabled.
            m_requestFireWeaponPrimary = False
            m_requestFireWeaponSecondary = False
        End If

        ' Interrupts are consumed once per think, so a StartGame request affects only one pass.
        m_interrupt = ELevelInterrupt.None
    End Sub

    Private Sub DialogGetReady()
        Dim script As New CScriptedDialog

        script.m_scripts.Add(New CScriptedDialog.Script(g_elapsedTime + 0.2F, "snd_whack_intro1", 10))

        g_ObjectManager.AddObject(script)

        g_SoundManager.PlayMP3("snd_whack_theme1", False)
    End Sub

    Private Sub DialogGameOver()
        Dim script As New CScriptedDialog
        Dim currentTime As Single = g_elapsedTime

        script.m_scripts.Add(New CScriptedDialog.Script(currentTime + 0.1F, "snd_game_over", 10))
        script.m_scripts.Add(New CScriptedDialog.Script(currentTime + 2.0F, "snd_whack_end1", 10))
        script.m_scripts.Add(New CScriptedDialog.Script(currentTime + 3.0F, "snd_whack_end2", 10))
        g_ObjectManager.AddObject(script)

        g_SoundManager.PlayStaticSound("snd_vox_gameover", 10, False, 0)
    End Sub

    Protected Overrides Sub GetIdealState()
        Dim timeRemaining As Single = m_eventTime - g_elapsedTime
        ' Defaults to staying in the current state. Only the timer checks or an interrupt below
        ' can change it.
        m_idealLevelState = m_levelState

        Select Case m_levelState
            Case ELevelState.GetReady
                If (timeRemaining <= 0) Then
                    m_idealLevelState = ELevelState.Running
                End If
            Case ELevelState.Running
                g_GUIManager(EControlName.Timer) = CInt(timeRemaining)
                If (timeRemaining <= 20.0F) Then
                    m_idealLevelState = ELevelState.FirstWarning
                End If
            Case ELevelState.FirstWarning
                g_GUIManager(EControlName.Timer) = CInt(timeRemaining)
                If (timeRemaining <= 10.0F) Then
                    m_idealLevelState = ELevelState.SecondWarning
                End If
            Case ELevelState.SecondWarning
                g_GUIManager(EControlName.Timer) = CInt(timeRemaining)
                If (timeRemaining <= 0.0F) Then
                    m_idealLevelState = ELevelState.PlayerSucceeded
                End If
            Case ELevelState.PlayerSucceeded
                ' Uses a strict comparison, so LevelDone begins only once the 11 s wait has fully
                ' elapsed.
                If (timeRemaining < 0.0F) Then
                    m_idealLevelState = ELevelState.LevelDone
                End If
        End Select

        ' Interrupts are checked after the timer, so they override whatever the timer chose.
        Select Case m_interrupt
            Case ELevelInterrupt.StartGame
                m_idealLevelState = ELevelState.GetReady
            Case ELevelInterrupt.PlayerSucceeded
                m_idealLevelState = ELevelState.PlayerSucceeded
        End Select
    End Sub

    Friend Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If UserInputAllowed = False Then
            Exit Sub
        End If

        ' Drop height shared with the mouse path, which also uses 180.
        Dim height As Integer = 180
        Dim hammer As Integer = m_hammerType

        ' NumPad1 to 3 drop at X = 128, NumPad7 to 9 at X = -128, and the middle row at X = 0,
        ' stepping Y from -128 to 128 across each row. Keys 1 to 5 choose the hammer size.
        Select Case e.KeyCode
            Case Keys.NumPad1
                DropHammer(New Vector3(C_SPACING, -C_SPACING, height))
            Case Keys.NumPad2
                DropHammer(New Vector3(C_SPACING, 0, height))
            Case Keys.NumPad3
                DropHammer(New Vector3(C_SPACING, C_SPACING, height))
            Case Keys.NumPad4
                DropHammer(New Vector3(0, -C_SPACING, height))
            Case Keys.NumPad5
                DropHammer(New Vector3(0, 0, height))
            Case Keys.NumPad6
                DropHammer(New Vector3(0, C_SPACING, height))
            Case Keys.NumPad7
                DropHammer(New Vector3(-C_SPACING, -C_SPACING, height))
            Case Keys.NumPad8
                DropHammer(New Vector3(-C_SPACING, 0, height))
            Case Keys.NumPad9
                DropHammer(New Vector3(-C_SPACING, C_SPACING, height))
                'Change weapon.
            Case Keys.D1
                hammer = 1
            Case Keys.D2
                hammer = 2
            Case Keys.D3
                hammer = 3
            Case Keys.D4
                hammer = 4
            Case Keys.D5
                hammer = 5
        End Select

        ' Calls ChangeHammer only when a different hammer was chosen, so repeated presses and drop
        ' keys do nothing extra.
        If hammer <> m_hammerType Then
            ChangeHammer(hammer)
        End If

    End Sub

    Friend Overrides Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If UserInputAllowed = False Then
            Exit Sub
        End If

        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Unprojects the click at depth 0 and depth 1 to get the ray's near and far points.
            ' Each mole's local bounding box is moved by its position and probed along the ray
            ' from near point to far point.
            GetWorldCoordinates(m_pickRayStart, e.X, e.Y, 0.0F)
            GetWorldCoordinates(m_pickRayEnd, e.X, e.Y, 1.0F)

            Dim mole As CMole
            For Each mole In m_moles
                If (Geometry.BoxBoundProbe(mole.m_bbMin + mole.m_Position, mole.m_bbMax + mole.m_Position, m_pickRayStart, m_pickRayEnd - m_pickRayStart)) Then
                    'Use default hammer height.
                    DropHammer(New Vector3(mole.m_Position.X, mole.m_Position.Y, 180))
                    ' Only the first mole hit in list order gets a hammer.
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Friend Overrides Sub MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'Scroll the mouse wheel to change weapons.
        If (UserInputAllowed) Then
            Dim hammer As Integer = m_hammerType
            ' Cycles through hammers 1 to 5 with wrap-around: 5 plus one gives 6, which wraps to
            ' 1, and 1 minus one gives 0, which wraps to 5. A zero delta counts as scrolling down.
            If (e.Delta > 0) Then
                hammer += 1
            Else
                hammer -= 1
            End If

            If (hammer < 1) Then
                hammer = 5
            End If

            If (hammer > 5) Then
                hammer = 1
            End If

            ChangeHammer(hammer)
        End If
    End Sub
End Class
