' Runs a Space Invaders style level in which a barnacle gun at the bottom of an orthographic view
' faces a 5 by 11 grid of headcrabs, drawn together with crates, projectiles, an optional citizen
' and a tongue. Think drives a level state machine: GetIdealState picks the target state from the
' event timer and from m_interrupt, and Think runs the entry actions once when the state changes,
' then clears the interrupt. The key and mouse handlers only set m_playerMoveDirection and the
' fire request flags. Render reads the shared fields each frame and draws the world, the lives
' icons, the grid, the gun and the GUI.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Friend Class CSpaceInvaders
    Inherits CBaseGame

    ''' <summary>
    ''' Invader grid of 5 rows by 11 columns.
    ''' </summary>
    Private Const C_NUMROWS As Integer = 5
    ''' <summary>
    ''' m_invaders is sized from these two constants, and the all-destroyed test compares
    ''' m_invadersDestroyed with their product, 5 * 11 = 55.
    ''' </summary>
    Private Const C_NUMCOLS As Integer = 11

    Private Const C_HORIZSPACE As Integer = 60
    Private Const C_VERTSPACE As Integer = 50

    ''' <summary>
    ''' 0.17453294 radians is 10 degrees, so this constant and C_RIGHTANG are a symmetric pair of
    ''' plus and minus 10 degrees.
    ''' </summary>
    Private Const C_LEFTANG As Single = -0.17453294

    Private Const C_RIGHTANG As Single = 0.17453294

    Private Const C_MAXSIZE As Single = 2.2


    '-------------------------------------------------------------------------
    ' Variables FOR this difficulty
    '-------------------------------------------------------------------------
    Private m_bonusLifeScore As Integer
    Private m_waveNumber As Integer

    Private m_waveStepInterval As Single = 1

    ''' <summary>
    ''' Scales the gun mesh by 2 in X and Y and leaves Z unchanged; Render applies it before the
    ''' gun's rotation and translation.
    ''' </summary>
    Private m_sizeMatrix As Matrix = Matrix.Scaling(2, 2, 1)

    '-------------------------------------------------------------------------
    ' PLAYER data
    '-------------------------------------------------------------------------
    Private m_barnacleModel As CModel

    ''' <summary>
    ''' Render translates both the gun and the tongue by this position, and entering PlayerKilled
    ''' starts the tongue tip from it.
    ''' </summary>
    Private m_playerPosition As Vector3

    ''' <summary>
    ''' RotationX(0) is the identity matrix, so this term leaves each extra-life icon's world
    ''' transform unchanged.
    ''' </summary>
    Private m_playerModelRotation As Matrix = Matrix.RotationX(0)
    ''' <summary>
    ''' Holds -1 for left, 0 for still and 1 for right; it is zeroed on key release and on every
    ''' Think in which user input is not allowed.
    ''' </summary>
    Private m_playerMoveDirection As Integer

    Private m_playerUpdateTime As Single
    Private m_playerNextFireTime As Single

    Private m_playerIsDeathBarfing As Boolean
    Private m_playerDeathBarfCount As Integer
    Private m_playerNextDeathBarfTime As Single
    ''' <summary>
    ''' GetIdealState decrements this when the PlayerKilled timer runs out and fails the player only
    ''' once it drops below zero, so starting from 3 the player survives three deaths (2, 1, 0) and
    ''' the fourth one gives -1 and PlayerFailed.
    ''' </summary>
    Private m_playerExtraLives As Integer = 3
    ''' <summary>
    ''' Render adds 0.01 to this on every frame, so the icons spin at a rate tied to the frame rate
    ''' rather than to elapsed time.
    ''' </summary>
    Private m_playerExtraLivesAngle As Single
    Private m_playerRotationAngle As Single
    Private m_playerNumGibs As Integer


    '-------------------------------------------------------------------------
    ' TONGUE data
    '-------------------------------------------------------------------------
    Private Enum ETongueStatus
        ''' <summary>
        ''' Retracted is the only status in which Render skips drawing the tongue.
        ''' </summary>
        Retracted = 0
        Extending
        RetractingEmpty
        RetractingWithCitizen
        RetractingWithHeadcrab
    End Enum

    Private m_tongueStatus As ETongueStatus = ETongueStatus.Retracted
    Private m_tongueNextTime As Single

    ''' <summary>
    ''' Render uses this as the tongue's whole world scale before translating it to
    ''' m_playerPosition; its Z factor comes from m_tongueScaleZ.
    ''' </summary>
    Private m_tongueScale As Matrix
    Private m_tongueTipPos As Vector3
    Private m_tongueScaleZ As Single = 1
    Private m_tongueSpeed As Integer


    '-------------------------------------------------------------------------
    ' CRATES 
    '-------------------------------------------------------------------------
    Private m_crates As New List(Of CCrate)


    '-------------------------------------------------------------------------
    ' Headcrabs
    '-------------------------------------------------------------------------
    Private m_invaders(C_NUMROWS - 1, C_NUMCOLS - 1) As CHeadCrab
    Private m_invadersNextStepTime As Single

    Private m_invaderShuffle As Boolean

    Private m_invaderDirection As Integer = 1
    Private m_steppingUp As Boolean
    Private m_invaderStepInterval As Single

    ''' <summary>
    ''' Counts grid slots that have been set to Nothing, and 55 of them means the whole grid is
    ''' gone.
    ''' </summary>
    Private m_invadersDestroyed As Integer

    Private m_invaderSoundPitch As Integer = 3

    Private m_invaderNextCleaverTime As Single
    Private m_invaderNextStepSoundTime As Single

    ''' <summary>
    ''' These hold the row and column of the headcrab held by the tongue, and they are read only
    ''' when entering PlayerKilled with status RetractingWithHeadcrab.
    ''' </summary>
    Private m_invaderOnTongueI As Integer
    Private m_invaderOnTongueJ As Integer

    '-------------------------------------------------------------------------
    ' CITIZEN 
    '-------------------------------------------------------------------------
    Private m_citizen As CCitizen
    Private m_citizenNextTime As Single
    Private m_citizenNextCleaverTime As Single
    Private m_citizenRemoveTime As Single

    Private m_citizenNextSequenceTime As Single
    ''' <summary>
    ''' The steps are listed in order, and None is the idle value that m_citizenSequence starts
    ''' with.
    ''' </summary>
    Private Enum ECitizenSequence

        OpenFirstDoor = 0
        SpawnCitizen
        OpenSecondDoor
        CloseDoors
        None
    End Enum

    Private m_citizenSequence As ECitizenSequence = ECitizenSequence.None

    Private m_citizenStartsAtLeftDoor As Boolean


    '-------------------------------------------------------------------------
    ' PROJECTILES 
    '-------------------------------------------------------------------------
    Private m_projectiles As New List(Of CProjectile)



    '=========================================================================
    ' Constructor
    '=========================================================================
    Friend Sub New(ByVal details As GameDetails)

        m_fullLevelPath = g_InstallDirectory & "\levels\" & details.m_levelName

        m_gameName = EGameNames.SpaceInvaders
        m_allowExplosions = False

        ' The allowed time is reused as the wait after entering Running, PlayerFailed and
        ' PlayerSucceeded.
        m_duration = details.m_allowedTime

    End Sub

    '=========================================================================
    ' Called after the device has been reset.
    '=========================================================================
    Friend Overrides Sub OnResetDevice(ByRef device As Device)

        ' The projection is orthographic and sized to the client area, so one world unit maps to
        ' one pixel. It is stored in m_mainViewProjection because Render reassigns the projection
        ' on every frame.
        m_mainViewProjection = Matrix.OrthoRH(g_BaseForm.ClientRectangle.Width, g_BaseForm.ClientRectangle.Height, 1, 10000)
        device.Transform.Projection = m_mainViewProjection


        g_GUIManager.OnResetDevice(device)

    End Sub

    '=========================================================================
    ' Render
    '=========================================================================
    Friend Overrides Sub Render(ByVal dev As Device)


        ' Clears colour to black and depth to 1, the far end of the depth range, so any drawn
        ' geometry passes the depth test.
        dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black, 1, 0)

        dev.BeginScene()

        dev.Transform.Projection = m_mainViewProjection
        dev.Transform.View = m_ViewMatrix
        dev.Transform.World = Matrix.Identity

        ' Standard alpha blending: the source is weighted by its alpha and the destination by one
        ' minus that alpha.
        dev.RenderState.SourceBlend = Blend.SourceAlpha
        dev.RenderState.DestinationBlend = Blend.InvSourceAlpha

        dev.RenderState.AmbientColor = Color.DarkGray.ToArgb
        dev.RenderState.AlphaBlendEnable = True

        dev.RenderState.Lighting = True

        g_world.Render(dev)

        Dim i, j As Integer

        '----- draw human eyes
        m_playerExtraLivesAngle += 0.01
        ' Every icon shares this rotation, and the translation stacks them 25 units apart from y =
        ' -450, so 3 lives are drawn at -450, -425 and -400 with z = 370.
        Dim rot As Matrix = Matrix.RotationZ(m_playerExtraLivesAngle)
        For i = 0 To m_playerExtraLives - 1
            dev.Transform.World = Matrix.Scaling(1, 1, 0.5) * m_playerModelRotation * rot * Matrix.Translation(New Vector3(0, -450 + i * 25, 370))
            ' This is the same texture and mesh subset as the gun below, so each icon is a small
            ' copy of the gun.
            dev.SetTexture(0, m_barnacleModel.m_Textures(2))
            m_barnacleModel.m_Mesh.DrawSubset(2)
        Next

        '----- draw the headcrabs
        Dim material As New Direct3D.Material
        For i = 0 To C_NUMROWS - 1
            ' Rows 0 and 1 are blue, rows 2 and 3 are crimson and row 4 is yellow-green; the
            ' material is set once per row before that row's headcrabs render.
            If i = 0 Or i = 1 Then
                material.Ambient = Color.MediumBlue
                material.Diffuse = Color.MediumBlue
            ElseIf i = 2 Or i = 3 Then
                material.Ambient = Color.Crimson
                material.Diffuse = Color.Crimson
            Else
                material.Ambient = Color.YellowGreen
                material.Diffuse = Color.YellowGreen
            End If

            dev.Material = material

            For j = 0 To C_NUMCOLS - 1
                ' A Nothing slot is a headcrab already removed from the grid.
                If Not m_invaders(i, j) Is Nothing Then
                    m_invaders(i, j).Render(dev)
                End If
            Next
        Next

        ' The material is put back to white so the crates, gun and tongue drawn next are not
        ' tinted by the last row's colour.
        material.Ambient = Color.White
        material.Diffuse = Color.White
        dev.Material = material


        '----- draw the crates
        Dim crate As CCrate
        For Each crate In m_crates
            crate.Render(dev)
        Next

        '----- draw the HUMAN GUN!!!
        dev.Transform.World = m_sizeMatrix * Matrix.RotationZ(m_playerRotationAngle) * Matrix.Translation(m_playerPosition)
        dev.SetTexture(0, m_barnacleModel.m_Textures(2))
        m_barnacleModel.m_Mesh.DrawSubset(2)

        '----- draw the HUMAN TONGUE!
        If Not m_tongueStatus = ETongueStatus.Retracted Then
            ' The tongue gets only its scale and the player translation, with no rotation.
            dev.Transform.World = m_tongueScale * Matrix.Translation(m_playerPosition)
            dev.SetTexture(0, m_barnacleModel.m_Textures(0))
            m_barnacleModel.m_Mesh.DrawSubset(0)
        End If

        '----- draw all the projectiles
        Dim projectile As CProjectile
        For Each projectile In m_projectiles
            projectile.Render(dev)
        Next

        '----- the citizen
        If Not m_citizen Is Nothing Then
            m_citizen.Render(dev)
        End If

        '----- objects and gui
        g_ObjectManager.RenderObjects(dev)

        ' Lighting is turned off before the GUI draws so its elements keep their own colours.
        dev.RenderState.Lighting = False

        g_GUIManager.Render(dev)


    End Sub

    '=========================================================================
    ' Think
    '=========================================================================
    Protected Overrides Sub Think()


        '-------------------------------------------------------------------------
        ' decide what my next state should be.
        ' im allowed to skip states, but im not allowed to go backwards.
        '-------------------------------------------------------------------------
        GetIdealState()
        ' Entry actions run only on the call in which the ideal state differs from the current
        ' one.
        If m_levelState <> m_idealLevelState Then
            'do anything I need to up entering this state
            Select Case m_idealLevelState
                Case ELevelState.GetReady
                    ' The arrays are filled before the dialog starts, and the event time gives
                    ' GetReady one second before GetIdealState moves on to Running.
                    FillArrays()
                    DialogGetReady()
                    m_eventTime = g_elapsedTime + 1

                Case ELevelState.Running
                    m_eventTime = m_duration + g_elapsedTime

                Case ELevelState.PlayerKilled
                    DialogKilled()

                    m_playerIsDeathBarfing = True

                    ' The displayed score jumps straight to the target score.
                    m_currentScore = m_targetScore
                    g_GUIManager.item(EControlName.Score) = m_currentScore

                    ' prepare the tongue
                    m_tongueTipPos = m_playerPosition
                    ' The tongue tip keeps the player's X and Y at depth 280. The Z scale
                    ' (C_BARNACLEZ - 280) / C_TONGUELENGTH stretches the tongue mesh to span from
                    ' the barnacle depth to that tip.
                    m_tongueTipPos.Z = 280
                    m_tongueScaleZ = (C_BARNACLEZ - m_tongueTipPos.Z) / C_TONGUELENGTH
                    m_tongueScale = Matrix.Scaling(2, 2, m_tongueScaleZ)

                    ' the tongue whips out quickly and will also whip back quickly
                    m_tongueSpeed = 35

                    '----- if we had a citizen on the tongue, his body goes flying off!
                    If Not m_citizen Is Nothing AndAlso m_tongueStatus = ETongueStatus.RetractingWithCitizen Then
                        With m_citizen
                            .m_affectedByGravity = True
                            ' Rnd values lie between 0 and 1, so the spin axis is a random
                            ' direction with no negative component. The speed is Random(75, 250) /
                            ' 100; for example, 150 gives 1.5.
                            .m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd, Rnd))
                            .m_rotationSpeed = Random(75, 250) / 100
                            .m_spaceFriction = False
                        End With

                    End If

                    '----- a headcrab on the tongue dies with the barnacle and leaves the grid
                    If m_tongueStatus = ETongueStatus.RetractingWithHeadcrab Then
                        ' The slot is cleared after Destroyed so Render skips it and
                        ' m_invadersDestroyed counts it exactly once.
                        m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ).Destroyed(g_player, EDamageType.DAMAGE_COLLISION)
                        m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ) = Nothing
                        m_invadersDestroyed += 1
                        If m_invadersDestroyed = C_NUMROWS * C_NUMCOLS Then m_interrupt = ELevelInterrupt.PlayerSucceeded
                    End If

                    ' start the tongue whip, once the citizen and headcrab tests above have seen the old status
                    m_tongueStatus = ETongueStatus.Extending

                    ' The death sequence lasts 5 seconds, and then GetIdealState uses up a life.
                    m_eventTime = g_elapsedTime + 5


                Case ELevelState.PlayerFailed
                    g_SoundManager.StopMP3()

                    DialogFailed()

                    ' GAME OVER appears in giant letters, floats away
                    g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", 1, 3))

                    m_eventTime = m_duration + g_elapsedTime

                Case ELevelState.PlayerSucceeded
                    ' set your score to the target
                    m_currentScore = m_targetScore
                    g_GUIManager.item(EControlName.Score) = m_currentScore

                    ' A WINNER IS YOU!!! appears in giant letters, floats away
                    g_ObjectManager.AddObject(New CGiantMessage("A WINNER IS YOU!", 1, 2))

                    m_eventTime = m_duration + g_elapsedTime

                Case ELevelState.LevelDone
                    ' The message box is modal, so Think blocks until the player answers it.
                    If MessageBox.Show("Play again?", "Crates and Barrels", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If

                    ' enter the state
                    m_levelState = ELevelState.LevelDone
                    Exit Sub

            End Select

            'set the new state!
            m_levelState = m_idealLevelState
        End If

        '-------------------------------------------------------------------------
        ' If user input not allowed, make sure crate is not kicking, and make
        ' sure that the player wont fire
        '-------------------------------------------------------------------------
        If Not UserInputAllowed Then
            ' With input blocked, any fire or move request left from before the block is cancelled
            ' on every Think.
            m_requestFireWeaponPrimary = False
            m_requestFireWeaponSecondary = False
            m_playerMoveDirection = 0
        End If

        '-------------------------------------------------------------------------
        ' reset the interrupt, we should have used it if we needed it
        '-------------------------------------------------------------------------
        m_interrupt = ELevelInterrupt.None

    End Sub


    '=========================================================================
    ' DialogGetReady
    '=========================================================================
    Private Sub DialogGetReady()

        Dim dialog As New CScriptedDialog

        dialog.m_scripts.Add(New CScriptedDialog.Script(g_elapsedTime + 0.2, "snd_whack_intro1", 10))

        g_ObjectManager.AddObject(dialog)

        g_SoundManager.PlayMP3("snd_invaders_theme" & Random(1, 3), False)

    End Sub

    '=========================================================================
    ' DialogFailed
    '=========================================================================
    Private Sub DialogFailed()
        Dim dialog As New CScriptedDialog

        dialog.m_scripts.Add(New CScriptedDialog.Script(g_elapsedTime + 0.1, "snd_game_over", 10))

        g_ObjectManager.AddObject(dialog)

        g_SoundManager.PlayStaticSound("snd_vox_gameover", 10, False, 0)

    End Sub

    '=========================================================================
    ' DialogKilled
    '=========================================================================
    Private Sub DialogKilled()
        g_SoundManager.PlayStaticSound("snd_invaders_playerdie", 10, False, 0)

    End Sub

    '=========================================================================
    ' Set the ideal state.
    '=========================================================================
    Protected Overrides Sub GetIdealState()

        ' The value is negative or zero once the current state's timer has run out.
        Dim timeLeft As Single = m_eventTime - g_elapsedTime

        '-------------------------------------------------------------------------
        ' If ITS TIME to move to a new state, do it now!
        '-------------------------------------------------------------------------
        m_idealLevelState = m_levelState
        ' By default the state stays the same. Running has no timed case here, so it is left only
        ' through an interrupt.
        Select Case m_levelState
            Case ELevelState.GetReady
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.Running
                End If

            Case ELevelState.PlayerFailed
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.LevelDone
                End If

            Case ELevelState.PlayerSucceeded
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.GetReady
                End If

            Case ELevelState.PlayerKilled
                If timeLeft <= 0 Then
                    ' The life is used up here, in GetIdealState, rather than in Think's entry
                    ' actions.
                    m_playerExtraLives -= 1
                    If m_playerExtraLives < 0 Then
                        m_idealLevelState = ELevelState.PlayerFailed
                    Else
                        m_idealLevelState = ELevelState.Running
                        ' The tongue is reset only when play resumes, so it keeps its death whip
                        ' status through PlayerKilled.
                        m_tongueStatus = ETongueStatus.Retracted
                    End If

                End If

        End Select

        '-------------------------------------------------------------------------
        ' now see if we must go to a different state.
        '-------------------------------------------------------------------------
        Select Case m_interrupt
            ' An interrupt overrides the timed choice above, though a life already taken in the
            ' PlayerKilled case stays taken.
            Case ELevelInterrupt.StartGame
                m_idealLevelState = ELevelState.GetReady

            Case ELevelInterrupt.PlayerSucceeded
                m_idealLevelState = ELevelState.PlayerSucceeded

            Case ELevelInterrupt.PlayerFailed
                m_idealLevelState = ELevelState.PlayerFailed

            Case ELevelInterrupt.PlayerKilled
                m_idealLevelState = ELevelState.PlayerKilled

        End Select

    End Sub


    '=========================================================================
    ' OnKeyDown
    '=========================================================================
    Friend Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

        Select Case e.KeyCode

            Case Keys.Left, Keys.A  ' A = Left
                If UserInputAllowed Then m_playerMoveDirection = -1

            Case Keys.Right, Keys.D ' D = Right
                If UserInputAllowed Then m_playerMoveDirection = 1

            Case Keys.F
                If UserInputAllowed Then m_requestFireWeaponPrimary = True

            Case Keys.Q
                ' Q raises PlayerSucceeded even while user input is not allowed.
                m_interrupt = ELevelInterrupt.PlayerSucceeded

        End Select

    End Sub

    '=========================================================================
    ' OnKeyUp
    '=========================================================================
    Friend Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)

        Select Case e.KeyCode

            ' Releasing either direction key stops movement, even if the opposite key is still
            ' held.
            Case Keys.Left, Keys.A, Keys.Right, Keys.D

                m_playerMoveDirection = 0

            Case Keys.F

                m_requestFireWeaponPrimary = False

        End Select

    End Sub

    ''' <summary>
    ''' Primary and secondary fire never both start: each button sets its flag only if the other
    ''' flag is clear.
    ''' </summary>
    Friend Overrides Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If UserInputAllowed Then
            Select Case e.Button
                Case MouseButtons.Left
                    If Not m_requestFireWeaponSecondary Then m_requestFireWeaponPrimary = True

                Case MouseButtons.Right
                    If Not m_requestFireWeaponPrimary Then m_requestFireWeaponSecondary = True

            End Select
        End If
    End Sub

    Friend Overrides Sub MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A release clears its flag whether or not input is allowed, so a held shot cannot stay
        ' stuck on.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_requestFireWeaponPrimary = False
        End If


        If e.Button = Windows.Forms.MouseButtons.Right Then
            m_requestFireWeaponSecondary = False
        End If

    End Sub

End Class
