''' <summary>
''' Base for ammo objects; collision checks use a bounding sphere.
''' </summary>
Public MustInherit Class CAmmo
    Inherits CInteractingObject
    Protected m_ammoType As EAmmoType

    Public ReadOnly Property AmmoType() As EAmmoType
        Get
            Return m_ammoType
        End Get
    End Property

    Public Sub New()
        Me.m_collisionCheckType = ECollisionCheck.SPHERE
    End Sub
End Class
