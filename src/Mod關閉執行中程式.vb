''' <summary>
''' Looks up a running process by name and ends it: ShowProcess gives the Id of the first match or
''' 0, and CloseProcess asks that process's main window to close before resorting to Kill.
''' </summary>
Public Module Mod關閉執行中程式

    ''' <summary>
    ''' 傳入程式名稱，傳回執行中該程式的程序識別碼。若否，傳回 0
    ''' </summary>
    ''' <param name="ProcessName">程式名稱(不含 .exe)</param>
    Public Function ShowProcess(ByVal ProcessName As String) As Integer
        Dim 程序() As Process = Process.GetProcessesByName(ProcessName)
        If 程序.Length = 0 Then Return 0
        Return 程序(0).Id
    End Function

    ''' <summary>
    ''' 關閉指定的程序：先關閉其主視窗，無法關閉時直接結束，並等到程序結束才返回。
    ''' </summary>
    ''' <param name="ProcessId">程序識別碼</param>
    Public Sub CloseProcess(ByVal ProcessId As Integer)
        Try
            Using 程序 As Process = Process.GetProcessById(ProcessId)
                ' When there is no main window to close, or it does not exit within 5 seconds, the
                ' process is killed.
                If Not (程序.CloseMainWindow() AndAlso 程序.WaitForExit(5000)) Then
                    程序.Kill()
                    程序.WaitForExit()
                End If
            End Using
        Catch ex As ArgumentException
            '程序已經結束。
        Catch ex As InvalidOperationException
            '程序已經結束。
        End Try
    End Sub

End Module
