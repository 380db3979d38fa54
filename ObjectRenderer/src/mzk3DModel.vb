''' <summary>
''' The objects that make up one model. A scene may place the same model several times.
''' </summary>
Public Class mzk3DModel

    Public ReadOnly mzkobjects As New List(Of mzk3DObject)

End Class
