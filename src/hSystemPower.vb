''' <summary>
''' Asks Windows to power off, hibernate or sleep, and returns String.Empty on success or a reason
''' text otherwise, so callers can report a failure without catching exceptions. Hibernate and Sleep
''' both go through Suspend.
''' </summary>
Public Module hSystemPower

    ''' <summary>
    ''' String.Empty when Windows' shutdown.exe took the order, else why not.
    ''' </summary>
    Public Function Shutdown() As String
        Try
            ' The arguments /s /f /t 0 mean shut down, force applications closed, and wait no
            ' time. Waiting for the process to exit makes its exit code readable.
            Using ShutdownProcess = Process.Start("shutdown.exe", "/s /f /t 0")
                ShutdownProcess.WaitForExit()
                If ShutdownProcess.ExitCode <> 0 Then Return "shutdown.exe exited with " & ShutdownProcess.ExitCode
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function Hibernate(ByVal Force As Boolean) As String
        Return Suspend(PowerState.Hibernate, Force)
    End Function

    Public Function Sleep(ByVal Force As Boolean) As String
        Return Suspend(PowerState.Suspend, Force)
    End Function

    Private Function Suspend(ByVal State As PowerState, ByVal Force As Boolean) As String
        Try
            ' The third argument False leaves wake events enabled.
            If Application.SetSuspendState(State, Force, False) Then Return String.Empty
            Return State.ToString & " was refused."
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
