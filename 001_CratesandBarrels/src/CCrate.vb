' Each crate is a fragile, radar-visible reward object whose four model variants and eight chunk
' models are loaded once into shared arrays and reused by every crate. The constructor takes
' health from a skill setting chosen by crate type and calls Precache while graphics are not yet
' loaded; if loading fails, the crate flags itself for removal instead of spawning. Each frame the
' crate slows toward a stop, moves and turns. Damage other than insults lowers health, and at zero
' it may award score before Destroyed spawns eight CGib chunks and plays a break sound; collisions
' either bounce off other objects or destroy the crate.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore

Public Class CCrate
    Inherits CInteractingObject

    ''' <summary>
    ''' Mesh and Render index m_model with this value directly, so it must stay within 0 to 3; only
    ''' Model falls back to the large model for other values.
    ''' </summary>
    Public m_crateType As ECrateType = ECrateType.basic

    '0=CrateBasic
    '1=CrateDamaged
    '2=CrateDamagedMax
    '3=CrateLarge
    Shared m_model(3) As CModel
    'Chunk-01 - Chunk-08
    Public Shared m_gibModels(7) As CModel

    ''' <summary>
    ''' The values double as indices into m_model, in the order listed in the comment above the
    ''' array.
    ''' </summary>
    Public Enum ECrateType
        basic = 0
        damaged = 1
        damagedMax = 2
        large = 3
    End Enum

    ''' <summary>
    ''' Shared by all crates. If the basic model loaded but a later load failed, later Precache
    ''' calls skip loading, so this stays False and every later crate removes itself.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False

    Public Overrides ReadOnly Property Model() As CModel
        Get
            ' Any value outside the first three cases renders as the large crate.
            Select Case m_crateType
                Case ECrateType.basic : Return m_model(ECrateType.basic)
                Case ECrateType.damaged : Return m_model(ECrateType.damaged)
                Case ECrateType.damagedMax : Return m_model(ECrateType.damagedMax)
                Case Else : Return m_model(ECrateType.large)
            End Select
        End Get
    End Property
    Public Overrides ReadOnly Property Mesh() As Microsoft.DirectX.Direct3D.Mesh
        Get
            Return m_model(m_crateType).m_Mesh
        End Get
    End Property
    Public Sub New(ByVal crateType As ECrateType)
        m_crateType = crateType

        'setup basic entity defaults
        m_idealSpeed = Speed
        m_bodyType = EBodyType.FRAGILE
        m_collisionCheckType = ECollisionCheck.AABB
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        'setup entity defaults based on type
        Select Case crateType
            Case ECrateType.basic
                Health = CInt(g_config.GetSkillSetting("sk_crate_health"))
            Case ECrateType.damaged
                Health = CInt(g_config.GetSkillSetting("sk_crate_damaged_health"))
            Case ECrateType.damagedMax
                Health = CInt(g_config.GetSkillSetting("sk_crate_damagedmax_health"))
            Case ECrateType.large
                Health = CInt(g_config.GetSkillSetting("sk_crate_large_health"))
        End Select

        ' Only the first crate constructed normally pays the loading cost; later ones skip
        ' straight to scaling.
        If Not m_graphicsLoaded Then
            'try to load graphics
            Precache()

            'if graphics not loaded, don't spawn crate, and remove it from the environment
            If Not m_graphicsLoaded Then
                ' Returning here also skips the scaling and the think scheduling below.
                m_BRemoveMe = True
                Return
            End If
        End If

        ' Uniform 1.5 scale; Destroyed copies this matrix onto every gib so the chunks match the
        ' crate's size.
        SetScalingMatrix(1.5F, 1.5F, 1.5F, m_model(m_crateType))

        SetNextThink(1)
    End Sub

    Public Shared Sub Precache()
        'load the graphics once per game
        If m_model(ECrateType.basic) Is Nothing Then
            Dim err As String = ""

            ' Starts optimistic; any one of the twelve loads below that reports an error clears
            ' the flag.
            m_graphicsLoaded = True
            m_model(ECrateType.basic) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_crate"), 0, g_Device, err)
            If err <> "" Then g_Console.AddMessage("mdl_crate model: " & err, EConsoleMessageType.Error) : m_graphicsLoaded = False

            err = ""
            m_model(ECrateType.damaged) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_crate_damaged"), 0, g_Device, err)
            If err <> "" Then g_Console.AddMessage("mdl_crate_damaged model: " & err, EConsoleMessageType.Error) : m_graphicsLoaded = False

            err = ""
            m_model(ECrateType.damagedMax) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_crate_damagedmax"), 0, g_Device, err)
            If err <> "" Then g_Console.AddMessage("mdl_crate_damagedmax model: " & err, EConsoleMessageType.Error) : m_graphicsLoaded = False

            err = ""
            m_model(ECrateType.large) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_crate_large"), 0, g_Device, err)
            If err <> "" Then g_Console.AddMessage("mdl_crate_large model: " & err, EConsoleMessageType.Error) : m_graphicsLoaded = False

            'load gib models
            For chunkIndex As Integer = 0 To 7
                ' & binds looser than +, so chunkIndex + 1 is added first: chunkIndex 0 gives
                ' "mdl_crate_chunk01", chunkIndex 7 gives "mdl_crate_chunk08".
                err = ""
                m_gibModels(chunkIndex) = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_crate_chunk0" & chunkIndex + 1), 0, g_Device, err)
                If err <> "" Then g_Console.AddMessage("mdl_crate_chunk0" & chunkIndex + 1 & " model: " & err, EConsoleMessageType.Error) : m_graphicsLoaded = False

            Next

        End If
    End Sub

    ''' <summary>
    ''' A fall gives a total explosion that ignores the crate's own motion; any other damage adds
    ''' the crate's velocity to each chunk's burst.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Health = 0
        m_BRemoveMe = True

        'spawn gibs
        If damageType = EDamageType.DAMAGE_FALL Then

            'spawn gibs in all directions (a total explosion)
            For chunkIndex As Integer = 0 To 7
                Dim rotationAxis As Microsoft.DirectX.Vector3
                rotationAxis = Microsoft.DirectX.Vector3.Normalize(New Microsoft.DirectX.Vector3(Rnd(), Rnd(), Rnd()))

                ' Scales an integer down by 100, e.g. Random returning 150 gives a spin speed of
                ' 1.5.
                Dim rotationSpeed As Single = Random(75, 250) / 100

                Dim burstVelocity As Microsoft.DirectX.Vector3
                ' Falls use the no-negative-Z burst and roughly twice the magnitude range (300 to
                ' 600) of the normal branch (150 to 300).
                burstVelocity = CBurstVector.GetNextVectorNoNegZ * Random(300, 600)

                Dim newGib As CGib = New CGib(m_gibModels(chunkIndex), Me.m_Position, burstVelocity, rotationAxis, rotationSpeed)
                newGib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(newGib)
            Next
        Else 'crate was punched or hit normally, expel gibs normally
            For chunkIndex As Integer = 0 To 7
                Dim rotationAxis As Microsoft.DirectX.Vector3
                rotationAxis = Microsoft.DirectX.Vector3.Normalize(New Microsoft.DirectX.Vector3(Rnd(), Rnd(), Rnd()))

                Dim rotationSpeed As Single = Random(75, 250) / 100

                Dim burstVelocity As Microsoft.DirectX.Vector3
                burstVelocity = CBurstVector.GetNextVector * Random(150, 300)

                ' Adding the crate's velocity lets the chunks keep the motion the crate had when
                ' it broke.
                Dim newGib As CGib = New CGib(m_gibModels(chunkIndex), Me.m_Position, Me.m_velocity + burstVelocity, rotationAxis, rotationSpeed)
                newGib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(newGib)
            Next

        End If

        DeathSound()
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, _
                                        ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        'die when you hit something, either an entity or a consuming object (world/bounding box)
        If objectType = ECollidedObjectType.INTERACTINGOBJECT AndAlso Not victim Is Nothing Then

            ' The hit normal is negated before the bounce; the victim is damaged and the impact
            ' sound plays only when ElasticCollide returns True.
            If ElasticCollide(Me, victim, -vecHitNormal) Then
                victim.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, 10)
                ImpactSound()
            End If

        Else
            ' Covers hits on the world or bounding box and interacting-object hits that carry no
            ' victim; the collision damage type sends Destroyed down its normal-burst branch.
            Destroyed(Nothing, EDamageType.DAMAGE_COLLISION)
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Direct3D.Device)
        'models drawn by enviro and not crate
    End Sub

    Public Overrides Sub OnDestroyDevice()
        'nothing to do here
    End Sub

    Public Overrides Sub OnLostDevice()
        'nothing to do here
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Direct3D.Device)
        'nothing to do here
    End Sub


    Public Overrides Sub Render(ByRef device As Direct3D.Device)
        ' Scale first, then model rotation, then heading, then translation to the world position,
        ' matching the scale the gibs copy.
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Microsoft.DirectX.Matrix.RotationQuaternion(HeadingQuaternion) * _
                                                            Microsoft.DirectX.Matrix.Translation(m_Position)

        ' The model is chosen straight from m_crateType, not through the Model property.
        m_model(m_crateType).Render(device, True)
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, _
                                ByVal damageAmount As Integer) As Boolean
        'based on the damage type, crates respond differently
        Select Case damageType
            Case EDamageType.DAMAGE_INSULT
                'no effect
            Case Else
                'an attack
                IncrementHealth(-damageAmount)

                ' Only an exact zero destroys the crate here, so whatever IncrementHealth leaves
                ' in Health decides destruction.
                If Health = 0 Then
                    'check to see if we need to add to the player's score
                    Dim awardScore As Boolean = False
                    ' Score is awarded for the player's own hits or projectiles the player owns; a
                    ' Nothing attacker fails both type checks and awards nothing.
                    If TypeOf (attacker) Is CPlayer Then
                        awardScore = True
                    ElseIf TypeOf (attacker) Is CProjectile AndAlso CType(attacker, CProjectile).m_owner Is g_player Then
                        awardScore = True
                    End If

                    If awardScore = True Then
                        Select Case m_crateType
                            Case ECrateType.basic
                                g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_crate_score")))
                            Case ECrateType.damaged
                                g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_crate_damaged_score")))
                            Case ECrateType.damagedMax
                                g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_crate_damagedmax_score")))
                            Case ECrateType.large
                                g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_crate_large_score")))
                        End Select
                    End If


                    ' True tells the caller this damage destroyed the crate; insults and non-fatal
                    ' hits return False.
                    Destroyed(attacker, damageType)
                    Return True
                End If
        End Select

        Return False
    End Function

    Public Overrides Sub OnFrameUpdate()
        'reduce speed
        Dim adjustedSpeed As Single = Speed

        ' Slows by 100 units per second, e.g. speed 50 with a delta of 0.1 becomes 40.
        adjustedSpeed = adjustedSpeed - (100 * g_deltaTime)
        ' Small leftovers snap to zero so the crate actually stops rather than creeping.
        If adjustedSpeed < 0.1 Then adjustedSpeed = 0

        Speed = adjustedSpeed


        UpdatePosition()
        UpdateHeading()

        ' Cleared after each move so collision testing can run again on the next frame.
        m_collisionTested = False
    End Sub

    Public Overrides Sub ImpactSound()
        ' Appends a random variant number to the sound name, so repeated impacts vary.
        g_SoundManager.PlayStaticSound("snd_crate_impact_hard" & Random(1, 5), 10, False, 0)
    End Sub

    Friend Overrides Sub DeathSound()
        g_SoundManager.PlayStaticSound("snd_crate_break" & Random(1, 5), 10, False, 0)
    End Sub
End Class
