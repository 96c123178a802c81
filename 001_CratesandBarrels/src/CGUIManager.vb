' Builds a screen-space HUD from an XML layout and draws it over the scene. Initialize parses the
' layout into controls keyed by EControlName, loads one texture per image name, drops any control
' whose texture fails to load, and then creates a dynamic vertex buffer and, if asked, a radar.
' Each control supplies quads: BuildQuadList joins them into m_quads and gives each control a
' StartVertex, and UpdateBuffer copies them into the buffer. The m_bDirtyBuffer flag is set by
' Item, by control events and by device reset, and it makes Render rebuild and refill before
' drawing each control with its own texture. Dispose empties everything so Initialize can run
' again.
Imports System.IO
Imports MFCore
Imports MFCore.Globals
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class CGUIManager
    Inherits CRenderObject

    '#Region "Control Manager"

    Private m_Controls As New Dictionary(Of EControlName, CControl) 'All the controls for this presentation
    ''' <summary>
    ''' Rebuilt by BuildQuadList. Each quad is 6 vertices in the buffer, and a control's quads sit
    ''' together starting at its StartVertex.
    ''' </summary>
    Private m_quads As New List(Of CQuad) 'A collection of quads to render from the controls
    ''' <summary>
    ''' Set by Item, SetDirtyBuffer and OnResetDevice. Cleared only by UpdateBuffer.
    ''' </summary>
    Private m_bDirtyBuffer As Boolean 'True if the vertex buffer needs to be updated
    Private m_vb As VertexBuffer 'The vertex buffer for rendering
    ''' <summary>
    ''' Keyed by image name, so controls that use the same image share one texture. Render looks up
    ''' every control's texture here.
    ''' </summary>
    Private m_controlTextures As New Dictionary(Of String, Texture)
    ''' <summary>
    ''' Created only when Initialize gets useRadar. Every radar call checks it for Nothing first.
    ''' </summary>
    Private m_radar As CRadar
    Const MAX_VERTICES As Integer = 4096 '4096 / 6 = 682 quads

    ''' <summary>
    ''' An unknown control reads as 0 and writes to it are ignored. The buffer is marked dirty only
    ''' when the stored value differs, and since controls clamp, an out-of-range value is reassigned
    ''' every time. The games write both g_GUIManager(name) and g_GUIManager.Item(name).
    ''' </summary>
    Default Public Property Item(ByVal controlName As EControlName) As Integer
        Get
            If Me.m_Controls.ContainsKey(controlName) Then
                Return Me.m_Controls(controlName).value
            End If

            Return Nothing
        End Get
        Set(ByVal value As Integer)
            If Me.m_Controls.ContainsKey(controlName) Then
                If Me.m_Controls(controlName).value <> value Then
                    Me.m_Controls(controlName).value = value
                    Me.m_bDirtyBuffer = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the Name attribute from the layout. "PictureBox" selects Current_Weapon. Any unlisted
    ''' name becomes None, which AddControl treats as "no parent" and which is also the dictionary
    ''' key, so only one such control can be added.
    ''' </summary>
    Private Function GetEName(ByVal name As String) As EControlName
        Select Case name
            Case "ProgressBar_Hull"
                Return EControlName.ProgressBar_Hull
            Case "ProgressBar_Shields"
                Return EControlName.ProgressBar_Shields
            Case "Score"
                Return EControlName.Score
            Case "PictureBox"
                Return EControlName.Current_Weapon
            Case "Ammo"
                Return EControlName.Ammo
            Case "Timer"
                Return EControlName.Timer
            Case Else
                Return EControlName.None
        End Select

    End Function

    ''' <summary>
    ''' The file is first opened as a Bitmap, which is disposed in Finally, so a missing or
    ''' unreadable file fails before Direct3D is called. Any exception returns False and leaves the
    ''' cache unchanged.
    ''' </summary>
    Private Function LoadTexture(ByRef device As Device, ByVal texname As String) As Boolean
        'Makes it so when a new texture is loaded does not overload device
        If Me.m_controlTextures.ContainsKey(texname) Then Return True

        Dim bitmap As System.Drawing.Bitmap = Nothing
        Dim filename As String

        ' Built with Path.Combine because Bitmap does not map backslashes outside Windows.
        filename = Path.Combine(g_InstallDirectory, "media", "gui", texname & ".png")

        'Try loading as bitmap
        'Catch any issues and return false to exit function
        Try
            bitmap = New System.Drawing.Bitmap(filename)
            ' Size 0,0 takes the size from the file, with one mip level. The managed pool keeps
            ' the texture across device resets, so OnResetDevice does not reload it.
            Dim tex As Texture = TextureLoader.FromFile(device, filename, 0, 0, 1, 0, Format.A8R8G8B8, Pool.Managed, Filter.Box, Filter.Box, 0)
            Call Me.m_controlTextures.Add(texname, tex)

        Catch ex As Exception
            Return False

        Finally
            If bitmap IsNot Nothing Then
                bitmap.Dispose()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Nothing is created here. Initialize creates the buffer and textures, and it must run before
    ''' Render, which uses m_vb.
    ''' </summary>
    Public Overrides Sub OnCreateDevice(ByRef device As Microsoft.DirectX.Direct3D.Device)
    End Sub

    ''' <summary>
    ''' fileName is relative to media\gui under the install directory. Failed controls are removed
    ''' only after the loop because a Dictionary cannot change while it is being enumerated.
    ''' </summary>
    Public Sub Initialize(ByVal fileName As String, ByVal useRadar As Boolean)
        Dim device As Device = My.Globals.g_Device
        Me.ParseXML(g_InstallDirectory & "\media\gui\" & fileName)

        Dim badControls As New List(Of EControlName)

        For Each cont As CControl In Me.m_Controls.Values
            If Not Me.LoadTexture(device, cont.m_textureName) Then
                Call My.Globals.g_Console.AddMessage("Failed to load control texture: " & cont.m_textureName, EConsoleMessageType.Error)
                Call badControls.Add(cont.name)
            End If
        Next

        If badControls.Count > 0 Then
            For Each item As EControlName In badControls
                Call Me.m_Controls.Remove(item)
            Next
        End If

        ' Dynamic and write-only so that UpdateBuffer can lock it with Discard. It holds
        ' MAX_VERTICES transformed vertices, so m_quads.Count times 6 must stay within that.
        Me.m_vb = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), MAX_VERTICES * CustomVertex.TransformedColoredTextured.StrideSize, device, Usage.Dynamic Or Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Default)
        Me.m_bDirtyBuffer = True

        If useRadar Then
            Me.m_radar = New CRadar()
            Me.m_radar.OnCreateDevice(device)
        End If
    End Sub

    ''' <summary>
    ''' Marking the buffer dirty makes the next Render refill it after the device comes back.
    ''' </summary>
    Public Overrides Sub OnResetDevice(ByRef device As Device)
        If Not Me.m_radar Is Nothing Then
            Me.m_radar.OnResetDevice(device)
        End If

        Me.m_bDirtyBuffer = True
    End Sub

    Public Overrides Sub OnLostDevice()
        If Not Me.m_radar Is Nothing Then
            Me.m_radar.OnLostDevice()
        End If
    End Sub


    ''' <summary>
    ''' Also runs from OnDestroyDevice. Controls are cleared along with the texture cache because
    ''' Render expects every control's texture to be in that cache.
    ''' </summary>
    Public Sub Dispose()
        For Each tex As Texture In Me.m_controlTextures.Values
            Call tex.Dispose()
            tex = Nothing
        Next
        ' Emptied so that the next Initialize starts from no controls and loads its textures anew.
        Me.m_controlTextures.Clear()
        Me.m_Controls.Clear()
        Me.m_quads.Clear()

        If Me.m_vb IsNot Nothing Then
            Call Me.m_vb.Dispose()
        End If

        If Not Me.m_radar Is Nothing Then
            Me.m_radar.OnDestroyDevice()
            Me.m_radar = Nothing
        End If

    End Sub


    Public Overrides Sub OnDestroyDevice()
        Call Me.Dispose()
    End Sub

    ''' <summary>
    ''' Panels are always top level: Parent None gives them zdepth 0 in AddControl. No dirty handler
    ''' is attached to a panel.
    ''' </summary>
    Private Sub CreatePanel(ByVal name As String, ByVal position As Point, ByVal size As Size, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        Dim panel As New CPanel(rect, texFileName)
        panel.name = Me.GetEName(name)
        panel.Parent = EControlName.None
        Call Me.AddControl(panel.Parent, DirectCast(panel, CControl))
    End Sub

    ''' <summary>
    ''' barRect arrives from ParseXML already offset into screen coordinates.
    ''' </summary>
    Private Sub CreateProgressBar(ByVal name As String, ByVal panelName As String, ByVal position As Point, ByVal size As Size, ByVal barRect As Rectangle, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        Dim pb As New CProgressBar(rect, barRect, texFileName)
        pb.name = Me.GetEName(name)
        pb.Parent = Me.GetEName(panelName)
        ' A value change inside the bar raises SetDirtyBuffer, which marks this manager's buffer
        ' dirty.
        AddHandler pb.SetDirtyBuffer, AddressOf Me.SetDirtyBuffer
        Call Me.AddControl(pb.Parent, DirectCast(pb, CControl))
    End Sub

    Private Sub CreateScore(ByVal name As String, ByVal panelName As String, ByVal position As Point, ByVal size As Size, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        ' Seven red digits, so the score clamps at 9999999.
        Dim score As New CLEDDisplay(rect, texFileName, CLEDDisplay.ELEDColor.RED, 7)
        score.name = Me.GetEName(name)
        score.Parent = Me.GetEName(panelName)
        AddHandler score.SetDirtyBuffer, AddressOf Me.SetDirtyBuffer
        Call Me.AddControl(score.Parent, DirectCast(score, CControl))
    End Sub

    Private Sub CreatePictureBox(ByVal name As String, ByVal panelName As String, ByVal position As Point, ByVal size As Size, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        Dim pb As New CPictureBox(rect, texFileName)
        pb.name = Me.GetEName(name)
        pb.Parent = Me.GetEName(panelName)
        AddHandler pb.SetDirtyBuffer, AddressOf Me.SetDirtyBuffer
        Call Me.AddControl(pb.Parent, DirectCast(pb, CControl))
    End Sub

    Private Sub CreateAmmo(ByVal name As String, ByVal panelName As String, ByVal position As Point, ByVal size As Size, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        ' Three yellow digits, so ammo clamps at 999.
        Dim ammo As New CLEDDisplay(rect, texFileName, CLEDDisplay.ELEDColor.YELLOW, 3)
        ammo.name = Me.GetEName(name)
        ammo.Parent = Me.GetEName(panelName)
        AddHandler ammo.SetDirtyBuffer, AddressOf Me.SetDirtyBuffer
        Call Me.AddControl(ammo.Parent, DirectCast(ammo, CControl))
    End Sub

    Private Sub CreateTimer(ByVal name As String, ByVal panelName As String, ByVal position As Point, ByVal size As Size, ByVal texFileName As String)
        Dim rect As New Rectangle(position, size)
        Dim tmr As New CTimer(rect, texFileName)
        tmr.name = Me.GetEName(name)
        tmr.Parent = Me.GetEName(panelName)
        AddHandler tmr.SetDirtyBuffer, AddressOf Me.SetDirtyBuffer
        Call Me.AddControl(tmr.Parent, DirectCast(tmr, CControl))
    End Sub

    ''' <summary>
    ''' A child's parent must already be in m_Controls and must be a CPanel, so panels must come
    ''' before their children in the layout. Otherwise the lookup or cast throws and ParseXML stops
    ''' there. Each child raises its panel's NumControls, and the quad list is rebuilt after every
    ''' addition.
    ''' </summary>
    Private Sub AddControl(ByVal parent As EControlName, ByRef c As CControl)
        If parent = EControlName.None Then
            c.zdepth = 0
        Else
            c.zdepth = 1
            With DirectCast(Me.m_Controls(parent), CPanel)
                .NumControls += 1
            End With
        End If

        Call Me.m_Controls.Add(c.name, c)
        Call Me.BuildQuadList()
    End Sub

    ''' <summary>
    ''' Lays out panel quads first and every other control after them. Example: a one-quad panel
    ''' followed by a seven-digit score gives the score StartVertex 6. The list is rebuilt whenever
    ''' the buffer is dirty, because a progress bar's quad count switches between 1 and 2 as its
    ''' value changes.
    ''' </summary>
    Private Sub BuildQuadList()
        Me.m_quads.Clear()
        '"Panel" objects go first in quadList
        For Each c As CControl In Me.m_Controls.Values
            If c.m_controlClass = CControl.EControlClass.Panel Then
                c.StartVertex = Me.m_quads.Count * 6
                Call Me.m_quads.AddRange(c.Quads)
            End If
        Next

        'Then add everything else into quadList
        For Each c As CControl In Me.m_Controls.Values
            If c.m_controlClass <> CControl.EControlClass.Panel Then
                c.StartVertex = Me.m_quads.Count * 6
                Call Me.m_quads.AddRange(c.Quads)
            End If
        Next

    End Sub

    Private Sub UpdateBuffer()
        ' Discard hands back fresh memory, so the whole quad list is rewritten from vertex 0 in
        ' the order that BuildQuadList used for StartVertex.
        Dim s As GraphicsStream = Me.m_vb.Lock(0, 0, LockFlags.Discard)

        For idx As Integer = 0 To Me.m_quads.Count - 1
            Call s.Write(Me.m_quads(idx).Vertices)
        Next
        Me.m_vb.Unlock()
        s.Dispose()
        Me.m_bDirtyBuffer = False
    End Sub

    Public Overrides Sub Render(ByRef device As Microsoft.DirectX.Direct3D.Device)
        ' Rebuilding before drawing keeps each StartVertex matched to the buffer contents.
        If Me.m_bDirtyBuffer Then
            Call Me.BuildQuadList()
            Call Me.UpdateBuffer()
        End If

        'Render floating GUI
        device.VertexFormat = CustomVertex.TransformedColoredTextured.Format
        ' The HUD is pretransformed, alpha-blended and drawn without culling or depth writes so
        ' that it lies over the scene. The old state is restored below.
        device.RenderState.CullMode = Cull.None
        device.RenderState.ZBufferWriteEnable = False
        device.RenderState.AlphaBlendEnable = True
        device.RenderState.SourceBlend = Blend.SourceAlpha
        device.RenderState.DestinationBlend = Blend.InvSourceAlpha

        device.SetStreamSource(0, Me.m_vb, 0, CustomVertex.TransformedColoredTextured.StrideSize)
        For Each c As CControl In Me.m_Controls.Values
            device.SetTexture(0, Me.m_controlTextures(c.m_textureName))
            ' Each quad is two triangles, so 2 × Quads.Count primitives are drawn from
            ' StartVertex. Draw order follows m_Controls enumeration.
            device.DrawPrimitives(PrimitiveType.TriangleList, c.StartVertex, 2 * c.Quads.Count)
        Next

        ' Culling, depth writes and the texture binding are restored before the radar draws.
        device.RenderState.CullMode = Cull.CounterClockwise
        device.VertexFormat = CustomVertex.PositionColored.Format
        device.RenderState.ZBufferWriteEnable = True
        device.SetTexture(0, Nothing)

        If Not Me.m_radar Is Nothing Then
            Me.m_radar.Render(device)
        End If

    End Sub

    'Needs to read all important GUI data from a properly formed XML file
    Private Sub ParseXML(ByVal xmlFile As String)
        ' Reads each Control element's Class and Name, then the attributes of the Params elements
        ' met before the first end tag, and creates the control at that point. Only PanelName is
        ' cleared for each Params. Other values, including Class and Name, carry over from the
        ' previous Control when they are omitted.
        Dim reader As System.Xml.XmlTextReader = Nothing
        Dim barHeight, barWidth, barX, barY As Integer
        Dim counter As Integer
        Dim cClass, cName, texFileName, panelName As String
        Dim cHeight, cPosX, cPosY, cWidth As Integer
        Dim fontImage As String

        'Open the XML file with reader
        'Loop through the XML file and set the values
        Try
            reader = New System.Xml.XmlTextReader(xmlFile)
            ' No external resources are resolved while reading.
            reader.XmlResolver = Nothing
            reader.WhitespaceHandling = Xml.WhitespaceHandling.None
            counter = 0
            cClass = ""
            cName = ""
            texFileName = ""
            panelName = ""
            fontImage = ""

            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Control" Then
                        counter = 0
                        While counter < reader.AttributeCount
                            reader.MoveToAttribute(counter)
                            If reader.Name = "Class" Then
                                cClass = reader.Value
                            End If
                            If reader.Name = "Name" Then
                                cName = reader.Value
                            End If
                            counter += 1
                        End While
                        While reader.NodeType <> Xml.XmlNodeType.EndElement
                            reader.Read()
                            If reader.NodeType = Xml.XmlNodeType.Element Then
                                If reader.Name = "Params" Then
                                    panelName = ""
                                    counter = 0
                                    While counter < reader.AttributeCount
                                        reader.MoveToAttribute(counter)
                                        Select Case reader.Name
                                            Case "Image"
                                                texFileName = reader.Value
                                            Case "X"
                                                ' ReadContentAsInt throws on non-integer text, which
                                                ' ends the whole parse in the Catch. Controls
                                                ' created before that point remain.
                                                cPosX = reader.ReadContentAsInt()
                                            Case "Y"
                                                cPosY = reader.ReadContentAsInt()
                                            Case "Width"
                                                cWidth = reader.ReadContentAsInt()
                                            Case "Height"
                                                cHeight = reader.ReadContentAsInt()
                                            ' Color is accepted but not used.
                                            Case "Color"
                                            Case "BarX"
                                                barX = reader.ReadContentAsInt()
                                            Case "BarY"
                                                barY = reader.ReadContentAsInt()
                                            Case "BarWidth"
                                                barWidth = reader.ReadContentAsInt()
                                            Case "BarHeight"
                                                barHeight = reader.ReadContentAsInt()
                                            Case "PanelName"
                                                panelName = reader.Value
                                            Case "FontImage"
                                                fontImage = reader.Value
                                        End Select
                                        counter += 1
                                    End While

                                End If
                            End If
                        End While
                        Select Case cClass
                            Case "Panel"
                                Call Me.CreatePanel(cName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), texFileName)
                            Case "ProgressBar"
                                ' BarX and BarY are relative to the control: X=10 with BarX=4 puts
                                ' the fill at x=14.
                                Call Me.CreateProgressBar(cName, panelName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), New Rectangle(barX + cPosX, barY + cPosY, barWidth, barHeight), texFileName)
                            Case "LEDDisplay"
                                ' Only the names Score and Ammo build an LED display. Any other
                                ' name is skipped.
                                If cName = "Score" Then
                                    Call Me.CreateScore(cName, panelName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), texFileName)
                                ElseIf cName = "Ammo" Then
                                    Call Me.CreateAmmo(cName, panelName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), texFileName)
                                End If
                            Case "PictureBox"
                                Call Me.CreatePictureBox(cName, panelName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), texFileName)
                            Case "Timer"
                                Call Me.CreateTimer(cName, panelName, New Point(cPosX, cPosY), New Size(cWidth, cHeight), texFileName)
                        End Select
                    End If
                End If
            End While
        Catch ex As Exception
            ' The Catch swallows the exception, so the reader is still closed below.
            Call My.Globals.g_Console.AddMessage("Error parsing XML file: " & xmlFile, EConsoleMessageType.Error)
        End Try

        If Not reader Is Nothing Then
            Call reader.Close()
        End If

    End Sub

    ''' <summary>
    ''' Handler for the SetDirtyBuffer events of controls.
    ''' </summary>
    Public Sub SetDirtyBuffer()
        Me.m_bDirtyBuffer = True
    End Sub

    Public Overrides Sub OnFrameUpdate()
        ' Only the hull bar is updated here. Other values are set through Item.
        Me.Item(EControlName.ProgressBar_Hull) = My.Globals.g_player.Health

        If Not Me.m_radar Is Nothing Then
            Call Me.m_radar.OnFrameUpdate()
        End If
    End Sub
    Friend Sub DrawRadar(ByVal device As Device)
        If Not Me.m_radar Is Nothing Then
            Call Me.m_radar.DrawRadar(device)
        End If
    End Sub

    Public x As Integer

End Class
