' Player object whose movement, rendering and collision overrides are empty here. It mainly holds
' state that other code reads and writes, such as the recent-action flag that the peanut gallery
' consumes and resets. Destroying it fails the level.
Imports Microsoft.DirectX

' CPlayer
Public Class CPlayer
    Inherits CInteractingObject

    Public Overrides ReadOnly Property Model() As MFCore.CModel
        Get
            Return m_model
        End Get
    End Property
    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damagetype As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Nothing converts to False for a Boolean result.
        Return Nothing
    End Function
    Public Overrides Sub Think()
    End Sub
    Public Overrides Sub OnFrameUpdate()
    End Sub
    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub
    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
    End Sub
    ''' <summary>
    ''' The player's death fails the level: the running game takes the PlayerFailed interrupt.
    ''' </summary>
    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        CBaseGame.SetInterrupt(ELevelInterrupt.PlayerFailed)
    End Sub

    Private m_model As MFCore.CModel
    ''' <summary>
    ''' Set by game code to a non-Neutral value; CPeanutGallery turns it back to Neutral after
    ''' queuing a reaction.
    ''' </summary>
    Friend m_recentAction As EPlayerRecentAction = EPlayerRecentAction.Neutral

    ''' <summary>
    ''' Pairs a current ammo count with its cap.
    ''' </summary>
    Private Class Ammo
        Public m_amount As Integer
        Public m_maxAmount As Integer
        Public Sub New(ByVal amt As Integer, ByVal max As Integer)
            m_amount = amt
            m_maxAmount = max
        End Sub
    End Class

    Friend m_movePlusY As Integer
    Friend m_movePlusZ As Integer

    Friend m_slimed As Boolean

    Private Const C_COLLISIONDAMAGESPEED As Integer = 200

    Friend m_endSlimeTime As Single
    Friend m_yawAngle As Single
    Friend m_yawStatus As EYawStatus = EYawStatus.FacingRight
    ''' <summary>
    ''' Starts at 1.0 together with m_yawStatus starting at FacingRight.
    ''' </summary>
    Friend m_nextYaw As Single = 1.0F
End Class
