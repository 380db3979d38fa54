' Provides Windows helpers for three jobs: running a shell command through cmd.exe in the
' background, copying a directory tree, and deleting files or directories. ExecuteCommand starts
' the process and captures both output streams into builders. It then hands the process to
' WaitForProcessCompletion on a new thread, which waits for exit, logs the exit code and calls
' onCompletion. The copy and delete helpers share one pattern: each failed attempt shows a message
' box through HandleIOException, then asks the user whether to retry.
Imports System.Runtime.InteropServices

Public Module WinUtils

    Friend Declare Function GetDesktopWindow Lib "user32.dll" () As Integer

    Public Sub ExecuteCommand(ByVal command As String,
                              ByVal workingDirectory As String,
                              ByVal logInfo As Action(Of String),
                              ByVal onCompletion As Action)
        logInfo("Starting process for command '" + command + "' in working dir '" + workingDirectory + "'...")
        ' The /c switch makes cmd.exe run the command and then exit, so waiting for the process is
        ' the same as waiting for the command.
        Dim ProcessInfo As New ProcessStartInfo("cmd.exe", "/c " & command)
        ProcessInfo.CreateNoWindow = True
        ' Shell execution must be off for stream redirection to be allowed, and both streams are
        ' redirected so their text can be collected for the log.
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardError = True
        ProcessInfo.RedirectStandardOutput = True
        ProcessInfo.WorkingDirectory = workingDirectory

        ' Process stays Nothing if Start throws, which lets the catch block know whether there is
        ' a process to close.
        Dim Process As Process = Nothing
        Dim OutputBuilder As New System.Text.StringBuilder
        Dim ErrorBuilder As New System.Text.StringBuilder
        Dim WaitForCompletionThread As System.Threading.Thread

        Try
            Process = Diagnostics.Process.Start(ProcessInfo)

            ' Each line is indented four spaces; at end of stream e.Data is Nothing, which the
            ' concatenation turns into an indented blank line.
            AddHandler Process.OutputDataReceived, Sub(sender As Object, e As DataReceivedEventArgs)
                                                       OutputBuilder.AppendLine("    " & e.Data)
                                                   End Sub
            ' Reading starts only after the handler is attached, so no line is raised before
            ' someone listens.
            Process.BeginOutputReadLine()

            AddHandler Process.ErrorDataReceived, Sub(sender As Object, e As DataReceivedEventArgs)
                                                      ErrorBuilder.AppendLine("    " & e.Data)
                                                  End Sub
            Process.BeginErrorReadLine()

            ' The wait runs on its own thread, so ExecuteCommand returns right after the process
            ' starts, and logInfo and onCompletion are later called from that thread, not the
            ' caller's.
            WaitForCompletionThread = New Threading.Thread(Sub() WaitForProcessCompletion(Process, workingDirectory, logInfo, OutputBuilder, ErrorBuilder, onCompletion))
            WaitForCompletionThread.Start()
        Catch ex As Exception
            ' On failure onCompletion still runs before the wrapping exception is thrown, and the
            ' message carries whatever output had been captured up to then.
            If (Process IsNot Nothing) Then Process.Close()
            Dim ErrorMsg As String = "Process generated for command '" + command + "' in working dir '" + workingDirectory + "' threw exception!" + Environment.NewLine
            ErrorMsg = ErrorMsg & "Output Stream:" & Environment.NewLine & OutputBuilder.ToString()
            ErrorMsg = ErrorMsg & "Error Stream:" & Environment.NewLine & ErrorBuilder.ToString()
            onCompletion()
            Throw New Exception(ErrorMsg, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks until the process exits, then reads ExitCode before Close, because Close releases the
    ''' process resources the exit code comes from.
    ''' </summary>
    Public Sub WaitForProcessCompletion(ByVal process As Process,
                                        ByVal workingDirectory As String,
                                        ByVal logInfo As Action(Of String),
                                        ByVal outputBuilder As System.Text.StringBuilder,
                                        ByVal errorBuilder As System.Text.StringBuilder,
                                        ByVal onCompletion As Action)
        Try
            process.WaitForExit()
        Catch ex As Exception
            If (process IsNot Nothing) Then process.Close()
            Dim ErrorMsg As String = "Process generated for command '" + process?.StartInfo.Arguments + "' in working dir '" + workingDirectory + "' threw exception!" + Environment.NewLine
            ErrorMsg = ErrorMsg & "Output Stream:" & Environment.NewLine & outputBuilder.ToString()
            ErrorMsg = ErrorMsg & "Error Stream:" & Environment.NewLine & errorBuilder.ToString()
            onCompletion()
            Throw New Exception(ErrorMsg, ex)
        End Try
        Dim ExitCode As Integer = process.ExitCode
        process.Close()
        logInfo("Process exited with code " & ExitCode & ".")
        ' A zero exit logs only the code; the captured streams are logged only for a nonzero code.
        If ExitCode <> 0 Then
            logInfo("Output Stream:" & Environment.NewLine & outputBuilder.ToString() & "Error Stream:" & Environment.NewLine & errorBuilder.ToString())
        End If
        onCompletion()
    End Sub

    ''' <summary>
    ''' Each destination path comes from text replacement, e.g. with source src and target dst the
    ''' file src\x.txt goes to dst\x.txt. A file the user gives up on in SafeCopyFile is skipped and
    ''' copying goes on.
    ''' </summary>
    Public Sub CopyDirectory(ByVal sourcePath As String,
                             ByVal targetPath As String)
        ' CreateDirectory does nothing when the folder exists, so copying into an existing target
        ' merges into it and overwrites same-named files.
        IO.Directory.CreateDirectory(targetPath)
        For Each filename In IO.Directory.GetFiles(sourcePath, "*.*", IO.SearchOption.TopDirectoryOnly)
            SafeCopyFile(filename, filename.Replace(sourcePath, targetPath))
        Next

        For Each dirname In IO.Directory.GetDirectories(sourcePath, "*", IO.SearchOption.AllDirectories)
            CopyDirectory(dirname, dirname.Replace(sourcePath, targetPath))
        Next
    End Sub

    ''' <summary>
    ''' Returns once the file no longer exists, or at once when the user declines to retry a
    ''' failed delete.
    ''' </summary>
    Public Sub DeleteFileSynchronously(ByVal filePath As String)
        If IO.File.Exists(filePath) Then
            ' When the user declines to retry, the method returns at once instead of waiting.
            If Not SafeDeleteFile(filePath) Then Return
            ' The empty loop spins without sleeping until File.Exists turns false, so on return
            ' the caller can count on the path being gone.
            While IO.File.Exists(filePath)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns once the directory, with all its contents, no longer exists, or at once when the
    ''' user declines to retry a failed delete.
    ''' </summary>
    Public Sub DeleteDirectorySynchronously(ByVal dirPath As String)
        If IO.Directory.Exists(dirPath) Then
            If Not SafeDeleteDirectory(dirPath) Then Return
            ' Spins without sleeping until the directory is no longer reported, as in
            ' DeleteFileSynchronously.
            While IO.Directory.Exists(dirPath)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the file is absent or deleted, and False only after the user answers No.
    ''' The loop ends once retry is True, and a Yes sets it back to False for another attempt. Only
    ''' IOException and UnauthorizedAccessException are caught; other exceptions propagate.
    ''' </summary>
    Private Function SafeDeleteFile(ByVal Filename As String) As Boolean
        If Not IO.File.Exists(Filename) Then Return True
        Dim retry As Boolean = False
        Dim ret As Boolean = False
        While Not retry
            Try
                Kill(Filename)
                ret = True
                retry = True
            Catch ex As IO.IOException
                HandleIOException(ex, "Error deleting", Filename)
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            Catch ex As UnauthorizedAccessException
                HandleIOException(ex, "Error deleting", Filename)
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            End Try
        End While
        Return ret
    End Function

    Private Function SafeDeleteDirectory(ByVal Dirname As String) As Boolean
        If Not IO.Directory.Exists(Dirname) Then Return True
        Dim retry As Boolean = False
        Dim ret As Boolean = False
        While Not retry
            Try
                ' DeleteAllContents removes nested files and folders too. Retry and return values
                ' follow SafeDeleteFile.
                My.Computer.FileSystem.DeleteDirectory(Dirname, FileIO.DeleteDirectoryOption.DeleteAllContents)
                ret = True
                retry = True
            Catch ex As IO.IOException
                HandleIOException(ex, "Error deleting directory", Dirname)
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            Catch ex As UnauthorizedAccessException
                HandleIOException(ex, "Error deleting directory", Dirname)
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            End Try
        End While
        Return ret
    End Function


    Private Sub HandleIOException(ByVal ex As Exception,
                                  ByVal MsgStart As String,
                                  ByVal Filename As String)
        ' For example, MsgStart "Error deleting" and Filename "a.txt" give "Error deleting a.txt:
        ' " followed by the exception message.
        Dim Msg As String = MsgStart & " " & Filename & ": " & ex.Message
        MsgBox(Msg, MsgBoxStyle.Critical, "Notice")
    End Sub

    ''' <summary>
    ''' Copy a file or overwrite the existing file. If it fails, ask the user for retry
    ''' </summary>
    ''' <param name="SourceFilename">The name of an existing file to copy</param>
    ''' <param name="DestFilename">The name of an existing or new file to write to.</param>
    ''' <returns>If succeeded, return true, else false.</returns>
    Private Function SafeCopyFile(ByVal SourceFilename As String,
                                  ByVal DestFilename As String) As Boolean
        ' Identical paths count as success with nothing copied; the comparison is plain string
        ' equality, so paths that differ only in case still go to File.Copy.
        If (SourceFilename = DestFilename) Then Return True
        Dim retry As Boolean = False
        Dim ret As Boolean = False
        While Not retry
            Try
                ' Passing True lets an existing destination file be overwritten.
                System.IO.File.Copy(SourceFilename, DestFilename, True)
                ret = True
                retry = True
            Catch ex As IO.IOException
                HandleIOException(ex, "Error copying " & SourceFilename & " to", DestFilename)
                ret = False
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            Catch ex As UnauthorizedAccessException
                HandleIOException(ex, "Error copying " & SourceFilename & " to", DestFilename)
                ret = False
                retry = True
                If (MsgBox("Retry?", MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.Yes) Then
                    retry = False
                End If
            End Try
        End While

        Return ret
    End Function

End Module
