Imports System.ComponentModel
Imports System.Diagnostics.Contracts
Imports System.Runtime.CompilerServices
Imports SharpDX
Imports SharpDX.DXGI
Imports SharpDX.Mathematics.Interop
Imports System.Windows

''' <summary>
''' Hands its window handle to dxCabinetRenderer and passes mouse and keyboard input to
''' objRenderBase. It draws frames from the shared idle loop while visible, and on every paint.
''' </summary>
Public Class ObjectRendererDxWinformControl
    Inherits System.Windows.Forms.UserControl

    Private objRenderBase As ObjectRendererDx
    Private dxCabinetRenderer As DxCabinetRenderer

    Private isListeningToRender = False
    Private ReadOnly myIdleLoopClient As IdleLoopClient
    Private IsMouseLeftDown As Boolean = False
    Private IsMouseRightDown As Boolean = False
    Private IsMouseOver As Boolean = False
    Private MouseX As Integer
    Private MouseY As Integer

    Public Sub New(ByVal dxCabinetRenderer As ObjectRenderer.DxCabinetRenderer)
        ' The renderer is initialized below against this control's handle, so one that is already
        ' initialized is rejected.
        If dxCabinetRenderer.IsInitialized Then
            Throw New Exception("dxCabinetRenderer must not already be initialized!")
        End If
        Me.dxCabinetRenderer = dxCabinetRenderer
        Me.myIdleLoopClient = New IdleLoopClient(Me)
        InitializeComponent()
        ' Opaque and AllPaintingInWmPaint stop Windows Forms from erasing the background, so the
        ' DirectX image is not painted over. ResizeRedraw repaints on every resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.Opaque Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.UserPaint, True)
        UpdateStyles()
        Dim sz As New System.Windows.Size(ClientSize.Width, ClientSize.Height)
        ' Reading Handle creates the native window if it does not exist yet, so the styles above
        ' are already in place when it is created.
        Me.dxCabinetRenderer.Initialize(Handle, sz)
        ' objRenderBase stays Nothing until this line, so handlers raised while the handle is
        ' created must not rely on it.
        objRenderBase = New ObjectRendererDx(dxCabinetRenderer)
    End Sub

    Public ReadOnly Property ObjectRenderer As ObjectRendererDx
        Get
            Return objRenderBase
        End Get
    End Property

    Private Sub HandleVisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' The Nothing check keeps the idle loop from starting while objRenderBase is not set,
        ' during construction or after Dispose.
        SetListeningToRender(Visible And objRenderBase IsNot Nothing)
    End Sub

    Private Sub SetListeningToRender(ByVal Value As Boolean)
        ' The early exit keeps calls to AddClient and RemoveClient paired.
        If Value = isListeningToRender Then Exit Sub
        isListeningToRender = Value

        If Value Then
            ' Register with the Application Idle event
            WinformsApplicationIdleLoop.AddClient(myIdleLoopClient)
        Else
            ' Deregister from the Application Idle event
            WinformsApplicationIdleLoop.RemoveClient(myIdleLoopClient)
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' Modified this way so that we can use the .net designer while
        ' keeping the background transparent for DX.
        If DesignMode Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Private Sub HandleLayout() Handles Me.Layout
        TryResize()
    End Sub

    ' this seems to be subject to unhandled executions!
    Private Sub TryResize()
        If DesignMode Then Exit Sub
        ' ensure form & device are operational

        If dxCabinetRenderer Is Nothing OrElse Not dxCabinetRenderer.IsInitialized Then Return
        ' we reach here when window is created but device not yet created.

        Try
            ' Errors are logged and passed to ErrorHandler rather than rethrown, so a failed
            ' resize does not abort the layout pass.
            dxCabinetRenderer.Resize(New System.Windows.Size(ClientSize.Width, ClientSize.Height))
        Catch ex As Exception
            Dim reason = dxCabinetRenderer.GetDeviceRemovedReason()
            If (reason IsNot Nothing) Then
                ' empirically, when this happens it appears to be the only detectable error.
                dxCabinetRenderer.LogInfoConsumer(reason)
            End If

            dxCabinetRenderer.ErrorHandler(ex)
        End Try

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' perform render for next frame when invalidated
        MyBase.OnPaint(e)
        If Not DesignMode Then
            ' A frame is drawn on every paint, even when the control is not registered with the
            ' idle loop.
            dxCabinetRenderer.ForceInvalidate()
            dxCabinetRenderer.Render()
            dxCabinetRenderer.Flip(1)
        End If
    End Sub

    ''' <summary>
    ''' A private adapter keeps the IClient members off the control's public surface. It reads the
    ''' control's private fields directly.
    ''' </summary>
    Private Class IdleLoopClient
        Implements WinformsApplicationIdleLoop.IClient

        Private ReadOnly Control As ObjectRendererDxWinformControl

        Public Sub New(ByVal control As ObjectRendererDxWinformControl)
            Contract.Requires(control IsNot Nothing)
            Me.Control = control
        End Sub

        Public Sub Update(ByVal elapsedS As Double) Implements WinformsApplicationIdleLoop.IClient.Update
            ' State advances by the measured seconds before rendering. Flip comes separately,
            ' after the loop's pacing sleep.
            Control.objRenderBase.OnRenderUpdate(elapsedS)
            Control.dxCabinetRenderer.Render()
        End Sub

        Public Sub Flip() Implements WinformsApplicationIdleLoop.IClient.Flip
            Control.dxCabinetRenderer.Flip(1)
        End Sub
    End Class

    ''' <summary>
    ''' The arrow keys move the camera, so they reach KeyDown instead of moving the focus.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down : Return True
            Case Else : Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Private Sub HandleKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' KeyInterop turns the Windows Forms virtual-key code into a WPF Key for the renderer.
        objRenderBase.OnKeyDown(System.Windows.Input.KeyInterop.KeyFromVirtualKey(e.KeyValue))
    End Sub

    Private Sub HandleKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        objRenderBase.OnKeyUp(System.Windows.Input.KeyInterop.KeyFromVirtualKey(e.KeyValue))
    End Sub

    Private Sub HandleMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Select Case e.Button
            Case MouseButtons.Left
                IsMouseLeftDown = True
            Case MouseButtons.Right
                IsMouseRightDown = True
            Case Else
                ' Only the left and right buttons are tracked. Other buttons make no call to the
                ' renderer.
                Exit Sub
        End Select
        ' The first argument is True for the left button and False for the right.
        objRenderBase.OnMouseDown(e.Button = MouseButtons.Left, e.X, e.Y)
    End Sub

    Private Sub HandleMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Select Case e.Button
            Case MouseButtons.Left
                IsMouseLeftDown = False
            Case MouseButtons.Right
                IsMouseRightDown = False
            Case Else
                Exit Sub
        End Select
        objRenderBase.OnMouseUp(e.Button = MouseButtons.Left, e.X, e.Y)
    End Sub

    Private Sub HandleMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseWheel
        objRenderBase.OnMouseWheel(e.Delta)
    End Sub

    Private Sub HandleMouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
        ' Windows only sends "mouse down / move" events to owned windows.  Since DirectX displays
        ' don't own their own windows, they never receive these events.
        ' Therefore, if the user releases a mouse button somewhere out of the client area of the
        ' display, as soon as they move back to the client area we need to behave as if the mouse
        ' button was released to make sure the camera doesn't unexpectedly move.
        IsMouseOver = True
        ' Control.MouseButtons reads the live button state, not the state from the last event.
        If IsMouseLeftDown And Not Control.MouseButtons.HasFlag(MouseButtons.Left) Then
            IsMouseLeftDown = False
            objRenderBase.OnMouseUp(True, PointToClient(MousePosition).X, PointToClient(MousePosition).Y)
        End If
        If IsMouseRightDown And Not Control.MouseButtons.HasFlag(MouseButtons.Right) Then
            IsMouseRightDown = False
            objRenderBase.OnMouseUp(False, PointToClient(MousePosition).X, PointToClient(MousePosition).Y)
        End If

        objRenderBase.OnMouseEnter(IsMouseLeftDown, IsMouseRightDown)
    End Sub

    Private Sub HandleMouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        IsMouseOver = False
        objRenderBase.OnMouseLeave(IsMouseLeftDown, IsMouseRightDown)
    End Sub

    Private Sub HandleMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        MouseX = e.X
        MouseY = e.Y
        objRenderBase.OnMouseMove(e.X, e.Y, IsMouseOver)
    End Sub

    Private Sub HandleLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Leave
        ' The guard is needed because objRenderBase is Nothing before construction ends and after
        ' Dispose.
        If objRenderBase IsNot Nothing Then
            objRenderBase.OnFocusLost()
        End If
    End Sub

End Class
