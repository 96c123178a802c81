Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' Draws a string as textured quads cut from a shared bitmap font, centred horizontally on its
''' position and scaled over 2.5 seconds.
''' </summary>
Friend Class CGiantMessage
    Inherits CRenderObject
    Private m_vertices() As Direct3D.CustomVertex.PositionTextured
    Private Shared m_messageTexture As Microsoft.DirectX.Direct3D.Texture
    Private m_xPos As Single = 10
    Private Shared m_graphicsLoaded As Boolean = False
    Private m_glyphCount As Integer
    Private m_scaleFactor As Single = 1
    Private m_startScale As Single = 1
    Private m_endScale As Single = 1
    Private m_startScaleTime As Single

    'Holds all our glyph edges
    Private Shared m_glyphEdges As New List(Of Integer)

    ''' <summary>
    ''' A message at the world origin, which every game's camera looks toward.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal startScale As Single, ByVal endScale As Single)
        Me.New(message, New Vector3(0, 0, 0), startScale, endScale)
    End Sub

    Public Sub New(ByVal message As String, ByVal position As Vector3, Optional ByVal startScale As Single = 1, Optional ByVal endScale As Single = 1)

        Dim i As Integer
        Dim messageLength As Integer

        Dim glyphUs(messageLength - 1) As System.Drawing.PointF
        Dim xPos As Single
        Dim glyphSpans(messageLength - 1) As System.Drawing.PointF

        Dim glyphU As System.Drawing.PointF
        Dim glyphSpan As System.Drawing.PointF

        Dim charCode As Integer
        Dim halfHeight As Single
        Dim glyphIndex As Integer

        Dim tempVerts(3) As Direct3D.CustomVertex.PositionTextured

        Me.m_Position = position
        m_scaleFactor = startScale
        m_startScale = startScale
        m_endScale = endScale
        m_startScaleTime = g_elapsedTime

        ' If the shared font fails to load, the message marks itself for removal instead of
        ' drawing.
        If m_graphicsLoaded = False Then
            'No need to load this multiple times - Here we will precache the export data so we can specify which bitmap character to use
            'rather than having to calculate it frame-by-frame in ::Render
            Precache()
            If m_graphicsLoaded = False Then
                m_BRemoveMe = True
                Exit Sub
            End If
        End If

        ' An empty message builds no vertices and is removed.
        messageLength = message.Length
        If messageLength = 0 Then
            m_BRemoveMe = True
            Exit Sub
        End If

        'When reading our text file, all the characters are stored as CAPS,
        'therefore transform our message to upper-case so we can find all characters
        message = message.ToUpper

        'Store our extents and individual char widths
        ReDim glyphUs(messageLength - 1)
        ReDim glyphSpans(messageLength - 1) 'The x-positions defining the ends of each character

        'Look for each character in our bitmap
        For i = 0 To messageLength - 1
            charCode = Asc(message.Chars(i))
            glyphU.X = 0
            glyphU.Y = 0
            glyphSpan.X = 0
            glyphSpan.Y = 0
            ' m_glyphCount counts drawn glyphs, with spaces taken back off, so the vertex array
            ' holds exactly six vertices per visible character.
            m_glyphCount += 1
            Select Case charCode
                'Numbers
                Case 48 To 57
                    ' '0' (48) uses entries 0 and 1, and '9' uses 9 and 10.
                    glyphU.X = m_glyphEdges(charCode - 48)
                    glyphU.Y = m_glyphEdges(charCode - 48 + 1)
                    glyphSpan.X = xPos
                    ' xPos adds up glyph widths in pixels, so glyphSpan.X and glyphSpan.Y are this character's
                    ' left and right edges on a single line.
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

                    'CAPS
                Case 65 To 90
                    ' 'A' (65) maps to entry 65 - 55 = 10, so 'Z' uses entries 35 and 36.
                    glyphU.X = m_glyphEdges(charCode - 55)
                    glyphU.Y = m_glyphEdges(charCode - 55 + 1)
                    glyphSpan.X = xPos
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

                    'punctions
                    'full stop .
                Case 46
                    glyphU.X = m_glyphEdges(36)
                    glyphU.Y = m_glyphEdges(37)
                    glyphSpan.X = xPos
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

                    'Space
                Case 32
                    ' -1 keeps the space out of the quad loop while still advancing 16 pixels.
                    glyphU.X = -1
                    glyphU.Y = -1
                    glyphSpan.X = xPos
                    xPos += 16
                    glyphSpan.Y = xPos
                    m_glyphCount -= 1

                    'Exclamation
                Case 33
                    glyphU.X = m_glyphEdges(37)
                    glyphU.Y = m_glyphEdges(38)
                    glyphSpan.X = xPos
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

                    'Colon
                Case 58
                    glyphU.X = m_glyphEdges(38)
                    ' The colon's right edge is fixed at 596 rather than read from the file.
                    glyphU.Y = 596
                    glyphSpan.X = xPos
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

                    'Default to space if we don't have the char
                Case Else
                    glyphU.X = m_glyphEdges(33)
                    glyphU.Y = m_glyphEdges(34)
                    glyphSpan.X = xPos
                    xPos += glyphU.Y - glyphU.X
                    glyphSpan.Y = xPos

            End Select

            ' Dividing by 600 turns pixel columns into U coordinates between 0 and 1, which
            ' assumes the boundaries lie within 600 pixels.
            glyphU.X = glyphU.X / 600
            glyphU.Y = glyphU.Y / 600
            glyphUs(i) = glyphU
            glyphSpans(i) = glyphSpan

        Next i

        'Finally create our vertices
        ReDim m_vertices(6 * m_glyphCount - 1)

        'Fit to the screen
        halfHeight = 12  'get the top left corner for a width of 800 screen
        glyphIndex = 0

        ' Subtracting half the total width centres the line. A 200 pixel message spans -100 to
        ' 100.
        xPos = xPos / 2  'HALF THE WIDTH TO ALLOW FOR CENTER ALIGNMENT
        For i = 0 To messageLength - 1
            If glyphUs(i).X > 0 Then
                'Need to add another face, vertical expansion
                tempVerts(3) = New Direct3D.CustomVertex.PositionTextured(100, glyphSpans(i).X - xPos, halfHeight, glyphUs(i).X, 0)
                tempVerts(2) = New Direct3D.CustomVertex.PositionTextured(100, glyphSpans(i).Y - xPos, halfHeight, glyphUs(i).Y, 0)
                tempVerts(1) = New Direct3D.CustomVertex.PositionTextured(100, glyphSpans(i).Y - xPos, -halfHeight, glyphUs(i).Y, 1)
                tempVerts(0) = New Direct3D.CustomVertex.PositionTextured(100, glyphSpans(i).X - xPos, -halfHeight, glyphUs(i).X, 1)

                ' Two triangles, 3-1-0 and 3-2-1, share the 3-1 diagonal. glyphIndex counts only drawn
                ' glyphs, so it stays in step with m_glyphCount.
                m_vertices(6 * glyphIndex) = tempVerts(3)
                m_vertices(6 * glyphIndex + 1) = tempVerts(1)
                m_vertices(6 * glyphIndex + 2) = tempVerts(0)
                m_vertices(6 * glyphIndex + 3) = tempVerts(3)
                m_vertices(6 * glyphIndex + 4) = tempVerts(2)
                m_vertices(6 * glyphIndex + 5) = tempVerts(1)
                glyphIndex += 1
            End If
        Next i

        m_removeOnRestart = True

    End Sub

    ''' <summary>
    ''' Loads the texture and the 39 glyph edges once. It needs g_Device to exist already. On any
    ''' failure, the failing path is logged and m_graphicsLoaded is set to False.
    ''' </summary>
    Friend Shared Sub Precache()
        Dim path As String = ""
        Dim failedPath As String = ""


        If m_messageTexture Is Nothing Then
            m_graphicsLoaded = True

            Dim bmp As System.Drawing.Bitmap
            Dim reader As System.IO.StreamReader = Nothing

            bmp = Nothing

            Try
                'Load our bitmap
                ' Built with Path.Combine because Bitmap does not map backslashes outside Windows.
                path = System.IO.Path.Combine(MFCore.Globals.g_InstallDirectory, "media", "gui", "bitmapfont.png")
                bmp = New System.Drawing.Bitmap(path)
                m_messageTexture = TextureLoader.FromFile(g_Device, path, 0, 0, 1, Direct3D.Usage.None, Direct3D.Format.A8R8G8B8, Direct3D.Pool.Managed, Direct3D.Filter.Box, Direct3D.Filter.Box, 0)
                bmp.Dispose()

                'Load the glyph edges
                path = MFCore.Globals.g_InstallDirectory & "\media\gui\bitmapfont.txt"
                reader = FileIO.FileSystem.OpenTextFileReader(path)

                Dim i As Integer
                ' read each line until we reach the end of the file
                For i = 0 To 38
                    ' Each line is converted to Integer; a non-numeric line throws and is reported
                    ' through the Catch.
                    m_glyphEdges.Add(reader.ReadLine)
                Next i

            Catch ex As Exception
                failedPath = path
            Finally
                If bmp Is Nothing = False Then
                    bmp.Dispose()
                End If

                If reader Is Nothing = False Then
                    reader.Close()
                End If

            End Try

            If failedPath <> "" Then
                g_Console.AddMessage("Could not load/find: " & failedPath, MFCore.EConsoleMessageType.Error)
                m_graphicsLoaded = False
            End If

        End If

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

        ' Set the transformation matrices
        device.Transform.World = Matrix.Scaling(m_scaleFactor, m_scaleFactor, m_scaleFactor) * Matrix.Translation(m_Position)

        ' set renderstate to alpha blend
        Dim oldVertexFormat As Microsoft.DirectX.Direct3D.VertexFormats = device.VertexFormat
        Dim oldLighting As Boolean = device.RenderState.Lighting
        Dim oldAlphaBlend As Boolean = device.RenderState.AlphaBlendEnable
        device.RenderState.AlphaBlendEnable = True
        device.RenderState.Lighting = False

        'Draw
        device.VertexFormat = Direct3D.CustomVertex.PositionTextured.Format
        device.SetTexture(0, m_messageTexture)
        ' Two triangles per visible character matches the six vertices built for each one.
        device.DrawUserPrimitives(Direct3D.PrimitiveType.TriangleList, m_glyphCount * 2, m_vertices)

        'Restore vertex format
        device.VertexFormat = oldVertexFormat
        device.RenderState.Lighting = oldLighting
        device.RenderState.AlphaBlendEnable = oldAlphaBlend


    End Sub

    Public Overrides Sub OnFrameUpdate()
        ' The scale is interpolated from m_startScale at creation time to m_endScale 2.5 seconds
        ' later.
        m_scaleFactor = LinearInterpolate(m_startScaleTime, g_elapsedTime, m_startScaleTime + 2.5, m_startScale, m_endScale)
        ' The cap holds a growing message at m_endScale once that time has passed.
        If m_scaleFactor > m_endScale Then
            m_scaleFactor = m_endScale
        End If
    End Sub


End Class
