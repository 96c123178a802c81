''' <summary>
''' A CBaseObject carrying two flags: m_hasCitizen and m_hasChopper.
''' </summary>
Public Class CSpawnPoint
    Inherits CBaseObject

    Friend m_hasCitizen As Boolean
    Friend m_hasChopper As Boolean

End Class
