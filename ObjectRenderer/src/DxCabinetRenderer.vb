' A Direct3D 11 renderer built on SharpDX that keeps materials, models with edge-line vertex
' buffers, and per-model instances in slot lists whose freed indices are reused, and draws every
' visible instance's edges into off-screen targets. Property setters and the add/remove methods
' raise an invalidation flag. Render consumes that flag and either draws a full-quality pass at
' once or draws a quick pass and schedules a full-quality pass for when FullQualityWaitDuration
' has elapsed. Each Render must be followed by Flip, which presents through the swap chain or,
' with none, flushes and waits on an event query. Failures in Render and Flip are passed to
' ErrorHandler instead of being thrown, and Dispose releases models, materials, pipeline objects,
' targets and finally the device.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop

Imports SharpDX.D3DCompiler
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11

Partial Public Class DxCabinetRenderer : Implements IDisposable

    Private Const UseReferenceDriver = False


    ''' <summary>
    ''' Color targets use four 8-bit normalized channels. Render passes this same format to
    ''' ResolveSubresource, so the textures drawn with and without anti-aliasing must share it.
    ''' </summary>
    Private Const RenderTargetFormat As Integer = SharpDX.DXGI.Format.R8G8B8A8_UNorm
    ''' <summary>
    ''' The depth texture is typeless R32 so that one resource can be viewed as a D32_Float
    ''' depth-stencil for writing and as an R32_Float shader resource for reading.
    ''' ResolveDepthMsToSs reads depth through such a view.
    ''' </summary>
    Private Const DepthStencilFormatTypeless As Integer = SharpDX.DXGI.Format.R32_Typeless
    Private Const DepthStencilFormatRead As Integer = SharpDX.DXGI.Format.R32_Float
    Private Const DepthStencilFormatWrite As Integer = SharpDX.DXGI.Format.D32_Float
    Private Const DepthStencilFormatFallback As Integer = SharpDX.DXGI.Format.D24_UNorm_S8_UInt

    Private Const ShouldUseQuadAntiAliasing = False

    Private Const ShouldCheckMaterialPixelsForTransparency = False

    ''' <summary>
    ''' Material slot 0 is the default. RemoveMaterial refuses to remove it, new models start on it,
    ''' models whose material is removed fall back to it, and ClearAllMaterials re-creates it at
    ''' this index.
    ''' </summary>
    Public Const materialIndexDefault As Integer = 0

    ''' <summary>
    ''' Disposes the object and clears the caller's reference, so a second call on the same field
    ''' does nothing. Dispose relies on this for fields that may never have been created.
    ''' </summary>
    Private Shared Sub DisposeAndNullify(ByRef obj As IDisposable)
        If (Not obj Is Nothing) Then
            obj.Dispose()
            obj = Nothing
        End If
    End Sub

    ' Supported feature levels - listed in order of preference (highest to lowest)
    Private Shared ReadOnly FeatureLevelsInAttemptOrder() As FeatureLevel = {
        FeatureLevel.Level_11_0,
        FeatureLevel.Level_10_1,
        FeatureLevel.Level_10_0
    }

    ''' <summary>
    ''' Returns true as soon as the device reports support for any one of the three listed levels.
    ''' The list order only affects how early Any stops, not the result.
    ''' </summary>
    Public Shared Function IsAnyFeatureLevelSupported()
        Return FeatureLevelsInAttemptOrder.Any(Function(fl) Device.IsSupportedFeatureLevel(fl))
    End Function

    ''' <summary>
    ''' Nothing until the first call to IsSupportedOnCurrentPlatform. From then on it holds the
    ''' combined OS and feature-level answer for the rest of the process.
    ''' </summary>
    Private Shared CachedIsSupportedOnCurrentPlatform As Boolean? = Nothing

    Public Shared Function IsSupportedOnCurrentPlatform()
        If CachedIsSupportedOnCurrentPlatform.HasValue Then Return CachedIsSupportedOnCurrentPlatform

        Dim versionInfo = Environment.OSVersion.Version
        ' Accepts OS version 6.1 and later. Any major version above 6 passes outright, and major 6
        ' also needs a minor above 0, so 6.0 fails and 6.1 passes.
        Dim isOsOk = (versionInfo.Major > 6) OrElse ((versionInfo.Major = 6) And (versionInfo.Minor > 0))

        ' Because AndAlso short-circuits, the feature-level probe runs only when the OS check
        ' passed.
        CachedIsSupportedOnCurrentPlatform = isOsOk AndAlso IsAnyFeatureLevelSupported()
        Return CachedIsSupportedOnCurrentPlatform
    End Function

    Private Shared Function IsBitmapSupported(bitmap As BitmapSource) As Boolean
        ' A missing bitmap counts as supported. Any other bitmap passes only in one of the four
        ' listed WPF pixel formats, the same four that GetSupportedPixelFormatForDxgiFormat
        ' accepts.
        If (bitmap Is Nothing) Then Return True

        Select Case (bitmap.Format)
            Case PixelFormats.Bgra32 : Return True
            Case PixelFormats.Bgr32 : Return True
            Case PixelFormats.Bgr24 : Return True
            Case PixelFormats.Gray8 : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Every accepted format, the 24-bit and gray ones included, maps to the same BGRA DXGI format,
    ''' so the texture always has four 8-bit channels per texel whatever the source holds. Any other
    ''' format throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Function GetSupportedPixelFormatForDxgiFormat(pixelFormat As PixelFormat) As SharpDX.DXGI.Format
        Select Case (pixelFormat)
            Case PixelFormats.Bgra32 : Return SharpDX.DXGI.Format.B8G8R8A8_UNorm
            Case PixelFormats.Bgr32 : Return SharpDX.DXGI.Format.B8G8R8A8_UNorm
            Case PixelFormats.Bgr24 : Return SharpDX.DXGI.Format.B8G8R8A8_UNorm
            Case PixelFormats.Gray8 : Return SharpDX.DXGI.Format.B8G8R8A8_UNorm
            Case Else : Throw New ArgumentOutOfRangeException("Couldn't convert Pixel Format " & pixelFormat.ToString() & " to a usable DXGI format!")
        End Select
    End Function

    Public Structure FaceVertex
        ''' <summary>
        ''' 24 bytes: 12 for the position, 4 for the packed normal and 8 for the texture coordinate.
        ''' This count must match the field layout below.
        ''' </summary>
        Public Shared ReadOnly Size = 6 * 4
        Public position As SharpDX.Vector3
        ''' <summary>
        ''' Holds the normal packed by CompressNormal into one 32-bit word rather than three floats.
        ''' </summary>
        Public normal As UInteger
        Public texCoord As SharpDX.Vector2
        Public Sub New(position As SharpDX.Vector3, normal As SharpDX.Vector3, texCoord As SharpDX.Vector2)
            Me.position = position
            Me.normal = CompressNormal(normal)
            Me.texCoord = texCoord
        End Sub
    End Structure

    Public Structure EdgeVertex
        ''' <summary>
        ''' 16 bytes: 12 for the position and 4 for the packed direction. DrawModelEdges passes this
        ''' value as the vertex stride.
        ''' </summary>
        Public Shared ReadOnly Size = 3 * 4 + 4
        Public position As SharpDX.Vector3
        ''' <summary>
        ''' The edge direction is packed with the same 10-bit scheme as face normals.
        ''' </summary>
        Public edgeDir As UInteger
        Public Sub New(position As SharpDX.Vector3, edgeDir As SharpDX.Vector3)
            Me.position = position
            Me.edgeDir = CompressNormal(edgeDir)
        End Sub
    End Structure

    Public Structure GBufferVertex
        ''' <summary>
        ''' Two Vector2 fields, 16 bytes in total. This is the stride both full-screen quad draws
        ''' use when binding vertexBufGBuffer.
        ''' </summary>
        Public Shared ReadOnly Size = 4 * 4
        Public position As SharpDX.Vector2
        Public depthCoord As SharpDX.Vector2
        Public Sub New(position As SharpDX.Vector2, depthCoord As SharpDX.Vector2)
            Me.position = position
            Me.depthCoord = depthCoord
        End Sub
    End Structure

    ''' <summary>
    ''' Packs a vector with components in [-1, 1] into three 10-bit fields at bits 0, 10 and 20,
    ''' leaving the top two bits zero. Each component is remapped to [0, 1] and scaled to 0..1023,
    ''' so 1.0 becomes 1023 and -1.0 becomes 0.
    ''' </summary>
    Public Shared Function CompressNormal(normal As SharpDX.Vector3) As UInteger
        ' A NaN in any component makes the sum NaN, and the result is then 0, which
        ' DecompressNormal turns into (-1, -1, -1).
        If (Single.IsNaN(normal.X + normal.Y + normal.Z)) Then Return 0

        ' The clamp saturates out-of-range input. For example, a component of 3.0 maps to 2.0, is
        ' clamped to 1 and packs to 1023, exactly like 1.0.
        normal = SharpDX.Vector3.Clamp(0.5F + 0.5F * normal, SharpDX.Vector3.Zero, SharpDX.Vector3.One)

        Dim result As UInteger = 0
        result = result Or (CSng(normal.X * 1023) << 0)
        result = result Or (CSng(normal.Y * 1023) << 10)
        result = result Or (CSng(normal.Z * 1023) << 20)
        Return result
    End Function

    ''' <summary>
    ''' Inverse of CompressNormal: each 10-bit field is masked out and mapped from 0..1023 back to
    ''' -1..1. Raw 1023 gives -1 + 2 × 1 = 1, and raw 0 gives -1. The result is not renormalized, so
    ''' each component can be off by up to one step of 2/1023, about 0.002.
    ''' </summary>
    Public Shared Function DecompressNormal(normal As UInteger) As SharpDX.Vector3
        Dim xRaw As UInteger = ((normal >> 0) And 1023)
        Dim x As Single = -1.0F + 2.0F * (xRaw * (1.0F / 1023.0F))

        Dim yRaw As UInteger = ((normal >> 10) And 1023)
        Dim y As Single = -1.0F + 2.0F * (yRaw * (1.0F / 1023.0F))

        Dim zRaw As UInteger = ((normal >> 20) And 1023)
        Dim z As Single = -1.0F + 2.0F * (zRaw * (1.0F / 1023.0F))

        Return New SharpDX.Vector3(x, y, z)
    End Function

    ''' <summary>
    ''' Optional callbacks. Each is invoked only when set; when one is missing, its message or
    ''' exception is dropped without any output.
    ''' </summary>
    Public LogInfoConsumer As Action(Of String)
    Public LogErrorConsumer As Action(Of String)
    Public ErrorHandler As Action(Of Exception)

    ''' <summary>
    ''' Prefixes the message with the current local time in long time format before handing it to
    ''' the consumer.
    ''' </summary>
    Public Sub LogInfo(ByVal message As String)
        If (LogInfoConsumer Is Nothing) Then Exit Sub
        LogInfoConsumer(DateTime.Now.ToLongTimeString & ": " & message)
    End Sub
    Private Sub LogError(ByVal message As String)
        If (LogErrorConsumer Is Nothing) Then Exit Sub
        LogErrorConsumer(DateTime.Now.ToLongTimeString & ": " & message)
    End Sub

    ''' <summary>
    ''' Without an ErrorHandler the exception is discarded unlogged. With one, the device-removed
    ''' reason is logged through LogInfo first. GetDeviceRemovedReason never returns Nothing, so
    ''' that line appears even for a healthy device, where it reads S_OK.
    ''' </summary>
    Private Sub HandleError(ByVal ex As Exception)
        If (ErrorHandler Is Nothing) Then Return

        Dim deviceRemovedReason As String = GetDeviceRemovedReason()
        If deviceRemovedReason IsNot Nothing Then LogInfo(deviceRemovedReason)

        ErrorHandler(ex)
    End Sub


    Private isInitializedVal As Boolean

    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return isInitializedVal
        End Get
    End Property


    Private isInvalidatedVal As Boolean

    Public ReadOnly Property IsInvalidated As Boolean
        Get
            ' Also true while a delayed full-quality pass is due. A caller that polls this before
            ' calling Render therefore triggers that pass once the wait has elapsed.
            Return isInvalidatedVal Or DoesNeedFullQualityPass()
        End Get
    End Property

    Public Sub ForceInvalidate()
        ' Marks the frame dirty without changing any setting, so the next Render draws again.
        isInvalidatedVal = True
    End Sub


    ''' <summary>
    ''' Creates and releases a DXGI factory and its first adapter on every read, and describes only
    ''' that adapter.
    ''' </summary>
    Public ReadOnly Property AdapterDescription As String
        Get
            Dim factory As SharpDX.DXGI.Factory1 = New SharpDX.DXGI.Factory1()
            Try
                Using adapter As SharpDX.DXGI.Adapter1 = factory.GetAdapter1(0)
                    Return adapter.Description1.Description
                End Using
            Finally
                ' Runs in Finally, so the factory is released even if GetAdapter1 throws. The
                ' Using block has already released the adapter by then.
                DisposeAndNullify(factory)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsAntiAliasingSupported As Boolean
        Get
            ' Zero quality levels means the hardware offers no usable multisampling, and the
            ' IsAntiAliasingEnabled setter then refuses any value.
            Return (msaaQualityCount > 0)
        End Get
    End Property

    Public ReadOnly Property WillProbablyCrashIfMsaaEnabled As Boolean
        Get
            Dim gpuName As String = AdapterDescription
            ' All three substrings must appear in the adapter description. Every read creates and
            ' releases a DXGI factory through AdapterDescription.
            Return gpuName.Contains("Intel") AndAlso gpuName.Contains("Iris") AndAlso gpuName.Contains("Xe")
        End Get
    End Property

    Private isAntialiasingEnabledVal As Boolean

    Public Property IsAntiAliasingEnabled As Boolean
        Get
            Return isAntialiasingEnabledVal
        End Get
        Set(value As Boolean)
            ' Throws whenever anti-aliasing is unsupported, even when the value is false, so
            ' callers must check IsAntiAliasingSupported first. An unchanged value returns before
            ' any target is rebuilt.
            If (Not IsAntiAliasingSupported) Then Throw New InvalidOperationException("Attempted to enable/disable anti-aliasing when it's not supported on given hardware! Check with property 'IsAntiAliasingSupported'!")
            If (value = isAntialiasingEnabledVal) Then Exit Property

            isAntialiasingEnabledVal = value
            ' UpdateRenderTargets runs before the frame is marked dirty, so the next Render uses
            ' the targets that match the new setting.
            UpdateRenderTargets()

            isInvalidatedVal = True
        End Set
    End Property


    Private fullQualityWaitDurationVal As Double

    ''' <summary>
    ''' Seconds to wait after the last change before the full-quality pass is drawn. At zero or
    ''' below, Render draws every redraw at full quality immediately.
    ''' </summary>
    Public Property FullQualityWaitDuration As Double
        Get
            Return fullQualityWaitDurationVal
        End Get
        Set(value As Double)
            If (value = fullQualityWaitDurationVal) Then Exit Property

            fullQualityWaitDurationVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private worldToViewTransformVal As SharpDX.Matrix

    Public Property WorldToViewTransform As SharpDX.Matrix
        Get
            Return worldToViewTransformVal
        End Get
        Set(value As SharpDX.Matrix)
            ' Every setter from here on follows one pattern. An equal value returns early so it
            ' does not force a redraw; otherwise the field is stored and the frame invalidated.
            ' Matrix equality is exact, so a recomputed transform differing only in rounding still
            ' invalidates.
            If (worldToViewTransformVal = value) Then Exit Property

            worldToViewTransformVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private zRangeVal As SharpDX.Vector2

    ''' <summary>
    ''' X is the near distance and Y the far distance, passed in that order to PerspectiveFovLH by
    ''' MakeProjectionTransform.
    ''' </summary>
    Public Property ZRange As SharpDX.Vector2
        Get
            Return zRangeVal
        End Get
        Set(value As SharpDX.Vector2)
            If (zRangeVal = value) Then Exit Property

            zRangeVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private zDepthBiasEdgesVal As Single

    ''' <summary>
    ''' Copied into g_zDepthBias of the per-frame edge constants on each drawn frame.
    ''' </summary>
    Public Property ZDepthBiasEdges As Single
        Get
            Return zDepthBiasEdgesVal
        End Get
        Set(value As Single)
            If (zDepthBiasEdgesVal = value) Then Exit Property

            zDepthBiasEdgesVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private zBiasEdgesVal As Single

    ''' <summary>
    ''' Copied into g_zBias of the per-frame edge constants on each drawn frame.
    ''' </summary>
    Public Property ZBiasEdges As Single
        Get
            Return zBiasEdgesVal
        End Get
        Set(value As Single)
            If (zBiasEdgesVal = value) Then Exit Property

            zBiasEdgesVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private fieldOfViewVal As Single

    ''' <summary>
    ''' Passed to PerspectiveFovLH as the vertical field of view, in radians.
    ''' </summary>
    Public Property FieldOfView As Single
        Get
            Return fieldOfViewVal
        End Get
        Set(value As Single)
            If (value = fieldOfViewVal) Then Exit Property

            fieldOfViewVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private ambientLightVal As Single

    ''' <summary>
    ''' Render also derives the directional light intensity as 1 minus this value, so an ambient
    ''' level of 0.25 leaves 0.75 for the light.
    ''' </summary>
    Public Property AmbientLight As Single
        Get
            Return ambientLightVal
        End Get
        Set(value As Single)
            If (ambientLightVal = value) Then Exit Property

            ambientLightVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private shouldDrawFacesVal As Boolean

    Public Property ShouldDrawFaces As Boolean
        Get
            Return shouldDrawFacesVal
        End Get
        Set(value As Boolean)
            If (shouldDrawFacesVal = value) Then Exit Property

            shouldDrawFacesVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private shouldDrawFacesWithFlatColorVal As Boolean

    Public Property ShouldDrawFacesWithFlatColor As Boolean
        Get
            Return shouldDrawFacesWithFlatColorVal
        End Get
        Set(value As Boolean)
            If (shouldDrawFacesWithFlatColorVal = value) Then Exit Property

            shouldDrawFacesWithFlatColorVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private shouldDrawEdgesVal As Boolean

    ''' <summary>
    ''' DrawModelEdges returns without drawing anything while this is false.
    ''' </summary>
    Public Property ShouldDrawEdges As Boolean
        Get
            Return shouldDrawEdgesVal
        End Get
        Set(value As Boolean)
            If (shouldDrawEdgesVal = value) Then Exit Property

            shouldDrawEdgesVal = value
            isInvalidatedVal = True
        End Set
    End Property

    Private shouldAlwaysDrawLowEdgeDetailObjectsAsFilledVal
    Public Property ShouldAlwaysDrawLowEdgeDetailObjectsAsFilled
        Get
            Return shouldAlwaysDrawLowEdgeDetailObjectsAsFilledVal
        End Get
        Set(value)
            If (shouldAlwaysDrawLowEdgeDetailObjectsAsFilledVal = value) Then Exit Property

            shouldAlwaysDrawLowEdgeDetailObjectsAsFilledVal = value
            isInvalidatedVal = True
        End Set
    End Property


    Private viewportVal As Rect

    ''' <summary>
    ''' Used both for the rasterizer viewport and for the aspect ratio of the projection.
    ''' </summary>
    Public ReadOnly Property Viewport As Rect
        Get
            Return viewportVal
        End Get
    End Property

    ''' <summary>
    ''' Statistics reported by GetDeveloperText. AddModel and RemoveModel keep edgeCount up to date,
    ''' and ClearAllModels resets all of them to zero.
    ''' </summary>
    Private vertexCount As Integer
    Private indexCount As Integer
    Private triangleCount As Integer
    Private edgeCount As Integer

    Public Function GetVertexCount() As Integer
        Return vertexCount
    End Function
    Public Function GetIndexCount() As Integer
        Return indexCount
    End Function
    Public Function GetTriangleCount() As Integer
        Return triangleCount
    End Function
    Public Function GetEdgeCount() As Integer
        Return edgeCount
    End Function
    Private modelInstanceCount As Integer

    ''' <summary>
    ''' Live models are the slots minus the freed ones. For example, 5 slots with 2 freed indices
    ''' gives 3.
    ''' </summary>
    Public Function GetModelCount() As Integer
        Return (modelsList.Count - modelsListFreeIndices.Count)
    End Function
    Public Function GetModelInstanceCount() As Integer
        Return modelInstanceCount
    End Function
    Public Function GetMaterialCount() As Integer
        Return (materialsList.Count - materialsListFreeIndices.Count)
    End Function

    Public Function MakeProjectionTransform() As SharpDX.Matrix
        ' Builds a left-handed perspective projection from the viewport's width-to-height ratio.
        ' An 800×600 viewport gives an aspect of 1.333.
        Return SharpDX.Matrix.PerspectiveFovLH(FieldOfView, viewportVal.Width / viewportVal.Height, ZRange.X, ZRange.Y)
    End Function

    ''' <summary>
    ''' Adds the program to programsSet so Dispose releases it. Returning the same object lets a
    ''' caller create, register and assign a program in one expression.
    ''' </summary>
    Private Function RegisterProgram(ByVal program As Program) As Program
        programsSet.Add(program)
        Return program
    End Function

    ''' <summary>
    ''' Free-list insert: the most recently freed index is reused first, otherwise the item is
    ''' appended. For example, with [A, Nothing, C] and free [1], a new item lands in slot 1 and the
    ''' free list empties. The returned index identifies the item until it is removed.
    ''' </summary>
    Private Shared Function AddToOpenSlot(Of T)(ByVal item As T, ByVal list As List(Of T), ByVal freeIndices As List(Of Integer)) As Integer
        If (freeIndices.Count = 0) Then
            Dim index = list.Count
            list.Add(item)
            Return index
        Else
            Dim index = freeIndices(freeIndices.Count - 1)
            freeIndices.RemoveAt(freeIndices.Count - 1)
            list(index) = item
            Return index
        End If
    End Function

    ''' <summary>
    ''' Removing the last slot shrinks the list; removing any other slot leaves Nothing in it and
    ''' records the index as free, so no other item's index shifts. For example, [A, B, C] minus
    ''' slot 1 gives [A, Nothing, C] with free [1]. Then removing slot 2 gives [A, Nothing] with
    ''' free still [1], and the live count 2 − 1 = 1 stays right. The slot passed in must hold a
    ''' live item.
    ''' </summary>
    Private Shared Function RemoveAtSlot(Of T)(ByVal slot As Integer, ByVal list As List(Of T), ByVal freeIndices As List(Of Integer)) As T
        Dim contents = list(slot)
        If (slot = (list.Count - 1)) Then
            list.RemoveAt(list.Count - 1)
        Else
            list(slot) = Nothing
            freeIndices.Add(slot)
        End If
        Return contents
    End Function

    Public Function AddMaterial() As Integer
        isInvalidatedVal = True

        Dim material = New Material(device)
        Return AddToOpenSlot(material, materialsList, materialsListFreeIndices)
    End Function

    Public Sub RemoveMaterial(ByVal materialIndex As Integer)
        ' The default material is silently kept rather than removed.
        If (materialIndex = materialIndexDefault) Then Return
        isInvalidatedVal = True

        ' Models are moved to the default material before the slot is freed, so none is left
        ' pointing at a disposed material or a slot about to be reused.
        For Each usingModel In GetModels()
            If (usingModel.MaterialIndex <> materialIndex) Then Continue For
            usingModel.MaterialIndex = materialIndexDefault
        Next

        Dim removedMaterial = RemoveAtSlot(materialIndex, materialsList, materialsListFreeIndices)
        removedMaterial.Dispose()
    End Sub

    Public Function GetModels() As IEnumerable(Of Model)
        Return modelsList.Where(Function(m) (Not m Is Nothing))
    End Function

    Public Function AddModel(ByVal edgeVertices As EdgeVertex()) As Integer
        isInvalidatedVal = True

        ' Every new model starts on the default material. Its ModelIndex is stored only after the
        ' slot is known.
        Dim model = New Model(device, materialIndexDefault, edgeVertices)
        ' Edges are drawn as a line list with two vertices per edge, so 24 edge vertices count as
        ' 12 edges.
        edgeCount += (model.vertexCountEdges / 2)

        Dim modelIndex = AddToOpenSlot(model, modelsList, modelsListFreeIndices)
        model.ModelIndex = modelIndex

        Return modelIndex
    End Function


    Public Sub RemoveModel(ByVal modelIndex As Integer)
        isInvalidatedVal = True

        ' modelIndex must hold a live model, since the slot is freed without a check.
        Dim model = RemoveAtSlot(modelIndex, modelsList, modelsListFreeIndices)
        ' Instances of the removed model are also dropped from the transparent list, so that list
        ' keeps no reference to a disposed model.
        modelInstancesTransparentSorted.RemoveAll(Function(other) other.model Is model)
        edgeCount -= (model.vertexCountEdges / 2)
        ' Only live instances are subtracted. A model with 4 instance slots of which 1 is free
        ' lowers the count by 3.
        modelInstanceCount -= (model.instancesList.Count - model.instancesListFreeIndices.Count)
        model.Dispose()
    End Sub

    Public Function IsModelHidden(ByVal modelIndex As Integer) As Boolean
        ' The List indexer throws for an index past the end. An emptied slot inside the list
        ' reports not hidden.
        Dim model = modelsList(modelIndex)
        Return ((Not model Is Nothing) AndAlso model.isHidden)
    End Function

    Public Sub SetModelHidden(ByVal modelIndex As Integer, ByVal shouldHide As Boolean)
        ' The frame is invalidated even when the slot is empty and nothing changes.
        isInvalidatedVal = True

        Dim model = modelsList(modelIndex)
        If (model Is Nothing) Then Exit Sub

        model.isHidden = shouldHide
    End Sub

    ''' <summary>
    ''' The returned index is local to the model. An instance is addressed by the pair of modelIndex
    ''' and this index, which is what RemoveModelInstance expects.
    ''' </summary>
    Public Function AddModelInstance(ByVal modelIndex As Integer, ByVal colorEdges As SharpDX.Vector4, ByVal instanceToWorldTransform As SharpDX.Matrix, ByVal centroid As SharpDX.Vector3) As Integer
        isInvalidatedVal = True

        Dim model = modelsList(modelIndex)
        Dim material As Material = materialsList(model.MaterialIndex)
        Dim instance = New ModelInstance(model, colorEdges, instanceToWorldTransform, centroid)
        modelInstanceCount += 1

        Return AddToOpenSlot(instance, model.instancesList, model.instancesListFreeIndices)
    End Function

    Public Sub RemoveModelInstance(ByVal modelIndex As Integer, ByVal instanceIndex As Integer)
        isInvalidatedVal = True

        Dim model = modelsList(modelIndex)
        Dim material As Material = materialsList(model.MaterialIndex)
        ' The counter drops before the slot is freed, so the caller must pass an instance that is
        ' still live.
        modelInstanceCount -= 1
        RemoveAtSlot(instanceIndex, model.instancesList, model.instancesListFreeIndices)
    End Sub

    Public Sub ClearAllMaterials()
        ClearAllMaterials(False)
    End Sub

    ''' <summary>
    ''' isDisposing is True only when called from Dispose; it skips re-creating the default material
    ''' on a device about to be released.
    ''' </summary>
    Private Sub ClearAllMaterials(ByVal isDisposing As Boolean)
        isInvalidatedVal = True

        For Each material In materialsList
            If (Not material Is Nothing) Then material.Dispose()
        Next
        materialsList.Clear()
        materialsListFreeIndices.Clear()

        If (isDisposing = False) Then
            Dim defaultMaterialIndex = AddMaterial()
            ' After Clear both lists are empty, so AddToOpenSlot appends at index 0. The check
            ' confirms the default material really sits at materialIndexDefault.
            If (defaultMaterialIndex <> materialIndexDefault) Then
                Throw New Exception("Assertion Failure! Couldn't re-add default material after clear operation!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Models are disposed before the lists are cleared, and the transparent list and every
    ''' statistic are reset with them. Materials are left untouched.
    ''' </summary>
    Public Sub ClearAllModels()
        isInvalidatedVal = True

        For Each model In modelsList
            If (Not model Is Nothing) Then model.Dispose()
        Next
        modelsList.Clear()
        modelsListFreeIndices.Clear()

        modelInstancesTransparentSorted.Clear()

        indexCount = 0
        vertexCount = 0
        triangleCount = 0
        edgeCount = 0
        modelInstanceCount = 0
    End Sub

    ''' <summary>
    ''' Rounds up to a power of two by copying the highest set bit of x − 1 into every lower bit and
    ''' adding 1. For example, 5 → 4 → 7 → 8, while an exact power stays put: 8 → 7 → 8. An input of
    ''' 0 gives −1, which the arithmetic shifts keep at −1, and adding 1 returns 0.
    ''' </summary>
    Private Shared Function GetContainingPowOf2(ByVal x As Integer) As Integer
        x -= 1
        x = x Or (x >> 1)
        x = x Or (x >> 2)
        x = x Or (x >> 4)
        x = x Or (x >> 8)
        x = x Or (x >> 16)
        x += 1
        Return x
    End Function

    ''' <summary>
    ''' Releases models and materials first, then pipeline objects, programs, buffers, states and
    ''' render-target resources, and the swap chain and device last. Every earlier object was
    ''' created on that device.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        LogInfo("Disposing...")

        ClearAllModels()
        ' Passing True stops ClearAllMaterials from re-creating the default material.
        ClearAllMaterials(True)

        DisposeAndNullify(samplerLinearWrapped)
        DisposeAndNullify(vertexBufGBuffer)

        DisposeAndNullify(inputLayoutFaces)
        DisposeAndNullify(inputLayoutEdges)
        DisposeAndNullify(inputLayoutFacesFlatColor)
        DisposeAndNullify(inputLayoutDepthMsToSs)
        DisposeAndNullify(inputLayoutBlitTexture)

        ' Releases every program that went through RegisterProgram, then empties the set.
        For Each program In programsSet
            program.Dispose()
        Next
        programsSet.Clear()

        DisposeAndNullify(constBufPerObject)
        DisposeAndNullify(constBufPerFrameGlobal)
        DisposeAndNullify(constBufPerFrameEdges)

        DisposeAndNullify(blendStateTransparency)
        DisposeAndNullify(blendStateOpaque)

        DisposeAndNullify(rasterizerStateFullScreenQuad)
        DisposeAndNullify(rasterizerStateEdges)

        DisposeAndNullify(depthStateWriteOnly)
        DisposeAndNullify(depthStateReadOnly)
        DisposeAndNullify(depthStateReadWrite)

        DisposeAndNullify(colorSsTex)
        DisposeAndNullify(colorSsView)
        DisposeAndNullify(colorSsRenderTarget)
        DisposeAndNullify(depthSsTex)
        DisposeAndNullify(depthSsView)
        DisposeAndNullify(depthSsDepthStencil)

        DisposeAndNullify(colorMsTex)
        DisposeAndNullify(colorMsRenderTarget)
        DisposeAndNullify(depthMsTex)
        DisposeAndNullify(depthMsView)
        DisposeAndNullify(depthMsDepthStencil)
        DisposeAndNullify(colorSharedTex)
        DisposeAndNullify(colorSharedRenderTarget)

        DisposeAndNullify(swapChain)
        DisposeAndNullify(device)
        ' IsDestroyed reports true from here on.
        isDisposed = True

        LogInfo("Disposed successfully!")
    End Sub

    Private isDisposed As Boolean

    Public Function IsDestroyed() As Boolean
        Return isDisposed
    End Function

    Private windowHandle As IntPtr

    Private device As Device
    Private swapChain As SharpDX.DXGI.SwapChain

    Public ReadOnly Property ImageSize As System.Windows.Size
        Get
            Return renderTargetSize
        End Get
    End Property
    ''' <summary>
    ''' The size of the render targets, exposed read-only as ImageSize.
    ''' </summary>
    Private renderTargetSize As System.Windows.Size

    ''' <summary>
    ''' GetDeveloperText shows these as "x{samples} q{quality}", or "Unsupported" when the quality
    ''' count is not positive.
    ''' </summary>
    Private msaaSampleCount As Integer
    Private msaaQualityCount As Integer

    ''' <summary>
    ''' The colorMs and depthMs resources are drawn to only by full-quality passes with
    ''' anti-aliasing on. Render resolves colorMsTex into colorSsTex, and when colorSharedTex exists
    ''' it receives a copy of colorSsTex through BlitTexture.
    ''' </summary>
    Private colorMsTex As Texture2D
    Private colorSsTex As Texture2D
    Private depthMsTex As Texture2D
    Private depthSsTex As Texture2D
    Private colorSharedTex As Texture2D
    Private colorMsRenderTarget As RenderTargetView
    Private colorSsRenderTarget As RenderTargetView
    Private colorSharedRenderTarget As RenderTargetView
    Private depthMsDepthStencil As DepthStencilView
    Private depthSsDepthStencil As DepthStencilView
    Private colorSsView As ShaderResourceView
    Private depthSsView As ShaderResourceView
    Private depthMsView As ShaderResourceView

    ''' <summary>
    ''' Edges are drawn with the read-only state, Render leaves the read-write state bound
    ''' afterwards, and both full-screen passes use the write-only state.
    ''' </summary>
    Private depthStateReadWrite As DepthStencilState
    Private depthStateReadOnly As DepthStencilState
    Private depthStateWriteOnly As DepthStencilState

    Private rasterizerStateEdges As RasterizerState
    Private rasterizerStateFullScreenQuad As RasterizerState

    Private blendStateOpaque As BlendState
    Private blendStateTransparency As BlendState

    Private fullQualityWaitDurationNow As Double
    Private isFullQualityPassPending As Boolean
    ''' <summary>
    ''' Stopwatch timestamp of the last Render that consumed an invalidation.
    ''' DoesNeedFullQualityPass measures the delay from this point.
    ''' </summary>
    Private lastRedrawTime As Long

    Private Function DoesNeedFullQualityPass() As Boolean
        ' Elapsed seconds are the tick difference divided by Stopwatch.Frequency. For example,
        ' with a frequency of 10,000,000, 3,000,000 elapsed ticks are 0.3 s, which is due when the
        ' wait is 0.25.
        Return isFullQualityPassPending AndAlso ((Stopwatch.GetTimestamp() - lastRedrawTime) / Stopwatch.Frequency > FullQualityWaitDuration)
    End Function

    Public Sub Render()
        ' Set before any early exit, so a Flip may follow every Render, even one that drew
        ' nothing.
        FlipCallHasRender = True

        Dim isHighQualityPass As Boolean = False
        If isInvalidatedVal Then
            ' The timer restarts on every change, so a steady stream of changes keeps postponing
            ' the full-quality pass.
            lastRedrawTime = Stopwatch.GetTimestamp()

            isInvalidatedVal = False
            ' With a positive wait this draw is the quick pass and the full-quality pass is only
            ' scheduled. With no wait this draw is already full quality.
            If (FullQualityWaitDuration > 0) Then
                isFullQualityPassPending = True
            Else
                isHighQualityPass = True
            End If
        Else
            If DoesNeedFullQualityPass() Then
                isHighQualityPass = True
                isFullQualityPassPending = False
            Else
                ' Nothing changed and no pass is due, so nothing is drawn and NeedsFlip stays
                ' false, which makes the following Flip return without presenting.
                Exit Sub
            End If
        End If

        NeedsFlip = True

        Try
            ' The multisampled targets are used only for a full-quality pass with anti-aliasing
            ' on. Quick passes, and every pass with anti-aliasing off, draw straight to the
            ' single-sample targets.
            Dim renderTarget As RenderTargetView = If(isHighQualityPass And isAntialiasingEnabledVal, colorMsRenderTarget, colorSsRenderTarget)
            Dim depthStencil As DepthStencilView = If(isHighQualityPass And isAntialiasingEnabledVal, depthMsDepthStencil, depthSsDepthStencil)

            ' The inverse maps view space back to world space. It yields the light direction and
            ' the camera position below.
            Dim worldToViewInv As SharpDX.Matrix = SharpDX.Matrix.Invert(worldToViewTransformVal)

            Dim viewToProj As SharpDX.Matrix = MakeProjectionTransform()
            ' SharpDX's row-vector convention: world-to-view first, then view-to-projection.
            Dim worldToProj As SharpDX.Matrix = (worldToViewTransformVal * viewToProj)

            ' The matrices are transposed because HLSL constant buffers default to column-major
            ' packing, while SharpDX matrices are row-major.
            Dim constantsPerFrameGlobal = New ConstantsPerFrameGlobal() With {
                .g_transformWorldToScreen = SharpDX.Matrix.Transpose(worldToProj),
                .g_transformWorldToView = SharpDX.Matrix.Transpose(worldToViewTransformVal),
                .g_ambientLight = ambientLightVal,
                .g_lightIntensity = 1.0F - ambientLightVal,
                .g_lightDirWorld = SharpDX.Vector3.TransformNormal(-SharpDX.Vector3.ForwardLH, worldToViewInv),
                .g_viewPosWorld = SharpDX.Vector3.TransformCoordinate(SharpDX.Vector3.Zero, worldToViewInv)
            }

            Dim constantsPerFrameEdges = New ConstantsPerFrameEdges() With {
                .g_zDepthBias = zDepthBiasEdgesVal,
                .g_zDepthBiasSlopeScaled = 0.0F,
                .g_zBias = zBiasEdgesVal
            }

            If (swapChain Is Nothing) Then
                ' Without a swap chain, each drawn frame gets a new event query. Flip ends it,
                ' waits on it and releases it.
                RenderQuery = New Query(device, New QueryDescription() With {.Type = QueryType.Event, .Flags = QueryFlags.None})
            End If

            Dim context As DeviceContext = device.ImmediateContext

            context.UpdateSubresource(constantsPerFrameGlobal, constBufPerFrameGlobal)
            context.UpdateSubresource(constantsPerFrameEdges, constBufPerFrameEdges)

            context.Rasterizer.SetViewport(viewportVal.X, viewportVal.Y, viewportVal.Width, viewportVal.Height, 0.0F, 1.0F)
            ' Depth is cleared to the far value 1.0 and stencil to 0, and the color target is
            ' cleared to opaque white.
            context.ClearDepthStencilView(depthStencil, DepthStencilClearFlags.Depth Or DepthStencilClearFlags.Stencil, 1.0F, 0)
            context.ClearRenderTargetView(renderTarget, New SharpDX.Mathematics.Interop.RawColor4(1.0F, 1.0F, 1.0F, 1.0F))

            context.OutputMerger.SetRenderTargets(depthStencil, renderTarget)
            ' Edges are tested against depth but do not write it.
            context.OutputMerger.DepthStencilState = depthStateReadOnly
            DrawModelEdges(context)

            ' Render leaves depth writes enabled once the edges are drawn.
            context.OutputMerger.DepthStencilState = depthStateReadWrite

            If (isHighQualityPass AndAlso isAntialiasingEnabledVal) Then
                ' Collapses the multisampled color into colorSsTex, so colorSsView holds the
                ' finished frame on either path.
                context.ResolveSubresource(colorMsTex, 0, colorSsTex, 0, RenderTargetFormat)
            End If
            If (Not colorSharedTex Is Nothing) Then
                BlitTexture(context, colorSsView, colorSharedRenderTarget)
            End If
        Catch ex As Exception
            ' Exceptions do not propagate. NeedsFlip is already true at this point, so the next
            ' Flip still attempts to present.
            HandleError(ex)
        End Try
    End Sub

    Public Sub Flip(ByVal syncInterval As Int32)
        ' A Flip without a Render since the last Flip throws. The flag is cleared on every Flip,
        ' so the calls must strictly alternate.
        If (FlipCallHasRender = False) Then
            Throw New Exception("Call to flip must be preceded by call to render!")
        End If

        FlipCallHasRender = False
        ' Nothing was drawn since the last present, so there is nothing to show.
        If (NeedsFlip = False) Then Exit Sub

        NeedsFlip = False
        Dim deviceContext As DeviceContext
        Dim queryResult As UInteger
        Try
            If (Not swapChain Is Nothing) Then
                swapChain.Present(syncInterval, SharpDX.DXGI.PresentFlags.None)
            Else
                deviceContext = device.ImmediateContext
                deviceContext.Flush()
                ' Ends the event query after the flush. The loop below blocks the calling thread
                ' until GetData reports that the GPU has reached it, that is, until the frame is
                ' complete.
                deviceContext.End(RenderQuery)
                While (Not deviceContext.GetData(Of UInteger)(RenderQuery, queryResult)) : End While
                RenderQuery.Dispose()
                RenderQuery = Nothing
            End If
        Catch ex As Exception
            ' A query whose wait failed is released too, before the next Render replaces it.
            DisposeAndNullify(RenderQuery)
            HandleError(ex)
        End Try
    End Sub

    Private NeedsFlip As Boolean
    Private FlipCallHasRender As Boolean
    Private RenderQuery As Query

    ''' <summary>
    ''' Draws every live instance of every visible model that has edge vertices as a line list.
    ''' Before each draw, that instance's color and transform are written to the per-object buffer.
    ''' Slots 0, 1 and 2 of both shader stages hold the global, edge and per-object constants.
    ''' </summary>
    Private Sub DrawModelEdges(ByVal context As DeviceContext)
        If (shouldDrawEdgesVal = False) Then Exit Sub

        context.InputAssembler.PrimitiveTopology = PrimitiveTopology.LineList
        context.InputAssembler.InputLayout = inputLayoutEdges

        context.Rasterizer.State = rasterizerStateEdges

        context.VertexShader.Set(programEdges.vertexShader)
        context.VertexShader.SetConstantBuffer(0, constBufPerFrameGlobal)
        context.VertexShader.SetConstantBuffer(1, constBufPerFrameEdges)
        context.VertexShader.SetConstantBuffer(2, constBufPerObject)

        context.PixelShader.Set(programEdges.pixelShader)
        context.PixelShader.SetConstantBuffer(0, constBufPerFrameGlobal)
        context.PixelShader.SetConstantBuffer(1, constBufPerFrameEdges)
        context.PixelShader.SetConstantBuffer(2, constBufPerObject)

        context.OutputMerger.BlendState = blendStateTransparency
        For Each model In modelsList
            ' Skips emptied slots, hidden models, and models built without edge vertices, whose
            ' buffer is Nothing.
            If (model Is Nothing OrElse model.isHidden OrElse (model.vertexCountEdges <= 0)) Then Continue For

            ' The model's buffer is bound once with a 16-byte stride and shared by all of its
            ' instances.
            context.InputAssembler.SetVertexBuffers(0, New VertexBufferBinding(model.vertexBufEdges, EdgeVertex.Size, 0))

            For Each modelInstance In model.instancesList
                If (modelInstance Is Nothing) Then Continue For

                Dim constantsPerObject = New ConstantsPerObject() With {
                    .g_objectColor = modelInstance.colorEdges,
                    .g_transformObjToWorld = SharpDX.Matrix.Transpose(modelInstance.transformEntityToWorld)
                }
                ' The same buffer is overwritten for each instance. Each draw uses the contents it
                ' had when the draw was issued.
                context.UpdateSubresource(constantsPerObject, constBufPerObject)

                context.Draw(model.vertexCountEdges, 0)
            Next
        Next
        ' Unbinds all three constant buffers from both stages once the edges are drawn.
        context.VertexShader.SetConstantBuffer(0, Nothing)
        context.VertexShader.SetConstantBuffer(1, Nothing)
        context.VertexShader.SetConstantBuffer(2, Nothing)
        context.PixelShader.SetConstantBuffer(0, Nothing)
        context.PixelShader.SetConstantBuffer(1, Nothing)
        context.PixelShader.SetConstantBuffer(2, Nothing)
    End Sub

    ''' <summary>
    ''' Copies multisampled depth into the single-sample depth buffer by drawing a four-vertex
    ''' full-screen strip. No color target is bound and depth is write-only, so only the depth the
    ''' pixel shader computes from depthMsView is stored.
    ''' </summary>
    Private Sub ResolveDepthMsToSs(ByVal context As DeviceContext)
        context.ClearDepthStencilView(depthSsDepthStencil, DepthStencilClearFlags.Depth Or DepthStencilClearFlags.Stencil, 1.0F, 0)
        context.OutputMerger.SetRenderTargets(depthSsDepthStencil, Nothing)
        context.OutputMerger.BlendState = blendStateOpaque
        context.OutputMerger.DepthStencilState = depthStateWriteOnly
        context.Rasterizer.State = rasterizerStateFullScreenQuad
        context.InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip
        context.InputAssembler.InputLayout = inputLayoutDepthMsToSs
        context.InputAssembler.SetVertexBuffers(0, New VertexBufferBinding(vertexBufGBuffer, GBufferVertex.Size, 0))
        context.VertexShader.Set(programDepthMsToSs.vertexShader)
        context.PixelShader.Set(programDepthMsToSs.pixelShader)
        context.PixelShader.SetShaderResource(0, depthMsView)
        context.PixelShader.SetSampler(0, samplerLinearWrapped)
        context.Draw(4, 0)
        context.PixelShader.SetSampler(0, Nothing)
        ' Unbinds the sampler and the shader resource, so the depth texture is not still bound as
        ' an input when it is next used as a depth target.
        context.PixelShader.SetShaderResource(0, Nothing)
    End Sub

    ''' <summary>
    ''' Copies srcTex into dstRenderTarget with a four-vertex full-screen strip. No depth target is
    ''' bound, and opaque blending overwrites every destination pixel.
    ''' </summary>
    Private Sub BlitTexture(ByVal context As DeviceContext, ByVal srcTex As ResourceView, ByVal dstRenderTarget As RenderTargetView)
        context.OutputMerger.SetRenderTargets(Nothing, dstRenderTarget)
        context.OutputMerger.DepthStencilState = depthStateWriteOnly
        context.OutputMerger.BlendState = blendStateOpaque
        context.Rasterizer.State = rasterizerStateFullScreenQuad
        context.InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip
        context.InputAssembler.InputLayout = inputLayoutBlitTexture
        context.InputAssembler.SetVertexBuffers(0, New VertexBufferBinding(vertexBufGBuffer, GBufferVertex.Size, 0))
        context.VertexShader.Set(programBlitTexture.vertexShader)
        context.PixelShader.Set(programBlitTexture.pixelShader)
        context.PixelShader.SetShaderResource(0, srcTex)
        context.PixelShader.SetSampler(0, samplerLinearWrapped)
        context.Draw(4, 0)
        context.PixelShader.SetSampler(0, Nothing)
        context.PixelShader.SetShaderResource(0, Nothing)
    End Sub

    Public Function GetDeveloperText() As String
        Dim nl = Environment.NewLine
        ' The device must exist, because its feature level is read. The AdapterDescription line
        ' creates a DXGI factory on every call.
        Dim lines() As String = {
            "Display Adapter: " + AdapterDescription,
            "DirectX 11 Feature Level: " + device.FeatureLevel.ToString(),
            "MSAA: " + If(msaaQualityCount <= 0, "Unsupported", ("x" & msaaSampleCount & " q" & msaaQualityCount)),
            "Model Count: " & GetModelCount(),
            "Model Instance Count: " & GetModelInstanceCount(),
            "Material Count: " & GetMaterialCount(),
            "Vertex Count: " & GetVertexCount(),
            "Index Count: " & GetIndexCount(),
            "Triangle Count: " & GetTriangleCount(),
            "Edge Count: " & GetEdgeCount()
        }
        Return String.Join(nl, lines)
    End Function

    Public Function GetDeviceRemovedReason() As String
        ' Never returns Nothing; a missing device produces a fixed text.
        If device Is Nothing Then
            Return "Device not found"
        End If
        Dim code As Integer = device.DeviceRemovedReason.Code
        Dim errorName As String = TranslateDxgiErrorCode(code)
        ' For a healthy device the code is 0, which gives "Device Removed Reason: S_OK Code: 0".
        Return "Device Removed Reason: " & errorName & " Code: " & Hex(code)
    End Function

    ''' <summary>
    ''' Maps the listed DXGI HRESULTs to their names, and any unlisted code to "Unknown".
    ''' </summary>
    Private Function TranslateDxgiErrorCode(ByVal code As Integer) As String
        Dim msg As String
        Select Case (code)
            Case &H887A0006 : msg = "DXGI_ERROR_ACCESS_DENIED"
            Case &H887A0026 : msg = "DXGI_ERROR_ACCESS_LOST"
            Case &H887A0036 : msg = "DXGI_ERROR_ALREADY_EXISTS"
            Case &H887A002A : msg = "DXGI_ERROR_CANNOT_PROTECT_CONTENT"
            Case &H887A0005 : msg = "DXGI_ERROR_DEVICE_REMOVED"
            Case &H887A0007 : msg = "DXGI_ERROR_DEVICE_RESET"
            Case &H887A0020 : msg = "DXGI_ERROR_DRIVER_INTERNAL_ERROR"
            Case &H887A000B : msg = "DXGI_ERROR_FRAME_STATISTICS_DISJOINT"
            Case &H887A000C : msg = "DXGI_ERROR_GRAPHICS_VIDPN_SOURCE_IN_USE"
            Case &H887A0001 : msg = "DXGI_ERROR_INVALID_CALL"
            Case &H887A0003 : msg = "DXGI_ERROR_MORE_DATA"
            Case &H887A002C : msg = "DXGI_ERROR_NAME_ALREADY_EXISTS"
            Case &H887A0021 : msg = "DXGI_ERROR_NONEXCLUSIVE"
            Case &H887A0022 : msg = "DXGI_ERROR_NOT_CURRENTLY_AVAILABLE"
            Case &H887A0002 : msg = "DXGI_ERROR_NOT_FOUND"
            Case &H887A0023 : msg = "DXGI_ERROR_REMOTE_CLIENT_DISCONNECTED"
            Case &H887A0024 : msg = "DXGI_ERROR_REMOTE_OUTOFMEMORY"
            Case &H887A0029 : msg = "DXGI_ERROR_RESTRICT_TO_OUTPUT_STALE"
            Case &H887A002D : msg = "DXGI_ERROR_SDK_COMPONENT_MISSING"
            Case &H887A0028 : msg = "DXGI_ERROR_SESSION_DISCONNECTED"
            Case &H887A0004 : msg = "DXGI_ERROR_UNSUPPORTED"
            Case &H887A0027 : msg = "DXGI_ERROR_WAIT_TIMEOUT"
            Case &H887A000A : msg = "DXGI_ERROR_WAS_STILL_DRAWING"
            Case Else : msg = "Unknown"
        End Select
        ' Success HRESULTs are non-negative, so any such code is reported as S_OK, overriding the
        ' table.
        If (code >= 0) Then
            msg = "S_OK"
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Three floats, 12 bytes, mirroring the edge constants the edge shaders read from slot 1.
    ''' </summary>
    Private Structure ConstantsPerFrameEdges
        Public g_zDepthBias As Single
        Public g_zDepthBiasSlopeScaled As Single
        Public g_zBias As Single
    End Structure

    ''' <summary>
    ''' 64 + 64 bytes of matrices, then two 16-byte rows, 160 bytes in all. Each Vector3 followed by
    ''' a Single fills one 16-byte register, as HLSL packs it, so the field order must not change.
    ''' </summary>
    Private Structure ConstantsPerFrameGlobal
        Public g_transformWorldToScreen As SharpDX.Matrix
        Public g_transformWorldToView As SharpDX.Matrix
        Public g_lightDirWorld As SharpDX.Vector3
        Public g_lightIntensity As Single
        Public g_viewPosWorld As SharpDX.Vector3
        Public g_ambientLight As Single
    End Structure

    ''' <summary>
    ''' One 64-byte matrix plus a 16-byte color, 80 bytes in all, rewritten for every instance by
    ''' DrawModelEdges.
    ''' </summary>
    Private Structure ConstantsPerObject
        Public g_transformObjToWorld As SharpDX.Matrix
        Public g_objectColor As SharpDX.Vector4
    End Structure

    Private constBufPerObject As Buffer
    Private constBufPerFrameGlobal As Buffer
    Private constBufPerFrameEdges As Buffer

    Private inputLayoutFaces As InputLayout
    Private inputLayoutFacesFlatColor As InputLayout
    Private inputLayoutEdges As InputLayout
    Private inputLayoutDepthMsToSs As InputLayout
    Private inputLayoutBlitTexture As InputLayout

    Private samplerLinearWrapped As SamplerState

    Private vertexBufGBuffer As Buffer

    Partial Private Class Material
        Implements IDisposable

        Public ReadOnly texture As Texture2D
        Public ReadOnly textureView As ShaderResourceView

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The view is released before the texture it refers to.
            DisposeAndNullify(textureView)
            DisposeAndNullify(texture)
        End Sub
    End Class

    ''' <summary>
    ''' Material slots share the free-list scheme of AddToOpenSlot and RemoveAtSlot, with slot 0
    ''' reserved for the default.
    ''' </summary>
    Private ReadOnly materialsList As List(Of Material)
    Private ReadOnly materialsListFreeIndices As List(Of Integer)

    Public Class Model
        Implements IDisposable

        ''' <summary>
        ''' 0 when the model was built without edge vertices, in which case vertexBufEdges is
        ''' Nothing.
        ''' </summary>
        Public ReadOnly vertexCountEdges As Integer

        Public ReadOnly vertexArrayEdges As EdgeVertex()

        Public ReadOnly vertexBufEdges As Buffer

        ''' <summary>
        ''' Per-model instance slots, using the same free-list scheme as the model list.
        ''' </summary>
        Public ReadOnly instancesList As List(Of ModelInstance) = New List(Of ModelInstance)()
        Public ReadOnly instancesListFreeIndices As List(Of Integer) = New List(Of Integer)()

        Public Property isHidden As Boolean = False
        ''' <summary>
        ''' Stays −1 until AddModel stores the model's slot.
        ''' </summary>
        Public Property ModelIndex As Integer = -1
        Public Property MaterialIndex As Integer = -1

        Public Sub New(ByVal device As Device, ByVal materialIndex As Integer, ByVal edgeVertices As EdgeVertex())
            Me.MaterialIndex = materialIndex

            Me.vertexArrayEdges = edgeVertices

            ' A Nothing array and an empty array are treated alike.
            Dim hasEdgeVertices As Boolean = (Not (edgeVertices Is Nothing) AndAlso (edgeVertices.Length > 0))
            Me.vertexCountEdges = If(Not hasEdgeVertices, 0, edgeVertices.Length)
            ' The GPU buffer is filled once from the array, so a model's edges are fixed after
            ' construction.
            Me.vertexBufEdges = If(Not hasEdgeVertices, Nothing, Buffer.Create(device, BindFlags.VertexBuffer, edgeVertices))
        End Sub

        Public Function GetInstances() As IEnumerable(Of ModelInstance)
            ' Only live instances; freed slots hold Nothing and are filtered out.
            Return instancesList.Where(Function(i) (Not i Is Nothing))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeAndNullify(vertexBufEdges)
        End Sub
    End Class

    Private ReadOnly modelsList As List(Of Model)
    Private ReadOnly modelsListFreeIndices As List(Of Integer)

    ''' <summary>
    ''' Every field is read-only, so changing an instance's color or transform means removing it and
    ''' adding a new one.
    ''' </summary>
    Public Class ModelInstance
        Public ReadOnly model As Model

        Public ReadOnly colorEdges As SharpDX.Vector4
        Public ReadOnly transformEntityToWorld As SharpDX.Matrix

        Public ReadOnly centroid As SharpDX.Vector3

        Public Sub New(ByVal model As Model, ByVal colorEdges As SharpDX.Vector4, ByVal transformEntityToWorld As SharpDX.Matrix, ByVal centroid As SharpDX.Vector3)
            Me.model = model

            Me.colorEdges = colorEdges
            Me.transformEntityToWorld = transformEntityToWorld

            Me.centroid = centroid
        End Sub
    End Class

    ''' <summary>
    ''' RemoveModel and ClearAllModels prune this list, so it never holds an instance of a disposed
    ''' model.
    ''' </summary>
    Private ReadOnly modelInstancesTransparentSorted As List(Of ModelInstance)

    Public Class Program
        Implements IDisposable

        ''' <summary>
        ''' Shared by all programs and devices and keyed by source, entry point and profile, so each
        ''' combination is compiled only once per process.
        ''' </summary>
        Public Shared ByteCodeCache As New Dictionary(Of String, ShaderBytecode)()

        Public ReadOnly fileName As String

        Public ReadOnly vertexShaderByteCode As ShaderBytecode
        Public ReadOnly pixelShaderByteCode As ShaderBytecode

        Public ReadOnly vertexShader As VertexShader
        Public ReadOnly pixelShader As PixelShader

        Public Sub New(ByVal device As Device, ByVal shaderSource As String, ByVal vsEntryPoint As String, ByVal psEntryPoint As String)
            Dim minimumFeatureLevel = device.FeatureLevel
            ' The profile follows the device's feature level. Level 10_0 and above gives "4_0", so
            ' the targets are vs_4_0 and ps_4_0; level 9_3 gives "4_0_level_9_3"; anything lower
            ' gives "4_0_level_9_1".
            Dim profile As String = If(minimumFeatureLevel >= FeatureLevel.Level_10_0, "4_0", If(minimumFeatureLevel = FeatureLevel.Level_9_3, "4_0_level_9_3", "4_0_level_9_1"))

            Me.vertexShaderByteCode = CompileShader(shaderSource, vsEntryPoint, "vs_" & profile)
            Me.vertexShader = New VertexShader(device, vertexShaderByteCode)

            Me.pixelShaderByteCode = CompileShader(shaderSource, psEntryPoint, "ps_" & profile)
            Me.pixelShader = New PixelShader(device, pixelShaderByteCode)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeAndNullify(vertexShader)
            DisposeAndNullify(pixelShader)

            DisposeAndNullify(vertexShaderByteCode)
            DisposeAndNullify(pixelShaderByteCode)
        End Sub
        Private Shared Function CompileShader(ByVal shaderSource As String, ByVal entryPoint As String, ByVal profile As String) As ShaderBytecode
            ' The "#" separators keep the three parts apart in one string key.
            Dim key = shaderSource & "#" & entryPoint & "#" & profile
            If ByteCodeCache.ContainsKey(key) Then
                Return ByteCodeCache(key)
            Else
                Dim compilationResult = ShaderBytecode.Compile(shaderSource, entryPoint, profile)
                ' Compile errors or missing bytecode throw with the compiler's message. Nothing is
                ' cached for a failure, so a later call compiles again.
                If compilationResult.HasErrors Or compilationResult.Bytecode Is Nothing Then Throw New Exception(compilationResult.Message)
                ByteCodeCache(key) = compilationResult.Bytecode
            End If
            Return ByteCodeCache(key)
        End Function
    End Class

    ''' <summary>
    ''' Every program passed to RegisterProgram ends up here, and Dispose releases them all.
    ''' </summary>
    Private ReadOnly programsSet As HashSet(Of Program)

    ''' <summary>
    ''' The three programs used by DrawModelEdges, ResolveDepthMsToSs and BlitTexture, in that
    ''' order.
    ''' </summary>
    Private programEdges As Program
    Private programDepthMsToSs As Program
    Private programBlitTexture As Program
End Class
