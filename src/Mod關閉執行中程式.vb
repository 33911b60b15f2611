Module Mod關閉執行中程式
    ''' <summary>
    ''' Returns the Id of the first process named ExeName (no .exe suffix), or 0 when none runs.
    ''' </summary>
    Public Function ShowProcess(ByVal ExeName As String) As Integer
        ' Get an array of all processes running on this computer.
        Dim running As Process = Nothing
        Dim running_processes() As Process = Process.GetProcesses()

        For Each running In running_processes
            ' See if this is the program we are looking for.
            If running.ProcessName = ExeName Then
                ShowProcess = running.Id
                Exit Function
            End If
        Next running
        Return (0)
    End Function

    Public Sub CloseProcess(ByVal ProcessID As Integer)
        ' 0 is ShowProcess's not-found value, so nothing is killed.
        If ProcessID = 0 Then Exit Sub
        Try
            Dim p As Process
            p = Process.GetProcessById(ProcessID)
            p.Kill()
            ' Blocks until the killed process has fully exited.
            p.WaitForExit()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Module
