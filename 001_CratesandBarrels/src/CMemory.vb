' A timed memory game. Startup loads the level, puts an orthographic camera on +X, deals pairs of
' hidden objects into a 4x4 or 6x6 grid and covers each one with a rotating door. MouseDown opens
' up to two closed doors under the cursor. Once both are fully open, OnFrameUpdate judges the
' pair: on a match it destroys both objects and doors, on a miss it closes them, and either way it
' sets a mood on the player. m_firstDoor and m_secondDoor carry the pending pair from MouseDown to
' OnFrameUpdate. Think and GetIdealState run the level states from get-ready through the warnings
' to win or fail and the final summary, driven by m_eventTime and m_interrupt.
Option Strict On
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Friend Class CMemory
    Inherits CBaseGame

    Private m_gameSize As EOrthoGameSize
    ''' <summary>
    ''' The type code for each [row, col] cell, filled in Startup; each code used sits in exactly
    ''' two cells.
    ''' </summary>
    Private m_cellTypeCodes(,) As Integer
    ''' <summary>
    ''' The first door opened in the pending pair; Nothing while no door is open.
    ''' </summary>
    Private m_firstDoor As CPropDoorRotating
    ''' <summary>
    ''' Set only after m_firstDoor; while it is not Nothing, MouseDown ignores clicks until the pair
    ''' is judged.
    ''' </summary>
    Private m_secondDoor As CPropDoorRotating
    ''' <summary>
    ''' Matched pairs so far; GetIdealState declares a win when this reaches m_numPairs.
    ''' </summary>
    Private m_found As Integer
    Private m_numPairs As Integer
    ''' <summary>
    ''' Multiplies the orthographic view size so the large board fits; OnResetDevice sets 1.25 for
    ''' the 6x6 board.
    ''' </summary>
    Private m_viewScale As Single = 1.0F
    Private m_totalChoices As Integer
    Private m_wrongChoices As Integer
    Private m_wrongInARow As Integer
    Private m_rightInARow As Integer
    ''' <summary>
    ''' g_elapsedTime when the level enters Running; m_endTime minus this is the elapsed time shown
    ''' in the summary.
    ''' </summary>
    Private m_startTime As Single
    Private m_endTime As Single

    ''' <summary>
    ''' Handle of the looping theme, used to stop it on a win or a failure.
    ''' </summary>
    Private m_themeMusicTrack As Integer

    ''' <summary>
    ''' Kinds of hidden object, one per type code (see NewHiddenObject). The 6x6 board uses all of
    ''' them; the 4x4 board draws eight at random.
    ''' </summary>
    Private Const C_NUMKINDS As Integer = 18
    ''' <summary>
    ''' World units between neighbouring doors, both across and down.
    ''' </summary>
    Private Const C_DOORGAP As Single = 16.0F
    ''' <summary>
    ''' Hidden objects sit this far behind the plane of the doors, away from the camera.
    ''' </summary>
    Private Const C_OBJECTDEPTH As Single = 128.0F

    Friend Sub New(ByVal details As GameDetails)
        m_fullLevelPath = MFCore.Globals.g_InstallDirectory & "\levels\" & details.m_levelName
        m_gameName = EGameNames.Memory
        ' An options value of 1 selects the 6x6 board; any other value selects 4x4.
        If details.m_options = 1 Then
            m_gameSize = EOrthoGameSize.Large
        Else
            m_gameSize = EOrthoGameSize.Small
        End If
        m_allowExplosions = False
        m_duration = details.m_allowedTime

    End Sub

    ''' <summary>
    ''' Deals each chosen type code to two cells at random (m_cellTypeCodes) and puts a closed door in
    ''' front of the object in every cell. The board lies in the Y-Z plane, seen from +X.
    ''' </summary>
    Friend Overrides Function Startup(ByRef sError As String) As Boolean

        g_world = New CWorld()
        If g_world.LoadMap(m_fullLevelPath, sError) = False Then Return False

        ' The camera looks along -X with +Z up, so +Y runs to the right of the screen.
        m_cameraPosition = New Vector3(1000, 0, 0)
        m_ViewMatrix = Matrix.LookAtRH(m_cameraPosition, New Vector3(0, 0, 0), New Vector3(0, 0, 1))
        ' OnResetDevice builds m_mainViewProjection, which BuildCameraFrustum needs, so it must
        ' run first.
        OnResetDevice(g_Device)
        BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

        Dim size As Integer = 4
        If m_gameSize = EOrthoGameSize.Large Then size = 6
        ' 4x4 gives 8 pairs and 6x6 gives 18, which equals C_NUMKINDS, so the large board uses
        ' every kind.
        m_numPairs = size * size \ 2

        ' Draw m_numPairs kinds without repeats, put each in the deck twice, then deal the deck to
        ' the cells in random order.
        Dim kinds As New List(Of Integer)
        For k As Integer = 0 To C_NUMKINDS - 1
            kinds.Add(k)
        Next
        Dim deck As New List(Of Integer)
        For i As Integer = 1 To m_numPairs
            Dim pick As Integer = Random(0, kinds.Count - 1)
            deck.Add(kinds(pick))
            deck.Add(kinds(pick))
            ' Removing the picked kind stops it from being used for two pairs; this needs
            ' C_NUMKINDS to be at least m_numPairs.
            kinds.RemoveAt(pick)
        Next
        ReDim m_cellTypeCodes(size - 1, size - 1)
        For row As Integer = 0 To size - 1
            For col As Integer = 0 To size - 1
                ' Each deal removes its card, and the deck holds 2 * m_numPairs = size * size
                ' cards, so it runs out exactly at the last cell.
                Dim pick As Integer = Random(0, deck.Count - 1)
                m_cellTypeCodes(row, col) = deck(pick)
                deck.RemoveAt(pick)
            Next
        Next

        For row As Integer = 0 To size - 1
            For col As Integer = 0 To size - 1
                Dim door As New CPropDoorRotating(g_config.GetModelPath("mdl_door"))
                ' A failed model load marks the door for removal, so Startup stops with an error
                ' message.
                If door.m_BRemoveMe Then
                    sError = "Memory: unable to load the door model (mdl_door)"
                    Return False
                End If
                door.Spawn()
                ' The door swings a quarter turn toward the camera about its left edge.
                door.SwingAngle = -90
                door.SwingSpeed = 180
                ' The swing pivot sits at the door's minimum Y edge, the left edge as seen from
                ' the camera.
                door.m_swingOffset = New Vector3(0, door.m_bbMin.Y, 0)

                ' Cells are one door plus a gap apart, and the board is centred on the origin.
                Dim cell As New Vector3(0, _
                    CSng((col - (size - 1) / 2) * (door.m_bbMax.Y - door.m_bbMin.Y + C_DOORGAP)), _
                    CSng(((size - 1) / 2 - row) * (door.m_bbMax.Z - door.m_bbMin.Z + C_DOORGAP)))
                ' Subtracting the bounding-box centre centres each door on its cell point,
                ' wherever the model's origin lies.
                door.m_Position = cell - New Vector3(0, (door.m_bbMin.Y + door.m_bbMax.Y) / 2, (door.m_bbMin.Z + door.m_bbMax.Z) / 2)

                Dim obj As CInteractingObject = NewHiddenObject(m_cellTypeCodes(row, col))
                ' OnFrameUpdate compares this stored code to decide whether two opened doors
                ' match.
                obj.m_typeCode = m_cellTypeCodes(row, col)
                obj.m_Position = cell - New Vector3(C_OBJECTDEPTH, 0, 0)
                door.m_hiddenObject = obj

                g_ObjectManager.AddObject(obj)
                g_ObjectManager.AddObject(door)
            Next
        Next

        ' The gallery voices the player's pairs and misses.
        g_ObjectManager.AddObject(New CPeanutGallery(False))

        Return True
    End Function

    ''' <summary>
    ''' One object per type code, told apart by class and by type within the class.
    ''' </summary>
    Private Function NewHiddenObject(ByVal typeCode As Integer) As CInteractingObject
        Select Case typeCode
            Case 0 : Return New CCrate(CCrate.ECrateType.basic)
            Case 1 : Return New CCrate(CCrate.ECrateType.damaged)
            Case 2 : Return New CCrate(CCrate.ECrateType.damagedMax)
            Case 3 : Return New CCrate(CCrate.ECrateType.large)
            Case 4 : Return New CBarrel(CBarrel.EBarrelType.Plain)
            Case 5 : Return New CBarrel(CBarrel.EBarrelType.Explosive)
            Case 6 : Return New CBarrel(CBarrel.EBarrelType.Blue)
            Case 7 : Return New CWatermelon()
            Case 8 : Return New CItemCrate()
            Case 9 : Return New CHealthKit()
            Case 10 : Return New CHeadCrab(CHeadCrab.EHeadCrabType.Classic)
            Case 11 : Return New CHeadCrab(CHeadCrab.EHeadCrabType.Fast)
            Case 12 : Return New CHeadCrab(CHeadCrab.EHeadCrabType.Black)
            Case 13 : Return New CPowerUp(EPowerUpType.TimeBonus)
            Case 14 : Return New CPowerUp(EPowerUpType.BigBalls)
            Case 15 : Return New CPowerUp(EPowerUpType.MultipleBalls)
            Case 16 : Return New CPowerUp(EPowerUpType.BigPaddle)
            Case Else : Return New CPowerUp(EPowerUpType.GunsAkimbo)
        End Select
    End Function

    Friend Overrides Sub OnFrameUpdate()
        MyBase.OnFrameUpdate()
        Think()

        ' Judging waits until both doors report Open, so the player sees both objects before they
        ' are removed or covered again.
        If m_firstDoor IsNot Nothing AndAlso m_secondDoor IsNot Nothing AndAlso m_firstDoor.DoorState = EDoorState.Open AndAlso m_secondDoor.DoorState = EDoorState.Open Then
            m_totalChoices += 1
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
                ' True only for an even streak (e.g. 2/2 = 1 equals CType(1) = 1, while 3/2 = 1.5
                ' rounds to 2), so every second match in a row sets VeryGood over any Good set
                ' just before.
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
                ' Misses escalate: Bad on the third in a row, VeryBad on the fifth, then VeryBad
                ' when Random(1, 3) gives 1 from the seventh on; the fourth and sixth set nothing.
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
            m_viewScale = 1.25F
        End If


        ' The view volume is the window size times m_viewScale; e.g. an 800-pixel-wide window at
        ' 1.25 shows 1000 world units across.
        m_mainViewProjection = Matrix.OrthoRH(g_BaseForm.ClientRectangle.Width * m_viewScale, g_BaseForm.ClientRectangle.Height * m_viewScale, 1.0F, 10000.0F) 'Switch to an orthographic transform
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
        ' Lighting is turned off before the GUI is drawn over the scene.
        dev.RenderState.Lighting = False
        g_GUIManager.Render(dev)

    End Sub

    Protected Overrides Sub Think()

        ' GetIdealState chooses the target state; the actions below run only on the frame the
        ' state changes.
        GetIdealState()

        If m_levelState <> m_idealLevelState Then
            Select Case m_idealLevelState
                Case ELevelState.GetReady


                    ' During the one-second get-ready the timer shows the full duration.
                    g_GUIManager(EControlName.Timer) = m_duration
                    m_eventTime = g_elapsedTime + 1

                Case ELevelState.Running

                    ' m_eventTime becomes the deadline, and the running states count down toward
                    ' it.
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
                    ' The result shows for 11 seconds before GetIdealState moves to LevelDone.
                    m_eventTime = g_elapsedTime + 11

                Case ELevelState.PlayerSucceeded
                    g_SoundManager.StopSound(m_themeMusicTrack)
                    g_SoundManager.PlayStaticSound("snd_react_player_win16")
                    m_endTime = g_elapsedTime
                    g_ObjectManager.AddObject(New CGiantMessage("A WINNER IS YOU!", 1, 2))
                    m_eventTime = g_elapsedTime + 11
                Case ELevelState.LevelDone
                    Dim msg As String = "Elapsed time: " & CStr(m_endTime - m_startTime) & vbCrLf
                    msg &= "Number of total choices: " & CStr(m_totalChoices) & vbCrLf
                    msg &= "Number of wrong choices: " & CStr(m_wrongChoices) & vbCrLf & vbCrLf
                    msg &= "Play again?"

                    If MessageBox.Show(msg, "Crates and Barrels", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        g_BaseForm.m_idealGameState = EGameState.InLevelLoad
                    Else
                        g_BaseForm.m_idealGameState = EGameState.InLobby
                    End If
                    ' The state is set here because the Return skips the assignment below.
                    m_levelState = ELevelState.LevelDone
                    Return

            End Select

            m_levelState = m_idealLevelState

        End If

        

        ' Each interrupt is consumed by a single Think call.
        m_interrupt = ELevelInterrupt.None

    End Sub

    Protected Overrides Sub GetIdealState()

        Dim timeLeft As Single = m_eventTime - g_elapsedTime

        m_idealLevelState = m_levelState 'this will keep state from changing unless an interrupt is handled below

        Select Case m_levelState

            Case ELevelState.GetReady
                If timeLeft <= 0 Then
                    m_idealLevelState = ELevelState.Running
                End If

            Case ELevelState.Running

                ' CType rounds to the nearest integer, so 12.6 seconds left shows as 13.
                g_GUIManager(EControlName.Timer) = CType(timeLeft, Integer)

                ' Each state checks only its own threshold, so the countdown passes Running,
                ' FirstWarning (20 s) and SecondWarning (10 s) in that order, one step per frame.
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

        ' Interrupts override the time-based choice above.
        Select Case m_interrupt
            Case ELevelInterrupt.StartGame
                m_idealLevelState = ELevelState.GetReady
            Case ELevelInterrupt.PlayerSucceeded
                m_idealLevelState = ELevelState.PlayerSucceeded
            Case ELevelInterrupt.PlayerFailed
                m_idealLevelState = ELevelState.PlayerFailed
        End Select

        ' A full board overrides both the time-based choice and any interrupt; m_found is reset so
        ' the win is signalled only once.
        If m_found = m_numPairs Then
            m_idealLevelState = ELevelState.PlayerSucceeded
            m_found = 0
        End If

    End Sub

    ''' <summary>
    ''' A left click on a closed door opens it as the first or second door of a pair. The pick ray
    ''' comes from the orthographic view, whose size m_viewScale sets. Clicks are ignored
    ''' while a pair waits to be judged.
    ''' </summary>
    Friend Overrides Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not UserInputAllowed Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub
        If m_secondDoor IsNot Nothing Then Exit Sub

        ' The cursor is unprojected at depth 0 and depth 1 to form a world-space pick ray.
        GetWorldCoordinates(m_pickRayStart, e.X, e.Y, 0.0F)
        GetWorldCoordinates(m_pickRayEnd, e.X, e.Y, 1.0F)
        Dim direction As Vector3 = Vector3.Normalize(m_pickRayEnd - m_pickRayStart)

        For Each index As Integer In g_ObjectManager.GetObjectsByType(GetType(CPropDoorRotating))
            Dim door As CPropDoorRotating = CType(g_ObjectManager.GetObject(index), CPropDoorRotating)
            ' Only closed doors that are not being removed count; the test uses the door's bounds
            ' offset by its position, and the first hit in manager order wins.
            If door.DoorState = EDoorState.Closed AndAlso Not door.m_BRemoveMe AndAlso _
                    Geometry.BoxBoundProbe(door.m_bbMin + door.m_Position, door.m_bbMax + door.m_Position, m_pickRayStart, direction) Then
                door.SetDoorState(EDoorState.Open)
                If m_firstDoor Is Nothing Then
                    m_firstDoor = door
                Else
                    m_secondDoor = door
                End If
                Exit Sub
            End If
        Next
    End Sub

    Private Sub DialogGetReady()
        Dim d As CScriptedDialog = New CScriptedDialog()
        Dim t As Single = g_elapsedTime
        ' Voice lines are timed from now, at 1 and 3 seconds.
        d.m_scripts.Add(New CScriptedDialog.Script(t + 1, "snd_memory_start1"))
        d.m_scripts.Add(New CScriptedDialog.Script(t + 3, "snd_memory_start2"))
        g_ObjectManager.AddObject(d)
    End Sub

    Private Sub DialogFailed()
        Dim d As CScriptedDialog = New CScriptedDialog()
        Dim t As Single = g_elapsedTime
        d.m_scripts.Add(New CScriptedDialog.Script(t + 0.1F, "snd_game_over"))
        d.m_scripts.Add(New CScriptedDialog.Script(t + 1, "snd_memory_fail1"))
        g_ObjectManager.AddObject(d)
        g_SoundManager.PlayStaticSound("snd_vox_gameover")

    End Sub

End Class
