' Models a breakable barrel of three kinds: plain, explosive, and blue, which changes the model
' and impact sound and makes TakeDamage ignore damage. Shared barrel and chunk models are loaded
' once through Precache. Damage goes through TakeDamage into Destroyed, which either shatters the
' barrel into five gibs or, for an explosive barrel, arms a short swell that OnFrameUpdate turns
' into Explode. Explode and Destroyed both set m_BRemoveMe and spawn gibs scaled like the barrel.
' m_explodeFunctionCalled ensures the explosion happens once even when the swell timer, further
' damage and a collision all reach it.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CBarrel
    Inherits CInteractingObject

    Private Shared m_modelPlain As MFCore.CModel
    Private Shared m_modelExplosive As MFCore.CModel
    Private Shared m_modelBlue As MFCore.CModel

    ''' <summary>
    ''' Normal draw scale, and the scale an armed explosive barrel grows to just before it bursts.
    ''' </summary>
    Private Const C_BARRELSIZESCALE As Single = 1.5
    Private Const C_BARRELSWELLSIZE As Single = 1.8

    'used to determine what model is drawn
    Public Enum EBarrelType As Integer
        Plain
        Explosive
        Blue
    End Enum

    ''' <summary>
    ''' Set by Destroyed for explosive barrels. m_startExplodeTime records g_elapsedTime at that
    ''' moment, and OnFrameUpdate measures the swell from it.
    ''' </summary>
    Private m_preparingToExplode As Boolean
    Private m_startExplodeTime As Single
    ''' <summary>
    ''' Guard that makes Explode run at most once per barrel.
    ''' </summary>
    Private m_explodeFunctionCalled As Boolean

    Public m_barrelType As EBarrelType

    ''' <summary>
    ''' Has seven slots, but Precache fills slots 0 to 4, and the gib loops read only those.
    ''' </summary>
    Public Shared m_gibModels(6) As MFCore.CModel
    Private Shared m_graphicsLoaded As Boolean = False
    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Select Case m_barrelType
                Case EBarrelType.Blue
                    Return m_modelBlue
                Case EBarrelType.Explosive
                    Return m_modelExplosive
                Case Else
                    Return m_modelPlain
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Like the crate: the first barrel loads the shared models, and a barrel whose models failed
    ''' flags itself for removal before taking its 1.5 scale.
    ''' </summary>
    Public Sub New(ByVal barrelType As EBarrelType)
        MyBase.New()
        m_barrelType = barrelType
        ' m_barrelType is stored before anything else because the Model property, and so the
        ' scaling below, depends on it.
        m_idealSpeed = Speed
        m_bodyType = EBodyType.TOUGH
        m_collisionCheckType = ECollisionCheck.SPHERE
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        If Not m_graphicsLoaded Then
            Precache()
            If Not m_graphicsLoaded Then
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        SetScalingMatrix(C_BARRELSIZESCALE, C_BARRELSIZESCALE, C_BARRELSIZESCALE, Model)

        SetNextThink(1)
    End Sub

    Public Shared Sub Precache()
        ' Only the plain model is tested, so after the first attempt later calls return at once
        ' even if another load failed.
        If m_modelPlain Is Nothing = False Then Exit Sub
        Dim errortext As String = ""
        m_graphicsLoaded = True
        m_modelPlain = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_barrel_plain"), 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("mdl_barrel_plain model: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False

        errortext = ""
        m_modelExplosive = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_barrel_explosive"), 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("mdl_barrel_explosive model: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False

        errortext = ""
        m_modelBlue = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_barrel_blue"), 0, g_Device, errortext)
        If errortext <> "" Then g_Console.AddMessage("mdl_barrel_blue model: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False

        ' Chunk model names are mdl_barrel_chunk01 followed by a to e, one name per gib slot 0 to
        ' 4.
        Dim chunkSuffixes() As String = New String() {"a", "b", "c", "d", "e"}
        For n As Integer = 0 To 4
            errortext = ""
            m_gibModels(n) = MFCore.CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_barrel_chunk01" & chunkSuffixes(n)), 0, g_Device, errortext)
            If errortext <> "" Then g_Console.AddMessage("mdl_barrel_gibs01" & chunkSuffixes(n) & " model: " & errortext, MFCore.EConsoleMessageType.Error) : m_graphicsLoaded = False
        Next
    End Sub


    Public Overrides Sub OnCreateDevice(ByRef device As Device)

    End Sub

    Public Overrides Sub OnDestroyDevice()

    End Sub

    Public Overrides Sub OnLostDevice()

    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Device)

    End Sub

    Public Overrides Sub Render(ByRef device As Device)

        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)

        Select Case m_barrelType
            Case EBarrelType.Blue
                m_modelBlue.Render(device, True)
            Case EBarrelType.Explosive
                m_modelExplosive.Render(device, True)
            Case EBarrelType.Plain
                m_modelPlain.Render(device, True)
        End Select

    End Sub


    Public Overrides Sub OnFrameUpdate()
        ' Slows the barrel by 200 units per second. For example, speed 50 with g_deltaTime 0.1
        ' becomes 30. Anything below 0.1 snaps to 0 so the barrel comes to rest.
        If m_spaceFriction = True Then
            Dim currentSpeed As Single = Me.Speed
            currentSpeed -= 200 * g_deltaTime
            If currentSpeed < 0.1 Then currentSpeed = 0
            Me.Speed = currentSpeed
        End If

        UpdateHeading()
        UpdatePosition()
        m_collisionTested = False
        ' An armed barrel grows over a quarter second and then explodes. Movement above still
        ' runs, so it swells while it drifts.
        If m_preparingToExplode Then
            If g_elapsedTime > m_startExplodeTime + 0.25 Then
                Explode(EDamageType.DAMAGE_CONCUSSION)
            Else
                ' Scale grows linearly from 1.5 to 1.8 over 0.25 s. At 0.125 s it is 0.3 × 0.125 ×
                ' 4 + 1.5 = 1.65.
                Dim swellScale As Single = (C_BARRELSWELLSIZE - C_BARRELSIZESCALE) * (g_elapsedTime - m_startExplodeTime) * 4 + C_BARRELSIZESCALE
                SetScalingMatrix(swellScale, swellScale, swellScale, m_modelExplosive)
            End If
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the barrel was destroyed or set off, and False when it survived or ignored
    ''' the hit.
    ''' </summary>
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As CratesandBarrels.EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Once armed, any further damage skips the rest of the swell and explodes at once.
        If m_preparingToExplode Then
            Explode(damageType)
            Return True
        End If
        ' Blue barrels take no damage and report that they survived.
        If m_barrelType = EBarrelType.Blue Then Return False
        ' Collision damage sets off an explosive barrel immediately, bypassing both health and the
        ' swell.
        If damageType = EDamageType.DAMAGE_COLLISION Then
            If m_barrelType = EBarrelType.Explosive Then
                Explode(damageType)
                Return True
            End If
        End If
        IncrementHealth(-damageAmount)
        If Health = 0 Then
            ' Score is given only when the player dealt the final blow. The skill setting is
            ' multiplied by the game's score multiplier in IncrementScore.
            If TypeOf attacker Is CPlayer Then
                g_BaseForm.m_activeGame.IncrementScore(CInt(g_config.GetSkillSetting("sk_barrel_score")))
            End If
            ' For an explosive barrel this only arms the swell, but True is still returned.
            Destroyed(attacker, damageType)
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As CratesandBarrels.ECollidedObjectType)

        ' Any contact sets off an explosive barrel, with no bounce, sound or damage to the victim
        ' from this path.
        If m_barrelType = EBarrelType.Explosive Then
            Explode(EDamageType.DAMAGE_COLLISION)
            Exit Sub
        End If
        ImpactSound()
        If objectType = ECollidedObjectType.INTERACTINGOBJECT AndAlso victim Is Nothing = False Then
            ' Exchanges momentum along the reversed normal, then deals 20 collision damage, which
            ' may in turn destroy or set off the other object.
            ElasticCollide(Me, victim, -vecHitNormal)
            victim.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, 20)
        Else
            Me.BounceOffWorld(vecHitNormal)
        End If
    End Sub


    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As CratesandBarrels.EDamageType)
        ' Fall damage skips the swell. Any other damage to an explosive barrel only arms it, and
        ' the explosion follows from OnFrameUpdate.
        If m_barrelType = EBarrelType.Explosive AndAlso damageType <> EDamageType.DAMAGE_FALL Then
            m_preparingToExplode = True
            m_startExplodeTime = g_elapsedTime
            Exit Sub
        End If
        If m_barrelType = EBarrelType.Explosive Then
            Explode(damageType)
            Exit Sub
        End If
        ' Plain and blue barrels shatter here: removal, break sound, then five chunks.
        Health = 0
        m_BRemoveMe = True
        DeathSound()
        Dim Velocity As Vector3
        ' Breakage from a fall uses burst directions without negative Z and ignores the barrel's
        ' own velocity. Other damage adds the barrel's velocity so the chunks carry its motion.
        ' Chunk speeds come from Random(300, 600).
        If damageType = EDamageType.DAMAGE_FALL Then
            For n As Integer = 0 To 4
                Dim rotation As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                Dim rotationSpeed As Single = Random(75, 250) / 100
                Velocity = CBurstVector.GetNextVectorNoNegZ * Random(300, 600)
                Dim gib As New CGib(m_gibModels(n), m_Position, Velocity, rotation, rotationSpeed)
                ' Chunks copy the barrel's current scaling matrix, so a swollen barrel leaves
                ' swollen chunks.
                gib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next
        Else
            For n As Integer = 0 To 4
                Dim rotation As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                Dim rotationSpeed As Single = Random(75, 250) / 100
                Velocity = CBurstVector.GetNextVector * Random(300, 600)
                Dim gib As New CGib(m_gibModels(n), m_Position, m_velocity + Velocity, rotation, rotationSpeed)
                gib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next
        End If


    End Sub


    Private Sub Explode(ByVal damageType As CratesandBarrels.EDamageType)
        If m_explodeFunctionCalled = True Then Exit Sub
        m_explodeFunctionCalled = True
        Health = 0
        m_BRemoveMe = True
        ' The explosion is centred on the barrel and passes the barrel itself as its source.
        g_ObjectManager.SpawnExplosion(Me, m_Position, 256, 25)
        Dim Velocity As Vector3
        ' Same chunk spread as Destroyed, so both paths leave matching debris.
        If damageType = EDamageType.DAMAGE_FALL Then
            For n As Integer = 0 To 4
                Dim rotation As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                Dim rotationSpeed As Single = Random(75, 250) / 100
                Velocity = CBurstVector.GetNextVectorNoNegZ * Random(300, 600)
                Dim gib As New CGib(m_gibModels(n), m_Position, Velocity, rotation, rotationSpeed)
                gib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next
        Else
            For n As Integer = 0 To 4
                Dim rotation As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
                Dim rotationSpeed As Single = Random(75, 250) / 100
                Velocity = CBurstVector.GetNextVector * Random(300, 600)
                Dim gib As New CGib(m_gibModels(n), m_Position, m_velocity + Velocity, rotation, rotationSpeed)
                gib.SetScalingMatrix(Me.ScalingMatrix)
                g_ObjectManager.AddObject(gib)
            Next
        End If
    End Sub

    Public Overrides Sub ImpactSound()
        If m_barrelType = EBarrelType.Blue Then
            ' The sound name is built by appending a random number to a base name. Blue barrels
            ' use the plastic set.
            g_SoundManager.PlayStaticSound("snd_plastic_barrel_impact" & Random(1, 3), 10, False, 0)

        Else
            g_SoundManager.PlayStaticSound("snd_barrel_impact" & Random(1, 4), 10, False, 0)

        End If
    End Sub

    Friend Overrides Sub DeathSound()
        g_SoundManager.PlayStaticSound("snd_barrel_break" & Random(1, 2), 10, False, 0)
    End Sub

End Class
