Imports System.Threading

Namespace ListView4Act
Partial Public Module General
    ''' <summary>
    ''' Takes the first process whose module name or process name matches, asks it to close, waits
    ''' up to 15 seconds, then forces it to end, rechecking every 3 seconds.
    ''' </summary>
    Friend Sub KillMatchingProcesses()
        Dim processes() As Process
        Dim foundProcess As Process
        Dim index As Integer
        Dim processName As String
        Dim yearsSince1998 As Integer
        Dim timeOfRun As Date

        processes = Process.GetProcesses()
        foundProcess = Nothing
        For index = 0 To processes.Length - 1
            processName = ""
            ' Reading MainModule throws for processes this one cannot open, such as system
            ' processes, so each check is caught on its own and the scan goes on.
            Try
                If processes(index).MainModule.ModuleName = processName & "" Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If processes(index).ProcessName = processName Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            timeOfRun = Date.Now
            ' Tries the year-based names from newest to oldest. If the current year gives 26, the
            ' names 26 down to 7 are tried, which is 20 names.
            For yearsSince1998 = timeOfRun.Year - 1998 To 7 Step -1
                processName = "" & yearsSince1998
                Try
                    If processes(index).MainModule.ModuleName = processName & "" Then
                        foundProcess = processes(index)
                        ' This Exit For leaves only the inner year loop, so the check after the
                        ' loop is needed to stop the outer scan.
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    If processes(index).ProcessName = processName Then
                        foundProcess = processes(index)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            If foundProcess IsNot Nothing Then Exit For
        Next
        If foundProcess Is Nothing Then Exit Sub

        ' The result is not checked. A process with no main window gets no close request but still
        ' gets the full 15-second wait.
        foundProcess.CloseMainWindow()
        ' HasExited and Kill can throw, for example when access is denied or the process has
        ' already ended. Any such error silently ends the whole wait-and-kill sequence.
        Try
            Dim startTime As Date = Date.Now
            ' Polls every 100 ms and blocks the calling thread for up to 15 seconds.
            Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                Thread.Sleep(100)
            Loop
            ' There is no retry limit. Kill is repeated every 3 seconds until the process exits or
            ' an error leaves the Try.
            Do While Not foundProcess.HasExited
                foundProcess.Kill()
                startTime = Date.Now
                Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same close-then-kill sequence, matching only the plain name, with no year-based names.
    ''' </summary>
    Friend Sub FindMatchingProcess()
        Dim processes() As Process
        Dim foundProcess As Process
        Dim index As Integer
        Dim processName As String

        processes = Process.GetProcesses()
        foundProcess = Nothing
        For index = 0 To processes.Length - 1
            processName = ""
            Try
                If processes(index).MainModule.ModuleName = processName & "" Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If processes(index).ProcessName = processName Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If foundProcess Is Nothing Then Exit Sub

        foundProcess.CloseMainWindow()
        Try
            Dim startTime As Date = Date.Now
            Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                Thread.Sleep(100)
            Loop
            Do While Not foundProcess.HasExited
                foundProcess.Kill()
                startTime = Date.Now
                Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same close-then-kill sequence, matching only the plain name, with no year-based names.
    ''' </summary>
    Friend Sub CloseMatchingProcess()
        Dim processes() As Process
        Dim foundProcess As Process
        Dim index As Integer
        Dim processName As String

        processes = Process.GetProcesses()
        foundProcess = Nothing
        For index = 0 To processes.Length - 1
            processName = ""
            Try
                If processes(index).MainModule.ModuleName = processName & "" Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If processes(index).ProcessName = processName Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If foundProcess Is Nothing Then Exit Sub

        foundProcess.CloseMainWindow()
        Try
            Dim startTime As Date = Date.Now
            Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                Thread.Sleep(100)
            Loop
            Do While Not foundProcess.HasExited
                foundProcess.Kill()
                startTime = Date.Now
                Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same close-then-kill sequence, matching only the plain name, with no year-based names.
    ''' </summary>
    Friend Sub MonitorProcessExit()
        Dim processes() As Process
        Dim foundProcess As Process
        Dim index As Integer
        Dim processName As String

        processes = Process.GetProcesses()
        foundProcess = Nothing
        For index = 0 To processes.Length - 1
            processName = ""
            Try
                If processes(index).MainModule.ModuleName = processName & "" Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If processes(index).ProcessName = processName Then
                    foundProcess = processes(index)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If foundProcess Is Nothing Then Exit Sub

        foundProcess.CloseMainWindow()
        Try
            Dim startTime As Date = Date.Now
            Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                Thread.Sleep(100)
            Loop
            Do While Not foundProcess.HasExited
                foundProcess.Kill()
                startTime = Date.Now
                Do While Not foundProcess.HasExited And (New TimeSpan(Date.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

End Module
End Namespace
