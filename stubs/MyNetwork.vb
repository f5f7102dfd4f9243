' 替代品(stand-in)：這台機器的 Visual Basic 執行階段在 showUI:=True 時無法建立下載進度對話方塊
' (MyProgressDialog 擲回 NullReferenceException)。這裡只替代 My.Computer.Network 的這一個 DownloadFile：
' 在另一個執行緒以 showUI:=False 真正下載，同時讓視窗保持回應，如同原本的進度對話方塊。
Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly m_Network As New MyNetwork

        Public Shadows ReadOnly Property Network As MyNetwork
            Get
                Return m_Network
            End Get
        End Property
    End Class

    Friend Class MyNetwork
        Inherits Microsoft.VisualBasic.Devices.Network

        ''' <summary>
        ''' Ignores onUserCancel and never shows a dialog, unlike the Visual Basic runtime, whose
        ''' showUI:=True dialog lets the user cancel.
        ''' </summary>
        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean, ByVal onUserCancel As FileIO.UICancelOption)
            Dim 錯誤 As Exception = Nothing
            Dim 下載 As New Threading.Thread(
                Sub()
                    Try
                        MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
                    Catch ex As Exception
                        錯誤 = ex
                    End Try
                End Sub)
            下載.Start()
            Do While 下載.IsAlive
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            If 錯誤 IsNot Nothing Then Throw 錯誤
        End Sub
    End Class

End Namespace
