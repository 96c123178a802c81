' Rolling enemy that keeps two shared models, retracted and deployed, loaded once by Precache;
' Deployed picks which one Model and Render use. When damage brings health to zero, the player
' scores if the hit came from the player or a player-owned projectile, and Destroyed starts a
' 0.25-second swell. OnFrameUpdate grows the mine each frame during the swell, then Explode spawns
' the explosion and flags the mine for removal. On collision it bounces elastically off other
' objects, ignores ethereal ones, and bounces off the world in every other case.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Public Class CRollerMine
    Inherits CInteractingObject


    Private Const C_ROLLERMINESCALE = 1.5!
    Private Const C_ROLLERMINEEXPLODESCALE = 2.0!
    Private Shared m_modelRetracted As CModel
    Private Shared m_modelDeployed As CModel

    Private m_preparingToExplode As Boolean = False
    Private m_startExplodeTime As Single
    Private m_explodeFunctionCalled As Boolean = False
    Private m_deployed As Boolean

    Public Property Deployed() As Boolean
        Get
            Return m_deployed
        End Get
        Set(ByVal Value As Boolean)
            m_deployed = Value
        End Set
    End Property
    
    Public Overrides ReadOnly Property Model() As CModel
        Get
            If m_deployed Then
                Return m_modelDeployed
            Else
                Return m_modelRetracted
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set by Precache. A mine constructed while this is still False flags itself for removal.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False

    Public Sub New()
        MyBase.New

        m_className = "npc_rollermine"
        m_bodyType = EBodyType.FRAGILE
        Me.Health = g_config.GetSkillSetting("sk_rollermine_health")

        ' Rnd gives each component in [0, 1), so the normalized spin axis always points into the
        ' positive octant.
        Me.m_rotationAxis = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
        ' A roll of 15 gives a speed of 0.15, and a roll of 75 gives 0.75.
        Me.m_rotationSpeed = (Random(15, 75) / 100)
        Me.m_mass = 20
        m_collisionCheckType = ECollisionCheck.SPHERE
        Me.m_appearanceOnRadar = EAppearanceOnRadar.Enemy

        If Not m_graphicsLoaded Then
            Precache()
            If Not m_graphicsLoaded Then m_BRemoveMe = True : Exit Sub
        End If

        Me.SetScalingMatrix(C_ROLLERMINESCALE, C_ROLLERMINESCALE, C_ROLLERMINESCALE, m_modelDeployed)
        Me.SetNextThink(1)
    End Sub

    Public Shared Sub Precache()
        ' Loading runs only while m_modelRetracted is Nothing, so once the retracted model is set,
        ' later calls load nothing.
        If m_modelRetracted Is Nothing Then
            Dim err As String = ""
            ' Starts as True, and either failed load turns it False, so it ends True only when
            ' both loads report no error.
            m_graphicsLoaded = True

            m_modelRetracted = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_rollermine_retracted"), 0, g_Device, err)
            If err <> "" Then
                g_Console.AddMessage("mdl_rollermine_retracted model: " & err, EConsoleMessageType.Warning)
                m_graphicsLoaded = False
            End If

            m_modelDeployed = CMediaLibrary.CreateNewModelByName(g_config.GetModelPath("mdl_rollermine_deployed"), 0, g_Device, err)
            If err <> "" Then
                g_Console.AddMessage("mdl_rollermine_deployed model: " & err, EConsoleMessageType.Warning)
                m_graphicsLoaded = False
            End If

        End If
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)

        If objectType = ECollidedObjectType.INTERACTINGOBJECT AndAlso victim IsNot Nothing Then
            ' Ethereal objects get no response at all: no elastic collision and no world bounce.
            If victim.m_bodyType = EBodyType.ETHEREAL Then
                Exit Sub
            End If
            ElasticCollide(Me, victim, -vecHitNormal)
        Else
            ' Also reached for an interacting-object hit with no victim, which is then handled
            ' like hitting the world.
            Me.BounceOffWorld(vecHitNormal)
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub OnDestroyDevice()

    End Sub

    Public Overrides Sub OnLostDevice()

    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)

    End Sub

    Public Overrides Sub Render(ByRef device As Direct3D.Device)
        device.Transform.World = ScalingMatrix * ModelRotationMatrix * Matrix.RotationQuaternion(HeadingQuaternion) * Matrix.Translation(m_Position)

        If Not Me.m_deployed Then
            m_modelRetracted.Render(device, True)
        Else
            m_modelDeployed.Render(device, True)
        End If
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        Me.IncrementHealth(-damageAmount)
        ' Only a reading of exactly 0 after the decrement counts as death; any other value plays
        ' the pain sound and returns False.
        If Me.Health = 0 Then

            Dim scored As Boolean
            If TypeOf attacker Is CPlayer Then
                scored = True
            End If
            ' A projectile scores only when its m_owner is g_player itself.
            If TypeOf attacker Is CProjectile AndAlso DirectCast(attacker, CProjectile).m_owner Is g_player Then
                scored = True
            End If
            If scored Then
                g_BaseForm.m_activeGame.IncrementScore(g_config.GetSkillSetting("sk_rollermine_score"))
            End If

            Me.Destroyed(attacker, damageType)
            Return True
        Else
            g_SoundManager.PlayStaticSound("snd_rollermine_pain")
            Return False
        End If
    End Function

    Public Overrides Sub OnFrameUpdate()
        Me.UpdatePosition()
        Me.UpdateHeading()
        Me.m_collisionTested = False

        If Me.m_preparingToExplode Then
            ' m_preparingToExplode is never cleared, so later frames reach Explode again; the
            ' guard in Explode makes only the first call act.
            If g_elapsedTime > Me.m_startExplodeTime + 0.25F Then
                Me.Explode()
            Else
                ' The scale grows linearly from 1.5 to 2.0 over the 0.25 s swell. For example, 0.1
                ' s in it is (2.0 - 1.5) × 0.1 × 4 + 1.5 = 1.7.
                Dim swellScale As Single = (C_ROLLERMINEEXPLODESCALE - C_ROLLERMINESCALE) * (g_elapsedTime - Me.m_startExplodeTime) * 4 + C_ROLLERMINESCALE
                Me.SetScalingMatrix(swellScale, swellScale, swellScale, m_modelDeployed)
            End If
        End If

    End Sub
    Private Sub Explode()
        If m_explodeFunctionCalled Then Exit Sub
        m_explodeFunctionCalled = True
        Me.Health = 0
        m_BRemoveMe = True
        g_ObjectManager.SpawnExplosion(Me, Me.m_Position, 256, 25)
        Dim i As Integer
        For i = 0 To 4

            Dim rotationAxis As Vector3 = Vector3.Normalize(New Vector3(Rnd(), Rnd(), Rnd()))
            Dim rotSpeed As Single = Random(75, 250) / 100
            Dim burstVelocity As Vector3 = CBurstVector.GetNextVector() * Random(300, 600)

        Next
    End Sub

    Friend Overrides Sub AlertSound()
        ' Appends a roll to the name to pick one of the numbered alert sounds.
        g_SoundManager.PlayStaticSound("snd_rollermine_alert" & Random(1, 3))
    End Sub
    Public Overrides Sub ImpactSound()
        g_SoundManager.PlayStaticSound("snd_rollermine_impact")
    End Sub
    Friend Overrides Sub DeathSound()
        g_SoundManager.PlayStaticSound("snd_rollermine_death")
    End Sub
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        ' Nothing is removed here; the explosion itself happens in OnFrameUpdate once the swell
        ' time has passed.
        Me.m_preparingToExplode = True
        'StartExplodeTime filled automatically
        Me.m_startExplodeTime = g_elapsedTime
        Me.DeathSound()
    End Sub
End Class
