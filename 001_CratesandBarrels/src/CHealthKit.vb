' Health pickup that heals the player on contact. It shares one model loaded by Precache, and it
' is ethereal so creatures walk through it. It is used up when it takes collision damage:
' Destroyed flags it for removal, plays the use sound and, when the player caused the contact,
' adds the skill-set heal amount to the player.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CHealthKit
    Inherits CInteractingObject
    Private Shared m_model As CModel
    Private Shared m_graphicsLoaded As Boolean = False

    Public Sub New()
        MyBase.New()
        ' Ethereal, so headcrab collision handling returns early on it and creatures pass through.
        m_bodyType = EBodyType.ETHEREAL
        m_collisionCheckType = ECollisionCheck.SPHERE
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        If m_graphicsLoaded = False Then
            Precache()
            If (m_graphicsLoaded = False) Then
                'script can not precache, so say don't waste time adding me to the game unnecessarily
                m_BRemoveMe = True
                Exit Sub
            End If
        End If

        ' Scaling comes first because only it sets the radius. The rotation call then rebuilds the
        ' bounding box from the stored scaling and the quarter turn about Y.
        Me.SetScalingMatrix(2, 2, 2, m_model)
        Me.SetModelRotationMatrix(Matrix.RotationY(C_PI / 2), m_model)
        Me.SetNextThink(1.0F)
    End Sub

#Region "Properties"
    Public Overrides ReadOnly Property Model() As CModel
        Get
            Return m_model
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Loads again on a later call only while m_model is still unset.
    ''' </summary>
    Public Shared Sub Precache()
        If m_model Is Nothing Then
            Dim sError As String = ""
            m_graphicsLoaded = True
            m_model = CMediaLibrary.CreateNewModelByName(My.Globals.g_config.GetModelPath("mdl_healthkit"), EAnimationBuildingMethod.ANIMATION_METHOD_NONE, My.Globals.g_Device, sError)
            If sError <> "" Then
                My.Globals.g_Console.AddMessage("mdl_healthkit model: " + sError, EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If
        End If
    End Sub


    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        Me.Health = 0
        m_BRemoveMe = True
        DeathSound()
        ' The heal goes to the global player, and only when the attacker is a CPlayer; a Break
        ' input passes Nothing and heals nobody.
        If Not attacker Is Nothing Then
            If TypeOf (attacker) Is CPlayer Then
                My.Globals.g_player.IncrementHealth(My.Globals.g_config.GetSkillSetting("sk_healthkit"))
            End If
        End If

    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Vector3, _
                               ByVal vecHitPoint As Vector3, ByVal objectType As ECollidedObjectType)

    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Device)

    End Sub
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)

        device.Transform.World = Me.ScalingMatrix * Me.ModelRotationMatrix _
                                * Matrix.RotationQuaternion(Me.HeadingQuaternion) * Matrix.Translation(m_Position)
        m_model.Render(device, True)

    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Only collision damage uses up the kit, and it always reports not destroyed.
        If (damageType = EDamageType.DAMAGE_COLLISION) Then
            Destroyed(attacker, damageType)
        End If
        Return False
    End Function

    ''' <summary>
    ''' There is no UpdatePosition, so the kit stays in place; the collision flag is cleared every
    ''' frame.
    ''' </summary>
    Public Overrides Sub OnFrameUpdate()
        UpdateHeading()
        m_collisionTested = False
    End Sub

    Friend Overrides Sub DeathSound()
        My.Globals.g_SoundManager.PlayStaticSound("snd_healthkit_use", 10, False, 0)
    End Sub
#End Region
End Class
