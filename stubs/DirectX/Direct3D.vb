' Stand-in for Managed DirectX's Direct3D (Microsoft.DirectX.Direct3D): only the types and members
' that ModeLib uses. A renderer is not rebuilt here: buffers hold their data, state setters
' keep what they get, and draw calls draw nothing.
Imports System.Drawing

Namespace Direct3D
    Public Enum Pool
        [Default]
    End Enum
    Public Enum SwapEffect
        Discard
    End Enum
    Public Enum DepthFormat
        D16
    End Enum
    Public Enum DeviceType
        Hardware
    End Enum
    Public Enum CreateFlags
        SoftwareVertexProcessing
    End Enum
    Public Enum Cull
        None
    End Enum
    Public Enum FillMode
        Point
        WireFrame
        Solid
    End Enum
    Public Enum LightType
        Point
    End Enum
    <Flags> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum
    Public Enum TextureOperation
        Modulate
        SelectArg1
    End Enum
    Public Enum TextureArgument
        TextureColor
        Current
    End Enum
    Public Enum PrimitiveType
        TriangleStrip
    End Enum
    Public Enum VertexFormats
        PositionNormalTextured
    End Enum

    Public Class CustomVertex
        Public Structure PositionNormalTextured
            Public X As Single, Y As Single, Z As Single
            Public Nx As Single, Ny As Single, Nz As Single
            Public Tu As Single, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.PositionNormalTextured
        End Structure
    End Class

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Structure Material
        Public Ambient As Color
        Public Diffuse As Color
    End Structure

    Public Class Light
        Public Type As LightType
        Public Diffuse As Color
        Public Direction As Vector3
        Public Enabled As Boolean
    End Class

    Public Class RenderStates
        Public CullMode As Cull
        Public ZBufferEnable As Boolean
        Public Lighting As Boolean
        Public Ambient As Color
        Public FillMode As FillMode
    End Class

    Public Class TextureStage
        Public ColorOperation As TextureOperation
        Public ColorArgument1 As TextureArgument
        Public ColorArgument2 As TextureArgument
        Public AlphaOperation As TextureOperation
    End Class

    Public Class Transforms
        Public World As Matrix
        Public View As Matrix
        Public Projection As Matrix
    End Class

    ''' <summary>The memory that a texture or buffer holds on the device; here nothing to free.</summary>
    Public Class Resource
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Texture
        Inherits Resource
        Public ReadOnly Data() As Byte
        Friend Sub New(ByVal data() As Byte)
            Me.Data = data
        End Sub
    End Class

    Public Class TextureLoader
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            ' The file's bytes are kept undecoded and the device is ignored, whereas Managed
            ' DirectX decodes the image into a texture on the given device.
            Return New Texture(IO.File.ReadAllBytes(srcFile))
        End Function
    End Class

    Public Class VertexBuffer
        Inherits Resource
        Private ReadOnly Data As Array
        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Integer, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            Data = Array.CreateInstance(typeVertexType, numVerts)
        End Sub
        ''' <summary>
        ''' The offset and size are ignored and the whole store comes back, whereas Managed DirectX
        ''' locks only the requested range.
        ''' </summary>
        Public Function Lock(ByVal offsetToLock As Integer, ByVal sizeToLock As Integer) As Array
            Return Data
        End Function
        Public Sub Unlock()
        End Sub
    End Class

    Public Class IndexBuffer
        Inherits Resource
        Private ReadOnly Data() As Short
        Public Sub New(ByVal typeIndexType As Type, ByVal numberIndices As Integer, ByVal device As Device, ByVal usage As Integer, ByVal pool As Pool)
            ReDim Data(numberIndices - 1)
        End Sub
        Public Function Lock(ByVal offsetToLock As Integer, ByVal sizeToLock As Integer) As Array
            Return Data
        End Function
        Public Sub Unlock()
        End Sub
    End Class

    Public Class Device
        Public ReadOnly RenderState As New RenderStates
        Public ReadOnly Transform As New Transforms
        Public Material As Material
        Public Indices As IndexBuffer
        Public VertexFormat As VertexFormats
        Private ReadOnly LightList As New Dictionary(Of Integer, Light)
        Private ReadOnly Stages As New Dictionary(Of Integer, TextureStage)

        ''' <summary>
        ''' All arguments are ignored and construction never fails, whereas Managed DirectX creates
        ''' a device for the window and throws when it cannot.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As Windows.Forms.Control, ByVal behaviorFlags As CreateFlags, ByVal presentationParameters As PresentParameters)
        End Sub

        Public ReadOnly Property Lights(ByVal index As Integer) As Light
            Get
                If Not LightList.ContainsKey(index) Then LightList(index) = New Light
                Return LightList(index)
            End Get
        End Property

        Public ReadOnly Property TextureState(ByVal stage As Integer) As TextureStage
            Get
                If Not Stages.ContainsKey(stage) Then Stages(stage) = New TextureStage
                Return Stages(stage)
            End Get
        End Property

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
        End Sub
        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
        End Sub
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
        End Sub
        Public Sub BeginScene()
        End Sub
        Public Sub EndScene()
        End Sub
        Public Sub Present()
        End Sub
        Public Sub DrawIndexedPrimitives(ByVal primitiveType As PrimitiveType, ByVal baseVertex As Integer, ByVal minVertexIndex As Integer, ByVal numVertices As Integer, ByVal startIndex As Integer, ByVal primCount As Integer)
        End Sub
    End Class
End Namespace
