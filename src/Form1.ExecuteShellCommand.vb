Imports System.Text
Imports System.IO
Imports System.Security.AccessControl
Imports System.Threading
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Process Extensions By Microsoft"
#Region "Declare variables for set process"

    ''' <summary>
    ''' Completed stays False on timeout or when Start returns False; ExitCode is then Nothing.
    ''' </summary>
    Public Structure ProcessResult

        Public Completed As Boolean
        Public ExitCode? As Int32
        ''' <summary>
        ''' Set only on a start failure or a nonzero exit code; Nothing otherwise.
        ''' </summary>
        Public Output As String

    End Structure

#End Region

#Region "ExecuteShellCommand"

    <System.Diagnostics.DebuggerStepThrough()>
    Public Async Function ExecuteShellCommand(ByVal command As String, ByVal arguments As String, ByVal timeout As Int32) As Task(Of ProcessResult)

        Dim results As New ProcessResult

        Using process As New Process

            process.StartInfo.FileName = command
            process.StartInfo.Arguments = arguments

            process.StartInfo.UseShellExecute = False
            process.StartInfo.RedirectStandardInput = True
            process.StartInfo.RedirectStandardOutput = True
            process.StartInfo.RedirectStandardError = True
            process.StartInfo.CreateNoWindow = True

            ' * Create your own buffer if you are expecting a lot of data back.

            Dim output As New StringBuilder
            ' Completed when the output stream ends, so the final lines are captured before the
            ' result is read.
            Dim outputCloseEvent = New TaskCompletionSource(Of Boolean)()

            AddHandler process.OutputDataReceived,
                 New DataReceivedEventHandler(Sub(sender, e)

                                                  ' * The output stream has been closed i.e. the process has terminated.

                                                  If e.Data Is Nothing Then
                                                      ' A null line arrives once, at the end of the
                                                      ' stream.
                                                      outputCloseEvent.SetResult(True)

                                                  Else
                                                      output.AppendLine(e.Data)

                                                  End If

                                              End Sub)

            Dim [error] As New StringBuilder
            Dim errorCloseEvent = New TaskCompletionSource(Of Boolean)()

            AddHandler process.ErrorDataReceived,
                 New DataReceivedEventHandler(Sub(sender, e)

                                                  ' * The error stream has been closed i.e. the process has terminated.

                                                  If e.Data Is Nothing Then
                                                      errorCloseEvent.SetResult(True)

                                                  Else

                                                      [error].AppendLine(e.Data)

                                                  End If
                                              End Sub)

            Dim isStarted As Boolean

            Try
                isStarted = process.Start()
            Catch ex As Exception

                ' * Usually it occurs when an executable file is not found or is not executable

                results.Completed = True
                ' -1 with Completed True marks a start failure, and Output holds the exception
                ' message.
                results.ExitCode = -1
                results.Output = ex.Message

                isStarted = False
            End Try

            If isStarted Then

                ' * Reads the output stream first and then waits because deadlocks are possible

                process.BeginOutputReadLine()
                ' Both streams are read asynchronously so neither pipe fills and blocks the child
                ' process.
                process.BeginErrorReadLine()

                ' * Creates task to wait for process exit using timeout

                Dim processTask = WaitForExitAsync(process, timeout)

                ' * Create task to wait for process exit and closing all output streams

                Dim processAndOutputClosed = Task.WhenAll(processTask, outputCloseEvent.Task, errorCloseEvent.Task)

                ' * Waits process completion and then checks it was not completed by timeout

                If Await Task.WhenAny(Task.Delay(timeout), processAndOutputClosed) Is processAndOutputClosed AndAlso processTask.Result Then

                    ' Reached only if the process exited and both streams closed before the delay
                    ' ended.
                    results.Completed = True
                    results.ExitCode = process.ExitCode

                    If process.ExitCode <> 0 Then

                        ' All output lines come first, then all error lines, so their relative
                        ' order is lost.
                        results.Output = $"{output}{[error]}"

                    End If

                Else

                    ' The process may exit between the timeout and this call, so a failed Kill is
                    ' ignored.
                    Try
                        process.Kill()
                    Catch
                        ' Do nothing
                    End Try

                End If

            End If

        End Using

        Return results

    End Function

#End Region
#End Region
End Class
