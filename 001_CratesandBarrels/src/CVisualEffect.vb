''' <summary>
''' Base for short-lived effects, giving them a radius of 1000, removal on restart, and shared
''' timing fields.
''' </summary>
Public MustInherit Class CVisualEffect
    Inherits CMovingObject

    Protected m_EndTime As Single
    Protected m_lastUpdateTime As Single
    Protected m_startTime As Single

    Public Sub New()
        MyBase.New()

        m_radius = 1000
        m_removeOnRestart = True
    End Sub
End Class
