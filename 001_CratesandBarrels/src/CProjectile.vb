''' <summary>
''' Base for projectiles: keeps the owner and is removed on restart.
''' </summary>
Public MustInherit Class CProjectile
    Inherits CInteractingObject

    Friend m_owner As CBaseObject

    Public Sub New()
        m_removeOnRestart = True
    End Sub
End Class
