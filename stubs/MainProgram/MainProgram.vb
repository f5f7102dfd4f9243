' 替代品(stand-in)：旭麗管理系統的主程式。只開啟一個空白視窗，並帶有檔案版本 (見 MainProgram.vbproj)。
Module MainProgram

    Sub Main()
        System.Windows.Forms.Application.Run(New System.Windows.Forms.Form With {.Text = "旭麗管理系統"})
    End Sub

End Module
