Imports Xunit

Public Class StartTests
    <Fact>
    Sub StartsAndKeepsItsWindowOpen()
        ' Runs part.exe under mono with one quoted argument of five comma-separated values;
        ' UseShellExecute must be False for environment variables to be set.
        Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "part.exe") & """ ""\tmp\pub,http://127.0.0.1:8765/info.txt,ACME,x,MainApp""") With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve Windows-style backslash paths such as \tmp\pub.
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Updater = Process.Start(Start)
            Try
                ' 缺少主表單或表單資源時，程式會立刻結束。
                Assert.False(Updater.WaitForExit(6000))
            Finally
                ' Kills the updater so that a passing run does not leave it running.
                If Not Updater.HasExited Then Updater.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub MsgBoxAShowsTheMessageAndReturnsOnOK()
        ' The closer clicks OK on the dialog that MsgBoxA shows, which lets the call return.
        Using Closer As New DialogCloser
            旭麗更新服務員.MsgBoxA("訊息內容", "標題")
            Assert.Equal({"標題: 訊息內容"}, Closer.Messages)
        End Using
    End Sub

    <Fact>
    Sub CheckPathNormalisesPaths()
        Assert.Equal("", 旭麗更新服務員.CheckPath(""))
        Assert.Equal("\\srv\x\", 旭麗更新服務員.CheckPath("\srv\x"))
        Assert.Equal("C:\a\b\", 旭麗更新服務員.CheckPath("C:\a\\b"))
        ' An already normalised UNC path comes back unchanged.
        Assert.Equal("\\srv\x\", 旭麗更新服務員.CheckPath("\\srv\x\"))
    End Sub
End Class
