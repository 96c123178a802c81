' Headcrab enemy in three variants that share three models loaded once for the whole class. The
' constructor loads the models through Precache, reads health from the skill settings, picks
' scale, model and class name by variant, and schedules its first think; if loading fails, the
' instance only flags itself for removal. Collisions with other objects bite them and push both
' apart. Damage lowers health and, at zero, scores a player kill. Each frame turns the creature
' and then moves it.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CHeadCrab
    Inherits CInteractingObject

#Region "Members"
    Public Enum EHeadCrabType
        Classic
        Fast
        Black
    End Enum
    ''' <summary>
    ''' Shared by every headcrab of that variant; Precache loads it and each instance renders it.
    ''' </summary>
    Private Shared m_modelClassic As CModel
    Private Shared m_modelFast As CModel
    Private Shared m_modelBlack As CModel

    ''' <summary>
    ''' Precache sets this True only when it starts loading, and any load error sets it back to
    ''' False; constructors check it to decide whether an instance is usable.
    ''' </summary>
    Private Shared m_graphicsLoaded As Boolean = False
    ''' <summary>
    ''' The scale is uniform, so the base SetScalingMatrix makes the radius 1.5 times the model's
    ''' bounding radius; a radius of 10 becomes 15.
    ''' </summary>
    Private Const C_HEADCRABSIZESCALE As Single = 1.5
    Private m_headCrabType As EHeadCrabType
#End Region

    Public Sub New(ByVal type As EHeadCrabType)
        MyBase.New()
        m_headCrabType = type

        'This speed can increase or decrease within the game
        'depending on the situation, e.g. the speed can  increase
        'when the player is seen
        m_idealSpeed = Me.Speed 'each creature has it's own walking speed

        m_bodyType = EBodyType.FRAGILE
        Me.Health = My.Globals.g_config.GetSkillSetting("sk_headcrab_health")
        Me.m_mass = 20 'mass of the creature
        Me.m_collisionCheckType = ECollisionCheck.SPHERE
        Me.m_appearanceOnRadar = EAppearanceOnRadar.Enemy
        ' Only the first construction loads models. On failure the instance exits before scaling
        ' and think scheduling, so it is left half set up and marked for removal.
        If m_graphicsLoaded = False Then
            Precache()
            If (m_graphicsLoaded = False) Then
                'script can not precache, so say don't waste time adding me to the game unnecessarily 
                m_BRemoveMe = True
                Exit Sub
            End If
        End If
        ' Each variant scales against its own model, so radius and bounding box come from that
        ' model.
        Select Case type
            Case EHeadCrabType.Classic
                Me.SetScalingMatrix(C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, m_modelClassic)
                m_className = "npc_headcrab"
            Case EHeadCrabType.Fast
                Me.SetScalingMatrix(C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, m_modelFast)
                m_className = "npc_headcrab_fast"
            Case EHeadCrabType.Black
                Me.SetScalingMatrix(C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, C_HEADCRABSIZESCALE, m_modelBlack)
                m_className = "npc_headcrab_black"
        End Select

        Me.SetNextThink(1.0F)
    End Sub

#Region "Properties"
    Public Overrides ReadOnly Property Model() As CModel
        Get
            Select Case m_headCrabType
                Case EHeadCrabType.Black
                    Return m_modelBlack
                Case EHeadCrabType.Classic
                    Return m_modelClassic
                ' Any value other than Black or Classic falls through to the fast model.
                Case Else 'EHeadCrabType.Fast
                    Return m_modelFast
            End Select
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Loads run only while the classic model is unset; once it exists, later calls return at once
    ''' and leave m_graphicsLoaded as it was.
    ''' </summary>
    Public Shared Sub Precache()
        If m_modelClassic Is Nothing Then
            Dim sError As String = ""
            m_graphicsLoaded = True
            m_modelClassic = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath("mdl_headcrab_classic"), EAnimationBuildingMethod.ANIMATION_METHOD_NONE, My.Globals.g_Device, sError)
            If sError <> "" Then
                My.Globals.g_Console.AddMessage("mdl_headcrab_classic model: " + sError, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If
            m_modelFast = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath("mdl_headcrab_fast"), EAnimationBuildingMethod.ANIMATION_METHOD_NONE, My.Globals.g_Device, sError)
            If sError <> "" Then
                My.Globals.g_Console.AddMessage("mdl_headcrab_fast model: " + sError, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If
            m_modelBlack = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath("mdl_headcrab_black"), EAnimationBuildingMethod.ANIMATION_METHOD_NONE, My.Globals.g_Device, sError)
            If sError <> "" Then
                My.Globals.g_Console.AddMessage("mdl_headcrab_black model: " + sError, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If
        End If
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)
        ' A null victim, or a hit on anything that is not an interacting object, counts as the
        ' world and makes the headcrab bounce.
        If (objectType = ECollidedObjectType.INTERACTINGOBJECT) AndAlso (Not victim Is Nothing) Then
            If (victim.m_bodyType = EBodyType.ETHEREAL) Then Return 'Creature can walk through ETHEREAL objects
            ' The hit normal is negated before ElasticCollide, and damage and the bite sound
            ' follow on every such contact.
            My.Globals.ElasticCollide(Me, victim, -vecHitNormal)
            victim.TakeDamage(Me, EDamageType.DAMAGE_COLLISION, My.Globals.g_config.GetSkillSetting("sk_headcrab_bite_damage"))
            My.Globals.g_SoundManager.PlayStaticSound("snd_headcrab_bite", 10, False, 0)
        Else
            Me.BounceOffWorld(vecHitNormal)
        End If
    End Sub

    ''' <summary>
    ''' Device events do nothing here because the models are shared statics, not per-instance
    ''' resources.
    ''' </summary>
    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Device)

    End Sub
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)

        ' Row-vector order: scale first, then the model's own rotation, then heading, then the
        ' move to the world position.
        device.Transform.World = Me.ScalingMatrix * Me.ModelRotationMatrix _
                                * Matrix.RotationQuaternion(Me.HeadingQuaternion) * Matrix.Translation(m_Position)
        Select Case m_headCrabType
            Case EHeadCrabType.Classic
                m_modelClassic.Render(device, True)
            Case EHeadCrabType.Fast
                m_modelFast.Render(device, True)
            Case EHeadCrabType.Black
                m_modelBlack.Render(device, True)
        End Select

    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        IncrementHealth(-damageAmount)
        ' Death is taken only when health reads exactly zero after the decrement.
        If Me.Health = 0 Then
            'object has been destroyed
            Dim playerKill As Boolean = False
            ' A kill scores only when the player hits directly or fires a projectile it owns; any
            ' other killer scores nothing.
            If TypeOf (attacker) Is CPlayer Then playerKill = True
            If TypeOf (attacker) Is CProjectile Then
                If CType(attacker, CProjectile).m_owner Is My.Globals.g_player Then
                    playerKill = True
                End If
            End If
            If playerKill Then My.Globals.g_BaseForm.m_activeGame.IncrementScore(My.Globals.g_config.GetSkillSetting("sk_headcrab_score"))
            Me.Destroyed(attacker, damageType)
            Return True
        Else
            'play a random pain sound
            My.Globals.g_SoundManager.PlayStaticSound("snd_headcrab_pain" & My.Globals.Random(1, 3), 10, False, 0)
        End If
        ' False for any hit that leaves the headcrab alive.
        Return False
    End Function

    Friend Overrides Sub AlertSound()
        My.Globals.g_SoundManager.PlayStaticSound("snd_headcrab_alert", 10, False, 0)
    End Sub

    Friend Overrides Sub DeathSound()
        ' The sound name is the prefix plus the random number, so 1 gives snd_headcrab_die1.
        My.Globals.g_SoundManager.PlayStaticSound("snd_headcrab_die" & My.Globals.Random(1, 2), 10, False, 0)
    End Sub

    ''' <summary>
    ''' Only flags removal and plays the death sound. Score is handled in TakeDamage, so a Break
    ''' input destroys the headcrab without scoring.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        m_BRemoveMe = True
        Me.DeathSound()
    End Sub


    Public Overrides Sub OnFrameUpdate()
        Me.UpdateHeading()
        Me.UpdatePosition()
    End Sub
#End Region
End Class
