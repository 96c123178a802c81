' Draws a straight white line from the shooter's gun centre, running 4000 units along its aim
' direction. The constructor fixes the timing: the line is fully opaque for the first half of the
' duration. OnFrameUpdate then lowers alpha linearly to zero over the second half and flags the
' effect for removal once the whole duration has passed. Render rebuilds both endpoints every
' frame, so the beam follows the shooter as it moves or turns.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CBeam
    Inherits CVisualEffect

    Private m_Shooter As CInteractingObject
    Private m_ray(1) As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
    Private m_fadeTime As Single
    Private m_fadeDuration As Single
    Private m_Color As Color = New Color

    ''' <summary>
    ''' Example: a duration of 2 at time 10 gives a fade start of 11, an end of 12 and a fade length
    ''' of 1.
    ''' </summary>
    Public Sub New(ByVal shooter As CInteractingObject, ByVal duration As Single)
        m_Shooter = shooter
        m_fadeTime = g_elapsedTime + duration / 2
        m_EndTime = g_elapsedTime + duration
        m_fadeDuration = duration / 2
        m_Color = Color.White
        m_ray(0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
        m_ray(0).Color = Color.White.ToArgb
        m_ray(0).Position = shooter(EGunPosition.CENTER)

        m_ray(1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
        m_ray(1).Color = Color.White.ToArgb
        m_ray(1).Position = m_ray(0).Position + Vector3.Multiply(shooter.AimDirection, 4000.0F)
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Device)
    End Sub

    ''' <summary>
    ''' The vertices come from the managed m_ray array, so there is no device resource to manage.
    ''' The previous vertex format is put back after the draw so later draws are not affected.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Device)
        m_ray(0).Position = m_Shooter(EGunPosition.CENTER)
        m_ray(1).Position = m_ray(0).Position + Vector3.Multiply(m_Shooter.AimDirection, 4000.0F)

        device.SetTexture(0, Nothing)
        Dim oldFormat As Microsoft.DirectX.Direct3D.VertexFormats = device.VertexFormat
        device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format
        device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.LineList, 1, m_ray)
        device.VertexFormat = oldFormat
    End Sub

    Public Overrides Sub OnFrameUpdate()
        If g_elapsedTime > m_EndTime Then
            m_BRemoveMe = True
            Return
        ElseIf g_elapsedTime > m_fadeTime Then
            ' Example with a fade length of 1: a quarter second into the fade gives 255 -
            ' CInt(63.75) = 191. The clamp below keeps the value in range for Color.FromArgb.
            Dim alpha As Integer = 255 - CInt(255.0F * (g_elapsedTime - m_fadeTime) / m_fadeDuration)
            If alpha < 0 Then
                alpha = 0
            End If
            m_Color = Color.FromArgb(alpha, m_Color.R, m_Color.G, m_Color.B)
            m_ray(0).Color = m_Color.ToArgb
            m_ray(1).Color = m_Color.ToArgb
        End If
    End Sub

End Class
