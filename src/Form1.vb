' Downloads an update list from a fixed web page through a WebBrowser control, parses it into
' parallel arrays of kind, file name and note, then downloads the listed files into the
' executable's folder. The run button drives the whole sequence, reporting progress through
' g作業メッセージ and using gStopExec as the running flag that each step checks before going on. Page
' loading looks synchronous to the caller: WebBrowser_GetUrl pumps messages until the control is
' complete, then waits for DocumentCompleted to stamp a new time or for 60 seconds to pass. After
' a finished run a second button starts the tool beside this executable and closes the form, which
' ends the application.
Imports System.IO

Public Class Form1
    ''' <summary>
    ''' Stamped by DocumentCompleted; gSettimer_check compares it with the snapshot in
    ''' loOldGetHTMLTime to tell that a new page finished loading.
    ''' </summary>
    Dim gGetHtmlTime As Date = Now
    Dim loOldGetHTMLTime As Date = Now
    ''' <summary>
    ''' Start time of the current wait, set in gSettimer_Stert; the 60-second limit is measured from
    ''' it.
    ''' </summary>
    Dim loOldGetTime
    ''' <summary>
    ''' Built once when the form is created, so every request from this instance carries the same
    ''' query value appended to the list URL.
    ''' </summary>
    Dim gキャッシュ対策時間 = "?dummy=" & Format(Now, "yyyyMMddhhmmss")

    Dim gStepNo1_0 As String = "0"
    ''' <summary>
    ''' Parallel arrays filled by gStep_Event; index i of each describes one line of the update
    ''' list.
    ''' </summary>
    Dim g更新種別() As String, g更新ファイル名() As String, g更新備考() As String
    Dim gDefo設定1 As String = "http://updates.example/webtool/mobRoaAutoWink2_Alert.html" & gキャッシュ対策時間
    ''' <summary>
    ''' gStep_Event searches for this in an upper-cased copy, so "&lt;br&gt;" followed by a line
    ''' feed matches too.
    ''' </summary>
    Dim str行区切り文字 As String = "<BR>" & vbLf
    Dim str項目区切り文字 As String = " | "
    Dim gStopExec As Boolean = False

    Private Sub Form1_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Closing the form by any route ends up here, so Application.Exit ends the message loop
        ' started in Main.
        Call DesApplication()
    End Sub


    'Applicationオブジェクトの終了メソッドExitは
    'Windows Messageを介してWindowsに終了を通知する方式なため
    'すぐには終了せず通知後に処理に戻るため
    'Exitの後に処理を記述すると動作しているため以下の処理はすべてサブルーチン化しコールバック
    Private Sub DesApplication()
        If Not IsDisposed Then Me.Dispose()
        Application.Exit()
    End Sub

    '************************
    'フォームロード　開始時処理
    '************************
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' With a minimum of 1, g作業メッセージ must be given values from 1 to 100; the run passes 10
        ' through 100.
        ProgressBar1.Minimum = 1
        ProgressBar1.Maximum = 100
        ProgressBar1.Value = 1
        lbl作業メッセージ.Text = ""
        lblゲージ.Text = "0%"
    End Sub

    '**********************************
    'コード内　長時間処理
    '　作業メッセージ　プログレスバー進歩表示し値表示
    '**********************************
    Public Sub g作業メッセージ(ByVal loValues As Integer, Optional ByVal loMsg As String = "")
        ProgressBar1.Value = loValues
        lblゲージ.Text = ProgressBar1.Value & "% "
        If loMsg <> "" Then lbl作業メッセージ.Text = loMsg
        ' DoEvents lets the labels repaint and keeps the form responsive between the blocking
        ' steps of the run.
        Application.DoEvents()
    End Sub

    Private Sub cmd実行停止_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd実行停止.Click
        Dim strFileUrl As String, strListText As String
        Dim loNum As Integer
        Dim folderPath As String
        Dim targetPath As String

        ' gStopExec is True for the whole run and reset at normalEvent, so a click during a run
        ' takes this empty branch and the run carries on.
        If gStopExec = True Then
            '実行中に押された場合はキャンセル扱い
        Else
            gStopExec = True
            cmd実行停止.Text = "キャンセル"

            strFileUrl = ""
            targetPath = ""
            Call g作業メッセージ(10, "")

            ' Each step re-checks the flag and jumps to stopEvent when it is False.
            If gStopExec = False Then GoTo stopEvent
            '******************************
            '公開WEBにアクセスしXMLデータをダウンロード
            '******************************
            WebBrowser_GetUrl(WebBrowser1, gDefo設定1)
            Call g作業メッセージ(20, "")

            If gStopExec = False Then GoTo stopEvent
            'データ取り出し
            strListText = WebBrowser1.DocumentText
            Call g作業メッセージ(30, "")

            If gStopExec = False Then GoTo stopEvent
            'XMLデータ解析
            Call gStep_Event(g更新種別, g更新ファイル名, g更新備考, strListText)
            Call g作業メッセージ(40, "")

            If gStopExec = False Then GoTo stopEvent
            'RO実行フォルダ取得
            folderPath = GetAppPath()
            If folderPath = "" Then
                lbl作業メッセージ.Text = "実行フォルダ取得失敗。"
                GoTo Err1
            End If

            '警告
            For loNum = 0 To UBound(g更新種別)
                ' Only "update1" entries are checked here, before anything is downloaded, and the
                ' user may abort. Kinds are compared upper-cased, so "Update1" counts as well.
                Select Case StrConv(g更新種別(loNum), vbUpperCase)
                    Case StrConv("update1", vbUpperCase)
                        If System.IO.File.Exists(folderPath & "\" & g更新ファイル名(loNum)) = False Then
                            If MsgBox("アップデートファイル：" & g更新ファイル名(loNum) & "が見つかりませんでした。" & vbCrLf & vbCrLf & "ロワツールが同一フォルダにないです。" & vbCrLf & "アップデートを続けますか？", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                lbl作業メッセージ.Text = "アップデートファイル：" & g更新ファイル名(loNum) & "が見つかりませんでした。"
                                GoTo Err1
                            End If
                        End If
                End Select
            Next loNum
            Call g作業メッセージ(50, "")

            If gStopExec = False Then GoTo stopEvent
            For loNum = 0 To UBound(g更新種別)
                Select Case StrConv(g更新種別(loNum), vbUpperCase)
                    ' Both kinds are downloaded from the same base URL into the executable's
                    ' folder under the listed file name.
                    Case StrConv("update1", vbUpperCase), StrConv("update2", vbUpperCase)
                        strFileUrl = "http://updates.example/winktest/" & g更新ファイル名(loNum)
                        targetPath = folderPath & "\" & g更新ファイル名(loNum)
                        ' Rejects names that resolve outside the folder, such as "..\x.exe" or an
                        ' absolute path; the run stops at the first such entry, after earlier
                        ' entries were already replaced.
                        If IsPathInFolder(folderPath, targetPath) = False Then
                            lbl作業メッセージ.Text = "アップデートファイル名が不正です：" & g更新ファイル名(loNum)
                            GoTo Err1
                        End If

                        If System.IO.File.Exists(targetPath) = True Then
                            ' The old copy is removed first because DownloadFile without an
                            ' overwrite argument does not replace an existing file; gFileDelete
                            ' ignores a failed delete.
                            Call gFileDelete(targetPath)
                        End If
                        My.Computer.Network.DownloadFile(strFileUrl, targetPath)
                End Select
            Next loNum
            cmdソフトを立ち上げる.Visible = True
            Call g作業メッセージ(100, "")
        End If

        '終了時
normalEvent:
        ' Every exit path ends here, so the button text and the running flag are always reset.
        cmd実行停止.Text = "実行"
        gStopExec = False
        Exit Sub

        'キャンセルボタンが押されたとき
stopEvent:
        ' Prepends, so the message of the step that stopped stays visible underneath.
        lbl作業メッセージ.Text = "キャンセルボタンが押されました。" & vbCrLf & lbl作業メッセージ.Text
        GoTo normalEvent

        'エラーが発生したとき
err1:
        lbl作業メッセージ.Text = "エラー終了しました。" & vbCrLf & lbl作業メッセージ.Text
        GoTo normalEvent

    End Sub

    '================================================================
    '　オブジェクトWebBrowserに対し、Url情報を設定しWEBページ表示
    '================================================================
    Private Sub WebBrowser_GetUrl(ByVal objBufObject As Object, ByVal strUrlstring As String)
        Call gSettimer_Stert()
        '******************************
        '先に新しい画面を読み込み
        If IsNothing(objBufObject.url) Then
            ' All three branches navigate to the same URL, so the page is loaded again even when
            ' it is already shown.
            objBufObject.Navigate(strUrlstring)
        ElseIf objBufObject.Url.AbsoluteUri = strUrlstring Then
            objBufObject.Navigate(strUrlstring)
        Else
            objBufObject.Navigate(strUrlstring)
        End If

        'データが読み込まれるまで待つ
        Do While objBufObject.ReadyState <> WebBrowserReadyState.Complete _
                        OrElse objBufObject.IsBusy
            ' Pumps messages until the control reports Complete and is not busy; the caller reads
            ' DocumentText only after this returns.
            Application.DoEvents()
        Loop
        Call gSettimer_check()
    End Sub
    '================================================================
    '　timerを利用し処理停止
    '　タイマー設定は６０秒
    '================================================================
    Private Sub gSettimer_Stert()
        loOldGetHTMLTime = gGetHtmlTime
        loOldGetTime = Now
    End Sub
    Private Sub gSettimer_check()
        ' Exits once gGetHtmlTime differs from the snapshot or start plus 60 seconds has passed; a
        ' completion already stamped during the ReadyState loop makes it return at once.
        Do While loOldGetHTMLTime = gGetHtmlTime And DateAdd(DateInterval.Second, 60, loOldGetTime) >= Now '60秒処理停止
            Application.DoEvents()
        Loop
    End Sub
    '================================================================
    '　読み込み完了時刻を記録
    '================================================================
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        gGetHtmlTime = Now
    End Sub

    '================================================================
    '　指定パスがフォルダ配下にあるか確認
    '================================================================
    Private Function IsPathInFolder(ByVal baseFolder As String, ByVal targetPath As String) As Boolean
        Try
            ' The trailing separator keeps a sibling such as "C:\app2\x" from matching the base
            ' "C:\app"; case is ignored.
            Dim loBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim loTarget As String = Path.GetFullPath(targetPath)
            Return loTarget.StartsWith(loBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on malformed paths, which are treated as outside the folder.
            Return False
        End Try
    End Function

    Private Sub cmd閉じる_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd閉じる.Click
        Call Close()
    End Sub

    '= == == == == == == == == == == == == == == == == == == == == == == == == == == == == =
    '   WEBからXMLにてデータを取り出しWebBrowserから文字列抽出
    '= == == == == == == == == == == == == == == == == == == == == == == == == == == == == =
    Private Sub gStep_Event(ByRef buf種別() As String, ByRef bufファイル名() As String, ByRef buf備考() As String, ByVal strBuf_String As String)
        Dim loCount As Integer

        buf種別 = Nothing
        bufファイル名 = Nothing
        buf備考 = Nothing

        ' Start from one empty entry, so an empty page yields UBound 0 with a kind that matches no
        ' case in the caller.
        ReDim buf種別(0)
        ReDim bufファイル名(0)
        ReDim buf備考(0)

        ' Normalises CRLF so the "<BR>" plus line-feed separator matches either line ending.
        strBuf_String = strBuf_String.Replace(vbCrLf, vbLf) '改行コードCRLFは行区切り文字に揃える
        ' Each pass consumes one entry "kind | name | note<BR>" plus line feed. E.g. "update1 |
        ' a.dll | n<BR>" plus line feed: " | " is at 8, so kind is Mid(1,7) "update1" and the rest
        ' starts at 11; name becomes "a.dll", note "n", and the remainder is "", ending the loop
        ' with loCount 1.
        Do While strBuf_String.Length <> 0
            ReDim Preserve buf種別(loCount), bufファイル名(loCount), buf備考(loCount) '決定されているインデックス数を書き換えず領域をコピー
            'str文字列にて区切り文字の位置を取得し処理
            Dim lo区切り位置 As Integer = InStr(StrConv(strBuf_String, vbUpperCase), str項目区切り文字, CompareMethod.Binary)
            ' With no separator the field takes the rest and the following Mid starts past the
            ' end, giving "".
            If lo区切り位置 = 0 Then lo区切り位置 = strBuf_String.Length + 1 '区切り文字がなければ残りすべて
            buf種別(loCount) = Mid(strBuf_String, 1, lo区切り位置 - 1)
            strBuf_String = Mid(strBuf_String, lo区切り位置 + str項目区切り文字.Length)
            lo区切り位置 = InStr(StrConv(strBuf_String, vbUpperCase), str項目区切り文字, CompareMethod.Binary)
            If lo区切り位置 = 0 Then lo区切り位置 = strBuf_String.Length + 1 '区切り文字がなければ残りすべて
            bufファイル名(loCount) = Mid(strBuf_String, 1, lo区切り位置 - 1)
            strBuf_String = Mid(strBuf_String, lo区切り位置 + str項目区切り文字.Length)
            lo区切り位置 = InStr(StrConv(strBuf_String, vbUpperCase), str行区切り文字, CompareMethod.Binary)
            If lo区切り位置 = 0 Then lo区切り位置 = strBuf_String.Length + 1 '区切り文字がなければ残りすべて
            buf備考(loCount) = Mid(strBuf_String, 1, lo区切り位置 - 1)
            strBuf_String = Mid(strBuf_String, lo区切り位置 + str行区切り文字.Length)
            loCount = loCount + 1
        Loop

    End Sub

    Private Sub cmdソフトを立ち上げる_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdソフトを立ち上げる.Click
        On Error GoTo err1
        Dim strExePath As String
        strExePath = GetAppPath()
        ' The tool is expected in the same folder as this executable.
        strExePath = strExePath & "\RoaAutoWink.exe"
        If File.Exists(strExePath) = True Then
            Call Shell(strExePath, vbNormalFocus)
            ' Closing disposes the form, whose Disposed handler exits the application.
            Close()
            Exit Sub
        Else
            MsgBox("RoaAutoWink.exe が見つかりません。開くのに失敗しました。", MsgBoxStyle.Information)
            Exit Sub
        End If
err1:
        MsgBox("RoaAutoWink.exe を開くのに失敗しました。", MsgBoxStyle.Information)
    End Sub
End Class
