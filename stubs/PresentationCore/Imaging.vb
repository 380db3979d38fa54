' Stand-in for the PresentationCore image types that DxCabinetRenderer names: BitmapSource's
' Format, PixelFormat and the PixelFormats it accepts. Mono has no PresentationCore.
Namespace System.Windows.Media

    Public Structure PixelFormat
        Private ReadOnly name As String

        Friend Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Public Shared Operator =(ByVal left As PixelFormat, ByVal right As PixelFormat) As Boolean
            Return left.name = right.name
        End Operator

        Public Shared Operator <>(ByVal left As PixelFormat, ByVal right As PixelFormat) As Boolean
            Return Not left = right
        End Operator

        Public Overrides Function ToString() As String
            Return name
        End Function
    End Structure

    ''' <summary>
    ''' This stub defines only these four formats; WPF's PixelFormats has many more, such as
    ''' Pbgra32.
    ''' </summary>
    Public NotInheritable Class PixelFormats
        Public Shared ReadOnly Property Bgra32 As New PixelFormat("Bgra32")
        Public Shared ReadOnly Property Bgr32 As New PixelFormat("Bgr32")
        Public Shared ReadOnly Property Bgr24 As New PixelFormat("Bgr24")
        Public Shared ReadOnly Property Gray8 As New PixelFormat("Gray8")
    End Class

End Namespace

Namespace System.Windows.Media.Imaging

    Public MustInherit Class BitmapSource
        Public MustOverride ReadOnly Property Format As PixelFormat
    End Class

End Namespace
