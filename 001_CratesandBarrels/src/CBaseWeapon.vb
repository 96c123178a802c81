' Abstract weapon contract: subclasses supply activation, primary fire, per-frame Maintain and a
' charge reading, while the base holds ammo cost per fire mode and a recharge delay that gates
' Ready.
Imports Microsoft.DirectX

Public MustInherit Class CBaseWeapon

    Protected m_rechargeTime As Single = 1
    Protected m_lastFireTime As Single
    Public m_ammoType As EAmmoType
    Public m_hasSecondaryFire As Boolean = False
    Public m_ammoPerPrimaryFire As Integer = 1
    Public m_ammoPerSecondaryFire As Integer = 1

    Public MustOverride Sub Activate()
    Protected MustOverride Sub PlayActivateSound()
    Public MustOverride Sub DryFire()
    Public MustOverride Sub FirePrimary(ByVal shooter As CInteractingObject, ByVal vecStart As Vector3, ByVal vecDirection As Vector3)

    Public Overridable Sub FireSecondary(ByVal shooter As CInteractingObject, ByVal vecStart As Vector3, ByVal vecDirection As Vector3)

    End Sub
    Public MustOverride Sub Maintain()
    Public MustOverride ReadOnly Property Charge() As Integer
    Public ReadOnly Property Ready() As Boolean
        Get
            ' The comparison is strict: with the default recharge of 1 and a last fire at 5.0, the
            ' weapon is ready only once elapsed time passes 6.0.
            If (g_elapsedTime > (m_lastFireTime + m_rechargeTime)) Then
                Return True
            End If
            Return False
        End Get
    End Property
End Class
