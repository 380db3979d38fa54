' Stand-in for PresentationCore's Point3D, Vector3D and Matrix3D; Mono has no PresentationCore.
Namespace System.Windows.Media.Media3D

    Public Structure Point3D
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Structure Vector3D
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' A 4x4 matrix for row vectors: a point is multiplied on the left, and the translation is
    ''' OffsetX, OffsetY and OffsetZ in the fourth row.
    ''' </summary>
    Public Structure Matrix3D
        ''' <summary>
        ''' In this stub these properties are read-only and a default Matrix3D is all zeros. In WPF
        ''' they can be set, and a default Matrix3D is the identity.
        ''' </summary>
        Public ReadOnly Property M11 As Double
        Public ReadOnly Property M12 As Double
        Public ReadOnly Property M13 As Double
        Public ReadOnly Property M14 As Double
        Public ReadOnly Property M21 As Double
        Public ReadOnly Property M22 As Double
        Public ReadOnly Property M23 As Double
        Public ReadOnly Property M24 As Double
        Public ReadOnly Property M31 As Double
        Public ReadOnly Property M32 As Double
        Public ReadOnly Property M33 As Double
        Public ReadOnly Property M34 As Double
        Public ReadOnly Property OffsetX As Double
        Public ReadOnly Property OffsetY As Double
        Public ReadOnly Property OffsetZ As Double
        Public ReadOnly Property M44 As Double

        Public Sub New(ByVal m11 As Double, ByVal m12 As Double, ByVal m13 As Double, ByVal m14 As Double,
                       ByVal m21 As Double, ByVal m22 As Double, ByVal m23 As Double, ByVal m24 As Double,
                       ByVal m31 As Double, ByVal m32 As Double, ByVal m33 As Double, ByVal m34 As Double,
                       ByVal offsetX As Double, ByVal offsetY As Double, ByVal offsetZ As Double, ByVal m44 As Double)
            Me.M11 = m11 : Me.M12 = m12 : Me.M13 = m13 : Me.M14 = m14
            Me.M21 = m21 : Me.M22 = m22 : Me.M23 = m23 : Me.M24 = m24
            Me.M31 = m31 : Me.M32 = m32 : Me.M33 = m33 : Me.M34 = m34
            Me.OffsetX = offsetX : Me.OffsetY = offsetY : Me.OffsetZ = offsetZ : Me.M44 = m44
        End Sub

        Public Shared ReadOnly Property Identity As New Matrix3D(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
    End Structure

End Namespace
