' Builds a form filled by a renderer control and shows a small test scene in it: two crossing
' edges seen from the negative Y axis. Renderer info, errors and exceptions are written to the
' console.
Option Explicit On
Option Strict On

Imports ObjectRenderer

Public Class MainForm

    Private dxCabinetRenderer As DxCabinetRenderer
    Private objRendControl As ObjectRendererDxWinformControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        dxCabinetRenderer = New DxCabinetRenderer With {
            .LogInfoConsumer = Sub(x As String) Console.WriteLine("INFO: " & x),
            .LogErrorConsumer = Sub(x As String) Console.WriteLine("ERROR: " & x),
            .ErrorHandler = Sub(x As Exception) Console.WriteLine(x)
        }
        objRendControl = New ObjectRendererDxWinformControl(dxCabinetRenderer)
        objRendControl.Dock = DockStyle.Fill
        Controls.Add(objRendControl)

        Dim geo As mzk3DObject = New mzk3DObject()
        ' Vertical edge along Z, from z = 0 to z = 1.
        geo.edges.Add(New mzk3DObject.Edge(New System.Windows.Media.Media3D.Point3D(0, 0, 0), New System.Windows.Media.Media3D.Point3D(0, 0, 1)))
        ' Horizontal edge at z = 0.5 from x = -0.5 to 0.5, crossing the first edge at its midpoint
        ' (0, 0, 0.5) to form a plus sign.
        geo.edges.Add(New mzk3DObject.Edge(New System.Windows.Media.Media3D.Point3D(-0.5, 0, 0.5),
                                            New System.Windows.Media.Media3D.Point3D(0.5, 0, 0.5)))
        Dim model = New mzk3DModel()
        model.mzkobjects.Add(geo)
        Dim scene = New mzk3DScene()
        ' The identity matrix places the model untransformed in scene coordinates.
        scene.models.Add(New mzk3DScene.SceneModel(System.Windows.Media.Media3D.Matrix3D.Identity, model))
        objRendControl.ObjectRenderer.SetRenderedScene(scene)
        ' The camera at (0, -3, 0) with direction +Y faces the XZ plane, where both edges lie.
        objRendControl.ObjectRenderer.SetRenderCamera(New System.Windows.Media.Media3D.Point3D(0, -3, 0), New System.Windows.Media.Media3D.Vector3D(0, 1, 0))
        ' Called only after the scene and camera are set.
        objRendControl.ObjectRenderer.ZoomToModelExtents(False)

        objRendControl.ObjectRenderer.SetAntialiasingEnabled(True)
    End Sub

End Class
