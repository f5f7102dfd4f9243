''' <summary>
''' Starts part.exe with a four-part comma list, which must show the window, and with a single part,
''' which must show a message box and then exit; PrevInstance is tested by starting a copy of sleep
''' under this test process's name.
''' </summary>
Public Class 啟動測試

    ReadOnly 程式 As String = Path.Combine(輸出資料夾, "part.exe")

    <Fact>
    Sub 參數正確時開啟視窗()
        Using 程序 As Process = 啟動更新服務員(程式, "公共資料夾,網址,公司,Lab")
            Try
                Assert.True(等待(Function() 有視窗("旭麗更新服務員", True)))
            Finally
                程序.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub 參數沒有逗號時拒絕並結束()
        Using 程序 As Process = 啟動更新服務員(程式, "公共資料夾")
            等視窗後按("OK", "Return")
            Assert.True(程序.WaitForExit(15000))
        End Using
    End Sub

    <Fact>
    Sub PrevInstance只在同名程序執行中為真()
        Assert.False(Mod_Lab更新管理員.PrevInstance())
        Dim 同名 As Process = 啟動原生程序(新暫存資料夾(), Process.GetCurrentProcess.ProcessName)
        Try
            Assert.True(Mod_Lab更新管理員.PrevInstance())
        Finally
            同名.Kill()
        End Try
    End Sub

End Class
