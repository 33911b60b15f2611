Imports System.IO
Imports System.Net

' 測試用：在 127.0.0.1 的空閒連接埠上提供一個資料夾裡的檔案，找不到的檔案回 404。
Friend Class FileServer
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Folder As String
    Friend ReadOnly Url As String

    Sub New(Folder As String)
        Me.Folder = Folder
        ' Binding port 0 lets the OS pick a free port; the probe is stopped at once so
        ' HttpListener can claim that port for its prefix.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Url = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
        Probe.Stop()
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(Result As IAsyncResult)
        Dim Context As HttpListenerContext
        Try
            ' EndGetContext throws once Dispose closes the listener; returning here ends the
            ' accept loop.
            Context = Listener.EndGetContext(Result)
        Catch ex As Exception
            Exit Sub
        End Try
        ' Re-arming before serving lets the next request be accepted while this one is still being
        ' written.
        Listener.BeginGetContext(AddressOf Serve, Nothing)
        ' Maps /info.txt to Folder\info.txt; the leading slash is trimmed so Path.Combine does not
        ' treat the second part as rooted.
        Dim FilePath = Path.Combine(Folder, Context.Request.Url.AbsolutePath.TrimStart("/"c))
        If File.Exists(FilePath) Then
            Dim Bytes = File.ReadAllBytes(FilePath)
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Else
            Context.Response.StatusCode = 404
        End If
        ' Closing the response sends it, including a 404 that has no body.
        Context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
