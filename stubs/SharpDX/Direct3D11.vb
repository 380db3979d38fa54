' Stand-in for SharpDX.Direct3D11: the device, context, resources, views, states and shaders that
' ObjectRenderer calls. Direct3D 11 is part of Windows; this device draws nothing. Every object keeps
' what it is given, the device reports feature level 11_0 and 4-sample MSAA with one quality level,
' its removed reason is S_OK, and queries complete at once.
Imports SharpDX.Direct3D
Imports SharpDX.DXGI
Imports SharpDX.Mathematics.Interop

Namespace SharpDX.Direct3D11

    Public Enum DeviceCreationFlags
        None = 0
    End Enum

    <Flags>
    Public Enum BindFlags
        None = 0
        VertexBuffer = 1
        ConstantBuffer = 4
        ShaderResource = 8
        RenderTarget = 32
        DepthStencil = 64
    End Enum

    Public Enum ResourceUsage
        [Default] = 0
    End Enum

    Public Enum CpuAccessFlags
        None = 0
    End Enum

    Public Enum ResourceOptionFlags
        None = 0
    End Enum

    <Flags>
    Public Enum DepthStencilClearFlags
        Depth = 1
        Stencil = 2
    End Enum

    Public Enum DepthStencilViewDimension
        Texture2D = 3
        Texture2DMultisampled = 5
    End Enum

    Public Enum DepthWriteMask
        Zero = 0
        All = 1
    End Enum

    Public Enum Comparison
        Less = 2
        LessEqual = 4
        Always = 8
    End Enum

    Public Enum FillMode
        Solid = 3
    End Enum

    Public Enum CullMode
        None = 1
        Back = 3
    End Enum

    Public Enum BlendOption
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendOperation
        Add = 1
    End Enum

    Public Enum ColorWriteMaskFlags
        All = 15
    End Enum

    Public Enum Filter
        MinMagMipLinear = &H15
    End Enum

    Public Enum TextureAddressMode
        Wrap = 1
        Clamp = 3
    End Enum

    Public Enum QueryType
        [Event] = 0
    End Enum

    Public Enum QueryFlags
        None = 0
    End Enum

    ''' <summary>
    ''' Every object made from a device; Dispose releases nothing, as nothing is held outside it.
    ''' </summary>
    Public MustInherit Class DeviceChild
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A state or query, which keeps the description it was made from.
    ''' </summary>
    Public MustInherit Class DescribedDeviceChild(Of TDescription)
        Inherits DeviceChild

        Public ReadOnly Property Description As TDescription

        ''' <summary>
        ''' Each state made here is a new object; Direct3D hands back the existing state object when
        ''' one with an identical description is asked for again.
        ''' </summary>
        Protected Sub New(ByVal description As TDescription)
            Me.Description = description
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Public ReadOnly Property FeatureLevel As FeatureLevel
        Public ReadOnly Property ImmediateContext As New DeviceContext()

        Public ReadOnly Property DeviceRemovedReason As Result
            Get
                Return Result.Ok
            End Get
        End Property

        Private Sub New(ByVal featureLevel As FeatureLevel)
            Me.FeatureLevel = featureLevel
        End Sub

        Public Shared Function IsSupportedFeatureLevel(ByVal featureLevel As FeatureLevel) As Boolean
            Return featureLevel <= FeatureLevel.Level_11_0
        End Function

        ''' <summary>
        ''' Takes the first supported level of featureLevels, and fails as Direct3D does when none is.
        ''' </summary>
        Public Shared Sub CreateWithSwapChain(ByVal driverType As DriverType, ByVal flags As DeviceCreationFlags, ByVal featureLevels As FeatureLevel(),
                                              ByVal swapChainDescription As SwapChainDescription, ByRef device As Device, ByRef swapChain As SwapChain)
            ' driverType and flags are ignored here, while Direct3D uses driverType to choose
            ' between hardware, WARP and reference drivers.
            Dim supported = featureLevels.Where(AddressOf IsSupportedFeatureLevel).ToArray()
            If supported.Length = 0 Then Throw New SharpDXException(Result.InvalidArg)
            device = New Device(supported(0))
            swapChain = New SwapChain(device, swapChainDescription)
        End Sub

        Public Function CheckMultisampleQualityLevels(ByVal format As Format, ByVal sampleCount As Integer) As Integer
            ' format is ignored, and counts other than 1 and 4, such as 2 or 8, give 0, read as
            ' unsupported; Direct3D's answer depends on both the format and the hardware.
            Return If(sampleCount = 1 OrElse sampleCount = 4, 1, 0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DeviceContext
        Public ReadOnly Property Rasterizer As New RasterizerStage()
        Public ReadOnly Property OutputMerger As New OutputMergerStage()
        Public ReadOnly Property InputAssembler As New InputAssemblerStage()
        Public ReadOnly Property VertexShader As New CommonShaderStage(Of VertexShader)()
        Public ReadOnly Property PixelShader As New CommonShaderStage(Of PixelShader)()

        ''' <summary>
        ''' The vertices of every Draw so far; nothing reaches a screen.
        ''' </summary>
        Public ReadOnly Property DrawnVertexCount As Long

        Public Sub UpdateSubresource(Of T As Structure)(ByRef data As T, ByVal resource As Resource)
            resource.Contents = data
        End Sub

        Public Sub ClearRenderTargetView(ByVal renderTargetView As RenderTargetView, ByVal colorRGBA As RawColor4)
        End Sub

        Public Sub ClearDepthStencilView(ByVal depthStencilView As DepthStencilView, ByVal clearFlags As DepthStencilClearFlags, ByVal depth As Single, ByVal stencil As Byte)
        End Sub

        Public Sub ResolveSubresource(ByVal source As Resource, ByVal sourceSubresource As Integer, ByVal destination As Resource, ByVal destinationSubresource As Integer, ByVal format As Format)
        End Sub

        Public Sub Draw(ByVal vertexCount As Integer, ByVal startVertexLocation As Integer)
            _DrawnVertexCount += vertexCount
        End Sub

        Public Sub Flush()
        End Sub

        Public Sub [End](ByVal query As Query)
        End Sub

        ''' <summary>
        ''' result is left as it was; Direct3D fills it only once the data is ready and returns
        ''' False on the calls before that.
        ''' </summary>
        Public Function GetData(Of T As Structure)(ByVal query As Query, ByRef result As T) As Boolean
            Return True
        End Function
    End Class

    Public Class RasterizerStage
        Public Property State As RasterizerState
        Public Property Viewport As RawViewportF

        Public Sub SetViewport(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single)
            Viewport = New RawViewportF() With {.X = x, .Y = y, .Width = width, .Height = height, .MinDepth = minZ, .MaxDepth = maxZ}
        End Sub
    End Class

    Public Class OutputMergerStage
        Public Property DepthStencilState As DepthStencilState
        Public Property BlendState As BlendState
        Public Property DepthStencilView As DepthStencilView
        Public Property RenderTargetView As RenderTargetView

        Public Sub SetRenderTargets(ByVal depthStencilView As DepthStencilView, ByVal renderTargetView As RenderTargetView)
            Me.DepthStencilView = depthStencilView
            Me.RenderTargetView = renderTargetView
        End Sub

        Public Sub ResetTargets()
            SetRenderTargets(Nothing, Nothing)
        End Sub
    End Class

    Public Class InputAssemblerStage
        Public Property PrimitiveTopology As PrimitiveTopology
        Public Property InputLayout As InputLayout
        Public ReadOnly Property VertexBuffers As New Dictionary(Of Integer, VertexBufferBinding)

        Public Sub SetVertexBuffers(ByVal slot As Integer, ByVal vertexBufferBinding As VertexBufferBinding)
            VertexBuffers(slot) = vertexBufferBinding
        End Sub
    End Class

    Public Class CommonShaderStage(Of TShader)
        Public Property Shader As TShader
        Public ReadOnly Property ConstantBuffers As New Dictionary(Of Integer, Buffer)
        Public ReadOnly Property ShaderResources As New Dictionary(Of Integer, ShaderResourceView)
        Public ReadOnly Property Samplers As New Dictionary(Of Integer, SamplerState)

        Public Sub [Set](ByVal shader As TShader)
            Me.Shader = shader
        End Sub

        Public Sub SetConstantBuffer(ByVal slot As Integer, ByVal constantBuffer As Buffer)
            ConstantBuffers(slot) = constantBuffer
        End Sub

        Public Sub SetShaderResource(ByVal slot As Integer, ByVal shaderResourceView As ShaderResourceView)
            ShaderResources(slot) = shaderResourceView
        End Sub

        Public Sub SetSampler(ByVal slot As Integer, ByVal sampler As SamplerState)
            Samplers(slot) = sampler
        End Sub
    End Class

    ''' <summary>
    ''' Contents holds the last data given to the resource.
    ''' </summary>
    Public MustInherit Class Resource
        Inherits DeviceChild

        Public Property Contents As Object
    End Class

    Public Class Buffer
        Inherits Resource

        Public ReadOnly Property SizeInBytes As Integer
        Public ReadOnly Property BindFlags As BindFlags

        ''' <summary>
        ''' Nothing is checked here; Direct3D rejects, among others, a constant buffer whose size is
        ''' not a multiple of 16 bytes.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal sizeInBytes As Integer, ByVal usage As ResourceUsage, ByVal bindFlags As BindFlags,
                       ByVal accessFlags As CpuAccessFlags, ByVal optionFlags As ResourceOptionFlags, ByVal structureByteStride As Integer)
            Me.SizeInBytes = sizeInBytes
            Me.BindFlags = bindFlags
        End Sub

        Public Shared Function Create(Of T As Structure)(ByVal device As Device, ByVal bindFlags As BindFlags, ByVal data As T()) As Buffer
            Return New Buffer(device, Utilities.SizeOf(data), ResourceUsage.Default, bindFlags, CpuAccessFlags.None, ResourceOptionFlags.None, 0) With {
                .Contents = data.Clone()}
        End Function
    End Class

    Public Structure Texture2DDescription
        Public Width As Integer
        Public Height As Integer
        Public MipLevels As Integer
        Public ArraySize As Integer
        Public Format As Format
        Public SampleDescription As SampleDescription
        Public BindFlags As BindFlags
    End Structure

    Public Class Texture2D
        Inherits Resource

        Public ReadOnly Property Description As Texture2DDescription

        ''' <summary>
        ''' The description is not checked; Direct3D rejects, for one, a width or height of 0 or a
        ''' sample count the format does not support.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal description As Texture2DDescription)
            Me.Description = description
        End Sub
    End Class

    ''' <summary>
    ''' The views below accept any resource; Direct3D fails to make a view of a resource created
    ''' without the matching RenderTarget, ShaderResource or DepthStencil bind flag.
    ''' </summary>
    Public MustInherit Class ResourceView
        Inherits DeviceChild

        Public ReadOnly Property Resource As Resource

        Protected Sub New(ByVal resource As Resource)
            Me.Resource = resource
        End Sub
    End Class

    Public Class RenderTargetView
        Inherits ResourceView

        Public Sub New(ByVal device As Device, ByVal resource As Resource)
            MyBase.New(resource)
        End Sub
    End Class

    Public Class ShaderResourceView
        Inherits ResourceView

        Public Sub New(ByVal device As Device, ByVal resource As Resource)
            MyBase.New(resource)
        End Sub
    End Class

    Public Structure DepthStencilViewDescription
        Public Format As Format
        Public Dimension As DepthStencilViewDimension
    End Structure

    Public Class DepthStencilView
        Inherits ResourceView

        Public ReadOnly Property Description As DepthStencilViewDescription

        Public Sub New(ByVal device As Device, ByVal resource As Resource, ByVal description As DepthStencilViewDescription)
            MyBase.New(resource)
            Me.Description = description
        End Sub
    End Class

    Public Structure DepthStencilStateDescription
        Public IsDepthEnabled As Boolean
        Public DepthWriteMask As DepthWriteMask
        Public DepthComparison As Comparison

        Public Shared Function [Default]() As DepthStencilStateDescription
            Return New DepthStencilStateDescription() With {.IsDepthEnabled = True, .DepthWriteMask = DepthWriteMask.All, .DepthComparison = Comparison.Less}
        End Function
    End Structure

    Public Class DepthStencilState
        Inherits DescribedDeviceChild(Of DepthStencilStateDescription)

        Public Sub New(ByVal device As Device, ByVal description As DepthStencilStateDescription)
            MyBase.New(description)
        End Sub
    End Class

    Public Structure RasterizerStateDescription
        Public FillMode As FillMode
        Public CullMode As CullMode
        Public IsDepthClipEnabled As Boolean
        Public IsMultisampleEnabled As Boolean
        Public IsAntialiasedLineEnabled As Boolean

        Public Shared Function [Default]() As RasterizerStateDescription
            Return New RasterizerStateDescription() With {.FillMode = FillMode.Solid, .CullMode = CullMode.Back, .IsDepthClipEnabled = True}
        End Function
    End Structure

    Public Class RasterizerState
        Inherits DescribedDeviceChild(Of RasterizerStateDescription)

        Public Sub New(ByVal device As Device, ByVal description As RasterizerStateDescription)
            MyBase.New(description)
        End Sub
    End Class

    Public Structure RenderTargetBlendDescription
        Public IsBlendEnabled As Boolean
        Public SourceBlend As BlendOption
        Public DestinationBlend As BlendOption
        Public BlendOperation As BlendOperation
        Public RenderTargetWriteMask As ColorWriteMaskFlags
    End Structure

    Public Structure BlendStateDescription
        Public Property RenderTarget As RenderTargetBlendDescription()

        Public Shared Function [Default]() As BlendStateDescription
            Dim description = New BlendStateDescription() With {.RenderTarget = New RenderTargetBlendDescription(7) {}}
            For i = 0 To 7
                description.RenderTarget(i) = New RenderTargetBlendDescription() With {
                    .SourceBlend = BlendOption.One, .DestinationBlend = BlendOption.Zero, .BlendOperation = BlendOperation.Add, .RenderTargetWriteMask = ColorWriteMaskFlags.All}
            Next
            Return description
        End Function
    End Structure

    Public Class BlendState
        Inherits DescribedDeviceChild(Of BlendStateDescription)

        Public Sub New(ByVal device As Device, ByVal description As BlendStateDescription)
            MyBase.New(description)
        End Sub
    End Class

    Public Structure SamplerStateDescription
        Public Filter As Filter
        Public AddressU As TextureAddressMode
        Public AddressV As TextureAddressMode
        Public AddressW As TextureAddressMode

        Public Shared Function [Default]() As SamplerStateDescription
            Return New SamplerStateDescription() With {.Filter = Filter.MinMagMipLinear, .AddressU = TextureAddressMode.Clamp, .AddressV = TextureAddressMode.Clamp, .AddressW = TextureAddressMode.Clamp}
        End Function
    End Structure

    Public Class SamplerState
        Inherits DescribedDeviceChild(Of SamplerStateDescription)

        Public Sub New(ByVal device As Device, ByVal description As SamplerStateDescription)
            MyBase.New(description)
        End Sub
    End Class

    Public Structure QueryDescription
        Public Type As QueryType
        Public Flags As QueryFlags
    End Structure

    Public Class Query
        Inherits DescribedDeviceChild(Of QueryDescription)

        Public Sub New(ByVal device As Device, ByVal description As QueryDescription)
            MyBase.New(description)
        End Sub
    End Class

    Public Structure VertexBufferBinding
        Public ReadOnly Property Buffer As Buffer
        Public ReadOnly Property Stride As Integer
        Public ReadOnly Property Offset As Integer

        Public Sub New(ByVal buffer As Buffer, ByVal stride As Integer, ByVal offset As Integer)
            Me.Buffer = buffer
            Me.Stride = stride
            Me.Offset = offset
        End Sub
    End Structure

    Public Structure InputElement
        Public SemanticName As String
        Public SemanticIndex As Integer
        Public Format As Format
        Public AlignedByteOffset As Integer
        Public Slot As Integer

        Public Sub New(ByVal name As String, ByVal index As Integer, ByVal format As Format, ByVal offset As Integer, ByVal slot As Integer)
            SemanticName = name
            SemanticIndex = index
            Me.Format = format
            AlignedByteOffset = offset
            Me.Slot = slot
        End Sub
    End Structure

    Public Class InputLayout
        Inherits DeviceChild

        Public ReadOnly Property Elements As InputElement()

        ''' <summary>
        ''' shaderBytecode is ignored; Direct3D fails when the elements do not match the input
        ''' signature of the vertex shader in that bytecode.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal shaderBytecode As Byte(), ByVal elements As InputElement())
            Me.Elements = elements
        End Sub
    End Class

    Public Class VertexShader
        Inherits DeviceChild

        Public ReadOnly Property Bytecode As Byte()

        ''' <summary>
        ''' Any bytes are kept, here and in PixelShader; Direct3D fails on bytecode that is not a
        ''' compiled shader of that stage.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal shaderBytecode As Byte())
            Bytecode = shaderBytecode
        End Sub
    End Class

    Public Class PixelShader
        Inherits DeviceChild

        Public ReadOnly Property Bytecode As Byte()

        Public Sub New(ByVal device As Device, ByVal shaderBytecode As Byte())
            Bytecode = shaderBytecode
        End Sub
    End Class

End Namespace
