''' <summary>
''' The playing part of Pwn-the-Tool. The camera looks down along -X with +Z up, so the 7-8-9 row
''' of holes (at -X) is at the top of the screen and +Y runs to the right. The floor's top is at
''' Z 0; a mole rises out of its hole until it stands on the floor, hovers and sinks back.
''' </summary>
Partial Friend Class CWhackAMole

    ''' <summary>
    ''' The floor slab (levels\whack.vmf) is this thick; a hidden mole's top is at its underside.
    ''' </summary>
    Private Const C_FLOORTHICKNESS As Single = 16
    ''' <summary>
    ''' A hammer leaves the player's hand at this speed and then falls under gravity.
    ''' </summary>
    Private Const C_HAMMERDROPSPEED As Single = 300
    ''' <summary>
    ''' Damage of hammer 1; hammer n does n times this (CMole.IHitSomething reads it from m_mass).
    ''' </summary>
    Private Const C_HAMMERDAMAGE As Integer = 10
    ''' <summary>
    ''' Distance from the eye of the sample hammer, which stands in the bottom right of the screen.
    ''' </summary>
    Private Const C_SAMPLEDISTANCE As Single = 300

    Friend Sub New(ByVal details As GameDetails)
        m_fullLevelPath = MFCore.Globals.g_InstallDirectory & "\levels\" & details.m_levelName
        m_gameName = EGameNames.WhackAMole
        m_allowExplosions = False
        m_duration = details.m_allowedTime

        ' The pace until the first warning; Think speeds it up at 20 and 10 seconds left.
        m_moleMoveSpeed = 75
        m_moleHoverTime = 0.75F
        m_moleSpawnInterval = 1.5F
        m_lastPlayerAction = EPlayerRecentAction.Neutral
    End Sub

    Friend Overrides Function Startup(ByRef sError As String) As Boolean
        g_world = New CWorld()
        If g_world.LoadMap(m_fullLevelPath, sError) = False Then Return False

        m_cameraPosition = New Vector3(560, 0, 520)
        m_ViewMatrix = Matrix.LookAtRH(m_cameraPosition, New Vector3(0, 0, 40), New Vector3(0, 0, 1))
        OnResetDevice(g_Device)
        BuildCameraFrustum(m_ViewMatrix, m_mainViewProjection)

        ' The 3x3 grid the keypad drops on, on the floor's top.
        ReDim m_moleHoles(8)
        Dim i As Integer = 0
        For row As Integer = -1 To 1
            For col As Integer = -1 To 1
                m_moleHoles(i) = New Vector3(row * C_SPACING, col * C_SPACING, 0)
                i += 1
            Next
        Next

        ' Every hammer and the moles must have their models.
        For hammerType As Integer = 1 To 5
            If NewHammer(hammerType).m_BRemoveMe Then
                sError = "Pwn-the-Tool: unable to load the models of hammer " & hammerType
                Return False
            End If
        Next
        If New CMole().m_BRemoveMe Then
            sError = "Pwn-the-Tool: unable to load the mole models"
            Return False
        End If

        m_moles = New List(Of CMole)
        m_hammers = New List(Of CInteractingObject)

        ' The gallery voices the player's hits on villains and friends.
        g_ObjectManager.AddObject(New CPeanutGallery(False))

        ' The sample hammer stands a fixed distance along the line of sight through a point near the
        ' bottom right corner of the view.
        Dim nearPoint, farPoint As Vector3
        GetWorldCoordinates(nearPoint, g_Device.Viewport.Width * 0.88F, g_Device.Viewport.Height * 0.8F, 0)
        GetWorldCoordinates(farPoint, g_Device.Viewport.Width * 0.88F, g_Device.Viewport.Height * 0.8F, 1)
        m_sampleHammerPosition = nearPoint + C_SAMPLEDISTANCE * Vector3.Normalize(farPoint - nearPoint)
        ChangeHammer(1)

        Return True
    End Function

    ''' <summary>
    ''' Hammers by size: 1 watermelon, 2 item crate, 3 toilet, 4 barrel, 5 crate. Its mass is the
    ''' damage it does.
    ''' </summary>
    Private Function NewHammer(ByVal hammerType As Integer) As CInteractingObject
        Dim hammer As CInteractingObject
        Select Case hammerType
            Case 1
                hammer = New CWatermelon()
            Case 2
                hammer = New CItemCrate()
            Case 3
                hammer = New CToilet()
            Case 4
                hammer = New CBarrel(CBarrel.EBarrelType.Plain)
            Case Else
                hammer = New CCrate(CCrate.ECrateType.basic)
        End Select
        hammer.m_mass = C_HAMMERDAMAGE * hammerType
        Return hammer
    End Function

    ''' <summary>
    ''' The current hammer falls from position.
    ''' </summary>
    Private Sub DropHammer(ByVal position As Vector3)
        Dim hammer As CInteractingObject = NewHammer(m_hammerType)
        hammer.m_Position = position
        hammer.m_velocity = New Vector3(0, 0, -C_HAMMERDROPSPEED)
        hammer.m_affectedByGravity = True
        m_hammers.Add(hammer)
    End Sub

    ''' <summary>
    ''' The player wields hammer hammerType (1 to 5) from now on; the sample shows it, turning.
    ''' </summary>
    Private Sub ChangeHammer(ByVal hammerType As Integer)
        m_hammerType = hammerType
        m_sampleHammer = NewHammer(hammerType)
        m_sampleHammer.m_Position = m_sampleHammerPosition
        m_sampleHammer.m_rotationAxis = New Vector3(0, 0, 1)
        m_sampleHammer.m_rotationSpeed = 1
    End Sub

    ''' <summary>
    ''' A new mole starts below a hole that no mole is using, its top at the floor's underside.
    ''' </summary>
    Private Sub SpawnMole()
        Dim freeHoles As New List(Of Vector3)
        For Each hole As Vector3 In m_moleHoles
            Dim used As Boolean = False
            For Each mole As CMole In m_moles
                If mole.m_spawnPoint.m_Position = hole Then used = True
            Next
            If Not used Then freeHoles.Add(hole)
        Next
        If freeHoles.Count = 0 Then Exit Sub

        Dim newMole As New CMole()
        newMole.m_spawnPoint = New CSpawnPoint()
        newMole.m_spawnPoint.m_Position = freeHoles(Random(0, freeHoles.Count - 1))
        newMole.m_Position = newMole.m_spawnPoint.m_Position - New Vector3(0, 0, C_FLOORTHICKNESS + newMole.m_bbMax.Z)
        newMole.m_status = EMoleStatus.MovingUp
        newMole.m_velocity = New Vector3(0, 0, m_moleMoveSpeed)
        m_moles.Add(newMole)
    End Sub

    Friend Overrides Sub OnFrameUpdate()
        MyBase.OnFrameUpdate()
        Think()

        ' Moles come up only while the round runs.
        If UserInputAllowed AndAlso g_elapsedTime >= m_nextMoleTime Then
            SpawnMole()
            m_nextMoleTime = g_elapsedTime + m_moleSpawnInterval
        End If

        For Each mole As CMole In m_moles
            mole.OnFrameUpdate()
            Select Case mole.m_status
                Case EMoleStatus.MovingUp
                    ' Up until it stands on the floor.
                    If mole.m_Position.Z >= mole.m_spawnPoint.m_Position.Z - mole.m_bbMin.Z Then
                        mole.m_Position.Z = mole.m_spawnPoint.m_Position.Z - mole.m_bbMin.Z
                        mole.m_velocity = Vector3.Empty
                        mole.m_status = EMoleStatus.Hovering
                        mole.m_hoverEndTime = g_elapsedTime + m_moleHoverTime
                    End If
                Case EMoleStatus.Hovering
                    If g_elapsedTime >= mole.m_hoverEndTime Then
                        mole.m_status = EMoleStatus.MovingDown
                        mole.m_velocity = New Vector3(0, 0, -m_moleMoveSpeed)
                    End If
                Case EMoleStatus.MovingDown
                    ' Gone once it is as deep as it started.
                    If mole.m_Position.Z <= mole.m_spawnPoint.m_Position.Z - C_FLOORTHICKNESS - mole.m_bbMax.Z Then
                        mole.m_BRemoveMe = True
                    End If
            End Select
        Next

        Dim vecHitNormal, vecHitPoint As Vector3
        For Each hammer As CInteractingObject In m_hammers
            hammer.OnFrameUpdate()
            ' A hammer lands on the first mole its box meets, else breaks on the floor.
            For Each mole As CMole In m_moles
                If Not mole.m_BRemoveMe AndAlso BoxesMeet(hammer, mole) Then
                    mole.IHitSomething(hammer, New Vector3(0, 0, 1), mole.m_Position + New Vector3(0, 0, mole.m_bbMax.Z), ECollidedObjectType.INTERACTINGOBJECT)
                    If mole.m_BRemoveMe Then ReactToHit(mole)
                    Exit For
                End If
            Next
            If Not hammer.m_BRemoveMe AndAlso g_world.CheckCollisions(hammer, vecHitNormal, vecHitPoint) Then
                hammer.Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
            End If
        Next
        m_moles.RemoveAll(Function(mole As CMole) mole.m_BRemoveMe)
        m_hammers.RemoveAll(Function(hammer As CInteractingObject) hammer.m_BRemoveMe)

        m_sampleHammer.OnFrameUpdate()

        g_GUIManager.OnFrameUpdate()
    End Sub

    Private Shared Function BoxesMeet(ByVal a As CInteractingObject, ByVal b As CInteractingObject) As Boolean
        Dim aMin As Vector3 = a.m_Position + a.m_bbMin, aMax As Vector3 = a.m_Position + a.m_bbMax
        Dim bMin As Vector3 = b.m_Position + b.m_bbMin, bMax As Vector3 = b.m_Position + b.m_bbMax
        Return aMin.X < bMax.X AndAlso aMax.X > bMin.X AndAlso _
               aMin.Y < bMax.Y AndAlso aMax.Y > bMin.Y AndAlso _
               aMin.Z < bMax.Z AndAlso aMax.Z > bMin.Z
    End Function

    ''' <summary>
    ''' The gallery cheers a villain hit and groans at a friend hit, louder the second time running.
    ''' </summary>
    Private Sub ReactToHit(ByVal mole As CMole)
        Dim action As EPlayerRecentAction
        If mole.IsBadGuy Then
            action = EPlayerRecentAction.Good
            If m_lastPlayerAction = EPlayerRecentAction.Good Then action = EPlayerRecentAction.VeryGood
        Else
            action = EPlayerRecentAction.Bad
            If m_lastPlayerAction = EPlayerRecentAction.Bad Then action = EPlayerRecentAction.VeryBad
        End If
        g_player.m_recentAction = action
        m_lastPlayerAction = action
    End Sub

End Class
