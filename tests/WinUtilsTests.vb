Imports System.Collections
Imports System.IO
Imports System.Threading
Imports ObjectRenderer

''' <summary>
''' Files live in a temporary folder of the test's own; ExecuteCommand finds the cmd.exe stand-in
''' on PATH.
''' </summary>
Public Class WinUtilsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own uniquely named folder,
    ''' which Dispose deletes recursively.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "WinUtilsTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Runs the command and waits for onCompletion; returns the log and how often onCompletion ran.
    ''' </summary>
    Private Function Execute(ByVal command As String, ByRef completions As Integer) As String
        ' The callbacks may run on other threads, hence the concurrent queue and the Interlocked
        ' count.
        Dim log = New Concurrent.ConcurrentQueue(Of String)()
        Dim completed = New ManualResetEventSlim()
        Dim count = 0
        WinUtils.ExecuteCommand(command, folder, Sub(x) log.Enqueue(x),
                                Sub()
                                    Interlocked.Increment(count)
                                    completed.Set()
                                End Sub)
        ' Waits up to ten seconds and fails the test if onCompletion never runs.
        Assert.True(completed.Wait(10000))
        ' The pause gives a second completion call or late log lines time to arrive before the
        ' count is read, so a double completion would be caught.
        Thread.Sleep(100)
        completions = count
        Return String.Join(Environment.NewLine, log)
    End Function

    <Fact>
    Public Sub ACommandRunsInTheWorkingDirectory()
        Dim completions As Integer
        ' The redirection is done by the shell; finding out.txt in the folder proves the command
        ' ran in the working directory.
        Dim log = Execute("echo hello > out.txt", completions)

        Assert.Equal("hello", File.ReadAllText(Path.Combine(folder, "out.txt")).Trim())
        Assert.Contains("Starting process for command 'echo hello > out.txt' in working dir '" & folder & "'...", log)
        Assert.Contains("Process exited with code 0.", log)
        ' Everything went to the file, so no stream output is logged and its heading is absent.
        Assert.DoesNotContain("Output Stream:", log)
        Assert.Equal(1, completions)
    End Sub

    <Fact>
    Public Sub AFailingCommandLogsItsCodeAndOutputAndCompletesOnce()
        Dim completions As Integer
        ' Writes one line to each stream and exits with code 3, so both streams and the exit code
        ' can be checked.
        Dim log = Execute("echo on stdout && echo on stderr >&2 && exit 3", completions)

        Assert.Contains("Process exited with code 3.", log)
        ' Captured output lines appear in the log indented by four spaces.
        Assert.Contains("    on stdout", log)
        Assert.Contains("    on stderr", log)
        Assert.Equal(1, completions)
    End Sub

    <Fact>
    Public Sub ACommandThatCannotStartCompletesOnceAndThrows()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Dim completions = 0
        ' PATH is pointed at the empty folder so the shell cannot be found; PATH is process-wide,
        ' so the Finally must restore it.
        Environment.SetEnvironmentVariable("PATH", folder)
        Try
            Assert.ThrowsAny(Of Exception)(Sub() WinUtils.ExecuteCommand("echo hello", folder, Sub(x) Return, Sub() completions += 1))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
        Assert.Equal(1, completions)
    End Sub

    <Fact>
    Public Sub ATreeIsCopiedAndDeleted()
        Dim source = Path.Combine(folder, "source")
        Directory.CreateDirectory(Path.Combine(source, "sub", "deeper"))
        File.WriteAllText(Path.Combine(source, "top.txt"), "top")
        ' The tree has two nested levels and a file without an extension, so the copy must
        ' recurse.
        File.WriteAllText(Path.Combine(source, "sub", "middle"), "middle")
        File.WriteAllText(Path.Combine(source, "sub", "deeper", "bottom.txt"), "bottom")
        Dim target = Path.Combine(folder, "target")

        WinUtils.CopyDirectory(source, target)
        Assert.Equal("top", File.ReadAllText(Path.Combine(target, "top.txt")))
        Assert.Equal("middle", File.ReadAllText(Path.Combine(target, "sub", "middle")))
        Assert.Equal("bottom", File.ReadAllText(Path.Combine(target, "sub", "deeper", "bottom.txt")))

        WinUtils.DeleteFileSynchronously(Path.Combine(target, "top.txt"))
        Assert.False(File.Exists(Path.Combine(target, "top.txt")))
        WinUtils.DeleteDirectorySynchronously(target)
        Assert.False(Directory.Exists(target))
        ' Deleting the copy must leave the source tree intact.
        Assert.True(File.Exists(Path.Combine(source, "sub", "deeper", "bottom.txt")))
    End Sub

    <Fact>
    Public Sub CopyingOntoAnExistingTargetOverwrites()
        Dim source = Path.Combine(folder, "source")
        Dim target = Path.Combine(folder, "target")
        Directory.CreateDirectory(source)
        Directory.CreateDirectory(target)
        File.WriteAllText(Path.Combine(source, "file.txt"), "new")
        File.WriteAllText(Path.Combine(target, "file.txt"), "old")
        ' kept.txt exists only in the target, so the copy must overwrite matching files without
        ' clearing the rest of the target.
        File.WriteAllText(Path.Combine(target, "kept.txt"), "kept")

        WinUtils.CopyDirectory(source, target)
        Assert.Equal("new", File.ReadAllText(Path.Combine(target, "file.txt")))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(target, "kept.txt")))
    End Sub

    ''' <summary>
    ''' Kill leaves hidden files alone, and a dot file is hidden under Mono, so the delete fails;
    ''' the user dismisses the error and answers No to the retry.
    ''' </summary>
    <Fact>
    Public Sub DecliningToRetryAFailedDeleteReturnsAndKeepsTheFile()
        Dim hidden = Path.Combine(folder, ".hidden")
        File.WriteAllText(hidden, "kept")
        ' The delete runs on its own thread because it blocks on dialogs; each Timer tick clicks
        ' OK or No on every open form, and the message loop of those dialogs drives the ticks.
        Dim worker = New Thread(Sub()
                                    Using answer = New Windows.Forms.Timer() With {.Interval = 100, .Enabled = True}
                                        AddHandler answer.Tick, Sub()
                                                                    For Each box In Application.OpenForms.OfType(Of Form)().ToArray()
                                                                        box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "OK" OrElse b.Text = "No")?.PerformClick()
                                                                    Next
                                                                End Sub
                                        WinUtils.DeleteFileSynchronously(hidden)
                                    End Using
                                End Sub) With {.IsBackground = True}
        worker.Start()
        ' A background thread that hangs cannot keep the process alive, and the ten-second Join
        ' fails the test instead.
        Assert.True(worker.Join(10000))
        Assert.Equal("kept", File.ReadAllText(hidden))
    End Sub

    <Fact>
    Public Sub DeletingAMissingPathIsNoError()
        ' Missing paths must return quietly, without an exception or a dialog.
        WinUtils.DeleteFileSynchronously(Path.Combine(folder, "missing.txt"))
        WinUtils.DeleteDirectorySynchronously(Path.Combine(folder, "missing"))
    End Sub

End Class
