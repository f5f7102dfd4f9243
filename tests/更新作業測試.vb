''' <summary>
''' 啟動真正的更新服務員，以 xdotool 操作 (Return 按下有焦點的「檢查更新」，詢問時 Return 答「是」)，
''' 對替代的供應商網站 (stubs/VendorSite) 更新。每個測試有自己的程式、公共與暫存資料夾。
''' </summary>
Public Class 更新作業測試
    Implements IDisposable

    ''' <summary>
    ''' Every folder sits under 根, so Dispose's pkill -f ends every process whose command line
    ''' contains it: the updater, the site server and the sleep copies.
    ''' </summary>
    ReadOnly 根 As String = 新暫存資料夾()
    ReadOnly 程式資料夾 As String = 新資料夾(根, "app")
    ReadOnly 公共資料夾 As String = 新資料夾(根, "pub")
    ReadOnly 暫存資料夾 As String = 新資料夾(根, "tmp")
    ReadOnly 網站 As String = 新資料夾(根, "site")
    ReadOnly 埠 As Integer
    ReadOnly 網址 As String
    ReadOnly 請求 As New Concurrent.ConcurrentQueue(Of String)
    ReadOnly 更新檔內容() As Byte

    Sub New()
        ' Gives part.exe the DLLs and config it needs to run from its own folder, beside an
        ' installed Lab.exe that the update can replace.
        For Each 檔案 As String In Directory.GetFiles(輸出資料夾, "System.*.dll").Concat({"part.exe", "part.exe.config", "Lab.exe"})
            File.Copy(Path.Combine(輸出資料夾, 檔案), Path.Combine(程式資料夾, Path.GetFileName(檔案)))
        Next
        '新版的主程式：與已安裝的內容不同，仍可執行。
        更新檔內容 = File.ReadAllBytes(Path.Combine(程式資料夾, "Lab.exe")).Concat(Text.Encoding.UTF8.GetBytes("新版")).ToArray
        ' Port 0 lets the system choose a free port; the listener is stopped again so that the
        ' site server can bind that port.
        Dim 空埠 As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        空埠.Start()
        埠 = CType(空埠.LocalEndpoint, Net.IPEndPoint).Port
        空埠.Stop()
        網址 = "http://127.0.0.1:" & 埠 & "/"
        ' PlateBlackName.tmp names 過保固公司 for the out-of-warranty test; the three lists offer a
        ' newer version, the installed 1.2.003, and a newer version whose file the site lacks,
        ' which gets a 404.
        File.WriteAllText(Path.Combine(新資料夾(網站, "download", "Upinfo"), "PlateBlackName.tmp"), "過保固公司" & vbLf)
        File.WriteAllText(Path.Combine(網站, "list-new.txt"), "Lab,1.2.004," & 網址 & "update.gz" & vbLf)
        File.WriteAllText(Path.Combine(網站, "list-same.txt"), "Lab,1.2.003," & 網址 & "update.gz" & vbLf)
        File.WriteAllText(Path.Combine(網站, "list-missing.txt"), "Lab,1.2.004," & 網址 & "missing.gz" & vbLf)
        Using 壓縮 As New Compression.GZipStream(File.Create(Path.Combine(網站, "update.gz")), Compression.CompressionMode.Compress)
            壓縮.Write(更新檔內容, 0, 更新檔內容.Length)
        End Using
        Dim 伺服器 As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(輸出資料夾, "VendorSite.exe") & " " & 埠 & " " & 網站) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The site prints each request path, and each one is queued in 請求 so tests can check which
        ' files were fetched.
        AddHandler 伺服器.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then 請求.Enqueue(e.Data)
        伺服器.BeginOutputReadLine()
        Assert.True(等待(Function() 可以連線()))
    End Sub

    Private Function 可以連線() As Boolean
        Try
            Call New Net.Sockets.TcpClient("127.0.0.1", 埠).Close()
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Private Function 啟動(公共路徑 As String, 清單 As String, 公司 As String) As Process
        ' TMPDIR points the updater at this test's temp folder and http_proxy points it at the
        ' site, which answers proxied requests by their path as well.
        Return 啟動更新服務員(Path.Combine(程式資料夾, "part.exe"), 公共路徑 & "," & 網址 & 清單 & "," & 公司 & ",Lab", 暫存資料夾, 網址)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        執行("pkill", "-f " & 根)
    End Sub

    ''' <summary>
    ''' 1.10.000 must count as newer than 1.2.003, which holds only when the parts compare as
    ''' numbers and not as text.
    ''' </summary>
    <Theory, InlineData("1.2.004"), InlineData("1.10.000")>
    Sub 新版本下載到公共資料夾(版本 As String)
        File.WriteAllText(Path.Combine(網站, "list.txt"), "Lab," & 版本 & "," & 網址 & "update.gz" & vbLf)
        啟動(公共資料夾 & "/", "list.txt", "範例公司")
        等視窗後按("旭麗更新服務員", "Return")
        等視窗後按("Yes", "Return")
        Dim 新檔 As String = Path.Combine(公共資料夾, "Lab.exe")
        Assert.True(等待(Function() File.Exists(新檔) AndAlso File.ReadAllBytes(新檔).SequenceEqual(更新檔內容)))
        Threading.Thread.Sleep(4000) 'Timer1 的 3 秒已過
        Assert.True(有視窗("旭麗更新服務員", True), "更新完畢後視窗被隱藏")
    End Sub

    <Fact>
    Sub 下載失敗時顯示例外且視窗不隱藏()
        啟動(公共資料夾 & "/", "list-missing.txt", "範例公司")
        等視窗後按("旭麗更新服務員", "Return")
        等視窗後按("Yes", "Return")
        等視窗後按("OK", "Return")
        Threading.Thread.Sleep(4000) 'Timer1 的 3 秒已過
        Assert.True(有視窗("旭麗更新服務員", True), "例外之後視窗被隱藏")
        Assert.Empty(Directory.GetFiles(公共資料夾))
    End Sub

    <Fact>
    Sub 版本相同時不下載()
        啟動(公共資料夾 & "/", "list-same.txt", "範例公司")
        等視窗後按("旭麗更新服務員", "Return")
        ' Waiting for the list request first means the update.gz check below runs only after the
        ' version comparison has had its chance to start a download.
        Assert.True(等待(Function() 請求.Contains("/list-same.txt")))
        Threading.Thread.Sleep(3000)
        Assert.DoesNotContain("/update.gz", 請求)
        Assert.Empty(Directory.GetFiles(公共資料夾))
    End Sub

    <Fact>
    Sub 保固外公司收到訊息後結束且不下載()
        Dim 程序 As Process = 啟動(公共資料夾 & "/", "list-new.txt", "過保固公司")
        等視窗後按("旭麗更新服務員", "Return")
        等視窗後按("訊息", "Return")
        Assert.True(程序.WaitForExit(15000))
        ' The PlateBlackName file is fetched but the list never is, so the company check comes
        ' before the list is read.
        Assert.Contains("/download/Upinfo/PlateBlackName.tmp", 請求)
        Assert.DoesNotContain("/list-new.txt", 請求)
        Assert.Empty(Directory.GetFiles(公共資料夾))
    End Sub

    <Fact>
    Sub 更新程式所在資料夾時關閉並重新啟動主程式()
        Dim 主程式 As Process = 啟動原生程序(根, "Lab")
        ' The backslash separator relies on MONO_IOMAP=all, set by 啟動更新服務員, to reach the app
        ' folder under mono.
        Dim 程序 As Process = 啟動(程式資料夾 & "\", "list-new.txt", "範例公司")
        等視窗後按("旭麗更新服務員", "Return")
        等視窗後按("Yes", "Return")
        等視窗後按("訊息", "Return")
        Assert.True(程序.WaitForExit(30000), "更新服務員沒有結束")
        ' The sleep copy named Lab counts as the running main program, so the updater must have
        ' closed it.
        Assert.True(主程式.HasExited)
        Assert.Equal(更新檔內容, File.ReadAllBytes(Path.Combine(程式資料夾, "Lab.exe")))
        Assert.True(等待(Function() 有視窗("旭麗管理系統")), "主程式沒有重新啟動")
    End Sub

End Class
