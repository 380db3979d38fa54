Imports System.Threading
Imports ObjectRenderer
Imports SharpDX

''' <summary>
''' The renderer's own calls, on a renderer that its control has initialized.
''' </summary>
Public Class DxCabinetRendererTests
    Implements IDisposable

    Private ReadOnly renderer As DxCabinetRenderer
    Private ReadOnly control As ObjectRendererDxWinformControl

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own control and renderer,
    ''' disposed after it.
    ''' </summary>
    Public Sub New()
        ' renderer is set only through this call, which needs the field passed by reference; VB
        ' passes a ReadOnly field so only inside the constructor.
        control = NewViewer(renderer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        control.Dispose()
    End Sub

    ''' <summary>
    ''' edgeCount edges along X.
    ''' </summary>
    Private Shared Function Edges(ByVal edgeCount As Integer) As DxCabinetRenderer.EdgeVertex()
        ' Each edge takes two vertices, so Edges(2) gives four at X = 0, 1, 2, 3, pairing (0, 1)
        ' and (2, 3).
        Return Enumerable.Range(0, edgeCount * 2).Select(Function(i) New DxCabinetRenderer.EdgeVertex(New Vector3(i, 0, 0), Vector3.UnitX)).ToArray()
    End Function

    Private Function AddInstance(ByVal modelIndex As Integer) As Integer
        ' Every instance gets the identity transform and the same vectors, so only the model index
        ' differs between them.
        Return renderer.AddModelInstance(modelIndex, New Vector4(0, 0, 0, 1), Matrix.Identity, Vector3.Zero)
    End Function

    ''' <summary>
    ''' Renders and flips once; returns how many vertices the device was asked to draw.
    ''' </summary>
    Private Function RenderFrame() As Long
        ' The difference of the running total before and after gives this frame's vertices alone.
        Dim before = DrawnVertexCount(renderer)
        renderer.Render()
        renderer.Flip(1)
        Return DrawnVertexCount(renderer) - before
    End Function

    <Fact>
    Public Sub ModelsAndInstancesAreCountedAndReported()
        renderer.ClearAllModels()
        Dim first = renderer.AddModel(Edges(1))
        Dim second = renderer.AddModel(Edges(2))
        AddInstance(first)
        AddInstance(second)
        AddInstance(second)
        ' Indexes start at 0 and follow the order of adding.
        Assert.Equal({0, 1}, {first, second})
        Assert.Equal(2, renderer.GetModelCount())
        Assert.Equal(3, renderer.GetModelInstanceCount())
        ' The edge count is per model, 1 + 2 = 3, not per instance, which would give 1 + 2 + 2 =
        ' 5.
        Assert.Equal(3, renderer.GetEdgeCount())

        Dim text = renderer.GetDeveloperText()
        Assert.Contains("Display Adapter: Stand-in Direct3D 11 adapter", text)
        Assert.Contains("DirectX 11 Feature Level: Level_11_0", text)
        ' x4 q1 follows from CheckMultisampleQualityLevels answering one quality level for four
        ' samples.
        Assert.Contains("MSAA: x4 q1", text)
        Assert.Contains("Model Count: 2", text)
        Assert.Contains("Model Instance Count: 3", text)
        Assert.Contains("Edge Count: 3", text)

        ' Removing a model takes its two instances with it, leaving one model, one instance and
        ' one edge.
        renderer.RemoveModel(second)
        Assert.Equal(1, renderer.GetModelCount())
        Assert.Equal(1, renderer.GetModelInstanceCount())
        Assert.Equal(1, renderer.GetEdgeCount())
    End Sub

    <Fact>
    Public Sub FreedSlotsAreReusedAfterAMiddleRemoval()
        renderer.ClearAllModels()
        Dim models = {renderer.AddModel(Edges(1)), renderer.AddModel(Edges(1)), renderer.AddModel(Edges(1))}
        renderer.RemoveModel(models(1))
        Assert.Equal(2, renderer.GetModelCount())
        ' Models 0, 1, 2 less 1 leave a hole at 1, which the next add fills before a new slot 3 is
        ' used.
        Assert.Equal(1, renderer.AddModel(Edges(1)))
        Assert.Equal(3, renderer.AddModel(Edges(1)))

        Dim instances = {AddInstance(0), AddInstance(0), AddInstance(0)}
        ' Instances are kept per model and reuse freed slots the same way: 0, 1, 2 less 1, and the
        ' next add gets 1.
        renderer.RemoveModelInstance(0, instances(1))
        Assert.Equal(2, renderer.GetModelInstanceCount())
        Assert.Equal(1, AddInstance(0))
        Assert.Equal(3, renderer.GetModelInstanceCount())
    End Sub

    <Fact>
    Public Sub RemovingAMaterialSendsItsModelsToTheDefault()
        renderer.ClearAllModels()
        Dim material = renderer.AddMaterial()
        ' The default material is always counted, so one added material gives 2.
        Assert.Equal(2, renderer.GetMaterialCount())
        renderer.AddModel(Edges(1))
        renderer.AddModel(Edges(1))
        renderer.AddModel(Edges(1))
        renderer.RemoveModel(1)
        For Each model In renderer.GetModels()
            model.MaterialIndex = material
        Next

        ' Models 0 and 2 point at the removed material and must fall back to the default.
        renderer.RemoveMaterial(material)
        Assert.Equal(1, renderer.GetMaterialCount())
        Assert.All(renderer.GetModels(), Sub(m) Assert.Equal(DxCabinetRenderer.materialIndexDefault, m.MaterialIndex))

        ' The default material cannot be removed, and clearing all materials also leaves it, so
        ' the count stays 1.
        renderer.RemoveMaterial(DxCabinetRenderer.materialIndexDefault)
        Assert.Equal(1, renderer.GetMaterialCount())
        renderer.AddMaterial()
        renderer.ClearAllMaterials()
        Assert.Equal(1, renderer.GetMaterialCount())
    End Sub

    <Fact>
    Public Sub AHiddenModelIsNotDrawnUntilShown()
        renderer.ClearAllModels()
        renderer.FullQualityWaitDuration = 0
        Dim shown = renderer.AddModel(Edges(1))
        Dim hidden = renderer.AddModel(Edges(2))
        AddInstance(shown)
        AddInstance(hidden)
        ' One edge gives 2 vertices and two edges give 4; the remaining 4 are drawn in every frame
        ' here whatever the models, as the hidden case's 2 + 4 shows.
        Assert.Equal(2 + 4 + 4, RenderFrame())

        renderer.SetModelHidden(hidden, True)
        Assert.True(renderer.IsModelHidden(hidden))
        Assert.Equal(2 + 4, RenderFrame())

        renderer.SetModelHidden(hidden, False)
        Assert.False(renderer.IsModelHidden(hidden))
        Assert.Equal(2 + 4 + 4, RenderFrame())
    End Sub

    <Fact>
    Public Sub FlipMustFollowRenderAndAnUnchangedViewDrawsNothing()
        ' A fresh renderer has not rendered yet, so Flip alone must throw.
        Assert.ThrowsAny(Of Exception)(Sub() renderer.Flip(1))
        renderer.FullQualityWaitDuration = 0
        renderer.ForceInvalidate()
        ' ForceInvalidate makes the next frame draw; once drawn, the renderer is no longer
        ' invalidated.
        Assert.True(RenderFrame() > 0)
        Assert.False(renderer.IsInvalidated)
        ' With nothing changed, the next frame asks the device to draw no vertices.
        Assert.Equal(0, RenderFrame())
    End Sub

    <Fact>
    Public Sub TheFullQualityPassFollowsOnceTheViewHasBeenStill()
        renderer.FullQualityWaitDuration = 0.2
        ' Setting ZRange changes the view, so the next frame draws and the frame after it draws
        ' nothing.
        renderer.ZRange = New Vector2(1, 2)
        Assert.True(RenderFrame() > 0)
        Assert.Equal(0, RenderFrame())

        ' Sleeping 300 ms outlasts the 0.2 s wait, after which the renderer has invalidated itself
        ' for the full-quality pass without any new input.
        Thread.Sleep(300)
        Assert.True(renderer.IsInvalidated)
        Assert.True(RenderFrame() > 0)
        Assert.False(renderer.IsInvalidated)
        Assert.Equal(0, RenderFrame())
    End Sub

    <Fact>
    Public Sub TurningAntiAliasingOnOrOffRebuildsTheRenderTargets()
        Assert.True(renderer.IsAntiAliasingSupported)
        renderer.IsAntiAliasingEnabled = True
        Assert.True(renderer.IsInvalidated)
        ' Turning anti-aliasing on builds the multisampled colour target, which is read through
        ' reflection since it is private.
        Assert.NotNull(GetField(Of Object)(renderer, "colorMsRenderTarget"))
        renderer.IsAntiAliasingEnabled = False
        ' Turning it off must release the target and leave the field null.
        Assert.Null(GetField(Of Object)(renderer, "colorMsRenderTarget"))
    End Sub

    <Fact>
    Public Sub NormalsRoundTripWithinTheTenBitStep()
        For Each normal In {Vector3.UnitZ, -Vector3.UnitX, Vector3.Normalize(New Vector3(1, -2, 3))}
            Dim decoded = DxCabinetRenderer.DecompressNormal(DxCabinetRenderer.CompressNormal(normal))
            ' If each component is stored in ten bits over -1 to 1, one step is 2 / 1023 ≈
            ' 0.00196; rounding errs by at most half a step per component, √3 / 2 of a step in
            ' length, inside this bound.
            Assert.True((decoded - normal).Length() <= 2.0F / 1023.0F, normal.ToString() & " came back as " & decoded.ToString())
        Next
        ' The removed reason comes from DeviceRemovedReason, which answers Result.Ok, written as
        ' S_OK with code 0.
        Assert.Equal("Device Removed Reason: S_OK Code: 0", renderer.GetDeviceRemovedReason())
    End Sub

End Class
