Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports SharpDX

''' <summary>
''' The viewer on top of DxCabinetRenderer: it turns a mzk3DScene into renderer models and
''' instances, keeps the camera, and moves it from the mouse and keys that the control hands on.
''' The world is Media3D's, right-handed with +Z up. Every camera change ends in UpdateView.
''' </summary>
Public Class ObjectRendererDx
    Implements IDisposable

    Private Const FieldOfViewRadians As Single = CSng(Math.PI / 4)
    Private Const FullQualityWaitSeconds As Double = 0.2
    Private Const AmbientLightLevel As Single = 0.3F
    Private Shared ReadOnly EdgeColor As New Vector4(0, 0, 0, 1)
    Private Shared ReadOnly WorldUp As Vector3 = Vector3.UnitZ
    ''' <summary>
    ''' Used while the scene is empty.
    ''' </summary>
    Private Shared ReadOnly DefaultZRange As New Vector2(0.1F, 1000.0F)

    Private Const RadiansPerPixel As Double = 0.01
    Private Const WheelDeltaPerNotch As Double = 120
    Private Const ZoomFactorPerNotch As Double = 0.8
    ''' <summary>
    ''' The steepest the camera turns above or below the horizon, short of straight up or down.
    ''' </summary>
    Private Const MaxElevationRadians As Double = Math.PI / 2 * 0.98

    Private ReadOnly renderer As DxCabinetRenderer
    Private cameraPosition As Vector3
    Private cameraTarget As Vector3 = Vector3.UnitY
    ''' <summary>
    ''' The sphere around every instance of the scene; Nothing while it is empty.
    ''' </summary>
    Private sceneBounds As BoundingSphere?

    Private isLeftDragging As Boolean
    Private isRightDragging As Boolean
    Private isMoveFromEntryPending As Boolean
    Private lastMouseX As Integer
    Private lastMouseY As Integer
    Private ReadOnly heldKeys As New HashSet(Of Key)

    ''' <summary>
    ''' What dragging with the left button does; the right button always pans.
    ''' </summary>
    Public Property MouseMode As MouseModeType

    Public Sub New(ByVal dxCabinetRenderer As DxCabinetRenderer)
        renderer = dxCabinetRenderer
        renderer.ShouldDrawEdges = True
        renderer.FieldOfView = FieldOfViewRadians
        renderer.AmbientLight = AmbientLightLevel
        renderer.FullQualityWaitDuration = FullQualityWaitSeconds
        UpdateView()
    End Sub

    ''' <summary>
    ''' Replaces the renderer's models: one model for each distinct mzk3DModel, with two edge
    ''' vertices per edge of its objects, and one instance for each SceneModel.
    ''' </summary>
    Public Sub SetRenderedScene(ByVal scene As mzk3DScene)
        renderer.ClearAllModels()
        Dim addedModels As New Dictionary(Of mzk3DModel, (Index As Integer, Centre As Vector3))
        For Each sceneModel In scene.models
            Dim added As (Index As Integer, Centre As Vector3)
            If Not addedModels.TryGetValue(sceneModel.model, added) Then
                Dim vertices = MakeEdgeVertices(sceneModel.model)
                Dim centre = If(vertices.Length = 0, Vector3.Zero, BoundingSphere.FromPoints(vertices.Select(Function(v) v.position).ToArray()).Center)
                added = (renderer.AddModel(vertices), centre)
                addedModels.Add(sceneModel.model, added)
            End If
            Dim transform = ToMatrix(sceneModel.transform)
            renderer.AddModelInstance(added.Index, EdgeColor, transform, Vector3.TransformCoordinate(added.Centre, transform))
        Next
        sceneBounds = GetBounds(True)
        UpdateView()
    End Sub

    Private Shared Function MakeEdgeVertices(ByVal model As mzk3DModel) As DxCabinetRenderer.EdgeVertex()
        Return (From obj In model.mzkobjects
                From edge In obj.edges
                Let startPoint = ToVector(edge.startPoint), endPoint = ToVector(edge.endPoint)
                From position In {startPoint, endPoint}
                Select New DxCabinetRenderer.EdgeVertex(position, Vector3.Normalize(endPoint - startPoint))).ToArray()
    End Function

    ''' <summary>
    ''' The bounding sphere of every instance's edge vertices in the world, hidden models left out
    ''' unless includeHiddenModels; Nothing when there are none.
    ''' </summary>
    Private Function GetBounds(ByVal includeHiddenModels As Boolean) As BoundingSphere?
        Dim points = (From model In renderer.GetModels()
                      Where includeHiddenModels OrElse Not model.isHidden
                      From instance In model.GetInstances()
                      From vertex In model.vertexArrayEdges
                      Select Vector3.TransformCoordinate(vertex.position, instance.transformEntityToWorld)).ToArray()
        If points.Length = 0 Then Return Nothing
        Return BoundingSphere.FromPoints(points)
    End Function

    ''' <summary>
    ''' The camera stands at position and looks along direction; it turns and zooms about
    ''' position + direction.
    ''' </summary>
    Public Sub SetRenderCamera(ByVal position As Point3D, ByVal direction As Vector3D)
        cameraPosition = ToVector(position)
        cameraTarget = cameraPosition + New Vector3(CSng(direction.X), CSng(direction.Y), CSng(direction.Z))
        UpdateView()
    End Sub

    ''' <summary>
    ''' Keeps the view direction and moves the camera back from the centre of the instances'
    ''' bounding sphere until the sphere fits the narrower of the two fields of view.
    ''' </summary>
    Public Sub ZoomToModelExtents(ByVal includeHiddenModels As Boolean)
        Dim bounds = GetBounds(includeHiddenModels)
        If bounds Is Nothing Then Return

        Dim halfFieldOfView As Double = renderer.FieldOfView / 2
        Dim viewport = renderer.Viewport
        If viewport.Width < viewport.Height Then
            halfFieldOfView = Math.Atan(Math.Tan(halfFieldOfView) * viewport.Width / viewport.Height)
        End If
        Dim forward = Vector3.Normalize(cameraTarget - cameraPosition)
        cameraTarget = bounds.Value.Center
        cameraPosition = cameraTarget - forward * CSng(bounds.Value.Radius / Math.Sin(halfFieldOfView))
        UpdateView()
    End Sub

    ''' <summary>
    ''' Turns anti-aliasing on or off where the device supports it and, when turning it on, where
    ''' the adapter is not known to crash with it; otherwise logs why it stays off.
    ''' </summary>
    Public Sub SetAntialiasingEnabled(ByVal value As Boolean)
        If Not renderer.IsAntiAliasingSupported Then
            renderer.LogInfo("Anti-aliasing stays off: the device does not support MSAA.")
        ElseIf value AndAlso renderer.WillProbablyCrashIfMsaaEnabled Then
            renderer.LogInfo("Anti-aliasing stays off: this display adapter is known to crash with MSAA.")
        Else
            renderer.IsAntiAliasingEnabled = value
        End If
    End Sub

    ''' <summary>
    ''' Hands the camera to the renderer. A right vector of forward x up shows world +X on the
    ''' right when looking along +Y, where LookAtLH alone would mirror it. ZRange encloses the
    ''' part of the scene in front of the camera.
    ''' </summary>
    Private Sub UpdateView()
        renderer.WorldToViewTransform = Matrix.LookAtLH(cameraPosition, cameraTarget, WorldUp) * Matrix.Scaling(-1, 1, 1)
        If sceneBounds Is Nothing Then
            renderer.ZRange = DefaultZRange
            Return
        End If
        Dim depth = Vector3.Dot(sceneBounds.Value.Center - cameraPosition, Vector3.Normalize(cameraTarget - cameraPosition))
        Dim radius = sceneBounds.Value.Radius
        Dim near = Math.Max(depth - radius, radius / 1000)
        renderer.ZRange = New Vector2(near, Math.Max(depth + radius, near * 2))
    End Sub

    Public Sub OnMouseDown(ByVal isLeftButton As Boolean, ByVal x As Integer, ByVal y As Integer)
        If isLeftButton Then isLeftDragging = True Else isRightDragging = True
        lastMouseX = x
        lastMouseY = y
        isMoveFromEntryPending = False
    End Sub

    Public Sub OnMouseUp(ByVal isLeftButton As Boolean, ByVal x As Integer, ByVal y As Integer)
        If isLeftButton Then isLeftDragging = False Else isRightDragging = False
    End Sub

    ''' <summary>
    ''' Moves while the pointer is outside the control are ignored, and the first move after it
    ''' comes back only takes the position, so a drag goes on without a jump.
    ''' </summary>
    Public Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer, ByVal isMouseOver As Boolean)
        If Not isMouseOver Then Return
        Dim dx = x - lastMouseX
        Dim dy = y - lastMouseY
        lastMouseX = x
        lastMouseY = y
        If isMoveFromEntryPending Then
            isMoveFromEntryPending = False
            Return
        End If

        If isLeftDragging AndAlso MouseMode = MouseModeType.Orbit Then
            cameraPosition = Turn(cameraTarget, cameraPosition, -dx * RadiansPerPixel, dy * RadiansPerPixel)
        ElseIf isLeftDragging AndAlso MouseMode = MouseModeType.LookAround Then
            cameraTarget = Turn(cameraPosition, cameraTarget, -dx * RadiansPerPixel, -dy * RadiansPerPixel)
        ElseIf isLeftDragging OrElse isRightDragging Then
            Pan(dx, dy)
        Else
            Return
        End If
        UpdateView()
    End Sub

    Public Sub OnMouseEnter(ByVal isLeftDown As Boolean, ByVal isRightDown As Boolean)
        isMoveFromEntryPending = True
    End Sub

    Public Sub OnMouseLeave(ByVal isLeftDown As Boolean, ByVal isRightDown As Boolean)
    End Sub

    ''' <summary>
    ''' A positive delta moves the camera toward its target, a negative one away, by a factor per
    ''' notch; the target is never reached.
    ''' </summary>
    Public Sub OnMouseWheel(ByVal delta As Integer)
        cameraPosition = cameraTarget + (cameraPosition - cameraTarget) * CSng(Math.Pow(ZoomFactorPerNotch, delta / WheelDeltaPerNotch))
        UpdateView()
    End Sub

    Public Sub OnKeyDown(ByVal key As Key)
        heldKeys.Add(key)
    End Sub

    Public Sub OnKeyUp(ByVal key As Key)
        heldKeys.Remove(key)
    End Sub

    ''' <summary>
    ''' Ends every held key and drag, so the view does not move on by itself.
    ''' </summary>
    Public Sub OnFocusLost()
        heldKeys.Clear()
        isLeftDragging = False
        isRightDragging = False
    End Sub

    ''' <summary>
    ''' Moves camera and target while an arrow key or W, A, S, D is held, at the scene's radius per
    ''' second.
    ''' </summary>
    Public Sub OnRenderUpdate(ByVal elapsedS As Double)
        Dim forward = Vector3.Normalize(cameraTarget - cameraPosition)
        Dim right = Vector3.Normalize(Vector3.Cross(forward, WorldUp))
        Dim motion = Vector3.Zero
        If heldKeys.Contains(Key.Up) OrElse heldKeys.Contains(Key.W) Then motion += forward
        If heldKeys.Contains(Key.Down) OrElse heldKeys.Contains(Key.S) Then motion -= forward
        If heldKeys.Contains(Key.Right) OrElse heldKeys.Contains(Key.D) Then motion += right
        If heldKeys.Contains(Key.Left) OrElse heldKeys.Contains(Key.A) Then motion -= right
        If motion = Vector3.Zero Then Return

        motion *= CSng(elapsedS * If(sceneBounds Is Nothing, 1, sceneBounds.Value.Radius))
        cameraPosition += motion
        cameraTarget += motion
        UpdateView()
    End Sub

    ''' <summary>
    ''' Moves camera and target across the view by the world size of a pixel at the target's
    ''' distance, so the scene follows the cursor.
    ''' </summary>
    Private Sub Pan(ByVal dx As Integer, ByVal dy As Integer)
        Dim offset = cameraTarget - cameraPosition
        Dim forward = Vector3.Normalize(offset)
        Dim right = Vector3.Normalize(Vector3.Cross(forward, WorldUp))
        Dim up = Vector3.Cross(right, forward)
        Dim pixelSize = 2 * offset.Length() * Math.Tan(renderer.FieldOfView / 2) / renderer.Viewport.Height
        Dim motion = (up * dy - right * dx) * CSng(pixelSize)
        cameraPosition += motion
        cameraTarget += motion
    End Sub

    ''' <summary>
    ''' Turns point about centre by azimuthRadians about world Z and tilts it by elevationRadians,
    ''' stopping short of straight up or down. The distance to centre is kept.
    ''' </summary>
    Private Shared Function Turn(ByVal centre As Vector3, ByVal point As Vector3, ByVal azimuthRadians As Double, ByVal elevationRadians As Double) As Vector3
        Dim offset = point - centre
        Dim distance = offset.Length()
        Dim azimuth = Math.Atan2(offset.Y, offset.X) + azimuthRadians
        Dim elevation = Math.Max(-MaxElevationRadians, Math.Min(MaxElevationRadians, Math.Asin(offset.Z / distance) + elevationRadians))
        Return centre + New Vector3(CSng(Math.Cos(elevation) * Math.Cos(azimuth)), CSng(Math.Cos(elevation) * Math.Sin(azimuth)), CSng(Math.Sin(elevation))) * distance
    End Function

    Private Shared Function ToVector(ByVal point As Point3D) As Vector3
        Return New Vector3(CSng(point.X), CSng(point.Y), CSng(point.Z))
    End Function

    Private Shared Function ToMatrix(ByVal m As Matrix3D) As Matrix
        Return New Matrix(CSng(m.M11), CSng(m.M12), CSng(m.M13), CSng(m.M14),
                          CSng(m.M21), CSng(m.M22), CSng(m.M23), CSng(m.M24),
                          CSng(m.M31), CSng(m.M32), CSng(m.M33), CSng(m.M34),
                          CSng(m.OffsetX), CSng(m.OffsetY), CSng(m.OffsetZ), CSng(m.M44))
    End Function

    ''' <summary>
    ''' Holds nothing of its own: the control disposes the renderer after this.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
