Imports System.Windows

Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11

''' <summary>
''' Creation: the device and swap chain on a window, what every frame draws with, and the render
''' targets that follow the window's size and the anti-aliasing setting.
''' </summary>
Partial Public Class DxCabinetRenderer

    ''' <summary>
    ''' Only the managed lists and the program set are made here; every device resource waits for
    ''' Initialize.
    ''' </summary>
    Public Sub New()
        materialsList = New List(Of Material)()
        materialsListFreeIndices = New List(Of Integer)()
        modelsList = New List(Of Model)()
        modelsListFreeIndices = New List(Of Integer)()
        modelInstancesTransparentSorted = New List(Of ModelInstance)()
        programsSet = New HashSet(Of Program)()
    End Sub

    ''' <summary>
    ''' Creates the device with a swap chain that presents to windowHandle, reads the MSAA support,
    ''' then creates the constant buffers, states, sampler, full-screen quad, programs, the default
    ''' material and render targets of the given size.
    ''' </summary>
    Public Sub Initialize(ByVal windowHandle As IntPtr, ByVal size As Size)
        ' UpdateRenderTargets reads renderTargetSize, so Initialize and Resize both store the size
        ' before calling it.
        Me.windowHandle = windowHandle
        renderTargetSize = size

        ' One back buffer in RenderTargetFormat, single-sampled and windowed. With a zero width
        ' and height in the mode description, DXGI takes the window's client size. With Discard,
        ' the buffer's contents are undefined after each present, so each frame must be drawn in
        ' full.
        Dim swapChainDescription = New SharpDX.DXGI.SwapChainDescription() With {
            .BufferCount = 1,
            .ModeDescription = New SharpDX.DXGI.ModeDescription(RenderTargetFormat),
            .IsWindowed = True,
            .OutputHandle = windowHandle,
            .SampleDescription = New SharpDX.DXGI.SampleDescription(1, 0),
            .SwapEffect = SharpDX.DXGI.SwapEffect.Discard,
            .Usage = SharpDX.DXGI.Usage.RenderTargetOutput
        }
        ' Creates a device at the first feature level in FeatureLevelsInAttemptOrder that the
        ' driver accepts. It uses the reference (software) driver when UseReferenceDriver is set.
        ' device and swapChain are filled through the ByRef arguments, and SharpDX throws if
        ' creation fails.
        Device.CreateWithSwapChain(If(UseReferenceDriver, DriverType.Reference, DriverType.Hardware), DeviceCreationFlags.None,
                                   FeatureLevelsInAttemptOrder, swapChainDescription, device, swapChain)

        ' The sample count is fixed at 4. CheckMultisampleQualityLevels returns how many quality
        ' levels RenderTargetFormat has at that count, and 0 when it cannot be multisampled that
        ' way. UpdateRenderTargets later asks for the highest level, msaaQualityCount - 1.
        msaaSampleCount = 4
        msaaQualityCount = device.CheckMultisampleQualityLevels(RenderTargetFormat, msaaSampleCount)

        ' These match the cbuffers b0, b1 and b2 declared in ShaderConstants. Each buffer is sized
        ' from its structure, rounded up to 16 bytes.
        constBufPerFrameGlobal = CreateConstantBuffer(Of ConstantsPerFrameGlobal)()
        constBufPerFrameEdges = CreateConstantBuffer(Of ConstantsPerFrameEdges)()
        constBufPerObject = CreateConstantBuffer(Of ConstantsPerObject)()

        ' Read-write is ordinary depth testing. Read-only tests against depth without changing it,
        ' and LessEqual lets a fragment at exactly the stored depth pass. Write-only, with Always,
        ' overwrites depth whatever it held.
        depthStateReadWrite = CreateDepthState(DepthWriteMask.All, Comparison.LessEqual)
        depthStateReadOnly = CreateDepthState(DepthWriteMask.Zero, Comparison.LessEqual)
        depthStateWriteOnly = CreateDepthState(DepthWriteMask.All, Comparison.Always)

        ' Without culling, the full-screen quad draws whatever its winding.
        Dim rasterizerDescription = RasterizerStateDescription.Default()
        rasterizerDescription.CullMode = CullMode.None
        rasterizerStateFullScreenQuad = New RasterizerState(device, rasterizerDescription)
        ' This state is made from the same description, so it also has culling off, and adds
        ' multisampling and antialiased lines. The quad's state was created before these two flags
        ' were set, so it has neither.
        rasterizerDescription.IsMultisampleEnabled = True
        rasterizerDescription.IsAntialiasedLineEnabled = True
        rasterizerStateEdges = New RasterizerState(device, rasterizerDescription)

        blendStateOpaque = CreateBlendState(False)
        blendStateTransparency = CreateBlendState(True)

        ' Wrap on all three axes repeats a texture outside 0..1, so a coordinate of 1.25 samples
        ' like 0.25. The default filter stays linear.
        Dim samplerDescription = SamplerStateDescription.Default()
        samplerDescription.AddressU = TextureAddressMode.Wrap
        samplerDescription.AddressV = TextureAddressMode.Wrap
        samplerDescription.AddressW = TextureAddressMode.Wrap
        samplerLinearWrapped = New SamplerState(device, samplerDescription)

        ' Two triangles of a strip cover the screen; depthCoord runs from (0, 0) at the top left.
        vertexBufGBuffer = Buffer.Create(device, BindFlags.VertexBuffer, {
            New GBufferVertex(New SharpDX.Vector2(-1, 1), New SharpDX.Vector2(0, 0)),
            New GBufferVertex(New SharpDX.Vector2(1, 1), New SharpDX.Vector2(1, 0)),
            New GBufferVertex(New SharpDX.Vector2(-1, -1), New SharpDX.Vector2(0, 1)),
            New GBufferVertex(New SharpDX.Vector2(1, -1), New SharpDX.Vector2(1, 1))})

        ' The edge layout reads a three-float position at byte 0 and a uint EDGEDIR at byte 12,
        ' both from slot 0, which is what the edge VS declares. InputLayout checks these elements
        ' against the vertex shader's bytecode.
        programEdges = RegisterProgram(New Program(device, ShaderSourceEdges, "VS", "PS"))
        inputLayoutEdges = New InputLayout(device, programEdges.vertexShaderByteCode, {
            New InputElement("POSITION", 0, SharpDX.DXGI.Format.R32G32B32_Float, 0, 0),
            New InputElement("EDGEDIR", 0, SharpDX.DXGI.Format.R32_UInt, 12, 0)})
        ' The blit layout reads two float2 values, the position at byte 0 and the texture
        ' coordinate at byte 8. That is a 16-byte stride per GBufferVertex.
        programBlitTexture = RegisterProgram(New Program(device, ShaderSourceBlitTexture, "VS", "PS"))
        inputLayoutBlitTexture = New InputLayout(device, programBlitTexture.vertexShaderByteCode, {
            New InputElement("POSITION", 0, SharpDX.DXGI.Format.R32G32_Float, 0, 0),
            New InputElement("TEXCOORD", 0, SharpDX.DXGI.Format.R32G32_Float, 8, 0)})

        ' Both calls need the device, and UpdateRenderTargets also needs the swap chain, so they
        ' come after everything above exists.
        ClearAllMaterials()
        UpdateRenderTargets()

        isInitializedVal = True
        isInvalidatedVal = True
    End Sub

    ''' <summary>
    ''' Only the targets depend on the size. Buffers, states and programs from Initialize are kept.
    ''' This must follow Initialize, because UpdateRenderTargets uses device and swapChain.
    ''' </summary>
    Public Sub Resize(ByVal size As Size)
        renderTargetSize = size
        UpdateRenderTargets()
        isInvalidatedVal = True
    End Sub

    ''' <summary>
    ''' Rebuilds the targets for renderTargetSize: the swap chain's back buffer as colorSharedTex,
    ''' single-sample colour and typeless depth, the multisampled pair while anti-aliasing is on,
    ''' and the viewport.
    ''' </summary>
    Private Sub UpdateRenderTargets()
        ' The swap chain resizes only once nothing refers to its back buffer.
        device.ImmediateContext.OutputMerger.ResetTargets()
        ' Every target is released before any is rebuilt, the back-buffer ones first. The
        ' multisampled pair is recreated below only while anti-aliasing is on.
        DisposeAndNullify(colorSharedRenderTarget)
        DisposeAndNullify(colorSharedTex)
        DisposeAndNullify(colorSsView)
        DisposeAndNullify(colorSsRenderTarget)
        DisposeAndNullify(colorSsTex)
        DisposeAndNullify(depthSsDepthStencil)
        DisposeAndNullify(depthSsTex)
        DisposeAndNullify(colorMsRenderTarget)
        DisposeAndNullify(colorMsTex)
        DisposeAndNullify(depthMsDepthStencil)
        DisposeAndNullify(depthMsTex)

        ' CInt rounds a fractional size to the nearest integer, with halves going to even: 100.5
        ' gives 100 and 101.5 gives 102.
        Dim width = CInt(renderTargetSize.Width)
        Dim height = CInt(renderTargetSize.Height)

        ' The swap chain keeps one buffer and RenderTargetFormat at the new size. GetBackBuffer(0)
        ' must be called again afterwards, since the old texture no longer belongs to it.
        swapChain.ResizeBuffers(1, width, height, RenderTargetFormat, SharpDX.DXGI.SwapChainFlags.None)
        colorSharedTex = swapChain.GetBackBuffer(Of Texture2D)(0)
        colorSharedRenderTarget = New RenderTargetView(device, colorSharedTex)

        ' Single-sample colour is bound both as a render target and as a shader resource. It can
        ' therefore be drawn into and later sampled through colorSsView.
        colorSsTex = CreateTexture(width, height, RenderTargetFormat, 1, 0, BindFlags.RenderTarget Or BindFlags.ShaderResource)
        colorSsRenderTarget = New RenderTargetView(device, colorSsTex)
        colorSsView = New ShaderResourceView(device, colorSsTex)
        ' A typeless depth format lets one texture take a depth-stencil view in
        ' DepthStencilFormatWrite. It can also be read through a shader-resource view in a
        ' compatible format.
        depthSsTex = CreateTexture(width, height, DepthStencilFormatTypeless, 1, 0, BindFlags.DepthStencil Or BindFlags.ShaderResource)
        depthSsDepthStencil = New DepthStencilView(device, depthSsTex, New DepthStencilViewDescription() With {
            .Format = DepthStencilFormatWrite, .Dimension = DepthStencilViewDimension.Texture2D})

        ' The multisampled textures are targets only, not shader resources. Their samples have to
        ' be resolved into a single-sample texture before they can be read. For example, with 8
        ' quality levels reported, quality 7 is used.
        If isAntialiasingEnabledVal Then
            colorMsTex = CreateTexture(width, height, RenderTargetFormat, msaaSampleCount, msaaQualityCount - 1, BindFlags.RenderTarget)
            colorMsRenderTarget = New RenderTargetView(device, colorMsTex)
            depthMsTex = CreateTexture(width, height, DepthStencilFormatTypeless, msaaSampleCount, msaaQualityCount - 1, BindFlags.DepthStencil)
            depthMsDepthStencil = New DepthStencilView(device, depthMsTex, New DepthStencilViewDescription() With {
                .Format = DepthStencilFormatWrite, .Dimension = DepthStencilViewDimension.Texture2DMultisampled})
        End If

        ' The viewport spans the whole target from its top-left corner.
        viewportVal = New Rect(0, 0, width, height)
    End Sub

    ''' <summary>
    ''' One mip level and one array slice. Usage and CpuAccessFlags stay at zero, which is Default
    ''' usage with no CPU access.
    ''' </summary>
    Private Function CreateTexture(ByVal width As Integer, ByVal height As Integer, ByVal format As SharpDX.DXGI.Format,
                                   ByVal sampleCount As Integer, ByVal sampleQuality As Integer, ByVal bindFlags As BindFlags) As Texture2D
        Return New Texture2D(device, New Texture2DDescription() With {
            .Width = width, .Height = height, .MipLevels = 1, .ArraySize = 1, .Format = format,
            .SampleDescription = New SharpDX.DXGI.SampleDescription(sampleCount, sampleQuality), .BindFlags = bindFlags})
    End Function

    ''' <summary>
    ''' Constant buffers are sized in whole 16-byte registers.
    ''' </summary>
    Private Function CreateConstantBuffer(Of T As Structure)() As Buffer
        ' Integer division rounds up to a multiple of 16: a 100-byte structure gives (100 + 15) \
        ' 16 * 16 = 112, and 128 stays 128.
        Dim size = (SharpDX.Utilities.SizeOf(Of T)() + 15) \ 16 * 16
        ' A Default-usage buffer without CPU access cannot be mapped. Its contents can only be
        ' copied in, for example with UpdateSubresource.
        Return New Buffer(device, size, ResourceUsage.Default, BindFlags.ConstantBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, 0)
    End Function

    Private Function CreateDepthState(ByVal writeMask As DepthWriteMask, ByVal comparison As Comparison) As DepthStencilState
        ' The default description has depth testing on and stencil off. Only the write mask and
        ' the comparison differ between the three states.
        Dim description = DepthStencilStateDescription.Default()
        description.DepthWriteMask = writeMask
        description.DepthComparison = comparison
        Return New DepthStencilState(device, description)
    End Function

    ''' <summary>
    ''' With blending on, a colour's alpha mixes it over what is drawn already.
    ''' </summary>
    Private Function CreateBlendState(ByVal isBlendEnabled As Boolean) As BlendState
        ' IndependentBlendEnable stays off, so target 0's settings apply to every bound render
        ' target.
        Dim description = BlendStateDescription.Default()
        description.RenderTarget(0).IsBlendEnabled = isBlendEnabled
        ' With source alpha 0.25, the result is 0.25 × the new colour + 0.75 × the colour already
        ' in the target.
        description.RenderTarget(0).SourceBlend = BlendOption.SourceAlpha
        description.RenderTarget(0).DestinationBlend = BlendOption.InverseSourceAlpha
        Return New BlendState(device, description)
    End Function

    Partial Private Class Material
        ''' <summary>
        ''' A material starts without a texture.
        ''' </summary>
        Public Sub New(ByVal device As Device)
        End Sub
    End Class

    ' The constant buffers follow ConstantsPerFrameGlobal, ConstantsPerFrameEdges and
    ' ConstantsPerObject; matrices arrive transposed, so mul(row vector, matrix) applies them.
    Private Const ShaderConstants As String = "
cbuffer PerFrameGlobal : register(b0)
{
    float4x4 g_transformWorldToScreen;
    float4x4 g_transformWorldToView;
    float3 g_lightDirWorld;
    float g_lightIntensity;
    float3 g_viewPosWorld;
    float g_ambientLight;
};
cbuffer PerFrameEdges : register(b1)
{
    float g_zDepthBias;
    float g_zDepthBiasSlopeScaled;
    float g_zBias;
};
cbuffer PerObject : register(b2)
{
    float4x4 g_transformObjToWorld;
    float4 g_objectColor;
};
"

    ' Edges are pulled toward the viewer by the biases so that they are not hidden by what lies
    ' at the same depth.
    Private Const ShaderSourceEdges As String = ShaderConstants & "
float4 VS(float3 position : POSITION, uint edgeDir : EDGEDIR) : SV_Position
{
    float4 positionWorld = mul(float4(position, 1.0), g_transformObjToWorld);
    float4 positionScreen = mul(positionWorld, g_transformWorldToScreen);
    positionScreen.z -= g_zDepthBias * positionScreen.w + g_zBias;
    return positionScreen;
}

float4 PS(float4 position : SV_Position) : SV_Target
{
    return g_objectColor;
}
"

    ''' <summary>
    ''' The blit shader passes the quad's clip-space corners through at depth 0 and samples
    ''' g_texture at the interpolated coordinate. It reads no constant buffer, so ShaderConstants is
    ''' not prepended.
    ''' </summary>
    Private Const ShaderSourceBlitTexture As String = "
Texture2D g_texture : register(t0);
SamplerState g_sampler : register(s0);

struct VsOut
{
    float4 position : SV_Position;
    float2 texCoord : TEXCOORD;
};

VsOut VS(float2 position : POSITION, float2 texCoord : TEXCOORD)
{
    VsOut output;
    output.position = float4(position, 0.0, 1.0);
    output.texCoord = texCoord;
    return output;
}

float4 PS(VsOut input) : SV_Target
{
    return g_texture.Sample(g_sampler, input.texCoord);
}
"

End Class
