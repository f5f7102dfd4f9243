Imports System.IO
Imports Microsoft.VisualBasic.FileIO
''' <summary>
''' Form that receives its settings on the command line and updates another program's executable. It
''' checks a remote version list and the customer blacklist, downloads and unzips the newer
''' executable into the temp folder, and copies it to the public folder. All state is kept in the
''' fields below and is shared by the methods, which run in the order set by 下載更新.
''' </summary>
Public Class Frm_Lab更新服務員
    Dim DownloadUrl As String
    Dim destinationFileName As String
    ''' <summary>
    ''' Both version strings are cleared at the start of every check and later compared as
    ''' System.Version values, so each must hold dot-separated numbers.
    ''' </summary>
    Dim InstalledVersion As String = ""
    Dim LatestVersion As String = ""
    ''' <summary>
    ''' Filled by 解析記錄檔 from the third field of the version list; it is the URL of the compressed
    ''' update.
    ''' </summary>
    Dim NewFileDownloadPath As String = ""
    ''' <summary>
    ''' Only the file name of the download URL, without its extension; for example ".../App.zip"
    ''' gives "App". The archive is saved in TempPath under that name.
    ''' </summary>
    Dim DownLoadCompressFile As String
    ''' <summary>
    ''' First command-line field. It is joined directly with AppExeName and compared with the
    ''' program folder plus "\", so it has to end with a backslash.
    ''' </summary>
    Dim PublicPath As String = ""
    Dim ExeFilePathName As String
    Dim m_ZipUtility As ZipUtility '壓縮解壓縮用的
    Dim Enterkey As String = vbCrLf
    ''' <summary>
    ''' Always ends with "\" after Load, so file names can be appended directly.
    ''' </summary>
    Dim TempPath As String
    Dim AllSpecialDirectory(7) As EverySpecialDirectory '自訂的特殊路徑結構
    Dim CompanyNameA As String
    Dim ProgramName As String
    Dim AppExeName As String
    Dim AppName As String

    Private Sub Frm_PWS更新服務員_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim InputString As String
        Dim Parameter() As String
        '查詢本程式是否已經開啟，若已啟動則直接離開。
        If (Mod_Lab更新管理員.PrevInstance()) Then
            MsgBox("旭麗更新服務員已經在執行中。")
            End
        End If
        m_ZipUtility = New ZipUtility
        Label1.Text = "更新服務員將協助您更新旭麗管理系統。" & Enterkey & Enterkey & "僅保固內客戶可獲取免費更新。" & Enterkey & "保固外客戶請勿更新，以免資料庫版本不同造成問題。"
        Try
            InputString = Command() '取得參數，公共資料夾路徑。
            ' A string without any comma is rejected before Split, because it cannot hold the four
            ' fields.
            If InStr(InputString, ",") = 0 Then MsgBox("參數錯誤。") : Me.Close() : Me.Dispose() : Exit Sub
            Parameter = Split(InputString, ",")
            Try
                PublicPath = Parameter(0).Trim
                DownloadUrl = Parameter(1).Trim
                CompanyNameA = Parameter(2).Trim
                AppExeName = Parameter(3).Trim & ".exe"
                AppName = Parameter(3).Trim
            Catch ex As Exception
                MsgBox("參數錯誤。")
                Me.Close()
                Exit Sub
            End Try
            TempPath = My.Computer.FileSystem.SpecialDirectories.Temp '取得臨時資料夾路徑
            If Strings.Right(TempPath, 1) <> "\" Then TempPath &= "\" '保持路徑結構
            '若值為空，則參數錯誤，離開此程式。
            If PublicPath.Trim = "" Or DownloadUrl.Trim = "" Or CompanyNameA.Trim = "" Then
                MsgBoxA("參數錯誤。" & Enterkey & "請由主程式啟動更新管理員以確保版本一致性。", "訊息")
                Me.Close()
            End If
            destinationFileName = TempPath & "QuickFind.txt"
            ' Replace collapses the double backslash that appears when DirectoryPath already ends
            ' in one, such as a drive root. The installed version is read from this file.
            ExeFilePathName = Replace(My.Application.Info.DirectoryPath & "\", "\\", "\") & AppExeName
        Catch ex As Exception
            MsgBoxA(ex.Message, "訊息")
            Me.Close() : Me.Dispose()
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        下載更新()
    End Sub


    ''' <summary>
    ''' 下載更新。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub 下載更新()
        ' Runs the whole update: network check, blacklist check, version-list download, and
        ' version comparison. After the user confirms, it downloads, unzips and copies the new
        ' executable. If PublicPath is the updater's own folder, running copies are closed, the
        ' file is replaced and the program is restarted. Otherwise the file is only placed in the
        ' public folder.
        Dim R_ErrorMessage As String = ""
        Dim lbI As ListBox.ObjectCollection = ListBox1.Items
        Try
            lbI.Clear()
            LatestVersion = ""
            InstalledVersion = ""
            Application.DoEvents()
            Dim client As New System.Net.WebClient()
            lbI.Add("請稍候，正在從網站上檢查更新版本。")
            lbI.Add("這個動作將會連上網際網路")
            lbI.Add("您若有安裝防火牆，防火牆必須放行。")

            lbI.Add("")
            lbI.Add("開始檢查更新")
            My.Application.DoEvents()
            ' This only asks Windows whether any network is up; no server is contacted here.
            If 測試本機網路(R_ErrorMessage) = False Then
                lbI.Add("")
                lbI.Add("目前無法連線網際網路，當可以連線時再試一次")
                ListBox1.SelectedIndex = lbI.Count - 1
                Exit Sub
            End If
            ' A blacklisted company closes the updater. Download errors for the blacklist are
            ' reported inside CheckBlackName itself.
            If (CheckBlackName(CompanyNameA)) Then Me.Close() : Me.Dispose() : Exit Sub
            My.Application.DoEvents()
            ' The version list goes to QuickFind.txt in the temp folder. 解析記錄檔 reads it into the
            ' fields and then deletes it.
            client.DownloadFile(DownloadUrl, destinationFileName)
            解析記錄檔()
            DownLoadCompressFile = System.IO.Path.GetFileNameWithoutExtension(NewFileDownloadPath)
            InstalledVersion = 取得應用程式版本號碼(ExeFilePathName)
            If InstalledVersion = "" Or LatestVersion = "" Then
                Beep()
                lbI.Add("更新失敗，請連繫原廠。")
                Exit Sub
            End If
            ' Version compares each part numerically, so "1.2.010" is greater than "1.2.009" (10 >
            ' 9), and the zero padding has no effect. A string that Version cannot parse throws
            ' and ends in the Catch below.
            If New Version(LatestVersion) > New Version(InstalledVersion) Then
                lbI.Add("搜尋到有新版本。")
                If MsgBox("有新版本是否下載? ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Button2.Enabled = False
                    If PublicPath.Trim = Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") Then
                        lbI.Add("預設下載存放路徑與主程式執行檔路徑相同")
                    End If
                    lbI.Add("正在開始下載更新" & Enterkey & "下載的同時，您可以繼續您的工作。")
                    ' Timer1 hides the form when it ticks. The download call blocks with its own
                    ' progress dialog, using a 100 ms connection timeout and overwrite on. A user
                    ' cancel raises an exception that reaches the Catch below.
                    Timer1.Enabled = True
                    NotifyIcon1.Text = "Lab更新服務員/下載更新中..."
                    Application.DoEvents()
                    My.Computer.Network.DownloadFile(NewFileDownloadPath, TempPath & DownLoadCompressFile, "", "", True, 100, True, UICancelOption.ThrowException)
                    Timer1.Enabled = False

                    lbI.Add("下載完成，正在解壓縮檔案，請稍候。")
                    Me.Show()
                    Me.Cursor = Cursors.WaitCursor
                    Application.DoEvents()
                    ' The archive is unpacked straight into the final executable name in the temp
                    ' folder. 解壓縮檔案 already deletes the archive, so the next line only removes a
                    ' leftover.
                    Dim UnzipError As String = 解壓縮檔案(TempPath & DownLoadCompressFile, TempPath & AppExeName)
                    If System.IO.File.Exists(TempPath & DownLoadCompressFile) Then System.IO.File.Delete(TempPath & DownLoadCompressFile) '刪除暫存檔
                    Me.Cursor = Cursors.Default
                    ' Both branches only report the result; execution continues to the copy step
                    ' either way.
                    If UnzipError = "" Then
                        lbI.Add("解壓完成。")
                        NotifyIcon1.Text = "旭麗更新服務員"
                        Me.Show()
                    Else
                        Beep() : Beep()
                        lbI.Add("更新檔解壓縮失敗" & Enterkey & UnzipError & Enterkey & "請重新下載或是連繫原廠。")
                        NotifyIcon1.Text = "旭麗更新服務員"
                        Me.Show()
                    End If
                    ListBox1.SelectedIndex = lbI.Count - 1
                    My.Application.DoEvents()
                    '存入公用資料夾
                    If PublicPath.Trim = Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\") Then
                        Dim ProcessId As Integer
                        Do
                            ProcessId = Mod關閉執行中程式.ShowProcess(AppName)
                            If ProcessId = 0 Then
                                Exit Do
                            Else
                                MsgBoxA("更新管理員偵測到有一個旭麗管理系統正在執行中，請先儲存您的工作並結束旭麗管理系統" & Enterkey & _
                             "直接按下確定鍵，由系統直接關閉並更新到新版本。", "訊息")
                                Mod關閉執行中程式.CloseProcess(ProcessId)
                                Application.DoEvents()
                            End If
                        Loop
                        lbI.Add("正在複製檔案。")
                        My.Application.DoEvents()
                        Dim R_result As String
                        R_result = FileCopy(TempPath & AppExeName, PublicPath & AppExeName)
                        If R_result <> "" Then
                            ListBox1.Items.Add("複製檔案失敗。")
                            ListBox1.Items.Add(R_result)
                            Exit Sub
                        End If
                        lbI.Add("複製完成，請稍候。")
                        lbI.Add("正在刪除暫存檔...")
                        ListBox1.SelectedIndex = lbI.Count - 1
                        My.Application.DoEvents()
                        If System.IO.File.Exists(TempPath & AppExeName) Then
                            System.IO.File.Delete(TempPath & AppExeName)
                        End If
                        lbI.Add("更新完畢，重新啟動管理系統。")
                        My.Application.DoEvents()
                        ' In this branch the program folder equals PublicPath, so the freshly
                        ' copied executable is started.
                        Shell((Replace(My.Application.Info.DirectoryPath.Trim & "\", "\\", "\")) & AppExeName)
                        NotifyIcon1.Text = "旭麗更新服務員"
                        Me.Close()
                        Exit Sub
                    Else
                        ' Different-folder case: the new executable is only dropped into the
                        ' public folder, as the messages below tell the user.
                        Dim R_result As String
                        R_result = FileCopy(TempPath & AppExeName, PublicPath & AppExeName)
                        If R_result <> "" Then
                            lbI.Add("複製檔案失敗。")
                            lbI.Add(R_result)
                            Exit Sub
                        End If
                        lbI.Add("複製完成")
                        lbI.Add("正在刪除暫存檔...")
                        ListBox1.SelectedIndex = lbI.Count - 1
                        My.Application.DoEvents()
                        If System.IO.File.Exists(TempPath & AppExeName) Then
                            System.IO.File.Delete(TempPath & AppExeName)
                        End If
                    End If
                    lbI.Add("更新完畢。")
                    lbI.Add("更新程式已經放置於公用資料夾，當您下次啟動管理系統時，將會更新到新版。")
                    ListBox1.SelectedIndex = lbI.Count - 1
                    My.Application.DoEvents()
                    NotifyIcon1.Text = "旭麗更新服務員"
                    Me.Show()
                Else
                    ' Declining leaves the downloaded list discarded and re-enables the button so
                    ' the check can be run again.
                    Label1.Text = "使用者放棄。"
                    ListBox1.Items.Add("使用這放棄。")
                    NotifyIcon1.Text = "旭麗更新服務員"
                    Button2.Enabled = True
                End If
            Else
                Beep()
                lbI.Add("沒有新版本，您目前的版本已經是最新的了。")
            End If
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1

        Catch ex As Exception
            ' Any exception in the steps above ends here, such as a download cancel, an unparsable
            ' version or a file error. The button and timer are restored and the form is shown
            ' again.
            Button2.Enabled = True
            Timer1.Enabled = False
            Label1.Text = "更新並未完成。"
            Me.Show()
            MsgBox("例外狀況: " & Enterkey & ex.Message)
            ListBox1.Items.Add("更新並未完成。")
            ListBox1.Items.Add("例外狀況: " & Enterkey & ex.Message)
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            NotifyIcon1.Text = "旭麗更新服務員"
        End Try
        lbI = Nothing
    End Sub

    Public Sub 解析記錄檔()
        Try
            Using reader As StreamReader = File.OpenText(destinationFileName)
                Dim Line As String
                Line = reader.ReadLine
                Dim TxtArray() As String
                Do Until Line Is Nothing
                    TxtArray = Split(Line, ",")
                    Try
                        ProgramName = TxtArray(0).Trim
                        LatestVersion = TxtArray(1).Trim
                        NewFileDownloadPath = TxtArray(2).Trim
                    Catch ex As Exception
                        LatestVersion = ""
                        MsgBox("記錄檔內容錯誤。")
                        Me.Close()
                        Exit Sub
                    End Try
                    Line = reader.ReadLine
                Loop
            End Using
            ' The list is removed after parsing, so the temp folder does not keep an old copy.
            If System.IO.File.Exists(destinationFileName) Then
                System.IO.File.Delete(destinationFileName)
            End If
        Catch ex As Exception
            MessageBox.Show _
                ( _
                    "檔案無法開啟或讀取。" & System.Environment.NewLine & _
                    "請確認檔案名稱是否正確，以及您是否有讀取權限。" & _
                    System.Environment.NewLine & _
                    System.Environment.NewLine & _
                    "例外狀況：" & ex.Message _
                )
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Disabling the timer inside its own handler makes it hide the form only once each time it is
    ''' enabled.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '隱藏視窗。
        If Timer1.Enabled = True Then Me.Hide()
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns "" on success or an error text otherwise. The source archive is deleted on both
    ''' success and failure, so a failed update must be downloaded again.
    ''' </summary>
    Public Function 解壓縮檔案(ByVal SourceFile As String, ByVal DestinationFile As String) As String
        If SourceFile.Length > 0 AndAlso DestinationFile.Length > 0 Then
            Try
                m_ZipUtility.DecompressFile(SourceFile, DestinationFile)
                If System.IO.File.Exists(SourceFile) Then
                    System.IO.File.Delete(SourceFile)
                End If
                DestinationFile = ""
                SourceFile = ""
                Return ""
            Catch ex As Exception
                If System.IO.File.Exists(SourceFile) Then
                    System.IO.File.Delete(SourceFile)
                End If
                Return "解壓縮檔案過程中發生錯誤!" & System.Environment.NewLine & ex.Message
            End Try
        Else
            Return "路徑為空，解壓縮失敗。"
        End If
    End Function

    ''' <summary>
    '''傳入另一支程式的檔案名稱，用以傳回該程式的版本。若否，傳回空值""
    ''' </summary>
    ''' <param name="FileName">檔案全路徑名稱</param>
    ''' <returns>回傳版本號</returns>
    ''' <remarks></remarks>
    Public Function 取得應用程式版本號碼(ByVal FileName As String) As String
        Dim FileVersion As FileVersionInfo
        Try
            FileVersion = FileVersionInfo.GetVersionInfo(FileName)
            Dim str_Ver As String = "000"
            If FileVersion.FilePrivatePart < 10 Then
                str_Ver = "00" & FileVersion.FilePrivatePart
            ElseIf FileVersion.FilePrivatePart < 100 Then
                str_Ver = "0" & FileVersion.FilePrivatePart
            Else
                str_Ver = CStr(FileVersion.FilePrivatePart)
            End If
            Return FileVersion.FileMajorPart & "." & FileVersion.FileMinorPart & "." & str_Ver
        Catch ex As Exception
            MsgBoxA("無法取得系統版本號碼，程式可能不存在。" & vbNewLine & "錯誤訊息: " & ex.Message, "訊息")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' 傳入原始檔案路徑及複製後的檔案路徑，可複製檔案。
    ''' </summary>
    ''' <param name="SourceFile">原地路徑檔案名稱</param>
    ''' <param name="DestinationFile">複製後檔案的全路徑與名稱</param>
    ''' <remarks></remarks>
    Public Function FileCopy(ByVal SourceFile As String, ByVal DestinationFile As String) As String
        ' Overwrites any existing target. Returns "" on success or the exception message, which
        ' callers show in the list box.
        Try
            System.IO.File.Copy(SourceFile, DestinationFile, True)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' 密碼客戶黑名單，若密碼遺失，則密碼客戶黑名單將不再獲取免費更新。若遺失密碼，請原廠另外申請密碼授權檔。
    ''' </summary>
    ''' <param name="CompanyName">傳入公司名稱</param>
    ''' <returns>取得網頁上密碼客戶黑名單，與傳入的公司進行比對，若符合彙報升級，若不符合或無法連上網頁者，通行</returns>
    ''' <remarks></remarks>
    Public Function CheckBlackName(ByVal CompanyName As String) As Boolean
        ' Downloads the blacklist into the temp folder and reads it as UTF-8 lines. A line matches
        ' when it occurs anywhere inside CompanyName, so the line "ACME" matches "ACME Ltd". The
        ' temp copy is deleted on every path. When an exception occurs, the form is closed and the
        ' function returns the Boolean default, False.
        Dim client As New System.Net.WebClient()
        Try
            client.DownloadFile("http://vendor.example/download/Upinfo/PlateBlackName.tmp", TempPath & "PlateBlackName.tmp")
            client = Nothing
            Dim lines() As String = IO.File.ReadAllLines(TempPath & "PlateBlackName.tmp", System.Text.Encoding.UTF8)
            For Each line As String In lines
                If InStr(CompanyName, line) <> 0 Then
                    MsgBoxA("抱歉，您已經過了保固期，無法獲得免費更新。" & Enterkey & Enterkey & _
                            "目前，您可以以一個優惠的價格購買昇級版本，並同時享有壹年的維護保固與免費更新服務。" & Enterkey & Enterkey & _
                            "範例軟體公司" & Enterkey & "http://vendor.example", "訊息")

                    System.IO.File.Delete(TempPath & "PlateBlackName.tmp")
                    Return True
                End If
            Next
            If System.IO.File.Exists(TempPath & "PlateBlackName.tmp") Then
                System.IO.File.Delete(TempPath & "PlateBlackName.tmp")
            End If
            Return False
        Catch ex As Exception
            If System.IO.File.Exists(TempPath & "PlateBlackName.tmp") Then
                System.IO.File.Delete(TempPath & "PlateBlackName.tmp")
            End If
            MsgBoxA("更新遇到例外狀況，請連繫原廠。" & Enterkey & ex.Message, "訊息")
            Me.Close()
        End Try
    End Function

    ''' <summary>
    ''' The result is My.Computer.Network.IsAvailable. If that call throws, Message receives the
    ''' exception text and the function returns the Boolean default, False.
    ''' </summary>
    Public Function 測試本機網路(ByRef Message As String) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Try
            Message = ""

            Application.DoEvents() '使視窗可有效回應
            If (My.Computer.Network.IsAvailable) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Message = ex.Message
        End Try
        Cursor.Current = Cursors.Default
    End Function

End Class
