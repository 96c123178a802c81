''' <summary>
''' The playing part of Headcrab Invaders. The camera looks along -X with +Z up, so +Y runs to the
''' right. The barnacle hangs at the top (Z 320) and drops its tongue downward; the headcrab grid
''' starts low and steps sideways and up toward it, throwing cleavers upward.
''' </summary>
Partial Friend Class CSpaceInvaders

    ''' <summary>
    ''' The barnacle and the grid stay within this distance of the centre line.
    ''' </summary>
    Private Const C_ARENAHALFWIDTH As Single = 450
    ''' <summary>
    ''' The tongue turns back here; the citizens run along the floor just above it.
    ''' </summary>
    Private Const C_FLOORZ As Single = -352
    Private Const C_CITIZENZ As Single = -316
    Private Const C_CRATEZ As Single = 160
    Private Const C_BARNACLEZ As Single = 320
    ''' <summary>
    ''' Half the size of the box around the barnacle's body that a cleaver must touch.
    ''' </summary>
    Private Const C_BARNACLEHALFSIZE As Single = 32
    ''' <summary>
    ''' The tongue mesh is this long at Z scale 1; Render scales it to reach the tip.
    ''' </summary>
    Private Const C_TONGUELENGTH As Single = 167
    Private Const C_TONGUETIPRADIUS As Single = 8
    Private Const C_TONGUESPEED As Integer = 10
    ''' <summary>
    ''' The barnacle and its tongue move in fixed steps of this many seconds, whatever the frame
    ''' rate.
    ''' </summary>
    Private Const C_STEPTIME As Single = 0.01
    Private Const C_PLAYERSTEP As Single = 5
    Private Const C_SIDESTEP As Single = C_HORIZSPACE / 3
    Private Const C_UPSTEP As Single = C_VERTSPACE / 2
    Private Const C_CLEAVERSPEED As Single = 250
    Private Const C_CLEAVERDAMAGE As Integer = 10
    Private Const C_CITIZENSPEED As Single = 120

    '=========================================================================
    ' Startup
    '=========================================================================
    Friend Overrides Function Startup(ByRef sError As String) As Boolean

        g_world = New CWorld()
        If g_world.LoadMap(m_fullLevelPath, sError) = False Then Return False

        ' Subset 0 of the barnacle is its tongue and subset 2 its body.
        m_barnacleModel = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_barnacle"), ECullBackFaces.CULLBACKFACES, g_Device, sError)
        If m_barnacleModel Is Nothing Then Return False

        m_playerPosition = New Vector3(0, 0, C_BARNACLEZ)
        m_playerNumGibs = 20
        m_bonusLifeScore = CInt(g_config.GetSkillSetting("sk_invaders_bonuslife"))

        ' The gallery voices the bad action of eating a citizen.
        g_ObjectManager.AddObject(New CPeanutGallery(False))

        m_cameraPosition = New Vector3(1000, 0, 0)
        m_ViewMatrix = Matrix.LookAtRH(m_cameraPosition, New Vector3(0, 0, 0), New Vector3(0, 0, 1))
        OnResetDevice(g_Device)
        BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

        Return True
    End Function

    '=========================================================================
    ' FillArrays: the next wave's grid and the crates that shield the barnacle
    '=========================================================================
    Private Sub FillArrays()

        m_waveNumber += 1

        ' Each wave starts half a row higher, up to four waves, and steps faster.
        Dim topZ As Single = -40 + Math.Min(m_waveNumber - 1, 4) * C_UPSTEP
        m_waveStepInterval = Math.Max(1 - 0.1F * (m_waveNumber - 1), 0.4F)

        Dim i, j As Integer
        For i = 0 To C_NUMROWS - 1
            For j = 0 To C_NUMCOLS - 1
                Dim type As CHeadCrab.EHeadCrabType
                If i < 2 Then
                    type = CHeadCrab.EHeadCrabType.Black
                ElseIf i < 4 Then
                    type = CHeadCrab.EHeadCrabType.Classic
                Else
                    type = CHeadCrab.EHeadCrabType.Fast
                End If
                m_invaders(i, j) = New CHeadCrab(type)
                m_invaders(i, j).m_Position = New Vector3(0, (j - (C_NUMCOLS - 1) \ 2) * C_HORIZSPACE, topZ - i * C_VERTSPACE)
                m_invaders(i, j).m_HeadingQuaternion = Quaternion.RotationAxis(New Vector3(1, 0, 0), C_LEFTANG)
            Next
        Next
        m_invadersDestroyed = 0
        m_invaderDirection = 1
        m_steppingUp = False
        m_invaderShuffle = False
        m_invaderSoundPitch = 3
        m_invaderStepInterval = m_waveStepInterval
        m_invadersNextStepTime = g_elapsedTime + 1
        m_invaderNextCleaverTime = g_elapsedTime + 2
        m_invaderNextStepSoundTime = g_elapsedTime

        ' Four shields of two crates side by side.
        m_crates.Clear()
        For Each shieldY As Single In New Single() {-300, -100, 100, 300}
            For Each offset As Single In New Single() {-30, 30}
                Dim crate As New CCrate(CCrate.ECrateType.basic)
                crate.m_Position = New Vector3(0, shieldY + offset, C_CRATEZ)
                m_crates.Add(crate)
            Next
        Next

        m_projectiles.Clear()
        m_tongueStatus = ETongueStatus.Retracted

        m_citizen = Nothing
        If m_citizenSequence <> ECitizenSequence.None Then
            g_ObjectManager.FireInputs("door_left", "Close", "")
            g_ObjectManager.FireInputs("door_right", "Close", "")
            m_citizenSequence = ECitizenSequence.None
        End If
        m_citizenNextTime = g_elapsedTime + Random(10, 20)

    End Sub

    '=========================================================================
    ' OnFrameUpdate
    '=========================================================================
    Friend Overrides Sub OnFrameUpdate()

        MyBase.OnFrameUpdate()

        ' Think runs first and clears m_interrupt, so an interrupt raised below is acted on at
        ' the next frame's Think.
        Think()

        UpdatePlayer()
        UpdateTongue()

        If UserInputAllowed Then
            If g_elapsedTime >= m_invadersNextStepTime Then
                StepInvaders()
                ' From m_waveStepInterval + 0.05 s with the full grid down to 0.05 s for the last
                ' headcrab.
                Dim total As Integer = C_NUMROWS * C_NUMCOLS
                m_invaderStepInterval = 0.05F + m_waveStepInterval * (total - m_invadersDestroyed - 1) / (total - 1)
                m_invadersNextStepTime = g_elapsedTime + m_invaderStepInterval
            End If
            If g_elapsedTime >= m_invaderNextCleaverTime Then
                InvaderThrowsCleaver()
                m_invaderNextCleaverTime = g_elapsedTime + Random(5, 20) / 10
            End If
        End If

        UpdateCitizen()
        UpdateProjectiles()

        '----- a bonus life every m_bonusLifeScore points
        If m_targetScore >= m_bonusLifeScore Then
            m_bonusLifeScore += CInt(g_config.GetSkillSetting("sk_invaders_bonuslife"))
            m_playerExtraLives += 1
            g_SoundManager.PlayStaticSound("snd_invaders_bonuslife", 10, False, 0)
        End If

    End Sub

    '=========================================================================
    ' The barnacle: moves while its tongue is in, swells after a meal, spins and barfs in death
    '=========================================================================
    Private Sub UpdatePlayer()

        ' After a long frame the steps restart from now rather than catching up.
        If m_playerUpdateTime < g_elapsedTime - 0.1 Then m_playerUpdateTime = g_elapsedTime
        Do While m_playerUpdateTime <= g_elapsedTime
            If m_tongueStatus = ETongueStatus.Retracted Then
                m_playerPosition.Y += m_playerMoveDirection * C_PLAYERSTEP
                If m_playerPosition.Y > C_ARENAHALFWIDTH Then m_playerPosition.Y = C_ARENAHALFWIDTH
                If m_playerPosition.Y < -C_ARENAHALFWIDTH Then m_playerPosition.Y = -C_ARENAHALFWIDTH
            End If
            m_playerUpdateTime += C_STEPTIME
        Loop

        ' A swallow swells the body to C_MAXSIZE; it shrinks back to 2 in a fifth of a second.
        If m_sizeMatrix.M11 > 2 Then
            Dim size As Single = Math.Max(2, m_sizeMatrix.M11 - g_deltaTime)
            m_sizeMatrix = Matrix.Scaling(size, size, 1)
        End If

        If m_levelState = ELevelState.PlayerKilled Then
            m_playerRotationAngle += 10 * g_deltaTime
        Else
            m_playerRotationAngle = 0
        End If

        '----- death barf: m_playerNumGibs gibs spewed downward, one every 0.05 s
        If m_playerIsDeathBarfing AndAlso g_elapsedTime > m_playerNextDeathBarfTime Then
            Dim direction As New Vector3(0, Random(-100, 100) / 100, -Random(10, 100) / 100)
            Dim barf As New CBarnacleBarf(m_playerPosition, Vector3.Normalize(direction), Random(200, 400), g_player)
            barf.m_affectedByGravity = True
            m_projectiles.Add(barf)
            m_playerNextDeathBarfTime = g_elapsedTime + 0.05
            m_playerDeathBarfCount += 1
            If m_playerDeathBarfCount >= m_playerNumGibs Then
                m_playerIsDeathBarfing = False
                m_playerDeathBarfCount = 0
            End If
        End If

    End Sub

    '=========================================================================
    ' The tongue: fired, then stepped out and back
    '=========================================================================
    Private Sub UpdateTongue()

        If m_tongueStatus = ETongueStatus.Retracted AndAlso m_requestFireWeaponPrimary AndAlso UserInputAllowed _
                AndAlso g_elapsedTime > m_playerNextFireTime Then
            m_tongueTipPos = m_playerPosition
            m_tongueScaleZ = 0
            m_tongueScale = Matrix.Scaling(2, 2, m_tongueScaleZ)
            m_tongueSpeed = C_TONGUESPEED
            m_tongueNextTime = g_elapsedTime
            m_tongueStatus = ETongueStatus.Extending
        End If

        If m_tongueNextTime < g_elapsedTime - 0.1 Then m_tongueNextTime = g_elapsedTime
        Do While m_tongueStatus <> ETongueStatus.Retracted AndAlso m_tongueNextTime <= g_elapsedTime
            TongueStep()
            m_tongueNextTime += C_STEPTIME
        Loop

    End Sub

    ''' <summary>
    ''' Moves the tip m_tongueSpeed units. Going down it grabs the first headcrab or citizen it
    ''' touches (only in play) or turns back at the floor; coming up it carries its catch, and at
    ''' the barnacle the catch is eaten.
    ''' </summary>
    Private Sub TongueStep()

        m_tongueTipPos.Y = m_playerPosition.Y
        If m_tongueStatus = ETongueStatus.Extending Then
            m_tongueTipPos.Z -= m_tongueSpeed
            If UserInputAllowed Then TongueGrab()
            If m_tongueStatus = ETongueStatus.Extending AndAlso m_tongueTipPos.Z <= C_FLOORZ Then
                m_tongueStatus = ETongueStatus.RetractingEmpty
            End If
        Else
            m_tongueTipPos.Z += m_tongueSpeed
            Select Case m_tongueStatus
                Case ETongueStatus.RetractingWithHeadcrab
                    Dim crab As CHeadCrab = m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ)
                    crab.m_Position = m_tongueTipPos - New Vector3(0, 0, crab.m_bbMax.Z)
                Case ETongueStatus.RetractingWithCitizen
                    m_citizen.m_Position = m_tongueTipPos - New Vector3(0, 0, m_citizen.m_bbMax.Z)
            End Select
            If m_tongueTipPos.Z >= m_playerPosition.Z Then
                m_tongueTipPos.Z = m_playerPosition.Z
                TongueArrived()
            End If
        End If

        m_tongueScaleZ = (m_playerPosition.Z - m_tongueTipPos.Z) / C_TONGUELENGTH
        m_tongueScale = Matrix.Scaling(2, 2, m_tongueScaleZ)

    End Sub

    Private Sub TongueGrab()

        Dim hitPoint, hitNormal As Vector3
        Dim i, j As Integer
        ' Of the headcrabs the tip touches, the highest is the first it reached.
        Dim found As Boolean = False
        For i = 0 To C_NUMROWS - 1
            For j = 0 To C_NUMCOLS - 1
                Dim crab As CHeadCrab = m_invaders(i, j)
                If Not crab Is Nothing AndAlso SphereHitAABB(m_tongueTipPos, C_TONGUETIPRADIUS, crab.m_Position + crab.m_bbMin, crab.m_Position + crab.m_bbMax, hitPoint, hitNormal) Then
                    If Not found OrElse crab.m_Position.Z > m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ).m_Position.Z Then
                        m_invaderOnTongueI = i
                        m_invaderOnTongueJ = j
                        found = True
                    End If
                End If
            Next
        Next
        If found Then
            m_tongueStatus = ETongueStatus.RetractingWithHeadcrab
            Exit Sub
        End If

        If Not m_citizen Is Nothing AndAlso m_citizen.m_citizenStatus = ECitizenStatus.WaitingForTheBus _
                AndAlso SphereHitAABB(m_tongueTipPos, C_TONGUETIPRADIUS, m_citizen.m_Position + m_citizen.m_bbMin, m_citizen.m_Position + m_citizen.m_bbMax, hitPoint, hitNormal) Then
            m_citizen.m_citizenStatus = ECitizenStatus.TargetedForCapture
            m_citizen.m_velocity = Vector3.Empty
            m_citizen.Scream()
            m_tongueStatus = ETongueStatus.RetractingWithCitizen
        End If

    End Sub

    Private Sub TongueArrived()

        Select Case m_tongueStatus
            Case ETongueStatus.RetractingWithHeadcrab
                Dim crab As CHeadCrab = m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ)
                IncrementScore(CInt(g_config.GetSkillSetting("sk_headcrab_score")))
                crab.Destroyed(g_player, EDamageType.DAMAGE_COLLISION)
                m_invaders(m_invaderOnTongueI, m_invaderOnTongueJ) = Nothing
                m_invadersDestroyed += 1
                m_sizeMatrix = Matrix.Scaling(C_MAXSIZE, C_MAXSIZE, 1)
                If m_invadersDestroyed = C_NUMROWS * C_NUMCOLS Then m_interrupt = ELevelInterrupt.PlayerSucceeded

            Case ETongueStatus.RetractingWithCitizen
                ' Destroyed plays the crunch and bursts the citizen into gibs.
                m_citizen.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                m_citizen = Nothing
                m_sizeMatrix = Matrix.Scaling(C_MAXSIZE, C_MAXSIZE, 1)
                g_player.m_recentAction = EPlayerRecentAction.Bad
        End Select

        m_tongueStatus = ETongueStatus.Retracted
        m_playerNextFireTime = g_elapsedTime + 0.2

    End Sub

    '=========================================================================
    ' The headcrab grid
    '=========================================================================
    ''' <summary>
    ''' One step of the grid: sideways in m_invaderDirection, or, after a sideways step brought a
    ''' headcrab to the edge, one step up and the direction reversed. The headcrab on the tongue
    ''' stays where the tongue holds it.
    ''' </summary>
    Private Sub StepInvaders()

        Dim move As Vector3
        If m_steppingUp Then
            move = New Vector3(0, 0, C_UPSTEP)
            m_steppingUp = False
            m_invaderDirection = -m_invaderDirection
        Else
            move = New Vector3(0, m_invaderDirection * C_SIDESTEP, 0)
        End If

        m_invaderShuffle = Not m_invaderShuffle
        Dim angle As Single = C_LEFTANG
        If m_invaderShuffle Then angle = C_RIGHTANG

        Dim hitPoint, hitNormal As Vector3
        Dim reachedEdge As Boolean = False
        Dim i, j, k As Integer
        For i = 0 To C_NUMROWS - 1
            For j = 0 To C_NUMCOLS - 1
                Dim crab As CHeadCrab = m_invaders(i, j)
                If crab Is Nothing Then Continue For
                If m_tongueStatus = ETongueStatus.RetractingWithHeadcrab AndAlso i = m_invaderOnTongueI AndAlso j = m_invaderOnTongueJ Then Continue For

                crab.m_Position += move
                crab.m_HeadingQuaternion = Quaternion.RotationAxis(New Vector3(1, 0, 0), angle)

                If Math.Abs(crab.m_Position.Y + m_invaderDirection * C_SIDESTEP) > C_ARENAHALFWIDTH Then reachedEdge = True

                ' A headcrab climbing into a crate breaks it.
                For k = m_crates.Count - 1 To 0 Step -1
                    Dim crate As CCrate = m_crates(k)
                    If SphereHitAABB(crab.m_Position, crab.m_radius / 2, crate.m_Position + crate.m_bbMin, crate.m_Position + crate.m_bbMax, hitPoint, hitNormal) Then
                        crate.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
                        m_crates.RemoveAt(k)
                    End If
                Next

                ' The grid reaching the barnacle ends the game.
                If crab.m_Position.Z + crab.m_bbMax.Z >= m_playerPosition.Z - C_VERTSPACE Then
                    m_interrupt = ELevelInterrupt.PlayerFailed
                End If
            Next
        Next
        If move.Z = 0 AndAlso reachedEdge Then m_steppingUp = True

        ' The march's four notes, paced so a fast grid does not flood the sound.
        If g_elapsedTime >= m_invaderNextStepSoundTime Then
            g_SoundManager.PlayStaticSound("snd_invaders_step" & (m_invaderSoundPitch + 1), 10, False, 0)
            m_invaderSoundPitch -= 1
            If m_invaderSoundPitch < 0 Then m_invaderSoundPitch = 3
            m_invaderNextStepSoundTime = g_elapsedTime + 0.1
        End If

    End Sub

    ''' <summary>
    ''' The front (highest) headcrab of a random column throws a cleaver up at the barnacle.
    ''' </summary>
    Private Sub InvaderThrowsCleaver()

        Dim frontCrabs As New List(Of CHeadCrab)
        Dim i, j As Integer
        For j = 0 To C_NUMCOLS - 1
            Dim front As CHeadCrab = Nothing
            For i = 0 To C_NUMROWS - 1
                If m_tongueStatus = ETongueStatus.RetractingWithHeadcrab AndAlso i = m_invaderOnTongueI AndAlso j = m_invaderOnTongueJ Then Continue For
                If Not m_invaders(i, j) Is Nothing AndAlso (front Is Nothing OrElse m_invaders(i, j).m_Position.Z > front.m_Position.Z) Then
                    front = m_invaders(i, j)
                End If
            Next
            If Not front Is Nothing Then frontCrabs.Add(front)
        Next
        If frontCrabs.Count = 0 Then Exit Sub

        Dim thrower As CHeadCrab = frontCrabs(Random(0, frontCrabs.Count - 1))
        ThrowCleaver(thrower.m_Position + New Vector3(0, 0, thrower.m_bbMax.Z), thrower)
        thrower.AlertSound()

    End Sub

    Private Sub ThrowCleaver(ByVal position As Vector3, ByVal owner As CBaseObject)
        Dim cleaver As New CCleaver(position, New Vector3(0, 0, 1), C_CLEAVERSPEED, owner)
        ' It spins in the plane of the screen.
        cleaver.m_rotationAxis = New Vector3(1, 0, 0)
        cleaver.m_rotationSpeed = 12
        m_projectiles.Add(cleaver)
    End Sub

    '=========================================================================
    ' The citizen: now and then one runs from one door to the other, throwing cleavers
    '=========================================================================
    Private Sub UpdateCitizen()

        If m_citizenSequence = ECitizenSequence.None AndAlso m_citizen Is Nothing AndAlso UserInputAllowed _
                AndAlso g_elapsedTime > m_citizenNextTime Then
            m_citizenStartsAtLeftDoor = (Random(1, 2) = 1)
            m_citizenSequence = ECitizenSequence.OpenFirstDoor
            m_citizenNextSequenceTime = g_elapsedTime
        End If

        Dim firstDoor As String = "door_right"
        Dim secondDoor As String = "door_left"
        If m_citizenStartsAtLeftDoor Then
            firstDoor = "door_left"
            secondDoor = "door_right"
        End If

        If m_citizenSequence <> ECitizenSequence.None AndAlso g_elapsedTime > m_citizenNextSequenceTime Then
            Select Case m_citizenSequence
                Case ECitizenSequence.OpenFirstDoor
                    g_ObjectManager.FireInputs(firstDoor, "Open", "")
                    m_citizenSequence = ECitizenSequence.SpawnCitizen
                    m_citizenNextSequenceTime = g_elapsedTime + 1

                Case ECitizenSequence.SpawnCitizen
                    Dim startY As Single = g_ObjectManager.GetObject(firstDoor).m_Position.Y
                    Dim endY As Single = g_ObjectManager.GetObject(secondDoor).m_Position.Y
                    m_citizen = New CCitizen(CType(Random(0, 3), ECitizenBody), New Vector3(0, startY, C_CITIZENZ))
                    m_citizen.m_velocity = New Vector3(0, Math.Sign(endY - startY) * C_CITIZENSPEED, 0)
                    ' The model faces +Y; one running left is turned about the up axis.
                    m_citizen.m_rotationAxis = New Vector3(0, 0, 1)
                    If endY < startY Then m_citizen.m_rotationAngle = C_PI
                    m_citizen.HeadcrabWarning()
                    m_citizenRemoveTime = g_elapsedTime + Math.Abs(endY - startY) / C_CITIZENSPEED
                    m_citizenNextCleaverTime = g_elapsedTime + Random(1, 3)
                    m_citizenSequence = ECitizenSequence.OpenSecondDoor
                    m_citizenNextSequenceTime = m_citizenRemoveTime - 1

                Case ECitizenSequence.OpenSecondDoor
                    g_ObjectManager.FireInputs(secondDoor, "Open", "")
                    m_citizenSequence = ECitizenSequence.CloseDoors
                    m_citizenNextSequenceTime = m_citizenRemoveTime + 1

                Case ECitizenSequence.CloseDoors
                    g_ObjectManager.FireInputs(firstDoor, "Close", "")
                    g_ObjectManager.FireInputs(secondDoor, "Close", "")
                    m_citizenSequence = ECitizenSequence.None
                    m_citizenNextTime = g_elapsedTime + Random(15, 30)
            End Select
        End If

        If m_citizen Is Nothing Then Exit Sub
        ' On the tongue TongueStep carries him.
        If m_tongueStatus = ETongueStatus.RetractingWithCitizen Then Exit Sub

        m_citizen.OnFrameUpdate()
        If m_citizen.m_citizenStatus = ECitizenStatus.WaitingForTheBus Then
            If UserInputAllowed AndAlso g_elapsedTime > m_citizenNextCleaverTime Then
                ThrowCleaver(m_citizen.m_Position + New Vector3(0, 0, m_citizen.m_bbMax.Z), m_citizen)
                m_citizenNextCleaverTime = g_elapsedTime + Random(1, 3)
            End If
            ' He is through the far door.
            If g_elapsedTime > m_citizenRemoveTime Then m_citizen = Nothing : Exit Sub
        End If
        ' One dropped from the tongue falls off the screen.
        If m_citizen.m_BRemoveMe OrElse m_citizen.m_Position.Z < -400 Then m_citizen = Nothing

    End Sub

    '=========================================================================
    ' Cleavers and barf
    '=========================================================================
    ''' <summary>
    ''' Moves every projectile and drops those off the screen. A cleaver breaks the crate it hits
    ''' (each takes C_CLEAVERDAMAGE) and, in play, kills the barnacle it touches.
    ''' </summary>
    Private Sub UpdateProjectiles()

        Dim hitPoint, hitNormal As Vector3
        Dim half As New Vector3(C_BARNACLEHALFSIZE, C_BARNACLEHALFSIZE, C_BARNACLEHALFSIZE)
        Dim i, k As Integer
        For i = m_projectiles.Count - 1 To 0 Step -1
            Dim p As CProjectile = m_projectiles(i)
            p.OnFrameUpdate()
            If Not p.m_BRemoveMe AndAlso TypeOf p Is CCleaver Then
                For k = m_crates.Count - 1 To 0 Step -1
                    Dim crate As CCrate = m_crates(k)
                    If SphereHitAABB(p.m_Position, p.m_radius, crate.m_Position + crate.m_bbMin, crate.m_Position + crate.m_bbMax, hitPoint, hitNormal) Then
                        If crate.TakeDamage(p, EDamageType.DAMAGE_COLLISION, C_CLEAVERDAMAGE) Then
                            m_crates.RemoveAt(k)
                        Else
                            crate.ImpactSound()
                        End If
                        p.m_BRemoveMe = True
                        Exit For
                    End If
                Next
                If Not p.m_BRemoveMe AndAlso UserInputAllowed AndAlso SphereHitAABB(p.m_Position, p.m_radius, m_playerPosition - half, m_playerPosition + half, hitPoint, hitNormal) Then
                    m_interrupt = ELevelInterrupt.PlayerKilled
                    p.m_BRemoveMe = True
                End If
            End If
            If p.m_BRemoveMe OrElse Math.Abs(p.m_Position.Z) > 400 OrElse Math.Abs(p.m_Position.Y) > 600 Then
                m_projectiles.RemoveAt(i)
            End If
        Next

    End Sub

End Class
