Imports System.IO
Imports System.Net

Public Class Frm_更新服務員
    ''' <summary>
    ''' Address of the version-info text file, taken from the second comma-separated command-line
    ''' field and downloaded by 下載更新.
    ''' </summary>
    Dim DownloadUrl As String
    Dim destinationFileName As String
    ''' <summary>
    ''' Both version strings are cleared at the start of each check and compared in 下載更新 to decide
    ''' whether a newer build exists.
    ''' </summary>
    Dim InstalledVersion As String = ""
    Dim ServerVersion As String = ""
    Dim NewFileDownloadPath As String = ""
    Dim DownLoadCompressFile As String
    ''' <summary>
    ''' First command-line field after CheckPath. It is the first of the two places the new
    ''' executable is copied to.
    ''' </summary>
    Dim PublicPath As String = ""
    ''' <summary>
    ''' Full path of the executable beside this updater whose file version is compared with the
    ''' server version.
    ''' </summary>
    Dim ExeFilePathName As String
    Private m_ZipUtility As ZipUtility
    Dim TempPath As String
    Dim AllSpecialDirectory(7) As EverySpecialDirectory
    Dim CompanyNameA As String
    Dim ProgramName As String
    Dim AppName As String = ""
    ''' <summary>
    ''' AppName is still empty when this initializer runs. Load rebuilds AppExeName once the fifth
    ''' argument has been parsed.
    ''' </summary>
    Dim AppExeName As String = AppName & ".exe"

    ''' <summary>
    ''' Reads the launch arguments and sets up the paths. Step1 records how far parsing got, and the
    ''' outer Catch shows it so a failure can be located.
    ''' </summary>
    Private Sub Frm_PWS更新服務員_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Step1 As Int16 = 0

        ' End stops the whole process, so a second copy never reaches the argument parsing.
        If PrevInstance() Then
            MsgBox("更新服務員已經在執行中。")
            End
        End If
        Step1 = 1
        m_ZipUtility = New ZipUtility()
        Label1.Text = " 更新服務員將協助您更新這個軟體系統。" & vbCrLf & vbCrLf &
            "僅保固內客戶可獲取免費更新。" & vbCrLf &
            "保固外客戶請勿更新，以免資料庫版本不同造成問題。"
        Step1 = 2
        Try
            ' The arguments are one comma-separated string such as "path,url,company,x,AppName".
            ' Fields 0, 1, 2 and 4 are read and field 3 is skipped.
            Dim CMD = Command()

            ' At least one comma is required here. Too few fields still fail later: with four
            ' fields, args(4) throws and the inner Catch reports the error.
            If InStr(CMD, ",") = 0 Then
                MsgBox("參數錯誤。")
                Me.Close()
                Me.Dispose()
                Exit Sub
            End If
            Step1 = 3
            Dim args() As String = Split(CMD, ",")
            Try
                Step1 = 4
                PublicPath = CheckPath(args(0).Trim)
                DownloadUrl = args(1).Trim
                CompanyNameA = args(2).Trim
                AppName = args(4).Trim
                AppExeName = AppName & ".exe"
                Step1 = 5
            Catch ex As Exception
                MsgBox("參數錯誤。")
                Me.Close()
                Exit Sub
            End Try
            Step1 = 6
            TempPath = My.Computer.FileSystem.SpecialDirectories.Temp
            ' Ensures a trailing backslash so file names can be appended directly to TempPath.
            If Microsoft.VisualBasic.Right(TempPath, 1) <> "\" Then
                TempPath = TempPath & "\"
            End If
            If PublicPath.Trim = "" Or DownloadUrl.Trim = "" Or CompanyNameA.Trim = "" Then
                MsgBoxA("參數錯誤。" & vbCrLf &
                   "請由主程式啟動更新管理員以確保版本一致性。", "訊息")
                Me.Close()
            End If
            ' Temporary copy of the version-info file. 解析記錄檔 deletes it after reading.
            destinationFileName = TempPath & "LabPrintinfo.txt"

            ' Replace collapses a doubled backslash when DirectoryPath already ends in one. For
            ' example, "C:\" & "\" becomes "C:\\", which is reduced back to "C:\".
            ExeFilePathName = Replace(My.Application.Info.DirectoryPath & "\", "\\", "\") & AppExeName

            Label3.Text = "版本 {" & My.Application.Info.Version.ToString & "}"
            Me.BringToFront()
        Catch ex As Exception
            MsgBoxA(ex.Message & vbCrLf & "Err: " & Step1, "訊息")
            Me.Close()
            Me.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Button2 starts a check. The blacklist lookup runs first. If that lookup fails,
    ''' CheckBlackName closes the form and falls through with the default False, so the IsDisposed
    ''' test is what stops the check from going on.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If CheckBlackName(CompanyNameA) OrElse IsDisposed Then Exit Sub
        下載更新()
    End Sub

    ''' <summary>
    ''' Runs the check on the UI thread: download the version file, parse it, read the installed
    ''' file version and compare the two. Only when the server is newer does it show Panel1, where
    ''' Button3 starts 開始下載更新 and Button4 cancels.
    ''' </summary>
    Sub 下載更新()
        Panel1.Visible = False
        Dim Message As String = ""
        With ListBox1.Items
            Try
                .Clear()
                ServerVersion = ""
                InstalledVersion = ""
                .Add("目前公用路徑: " & PublicPath)
                ' DoEvents lets the list repaint between steps, because every step blocks the UI
                ' thread.
                Application.DoEvents()
                ' 建立 WebClient的新實體。
                Dim myWebClient As New WebClient()
                .Add("請稍候，正在從網站上檢查更新版本。")
                .Add("這個動作將會連上網際網路")
                .Add("您若有安裝防火牆，防火牆必須放行。")
                .Add("")
                .Add("開始檢查更新")
                My.Application.DoEvents()
                ' This only tests whether any network is available, not whether DownloadUrl can be
                ' reached. A failed download is handled by the Catch below.
                If 測試本機網路(Message) = False Then
                    .Add("")
                    .Add("目前無法連線網際網路，當可以連線時再試一次")
                    ListBox1.SelectedIndex = .Count - 1
                    Exit Sub
                End If
                My.Application.DoEvents()
                Try
                    ' 傳送要求到遠端伺服器以下載版本資訊檔。
                    myWebClient.DownloadFile(DownloadUrl, destinationFileName)
                Catch ex As Exception
                    Button2.Enabled = True
                    Label1.Text = "更新並未完成。"
                    Me.Show()

                    MsgBox("例外狀況: " & vbCrLf & ex.Message & vbCrLf & "來源: " & DownloadUrl & vbCrLf & "目標: " & destinationFileName)
                    ListBox1.Items.Add("更新並未完成。")
                    ListBox1.Items.Add("例外狀況: " & vbCrLf & ex.Message)
                    ListBox1.SelectedIndex = ListBox1.Items.Count - 1
                    NotifyIcon1.Text = "ralvarel 更新服務員"
                    Button1.Enabled = True
                    Button2.Enabled = True
                    Exit Sub
                End Try
                解析記錄檔()
                DownLoadCompressFile = Path.GetFileNameWithoutExtension(NewFileDownloadPath)

                ' Returns "" when the file version cannot be read, which ends the check.
                InstalledVersion = 取得應用程式版本號碼(ExeFilePathName)

                If InstalledVersion = "" Then
                    Beep()
                    .Add("更新失敗，請連繫原廠。")
                    Exit Sub
                End If
                Dim NewVersion As Version = Nothing
                ' TryParse rejects an unparsable server string. Version compares the parts
                ' numerically, so the zero padding from 取得應用程式版本號碼 has no effect: "2.1.15" against
                ' "2.1.015" compares as equal, so no update is offered.
                If Version.TryParse(ServerVersion, NewVersion) AndAlso NewVersion > New Version(InstalledVersion) Then
                    .Add("搜尋到有新版本。")
                    Button2.Enabled = False
                    Panel1.Visible = True
                Else
                    Beep()
                    .Add("沒有新版本，您目前的版本已經是最新的了。")
                End If
                ListBox1.SelectedIndex = ListBox1.Items.Count - 1

            Catch ex As Exception
                Button2.Enabled = True
                Label1.Text = "更新並未完成。"
                Me.Show()

                MsgBox("例外狀況: " & vbCrLf & ex.Message)
                ListBox1.Items.Add("更新並未完成。")
                ListBox1.Items.Add("例外狀況: " & vbCrLf & ex.Message)

                ListBox1.SelectedIndex = ListBox1.Items.Count - 1
                NotifyIcon1.Text = "ralvarel 更新服務員"
                Button1.Enabled = True
                Button2.Enabled = True
                Exit Sub
            End Try
        End With


    End Sub

    ''' <summary>
    ''' Performs the update: download the package, decompress it to TempPath &amp; AppExeName, close
    ''' any running copy, and copy the file to PublicPath and then to the application folder. It
    ''' then deletes the temporary file, relaunches the program and closes this form.
    ''' </summary>
    Sub 開始下載更新()
        Dim Status As String = ""
        Try
            Panel1.Visible = False
            With ListBox1.Items
                Button2.Enabled = False
                Button1.Enabled = False
                If PublicPath.Trim = Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") Then
                    .Add("預設下載存放路徑與主程式執行檔路徑相同")
                End If
                .Add("正在開始下載更新" & vbCrLf & "下載的同時，您可以繼續您的工作。")
                ' The first Tick hides the form and disables the timer, so the download continues
                ' with the window hidden.
                Timer1.Enabled = True
                NotifyIcon1.Text = "更新服務員/下載更新中..."
                Application.DoEvents()

                ' Arguments: empty user name and password, a progress dialog shown, a 100 ms
                ' connection timeout and an existing file overwritten. If the user cancels the
                ' dialog, an exception is thrown and the outer Catch handles it.
                My.Computer.Network.DownloadFile(NewFileDownloadPath, TempPath & DownLoadCompressFile, "", "", True, 100, True, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)

                .Add("下載完成，正在解壓縮檔案，請稍候。")
                Me.Show()
                Cursor = Cursors.WaitCursor
                Application.DoEvents()
                ' Returns "" on success, otherwise an error message.
                Status = 解壓縮檔案(TempPath & DownLoadCompressFile, TempPath & AppExeName)

                ' 解壓縮檔案 already deletes the archive on success, so this removes it on the failure
                ' paths.
                If File.Exists(TempPath & DownLoadCompressFile) Then
                    File.Delete(TempPath & DownLoadCompressFile)
                End If

                Cursor = Cursors.Default

                If Status = "" Then
                    .Add("解壓完成。")
                    NotifyIcon1.Text = "旭麗更新服務員"
                    Me.Show()
                Else
                    Beep()
                    Beep()
                    .Add("更新檔解壓縮失敗" & vbCrLf & Status & vbCrLf & "請重新下載或是連繫原廠。")
                    NotifyIcon1.Text = "旭麗更新服務員"
                    Me.Show()
                End If

                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()

                Dim PID As Integer
                ' ShowProcess returns 0 when no matching process is found. Each pass warns the
                ' user and closes one process, and the loop repeats until none remain, so the
                ' executable is not in use when it is copied.
                Do
                    PID = ShowProcess(AppName)
                    If PID = 0 Then
                        Exit Do
                    End If
                    MsgBoxA("更新管理員偵測到有一個" & AppExeName & " 正在執行中，請先結束您的工作，" & vbCrLf & "按下確定鍵，由系統直接關閉並更新到新版本。", "訊息")
                    CloseProcess(PID)
                    Application.DoEvents()
                Loop

                .Add("正在複製檔案。" & AppName)
                ListBox1.SelectedIndex = .Count - 1
                .Add("複製到 " & PublicPath & AppExeName)
                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()

                ' A failed copy to the public folder is only reported. A failed copy to the
                ' application folder below ends the method without relaunching.
                Status = FileCopy(TempPath & AppExeName, CheckPath(PublicPath) & AppExeName)
                If Status <> "" Then
                    ListBox1.Items.Add("複製到公用目錄失敗。")
                    ListBox1.Items.Add(Status)
                    Button1.Enabled = True
                End If

                .Add("複製到 " & Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") & AppExeName)
                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()
                Status = FileCopy(TempPath & AppExeName, Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") & AppExeName)
                If Status <> "" Then
                    ListBox1.Items.Add("複製檔案到執行目錄失敗。")
                    ListBox1.Items.Add(Status)
                    Button1.Enabled = True
                    Exit Sub
                End If

                .Add("複製完成，請稍候。")
                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()

                .Add("正在刪除暫存檔...")
                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()
                If File.Exists(TempPath & AppExeName) Then
                    File.Delete(TempPath & AppExeName)
                End If

                .Add("更新完畢，重新啟動管理系統。")
                ListBox1.SelectedIndex = .Count - 1
                My.Application.DoEvents()

                ' Starts the new executable from the application folder, minimized with focus,
                ' then closes the updater.
                Shell(Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") & AppExeName, AppWinStyle.MinimizedFocus)

                NotifyIcon1.Text = "旭麗更新服務員"
                Me.Close()
            End With

        Catch ex As Exception
            Button2.Enabled = True
            Label1.Text = "更新並未完成。"
            Me.Show()

            MsgBox("例外狀況: " & vbCrLf & ex.Message)
            ListBox1.Items.Add("更新並未完成。")
            ListBox1.Items.Add("例外狀況: " & vbCrLf & ex.Message)
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            NotifyIcon1.Text = "ralvarel 更新服務員"
            Button1.Enabled = True
            Button2.Enabled = True
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Each line is expected as "name,version,url". Every line overwrites the three fields, so the
    ''' last line wins. A line with fewer than three fields throws inside the inner Try, which
    ''' reports it and closes the form.
    ''' </summary>
    Public Sub 解析記錄檔()
        Try
            Using sr As StreamReader = File.OpenText(destinationFileName)
                Dim s As String
                s = sr.ReadLine()
                While Not s Is Nothing
                    Dim args() As String = Split(s, ",")
                    Try
                        ProgramName = args(0).Trim
                        ServerVersion = args(1).Trim
                        NewFileDownloadPath = args(2).Trim
                    Catch ex As Exception
                        MsgBox("記錄檔內容錯誤。")
                        Me.Close()
                        Exit Sub
                    End Try
                    s = sr.ReadLine()
                End While
            End Using
            ' The version file is removed after reading, and a failed delete is ignored.
            If File.Exists(destinationFileName) Then
                Try
                    File.Delete(destinationFileName)
                Catch ex As Exception
                End Try
            End If
        Catch E As Exception
            ' 讓使用者知道發生錯誤。
            MessageBox.Show("檔案無法開啟或讀取。" &
                    Environment.NewLine & "請確認檔案名稱是否正確，以及您是否有讀取權限。" &
                    Environment.NewLine & Environment.NewLine &
                    "例外狀況：" & E.Message)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs once per download start, because the handler disables the timer after hiding the form.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Timer1.Enabled Then
            Me.Hide()
        End If
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Decompresses SourceFile to DestinationFile with ZipUtility and deletes the archive on
    ''' success. It returns "" on success or a message describing the failure, and empty paths are
    ''' rejected without any attempt.
    ''' </summary>
    Function 解壓縮檔案(SourceFile As String, DestinationFile As String) As String
        Dim Status As String = ""
        If SourceFile.Length > 0 AndAlso DestinationFile.Length > 0 Then
            Try
                ' Decompress
                m_ZipUtility.DecompressFile(SourceFile, DestinationFile)
                If File.Exists(SourceFile) Then
                    File.Delete(SourceFile)
                End If

            Catch ex As Exception
                Status = "解壓縮檔案過程中發生錯誤!" & Environment.NewLine & ex.Message
            End Try
        Else
            Status = "路徑為空，解壓縮失敗。"
        End If
        解壓縮檔案 = Status
    End Function

    ''' <summary>
    ''' Builds "major.minor.private" and leaves out the build part. The private part is zero-padded
    ''' to three digits: 3, 2, 7 gives "3.2.007"; 3, 2, 45 gives "3.2.045"; 3, 2, 123 stays
    ''' "3.2.123". Any exception shows a message and returns "".
    ''' </summary>
    Public Function 取得應用程式版本號碼(FileName As String) As String
        Dim version As String
        Try
            Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName)
            Dim Minor As String
            If info.FilePrivatePart < 10 Then
                Minor = "00" & info.FilePrivatePart
            Else
                If info.FilePrivatePart < 100 Then
                    Minor = "0" & info.FilePrivatePart
                Else
                    Minor = info.FilePrivatePart
                End If
            End If
            version = info.FileMajorPart & "." & info.FileMinorPart & "." & Minor

        Catch ex As Exception
            MsgBoxA("無法取得系統版本號碼，程式可能不存在。" & vbCrLf & "錯誤訊息: " & ex.Message, "訊息")

            version = ""
        End Try
        取得應用程式版本號碼 = version
    End Function

    ''' <summary>
    ''' Copies with overwrite and returns "" on success or the exception message, so callers test
    ''' for an empty string.
    ''' </summary>
    Function FileCopy(SourceFile As String, DestinationFile As String) As String
        Try
            File.Copy(SourceFile, DestinationFile, OverWrite:=True)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Downloads the list from the BlackNameUrl setting and returns True when any line occurs
    ''' within CompanyName, using a substring test rather than an equality test. On an exception it
    ''' deletes the list, shows a message and closes the form.
    ''' </summary>
    Function CheckBlackName(CompanyName As String) As Boolean
        Dim wc As New WebClient
        Dim NameArray As String()

        Try
            wc.DownloadFile(My.Settings.BlackNameUrl, TempPath & "BlackName.txt")
            wc = Nothing
            NameArray = File.ReadAllLines(TempPath & "BlackName.txt", System.Text.Encoding.UTF8)
            For Each lineofText In NameArray
                If InStr(CompanyName, lineofText) <> 0 Then
                    MsgBoxA("抱歉，您已經過了保固期，無法獲得免費更新。" & vbCrLf & vbCrLf &
                    "目前，您可以以一個優惠的價格購買昇級版本，並同時享有壹年的維護保固與免費更新服務。" & vbCrLf & vbCrLf &
                    "旭麗國際有限公司" & vbCrLf & "http://vendor.example", "訊息")
                    File.Delete(TempPath & "LabBlackName.tmp")
                    Return True
                End If
            Next
            If File.Exists(TempPath & "BlackName.txt") Then
                File.Delete(TempPath & "BlackName.txt")
            End If
            Return False

        Catch ex As Exception

            If File.Exists(TempPath & "BlackName.txt") Then
                File.Delete(TempPath & "BlackName.txt")
            End If

            MsgBoxA("更新遇到例外狀況，請連繫原廠。" & vbCrLf & ex.Message, "訊息")
            Me.Close()

        End Try
    End Function

    ''' <summary>
    ''' Returns My.Computer.Network.IsAvailable. When an exception occurs, its text is placed in
    ''' Message.
    ''' </summary>
    Function 測試本機網路(ByRef Message As String) As Boolean
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
            Message = ""
            Application.DoEvents()
            If My.Computer.Network.IsAvailable Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Message = ex.Message
        End Try
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Function

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        開始下載更新()
    End Sub

    ''' <summary>
    ''' Cancels the offered update: logs the choice, re-enables both buttons and hides Panel1 so
    ''' another check can be started.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Label1.Text = "使用者放棄。"
        ListBox1.Items.Add("使用這放棄。")
        NotifyIcon1.Text = "旭麗更新服務員"

        Button2.Enabled = True
        Button1.Enabled = True
        Panel1.Visible = False
    End Sub
End Class
