Imports System.Reflection

' 測試用：模式對話方塊會擋住呼叫的執行緒，這個計時器在同一執行緒的訊息迴圈中
' 記下每個出現的對話方塊的訊息，並按下確定把它關掉。
Friend Class DialogCloser
    Implements IDisposable

    ''' <summary>
    ''' A 200 ms tick gives a dialog time to appear before it is recorded and dismissed.
    ''' </summary>
    Private WithEvents Timer As New Timer With {.Interval = 200}
    Friend ReadOnly Messages As New List(Of String)

    Sub New()
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ' ToList copies the open forms first, because closing one while enumerating
        ' Application.OpenForms would change that collection.
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Only modal forms are touched, so a form under test opened with Show stays open.
            If Not Dialog.Modal Then Continue For
            Dim Box = TryCast(Dialog, 旭麗更新服務員.frm公用對話方塊)
            If Box IsNot Nothing Then
                ' Records "title: text", which is the form the tests assert on, e.g. 標題: 訊息內容.
                Messages.Add(Box.Text & ": " & Box.TextMessage.Text)
                Box.OK_Button.PerformClick()
            Else
                ' Mono 的 MessageBox 把訊息放在 msgbox_text 欄位。
                Messages.Add(CStr(Dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialog)))
                Dialog.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Dispose()
    End Sub
End Class
