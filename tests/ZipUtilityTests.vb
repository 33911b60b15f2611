Imports System.IO
Imports Xunit

Public Class ZipUtilityTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random temp folder, which Dispose removes with its contents.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Zip As New 旭麗更新服務員.ZipUtility

    <Fact>
    Sub CompressThenDecompressGivesTheBytesBack()
        Dim Bytes = Text.Encoding.UTF8.GetBytes("MainApp,1.0.002,http://127.0.0.1/MainApp.gz")
        File.WriteAllBytes(Path.Combine(Folder, "a.txt"), Bytes)
        ' Round trip: the text is compressed to a.gz and then decompressed to b.txt, which must
        ' match it byte for byte.
        Zip.CompressFile(Path.Combine(Folder, "a.txt"), Path.Combine(Folder, "a.gz"))
        Zip.DecompressFile(Path.Combine(Folder, "a.gz"), Path.Combine(Folder, "b.txt"))
        Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Folder, "b.txt")))
        ' 解壓縮只需要讀取：另一個只允許讀取的讀者開著壓縮檔時也能解開。
        Using Reader As New FileStream(Path.Combine(Folder, "a.gz"), FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Reader already holds a.gz with FileShare.Read, so this call succeeds only if
            ' DecompressFile opens the source for reading alone.
            Zip.DecompressFile(Path.Combine(Folder, "a.gz"), Path.Combine(Folder, "c.txt"))
        End Using
        Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(Folder, "c.txt")))
    End Sub

    <Fact>
    Sub BadSourcesThrowAndWriteNoDestination()
        ' A missing source makes both methods throw FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() Zip.CompressFile(Path.Combine(Folder, "none.txt"), Path.Combine(Folder, "none.gz")))
        Assert.Throws(Of FileNotFoundException)(Sub() Zip.DecompressFile(Path.Combine(Folder, "none.gz"), Path.Combine(Folder, "none.txt")))
        File.WriteAllText(Path.Combine(Folder, "bad.gz"), "this is not gzip data")
        ' Input that is not gzip must throw, but the exception type is left open.
        Assert.ThrowsAny(Of Exception)(Sub() Zip.DecompressFile(Path.Combine(Folder, "bad.gz"), Path.Combine(Folder, "bad.txt")))
        ' Only bad.gz may remain, so the failing calls must not have created none.gz, none.txt or
        ' bad.txt.
        Assert.Equal({"bad.gz"}, Directory.GetFiles(Folder).Select(Function(F) Path.GetFileName(F)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive delete removes the folder with everything the test wrote.
        Directory.Delete(Folder, True)
    End Sub
End Class
