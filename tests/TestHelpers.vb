Imports System.Reflection
Imports System.Windows.Media.Media3D
Imports ObjectRenderer
Imports SharpDX

' The forms share one display and the idle loop, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers

    Public Function GetField(Of T)(ByVal owner As Object, ByVal name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    Public Function RendererOf(ByVal form As WindowsApplication1.MainForm) As DxCabinetRenderer
        Return GetField(Of DxCabinetRenderer)(form, "dxCabinetRenderer")
    End Function

    Public Function ControlOf(ByVal form As WindowsApplication1.MainForm) As ObjectRendererDxWinformControl
        Return form.Controls.OfType(Of ObjectRendererDxWinformControl)().Single()
    End Function

    ''' <summary>
    ''' Calls one of the control's protected On... methods, as Windows Forms does for an input
    ''' message, so the control's own handlers run.
    ''' </summary>
    Public Sub Raise(ByVal control As Control, ByVal onMethod As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(onMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub

    Public Sub Drag(ByVal control As Control, ByVal button As MouseButtons, ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer)
        Raise(control, "OnMouseEnter", EventArgs.Empty)
        Raise(control, "OnMouseDown", New MouseEventArgs(button, 1, fromX, fromY, 0))
        Raise(control, "OnMouseMove", New MouseEventArgs(button, 0, toX, toY, 0))
        Raise(control, "OnMouseUp", New MouseEventArgs(button, 1, toX, toY, 0))
    End Sub

    ''' <summary>
    ''' The point in normalized device coordinates: (0, 0) is the middle of the view, +X right, +Y up.
    ''' </summary>
    Public Function Project(ByVal renderer As DxCabinetRenderer, ByVal x As Single, ByVal y As Single, ByVal z As Single) As Vector3
        Return Vector3.TransformCoordinate(New Vector3(x, y, z), renderer.WorldToViewTransform * renderer.MakeProjectionTransform())
    End Function

    Public Function CameraPosition(ByVal renderer As DxCabinetRenderer) As Vector3
        Return Matrix.Invert(renderer.WorldToViewTransform).TranslationVector
    End Function

    ''' <summary>
    ''' The view direction in the world, the view's third axis.
    ''' </summary>
    Public Function CameraForward(ByVal renderer As DxCabinetRenderer) As Vector3
        Return Vector3.Normalize(Vector3.TransformNormal(Vector3.UnitZ, Matrix.Invert(renderer.WorldToViewTransform)))
    End Function

    ''' <summary>
    ''' A renderer joined to its control as MainForm joins them.
    ''' </summary>
    Public Function NewViewer(ByRef renderer As DxCabinetRenderer) As ObjectRendererDxWinformControl
        renderer = New DxCabinetRenderer()
        Return New ObjectRendererDxWinformControl(renderer)
    End Function

    Public Function MakeModel(ParamArray points As Point3D()) As mzk3DModel
        Dim obj = New mzk3DObject()
        For i = 0 To points.Length - 2 Step 2
            obj.edges.Add(New mzk3DObject.Edge(points(i), points(i + 1)))
        Next
        Dim model = New mzk3DModel()
        model.mzkobjects.Add(obj)
        Return model
    End Function

    Public Function DrawnVertexCount(ByVal renderer As DxCabinetRenderer) As Long
        Return GetField(Of SharpDX.Direct3D11.Device)(renderer, "device").ImmediateContext.DrawnVertexCount
    End Function

End Module
