' Sprays 25 grey points out of an origin in a spread around a given direction, pulls them down
' along Z by a gravity setting and fades them out over their lifetime. The constructor picks a
' random direction for each point, sets the timing fields and creates a vertex buffer on the
' global device. OnFrameUpdate integrates velocity and position, recolours the points and uploads
' them to that buffer. Render then draws the buffer with lighting off and alpha blending on.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class CParticleCone
    Inherits CVisualEffect

    Private Const MAX_PARTICLES As Integer = 25
    Private m_vertices() As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
    Private m_velocities() As Microsoft.DirectX.Vector3
    Private m_vb As VertexBuffer

    Public Sub New(ByVal origin As Microsoft.DirectX.Vector3, ByVal vecNormal As Microsoft.DirectX.Vector3, ByVal speed As Single, ByVal lifetime As Single)
        Dim i As Integer
        ReDim m_vertices(25)
        ReDim m_velocities(25)

        For i = 0 To MAX_PARTICLES - 1
            ' Each direction first tilts vecNormal about the X axis by an angle from Random(-45,
            ' 45), then spins it about vecNormal by an angle from Random(0, 359), converting
            ' degrees with C_PI / 180. Rotations keep the vector's length, so each velocity is
            ' speed times the length of vecNormal.
            Dim vec As Vector3 = Vector3.TransformCoordinate(vecNormal, Matrix.RotationX(C_PI * Random(-45, 45) / 180))
            vec = Vector3.TransformCoordinate(vec, Matrix.RotationAxis(vecNormal, C_PI * Random(0, 359) / 180))

            m_vertices(i) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored
            m_vertices(i).Position = origin
            m_velocities(i) = speed * vec
        Next i

        m_startTime = g_elapsedTime
        m_EndTime = m_startTime + lifetime
        m_lastUpdateTime = m_startTime
        m_Position = origin
        ' The buffer has room for exactly MAX_PARTICLES vertices and is created on g_Device in the
        ' default pool.
        m_vb = New VertexBuffer(GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionColored), MAX_PARTICLES * Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.StrideSize, g_Device, Usage.None, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format, Pool.Default)
    End Sub

    Public Overrides Sub OnCreateDevice(ByRef device As Device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
        m_vb.Dispose()
        m_vb = Nothing
    End Sub

    Public Overrides Sub OnLostDevice()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Device)
    End Sub

    Public Overrides Sub Render(ByRef device As Device)
        With device
            .RenderState.PointSize = 2
            ' Lighting is turned off so each vertex colour is drawn as it is. The previous
            ' lighting value is saved here and restored after the draw.
            Dim oldLightingMode As Boolean = device.RenderState.Lighting
            .RenderState.Lighting = False
            .RenderState.AlphaBlendEnable = True
            .SetTexture(0, Nothing)
            .Transform.World = Matrix.Identity
            .SetStreamSource(0, m_vb, 0, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.StrideSize)
            .VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format
            .DrawPrimitives(PrimitiveType.PointList, 0, MAX_PARTICLES)
            .RenderState.PointSize = 1
            .RenderState.Lighting = oldLightingMode
        End With
    End Sub

    Public Overrides Sub OnFrameUpdate()
        ' Returning here skips the buffer upload once removal has been flagged.
        If g_elapsedTime > m_EndTime Then
            m_BRemoveMe = True
            Return
        End If
        Dim dt As Single = g_deltaTime

        ' Alpha is the remaining share of the lifetime times 255, on a fixed grey of 64. Example:
        ' a 2 second life with 0.5 seconds left gives CInt(0.25 * 255) = 64.
        Dim alpha As Integer = CInt((m_EndTime - g_elapsedTime) / (m_EndTime - m_startTime) * 255)
        Dim c As Integer = Color.FromArgb(alpha, 64, 64, 64).ToArgb()
        Dim gravStrength As Single = 0.5F * g_config.GetSkillSetting("sk_gravity")
        Dim i As Integer
        For i = 0 To MAX_PARTICLES - 1

            ' Gravity changes the velocity before the position step, so each frame's move already
            ' includes that frame's pull. Example: an sk_gravity of 800 and a 0.01 second frame
            ' take 0.5 * 800 * 0.01 = 4 off the Z velocity.
            m_velocities(i).Z -= gravStrength * g_deltaTime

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
    End Sub

End Class
