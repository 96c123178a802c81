Partial Public Class CGib

    ''' <summary>
    ''' A piece of debris that falls under gravity and spins about rotAxis at rotSpeed radians a
    ''' second. It fades out over its third second and is then removed. The colour tints its
    ''' material. The caller sets the scaling, usually that of the broken object.
    ''' </summary>
    Public Sub New(ByVal model As MFCore.CModel, ByVal pos As Vector3, ByVal vel As Vector3, ByVal rotAxis As Vector3, ByVal rotSpeed As Single, ByVal color As Color)
        m_model = model
        m_radius = model.m_boundingRadius
        m_Position = pos
        m_velocity = vel
        m_rotationAxis = rotAxis
        m_rotationSpeed = rotSpeed
        m_affectedByGravity = True

        m_material.Diffuse = color
        m_material.Ambient = color

        m_startFadeTime = g_elapsedTime + 2.0F
        m_fadeDuration = 1.0F
        m_removeTime = m_startFadeTime + m_fadeDuration
        m_lastUpdateTime = g_elapsedTime

        m_removeOnRestart = True
    End Sub

End Class
