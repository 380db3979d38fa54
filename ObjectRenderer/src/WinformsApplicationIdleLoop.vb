' Drives registered clients from the WinForms Application.Idle event at up to 45 frames per
' second. Clients live in a set, which rejects duplicates, and a list, which keeps the call order.
' The idle handler is attached when the first client is added and detached when the last is
' removed. Each pass while the message queue stays empty calls Update on every client with the
' elapsed seconds. It then sleeps until the next flip is due and calls Flip on every client.
Imports System.Diagnostics.Contracts
Imports SharpDX.Windows

Friend Module WinformsApplicationIdleLoop
    Private Const RenderFramesPerSecond As Double = 45.0

    Public Interface IClient
        Sub Update(ByVal elapsedS As Double)
        Sub Flip()
    End Interface

    Private ReadOnly ClientsSet As New HashSet(Of IClient)
    Private ReadOnly ClientsList As New List(Of IClient)

    Private ReadOnly ApplicationIdleHandler As New EventHandler(AddressOf HandleApplicationIdle)
    Private IsListeningToAppIdle As Boolean = False

    Private LastRenderTicks As Long = 0
    ' Flips are due one period apart, whatever time passes between the passes.
    Private NextFlipTicks As Long = 0

    Public Function AddClient(ByVal client As IClient) As Boolean
        If Not ClientsSet.Add(client) Then Return False
        ClientsList.Add(client)
        If ClientsSet.Count = 1 Then
            ' Restarting the clock here keeps the first Update from counting the time when no
            ' client was registered.
            LastRenderTicks = Stopwatch.GetTimestamp
            AddHandler Application.Idle, ApplicationIdleHandler
            IsListeningToAppIdle = True
        End If
        Return True
    End Function

    Public Function RemoveClient(ByVal client As IClient) As Boolean
        If Not ClientsSet.Remove(client) Then Return False
        ClientsList.Remove(client)
        If ClientsSet.Count = 0 Then
            RemoveHandler Application.Idle, ApplicationIdleHandler
            IsListeningToAppIdle = False
        End If
        Return True
    End Function

    Private Sub HandleApplicationIdle(sender As Object, e As EventArgs)
        Dim RenderPeriodS As Double = 1.0 / RenderFramesPerSecond
        ' For example, with a Stopwatch frequency of 10,000,000 ticks per second, 1/45 s becomes
        ' 222222.22 + 0.5, which CLng rounds to 222223 ticks.
        Dim RenderPeriodTicks As Long = CLng(RenderPeriodS * Stopwatch.Frequency + 0.5)

        Do While RenderLoop.IsIdle
            Dim ticks As Long = Stopwatch.GetTimestamp
            Dim ticksElapsed As Long = ticks - LastRenderTicks
            LastRenderTicks = ticks
            ' Iterating a copy lets a client be added or removed during Update without breaking
            ' the enumeration.
            For Each client As IClient In ClientsList.ToArray()
                client.Update(ticksElapsed / Stopwatch.Frequency)
            Next
            Dim ticksBeforeSleep As Long = Stopwatch.GetTimestamp
            If ticksBeforeSleep < NextFlipTicks Then
                Dim SleepPeriodTicks As Long = NextFlipTicks - ticksBeforeSleep
                ' A TimeSpan counts 100 ns units, a Stopwatch tick is 1 / Frequency seconds.
                Dim sleepPeriod As New TimeSpan(SleepPeriodTicks * TimeSpan.TicksPerSecond \ Stopwatch.Frequency)
                Threading.Thread.Sleep(sleepPeriod)
            End If
            ' When a pass runs past the due time, Max bases the next flip on now instead of the
            ' missed time, so late frames are not followed by back-to-back flips.
            NextFlipTicks = Math.Max(NextFlipTicks, ticksBeforeSleep) + RenderPeriodTicks
            For Each client As IClient In ClientsList.ToArray()
                client.Flip()
            Next
        Loop
    End Sub

End Module
