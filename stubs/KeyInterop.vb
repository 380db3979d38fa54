' Stand-in for WindowsBase's System.Windows.Input.KeyInterop, whose KeyFromVirtualKey throws
' NotImplementedException under Mono. Compiled into ObjectRenderer, where it is found before
' WindowsBase's, so the control's call stays as it is.
Namespace Global.System.Windows.Input

    Friend NotInheritable Class KeyInterop

        ''' <summary>
        ''' Maps a Win32 virtual-key code to the WPF Key: the arrow keys and the letters. Any other
        ''' code gives Key.None.
        ''' </summary>
        Public Shared Function KeyFromVirtualKey(ByVal virtualKey As Integer) As Key
            Select Case virtualKey
                Case &H25 To &H28 : Return Key.Left + (virtualKey - &H25)
                Case &H41 To &H5A : Return Key.A + (virtualKey - &H41)
                Case Else : Return Key.None
            End Select
        End Function

    End Class

End Namespace
