<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 測試共用：啟動更新服務員、以系統的 sleep 當作執行中的原生程序、以 xdotool 操作視窗。
''' </summary>
Module 測試工具

    ''' <summary>
    ''' Tests read built files such as Lab.exe, part.exe and VendorSite.exe from here, the folder
    ''' the test assembly was loaded from.
    ''' </summary>
    Public ReadOnly 輸出資料夾 As String = AppDomain.CurrentDomain.BaseDirectory

    Function 新資料夾(ParamArray 路徑() As String) As String
        Dim 資料夾 As String = Path.Combine(路徑)
        Directory.CreateDirectory(資料夾)
        Return 資料夾
    End Function

    Function 新暫存資料夾() As String
        Return 新資料夾(Path.GetTempPath(), "更新測試" & Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>系統的 sleep 複製成指定的名稱後啟動，代表一個執行中的同名程序。</summary>
    Function 啟動原生程序(資料夾 As String, 名稱 As String) As Process
        Dim 檔案 As String = Path.Combine(資料夾, 名稱)
        ' File.Copy throws if the target already exists, so each name can be started only once per
        ' folder.
        File.Copy("/bin/sleep", 檔案)
        ' The 600-second sleep keeps the process alive for the length of any test; tests end it
        ' with Kill, CloseProcess or pkill.
        Return Process.Start(New ProcessStartInfo(檔案, "600") With {.UseShellExecute = False})
    End Function

    Function 啟動更新服務員(程式 As String, 參數 As String, Optional 暫存 As String = Nothing, Optional 代理 As String = Nothing) As Process
        ' The quotes keep the path and the comma list each a single argument to mono and part.exe.
        Dim 設定 As New ProcessStartInfo("mono", """" & 程式 & """ """ & 參數 & """") With {.UseShellExecute = False}
        設定.EnvironmentVariables("MONO_IOMAP") = "all"
        If 暫存 IsNot Nothing Then 設定.EnvironmentVariables("TMPDIR") = 暫存
        If 代理 IsNot Nothing Then 設定.EnvironmentVariables("http_proxy") = 代理
        Return Process.Start(設定)
    End Function

    Function 執行(檔案 As String, 參數 As String) As Integer
        Using 程序 As Process = Process.Start(New ProcessStartInfo(檔案, 參數) With {.UseShellExecute = False})
            程序.WaitForExit()
            Return 程序.ExitCode
        End Using
    End Function

    Function 等待(條件 As Func(Of Boolean), Optional 秒 As Integer = 30) As Boolean
        Dim 期限 As Date = Date.Now.AddSeconds(秒)
        ' Polls every 200 ms and returns False once the deadline (30 s by default) passes with the
        ' condition still false, so callers wrap it in Assert.True.
        Do Until 條件()
            If Date.Now > 期限 Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>xdotool 的 --name 比對不了中文，所以列出所有視窗名稱來比對。</summary>
    Function 有視窗(名稱 As String, Optional 只看顯示的 As Boolean = False) As Boolean
        ' The pattern . matches any non-empty window name, and getwindowname %@ prints every
        ' match's name on its own line, so names are compared whole.
        Dim 設定 As New ProcessStartInfo("xdotool", "search " & If(只看顯示的, "--onlyvisible ", "") & "--name . getwindowname %@") With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using 程序 As Process = Process.Start(設定)
            Return 程序.StandardOutput.ReadToEnd.Split(ChrW(10)).Contains(名稱)
        End Using
    End Function

    ''' <summary>等到視窗出現後按鍵，按鍵送到取得焦點的視窗。</summary>
    Sub 等視窗後按(名稱 As String, 按鍵 As String)
        Assert.True(等待(Function() 有視窗(名稱)), "沒有出現視窗 " & 名稱)
        ' The 0.7 s pause gives a newly shown window time to take focus before the key is sent.
        Threading.Thread.Sleep(700)
        執行("xdotool", "key " & 按鍵)
    End Sub

End Module
