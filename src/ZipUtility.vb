''' <summary>
''' 壓縮解壓縮用的，更新檔為單一檔案的 GZip 壓縮檔。
''' </summary>
Public Class ZipUtility

    ''' <summary>
    ''' 將 GZip 壓縮檔解壓縮為一個檔案，不是 GZip 格式時擲回例外。
    ''' </summary>
    ''' <param name="SourceFile">壓縮檔全路徑名稱</param>
    ''' <param name="DestinationFile">解壓縮後檔案的全路徑名稱</param>
    Public Sub DecompressFile(ByVal SourceFile As String, ByVal DestinationFile As String)
        Using 壓縮檔 As New IO.Compression.GZipStream(IO.File.OpenRead(SourceFile), IO.Compression.CompressionMode.Decompress), 內容 As New IO.MemoryStream
            壓縮檔.CopyTo(內容)
            IO.File.WriteAllBytes(DestinationFile, 內容.ToArray)
        End Using
    End Sub

End Class
