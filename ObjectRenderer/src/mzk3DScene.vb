Imports System.Windows.Media.Media3D

''' <summary>
''' Models placed in the world, each by its own transform.
''' </summary>
Public Class mzk3DScene

    Public ReadOnly models As New List(Of SceneModel)

    Public Class SceneModel
        Public ReadOnly transform As Matrix3D
        Public ReadOnly model As mzk3DModel

        Public Sub New(ByVal transform As Matrix3D, ByVal model As mzk3DModel)
            Me.transform = transform
            Me.model = model
        End Sub
    End Class

End Class
