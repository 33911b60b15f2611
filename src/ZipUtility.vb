' Compresses one file into a GZip file and expands a GZip file back, holding each file's full
' contents in memory. Compression reads the entire source into a byte array and then writes it
' through a GZipStream. Decompression copies the GZip output into a MemoryStream first and only
' then writes that to the destination. Both methods throw FileNotFoundException when the source is
' missing, and show a message box only for ApplicationException.
Imports Microsoft.VisualBasic
Imports System.IO.Compression

Imports System
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.IO

Public Class ZipUtility

#Region "class Members"

#End Region

#Region "Class Constructor"

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' 使用GZipStream壓縮檔案
    ''' </summary>
    ''' <param name="sourceFile">原檔案實體路徑(如：C:\ABC.txt)</param>
    ''' <param name="destinationFile">壓縮後檔案實體路徑(如：C:\ABC.txt.gz)</param>
    ''' <remarks></remarks>
    Public Sub CompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        If Not System.IO.File.Exists(sourceFile) Then
            Throw New System.IO.FileNotFoundException()
        End If

        Dim buffer As Byte()

        Try
            Dim sourceStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using sourceStream
                ' The buffer is sized to the file length, so an empty file gives ReDim buffer(-1),
                ' a zero-length array. The loop then reads 0 bytes and an empty GZip stream is
                ' written.
                ReDim buffer(CInt(sourceStream.Length - 1))

                ' Read may return fewer bytes than asked, so read until the buffer is full or the file ends.
                Dim checkCounter As Integer = 0
                Dim readCount As Integer
                Do
                    readCount = sourceStream.Read(buffer, checkCounter, buffer.Length - checkCounter)
                    checkCounter += readCount
                Loop While readCount > 0 AndAlso checkCounter < buffer.Length

                Dim destinationStream As New FileStream(destinationFile, FileMode.Create, FileAccess.Write)

                Using destinationStream
                    ' Passing True for leaveOpen keeps destinationStream open after the GZipStream
                    ' is disposed, so the outer Using closes it. Disposing output first writes the
                    ' end of the GZip stream.
                    Dim output As New GZipStream(destinationStream, CompressionMode.Compress, True)
                    Using output
                        ' Only checkCounter bytes are written, which is fewer than the buffer
                        ' length if the file ended early.
                        output.Write(buffer, 0, checkCounter)
                    End Using
                End Using
            End Using
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, " 壓縮檔案過程中發生錯誤!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 使用GZipStream解壓縮檔案
    ''' </summary>
    ''' <param name="sourceFile">原壓縮檔案實體路徑(如：C:\ABC.txt.gz)</param>
    ''' <param name="destinationFile">解壓縮後的檔案實體路徑(如：C:\ABC.txt)</param>
    ''' <remarks></remarks>
    Public Sub DecompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        If Not System.IO.File.Exists(sourceFile) Then
            Throw New System.IO.FileNotFoundException()
        End If

        Try
            Dim sourceStream As New System.IO.FileStream(sourceFile, IO.FileMode.Open, IO.FileAccess.Read)
            Using sourceStream
                Dim output As New GZipStream(sourceStream, CompressionMode.Decompress, True)

                Using output
                    Dim decompressedStream As New System.IO.MemoryStream()
                    Using decompressedStream
                        ' The whole archive is expanded into memory before the destination file is
                        ' created, so a failure here leaves the destination untouched.
                        output.CopyTo(decompressedStream)

                        Dim destinationStream As New System.IO.FileStream(destinationFile, IO.FileMode.Create)
                        Using destinationStream
                            ' WriteTo writes the entire MemoryStream contents, whatever its
                            ' current Position.
                            decompressedStream.WriteTo(destinationStream)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, " 解壓縮檔案過程中發生錯誤!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Private/Protected Methods"

#End Region

End Class
