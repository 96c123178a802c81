' Collectible power-up drawn as a pulsing starburst with its type icon on top. It is ethereal, so
' touching it collects it instead of blocking. TakeDamage forwards collision damage to Destroyed,
' which grants the power-up only when the toucher is the player and then removes the object.
' Precache builds one shared quad and loads the starburst and per-type textures once. If a load
' fails, graphics stay marked unloaded and new power-ups remove themselves.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports MFCore


Public Class CPowerUp
    Inherits CInteractingObject

    Public ReadOnly Property PowerUpType() As EPowerUpType
        Get
            Return m_powerupType
        End Get
    End Property
    Public Overrides ReadOnly Property Model() As CModel
        Get
            Return Nothing
        End Get
    End Property
    Public Sub New(ByVal powerupType As EPowerUpType, ByVal Optional sizeScale As Single = 1.0F, ByVal Optional duration As Integer = 10)
        'set flag so that there isn't collision with this
        m_bodyType = EBodyType.ETHEREAL
        m_appearanceOnRadar = EAppearanceOnRadar.Reward

        m_powerupType = powerupType
        ' Random start for the pulse; "/" is floating division in Visual Basic, so a draw of 12
        ' gives 1.2.
        m_starburstScale = Random(6, 18) / 10
        If m_graphicsLoaded Then
            ' The radius is half the scaled quad edge, e.g. a sizeScale of 1.5 gives 1.5 × 64 / 2
            ' = 48.
            m_radius = sizeScale * POWERUP_SIZE / 2
        Else
            ' Retries loading when graphics are not ready; if that still fails, the object is
            ' flagged for removal instead of drawing without textures.
            Precache()
            If m_graphicsLoaded Then
                m_radius = sizeScale * POWERUP_SIZE / 2
            Else
                m_BRemoveMe = True
            End If
        End If

        m_matrixScale = Matrix.Scaling(sizeScale, sizeScale, sizeScale)
        m_powerupDuration = duration
    End Sub


    Public Overrides Sub Destroyed(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType)
        If Not attacker Is Nothing Then
            ' Only a player collects; any other attacker just removes the power-up.
            If TypeOf attacker Is CPlayer Then
                g_BaseForm.m_activeGame.GivePlayerPowerup(m_powerupType)
            End If
        End If
        m_BRemoveMe = True
    End Sub

    Public Overrides Sub IHitSomething(ByVal victim As CInteractingObject, ByVal vecHitNormal As Microsoft.DirectX.Vector3, ByVal vecHitPoint As Microsoft.DirectX.Vector3, ByVal objectType As ECollidedObjectType)
    End Sub


    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub
    Public Overrides Sub OnDestroyDevice()
    End Sub
    Public Overrides Sub OnLostDevice()
    End Sub
    Public Overrides Sub OnResetDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' The starburst uses the constant size scale times the pulsing scale; translation comes
        ' last so scaling happens about the quad's own centre.
        device.Transform.World = m_matrixScale * Matrix.Scaling(m_starburstScale, m_starburstScale, m_starburstScale) * Matrix.Translation(m_Position)

        ' Vertex format and lighting are saved and restored so this unlit textured draw does not
        ' leak state into later renders.
        Dim saveVertexFormat As VertexFormats = device.VertexFormat
        Dim saveLighting As Boolean = device.RenderState.Lighting

        device.RenderState.Lighting = False
        device.VertexFormat = CustomVertex.PositionTextured.Format
        device.SetTexture(0, m_starburstTexture)
        ' Two triangles from the shared six-vertex list.
        device.DrawUserPrimitives(PrimitiveType.TriangleList, 2, m_vertices)

        ' The icon skips the pulse and is shifted 1 along X, off the starburst's plane, so the two
        ' quads do not share depth.
        device.Transform.World = m_matrixScale * Matrix.Translation(m_Position.X + 1.0F, m_Position.Y, m_Position.Z)
        ' Requires a texture loaded by Precache for this type, since indexing a Dictionary throws
        ' on a missing key.
        device.SetTexture(0, m_powerupTextures(m_powerupType))
        device.DrawUserPrimitives(PrimitiveType.TriangleList, 2, m_vertices)


        device.VertexFormat = saveVertexFormat
        device.RenderState.Lighting = saveLighting
    End Sub


    Public Overrides Function TakeDamage(ByVal attacker As CInteractingObject, ByVal damageType As EDamageType, ByVal damageAmount As Integer) As Boolean
        ' Only collision damage collects; other damage types are ignored, and False is returned
        ' either way.
        If damageType = EDamageType.DAMAGE_COLLISION Then
            Destroyed(attacker, damageType)
        End If

        Return False
    End Function


    Public Overrides Sub OnFrameUpdate()
        UpdatePosition()

        ' The pulse changes by one unit of scale per unit of g_deltaTime.
        m_starburstScale += m_starburstScaleDirection * g_deltaTime

        ' Bounces between 0.8 and 1.8. For example, 1.75 plus a delta of 0.1 gives 1.85, which is
        ' clamped to 1.8 and flips to shrinking. A random start below 0.8 snaps up to 0.8 on the
        ' first update.
        If m_starburstScale > 1.8 Then
            m_starburstScale = 1.8
            m_starburstScaleDirection = -1
        ElseIf m_starburstScale < 0.8 Then
            m_starburstScale = 0.8
            m_starburstScaleDirection = 1
        End If

        m_collisionTested = False
    End Sub


    Private m_powerupType As EPowerUpType

    Private Shared m_starburstTexture As Texture
    Private m_starburstScale As Single
    Private m_starburstScaleDirection As Integer = 1

    Private m_powerupExpireWarningTime As Single
    Private m_powerupExpireTime As Single

    'value of powerup
    Private m_powerupValue As Integer
    Private m_powerupDuration As Integer

    Private Const POWERUP_SIZE As Integer = 64
    Private m_matrixScale As Matrix
    ''' <summary>
    ''' Six vertices forming the two triangles of one square, shared by all power-ups.
    ''' </summary>
    Private Shared m_vertices(5) As CustomVertex.PositionTextured
    Private Shared m_graphicsLoaded As Boolean = False
    ''' <summary>
    ''' One texture per power-up type, filled by Precache.
    ''' </summary>
    Private Shared m_powerupTextures As Dictionary(Of EPowerUpType, Texture) = New Dictionary(Of EPowerUpType, Texture)

    Public Shared Sub Precache()
        ' The starburst texture doubles as the loaded marker, so a successful load happens only
        ' once.
        If m_starburstTexture Is Nothing Then
            Dim error_path As String = ""

            ' Assumed loaded up front and cleared below if any file fails.
            m_graphicsLoaded = True

            ' The square lies in the plane x = 0 and spans -32 to 32 in Y and Z for the size of
            ' 64; texture coordinate (0, 0) sits at the -Y, +Z corner.
            Dim halfSize As Single = POWERUP_SIZE / 2

            Dim vTopLeft As CustomVertex.PositionTextured = New CustomVertex.PositionTextured( _
                0.0F, -halfSize, halfSize, 0.0F, 0.0F)
            Dim vTopRight As CustomVertex.PositionTextured = New CustomVertex.PositionTextured( _
                0.0F, halfSize, halfSize, 1.0F, 0.0F)
            Dim vBottomRight As CustomVertex.PositionTextured = New CustomVertex.PositionTextured( _
                0.0F, halfSize, -halfSize, 1.0F, 1.0F)
            Dim vBottomLeft As CustomVertex.PositionTextured = New CustomVertex.PositionTextured( _
                0.0F, -halfSize, -halfSize, 0.0F, 1.0F)

            ' Triangles are top-left, bottom-right, bottom-left and top-left, top-right,
            ' bottom-right.
            m_vertices(0) = vTopLeft
            m_vertices(1) = vBottomRight
            m_vertices(2) = vBottomLeft
            m_vertices(3) = vTopLeft
            m_vertices(4) = vTopRight
            m_vertices(5) = vBottomRight

            Dim texture_path As String = ""
            Dim bmp As Bitmap = Nothing

            Try
                ' Built with Path.Combine because Bitmap does not map backslashes outside Windows.
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "starburst.png")
                ' Opening a Bitmap first makes a missing or unreadable file throw here, while
                ' texture_path still names that file for the error message.
                bmp = New Bitmap(texture_path)
                m_starburstTexture = TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0)
                bmp.Dispose()
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "gunsakimbo.png")
                bmp = New Bitmap(texture_path)
                m_powerupTextures.Add(EPowerUpType.GunsAkimbo, TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0))
                bmp.Dispose()
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "timebonus.png")
                bmp = New Bitmap(texture_path)
                m_powerupTextures.Add(EPowerUpType.TimeBonus, TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0))
                bmp.Dispose()
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "bigballs.png")
                bmp = New Bitmap(texture_path)
                m_powerupTextures.Add(EPowerUpType.BigBalls, TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0))
                bmp.Dispose()
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "multipleballs.png")
                bmp = New Bitmap(texture_path)
                m_powerupTextures.Add(EPowerUpType.MultipleBalls, TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0))
                bmp.Dispose()
                texture_path = Path.Combine(g_InstallDirectory, "media", "powerups", "bigpaddle.png")
                bmp = New Bitmap(texture_path)
                m_powerupTextures.Add(EPowerUpType.BigPaddle, TextureLoader.FromFile(g_Device, texture_path, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0))
                bmp.Dispose()

            Catch e As Exception
                ' Any exception stops loading the remaining files; the path being tried at that
                ' moment is kept for the report.
                error_path = texture_path
            Finally
                ' Releases a bitmap left open when an exception interrupted a load.
                If bmp IsNot Nothing Then
                    bmp.Dispose()
                End If
            End Try

            If error_path <> "" Then
                ' Reports the failure on the console and marks graphics unloaded, so constructors
                ' flag new power-ups for removal.
                g_Console.AddMessage("Could not load/find: " & error_path, MFCore.EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If
        End If
    End Sub

End Class
