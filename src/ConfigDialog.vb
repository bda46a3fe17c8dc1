' A settings dialog that copies the active session's settings into text boxes, track bars and
' check boxes, lets the user edit them, and writes them back to GlobalData.ActiveSession when OK
' is pressed. The constructor fills the controls through Initialize and then wires the input
' controls to shared handlers: Enter highlights the control, Leave restores its colour (text boxes
' also have their text normalized by their Tag), and the Enter key moves focus on. Moving the BGM
' slider changes GlobalData.ActiveSession.BgmVolume and the audio player at once. For that reason
' the volume at opening is kept in orgBgmVolume and restored in FormClosed unless the dialog
' closed with OK. The initialize button can reset settings to defaults and, after two
' confirmations, blank every stored ranking entry in the ranking file.
Partial Public Class ConfigDialog

    ''' <summary>
    ''' コンフィグデータ退避用
    ''' </summary>
    ''' <remarks></remarks>
    Private conf As GameSettings2

    ''' <summary>
    ''' コンフィグ退避用
    ''' </summary>
    ''' <remarks></remarks>
    Private orgBgmVolume As Integer

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' この呼び出しは、windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        conf = GlobalData.ActiveSession

        ' Captured before any scroll can change the live BGM volume; FormClosed writes it back
        ' when the dialog ends with any result other than OK.
        orgBgmVolume = GlobalData.ActiveSession.BgmVolume

        '初期化します
        Initialize()

        ' コントロールにフォーカスが入った場合の処理を設定します
        AddHandler RankingNameTextBox.KeyPress, AddressOf TB_Next_KeyPress
        ' Text boxes get TB_Leave on Leave, which both normalizes their text by the rule in their
        ' Tag and turns the background white.
        AddHandler RankingNameTextBox.Enter, AddressOf Me.TB_Enter
        AddHandler RankingNameTextBox.Leave, AddressOf Me.TB_Leave
        AddHandler RankingKeyCodeTextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler RankingKeyCodeTextBox.Enter, AddressOf Me.TB_Enter
        AddHandler RankingKeyCodeTextBox.Leave, AddressOf Me.TB_Leave

        ' Leave on the track bars and check boxes only resets the colour (ClearHighlight).
        AddHandler FpsTrackBar.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler FpsTrackBar.Enter, AddressOf Me.TB_Enter
        AddHandler FpsTrackBar.Leave, AddressOf ClearHighlight
        AddHandler BgmVolumeTrackBar.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler BgmVolumeTrackBar.Enter, AddressOf Me.TB_Enter
        AddHandler BgmVolumeTrackBar.Leave, AddressOf ClearHighlight
        AddHandler SeVolumeTrackBar.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler SeVolumeTrackBar.Enter, AddressOf Me.TB_Enter
        AddHandler SeVolumeTrackBar.Leave, AddressOf ClearHighlight
        AddHandler NetConnectCheckBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler NetConnectCheckBox.Enter, AddressOf Me.TB_Enter
        AddHandler NetConnectCheckBox.Leave, AddressOf ClearHighlight
        AddHandler ShowFpsCheckBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler ShowFpsCheckBox.Enter, AddressOf Me.TB_Enter
        AddHandler ShowFpsCheckBox.Leave, AddressOf ClearHighlight
        AddHandler FullWindowCheckBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler FullWindowCheckBox.Enter, AddressOf Me.TB_Enter
        AddHandler FullWindowCheckBox.Leave, AddressOf ClearHighlight
        AddHandler ShowEventCheckBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler ShowEventCheckBox.Enter, AddressOf Me.TB_Enter
        AddHandler ShowEventCheckBox.Leave, AddressOf ClearHighlight

        ' When a speed box's Tag is numeric, TB_Leave leaves only digits in it, which the
        ' Integer.Parse calls in CommitAndClose depend on.
        AddHandler XSpeed1TextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler XSpeed1TextBox.Enter, AddressOf Me.TB_Enter
        AddHandler XSpeed1TextBox.Leave, AddressOf Me.TB_Leave
        AddHandler XSpeed2TextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler XSpeed2TextBox.Enter, AddressOf Me.TB_Enter
        AddHandler XSpeed2TextBox.Leave, AddressOf Me.TB_Leave
        AddHandler XSpeed3TextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler XSpeed3TextBox.Enter, AddressOf Me.TB_Enter
        AddHandler XSpeed3TextBox.Leave, AddressOf Me.TB_Leave
        AddHandler XSpeed4TextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler XSpeed4TextBox.Enter, AddressOf Me.TB_Enter
        AddHandler XSpeed4TextBox.Leave, AddressOf Me.TB_Leave
        AddHandler XSpeed5TextBox.KeyPress, AddressOf TB_Next_KeyPress
        AddHandler XSpeed5TextBox.Enter, AddressOf Me.TB_Enter
        AddHandler XSpeed5TextBox.Leave, AddressOf Me.TB_Leave
    End Sub

    ''' <summary>
    ''' 初期化
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initialize()

        'ランキング情報設定
        RankingNameTextBox.Text = conf.RankingName
        ' Initialize reads everything from conf and is called again by B_Init_Click after defaults
        ' are written, so every edited setting must be refreshed here.
        RankingKeyCodeTextBox.Text = conf.RankingKeyCode

        'ゲーム速度リスト設定
        XSpeed1TextBox.Text = conf.GameSpeeds(1).ToString
        ' Indices 1 to 5 feed the five speed boxes; index 0 has no control and is only changed by
        ' the reset in B_Init_Click.
        XSpeed2TextBox.Text = conf.GameSpeeds(2).ToString
        XSpeed3TextBox.Text = conf.GameSpeeds(3).ToString
        XSpeed4TextBox.Text = conf.GameSpeeds(4).ToString
        XSpeed5TextBox.Text = conf.GameSpeeds(5).ToString

        'フレームレートのコントロール値を設定
        FpsTrackBar.Value = conf.FrameRate
        ' Labels are set directly because a TrackBar raises Scroll only for user actions, not when
        ' Value is assigned in code; Value also rejects numbers outside the bar's Minimum..Maximum
        ' range.
        FpsMaxLabel.Text = conf.FrameRate.ToString

        'BGM音量のコントロール値を設置
        BgmVolumeTrackBar.Value = conf.BgmVolume
        ' Here a zero volume shows as "0", while the Scroll handler shows "Mute" for the same
        ' value.
        BgmValueLabel.Text = conf.BgmVolume.ToString

        'SEのコントロール値を設定
        SeVolumeTrackBar.Value = conf.SeVolume
        SeValueLabel.Text = conf.SeVolume.ToString

        'ネット接続設定値を設定
        NetConnectCheckBox.Checked = conf.EnableNetConnect

        'FPSの都度表示
        ShowFpsCheckBox.Checked = conf.ShowFps

        '全画面表示
        FullWindowCheckBox.Checked = conf.UseFullScreen

        'イベントの都度表示
        ShowEventCheckBox.Checked = conf.ShowEvents

    End Sub

    ''' <summary>
    ''' コントロールからフォーカスが外れた場合の処理（テキストボックス以外）
    ''' </summary>
    ''' <param name="s">送信元オブジェクト</param>
    ''' <param name="e">送信元オブジェクトで発生した元となるイベントデータ</param>
    ''' <remarks></remarks>
    Private Sub ClearHighlight(ByVal s As Object, ByVal e As System.EventArgs)

        ' Every control wired to this handler is a track bar or check box, so the cast holds.
        Dim ctrl As Control = DirectCast(s, Control)

        ' Non-text controls go back to the system control colour, while text boxes are reset to
        ' white by TB_Leave instead.
        ctrl.BackColor = SystemColors.Control

    End Sub

    ''' <summary>
    ''' コントロールにフォーカスが入った場合の処理
    ''' </summary>
    ''' <param name="s">送信元オブジェクト</param>
    ''' <param name="e">送信元オブジェクトで発生した元となるイベントデータ</param>
    ''' <remarks>TB_Leave と ClearHighlight が元の色に戻します</remarks>
    Private Sub TB_Enter(ByVal s As Object, ByVal e As System.EventArgs)

        Dim ctrl As Control = DirectCast(s, Control)

        ' Wheat marks the focused control until TB_Leave or ClearHighlight resets it.
        ctrl.BackColor = Color.Wheat
        ' The ranking boxes have no border of their own, so their backing label is highlighted too.
        If ctrl.Name.CompareTo("TB_RankingName") = 0 Then
            ' The match is on the control's Name property, so a back label changes only when Name
            ' equals this string exactly.
            RankingNameBackLabel.BackColor = Color.Wheat
        ElseIf ctrl.Name.CompareTo("TB_RankingKeyCode") = 0 Then
            RankingKeyCodeBackLabel.BackColor = Color.Wheat
        End If

    End Sub

    ''' <summary>
    ''' コントロールの値を設定に保存し、OK で閉じる
    ''' </summary>
    ''' <param name="closeDialog">決定の呼び出し形 CommitAndClose(True) のための引数（値によらず閉じる）</param>
    ''' <remarks></remarks>
    Private Sub CommitAndClose(ByVal closeDialog As Boolean)

        ' テキストボックスの入力値を TB_Leave の規則で整える
        For Each tb As TextBox In New TextBox() {RankingNameTextBox, RankingKeyCodeTextBox, _
                                                 XSpeed1TextBox, XSpeed2TextBox, XSpeed3TextBox, XSpeed4TextBox, XSpeed5TextBox}
            ' Running the Leave rules on every box here normalizes boxes that never had focus, so
            ' the values read below follow the same Tag rules, and it also resets their colours to
            ' white.
            TB_Leave(tb, EventArgs.Empty)
        Next

        'ランキング情報
        conf.RankingName = RankingNameTextBox.Text
        conf.RankingKeyCode = RankingKeyCodeTextBox.Text

        'ゲーム速度リスト
        conf.GameSpeeds(1) = Integer.Parse(XSpeed1TextBox.Text)
        ' Integer.Parse throws on text that is not an integer, so these lines count on the
        ' normalization loop above.
        conf.GameSpeeds(2) = Integer.Parse(XSpeed2TextBox.Text)
        conf.GameSpeeds(3) = Integer.Parse(XSpeed3TextBox.Text)
        conf.GameSpeeds(4) = Integer.Parse(XSpeed4TextBox.Text)
        conf.GameSpeeds(5) = Integer.Parse(XSpeed5TextBox.Text)

        'フレームレート
        conf.FrameRate = FpsTrackBar.Value

        'BGM音量・SE音量
        conf.BgmVolume = BgmVolumeTrackBar.Value
        ' Track bar values are already bounded by each bar's range, so no clamping is needed.
        conf.SeVolume = SeVolumeTrackBar.Value

        'ネット接続・FPS表示・全画面表示・イベント表示
        conf.EnableNetConnect = NetConnectCheckBox.Checked
        conf.ShowFps = ShowFpsCheckBox.Checked
        conf.UseFullScreen = FullWindowCheckBox.Checked
        conf.ShowEvents = ShowEventCheckBox.Checked

        ' The only place this dialog assigns the session as a whole; the cancel path only touches
        ' BgmVolume through FormClosed.
        GlobalData.ActiveSession = conf

        ' Setting OK before Close makes the FormClosed handler skip restoring the BGM volume.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' コントロールからフォーカスが外れた場合の処理
    ''' </summary>
    ''' <param name="s">送信元オブジェクト</param>
    ''' <param name="e">送信元オブジェクトで発生した元となるイベントデータ</param>
    ''' <remarks></remarks>
    Private Sub TB_Leave(ByVal s As Object, ByVal e As System.EventArgs)

        Dim number As Integer
        Dim isLengthRule As Boolean
        Dim limit As Integer
        Dim ctrl As TextBox = DirectCast(s, TextBox)
        ' The Tag holds the box's rule: a numeric Tag gives a numeric box with a limit, any other
        ' text makes its length the maximum character count.
        Dim tagText As String = CType(ctrl.Tag, String)

        ' Example: Tag "ABCDEFGH" is not a number, so the limit is 8 and the text "ABCDEFGHIJ"
        ' becomes "ABCDEFGH".
        If Integer.TryParse(tagText, limit) = False Then
            isLengthRule = True
            ' A TextBox wired to TB_Leave without a string Tag fails here, since tagText is then
            ' Nothing.
            limit = tagText.Length
        Else
            isLengthRule = False
        End If

        If isLengthRule Then
            ' An empty Tag gives a limit of 0, which means no truncation.
            If limit > 0 Then

                If ctrl.Text.Length > limit Then

                    ctrl.Text = ctrl.Text.Substring(0, limit)

                End If

            End If
        Else

            ' Blank or non-numeric text becomes 0, and so does a negative number; for example "-3"
            ' and "x" both end as "0".
            If Integer.TryParse(ctrl.Text, number) = False Then
                number = 0

            ElseIf number < 0 Then
                number = 0

            End If

            ' A Tag starting with "0" selects zero padding to the Tag's width with no upper clamp;
            ' with Tag "0000", "42" becomes "0042" and "123456" stays "123456".
            If ctrl.Tag.ToString.StartsWith("0") Then
                ctrl.Text = number.ToString.PadLeft(ctrl.Tag.ToString.Length, "0"c)
            Else

                ' Otherwise the Tag's value is the maximum; with Tag "999", "1500" becomes "999".
                If number > limit Then

                    number = limit

                End If

                ctrl.Text = number.ToString

            End If

        End If

        ctrl.BackColor = Color.White
        If ctrl.Name.CompareTo("TB_RankingName") = 0 Then
            RankingNameBackLabel.BackColor = Color.White
        ElseIf ctrl.Name.CompareTo("TB_RankingKeyCode") = 0 Then
            RankingKeyCodeBackLabel.BackColor = Color.White
        End If

    End Sub

    ''' <summary>
    ''' 次のコントロールにフォーカスを移す
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TB_Next_KeyPress(ByVal s As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' vbCr is the character produced by the Enter key.
        If e.KeyChar = vbCr Then
            e.Handled = True '音は消す
            ' Arguments mean forward, tab stops only, nested controls included and wrap around, so
            ' Enter on the last control moves to the first; it starts from ActiveControl rather
            ' than the sender.
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' OKボタンがクリックされた場合の処理
    ''' </summary>
    ''' <param name="s">送信元オブジェクト</param>
    ''' <param name="e">送信元オブジェクトで発生した元となるイベントデータ</param>
    ''' <remarks></remarks>
    Private Function B_OK_Click(ByVal s As Object, ByVal e As System.EventArgs) As Integer Handles OkButton.Click
        '保存
        CommitAndClose(True)

    End Function

    ''' <summary>
    ''' 初期化ボタンがクリックされた場合の処理
    ''' </summary>
    ''' <param name="s">送信元オブジェクト</param>
    ''' <param name="e">送信元オブジェクトで発生した元となるイベントデータ</param>
    ''' <remarks></remarks>
    Private Function B_Init_Click(ByVal s As Object, ByVal e As System.EventArgs) As Integer Handles InitButton.Click
        ' The two questions below are independent; the ranking question is asked whatever the
        ' answer to the first.
        Dim messRet As System.Windows.Forms.DialogResult


        'コンフィグ情報の初期化
        messRet = MessageBox.Show("設定を初期状態にしても宜しいですか？", "初期化確認", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        Select Case messRet
            Case System.Windows.Forms.DialogResult.Yes
                ' Defaults go into conf only, except the BGM volume, which is also pushed to the
                ' session and the player at once so playback matches the slider.
                conf.FrameRate = 30
                conf.BgmVolume = 50
                GlobalData.ActiveSession.BgmVolume = 50
                AudioPlayer.SetMusicVolume(50)
                AudioPlayer.UpdateBgm()
                conf.SeVolume = 50
                ' ReDim without Preserve discards the old speeds and makes a fresh array with
                ' indices 0 to 5.
                ReDim conf.GameSpeeds(5)
                conf.GameSpeeds(0) = 1
                conf.GameSpeeds(1) = 8
                conf.GameSpeeds(2) = 0
                conf.GameSpeeds(3) = 0
                conf.GameSpeeds(4) = 0
                conf.GameSpeeds(5) = 0

                conf.EnableNetConnect = True
                conf.ShowFps = False
                conf.ShowEvents = True
                conf.UseFullScreen = False
                ' Refreshes the controls from the new defaults; the ranking name and key code are
                ' not reset, so their boxes keep their values.
                Initialize()
            Case System.Windows.Forms.DialogResult.No
            Case Else
        End Select

        messRet = MessageBox.Show("ランキングデータを初期化しますか？", "ﾗﾝｷﾝｸﾞﾃﾞｰﾀ初期化確認", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        Select Case messRet
            Case System.Windows.Forms.DialogResult.Yes
                messRet = MessageBox.Show("一度処理を実行すると元に戻せません" & vbCrLf + _
                                          "初期化して本当に宜しいですか？" & vbCrLf + _
                                          "※ステージクリア情報は消えません", "ﾗﾝｷﾝｸﾞﾃﾞｰﾀ初期化確認", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
                ' Any answer other than Yes on the second confirmation leaves the function without
                ' touching the ranking data.
                Select Case messRet
                    Case System.Windows.Forms.DialogResult.Yes
                    Case Else
                        Exit Function
                End Select

                Dim rankingChanged As Boolean = False
                ' Built once so every entry gets the same text: ten zeros, a slash, the current
                ' time as yyyyMMddHHmmss, and a slash.
                Dim clearedEntry As String = "0".PadLeft(10, "0"c) & "/" & Date.Now.ToString("yyyyMMddHHmmss") & "/"
                ' Sections "0" to "9" each hold keys "00" to "99", so 1000 keys are checked.
                For sectionNo As Integer = 0 To 9
                    For entryNo As Integer = 0 To 99
                        ' The empty default makes keys that are not stored come back empty, and
                        ' those are skipped.
                        Dim entry As String = RecordCache.GetValue(sectionNo.ToString, entryNo.ToString.PadLeft(2, "0"c), "", GameSettings.RankingFilePath)
                        If entry.Length > 0 Then
                            ' An entry holding a star keeps it as its trailing character; all
                            ' others end with a full-width space instead.
                            If entry.IndexOf("☆") >= 0 Then
                                RecordCache.SetValue(sectionNo.ToString, entryNo.ToString.PadLeft(2, "0"c), clearedEntry & "☆", GameSettings.RankingFilePath, False)
                            Else
                                RecordCache.SetValue(sectionNo.ToString, entryNo.ToString.PadLeft(2, "0"c), clearedEntry & "　", GameSettings.RankingFilePath, False)
                            End If
                            rankingChanged = True
                        End If
                    Next
                Next
                ' The file is saved once after all changes, and only when at least one entry was
                ' rewritten.
                If rankingChanged Then Call RecordCache.SaveEncryptedIni(GameSettings.RankingFilePath)
            Case System.Windows.Forms.DialogResult.No
            Case Else
        End Select

    End Function

    ''' <summary>
    ''' ×ボタンが押されたときのメッセージ処理
    ''' </summary>
    ''' <param name="m">メッセージ</param>
    ''' <remarks></remarks>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' SC_CLOSE is the system command sent by the title bar close button.
        Const SC_CLOSE As Integer = &HF060

        ' &H112 is WM_SYSCOMMAND, the message carrying system menu and title bar commands.
        If m.Msg = &H112 Then
            If m.WParam.ToInt32 = SC_CLOSE Then
                '×ボタンが押された時の処理
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Me.Close()
            End If
        End If

        ' The base handler still runs, so the normal window processing for the message goes ahead
        ' after Cancel is set.
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' 決定以外で閉じた場合、試聴で変えた BGM 音量を元に戻す
    ''' </summary>
    Private Sub DialogConfigSetting_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Cancel from the close box, or any other non-OK result, undoes the live BGM change in the
        ' session.
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            GlobalData.ActiveSession.BgmVolume = orgBgmVolume
        End If
    End Sub

    Private Sub Tr_FPS_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles FpsTrackBar.Scroll
        ' Runs only on user scrolling, keeping the label in step with the bar.
        FpsMaxLabel.Text = FpsTrackBar.Value.ToString

    End Sub

    Private Sub Tr_BGMVolume_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles BgmVolumeTrackBar.Scroll

        ' Zero is shown as "Mute" rather than as a number.
        If BgmVolumeTrackBar.Value = 0 Then
            BgmValueLabel.Text = "Mute"
        Else
            BgmValueLabel.Text = BgmVolumeTrackBar.Value.ToString
        End If

        'Trackバーの値とコンフィグの値を同期
        GlobalData.ActiveSession.BgmVolume = BgmVolumeTrackBar.Value
        ' Applies the volume at once so the user hears the change while dragging; the value
        ' reaches the session as a whole only through CommitAndClose.
        AudioPlayer.SetMusicVolume(BgmVolumeTrackBar.Value)
        AudioPlayer.UpdateBgm()

    End Sub
    Private Sub Tr_SEVolume_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles SeVolumeTrackBar.Scroll

        If SeVolumeTrackBar.Value = 0 Then
            SeValueLabel.Text = "Mute"
        Else
            SeValueLabel.Text = SeVolumeTrackBar.Value.ToString
        End If

        AudioPlayer.SetEffectVolume(SeVolumeTrackBar.Value)
        ' The name is "SE_" plus 10 padded to three digits, giving "SE_010", played as a sample at
        ' the new effect volume.
        Dim seName As String = "SE_" & (10).ToString.PadLeft(3, "0"c)
        AudioPlayer.PlayEffect(seName)

    End Sub
End Class
