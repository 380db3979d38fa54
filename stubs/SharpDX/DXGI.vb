' Stand-in for SharpDX.DXGI: the swap chain, adapter and format types that ObjectRenderer calls.
' DXGI is part of Windows; here a swap chain keeps a back buffer texture and presents nothing.
Namespace SharpDX.DXGI

    Public Enum Format
        Unknown = 0
        R32G32B32_Float = 6
        R32G32_Float = 16
        R8G8B8A8_UNorm = 28
        R32_Typeless = 39
        D32_Float = 40
        R32_Float = 41
        R32_UInt = 42
        D24_UNorm_S8_UInt = 45
        B8G8R8A8_UNorm = 87
    End Enum

    Public Enum SwapEffect
        Discard = 0
    End Enum

    Public Enum Usage
        RenderTargetOutput = 32
    End Enum

    Public Enum PresentFlags
        None = 0
    End Enum

    Public Enum SwapChainFlags
        None = 0
    End Enum

    Public Structure SampleDescription
        Public Count As Integer
        Public Quality As Integer

        Public Sub New(ByVal count As Integer, ByVal quality As Integer)
            Me.Count = count
            Me.Quality = quality
        End Sub
    End Structure

    Public Structure ModeDescription
        Public Width As Integer
        Public Height As Integer
        Public Format As Format

        Public Sub New(ByVal format As Format)
            Me.Format = format
        End Sub
    End Structure

    Public Structure SwapChainDescription
        Public ModeDescription As ModeDescription
        Public SampleDescription As SampleDescription
        Public Usage As Usage
        Public BufferCount As Integer
        Public OutputHandle As IntPtr
        Public IsWindowed As Boolean
        Public SwapEffect As SwapEffect
    End Structure

    ''' <summary>
    ''' Keeps one back buffer texture of the described size; Present shows nothing.
    ''' </summary>
    Public Class SwapChain
        Implements IDisposable

        Private ReadOnly device As Direct3D11.Device
        Private description As SwapChainDescription
        Private backBuffer As Direct3D11.Texture2D

        Friend Sub New(ByVal device As Direct3D11.Device, ByVal description As SwapChainDescription)
            Me.device = device
            Me.description = description
            ResizeBuffers(description.BufferCount, description.ModeDescription.Width, description.ModeDescription.Height,
                          description.ModeDescription.Format, SwapChainFlags.None)
        End Sub

        Public Function Present(ByVal syncInterval As Integer, ByVal flags As PresentFlags) As Result
            Return Result.Ok
        End Function

        ''' <summary>
        ''' The index is ignored here; with the Discard swap effect DXGI lets only buffer 0 be
        ''' fetched and fails for any other index.
        ''' </summary>
        Public Function GetBackBuffer(Of T As Class)(ByVal index As Integer) As T
            Return TryCast(backBuffer, T)
        End Function

        ''' <summary>
        ''' A new texture is made even while the old one may still be held, and a width or height of
        ''' 0 stays 0; DXGI fails while back buffer references remain, and reads 0 as the window's
        ''' size.
        ''' </summary>
        Public Sub ResizeBuffers(ByVal bufferCount As Integer, ByVal width As Integer, ByVal height As Integer, ByVal newFormat As Format, ByVal swapChainFlags As SwapChainFlags)
            description.BufferCount = bufferCount
            description.ModeDescription.Width = width
            description.ModeDescription.Height = height
            description.ModeDescription.Format = newFormat
            backBuffer = New Direct3D11.Texture2D(device, New Direct3D11.Texture2DDescription() With {
                .Width = width, .Height = height, .MipLevels = 1, .ArraySize = 1, .Format = newFormat,
                .SampleDescription = description.SampleDescription, .BindFlags = Direct3D11.BindFlags.RenderTarget})
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure AdapterDescription1
        Public Description As String
    End Structure

    Public Class Adapter1
        Implements IDisposable

        Public ReadOnly Property Description1 As New AdapterDescription1() With {.Description = "Stand-in Direct3D 11 adapter (draws nothing)"}

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Lists one adapter, the stand-in that draws nothing.
    ''' </summary>
    Public Class Factory1
        Implements IDisposable

        ''' <summary>
        ''' Any index gives an adapter here; DXGI reports not found once the index passes the last
        ''' adapter.
        ''' </summary>
        Public Function GetAdapter1(ByVal index As Integer) As Adapter1
            Return New Adapter1()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
