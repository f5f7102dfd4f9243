Public Module Mod_Lab更新管理員

    ''' <summary>
    ''' 自訂的特殊路徑結構。
    ''' </summary>
    Public Structure EverySpecialDirectory
        Dim 路徑 As String
    End Structure

    ''' <summary>
    ''' 查詢本程式是否已經開啟。
    ''' </summary>
    ''' <returns>已有另一個同名的程序在執行中，傳回 True</returns>
    Public Function PrevInstance() As Boolean
        Return Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1
    End Function

    ''' <summary>
    ''' 以指定的標題顯示訊息。
    ''' </summary>
    ''' <param name="Prompt">訊息內容</param>
    ''' <param name="Title">訊息標題</param>
    Public Sub MsgBoxA(ByVal Prompt As String, ByVal Title As String)
        MsgBox(Prompt, MsgBoxStyle.OkOnly, Title)
    End Sub

End Module
