''' <summary>
''' Checks four things: ZipUtility's GZip round trip, ZipUtility's failure on plain text, the
''' version string the updater form reads from the built Lab.exe, and finding and ending a process
''' by name; xUnit creates a new instance for each test, so each test gets its own temp folder.
''' </summary>
Public Class 元件測試

    ReadOnly 資料夾 As String = 新暫存資料夾()

    <Fact>
    Sub ZipUtility解壓縮GZip為相同內容()
        Dim 內容() As Byte = File.ReadAllBytes(Path.Combine(輸出資料夾, "Lab.exe"))
        Using 壓縮 As New Compression.GZipStream(File.Create(Path.Combine(資料夾, "update.gz")), Compression.CompressionMode.Compress)
            壓縮.Write(內容, 0, 內容.Length)
        End Using
        Call New ZipUtility().DecompressFile(Path.Combine(資料夾, "update.gz"), Path.Combine(資料夾, "Lab.exe"))
        Assert.Equal(內容, File.ReadAllBytes(Path.Combine(資料夾, "Lab.exe")))
    End Sub

    <Fact>
    Sub ZipUtility遇到非GZip檔擲回例外且不留下檔案()
        File.WriteAllText(Path.Combine(資料夾, "update.gz"), "不是壓縮檔")
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZipUtility().DecompressFile(Path.Combine(資料夾, "update.gz"), Path.Combine(資料夾, "Lab.exe")))
        Assert.False(File.Exists(Path.Combine(資料夾, "Lab.exe")))
    End Sub

    <Fact>
    Sub 版本號碼的第三段補成三位數()
        Using 表單 As New Frm_Lab更新服務員
            Assert.Equal("1.2.003", 表單.取得應用程式版本號碼(Path.Combine(輸出資料夾, "Lab.exe")))
        End Using
    End Sub

    <Fact>
    Sub ShowProcess找到程序而CloseProcess結束它()
        Dim 程序 As Process = 啟動原生程序(資料夾, "LabMain")
        Dim 識別碼 As Integer = Mod關閉執行中程式.ShowProcess("LabMain")
        Assert.Equal(程序.Id, 識別碼)
        Mod關閉執行中程式.CloseProcess(識別碼)
        ' HasExited is already true here because CloseProcess waits for the exit before returning.
        Assert.True(程序.HasExited)
        Assert.Equal(0, Mod關閉執行中程式.ShowProcess("LabMain"))
    End Sub

End Class
