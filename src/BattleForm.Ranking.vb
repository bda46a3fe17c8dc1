' Manages the embedded ranking page and the score submission that goes with it, and handles the
' window-close shutdown. ShowRankingBrowser creates one WebBrowser over the bottom of the game
' window. After a battle it may prompt for a name and post the score, then ask a second endpoint
' up to five times to confirm. CloseRankingBrowser undoes that creation, and the close handler
' calls it before it stops audio, saves ranking entries and settings, and ends the process. A
' timer turns per-second step and draw counters into rates.
Imports System.Threading
Imports System.Environment

Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

    Public Sub ShowRankingBrowser()
        ' Only one browser exists at a time; CloseRankingBrowser must clear _browser before
        ' another can be created.
        If _browser IsNot Nothing Then Return
        ' After a battle, the ranking appears only on the ranking page (after 次へ). The result
        ' breakdown shows nothing, because the Else branch needs _isBattleOver to be False.
        If _isBattleOver AndAlso _isRankingPage Then
            ' When _canShowRanking is False on the ranking page, nothing is shown and no
            ' submission happens.
            If _canShowRanking Then

                ' 「空」オブジェクトを作成
                _browser = New WebBrowser

                ' Webブラウザコントロールの最小サイズを設定
                _browser.MinimumSize = New Size(0, 0)
                ' Webブラウザコントロールの名前を設定
                _browser.Name = "WebBrowser"
                ' Webブラウザコントロールの大きさを設定
                _browser.Size = New Size(_gameWindow.Bounds.Width, 360)
                ' Webブラウザコントロールの位置を設定
                _browser.Location = New Point(
                                            P_Base.Location.X + _gameWindow.Bounds.Location.X,
                                            P_Base.Location.Y + _gameWindow.Bounds.Location.Y + _gameWindow.Bounds.Height - _browser.Size.Height
                                            )
                ' スクリプトエラーを表示しない
                _browser.ScriptErrorsSuppressed = True
                ' The chapter is padded to two digits, so chapter 3 opens "Ranking03" followed by
                ' _stageKey and ".html".
                _browser.Navigate("http://www.ranking.example/Ranking" & _gameNo.ToString.PadLeft(2, "0") & _stageKey & ".html")
                ' 上記の設定をフォームに適用
                Controls.Add(_browser)
                ' 表示の優先順位を一番上に設定
                _browser.BringToFront()

                ' _isRankUp is set False only after a successful upload, so a later call shows the
                ' page without prompting again.
                If _isRankUp Then
                    'ランキングに参加する処理
                    Dim resultLabel As String = ""
                    ' _isStageCleared picks both the shown label here and the "Win" value sent below
                    ' ("99" or "00").
                    If _isStageCleared Then
                        resultLabel = "(勝利)"
                    Else
                        resultLabel = "(敗北)"
                    End If
                    ' The stored name seeds the InputBox default, so a Nothing value is replaced
                    ' with an empty string first.
                    If GlobalData.ActiveSession.RankingName Is Nothing Then GlobalData.ActiveSession.RankingName = ""
                    Dim name As String = GlobalData.ActiveSession.RankingName
                    Dim i As Integer = 0
                    ' The loop allows up to five failed uploads; each failure adds one to i, and a
                    ' success leaves it through Exit Do.
                    Do While i < 5
                        ' InputBox returns an empty string on cancel or blank input, which the
                        ' next check treats as declining.
                        name = InputBox("ステージ：" & StrConv(_stageNo.ToString.PadLeft(2, "0"), VbStrConv.Wide) & resultLabel & vbCrLf & "スコア　 ：" & StrConv(_controller.GetAp().ToString(), VbStrConv.Wide) & "点" & vbCrLf & vbCrLf & "名前を入力して下さい(１０文字まで有効)" & vbCrLf & "※ネット上に公開されますのでハンドルネームをオススメします。" & vbCrLf & "　また公序良俗に反する名前や相手を不快にさせるような名前での登録は削除対象になります。", "ランキングに参加する", name, -1, -1)
                        ' The length converts to Boolean, so any non-empty name (nonzero length)
                        ' takes the upload path.
                        If name.Length Then
                            'ここにデータ送信処理！
                            Dim wc As New System.Net.WebClient
                            Dim data As New System.Collections.Specialized.NameValueCollection
                            Dim result As String = ""
                            Dim res As Byte()
                            data.Add("Game", _gameNo.ToString.PadLeft(2, "0"))
                            data.Add("Version", GameSettings.VersionText)
                            data.Add("Stage", _stageKey)
                            ' Names are cut to ten characters, matching the limit stated in the
                            ' prompt.
                            If name.Length > 10 Then name = name.Substring(0, 10)
                            ' The score is zero-padded to ten digits, so 1234 is sent as
                            ' "0000001234".
                            data.Add("Score", _controller.GetAp().ToString.PadLeft(10, "0"))
                            data.Add("Name", name)
                            data.Add("KeyCode", GlobalData.ActiveSession.RankingKeyCode)
                            If _isStageCleared Then
                                data.Add("Win", "99")
                            Else
                                data.Add("Win", "00")
                            End If
                            data.Add("Option", ComputeSaveHash())
                            data.Add("Info", GetSystemInfo())
                            Try
                                ' A network or server exception becomes an error string longer
                                ' than one character, so it falls into the failure branch below.
                                res = wc.UploadValues("http://www.ranking.example/php/RankingAdd.php", data)
                                result = System.Text.Encoding.UTF8.GetString(res)
                            Catch ex As Exception
                                result = "Error:PHP Connect"
                            End Try
                            ' Only an empty or one-character response counts as success; any
                            ' longer text is treated as a server error.
                            If result.Length <= 1 Then
                                '正常終了
                                i = 0
                                ' After a successful add, the second endpoint is posted with game,
                                ' stage and version, up to five times, stopping at the first empty
                                ' or one-character reply.
                                Do While i < 5
                                    data.Clear()
                                    data.Add("Game", _gameNo.ToString.PadLeft(2, "0"))
                                    data.Add("Stage", _stageKey)
                                    data.Add("Version", GameSettings.VersionText)
                                    Try
                                        wc.Dispose()
                                        res = wc.UploadValues("http://www.ranking.example/php/RankingMaster.php", data)
                                        result = System.Text.Encoding.UTF8.GetString(res)
                                    Catch ex As Exception
                                        result = "Error:PHP Connect"
                                    End Try
                                    If result.Length > 1 Then
                                        'エラー吐いてる
                                    Else
                                        Call MessageBox.Show("送信完了！", "ランキングに参加")
                                        Exit Do
                                    End If
                                    i += 1
                                Loop
                                ' If all five confirmations fail, the player is told the score was
                                ' sent but may take time to appear. Exit Do below still leaves the
                                ' outer loop.
                                If i >= 5 Then
                                    i = -1
                                    Call MessageBox.Show("送信完了！" & vbCrLf & "※ランキングに反映されるまで時間がかかります", "ランキングに参加")
                                End If
                                ' Reloads the ranking page so the new entry can appear.
                                _browser.Refresh()
                                _isRankUp = False
                                Exit Do
                            Else
                                ' A failed upload shows a message and uses one of the five
                                ' attempts; the prompt then reopens with the last typed name.
                                Call MessageBox.Show("ハイスコアの送信に失敗しました", "ランキングに参加")
                                wc.Dispose()
                                i += 1
                            End If
                        Else
                            ' Declining defaults to Cancel. Choosing Cancel reopens the prompt
                            ' without using an attempt, so the player stays here until a name is
                            ' sent or OK is chosen.
                            Select Case MessageBox.Show("ハイスコアの送信をキャンセルしても宜しいですか？", "ランキングに参加", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2)
                                Case Windows.Forms.DialogResult.OK
                                    ' Confirming restores widget 24 and lays out widgets 24, 25
                                    ' and 26 at 180-pixel steps. If widget 24 starts at X=300,
                                    ' they land at 208, 388 and 568.
                                    _controller.RestoreWidget(24)
                                    Dim rc2 As Rectangle = _controller.GetWidgetRect(24)
                                    rc2.X = rc2.X - 92
                                    _controller.SetWidgetRect(24, rc2, 2)
                                    rc2.X = rc2.X + 180
                                    _controller.SetWidgetRect(25, rc2, 2)
                                    rc2.X = rc2.X + 180
                                    _controller.SetWidgetRect(26, rc2, 2)
                                    ' Leaving through this path closes the browser and returns
                                    ' before the name is stored.
                                    CloseRankingBrowser()
                                    Return
                                Case Else
                                    'キャンセル・・・スルー？
                            End Select
                        End If
                    Loop
                    ' Reached after success or five failed uploads; keeps the last entered name as
                    ' next time's default.
                    GlobalData.ActiveSession.RankingName = name
                End If

            End If
        Else
            ' On the pause screen, the fixed page is shown only when both session checks pass.
            If _isBattleOver = False Then
                ' The pause-screen page needs net connection enabled in the session and a
                ' successful reachability check; otherwise no browser is created.
                If Not GlobalData.ActiveSession.EnableNetConnect Then Return
                If GlobalData.CheckSiteReachable() = False Then Return
                ' 「空」オブジェクトを作成
                _browser = New WebBrowser

                ' Webブラウザコントロールの最小サイズを設定
                _browser.MinimumSize = New Size(0, 0)
                ' Webブラウザコントロールの名前を設定
                _browser.Name = "WebBrowser"
                ' Webブラウザコントロールの大きさを設定
                _browser.Size = New Size(_gameWindow.Bounds.Width, 360)
                ' Webブラウザコントロールの位置を設定
                _browser.Location = New Point(
                                            P_Base.Location.X + _gameWindow.Bounds.Location.X,
                                            P_Base.Location.Y + _gameWindow.Bounds.Location.Y + _gameWindow.Bounds.Height - _browser.Size.Height
                                            )
                ' スクリプトエラーを表示しない
                _browser.ScriptErrorsSuppressed = True
                ' Unlike the post-battle page, this address does not depend on chapter or stage.
                _browser.Navigate("http://ranking.example/Game01.html")
                ' 上記の設定をフォームに適用
                Controls.Add(_browser)
                ' 表示の優先順位を一番上に設定
                _browser.BringToFront()
            End If
        End If

    End Sub
    ''' <summary>
    ''' The Info field of the score upload: the player's system, as the OS version and the .NET
    ''' runtime version joined by "/".
    ''' </summary>
    Private Function GetSystemInfo() As String
        Return Environment.OSVersion.VersionString & "/" & Environment.Version.ToString()
    End Function

    Public Sub CloseRankingBrowser()
        ' Safe to call repeatedly; with no browser it does nothing.
        If _browser Is Nothing Then Return
        ' ブラウザコントロールを非表示
        Controls.Remove(_browser)
        _browser.Dispose()
        ' Clearing the field lets ShowRankingBrowser create a new browser later.
        _browser = Nothing
    End Sub

    Private Sub FrameTimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpsCheckTimer.Tick
        ' The first tick starts the stopwatch and zeroes both counters, so the first second starts
        ' from a clean count.
        If _fpsStopwatch.IsRunning = False Then
            _fpsStopwatch.Start()
            _stepsThisSecond = 0
            _drawsThisSecond = 0
        End If
        ' Once at least a second has passed, the counts become the last rates and counting
        ' restarts. Because the check runs only on ticks, a window may run past 1000 ms.
        If _fpsStopwatch.ElapsedMilliseconds >= 1000 Then
            _lastStepRate = _stepsThisSecond
            _stepsThisSecond = 0
            _lastDrawRate = _drawsThisSecond
            _drawsThisSecond = 0
            _fpsStopwatch.Reset()
            _fpsStopwatch.Start()
        End If
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            ' Intercepts WM_SYSCOMMAND with SC_CLOSE, the close command from the title bar or
            ' system menu, to run shutdown work first.
            If m.Msg = &H112 Then
                If m.WParam.ToInt32() = &HF060 Then
                    CloseRankingBrowser()

                    AudioPlayer.CloseAllEffects()
                    AudioPlayer.CloseAllMusic()

                    Dim changed As Boolean = False
                    Dim joined As String = ""
                    Dim i As Integer = 1
                    ' Joins entries from index 1 on, skipping index 0: {x,"a","b","c"} becomes
                    ' "a,b,c". With one element or none the result is empty and nothing is
                    ' written.
                    Do While i <= _rankingEntries.Length - 1
                        If i > 1 Then joined &= ","
                        joined &= _rankingEntries(i)
                        i += 1
                    Loop
                    If joined.Length > 0 Then
                        ' Writes only when the joined value differs from the stored one. changed makes
                        ' sure the file is saved only after a change.
                        If joined.CompareTo(RecordCache.GetValue(_areaNo.ToString(), _stageNo.ToString.PadLeft(2, "0"), "", GameSettings.RankingFilePath)) <> 0 Then
                            ' The section is the area number and the key is the stage padded to
                            ' two digits, so stage 7 uses "07".
                            RecordCache.SetValue(_areaNo.ToString, _stageNo.ToString.PadLeft(2, "0"), joined, GameSettings.RankingFilePath, False)
                            changed = True
                        End If
                    End If
                    ' The encrypted file is written only when an entry actually changed.
                    If changed Then RecordCache.SaveEncryptedIni(GameSettings.RankingFilePath)
                    ' Saves session settings with the forced-close flag and the form's current
                    ' location.
                    GlobalData.ActiveSession.SaveSettings(_isForcedClose, Location)

                    Call Thread.Sleep(1000)
                    ' Environment.Exit ends the process here, so the close message never reaches
                    ' the base handler below.
                    Call [Exit](0) 'ソフト終了！(全てのスレッドを強制終了して強制終了)

                End If
            End If

            ' Messages other than the close command pass to the default handler. An exception from
            ' it or from the shutdown steps is caught and discarded.
            MyBase.WndProc(m)
        Catch ex As Exception

        End Try
    End Sub

End Class
