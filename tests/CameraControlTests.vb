Imports ObjectRenderer
Imports SharpDX
Imports WindowsApplication1

''' <summary>
''' Input goes through MainForm's own control, whose handlers pass it to ObjectRendererDx. After
''' MainForm's zoom the camera aims at the scene's centre, (0, 0, 0.5).
''' </summary>
Public Class CameraControlTests

    Private Shared ReadOnly SceneCentre As New Vector3(0, 0, 0.5F)

    ''' <summary>
    ''' Orbiting must keep this distance fixed and each wheel notch scales it, which the checks
    ''' below compare against.
    ''' </summary>
    Private Shared Function DistanceToCentre(ByVal renderer As DxCabinetRenderer) As Single
        Return Vector3.Distance(CameraPosition(renderer), SceneCentre)
    End Function

    <Fact>
    Public Sub LeftDragOrbitsAroundTheTargetAtTheSameDistance()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            Dim distance = DistanceToCentre(renderer)
            ' The 40 by 20 pixel drag turns the camera both ways: X leaving 0 (to two places)
            ' shows a sideways turn and Z above the centre's 0.5 a turn upward, while the distance
            ' must hold to four places.
            Drag(ControlOf(form), MouseButtons.Left, 100, 100, 140, 120)

            Assert.NotEqual(0, CameraPosition(renderer).X, 2)
            Assert.True(CameraPosition(renderer).Z > 0.5F)
            Assert.Equal(distance, DistanceToCentre(renderer), 4)
            ' The centre still projecting to the middle of the view shows the turn is about the
            ' target, not about the camera.
            Assert.Equal(0, Project(renderer, 0, 0, 0.5F).X, 4)
        End Using
    End Sub

    <Fact>
    Public Sub OrbitStopsShortOfStraightUp()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            ' A 99,900 pixel drag would turn far past vertical if nothing stopped it, so the pitch
            ' must be clamped.
            Drag(ControlOf(form), MouseButtons.Left, 100, 100, 100, 100000)

            Dim forward = CameraForward(renderer)
            ' Z near -1 means the camera sits almost above the centre looking down; the upper
            ' bound -0.9999 proves it never gets exactly there.
            Assert.True(forward.Z < -0.99F AndAlso forward.Z > -0.9999F)
            ' A finite M11 shows the view matrix did not break down, as a look-at can when forward
            ' becomes parallel to its up axis.
            Assert.False(Single.IsNaN(renderer.WorldToViewTransform.M11))
        End Using
    End Sub

    <Fact>
    Public Sub RightDragPansSoTheSceneFollowsTheCursor()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            Dim forward = CameraForward(renderer)
            Dim control = ControlOf(form)
            Drag(control, MouseButtons.Right, 100, 100, 150, 100)

            ' The expected value reads Project's X as spanning 2 across the viewport width: the
            ' 50-pixel drag to the right gives 2 × 50 / width = 100 / width, so the centre moved
            ' exactly with the cursor.
            Assert.Equal(100 / renderer.Viewport.Width, Project(renderer, 0, 0, 0.5F).X, 3)
            ' Panning shifts the camera without turning it, so forward must be unchanged.
            Assert.Equal(forward, CameraForward(renderer))

            control.ObjectRenderer.MouseMode = MouseModeType.Pan
            ' In Pan mode the left button pans too, and dragging 50 pixels back returns the centre
            ' to the middle.
            Drag(control, MouseButtons.Left, 150, 100, 100, 100)
            Assert.Equal(0, Project(renderer, 0, 0, 0.5F).X, 3)
        End Using
    End Sub

    <Fact>
    Public Sub LookAroundTurnsTheViewAndKeepsTheCameraWhereItIs()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            Dim control = ControlOf(form)
            ' LookAround turns the camera in place instead of orbiting the target.
            control.ObjectRenderer.MouseMode = MouseModeType.LookAround
            Dim position = CameraPosition(renderer)
            Drag(control, MouseButtons.Left, 100, 100, 150, 100)

            ' The camera must stay within 0.0001 of where it was while forward turns to positive
            ' X, which puts the centre on the left of the view.
            Assert.True(Vector3.Distance(position, CameraPosition(renderer)) < 0.0001F)
            Assert.True(CameraForward(renderer).X > 0.1F)
            Assert.True(Project(renderer, 0, 0, 0.5F).X < -0.1F)
        End Using
    End Sub

    <Fact>
    Public Sub TheWheelZoomsTowardTheTargetWithoutReachingIt()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            Dim control = ControlOf(form)
            Dim distance = DistanceToCentre(renderer)
            Raise(control, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
            ' One notch of 120 takes the camera to 0.8 of its distance from the target.
            Assert.Equal(distance * 0.8F, DistanceToCentre(renderer), 4)

            ' Two notches outward must leave the camera farther than it started, undoing the one
            ' notch in.
            Raise(control, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, -240))
            Assert.True(DistanceToCentre(renderer) > distance)

            ' Forty more notches inward would cross the target under any fixed step; the distance
            ' must stay positive, with the target still centred.
            For i = 1 To 40
                Raise(control, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
            Next
            Assert.True(DistanceToCentre(renderer) > 0)
            Assert.Equal(0, Project(renderer, 0, 0, 0.5F).X, 4)
        End Using
    End Sub

    ''' <summary>
    ''' Each Application.Idle runs one pass of the idle loop, which updates the shown control.
    ''' </summary>
    Private Shared Sub RunIdlePasses(ByVal count As Integer)
        For i = 1 To count
            Application.RaiseIdle(EventArgs.Empty)
        Next
    End Sub

    <Fact>
    Public Sub AHeldKeyMovesTheCameraOnEachUpdateUntilReleased()
        Using form = New MainForm()
            ' Show is needed because the idle passes update only a shown control, and without it
            ' the held key would move nothing.
            form.Show()
            Dim renderer = RendererOf(form)
            Dim control = ControlOf(form)
            Dim distance = DistanceToCentre(renderer)
            Dim forward = CameraForward(renderer)

            ' The key down only marks W as held; the idle passes below do the moving.
            Raise(control, "OnKeyDown", New KeyEventArgs(Keys.W))
            RunIdlePasses(3)
            Dim moved = distance - DistanceToCentre(renderer)
            Assert.True(moved > 0)
            ' Moving forward shortens the distance to the target but must not turn the camera.
            Assert.Equal(forward, CameraForward(renderer))

            Raise(control, "OnKeyUp", New KeyEventArgs(Keys.W))
            Dim afterRelease = renderer.WorldToViewTransform
            ' After the key up, further passes must leave the view exactly as it was.
            RunIdlePasses(2)
            Assert.Equal(afterRelease, renderer.WorldToViewTransform)

            ' Windows Forms keeps arrow keys for focus navigation unless IsInputKey answers True,
            ' so this checks the control claims Right before the key events are raised.
            Dim isInputKey = GetType(Control).GetMethod("IsInputKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.True(CBool(isInputKey.Invoke(control, {Keys.Right})))
            Raise(control, "OnKeyDown", New KeyEventArgs(Keys.Right))
            RunIdlePasses(2)
            ' Right moves the camera sideways to positive X, starting from X = 0.
            Assert.True(CameraPosition(renderer).X > 0)
        End Using
    End Sub

    ''' <summary>
    ''' Passes that follow each other at once are still flipped a forty-fifth of a second apart.
    ''' </summary>
    <Fact>
    Public Sub IdlePassesArePacedAtFortyFiveASecond()
        Using form = New MainForm()
            form.Show()
            ' This first pass runs before the clock so its flip is the reference for the timed
            ' ones.
            RunIdlePasses(1)
            Dim clock = Stopwatch.StartNew()
            RunIdlePasses(8)
            ' Eight timed passes hold at least seven full gaps of 1/45 s even if the first follows
            ' the reference at once, so 7/45 ≈ 0.156 s is the lower bound.
            Assert.True(clock.Elapsed.TotalSeconds >= 7.0 / 45.0, clock.Elapsed.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub LosingFocusEndsHeldKeysAndDrags()
        Using form = New MainForm()
            form.Show()
            Dim renderer = RendererOf(form)
            Dim control = ControlOf(form)
            Raise(control, "OnKeyDown", New KeyEventArgs(Keys.S))
            Raise(control, "OnMouseEnter", EventArgs.Empty)
            Raise(control, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0))
            ' Losing focus must end both the held S key and the left-button drag started just
            ' before.
            Raise(control, "OnLeave", EventArgs.Empty)

            Dim before = renderer.WorldToViewTransform
            RunIdlePasses(2)
            ' Neither the idle passes nor this 50 pixel move may change the view once focus is
            ' gone.
            Raise(control, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 150, 100, 0))
            Assert.Equal(before, renderer.WorldToViewTransform)
        End Using
    End Sub

    ''' <summary>
    ''' The control's MouseEnter reads the live button state, which no test can hold down, so the
    ''' re-entry with the button held, and the moves after it, are handed on as the control would.
    ''' </summary>
    <Fact>
    Public Sub ReenteringWithTheButtonHeldGoesOnWithoutAJump()
        Using form = New MainForm()
            Dim renderer = RendererOf(form)
            Dim control = ControlOf(form)
            Raise(control, "OnMouseEnter", EventArgs.Empty)
            Raise(control, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0))
            Raise(control, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 110, 100, 0))
            Raise(control, "OnMouseLeave", EventArgs.Empty)
            Dim beforeLeaving = renderer.WorldToViewTransform

            ' A move while outside the control, even 290 pixels, must turn nothing.
            Raise(control, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 400, 100, 0))
            Assert.Equal(beforeLeaving, renderer.WorldToViewTransform)

            ' Re-entry is told directly that the left button is held, as the control's MouseEnter
            ' would when it reads the live button state.
            control.ObjectRenderer.OnMouseEnter(True, False)
            ' The first move after re-entry only sets where the drag goes on from, so the jump
            ' from 110 to 300 turns nothing.
            control.ObjectRenderer.OnMouseMove(300, 100, True)
            Assert.Equal(beforeLeaving, renderer.WorldToViewTransform)
            ' The next 5 pixel move continues the drag from 300 and changes the view.
            control.ObjectRenderer.OnMouseMove(305, 100, True)
            Assert.NotEqual(beforeLeaving, renderer.WorldToViewTransform)
        End Using
    End Sub

End Class
