' Stands in for the enumerations and flags of Managed DirectX 1.1 Direct3D that the program names.
' Values are those of Direct3D 9 and D3DX.

Namespace Microsoft.DirectX.Direct3D

    ''' <summary>
    ''' Only members the program names are defined, so other Direct3D values such as
    ''' DeviceType.Reference or Cull.Clockwise do not exist against this stub.
    ''' </summary>
    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()>
    Public Enum CreateFlags
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum

    Public Enum MultiSampleType
        None = 0
        TwoSamples = 2
        FourSamples = 4
        EightSamples = 8
        SixteenSamples = 16
    End Enum

    Public Enum Format
        Unknown = 0
        A8R8G8B8 = 21
        X8R8G8B8 = 22
        Dxt1 = &H31545844
        Dxt5 = &H35545844
    End Enum

    Public Enum DepthFormat
        Unknown = 0
        D24S8 = 75
        D24X8 = 77
        D16 = 80
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum PresentInterval
        One = 1
    End Enum

    Public Enum Cull
        None = 1
        CounterClockwise = 3
    End Enum

    Public Enum Blend
        Zero = 1
        One = 2
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum

    <Flags()>
    Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum PrimitiveType
        PointList = 1
        LineList = 2
        TriangleList = 4
        TriangleFan = 6
    End Enum

    Public Enum LightType
        Point = 1
        Directional = 3
    End Enum

    Public Enum TextureFilter
        None = 0
        Point = 1
        Linear = 2
        Anisotropic = 3
    End Enum

    Public Enum TextureStageStates
        ColorOperation = 1
        ColorArgument1 = 2
        ColorArgument2 = 3
        AlphaOperation = 4
        AlphaArgument1 = 5
        AlphaArgument2 = 6
        Constant = 32
    End Enum

    Public Enum TextureOperation
        Disable = 1
        SelectArg1 = 2
        Modulate = 4
    End Enum

    Public Enum TextureArgument
        Diffuse = 0
        TextureColor = 2
        Constant = 6
    End Enum

    Public Enum Pool
        [Default] = 0
        Managed = 1
    End Enum

    <Flags()>
    Public Enum Usage
        None = 0
        RenderTarget = 1
        [WriteOnly] = 8
        Dynamic = &H200
    End Enum

    <Flags()>
    Public Enum LockFlags
        None = 0
        Discard = &H2000
    End Enum

    Public Enum Filter
        None = 1
        Box = 5
    End Enum

    <Flags()>
    Public Enum SpriteFlags
        None = 0
        AlphaBlend = &H10
    End Enum

    Public Enum BackBufferType
        Mono = 0
    End Enum

    Public Enum ImageFileFormat
        Bmp = 0
        Jpg = 1
        Png = 3
    End Enum

    <Flags()>
    Public Enum VertexFormats
        None = 0
        Position = 2
        Transformed = 4
        Normal = &H10
        PointSize = &H20
        Diffuse = &H40
        Specular = &H80
        Texture1 = &H100
    End Enum

    <Flags()>
    Public Enum MeshFlags
        Use32Bit = 1
        Managed = &H220
    End Enum

End Namespace
