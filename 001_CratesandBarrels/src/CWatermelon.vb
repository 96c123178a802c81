' Implements a pickup melon that spins on a random axis, coasts to a stop and dies either by being
' eaten or by bursting into gibs. One body model and six gib models are shared by every instance
' and loaded once by Precache, which the constructor calls while nothing has loaded yet. If
' loading reports an error, the new melon flags itself for removal instead of appearing.
' TakeDamage and IHitSomething both end in Destroyed. Destroyed either awards score when the
' player runs into the melon, or plays a death sound and hands six CGib objects to
' g_ObjectManager.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore

Public Class CWatermelon
    Inherits CInteractingObject

    Private Shared m_model As CModel
    ''' <summary>
    ''' Declared with upper bound 5, so it holds six models, indices 0 to 5. These match the 0 To 5
    ''' loops in Precache and Destroyed, and the file suffixes gibs01 to gibs06.
    ''' </summary>
    Private Shared m_gibModels(5) As CModel
    'Used to tell us whether or not we need to bother trying to load the model or gibs models.
    Private Shared m_graphicsLoaded As Boolean = False

    Public Overrides ReadOnly Property Model() As CModel
        Get
            Return CWatermelon.m_model
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        m_idealSpeed = Speed
        m_bodyType = EBodyType.TOUGH

        Health = CInt(g_config.GetSkillSetting("sk_watermelon_health"))
        ' Each melon gets its own random spin axis, which Render applies through
        ' ModelRotationMatrix.
        m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
        ' Scales the random draw into a slow spin rate; for example, a draw of 40 gives 0.4.
        m_rotationSpeed = My.Globals.Random(15, 75) / 100.0F
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        ' Loading is attempted at most once per construction. If the flag is still False
        ' afterwards, the melon marks itself for removal and skips scaling and the first think.
        If (Not m_graphicsLoaded) Then
            Precache()
            If (Not m_graphicsLoaded) Then
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        ' Doubles the model's size on every axis. Destroyed copies this scaling onto the gibs so
        ' they match the melon.
        SetScalingMatrix(2.0F, 2.0F, 2.0F, m_model)

        SetNextThink(1.0F)
    End Sub

    Public Shared Sub Precache()
        If (m_model Is Nothing) Then
            Dim errorMessage As String = ""

            ' Optimistically marks the graphics as loaded. Any error from the body or gib loads
            ' below clears the flag again.
            m_graphicsLoaded = True
            m_model = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_watermelon"), 0, g_Device, errorMessage)
            'In case someting goes wrong with loading the model.
            If (errorMessage <> "") Then
                g_Console.AddMessage("mdl_watermelon model: " & errorMessage, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If

            Dim i As Integer
            For i = 0 To 5
                ' Builds each gib key from the loop index, so i = 0 requests mdl_watermelon_gibs01
                ' and i = 5 requests mdl_watermelon_gibs06.
                m_gibModels(i) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_watermelon_gibs0" & (i + 1)), 0, g_Device, errorMessage)
                If (errorMessage <> "") Then
                    g_Console.AddMessage("mdl_watermelon_gibs0" & (i + 1) & " model: " & errorMessage, EConsoleMessageType.Error)
                    m_graphicsLoaded = False
                End If
            Next
        End If
    End Sub

    Public Overrides Sub Render(ByRef device As Device)
        ' Direct3D multiplies row vectors, so this applies the transforms left to right: scale,
        ' then the melon's own spin, then its heading, then the move to its world position.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) *
                       Matrix.Translation(m_Position)

        m_model.Render(device, True)
    End Sub

    Public Overrides Sub OnFrameUpdate()
        Dim currSpeed As Single = Speed

        ' Friction removes 100 speed units per second. At speed 50 with a 0.1 s frame, speed drops
        ' to 40.
        currSpeed -= (100 * g_deltaTime)

        ' Snaps small or negative results to zero so the melon stops instead of drifting
        ' backwards.
        If (currSpeed < 0.1) Then
            currSpeed = 0
        End If
        Speed = currSpeed

        UpdateHeading()
        UpdatePosition()
        m_collisionTested = False
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    ''' <summary>
    ''' Returns True only when the melon is destroyed by this call. DAMAGE_INSULT has no case body,
    ''' so it falls through to Return False with no effect.
    ''' </summary>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        Dim killedByPlayer As Boolean
        Select Case damageType
            Case EDamageType.DAMAGE_INSULT
            ' Any collision destroys the melon outright, whatever the damage amount.
            Case EDamageType.DAMAGE_COLLISION
                Destroyed(attacker, damageType)
                Return True
            Case EDamageType.DAMAGE_GLASS_BOTTLE
                Return False
            Case Else
                IncrementHealth(-damageAmount)

                ' Destruction is triggered only when health is exactly 0 after the decrement.
                If Health = 0 Then
                    If TypeOf attacker Is CPlayer Then
                        killedByPlayer = True
                    ElseIf TypeOf attacker Is CProjectile Then
                        If CType(attacker, CProjectile).m_owner Is g_player Then
                            killedByPlayer = True
                        End If
                    End If

                    ' Killing the melon yourself worsens the player's standing one step: anything
                    ' other than Bad becomes Bad, and Bad becomes VeryBad.
                    If killedByPlayer Then
                        If g_player.m_recentAction = EPlayerRecentAction.Bad Then
                            g_player.m_recentAction = EPlayerRecentAction.VeryBad
                        Else
                            g_player.m_recentAction = EPlayerRecentAction.Bad
                        End If
                    End If
                    Destroyed(attacker, damageType)
                    Return True
                ElseIf damageType = EDamageType.DAMAGE_BULLET Then
                    ' Picks one of several hit sounds by appending a random number to the sound
                    ' name.
                    g_SoundManager.PlayStaticSound("snd_watermelon_bullet_hit" & My.Globals.Random(1, 4), 10, False, 0)
                End If
        End Select

        Return False
    End Function

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
        Destroyed(victim, EDamageType.DAMAGE_COLLISION)
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Dim i As Integer

        ' Forces health to 0 and flags removal first, so every path through here, including direct
        ' calls from IHitSomething, leaves the melon dead.
        Health = 0
        m_BRemoveMe = True

        'An eaten melon won't spawn gibs.
        Dim spawnGibs As Boolean = True

        ' Only the player colliding with the melon counts as eating it. A player kill by any other
        ' damage type still bursts it.
        If attacker IsNot Nothing AndAlso TypeOf attacker Is CPlayer AndAlso
            damageType = EDamageType.DAMAGE_COLLISION Then
            spawnGibs = False

            g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_watermelon_score")))
            g_SoundManager.PlayStaticSound("snd_watermelon_eat", 10, False, 0)

        End If

        If spawnGibs Then
            g_SoundManager.PlayStaticSound("snd_watermelon_die", 10, False, 0)

            Dim vec3BurstVector As Vector3
            Dim fallVector As Vector3
            Dim gib As CGib
            Dim spinAxis As Vector3
            Dim spinSpeed As Single

            ' A falling melon bursts into directions with no downward Z component at speeds of 300
            ' to 600, ignoring its own velocity. Any other death adds a 150 to 300 burst to the
            ' melon's current velocity.
            If damageType = EDamageType.DAMAGE_FALL Then
                For i = 0 To 5
                    spinAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                    spinSpeed = My.Globals.Random(75, 250) / 100.0F

                    fallVector = CBurstVector.GetNextVectorNoNegZ() * My.Globals.Random(300, 600)
                    gib = New CGib(m_gibModels(i), m_Position, fallVector, spinAxis, spinSpeed)
                    gib.SetScalingMatrix(ScalingMatrix)
                    g_ObjectManager.AddObject(gib)
                Next
            Else
                For i = 0 To 5
                    spinAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                    spinSpeed = My.Globals.Random(75, 250) / 100.0F

                    vec3BurstVector = CBurstVector.GetNextVector() * My.Globals.Random(150, 300)
                    gib = New CGib(m_gibModels(i), m_Position, m_velocity + vec3BurstVector, spinAxis, spinSpeed)
                    gib.SetScalingMatrix(ScalingMatrix)
                    g_ObjectManager.AddObject(gib)
                Next
            End If
        End If
    End Sub

    Public Overrides Sub ImpactSound()
        g_SoundManager.PlayStaticSound("snd_watermelon_impact", 10, False, 0)
    End Sub
End Class
