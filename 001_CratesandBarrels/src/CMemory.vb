Option Strict On
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' Memory minigame. Doors are opened in pairs to match hidden objects. Think and GetIdealState run
''' the sequence GetReady, Running, FirstWarning, SecondWarning, then PlayerFailed or
''' PlayerSucceeded, then LevelDone.
''' </summary>
Friend Class CMemory
    Inherits CBaseGame

    Private m_gameSize As EOrthoGameSize
    Private m_locations(,) As Integer
    Private m_firstDoor As CPropDoorRotating
    Private m_secondDoor As CPropDoorRotating
    Private m_found As Integer
    Private m_numPairs As Integer
    Private m_mouseClickScale As Single = 1.0F
    Private m_totalChoices As Integer
    Private m_wrongChoices As Integer
    Private m_wrongInARow As Integer
    Private m_rightInARow As Integer
    Private m_startTime As Single
    Private m_endTime As Single

    Private m_themeMusicTrack As Integer

    Friend Sub New(ByVal details As GameDetails)
        m_fullLevelPath = MFCore.Globals.g_InstallDirectory & "\levels\" & details.m_levelName
        m_gameName = EGameNames.Memory
        ' Option 1 selects the large board. Any other value gives the small one.
        If details.m_options = 1 Then
            m_gameSize = EOrthoGameSize.Large
        Else
            m_gameSize = EOrthoGameSize.Small
        End If
        m_allowExplosions = False
        m_duration = details.m_allowedTime

    End Sub

    Friend Overrides Sub OnFrameUpdate()
        MyBase.OnFrameUpdate()
        Think()

        ' A pair is judged only once both doors are fully Open, so both hidden objects are visible
        ' before the doors close or vanish.
        If m_firstDoor IsNot Nothing AndAlso m_secondDoor IsNot Nothing AndAlso m_firstDoor.DoorState = EDoorState.Open AndAlso m_secondDoor.DoorState = EDoorState.Open Then
            m_totalChoices += 1
            ' Matching compares m_typeCode. On a match, both doors and their objects are removed
            ' and the references cleared, so the next click starts a new pair.
            If m_firstDoor.m_hiddenObject.m_typeCode = m_secondDoor.m_hiddenObject.m_typeCode Then
                m_firstDoor.m_BRemoveMe = True
                m_firstDoor.m_hiddenObject.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                m_firstDoor = Nothing
                m_secondDoor.m_BRemoveMe = True
                m_secondDoor.m_hiddenObject.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                m_secondDoor = Nothing

                m_found += 1
                m_wrongInARow = 0
                m_rightInARow += 1
                If Random(1, 4) = 1 Then g_player.m_recentAction = EPlayerRecentAction.Good
                ' True when m_rightInARow is even. For 4, 4/2 = 2 equals CType(2) = 2. For 3, 1.5
                ' rounds to 2 and does not match. VeryGood overrides any Good set just above.
                If m_rightInARow / 2 = CType(m_rightInARow / 2, Integer) Then
                    g_player.m_recentAction = EPlayerRecentAction.VeryGood

                End If

            Else
                m_firstDoor.SetDoorState(EDoorState.Closed)
                m_firstDoor = Nothing
                m_secondDoor.SetDoorState(EDoorState.Closed)
                m_secondDoor = Nothing

                g_SoundManager.PlayStaticSound("snd_memory_no")
                m_wrongChoices += 1
                m_wrongInARow += 1
                m_rightInARow = 0
                ' Reactions escalate: the third miss in a row gives Bad and the fifth VeryBad.
                ' From the seventh on, VeryBad comes at random. The fourth and sixth give none.
                If m_wrongInARow = 3 Then
                    g_player.m_recentAction = EPlayerRecentAction.Bad
                ElseIf m_wrongInARow = 5 Then
                    g_player.m_recentAction = EPlayerRecentAction.VeryBad
                ElseIf m_wrongInARow >= 7 AndAlso Random(1, 3) = 1 Then
                    g_player.m_recentAction = EPlayerRecentAction.VeryBad
                End If

            End If
        End If

      

        g_GUIManager.OnFrameUpdate()

    End Sub

    Friend Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)


        If Me.m_gameSize = EOrthoGameSize.Large Then
            ' The large board widens the orthographic view by 25%. An 800x600 window gives a
            ' 1000x750 view.
            m_mouseClickScale = 1.25F
        End If


        m_mainViewProjection = Matrix.OrthoRH(g_BaseForm.ClientRectangle.Width * m_mouseClickScale, g_BaseForm.ClientRectangle.Height * m_mouseClickScale, 1.0F, 10000.0F) 'Switch to an orthographic transform
        device.Transform.Projection = m_mainViewProjection

        g_GUIManager.OnResetDevice(device)
    End Sub

    Friend Overrides Sub Render(ByVal dev As Microsoft.DirectX.Direct3D.Device)


        dev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, System.Drawing.Color.Black, 1.0F, 0)
        dev.BeginScene()
        dev.Transform.Projection = m_mainViewProjection
        dev.Transform.View = m_ViewMatrix
        dev.Transform.World = Matrix.Identity
        dev.RenderState.SourceBlend = Microsoft.DirectX.Direct3D.Blend.SourceAlpha
        dev.RenderState.DestinationBlend = Microsoft.DirectX.Direct3D.Blend.InvSourceAlpha
        dev.RenderState.AmbientColor = System.Drawing.Color.DarkGray.ToArgb
        dev.RenderState.AlphaBlendEnable = True
        dev.RenderState.Lighting = True

        g_world.Render(dev)

        dev.RenderState.AlphaBlendEnable = True
        dev.RenderState.Lighting = True
        g_ObjectManager.RenderObjects(dev)
        dev.RenderState.Lighting = False
        g_GUIManager.Render(dev)

    End Sub

    ''' <summary>
    ''' Work for a state is done once, on the frame the ideal state first differs from the current
    ''' one.
    ''' </summary>
    Protected Overrides Sub Think()

        GetIdealState()

        If m_levelState <> m_idealLevelState Then
            Select Case m_idealLevelState
                Case ELevelState.GetReady


                    ' During the one-second GetReady pause the timer shows the full duration.
                    g_GUIManager(EControlName.Timer) = m_duration
                    m_eventTime = g_elapsedTime + 1

                Case ELevelState.Running

                    ' m_eventTime now becomes the game deadline, m_duration seconds from now.
                    m_eventTime = m_duration + g_elapsedTime
                    DialogGetReady()
                    m_startTime = g_elapsedTime
                    m_themeMusicTrack = g_SoundManager.PlayStaticSoundWAV("\music\memory_theme.wav", 8, True)

                Case ELevelState.FirstWarning
                    g_SoundManager.PlayStaticSound("snd_vox_twentyseconds")

                Case ELevelState.SecondWarning
                    g_SoundManager.PlayStaticSound("snd_vox_tenseconds")

                Case ELevelState.PlayerFailed
                    g_SoundManager.StopSound(m_themeMusicTrack)
                    DialogFailed()
                    m_endTime = g_elapsedTime
                    g_ObjectManager.AddObject(New CGiantMessage("GAME OVER", 1, 3))
                    ' The end message stays for 11 seconds before LevelDone shows the summary. The
                    ' same applies to a win.
                    m_eventTime = g_elapsedTime + 11

                Case ELevelState.PlayerSucceeded

                    g_SoundManager.PlayStaticSound("snd_react_player_win16")
                    m_endTime = g_elapsedTime
                    g_ObjectManager.AddObject(New CGiantMessage("A WINNER IS YOU!", 1, 2))
                    m_eventTime = g_elapsedTime + 11
                Case ELevelState.LevelDone
                    Dim msg As String = "Elapsed time: " & CStr(m_endTime - m_startTime) & vbCrLf
                    msg &= "Number of total choices: " & CStr(m_totalChoices) & vbCrLf
                    msg &= "Number of wrong choices: " & CStr(m_wrongChoices) & vbCrLf & vbCrLf
                    msg &= "Play again?"

                    ' The message box is modal, so frame updates wait until the player answers.
                    If MessageBox.Show(msg, "Crates and Barrels", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If
                    ' LevelDone sets the state itself and returns early, so m_interrupt is not
                    ' cleared on this frame.
                    m_levelState = ELevelState.LevelDone
                    Return

            End Select

            m_levelState = m_idealLevelState

        End If

        

        m_interrupt = ELevelInterrupt.None

    End Sub

    Protected Overrides Sub GetIdealState()

        ' m_eventTime means the start delay, the game deadline or the end-screen delay, depending
        ' on the current state.
        Dim timeLeft As Single = m_eventTime - g_elapsedTime

        m_idealLevelState = m_levelState 'this will keep state from changing unless an interrupt is handled below

        Select Case m_levelState

            Case ELevelState.GetReady
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.Running
                End If

            Case ELevelState.Running

                ' CType rounds rather than truncates, so 19.5 seconds shows as 20.
                g_GUIManager(EControlName.Timer) = CType(timeLeft, Integer)

                If timeLeft <= 20 Then
                    m_idealLevelState = ELevelState.FirstWarning
                End If

            Case ELevelState.FirstWarning


                g_GUIManager(EControlName.Timer) = CType(timeLeft, Integer)

                If timeLeft <= 10 Then
                    m_idealLevelState = ELevelState.SecondWarning
                End If

            Case ELevelState.SecondWarning


                g_GUIManager(EControlName.Timer) = CType(timeLeft, Integer)

                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.PlayerFailed
                End If


            Case ELevelState.PlayerSucceeded, ELevelState.PlayerFailed
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.LevelDone
                End If
        End Select

        ' Interrupts override the timer-driven choice above.
        Select Case m_interrupt
            Case ELevelInterrupt.StartGame
                m_idealLevelState = ELevelState.GetReady
            Case ELevelInterrupt.PlayerSucceeded
                m_idealLevelState = ELevelState.PlayerSucceeded
            Case ELevelInterrupt.PlayerFailed
                m_idealLevelState = ELevelState.PlayerFailed
        End Select

        ' Finding every pair overrides all other transitions. m_found is reset so this fires only
        ' once.
        If m_found = m_numPairs Then
            m_idealLevelState = ELevelState.PlayerSucceeded
            m_found = 0
        End If

    End Sub

    Private Sub DialogGetReady()
        Dim d As CScriptedDialog = New CScriptedDialog()
        Dim t As Single = g_elapsedTime
        ' Start lines play one and three seconds after the run begins.
        d.m_scripts.Add(New CScriptedDialog.Script(t + 1, "snd_memory_start1"))
        d.m_scripts.Add(New CScriptedDialog.Script(t + 3, "snd_memory_start2"))
        g_ObjectManager.AddObject(d)
    End Sub

    Private Sub DialogFailed()
        Dim d As CScriptedDialog = New CScriptedDialog()
        Dim t As Single = g_elapsedTime
        ' Fail lines play at 0.1 and 1 second, after the vox line below, which starts immediately.
        d.m_scripts.Add(New CScriptedDialog.Script(t + 0.1F, "snd_game_over"))
        d.m_scripts.Add(New CScriptedDialog.Script(t + 1, "snd_memory_fail1"))
        g_ObjectManager.AddObject(d)
        g_SoundManager.PlayStaticSound("snd_vox_gameover")

    End Sub

End Class
