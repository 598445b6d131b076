' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library: the enumeration
' members the programs use. No DeviceType member is 0, since InitD3d returns 0 for failure;
' LockFlags.None and ColorSource.Material are 0, and mesh flags 0 mean 16-bit indices.

Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware = 1
        Reference = 2
    End Enum

    <Flags()> Public Enum CreateFlags
        SoftwareVertexProcessing = &H20
    End Enum

    Public Enum DepthFormat
        D16 = 80
    End Enum

    Public Enum SwapEffect
        Copy = 3
    End Enum

    Public Enum Format
        X8R8G8B8 = 22
    End Enum

    Public Enum LightType
        Point = 1
        Spot = 2
        Directional = 3
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    <Flags()> Public Enum LockFlags
        None = 0
    End Enum

    <Flags()> Public Enum MeshFlags
        OptimizeAttributeSort = &H2000000
        SimplifyFace = 2
    End Enum

    ' Flags: the position kind (Position, or PositionBlend1 with one blend weight), then the
    ' normal, the diffuse colour and the count of texture coordinate pairs.
    <Flags()> Public Enum VertexFormats
        Position = &H2
        PositionBlend1 = &H6
        Normal = &H10
        Diffuse = &H40
        Texture1 = &H100
        Texture2 = &H200
    End Enum

    Public Enum ColorSource
        Material = 0
        Color1 = 1
    End Enum

    Public Enum TextureAddress
        Clamp = 3
    End Enum

    Public Enum Pool
        [Default] = 0
        Managed = 1
    End Enum

    <Flags()> Public Enum Usage
        None = 0
        SoftwareProcessing = &H10
    End Enum

    Public Enum TextureFilter
        None = 0
        Point = 1
        Linear = 2
        GaussianQuad = 7
    End Enum

    Public Enum TextureArgument
        Current = 1
        TextureColor = 2
    End Enum

    Public Enum TextureOperation
        Modulate = 4
    End Enum

    Public Enum VertexBlend
        OneWeights = 1
        Tweening = 255
    End Enum

    Public Enum Cull
        None = 1
    End Enum

    Public Enum FillMode
        WireFrame = 2
        Solid = 3
    End Enum

    Public Enum FogMode
        Linear = 3
    End Enum

    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum

    Public Enum PrimitiveType
        TriangleStrip = 5
        TriangleFan = 6
    End Enum

    Public Enum DeclarationType
        Float3 = 2
    End Enum

    Public Enum DeclarationMethod
        [Default] = 0
    End Enum

    Public Enum DeclarationUsage
        Position = 0
        Normal = 3
        TextureCoordinate = 5
    End Enum

    Public Enum XFileFormat
        Text = 1
    End Enum

    Public Enum PlaybackType
        Once = 1
    End Enum

End Namespace
