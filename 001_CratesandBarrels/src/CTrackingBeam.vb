' Draws a white line joining a shooter and a target. Every Render recomputes it from both objects'
' positions, so the line follows them as they move. It stays opaque for half the given duration.
' OnFrameUpdate then fades alpha linearly to zero over the remaining half and flags the effect for
' removal once the duration is over.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Public Class CTrackingBeam
    Inherits CVisualEffect

    Private m_Shooter As CBaseObject
    Private m_Target As CBaseObject
    Private m_ray(1) As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
    Private m_fadeTime As Single
    Private m_fadeDuration As Single
    Private m_Color As Color = New Color

    Public Sub New(ByRef shooter As CInteractingObject, ByRef target As CInteractingObject, ByVal duration As Single)
        m_Shooter = shooter
        m_Target = target

        m_fadeTime = g_elapsedTime + duration / 2
        m_EndTime = g_elapsedTime + duration
        m_fadeDuration = duration / 2
        m_Color = Color.White
        m_ray(0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
        m_ray(0).Color = Color.White.ToArgb
        m_ray(0).Position = shooter.m_Position

        m_ray(1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
        m_ray(1).Color = Color.White.ToArgb
        m_ray(1).Position = target.m_Position

        ' The effect's own position is the shooter's position at creation; only the ray endpoints
        ' are refreshed later.
        m_Position = shooter.m_Position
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
    ''' The texture stage is cleared so no texture is applied to the line. The previous vertex
    ''' format is saved and restored around the draw.
    ''' </summary>
    Public Overrides Sub Render(ByRef device As Device)
        m_ray(0).Position = m_Shooter.m_Position
        m_ray(1).Position = m_Target.m_Position

        With device
            .SetTexture(0, Nothing)
            Dim oldFormat As Microsoft.DirectX.Direct3D.VertexFormats = device.VertexFormat
            .VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format
            .DrawUserPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.LineList, 1, m_ray)
            .VertexFormat = oldFormat
        End With
    End Sub

    Public Overrides Sub OnFrameUpdate()
        If g_elapsedTime > m_EndTime Then
            m_BRemoveMe = True
            Return
        ElseIf g_elapsedTime > m_fadeTime Then
            ' Example with a duration of 4: the fade starts 2 seconds in and lasts 2 seconds. One
            ' second into the fade gives 255 - CInt(127.5) = 127, because CInt rounds half to
            ' even.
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
