' 替代品(stand-in)：供應商的網站。以 System.Net.HttpListener 提供本機一個資料夾裡的檔案，
' 找不到的檔案回答 404。經由 http_proxy 轉來的請求帶著完整網址，同樣依其路徑從這個資料夾回答。
' 每個請求的路徑寫到標準輸出。用法：VendorSite.exe 連接埠 資料夾
Module VendorSite

    Sub Main(ByVal args() As String)
        Dim 資料夾 As String = IO.Path.GetFullPath(args(1))
        Dim 伺服器 As New Net.HttpListener
        伺服器.Prefixes.Add("http://*:" & args(0) & "/")
        伺服器.Start()
        Do
            Dim 請求 As Net.HttpListenerContext = 伺服器.GetContext()
            Dim 路徑 As String = Uri.UnescapeDataString(請求.Request.Url.AbsolutePath)
            ' Trimming the leading slash stops Path.Combine from treating the path as rooted and
            ' discarding the folder.
            Dim 檔案 As String = IO.Path.Combine(資料夾, 路徑.TrimStart("/"c))
            Console.WriteLine(路徑)
            If IO.File.Exists(檔案) Then
                Dim 內容() As Byte = IO.File.ReadAllBytes(檔案)
                請求.Response.ContentLength64 = 內容.Length
                請求.Response.OutputStream.Write(內容, 0, 內容.Length)
            Else
                請求.Response.StatusCode = 404
            End If
            請求.Response.Close()
        Loop
    End Sub

End Module
