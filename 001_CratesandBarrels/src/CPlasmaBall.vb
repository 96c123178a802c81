' Energy projectile drawn as a shared low-poly sphere. It flies at a fixed velocity and deals
' energy damage, read from the config, to non-ethereal victims. It is removed once it is more than
' 4000 from the origin or after it hits anything other than its owner. Precache builds the mesh
' once for all balls.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore


Public Class CPlasmaBall
    Inherits CProjectile

    Public Overrides ReadOnly Property Model() As CModel
        Get
            Return Nothing
        End Get
    End Property
    Public Sub New(ByVal vecStart As Vector3, ByVal vecDirection As Vector3, ByVal speed As Single, ByVal owner As CBaseObject)
        m_owner = owner
        m_Position = vecStart
        ' Velocity is speed times direction, so speed is the actual rate only when the direction
        ' is a unit vector.
        m_velocity = speed * vecDirection
        m_mass = 1
        ' The collision radius of 4 is twice the drawn sphere radius of 2.
        m_radius = 4.0F

        If m_graphicsLoaded = False Then Precache()

        SetNextThink(1.0F)
    End Sub

    Public Overrides Sub Think()
        'remove the ball once it is far away
        If Vector3.Length(m_Position) > 4000 Then
            m_BRemoveMe = True
        End If

        SetNextThink(0.1F)
    End Sub

    Private Shared m_sphereMesh As Mesh
    Private Shared m_graphicsLoaded As Boolean = False
    Public Shared Sub Precache()
        If m_sphereMesh Is Nothing Then
            ' Sphere of radius 2 with 4 slices and 4 stacks, shared by every ball.
            m_sphereMesh = Mesh.Sphere(g_Device, 2.0F, 4, 4)
            m_graphicsLoaded = True
        End If
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' No vertex buffers to create.
    End Sub
    Public Overrides Sub OnDestroyDevice()
        ' No vertex buffers...
    End Sub
    Public Overrides Sub OnLostDevice()
        ' no vertex buffers...
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' no vertex buffers
    End Sub

    Public Overrides Sub Render(ByRef device As Device)
        ' Culled by the collision radius; the world transform is reset to identity afterwards so
        ' later draws are not offset.
        If IsInFrustum(m_Position, m_radius) = False Then Exit Sub
        device.Transform.World = Matrix.Translation(m_Position)
        m_sphereMesh.DrawSubset(0)
        device.Transform.World = Matrix.Identity
    End Sub

    Public Overrides Sub OnFrameUpdate()
        UpdatePosition()

        ' Cleared each frame so collision is tested again on the next frame.
        m_collisionTested = False
    End Sub

    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Nothing converts to False, so this never reports damage as taken.
        Return Nothing
    End Function
    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
        If victim Is m_owner Then Exit Sub
        ' Flagged for removal before the victim checks; only an ethereal victim undoes it, so the
        ' ball passes through such objects, power-ups among them.
        m_BRemoveMe = True

        If objectType = ECollidedObjectType.INTERACTINGOBJECT Then
            If Not victim Is Nothing Then
                If victim.m_bodyType = EBodyType.ETHEREAL Then
                    'if this happens then ignore and don't damage him, just leave the objects where they or they may overlap
                    m_BRemoveMe = False
                Else
                    victim.ImpactSound()
                    ' The bounce is applied before damage; the amount is the "sk_pellet_damage"
                    ' skill setting, rounded by CInt.
                    ElasticCollide(Me, victim, vecHitNormal)
                    victim.TakeDamage(Me, EDamageType.DAMAGE_ENERGY, CInt(g_config.GetSkillSetting("sk_pellet_damage")))
                End If
            End If
        End If
    End Sub

    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
    End Sub

End Class
