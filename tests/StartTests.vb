Imports System.IO
Imports System.Windows.Media.Media3D
Imports ObjectRenderer
Imports WindowsApplication1

Public Class StartTests

    <Fact>
    Public Sub MainFormShowsItsSceneAndDisposesOnClose()
        ' Console output is captured so the form's disposal message can be checked afterwards; the
        ' Finally restores the real writer even when an assertion fails.
        Dim log = New StringWriter()
        Dim consoleOut = Console.Out
        Console.SetOut(log)
        Try
            Dim form = New MainForm()
            Dim renderer = RendererOf(form)
            ' The form's own scene is one model with two edges, placed once.
            Assert.Equal(1, renderer.GetModelCount())
            Assert.Equal(2, renderer.GetEdgeCount())
            Assert.Equal(1, renderer.GetModelInstanceCount())
            Assert.True(renderer.IsAntiAliasingEnabled)

            ' Project gives normalized device coordinates, so these checks pin the form's camera:
            ' (0, 0, 0.5) lands on the view centre, world +X appears to the right and world +Z
            ' appears upward.
            Dim centre = Project(renderer, 0, 0, 0.5F)
            Dim rightOfCentre = Project(renderer, 0.5F, 0, 0.5F)
            Dim aboveCentre = Project(renderer, 0, 0, 1)
            Assert.Equal(0, centre.X, 4)
            Assert.Equal(0, centre.Y, 4)
            Assert.True(rightOfCentre.X > 0.1 AndAlso Math.Abs(rightOfCentre.Y) < 0.0001)
            Assert.True(aboveCentre.Y > 0.1 AndAlso Math.Abs(aboveCentre.X) < 0.0001)

            ' Show creates the window, and Close must then tear the renderer down and write the
            ' disposal message.
            form.Show()
            form.Close()
            Assert.True(renderer.IsDestroyed())
            Assert.Contains("Disposed successfully!", log.ToString())
        Finally
            Console.SetOut(consoleOut)
        End Try
    End Sub

    <Fact>
    Public Sub AModelPlacedTwiceIsOneRendererModelWithTwoInstances()
        Dim renderer As DxCabinetRenderer = Nothing
        Using control = NewViewer(renderer)
            ' MakeModel pairs the points into edges, giving (0,0,0)-(1,0,0) and (0,0,0)-(0,1,0).
            Dim model = MakeModel(New Point3D(0, 0, 0), New Point3D(1, 0, 0), New Point3D(0, 0, 0), New Point3D(0, 1, 0))
            Dim scene = New mzk3DScene()
            scene.models.Add(New mzk3DScene.SceneModel(Matrix3D.Identity, model))
            scene.models.Add(New mzk3DScene.SceneModel(New Matrix3D(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 5, 0, 0, 1), model))
            control.ObjectRenderer.SetRenderedScene(scene)

            ' Passing the same model object twice yields one renderer model with two instances,
            ' and the edge count follows the model rather than its placements.
            Assert.Equal(1, renderer.GetModelCount())
            Assert.Equal(2, renderer.GetModelInstanceCount())
            Assert.Equal(2, renderer.GetEdgeCount())
            Dim rendererModel = renderer.GetModels().Single()
            Assert.Equal({0.0F, 5.0F}, rendererModel.GetInstances().Select(Function(i) i.transformEntityToWorld.M41))
            ' Two edges give four vertices, and vertex 1 is the far end of the first edge.
            Assert.Equal(4, rendererModel.vertexArrayEdges.Length)
            Assert.Equal(New SharpDX.Vector3(1, 0, 0), rendererModel.vertexArrayEdges(1).position)
        End Using
    End Sub

    <Fact>
    Public Sub HiddenModelsAreLeftOutOfTheExtentsUnlessAskedAndZRangeEnclosesTheScene()
        Dim renderer As DxCabinetRenderer = Nothing
        Using control = NewViewer(renderer)
            Dim scene = New mzk3DScene()
            scene.models.Add(New mzk3DScene.SceneModel(Matrix3D.Identity, MakeModel(New Point3D(-1, 0, 0), New Point3D(1, 0, 0))))
            ' The second model spans X 9 to 11 and is the one hidden below, at index 1.
            scene.models.Add(New mzk3DScene.SceneModel(Matrix3D.Identity, MakeModel(New Point3D(9, 0, 0), New Point3D(11, 0, 0))))
            Dim viewer = control.ObjectRenderer
            viewer.SetRenderedScene(scene)
            viewer.SetRenderCamera(New Point3D(0, -3, 0), New Vector3D(0, 1, 0))
            renderer.SetModelHidden(1, True)

            ' With hidden models left out, the extents are -1..1, so their midpoint 0 maps to the
            ' centre and -1 lands between -1 and -0.5, filling most of the view.
            viewer.ZoomToModelExtents(False)
            Assert.Equal(0, Project(renderer, 0, 0, 0).X, 4)
            Assert.InRange(Project(renderer, -1, 0, 0).X, -1.0F, -0.5F)
            ' The hidden end at X 11 still falls inside ZRange, so the depth range covers the
            ' whole scene, not just the zoomed extents.
            Dim hiddenEnd = SharpDX.Vector3.TransformCoordinate(New SharpDX.Vector3(11, 0, 0), renderer.WorldToViewTransform)
            Assert.InRange(hiddenEnd.Z, renderer.ZRange.X, renderer.ZRange.Y)

            ' Including the hidden model widens the extents to -1..11, so the centre moves to 5.
            viewer.ZoomToModelExtents(True)
            Assert.Equal(0, Project(renderer, 5, 0, 0).X, 4)
            Assert.InRange(Project(renderer, -1, 0, 0).X, -1.0F, -0.5F)
        End Using
    End Sub

    <Fact>
    Public Sub ZoomingAnEmptySceneKeepsTheCamera()
        Dim renderer As DxCabinetRenderer = Nothing
        Using control = NewViewer(renderer)
            ' An empty scene has no extents, so zooming must leave the view transform exactly as
            ' the camera set it.
            control.ObjectRenderer.SetRenderedScene(New mzk3DScene())
            control.ObjectRenderer.SetRenderCamera(New Point3D(1, 2, 3), New Vector3D(0, 1, 0))
            Dim before = renderer.WorldToViewTransform
            control.ObjectRenderer.ZoomToModelExtents(True)
            Assert.Equal(before, renderer.WorldToViewTransform)
        End Using
    End Sub

End Class
