''' <summary>
''' Dialog form whose OK and Cancel buttons set the matching DialogResult and close it, which ends
''' the ShowDialog call that opened it.
''' </summary>
Public Class frm公用對話方塊

    ' OK
    '
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ' 取消
    '
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
