Imports System.IO
Imports System.Reflection
Imports Xunit
Imports 旭麗更新服務員

' 檢查與安裝更新都在保固檢查之後：測試直接呼叫表單的 下載更新 與 開始下載更新。
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder tree,
    ''' removed again in Dispose.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Served As String = Directory.CreateDirectory(Path.Combine(Folder, "www")).FullName
    Private ReadOnly PublicFolder As String = Directory.CreateDirectory(Path.Combine(Folder, "pub")).FullName
    Private ReadOnly TempFolder As String = Directory.CreateDirectory(Path.Combine(Folder, "temp")).FullName
    ''' <summary>
    ''' The updater's own folder: MainApp.exe is copied here as the installed program, and the
    ''' install test replaces it.
    ''' </summary>
    Private ReadOnly UpdaterFolder As String = 旭麗更新服務員.My.MyProject.Application.Info.DirectoryPath
    Private ReadOnly Server As New FileServer(Served)
    Private ReadOnly Closer As New DialogCloser

    Sub New()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MainApp.exe"), Path.Combine(UpdaterFolder, "MainApp.exe"), True)
    End Sub

    ' 設定 Load 會設定的欄位；Load 讀的 Command() 在這裡是測試執行器的參數，所以拿掉它。
    Private Function NewUpdater(VersionLine As String) As Frm_更新服務員
        ' info.txt holds one line of name, version and package URL, which 下載更新 downloads and
        ' parses.
        File.WriteAllText(Path.Combine(Served, "info.txt"), VersionLine)
        Dim Updater As New Frm_更新服務員
        Dim Load = GetType(Frm_更新服務員).GetMethod("Frm_PWS更新服務員_Load", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Removing the Load handler keeps construction and Show from running Load, so the fields
        ' below are set by hand instead.
        GetType(Form).GetEvent("Load").RemoveEventHandler(Updater, [Delegate].CreateDelegate(GetType(EventHandler), Updater, Load))
        Dim Fields As New Dictionary(Of String, Object) From {
            {"m_ZipUtility", New ZipUtility}, {"PublicPath", CheckPath(PublicFolder.Replace("/", "\"))},
            {"DownloadUrl", Server.Url & "info.txt"}, {"CompanyNameA", "ACME"},
            {"AppName", "MainApp"}, {"AppExeName", "MainApp.exe"}, {"TempPath", TempFolder & "\"},
            {"destinationFileName", TempFolder & "\LabPrintinfo.txt"},
            {"ExeFilePathName", Path.Combine(UpdaterFolder, "MainApp.exe")}}
        For Each Field In Fields
            ' If a field name no longer matches, GetField returns Nothing and SetValue throws, so
            ' the test fails at setup.
            GetType(Frm_更新服務員).GetField(Field.Key, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Updater, Field.Value)
        Next
        Return Updater
    End Function

    Private Function LastLine(Updater As Frm_更新服務員) As String
        ' The newest status line is the last ListBox item.
        Return CStr(Updater.ListBox1.Items(Updater.ListBox1.Items.Count - 1))
    End Function

    <Fact>
    Sub CheckComparesTheServersVersionWithTheInstalledOne()
        Using Updater = NewUpdater("MainApp,1.0.002,http://127.0.0.1/MainApp.gz")
            ' 1.0.002 on the server is newer than the installed 1.0.001, so a new version is
            ' reported and Button2 stays disabled.
            Updater.下載更新()
            Assert.Equal("搜尋到有新版本。", LastLine(Updater))
            Assert.False(Updater.Button2.Enabled)
        End Using
        Using Updater = NewUpdater("MainApp,1.0.001,http://127.0.0.1/MainApp.gz")
            Updater.下載更新()
            ' Equal versions count as no update and re-enable Button2.
            Assert.Equal("沒有新版本，您目前的版本已經是最新的了。", LastLine(Updater))
            Assert.True(Updater.Button2.Enabled)
        End Using
        ' 版本號碼逐段比較：已安裝 2.9.000（xunit.core.dll）時，2.10.000 是新版本。
        Using Updater = NewUpdater("MainApp,2.10.000,http://127.0.0.1/MainApp.gz")
            ' Points the installed-version lookup at xunit.core.dll, which has a different major
            ' and minor version to compare against.
            GetType(Frm_更新服務員).GetField("ExeFilePathName", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Updater, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xunit.core.dll"))
            Updater.下載更新()
            Assert.Equal("搜尋到有新版本。", LastLine(Updater))
        End Using
        Using Updater = NewUpdater("MainApp,1.0.002")
            ' A line without the URL field is rejected; the exact match shows the message came
            ' through DialogCloser's plain message box branch, which records no title.
            Updater.下載更新()
            Assert.Contains("記錄檔內容錯誤。", Closer.Messages)
        End Using
        Using Updater = NewUpdater("")
            ' Deleting info.txt makes the server answer 404, so the download fails and the form
            ' logs that the update did not finish.
            File.Delete(Path.Combine(Served, "info.txt"))
            Updater.下載更新()
            Assert.Contains("更新並未完成。", Updater.ListBox1.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Sub ReadsTheFileVersionAsMajorMinorAndThreeDigits()
        Using Updater = NewUpdater("")
            Assert.Equal("1.0.001", Updater.取得應用程式版本號碼(Path.Combine(UpdaterFolder, "MainApp.exe")))
            ' A missing file returns an empty string and shows exactly one dialog titled 訊息.
            Assert.Equal("", Updater.取得應用程式版本號碼(Path.Combine(Folder, "none.exe")))
            Assert.Single(Closer.Messages, Function(M) M.StartsWith("訊息: 無法取得系統版本號碼"))
        End Using
    End Sub

    <Fact>
    Sub InstallsThePackageIntoBothFoldersAndCleansUp()
        ' 套件裡的 MainApp.exe 後面多幾個位元組，好和已安裝的分辨。
        Dim NewExe = File.ReadAllBytes(Path.Combine(UpdaterFolder, "MainApp.exe")).Concat(New Byte() {1, 2, 3}).ToArray()
        File.WriteAllBytes(Path.Combine(Folder, "MainApp.exe"), NewExe)
        ' The package is the gzip of the changed exe, served as MainApp.gz at the URL written into
        ' info.txt.
        Call New ZipUtility().CompressFile(Path.Combine(Folder, "MainApp.exe"), Path.Combine(Served, "MainApp.gz"))
        Using Updater = NewUpdater("MainApp,1.0.002," & Server.Url & "MainApp.gz")
            Updater.下載更新()
            ' Install is started only after the check has reported the newer version.
            Updater.開始下載更新()
            Assert.Equal("更新完畢，重新啟動管理系統。", LastLine(Updater))
        End Using
        ' Both the public folder and the updater's own folder must hold the new bytes, and the
        ' temp folder must be empty afterwards.
        Assert.Equal(NewExe, File.ReadAllBytes(Path.Combine(PublicFolder, "MainApp.exe")))
        Assert.Equal(NewExe, File.ReadAllBytes(Path.Combine(UpdaterFolder, "MainApp.exe")))
        Assert.Empty(Directory.GetFiles(TempFolder))
    End Sub

    <Fact>
    Sub GiveUpEnablesTheButtonsAndCloseClosesTheForm()
        Using Updater = NewUpdater("MainApp,1.0.002,http://127.0.0.1/MainApp.gz")
            ' Show is needed because PerformClick does nothing on a button that cannot be
            ' selected, and a form that has not been shown cannot be selected.
            Updater.Show()
            Updater.下載更新()
            Updater.Button4.PerformClick()
            ' Giving up re-enables both Button1 and Button2.
            Assert.True(Updater.Button1.Enabled And Updater.Button2.Enabled)
            Assert.Equal("使用這放棄。", LastLine(Updater))
            Updater.Button1.PerformClick()
            ' Button1 closes the form, and a form shown with Show is disposed when it closes.
            Assert.True(Updater.IsDisposed)
        End Using
    End Sub

    <Fact>
    Sub TheWarrantyCheckStopsTheUpdateBeforeAnyDownload()
        ' 清單拒絕這家公司時視窗留著；取不到清單時，錯誤路徑關閉視窗。兩者都不下載。
        Using Blacklist As New FileServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "www"))
            ' Each tuple gives the list file to serve, whether the form should end up closed, and
            ' the start of the expected dialog message.
            For Each Refusal In {("BlackName.txt", False, "訊息: 抱歉，您已經過了保固期"), ("none.txt", True, "訊息: 更新遇到例外狀況")}
                旭麗更新服務員.My.MySettings.Default("BlackNameUrl") = Blacklist.Url & Refusal.Item1
                Using Updater = NewUpdater("MainApp,1.0.002,http://127.0.0.1/MainApp.gz")
                    Updater.Show()
                    Updater.Button2.PerformClick()
                    Assert.Equal(Refusal.Item2, Updater.IsDisposed)
                    ' An empty ListBox shows that no check or download step was logged.
                    Assert.Empty(Updater.ListBox1.Items)
                End Using
                Assert.Contains(Closer.Messages, Function(M) M.StartsWith(Refusal.Item3))
            Next
        End Using
    End Sub

    <Fact>
    Sub ShowProcessFindsARunningProgramAndCloseProcessEndsIt()
        ' The copy gives the process the name sleeper, which ShowProcess can look up.
        File.Copy("/bin/sleep", Path.Combine(Folder, "sleeper"))
        Using Sleeper = Process.Start(Path.Combine(Folder, "sleeper"), "30")
            ' 剛啟動的程序要等 exec 之後才有自己的名稱。
            WaitUntil(Function() ShowProcess("sleeper") <> 0)
            ' ShowProcess returns the id of the running process that has that name.
            Assert.Equal(Sleeper.Id, ShowProcess("sleeper"))
            CloseProcess(Sleeper.Id)
            Assert.True(Sleeper.HasExited)
            ' 程序在找到與關閉之間自己結束了：關閉不丟出例外。
            CloseProcess(Sleeper.Id)
        End Using
        ' Once the process is gone ShowProcess returns 0, and CloseProcess accepts 0 without
        ' throwing.
        Assert.Equal(0, ShowProcess("sleeper"))
        CloseProcess(0)
    End Sub

    ' 每 100 毫秒試一次，最多五秒。
    Private Shared Sub WaitUntil(Done As Func(Of Boolean))
        ' Fifty tries of 100 ms make up the five seconds; on timeout it returns quietly and leaves
        ' the caller's assertion to fail.
        For Wait = 1 To 50
            If Done() Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the dialog timer and the listener before the files are removed.
        Closer.Dispose()
        Server.Dispose()
        ' 等重新啟動的 MainApp 自己結束；Mono 列舉程序時剛好有程序結束會丟出 InvalidOperationException。
        WaitUntil(Function()
                      Try
                          Return ShowProcess("MainApp") = 0
                      Catch ex As InvalidOperationException
                          Return False
                      End Try
                  End Function)
        ' Deletes the whole per-test folder, then the MainApp.exe that was copied into the updater
        ' folder and possibly replaced by the install test.
        Directory.Delete(Folder, True)
        File.Delete(Path.Combine(UpdaterFolder, "MainApp.exe"))
    End Sub
End Class
