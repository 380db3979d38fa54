' Stand-in for SharpDX.Desktop's SharpDX.Windows.RenderLoop, which is not served here and whose
' IsIdle asks Win32's PeekMessage whether a window message is waiting.
Namespace SharpDX.Windows

    Public Class RenderLoop

        Private Shared isIdleVal As Boolean = False

        ''' <summary>
        ''' Mono's Windows Forms raises Application.Idle each time its message loop finds the queue
        ''' empty, again and again while nothing else happens, and offers no call that tells whether
        ''' a message is waiting. So IsIdle answers True and False in turn: a loop that runs while it
        ''' is True makes one pass, then hands control back to Windows Forms, which handles what has
        ''' come in and raises Idle again for the next pass.
        ''' </summary>
        Public Shared ReadOnly Property IsIdle As Boolean
            Get
                isIdleVal = Not isIdleVal
                Return isIdleVal
            End Get
        End Property

    End Class

End Namespace
