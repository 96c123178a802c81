' Stands in for Managed DirectX 1.1 Direct3D and D3DX (Microsoft.DirectX.Direct3D): device,
' manager, resources and structures. Nothing is drawn: the device and resources keep the state and
' data the program gives them, so that it runs without a graphics card.
Imports System.Runtime.InteropServices

Namespace Microsoft.DirectX.Direct3D

    Public Class DeviceLostException
        Inherits Exception

        Public Sub New()
            MyBase.New("The device has been lost.")
        End Sub
    End Class

    ''' <summary>
    ''' One default adapter in an X8R8G8B8 display mode; caps report hardware transform and
    ''' lighting, directional lights and linear filtering, and only MultiSampleType.None.
    ''' </summary>
    Public NotInheritable Class Manager

        Private Shared m_adapters As New AdapterListCollection

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Adapters() As AdapterListCollection
            Get
                Return m_adapters
            End Get
        End Property

        ''' <summary>
        ''' Ignores the adapter and device type and builds the same caps on every call, whereas
        ''' Direct3D reports the caps of the installed hardware.
        ''' </summary>
        Public Shared Function GetDeviceCaps(ByVal adapter As Integer, ByVal deviceType As DeviceType) As Caps
            Return New Caps(True)
        End Function

        Public Shared Function CheckDeviceMultiSampleType(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal surfaceFormat As Format, _
                                                          ByVal windowed As Boolean, ByVal multiSampleType As MultiSampleType, _
                                                          ByRef result As Integer, ByRef qualityLevels As Integer) As Boolean
            result = 0
            If multiSampleType = MultiSampleType.None Then
                qualityLevels = 1
                Return True
            End If
            qualityLevels = 0
            Return False
        End Function

        ''' <summary>
        ''' Every format combination is accepted here, whereas Direct3D returns false for a depth
        ''' format that the adapter cannot pair with the render-target format.
        ''' </summary>
        Public Shared Function CheckDepthStencilMatch(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal adapterFormat As Format, _
                                                      ByVal renderTargetFormat As Format, ByVal depthStencilFormat As DepthFormat) As Boolean
            Return True
        End Function
    End Class

    Public Class AdapterListCollection

        Private m_default As New AdapterInformation(0)

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As AdapterInformation
            Get
                If index <> 0 Then Throw New ArgumentOutOfRangeException("index")
                Return m_default
            End Get
        End Property

        Public ReadOnly Property [Default]() As AdapterInformation
            Get
                Return m_default
            End Get
        End Property
    End Class

    Public Class AdapterInformation

        Private m_adapter As Integer

        Friend Sub New(ByVal adapter As Integer)
            m_adapter = adapter
        End Sub

        Public ReadOnly Property Adapter() As Integer
            Get
                Return m_adapter
            End Get
        End Property

        ''' <summary>
        ''' Gives X8R8G8B8 whatever the desktop is set to, with no size or refresh rate, whereas
        ''' Direct3D reports the adapter's actual current mode.
        ''' </summary>
        Public ReadOnly Property CurrentDisplayMode() As DisplayMode
            Get
                Dim mode As New DisplayMode
                mode.Format = Format.X8R8G8B8
                Return mode
            End Get
        End Property
    End Class

    Public Structure DisplayMode
        Public Format As Format
    End Structure

    Public Structure Caps
        Private m_deviceCaps As DeviceCaps
        Private m_vertexProcessingCaps As VertexProcessingCaps
        Private m_textureFilterCaps As FilterCaps

        Friend Sub New(ByVal hardware As Boolean)
            m_deviceCaps = New DeviceCaps(hardware)
            m_vertexProcessingCaps = New VertexProcessingCaps(True)
            m_textureFilterCaps = New FilterCaps(True, False)
        End Sub

        Public ReadOnly Property DeviceCaps() As DeviceCaps
            Get
                Return m_deviceCaps
            End Get
        End Property

        Public ReadOnly Property VertexProcessingCaps() As VertexProcessingCaps
            Get
                Return m_vertexProcessingCaps
            End Get
        End Property

        Public ReadOnly Property TextureFilterCaps() As FilterCaps
            Get
                Return m_textureFilterCaps
            End Get
        End Property

        ''' <summary>
        ''' This value and MaxAnisotropy below are fixed at 8 and 1 here, whereas Direct3D reports
        ''' the device's own limits.
        ''' </summary>
        Public ReadOnly Property MaxActiveLights() As Integer
            Get
                Return 8
            End Get
        End Property

        Public ReadOnly Property MaxAnisotropy() As Integer
            Get
                Return 1
            End Get
        End Property
    End Structure

    Public Structure DeviceCaps
        Private m_hardwareTransformAndLight As Boolean

        Friend Sub New(ByVal hardwareTransformAndLight As Boolean)
            m_hardwareTransformAndLight = hardwareTransformAndLight
        End Sub

        Public ReadOnly Property SupportsHardwareTransformAndLight() As Boolean
            Get
                Return m_hardwareTransformAndLight
            End Get
        End Property
    End Structure

    Public Structure VertexProcessingCaps
        Private m_directionalLights As Boolean

        Friend Sub New(ByVal directionalLights As Boolean)
            m_directionalLights = directionalLights
        End Sub

        Public ReadOnly Property SupportsDirectionalLights() As Boolean
            Get
                Return m_directionalLights
            End Get
        End Property
    End Structure

    Public Structure FilterCaps
        Private m_linear As Boolean
        Private m_anisotropic As Boolean

        Friend Sub New(ByVal linear As Boolean, ByVal anisotropic As Boolean)
            m_linear = linear
            m_anisotropic = anisotropic
        End Sub

        Public ReadOnly Property SupportsMagnifyLinear() As Boolean
            Get
                Return m_linear
            End Get
        End Property

        Public ReadOnly Property SupportsMinifyLinear() As Boolean
            Get
                Return m_linear
            End Get
        End Property

        Public ReadOnly Property SupportsMagnifyAnisotropic() As Boolean
            Get
                Return m_anisotropic
            End Get
        End Property

        Public ReadOnly Property SupportsMinifyAnisotropic() As Boolean
            Get
                Return m_anisotropic
            End Get
        End Property
    End Structure

    Public Class PresentParameters
        Public Property Windowed As Boolean
        Public Property SwapEffect As SwapEffect
        Public Property EnableAutoDepthStencil As Boolean
        Public Property MultiSample As MultiSampleType
        Public Property MultiSampleQuality As Integer
        Public Property AutoDepthStencilFormat As DepthFormat
        Public Property DeviceWindow As System.Windows.Forms.Control
        Public Property BackBufferCount As Integer
        Public Property BackBufferFormat As Format
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property PresentationInterval As PresentInterval
    End Class

    Public Structure Viewport
        Public X As Integer
        Public Y As Integer
        Public Width As Integer
        Public Height As Integer
        Public MinZ As Single
        Public MaxZ As Single
    End Structure

    Public Structure Material
        Private m_diffuse As Color
        Private m_ambient As Color

        Public Property Diffuse() As Color
            Get
                Return m_diffuse
            End Get
            Set(ByVal value As Color)
                m_diffuse = value
            End Set
        End Property

        Public Property Ambient() As Color
            Get
                Return m_ambient
            End Get
            Set(ByVal value As Color)
                m_ambient = value
            End Set
        End Property
    End Structure

    Public Class Light
        Public Property Type As LightType = LightType.Point
        Public Property Direction As Vector3
        Public Property Position As Vector3
        Public Property Diffuse As Color
        Public Property Enabled As Boolean
    End Class

    Public Class LightsCollection
        Private m_lights As New Dictionary(Of Integer, Light)

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Light
            Get
                If Not m_lights.ContainsKey(index) Then
                    m_lights(index) = New Light
                End If
                Return m_lights(index)
            End Get
        End Property
    End Class

    Public Class Transforms
        Public Property World As Matrix = Matrix.Identity
        Public Property View As Matrix = Matrix.Identity
        Public Property Projection As Matrix = Matrix.Identity

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Render states with Direct3D's defaults. Ambient and AmbientColor are the same state.
    ''' </summary>
    Public Class RenderStateManager
        Public Property Lighting As Boolean = True
        Public Property ZBufferEnable As Boolean = True
        Public Property ZBufferWriteEnable As Boolean = True
        Public Property CullMode As Cull = Cull.CounterClockwise
        Public Property AlphaBlendEnable As Boolean
        Public Property SourceBlend As Blend = Blend.One
        Public Property DestinationBlend As Blend = Blend.Zero
        Public Property AmbientColor As Integer
        Public Property PointSize As Single = 1.0F

        Friend Sub New()
        End Sub

        Public Property Ambient() As Color
            Get
                Return Color.FromArgb(AmbientColor)
            End Get
            Set(ByVal value As Color)
                AmbientColor = value.ToArgb()
            End Set
        End Property
    End Class

    Public Class SamplerStateManager
        Public Property MinFilter As TextureFilter = TextureFilter.Point
        Public Property MagFilter As TextureFilter = TextureFilter.Point
        Public Property MipFilter As TextureFilter = TextureFilter.None
        Public Property MaxAnisotropy As Integer = 1

        Friend Sub New()
        End Sub
    End Class

    Public Class SamplerStateManagerCollection
        Private m_samplers As New Dictionary(Of Integer, SamplerStateManager)

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As SamplerStateManager
            Get
                If Not m_samplers.ContainsKey(index) Then
                    m_samplers(index) = New SamplerStateManager
                End If
                Return m_samplers(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A windowed device on a control. It keeps transforms, render and sampler states, lights,
    ''' material, vertex format and a viewport the size of the control's client area; Reset
    ''' returns them to their defaults, as a real reset does. Draw calls draw nothing.
    ''' </summary>
    Public Class Device
        Implements IDisposable

        Private m_renderWindow As System.Windows.Forms.Control
        Private m_presentParameters As PresentParameters
        Private m_transform As Transforms
        Private m_renderState As RenderStateManager
        Private m_samplerState As SamplerStateManagerCollection
        Private m_lights As LightsCollection
        Private m_material As Material
        Private m_vertexFormat As VertexFormats
        Private m_viewport As Viewport
        Private m_disposed As Boolean

        Public Event DeviceLost As EventHandler
        Public Event DeviceReset As EventHandler
        Public Event Disposing As EventHandler

        ''' <summary>
        ''' Adapter, device type and behavior flags are ignored, only the first parameter set is
        ''' kept, and nothing is validated, whereas Direct3D throws when it cannot create a device
        ''' with the given settings.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As System.Windows.Forms.Control, _
                       ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
            m_renderWindow = renderWindow
            m_presentParameters = presentationParameters(0)
            SetDefaultState()
        End Sub

        Private Sub SetDefaultState()
            m_transform = New Transforms
            m_renderState = New RenderStateManager
            m_samplerState = New SamplerStateManagerCollection
            m_lights = New LightsCollection
            m_material = New Material
            m_vertexFormat = VertexFormats.None
            m_viewport = New Viewport
            m_viewport.Width = m_renderWindow.ClientSize.Width
            m_viewport.Height = m_renderWindow.ClientSize.Height
            m_viewport.MinZ = 0.0F
            m_viewport.MaxZ = 1.0F
        End Sub

        Public ReadOnly Property Transform() As Transforms
            Get
                Return m_transform
            End Get
        End Property

        Public ReadOnly Property RenderState() As RenderStateManager
            Get
                Return m_renderState
            End Get
        End Property

        Public ReadOnly Property SamplerState() As SamplerStateManagerCollection
            Get
                Return m_samplerState
            End Get
        End Property

        Public ReadOnly Property Lights() As LightsCollection
            Get
                Return m_lights
            End Get
        End Property

        Public Property Material() As Material
            Get
                Return m_material
            End Get
            Set(ByVal value As Material)
                m_material = value
            End Set
        End Property

        Public Property VertexFormat() As VertexFormats
            Get
                Return m_vertexFormat
            End Get
            Set(ByVal value As VertexFormats)
                m_vertexFormat = value
            End Set
        End Property

        Public Property Viewport() As Viewport
            Get
                Return m_viewport
            End Get
            Set(ByVal value As Viewport)
                m_viewport = value
            End Set
        End Property

        Public ReadOnly Property Disposed() As Boolean
            Get
                Return m_disposed
            End Get
        End Property

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        ''' <summary>
        ''' Never throws here, whereas Direct3D's Present throws DeviceLostException once the device
        ''' has been lost.
        ''' </summary>
        Public Sub Present()
        End Sub

        ''' <summary>
        ''' These texture, texture-stage and stream settings are dropped rather than stored like the
        ''' other device state, so nothing can read them back.
        ''' </summary>
        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As BaseTexture)
        End Sub

        Public Sub SetTextureStageState(ByVal stage As Integer, ByVal state As TextureStageStates, ByVal value As Integer)
        End Sub

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
        End Sub

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer, ByVal stride As Integer)
        End Sub

        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
        End Sub

        Public Sub DrawUserPrimitives(ByVal primitiveType As PrimitiveType, ByVal primitiveCount As Integer, ByVal vertexStreamZeroData As Object)
        End Sub

        ''' <summary>
        ''' The device is never lost here: result is 0 (D3D_OK).
        ''' </summary>
        Public Function CheckCooperativeLevel(ByRef result As Integer) As Boolean
            result = 0
            Return True
        End Function

        ''' <summary>
        ''' Raises DeviceLost, takes the new parameters, returns the state to its defaults and
        ''' raises DeviceReset.
        ''' </summary>
        Public Sub Reset(ByVal ParamArray presentationParameters() As PresentParameters)
            RaiseEvent DeviceLost(Me, EventArgs.Empty)
            m_presentParameters = presentationParameters(0)
            SetDefaultState()
            RaiseEvent DeviceReset(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A surface of the back buffer's size (the client area when the parameters give none).
        ''' </summary>
        Public Function GetBackBuffer(ByVal swapChain As Integer, ByVal backBuffer As Integer, ByVal backBufferType As BackBufferType) As Surface
            Dim width As Integer = m_presentParameters.BackBufferWidth
            Dim height As Integer = m_presentParameters.BackBufferHeight
            If width = 0 Then width = m_renderWindow.ClientSize.Width
            If height = 0 Then height = m_renderWindow.ClientSize.Height
            Return New Surface(width, height, m_presentParameters.BackBufferFormat)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_disposed Then Return
            RaiseEvent Disposing(Me, EventArgs.Empty)
            m_disposed = True
        End Sub
    End Class

    Public MustInherit Class Resource
        Implements IDisposable

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class BaseTexture
        Inherits Resource
    End Class

    Public Structure SurfaceDescription
        Public Width As Integer
        Public Height As Integer
        Public Format As Format
    End Structure

    Public Class Texture
        Inherits BaseTexture

        Private m_width As Integer
        Private m_height As Integer
        Private m_format As Format

        ''' <summary>
        ''' The device, level count, usage and pool are ignored, and no texel memory exists; the
        ''' texture only remembers its top-level size and format.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal numLevels As Integer, _
                       ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            m_width = width
            m_height = height
            m_format = format
        End Sub

        Private Function GetLevelDescription(ByVal level As Integer) As SurfaceDescription
            Dim desc As New SurfaceDescription
            desc.Width = Math.Max(1, m_width >> level)
            desc.Height = Math.Max(1, m_height >> level)
            desc.Format = m_format
            Return desc
        End Function

        ''' <summary>
        ''' Any level is accepted, and past the last mip level the size bottoms out at 1 by 1,
        ''' whereas Direct3D rejects a level that the texture does not have.
        ''' </summary>
        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            Dim desc As SurfaceDescription = GetLevelDescription(level)
            Return New Surface(desc.Width, desc.Height, desc.Format)
        End Function
    End Class

    Public Class Surface
        Inherits Resource

        Private m_description As SurfaceDescription

        Friend Sub New(ByVal width As Integer, ByVal height As Integer, ByVal format As Format)
            m_description.Width = width
            m_description.Height = height
            m_description.Format = format
        End Sub

        Public ReadOnly Property Description() As SurfaceDescription
            Get
                Return m_description
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Opens the image file and keeps its size; a missing file throws.
    ''' </summary>
    Public NotInheritable Class TextureLoader

        Private Sub New()
        End Sub

        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            Return FromFile(device, srcFile, 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Box, Filter.Box, 0)
        End Function

        ''' <summary>
        ''' A width or height of 0 takes the file's.
        ''' </summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String, ByVal width As Integer, ByVal height As Integer, _
                                        ByVal mipLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, _
                                        ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            Using stream As IO.FileStream = IO.File.OpenRead(srcFile)
                Return FromStream(device, stream, width, height, usage, format, pool)
            End Using
        End Function

        Public Shared Function FromStream(ByVal device As Device, ByVal stream As IO.Stream) As Texture
            Return FromStream(device, stream, 0, 0, Usage.None, Format.Unknown, Pool.Managed)
        End Function

        Private Shared Function FromStream(ByVal device As Device, ByVal stream As IO.Stream, ByVal width As Integer, ByVal height As Integer, _
                                           ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool) As Texture
            Dim size As Size = ReadImageSize(stream)
            If width = 0 Then width = size.Width
            If height = 0 Then height = size.Height
            ' An unknown format becomes A8R8G8B8 whatever the file holds, whereas D3DX takes the
            ' file's own format; mip levels, filters and color key are also ignored, and no pixels
            ' are read.
            If format = Format.Unknown Then format = Format.A8R8G8B8
            Return New Texture(device, width, height, 1, usage, format, pool)
        End Function

        ''' <summary>
        ''' DDS sizes come from the header; other images are read by System.Drawing.
        ''' </summary>
        Private Shared Function ReadImageSize(ByVal stream As IO.Stream) As Size
            Dim start As Long = stream.Position
            Dim header(19) As Byte
            Dim count As Integer = stream.Read(header, 0, 20)
            If count = 20 AndAlso header(0) = AscW("D"c) AndAlso header(1) = AscW("D"c) AndAlso header(2) = AscW("S"c) AndAlso header(3) = AscW(" "c) Then
                Return New Size(BitConverter.ToInt32(header, 16), BitConverter.ToInt32(header, 12))
            End If
            stream.Position = start
            Using img As Image = Image.FromStream(stream)
                Return img.Size
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Writes a black image file of the surface's size.
    ''' </summary>
    Public NotInheritable Class SurfaceLoader

        Private Sub New()
        End Sub

        Public Shared Sub Save(ByVal destFile As String, ByVal destFormat As ImageFileFormat, ByVal srcSurface As Surface)
            Dim desc As SurfaceDescription = srcSurface.Description
            Dim imageFormat As Imaging.ImageFormat
            Select Case destFormat
                Case ImageFileFormat.Bmp
                    imageFormat = Imaging.ImageFormat.Bmp
                Case ImageFileFormat.Jpg
                    imageFormat = Imaging.ImageFormat.Jpeg
                ' Every format other than Bmp and Jpg, DDS included, is written as PNG here,
                ' whereas D3DX writes each in its own file format.
                Case Else
                    imageFormat = Imaging.ImageFormat.Png
            End Select
            Using bmp As New Bitmap(desc.Width, desc.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Black)
                End Using
                Using fs As IO.FileStream = IO.File.Create(destFile)
                    bmp.Save(fs, imageFormat)
                End Using
            End Using
        End Sub
    End Class

    Public Class RenderToSurface
        Implements IDisposable

        ''' <summary>
        ''' Renders nothing, so a surface used between BeginScene and EndScene stays unchanged,
        ''' whereas D3DX draws that scene into the surface.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal format As Format, _
                       ByVal depthStencil As Boolean, ByVal depthStencilFormat As DepthFormat)
        End Sub

        Public Sub BeginScene(ByVal surface As Surface, ByVal viewport As Viewport)
        End Sub

        Public Sub EndScene(ByVal mipFilter As Filter)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Font
        Implements IDisposable

        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Sprite
        Implements IDisposable

        Public Sub New(ByVal device As Device)
        End Sub

        Public Sub Begin(ByVal flags As SpriteFlags)
        End Sub

        Public Sub Draw(ByVal srcTexture As Texture, ByVal srcRectangle As Rectangle, ByVal center As Vector3, ByVal position As Vector3, ByVal color As Color)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
