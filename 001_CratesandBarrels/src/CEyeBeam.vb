' Draws a white line from the shooter's eye position, running 4000 units along its aim direction.
' Render refreshes it every frame so it tracks the shooter. The beam stays fully opaque for half
' of the given duration. OnFrameUpdate then fades alpha linearly to zero over the other half and
' marks the effect for removal once the full duration has elapsed.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX
Public Class CEyeBeam
    Inherits CVisualEffect

    Private m_Shooter As CInteractingObject
    Private m_ray(1) As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
    Private m_fadeTime As Single
    Private m_fadeDuration As Single
    Private m_Color As Color = New Color

    Public Sub New(ByVal shooter As CInteractingObject, ByVal duration As Single)
        m_Shooter = shooter
        m_fadeTime = g_elapsedTime + duration / 2
        m_EndTime = g_elapsedTime + duration
        m_fadeDuration = duration / 2
        m_Color = Color.White
        m_ray(0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
        m_ray(0).Color = Color.White.ToArgb
        m_ray(0).Position = shooter.EyePosition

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
    ''' Endpoints are recomputed before drawing, so the line uses this frame's eye position and aim.
    ''' The old vertex format is restored afterwards.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Device)
        m_ray(0).Position = m_Shooter.EyePosition
        m_ray(1).Position = m_ray(0).Position + Vector3.Multiply(m_Shooter.AimDirection, 4000.0F)

        device.SetTexture(0, Nothing)
        Dim oldFormat As Microsoft.DirectX.Direct3D.VertexFormats = device.VertexFormat
        device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format
        device.DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.LineList, 1, m_ray)
        device.VertexFormat = oldFormat
    End Sub

    ''' <summary>
    ''' Removal is checked first, so the fade branch only runs while the beam is still alive. Only
    ''' alpha is replaced, so the RGB stays white while alpha falls from 255 toward 0.
    ''' </summary>
    Public Overrides Sub OnFrameUpdate()
        If g_elapsedTime > m_EndTime Then
            m_BRemoveMe = True
            Return
        ElseIf g_elapsedTime > m_fadeTime Then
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
