' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library, and a plain one:
' the device is a software device that keeps every state it is given and counts the primitives
' drawn in each scene, computing no pixels of the scene. So that a person sees the program run,
' Clear fills a back buffer the size of the device window's client area (or the size the
' presentation parameters give), Font.DrawText writes on it, and Present copies it into the
' window. A Hardware device fails as on a machine without Direct3D hardware; Reference succeeds.

Imports System.Windows.Forms

Namespace Microsoft.DirectX.Direct3D

    Public Class PresentParameters
        Public Property AutoDepthStencilFormat As DepthFormat
        Public Property EnableAutoDepthStencil As Boolean
        Public Property BackBufferFormat As Format
        Public Property BackBufferCount As Integer
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property Windowed As Boolean
        Public Property DeviceWindow As Control
        Public Property SwapEffect As SwapEffect
    End Class

    Public Structure DeviceCreationParameters
        Public AdapterOrdinal As Integer
    End Structure

    Public Structure DisplayMode
        Public Format As Format
    End Structure

    Public Class AdapterInformation
        Public ReadOnly Property CurrentDisplayMode() As DisplayMode
            Get
                Return New DisplayMode With {.Format = Format.X8R8G8B8}
            End Get
        End Property
    End Class

    ' one adapter, with a 32-bit display mode
    Public Class Manager
        Public Class AdapterList
            Default Public ReadOnly Property Item(ByVal index As Integer) As AdapterInformation
                Get
                    Return New AdapterInformation
                End Get
            End Property
        End Class

        Public Shared ReadOnly Property Adapters() As AdapterList
            Get
                Return New AdapterList
            End Get
        End Property
    End Class

    Public Structure Material
        Public Diffuse As Color
        Public Ambient As Color
        Public Specular As Color
        Public Emissive As Color
        Public SpecularSharpness As Single
    End Structure

    Public Class Light
        Public Type As LightType
        Public Diffuse As Color
        Public Specular As Color
        Public Direction As Vector3
        Public Position As Vector3
        Public Attenuation0 As Single
        Public Falloff As Single
        Public Range As Single
        Public InnerConeAngle As Single
        Public OuterConeAngle As Single
        Public Enabled As Boolean
    End Class

    Public Class RenderStates
        Public Property Lighting As Boolean
        Public Property Ambient As Color
        Public Property FogEnable As Boolean
        Public Property FogColor As Color
        Public Property FogStart As Single
        Public Property FogEnd As Single
        Public Property FogVertexMode As FogMode
        Public Property VertexBlend As VertexBlend
        Public Property TweenFactor As Single
        Public Property CullMode As Cull
        Public Property FillMode As FillMode
        Public Property SpecularEnable As Boolean
        Public Property AmbientMaterialSource As ColorSource
        Public Property DiffuseMaterialSource As ColorSource
        Public Property EmissiveMaterialSource As ColorSource
        Public Property SpecularMaterialSource As ColorSource
        Public Property AlphaBlendEnable As Boolean
        Public Property SourceBlend As Blend
        Public Property DestinationBlend As Blend
    End Class

    Public Class Transforms
        Public Property World As Matrix
        Public Property World1 As Matrix
        Public Property View As Matrix
        Public Property Projection As Matrix
    End Class

    Public Class Sampler
        Public Property AddressU As TextureAddress
        Public Property AddressV As TextureAddress
        Public Property AddressW As TextureAddress
        Public Property MagFilter As TextureFilter
    End Class

    Public Class TextureStage
        Public Property ColorArgument1 As TextureArgument
        Public Property ColorArgument2 As TextureArgument
        Public Property ColorOperation As TextureOperation
    End Class

    ' eight lights or texture stages: Item(i) is the same object each time
    Public Class StateCollection(Of T As New)
        Private ReadOnly Members() As T = Enumerable.Range(0, 8).Select(Function(i) New T).ToArray()

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Members(index)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Members.Length
            End Get
        End Property
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly Parameters As PresentParameters
        Private ReadOnly Textures(7) As BaseTexture
        Private BackBuffer As Bitmap
        Private StreamData As VertexBuffer
        ' primitives drawn since BeginScene, and in the last finished scene
        Private PrimitivesDrawn As Integer
        Friend LastScenePrimitives As Integer
        Friend Disposed As Boolean

        Public ReadOnly Property RenderState As New RenderStates
        Public ReadOnly Property Transform As New Transforms
        Public ReadOnly Property Lights As New StateCollection(Of Light)
        Public ReadOnly Property SamplerState As New StateCollection(Of Sampler)
        Public ReadOnly Property TextureState As New StateCollection(Of TextureStage)
        Public Property Material As Material
        Public Property VertexFormat As VertexFormats

        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindowHandle As IntPtr, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
            If deviceType <> DeviceType.Reference Then
                Throw New NotSupportedException("No Direct3D hardware device is available on this machine.")
            End If
            Parameters = presentationParameters(0)
        End Sub

        Public ReadOnly Property PresentationParameters() As PresentParameters
            Get
                Return Parameters
            End Get
        End Property

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As BaseTexture)
            Textures(stage) = texture
        End Sub

        Friend Function GetTexture(ByVal stage As Integer) As BaseTexture
            Return Textures(stage)
        End Function

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer, ByVal stride As Integer)
            Me.StreamData = streamData
        End Sub

        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
            DrawFaces(primitiveCount)
        End Sub

        Friend Sub DrawFaces(ByVal count As Integer)
            PrimitivesDrawn += count
        End Sub

        Public Sub BeginScene()
            PrimitivesDrawn = 0
        End Sub

        Public Sub EndScene()
            LastScenePrimitives = PrimitivesDrawn
        End Sub

        ' Fills the back buffer with the colour; depth and stencil are not kept.
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            If (flags And ClearFlags.Target) <> 0 Then
                Using g As Graphics = Graphics.FromImage(Surface())
                    g.Clear(color)
                End Using
            End If
        End Sub

        ' the back buffer, made again when the window's size has changed
        Friend Function Surface() As Bitmap
            Dim size As Size = Parameters.DeviceWindow.ClientSize
            If Parameters.BackBufferWidth > 0 Then size = New Size(Parameters.BackBufferWidth, Parameters.BackBufferHeight)
            If BackBuffer Is Nothing OrElse BackBuffer.Size <> size Then
                BackBuffer = New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height))
            End If
            Return BackBuffer
        End Function

        Public Sub Present()
            PresentTo(Parameters.DeviceWindow)
        End Sub

        ' into the window with this handle instead of the device window
        Public Sub Present(ByVal overrideWindowHandle As IntPtr)
            PresentTo(Control.FromHandle(overrideWindowHandle))
        End Sub

        Private Sub PresentTo(ByVal window As Control)
            Using g As Graphics = window.CreateGraphics()
                g.DrawImageUnscaled(Surface(), 0, 0)
            End Using
        End Sub

        Public Sub EvictManagedResources()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
    End Class

    Public Class VertexBuffer
        Friend ReadOnly Data() As Byte

        Public Sub New(ByVal device As Device, ByVal sizeOfBufferInBytes As Integer, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            ReDim Data(sizeOfBufferInBytes - 1)
        End Sub

        ' copies an array of vertex structures into the buffer at lockAtOffset
        Public Sub SetData(ByVal data As Object, ByVal lockAtOffset As Integer, ByVal flags As LockFlags)
            Dim bytes() As Byte = GraphicsStream.ArrayBytes(CType(data, Array))
            Array.Copy(bytes, 0, Me.Data, lockAtOffset, bytes.Length)
        End Sub
    End Class

    ' Only a parameter type: the programs pass Nothing.
    Public Class Sprite
    End Class

    Public Class Font
        Implements IDisposable

        Private ReadOnly Owner As Device
        Private ReadOnly TextFont As System.Drawing.Font

        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
            Owner = device
            TextFont = font
        End Sub

        ' writes the text on the device's back buffer with its top left corner at (x, y)
        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal color As Color) As Integer
            Using g As Graphics = Graphics.FromImage(Owner.Surface()), b As New SolidBrush(color)
                g.DrawString(text, TextFont, b, x, y)
                Return CInt(g.MeasureString(text, TextFont).Height)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ColorOperator
        ' each of A, R, G and B from source1 (s = 0) to source2 (s = 1)
        Public Shared Function Lerp(ByVal source1 As Color, ByVal source2 As Color, ByVal s As Single) As Color
            Return Color.FromArgb(CInt(source1.A + (CInt(source2.A) - source1.A) * s), CInt(source1.R + (CInt(source2.R) - source1.R) * s), _
                CInt(source1.G + (CInt(source2.G) - source1.G) * s), CInt(source1.B + (CInt(source2.B) - source1.B) * s))
        End Function
    End Class

End Namespace
