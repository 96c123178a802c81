' Renders a small radar panel in two steps. DrawRadar draws the world and object blips, scaled by
' m_RadarScale, into an off-screen 220×116 texture through an orthographic camera centred on the
' player. Render then draws that texture as an alpha-blended sprite near the lower-right corner of
' the screen. The render target and its texture live in the default pool, so OnLostDevice drops
' them and OnResetDevice makes them again. The mesh and sprite last until OnDestroyDevice.
Imports MFCore
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectSound
Imports System.Drawing

Public Class CRadar
    Inherits CRenderObject
    Private m_radarColor As Color
    Private m_MeshBox As Mesh
    Private m_RadarScale As Single
    Private m_renderTexture As Texture
    Private m_renderSurface As Surface
    ''' <summary>
    ''' Draws into m_renderSurface, which is the top level of m_renderTexture, and uses its own
    ''' 16-bit depth buffer.
    ''' </summary>
    Private m_rts As RenderToSurface
    Private Const RadarHeight As Integer = 116
    Private Const RadarWidth As Integer = 220
    Private m_Rectangle As Rectangle
    Private m_Sprite As Sprite
    Private m_Material As Material

    ''' <summary>
    ''' Makes the blip box, the sprite and the material, and puts the radar 10 pixels from the
    ''' bottom-right corner of the viewport. CGUIManager.Initialize makes the radar after the last
    ''' device reset, so this also makes the render target through OnResetDevice.
    ''' </summary>
    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        m_radarColor = Color.FromArgb(160, 0, 24, 0)
        ' At 0.05 the 220-pixel view spans 4400 world units, a little more than C_WORLDSIZE.
        m_RadarScale = 0.05F
        ' A blip is 60 units across, three pixels once scaled.
        m_MeshBox = Mesh.Box(device, 60, 60, 60)
        m_Sprite = New Sprite(device)
        m_Material = New Material()
        m_Rectangle = New Rectangle(0, 0, RadarWidth, RadarHeight)
        ' The position is in screen pixels: on an 800×600 viewport the panel's top-left corner
        ' lands at (800 - 220 - 10, 600 - 116 - 10) = (570, 474).
        m_Position = New Vector3(device.Viewport.Width - RadarWidth - 10, device.Viewport.Height - RadarHeight - 10, 0)
        Me.OnResetDevice(device)
    End Sub

    Public Overrides Sub OnDestroyDevice()
        If Not (m_rts Is Nothing) Then
            m_rts.Dispose()
        End If
        If Not (m_renderTexture Is Nothing) Then
            m_renderTexture.Dispose()
        End If
        If Not (m_renderSurface Is Nothing) Then
            m_renderSurface.Dispose()
        End If
        If Not (m_MeshBox Is Nothing) Then
            m_MeshBox.Dispose()
        End If
        If Not (m_Sprite Is Nothing) Then
            m_Sprite.Dispose()
        End If
    End Sub

    Public Overrides Sub OnLostDevice()
        ' The target and texture are in the default pool, so they go before a reset, which makes
        ' them again.
        m_rts.Dispose()
        m_renderSurface.Dispose()
        m_renderTexture.Dispose()
    End Sub

    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
        m_rts = New RenderToSurface(device, RadarWidth, RadarHeight, Format.A8R8G8B8, True, DepthFormat.D16)
        m_renderTexture = New Texture(device, RadarWidth, RadarHeight, 1, Usage.RenderTarget, Format.A8R8G8B8, Pool.Default)
        m_renderSurface = m_renderTexture.GetSurfaceLevel(0)

    End Sub

    Public Overrides Sub Render(ByRef device As Direct3D.Device)
        m_Sprite.Begin(SpriteFlags.AlphaBlend)
        ' Shows whatever DrawRadar last drew into the texture, using the full 220×116 source
        ' rectangle unscaled at m_Position.
        m_Sprite.Draw(m_renderTexture, m_Rectangle, New Vector3(0, 0, 0), m_Position, Color.White)
        m_Sprite.End()
    End Sub

    Friend Sub DrawRadar(ByRef device As Direct3D.Device)

        ' The viewport covers the whole target, and the orthographic projection below is the same
        ' 220×116 size, so one view unit maps to one texel.
        Dim radarView As New Direct3D.Viewport
        radarView.Width = CRadar.RadarWidth
        radarView.Height = CRadar.RadarHeight
        radarView.MaxZ = 1

        Me.m_rts.BeginScene(Me.m_renderSurface, radarView)

        ' The clear colour has alpha 160, so the panel stays see-through when the sprite draws it
        ' with alpha blending.
        device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, m_radarColor, 1.0F, 0)
        device.Transform.Projection = Matrix.OrthoRH(CRadar.RadarWidth, CRadar.RadarHeight, 0.0F, 4000.0F)
        ' The eye sits 300 world units along +X from the player and looks back along -X with Z up.
        ' Both points are scaled by m_RadarScale to match the scaled world matrix, so the player
        ' stays at the panel centre with the eye 15 view units away.
        device.Transform.View = Matrix.LookAtRH(Me.m_RadarScale * (g_player.m_Position + New Vector3(300, 0, 0)), Me.m_RadarScale * (g_player.m_Position - New Vector3(1, 0, 0)), New Vector3(0, 0, 1))
        device.Transform.World = Matrix.Scaling(Me.m_RadarScale, Me.m_RadarScale, Me.m_RadarScale)
        device.RenderState.Lighting = False
        device.RenderState.Ambient = Color.White
        g_world.DrawRadar(device)

        ' Clearing texture stage 0 leaves the blips untextured, so their colour comes from the lit
        ' material.
        device.SetTexture(0, Nothing)

        device.RenderState.Lighting = True

        Me.m_Material.Ambient = Color.CornflowerBlue
        Me.m_Material.Diffuse = Color.CornflowerBlue
        device.Material = Me.m_Material
        device.VertexFormat = VertexFormats.Diffuse Or VertexFormats.Position
        ' With row vectors the translation is applied before the scaling, so the player's position
        ' is scaled too and lands where the camera is centred.
        device.Transform.World = Matrix.Translation(g_player.m_Position) * Matrix.Scaling(Me.m_RadarScale, Me.m_RadarScale, Me.m_RadarScale)
        Me.m_MeshBox.DrawSubset(0)
        g_ObjectManager.DrawRadar(device, Me.m_MeshBox, Matrix.Scaling(Me.m_RadarScale, Me.m_RadarScale, Me.m_RadarScale))
        ' Restores a white material and turns lighting off, so the blue blip material isn't left
        ' set for later drawing.
        Me.m_Material.Ambient = Color.White
        Me.m_Material.Diffuse = Color.White
        device.Material = Me.m_Material
        device.RenderState.Lighting = False
        Me.m_rts.EndScene(Filter.None)

    End Sub
End Class
