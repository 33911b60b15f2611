''' <summary>
''' Shows messages through a shared dialog form, and reports whether another process with this
''' program's process name is already running.
''' </summary>
Module Mod_Lab更新管理員
    ' 目的是要避免執行程式所產生的小視窗出現
    Public Sub MsgBoxA(ByVal Message As String, Optional ByVal Title As String = "訊息")
        With frm公用對話方塊
            .TextMessage.Text = Message
            .Text = Title
            .ShowDialog()
        End With

    End Sub

    Public Function PrevInstance() As Boolean
        Dim proc() As Process = Process.GetProcessesByName _
            (Process.GetCurrentProcess.ProcessName)

        ' UBound above zero means the name matched two or more processes, and one of them is this
        ' process.
        If UBound(proc) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


End Module
