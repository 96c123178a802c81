' Animates 25 coloured points that drift at fixed velocities and fade out over the effect's
' lifetime. OnFrameUpdate advances each point by its velocity times the time since the previous
' update, recolours every point and copies the array into the vertex buffer. Render then draws
' that buffer as a point list. OnDestroyDevice releases the buffer.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX
Public Class CParticleCloud
    Inherits CVisualEffect

    Private Const MAX_PARTICLES As Integer = 25
    Private m_vertices() As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
    Private m_velocities() As Microsoft.DirectX.Vector3
    Private m_vb As VertexBuffer

    Private MAX_SPEED As Integer

    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
        m_vb.Dispose()
        m_vb = Nothing
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' An identity world transform is used because the vertex positions are already in world
        ' space. The point size is 2 for this draw and is set back to 1 afterwards.
        device.Transform.World = Matrix.Translation(0, 0, 0)
        device.RenderState.PointSize = 2
        device.SetStreamSource(0, m_vb, 0, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.StrideSize)
        device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format
        device.DrawPrimitives(PrimitiveType.PointList, 0, MAX_PARTICLES)
        device.Transform.World = Matrix.Translation(0, 0, 0)
        device.RenderState.PointSize = 1
    End Sub

    Public Overrides Sub OnFrameUpdate()
        If g_elapsedTime > m_EndTime Then
            m_BRemoveMe = True
        Else
            ' dt is measured from the previous update rather than taken from a global frame delta,
            ' so m_lastUpdateTime has to hold a valid time before the first update.
            Dim dt As Single = g_elapsedTime - m_lastUpdateTime
            m_lastUpdateTime = g_elapsedTime

            ' Alpha is the remaining fraction of the lifetime scaled to 255, and it is used for
            ' all four channels, so the points both darken and turn transparent. Example: a 4
            ' second life with 1 second left gives CInt(0.25 * 255) = 64.
            Dim alpha As Integer = CInt((m_EndTime - g_elapsedTime) / (m_EndTime - m_startTime) * 255)
            Dim c As Integer = Color.FromArgb(alpha, alpha, alpha, alpha).ToArgb()
            Dim i As Integer
            For i = 0 To MAX_PARTICLES - 1
                ' update position
                ' for this, we simply need to add on the
                ' offset of each vertex by the velocity
                m_vertices(i).X += dt * m_velocities(i).X
                m_vertices(i).Y += dt * m_velocities(i).Y
                m_vertices(i).Z += dt * m_velocities(i).Z
                ' update color
                m_vertices(i).Color = c
            Next

            ' Now copy the data into the graphics card.
            Using vbData As GraphicsStream = m_vb.Lock _
                    (0, 0, LockFlags.None)
                vbData.Write(m_vertices)
            End Using
            m_vb.Unlock()
        End If
    End Sub

    Private Sub m_vb_Created(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
End Class
