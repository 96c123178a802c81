' Moves a rendered object each frame by integrating its velocity and optional gravity. It spins
' the object by rebuilding its heading from an axis and an accumulated angle, and reflects it off
' world surfaces at a speed between 50 and 1000.
Imports Microsoft.DirectX

Public MustInherit Class CMovingObject
    Inherits CRenderObject

    Friend m_velocity As Vector3
    Friend m_rotationAxis As Vector3
    Friend m_rotationSpeed As Single
    Friend m_rotationAngle As Single
    Friend m_affectedByGravity As Boolean
    Friend m_spaceFriction As Boolean

    Public m_MaxSpeed As Single
    Protected m_idealSpeed As Single

    'Speed is the absolute magnitude of the velocity.  To change the direction of the 
    'object, change the m_velocity vector.  e.g. m_myObject.m_velocity *= -1 will reverse 
    'the direction of the object but keep the same speed.
    Friend Property Speed() As Single
        Get
            Speed = m_velocity.Length
        End Get
        Set(ByVal value As Single)
            m_velocity = value * Vector3.Normalize(m_velocity)
        End Set
    End Property

    Public Sub RotateAboutAxis(ByVal axis As Vector3, ByVal ang As Single)
        m_HeadingQuaternion *= Quaternion.RotationAxis(axis, ang)
    End Sub
    Protected Overridable Sub UpdateHeading()
        ' The angle accumulates, and the heading is rebuilt from it on each call, replacing any
        ' turn added by RotateAboutAxis.
        m_rotationAngle += m_rotationSpeed * g_deltaTime
        m_HeadingQuaternion = Quaternion.RotationAxis(m_rotationAxis, m_rotationAngle)
    End Sub
    Protected Overridable Sub UpdatePosition()
        If m_affectedByGravity Then
            ' Explicit Euler step: with gravity 800 and a 0.01 frame, Z velocity drops by 8 before
            ' the position moves.
            m_velocity.Z -= g_config.GetSkillSetting("sk_gravity") * g_deltaTime
        End If

        m_Position += m_velocity * g_deltaTime
        If m_Position.Z < -16384 Then m_BRemoveMe = True
    End Sub
    Protected Sub BounceOffWorld(ByVal vecHitNormal As Vector3)
        Dim bounceSpeed As Single = Speed
        If bounceSpeed < 50 Then bounceSpeed = 50

        If vecHitNormal = Vector3.Empty Then
            'Just bounce directly back
            m_velocity = -bounceSpeed * Vector3.Normalize(m_velocity)
        Else
            Dim unitVel As Vector3 = Vector3.Normalize(m_velocity)
            ' Mirrors the unit direction about the normal as d - 2 dot(d,n) n. Falling straight
            ' down (0,0,-1) onto floor normal (0,0,1) gives (0,0,1), which is then scaled by at
            ' least 50.
            m_velocity = bounceSpeed * (unitVel - (2 * vecHitNormal * Vector3.Dot(unitVel, vecHitNormal)))
        End If
        If Speed > 1000 Then m_velocity = 1000 * Vector3.Normalize(m_velocity)
    End Sub
End Class
