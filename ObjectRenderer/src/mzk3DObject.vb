Imports System.Windows.Media.Media3D

''' <summary>
''' A piece of geometry drawn as line segments.
''' </summary>
Public Class mzk3DObject

    Public ReadOnly edges As New List(Of Edge)

    Public Class Edge
        Public ReadOnly startPoint As Point3D
        Public ReadOnly endPoint As Point3D

        Public Sub New(ByVal startPoint As Point3D, ByVal endPoint As Point3D)
            Me.startPoint = startPoint
            Me.endPoint = endPoint
        End Sub
    End Class

End Class
