' Runs one battle screen. On construction it checks the data files and loads the stage's ranking.
' Once the form is shown it wires input, starts the battle and drives it from two timers.
' SpsTimer's OnGameTick steps the game in 30 logic slots per second, marked in the session's
' SteppedSlots and caught up when ticks run late. TimerFPS's OnRedrawTick repaints in FrameRate
' slots marked in DrawnSlots, and OnCanvasPaint draws every region. Fade flags and _fadeLevel
' carry the screen from black to a ready screen, into the running battle (_isBattleRunning) and
' back out, limiting input while they run. Mouse and key handlers change the selection state held
' by _controller, which painting reads back; leaving ends in SaveAndClose, which writes the
' ranking and returns to the world map.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

#Region "フィールド"

    '前画面フォーム

    'ステージファイル名

    'フレームを制御するタイマー

    'ゲームループ中（現在のフレームの処理が終わっていない）かどうか

#End Region

#Region "画面初期化"

    ''' <summary>
    ''' Runs before the form appears: it takes the window position kept in the active session and
    ''' hides the canvas, which BeginFadeOut is the code here that makes visible again.
    ''' </summary>
    Private Sub OnFormLoad(ByVal sender As Object, ByVal mea As EventArgs) Handles Me.Load

        Location = GlobalData.ActiveSession.WindowLocation
        PB_Canvas.Visible = False

    End Sub

    Private Sub OnFormShown(ByVal sender As Object, ByVal mea As EventArgs) Handles Me.Shown

        ' The layout is applied before the forced-close check, so it runs on both paths.
        Call GlobalData.WindowedLayout.ApplyLayout(Me, P_Base)
        ' _isForcedClose is set by the constructor when a data file is missing; the form then
        ' closes at once without wiring input or starting any timer, and SaveAndClose skips the
        ' ranking write.
        If _isForcedClose Then
            Call SaveAndClose()
            Exit Sub
        End If

        ' Handlers are attached only after the forced-close exit, so a form that closes at once
        ' never has them.
        AddHandler PB_Canvas.Paint, AddressOf OnCanvasPaint

        AddHandler PB_Canvas.MouseUp, AddressOf OnBoardMouseUp
        AddHandler PB_Canvas.MouseMove, AddressOf OnCanvasMouseMove
        ' Key releases are taken both on the form and on the canvas, whichever has focus, through
        ' the same OnCanvasKeyUp.
        AddHandler Me.KeyUp, AddressOf OnCanvasKeyUp
        AddHandler PB_Canvas.KeyUp, AddressOf OnCanvasKeyUp

        ' Sleep blocks the UI thread for 600 ms before the world map is hidden and the battle
        ' starts.
        Thread.Sleep(600)

        _worldMap.Hide()

        ' StartBattle runs before any timer is enabled, so no tick comes before it returns.
        Call StartBattle()

        ' One logic step per slot, from the first entry of the speed list (_speedIndex indexes
        ' GameSpeeds; Space in OnCanvasKeyUp moves it on).
        _gameSpeed = 1
        _speedIndex = 0

        ' SpsTimer drives OnGameTick, which steps the logic, and TimerFPS drives OnRedrawTick,
        ' which paints; each handler decides for itself whether its current slot is due.
        SpsTimer.Enabled = True
        TimerFPS.Enabled = True

        ' SpsCheckTimer runs only when the session shows rates, and OnCanvasPaint draws the rate
        ' text only while it is enabled.
        If GlobalData.ActiveSession.ShowFps Then
            SpsCheckTimer.Enabled = True
        Else
            SpsCheckTimer.Enabled = False
        End If

        'ウインドウ関連のフラグを初期化
        _isInputBlocked = False
        ' OnGameTick sets _isInGameLoop again for a due slot and clears it at the end of every
        ' tick within the second.
        _isInGameLoop = True
        _isRedrawing = False
    End Sub

#End Region

#Region "画面終了"

    ''' <summary>
    ''' Writes the ranking back and returns to the world map. A forced close skips the write, since
    ''' the constructor may exit before _rankingEntries is set.
    ''' </summary>
    Private Sub SaveAndClose()

        ' _isLeaving is cleared first, so the fade-out branch of OnGameTick, which calls this
        ' method while _isLeaving holds, does not call it again on later steps.
        _isLeaving = False

        ' This form stays on top while the ranking is written and the world map is prepared;
        ' TopMost then passes to the world map before this form closes, so the world map is in
        ' front when this one disappears.
        TopMost = True

        If Not _isForcedClose Then
            Dim changed As Boolean = False
            Dim joined As String = ""
            ' Entries are joined from index 1, because the constructor prefixed the stored text
            ' with a comma and element 0 is empty: stored "a,b" became ",a,b", split to {"", "a",
            ' "b"}, and joins back to "a,b".
            For i As Integer = 1 To _rankingEntries.Length - 1
                If i > 1 Then
                    joined &= ","
                End If
                joined &= _rankingEntries(i)
            Next
            ' A ranking with no entries joins to empty text, and nothing is written.
            If joined.Length > 0 Then
                ' The entry key is the stage number padded to two digits, for example 3 gives
                ' "03", under the _areaNo section. The file is saved only when the joined text
                ' differs from the stored one.
                If joined.CompareTo(RecordCache.GetValue(_areaNo.ToString, _stageNo.ToString.PadLeft(2, "0"c), "", GameSettings.RankingFilePath)) <> 0 Then
                    Call RecordCache.SetValue(_areaNo.ToString, _stageNo.ToString.PadLeft(2, "0"c), joined, GameSettings.RankingFilePath, False)
                    changed = True
                End If
            End If
            If changed Then
                ' The ranking file is written only when the entry for this stage actually changed.
                Call RecordCache.SaveEncryptedIni(GameSettings.RankingFilePath)
            End If
        End If
        ' In full screen the stored window position is left alone, so the next windowed form opens
        ' where the last windowed one was.
        If Not GlobalData.ActiveSession.UseFullScreen Then
            GlobalData.ActiveSession.WindowLocation = Me.Location
        End If
        ' The world map reloads its stage entries and starts its fade-in before it becomes visible
        ' and is drawn with Update.
        _worldMap.LoadStageEntries()
        _worldMap.BeginFadeIn()

        _worldMap.Visible = True
        _worldMap.Update()
        ' The two 300 ms sleeps block the UI thread, first while the world map is drawn and then
        ' while it sits on top. Close and Dispose follow the second, and the world map's TopMost
        ' is cleared only after this form has closed.
        Thread.Sleep(300)
        TopMost = False
        _worldMap.TopMost = True

        Thread.Sleep(300)
        Me.Close()
        _worldMap.TopMost = False
        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Setting _isForcedClose first makes SaveAndClose skip the ranking write, as for a missing
    ''' file.
    ''' </summary>
    Public Sub ForceClose()
        _isForcedClose = True
        Call SaveAndClose()
    End Sub

    ''' <summary>
    ''' Fading out raises _fadeLevel toward 255 and shows the hidden canvas first. When leaving, the
    ''' music fades out and the form closes after the fade.
    ''' </summary>
    Public Sub BeginFadeOut()

        ' The canvas hidden in OnFormLoad becomes visible here, so the fade-out is drawn even if
        ' nothing showed it before.
        If PB_Canvas.Visible = False Then PB_Canvas.Visible = True

        'フェードアウト
        _isFadingFromBlack = False
        ' Setting _isFadingToBlack makes OnGameTick raise _fadeLevel on each step and limits
        ' clicks, hover and keys in the handlers below; clearing _isFadingFromBlack stops a
        ' fade-in that is still running.
        _isFadingToBlack = True
        Call RepaintCanvas()

        ' Only a leaving fade-out changes the music; OnGameTick also waits for AudioPlayer to
        ' report nothing playing before it closes the form.
        If _isLeaving Then
            AudioPlayer.PlayBgm(-3)
        End If
    End Sub

#End Region

#Region "コンストラクタ"

    'コンストラクタ
    Public Sub New(ByRef ptWorldMap As WorldMapForm, ByVal ptAreaNumber As Integer, ByVal ptStageNumber As Integer)

        ' フレームの発生を厳密制御するためのタイマー
        _frameClock = New System.Diagnostics.Stopwatch
        ' The stopwatches time the logic slots (_frameClock), the paint slots (_fpsClock) and the
        ' rate display (_fpsStopwatch); none is started here.
        _fpsStopwatch = New System.Diagnostics.Stopwatch
        _fpsClock = New System.Diagnostics.Stopwatch

        Me._isForcedClose = False
        Me._fadeHoldCount = 0
        ' _fadeLevel 255 is full black; the fade-in counts down from here, and the ready screen
        ' holds at 127.
        Me._fadeLevel = 255
        Me._blinkAlpha = 0

        Me._readyUnitLeft = 0
        Me._readyUnitRight = 0

        ' _scrollOffset and _scrollStep drive the ready-screen scroll in OnGameTick; a click on
        ' widget 27 resets the step so the scroll reaches 576.
        Me._scrollOffset = 0
        Me._scrollStep = 1
        Me._bobPhase = 0
        Me._bobCounter = 0
        ' _bobPhase, _bobCounter and _bobDirection drive the ready-screen bobbing cycle that
        ' OnGameTick advances.
        Me._bobDirection = True

        ' These styles are set before InitializeComponent; OptimizedDoubleBuffer with
        ' AllPaintingInWmPaint makes WinForms paint the form through a back buffer.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.CacheText, True)

        Call InitializeComponent()

        Me._worldMap = ptWorldMap

        '描画領域
        Me._panelWindow = New RectHolder()
        Me._gameWindow = New RectHolder()

        Me._panelSlot1 = New RectHolder()
        Me._panelSlot2 = New RectHolder()
        Me._panelSlot3 = New RectHolder()
        Me._panelGauge = New RectHolder()
        Me._panelMessage = New RectHolder()

        'エリア情報を更新
        Call Me._panelWindow.SetBounds(0, 0, 800, 600)
        ' The canvas is 800×600. The game window is a 576 square at (12, 12), 18 cells of 32
        ' pixels, which matches the cell mapping in OnBoardMouseUp. The right column at X 594 is
        ' 200 wide and holds three 132-high unit panels at Y 12, 148 and 284 with 4-pixel gaps,
        ' then the 20-high gauge at 420 and the 144-high message panel at 444, which ends at 588.
        Call Me._gameWindow.SetBounds(12, 12, 576, 576)
        Call Me._panelSlot1.SetBounds(594, 12, 200, 132)
        Call Me._panelSlot2.SetBounds(594, 148, 200, 132)
        Call Me._panelSlot3.SetBounds(594, 284, 200, 132)
        Call Me._panelGauge.SetBounds(594, 420, 200, 20)
        Call Me._panelMessage.SetBounds(594, 444, 200, 144)

        'ステージ情報
        Me._gameNo = 1

        Me._areaNo = ptAreaNumber
        Me._stageNo = ptStageNumber

        ' Area number followed by the two-digit stage number. For example, 1 and 5 give "105",
        ' which selects Stage105.sgf.
        Me._stageKey = ptAreaNumber.ToString & ptStageNumber.ToString.PadLeft(2, "0"c)

        'ステージ情報ファイル
        Me._stageFilePath = Path.Combine(GameSettings.DataFolder, "Stage" & Me._stageKey & ".sgf")

        Dim rankingList As System.Collections.ArrayList
        Dim savedRanking As String

        Dim missingFiles As String = ""

        'ファイルが存在しない場合
        If System.IO.File.Exists(Me._stageFilePath) = False Then
            ' Each missing file adds its own line, so one message lists all of them.
            missingFiles &= "ステージファイル　" & Me._stageFilePath & vbCrLf
        End If

        If System.IO.File.Exists(GameSettings.CommanderFilePath) = False Then
            missingFiles &= "コマンダーファイル　" & GameSettings.CommanderFilePath & vbCrLf
        End If

        If System.IO.File.Exists(GameSettings.UnitFilePath) = False Then
            missingFiles &= "ユニットファイル" & GameSettings.UnitFilePath & vbCrLf
        End If

        ' All missing files are reported in one message. The constructor stops before the ranking
        ' and frame settings are set, and the form closes once it is shown.
        If missingFiles.Length > 0 Then
            MessageBox.Show("ゲームを構成するファイルが見つかりません" & vbCrLf & vbCrLf & missingFiles, "エラー：ファイルが存在しません", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            _isForcedClose = True
            Exit Sub
        End If

        ' The stored ranking is read under the same section and key that SaveAndClose writes:
        ' _areaNo, and the stage number padded to two digits.
        savedRanking = RecordCache.GetValue(Me._areaNo.ToString, Me._stageNo.ToString.PadLeft(2, "0"c), "", GameSettings.RankingFilePath)
        ' Non-empty text gets a leading comma, so entries start at index 1 of the split, the
        ' layout SaveAndClose expects; empty text splits to one empty element, and the loops over
        ' entries then do nothing.
        If savedRanking.Length = 0 Then
            savedRanking = ""
        Else
            savedRanking = "," & savedRanking
        End If

        Me._rankingEntries = Split(savedRanking, ",")

        rankingList = New System.Collections.ArrayList
        For i As Integer = 1 To _rankingEntries.Length - 1
            ' Each entry is split on "/": fields(0) is the score, fields(1) a number shown through
            ' the 0000/00/00 00:00:00 pattern (12345678901234 shows as 1234/56/78 90:12:34), and
            ' fields(2) is shown as text.
            Dim fields As String() = Split(_rankingEntries(i), "/")

            ' A non-numeric score leaves 0 and, like any score at or below 0, skips the entry. The
            ' rank shown is the entry's position i, so a skipped entry leaves a gap in the
            ' numbering.
            Dim score As Integer = 0
            Integer.TryParse(fields(0), score)
            If score > 0 Then
                ' An entry with fewer than three fields, or with a fields(1) that Long.Parse
                ' rejects, throws inside the Try and is dropped without a message.
                Try
                    ' Rank and score are padded to 2 and 10 characters and made full-width with
                    ' StrConv, so the columns line up in the fixed-width font; rank 1 becomes
                    ' full-width " 1" followed by "位".
                    rankingList.Add(StrConv(i.ToString.PadLeft(2, " "c), VbStrConv.Wide) & "位　" & StrConv(score.ToString.PadLeft(10, " "c), VbStrConv.Wide) & "点" & fields(2) & "　" & Long.Parse(fields(1)).ToString("0000/00/00 00:00:00"))
                Catch ex As Exception
                End Try
            End If

        Next


        ' _rankingLines is set only when at least one entry survived; otherwise it keeps its prior
        ' value.
        If rankingList.Count > 0 Then
            Me._rankingLines = rankingList.ToArray(GetType(String))
        Else
            rankingList = Nothing
        End If

        ' A rate of 30 or more, or of zero or below, becomes 30 and is written back to the
        ' session; 33.333… ms is 1000 / 30. A rate of 20 gives 50 ms per paint slot, and
        ' OnRedrawTick then uses 20 slots per second.
        If GlobalData.ActiveSession.FrameRate >= 30 OrElse GlobalData.ActiveSession.FrameRate <= 0 Then
            'フレームレートが30以上の場合、常に30とする
            GlobalData.ActiveSession.FrameRate = 30
            Me._msPerDraw = 33.333333333333336

        Else
            Me._msPerDraw = 1000 / GlobalData.ActiveSession.FrameRate
        End If

    End Sub

#End Region

#Region "サブルーチン"

    Private Function ComputeSaveHash() As String

        ' The two-digit suffix is the only part of the source text that depends on whether the
        ' stage was cleared.
        Dim suffix As String = "00"
        If Me._isStageCleared = True Then
            suffix = "99"
        End If

        ' Integers passed to CStr become digit text. Chapter 1 adds "01" and 250 from GetAp adds
        ' "0000000250"; a win changes only the last two digits.
        Dim source As String = CStr(39) & CStr(39) & Me._gameNo.ToString.PadLeft(2, "0"c) & Me._controller.GetAp().ToString.PadLeft(10, "0"c) & Me._stageKey & CStr(46) & CStr(49) & suffix

        ' SHA-512 of the UTF-8 text gives 64 bytes, and "x2" writes each byte as two lowercase hex
        ' digits, so the result is 128 characters.
        Dim sha As SHA512Managed = New SHA512Managed()

        Dim hashBytes() As Byte = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(source))

        Dim builder As StringBuilder = New StringBuilder()

        For Each hashByte As Byte In hashBytes
            builder.Append(hashByte.ToString("x2"))
        Next

        Return builder.ToString()
    End Function

    'キャンバスを初期化する
    Private Sub RepaintCanvas()
        ' Refresh invalidates the canvas and paints it at once, so OnCanvasPaint runs inside this
        ' call; OnRedrawTick relies on this when it sets _isRedrawing around the call.
        PB_Canvas.Refresh()
    End Sub

    ''' <summary>
    ''' The battle's controls are the canvas clicks and the speed key, both stopped by
    ''' _isInputBlocked; they are turned off when a battle ends.
    ''' </summary>
    Private Sub SetControlsEnabled(ByVal enabled As Boolean)
        ' Only the flag changes; each handler checks it for itself.
        Me._isInputBlocked = Not enabled
    End Sub

#End Region

#Region "イベント"

    Private Sub OnGameTick(ByVal sender As Object, ByVal e As EventArgs) Handles SpsTimer.Tick

        ' Nothing is stepped until _frameClock runs, and it is not started in the code here.
        If Me._frameClock.IsRunning = False Then
            Exit Sub
        End If

        ' When a second has passed, every SteppedSlots mark is cleared and the clock restarts.
        ' That tick steps nothing, and _framesThisSecond restarts at 1.
        If Me._frameClock.ElapsedMilliseconds >= 1000 Then

            '初期化してやり直し
            For i As Integer = 0 To GlobalData.ActiveSession.SteppedSlots.Length - 1
                GlobalData.ActiveSession.SteppedSlots(i) = False
            Next

            Call Me._frameClock.Reset()
            Call Me._frameClock.Start()

            Me._framesThisSecond = 1

        Else
            '次に処理可能な時間がきていれば処理する
            Dim frameIndex As Integer = CType(Me._frameClock.ElapsedMilliseconds / Me._msPerTick, Integer)
            ' A slot already marked, by an earlier tick or by OnCanvasPaint, is not stepped again.
            If frameIndex < 30 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex) = False Then

                Me._isInGameLoop = True

                If Not P_Base.Visible Then P_Base.Visible = True

                '飛び越えた分のタイマーフレームの処理を追いつくまでする
                Dim skippedFrames As Integer = 0
                ' Up to four unmarked slots just before the current one are caught up, checked
                ' newest first and stopping at the first marked one. For slot 5 with slots 4 and 3
                ' unmarked and slot 2 marked, skippedFrames is 2 and the loop below makes three
                ' passes; an unmarked slot more than four behind stays unstepped.
                If frameIndex > 0 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex - 1) = False Then
                    skippedFrames += 1
                    GlobalData.ActiveSession.SteppedSlots(frameIndex - 1) = True
                    If frameIndex > 1 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex - 2) = False Then
                        skippedFrames += 1
                        GlobalData.ActiveSession.SteppedSlots(frameIndex - 2) = True
                        If frameIndex > 2 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex - 3) = False Then
                            skippedFrames += 1
                            GlobalData.ActiveSession.SteppedSlots(frameIndex - 3) = True
                            If frameIndex > 3 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex - 4) = False Then
                                skippedFrames += 1
                                GlobalData.ActiveSession.SteppedSlots(frameIndex - 4) = True
                            End If
                        End If
                    End If
                End If


                ' Each pass stands for one slot and runs _gameSpeed logic steps, so at speed 2 a
                ' tick that catches up two slots runs six steps.
                For catchUp As Integer = 0 To skippedFrames

                    ' _gameSpeed sets how many logic steps one slot performs; it is 1 once the form is
                    ' shown.
                    For stepNo As Integer = 1 To Me._gameSpeed

                        ' The battle itself only advances while input is not blocked and _isBattleRunning
                        ' is set, which first happens when the opening fade-in reaches zero.
                        If Me._isInputBlocked = False AndAlso Me._isBattleRunning Then

                            ' PlayedSounds and DefeatCount are reset at the start of each step, so
                            ' DefeatCount below counts only the defeats of this step.
                            Me._controller.PlayedSounds.Clear()
                            Me._controller.DefeatCount = 0

                            Call Me.ProcessEvent()

                            Call Me._controller.CompactQueues()

                            ' Units and enemies act only while the gauge is above zero; at zero,
                            ' the step only checks for the end of the stage below.
                            If Me._controller.GetGauge() > 0 Then
                                Call Me.UpdateSquadUnits()
                                Call Me.ApplyPlacementEffects()

                                Call Me.UpdateEnemies(-1)
                                Call Me.ApplyCommanderBonuses()
                            End If

                            ' With a wave index of zero or more, waves advance while the gauge
                            ' lasts and the stage ends only at gauge zero. The Else branch, taken
                            ' when _waveIndex is negative, also ends the stage once no living
                            ' enemy is ready.
                            If Me._waveIndex >= 0 Then
                                If Me._controller.GetGauge() > 0 Then
                                    Call Me.AdvanceWave()
                                End If
                                If Me._controller.DefeatCount > 0 Then

                                    ' The hit volume grows with the defeats of the step: 2 + 2 ×
                                    ' DefeatCount, capped at 30, so 3 defeats give 8 and 14 or
                                    ' more give 30. The gauge advances by the same count, which is
                                    ' shown as a negative change.
                                    Dim soundLevel As Integer = 2 + Me._controller.DefeatCount * 2
                                    If soundLevel > 30 Then
                                        soundLevel = 30
                                    End If
                                    Me._controller.PlayHitSound(soundLevel)

                                    Me._controller.AdvanceGauge(Me._controller.DefeatCount)
                                    Me._controller.ShowGaugeDelta(-Me._controller.DefeatCount)
                                End If

                                ' At gauge zero the stage ends only when no script is running. If
                                ' _hasLoseEvent is set, the _loseEventLine script is loaded once
                                ' instead and the flag is cleared, so the end waits for that
                                ' script.
                                If Me._controller.GetGauge() = 0 Then
                                    If Not Me._hasLoseEvent Then
                                        If Me._eventScript._statements Is Nothing Then
                                            Me._isInputBlocked = True
                                            Call Me.FinishBattle()
                                        End If
                                    Else
                                        Me._eventScript.LoadLine(Me._loseEventLine)
                                        Me._hasLoseEvent = False
                                    End If
                                End If
                            Else
                                ' This branch handles defeats and gauge zero the same way as the
                                ' wave branch above.
                                If Me._controller.DefeatCount > 0 Then

                                    Dim soundLevel As Integer = 2 + Me._controller.DefeatCount * 2
                                    If soundLevel > 30 Then
                                        soundLevel = 30
                                    End If
                                    Me._controller.PlayHitSound(soundLevel)
                                    Me._controller.AdvanceGauge(Me._controller.DefeatCount)
                                    Me._controller.ShowGaugeDelta(-Me._controller.DefeatCount)
                                End If

                                If Me._controller.GetGauge() = 0 Then
                                    If Not Me._hasLoseEvent Then
                                        If Me._eventScript._statements Is Nothing Then
                                            Me._isInputBlocked = True
                                            Call Me.FinishBattle()
                                        End If
                                    Else
                                        Me._eventScript.LoadLine(Me._loseEventLine)
                                        Me._hasLoseEvent = False
                                    End If
                                End If

                                ' A stage without waves is won when no living enemy is ready, no
                                ' script runs and the controller's messages are finished. If
                                ' _hasClearEvent is set, the _clearEventLine script is loaded once
                                ' instead and the flag is cleared, so the end waits for that
                                ' script.
                                Dim hasReadyUnit As Boolean = False
                                For i As Integer = 0 To Me._enemies.Length - 1
                                    If Me._enemies(i).IsAlive() Then
                                        If Me._enemies(i).IsReady Then
                                            hasReadyUnit = True
                                            Exit For
                                        End If
                                    End If

                                Next
                                If hasReadyUnit = False Then
                                    If Me._eventScript._statements Is Nothing AndAlso Me._controller.AreMessagesFinished() Then
                                        If Not Me._hasClearEvent Then
                                            If Me._eventScript._statements Is Nothing Then
                                                Me._isInputBlocked = True
                                                Call Me.FinishBattle()
                                            End If
                                        Else
                                            Me._eventScript.LoadLine(Me._clearEventLine)
                                            Me._hasClearEvent = False
                                        End If


                                    End If
                                End If
                            End If

                            ' _blinkAlpha is read from the controller on each running step and
                            ' becomes the alpha of the selection outline in DrawUnitPanel.
                            Me._blinkAlpha = Me._controller.GetAnimationValue()

                            Call Me._controller.AdvanceFrame()

                            If Me._controller.IsShaking() Then
                                Me._controller.TickShake()

                            End If

                        End If

                        ' _levelStep rises by 8 per step while _currentLevel differs from
                        ' _targetLevel. Past 255 it is held at 255 and _currentLevel takes the
                        ' target, after which it falls by 8 per step to 0. From 0, the rise takes
                        ' 32 steps (8 × 32 = 256).
                        If Me._currentLevel <> Me._targetLevel Then
                            Me._levelStep += 8
                            If Me._levelStep > 255 Then
                                Me._levelStep = 255
                                Me._currentLevel = Me._targetLevel
                            End If
                        Else
                            If Me._levelStep > 0 Then
                                Me._levelStep -= 8
                                If Me._levelStep < 0 Then
                                    Me._levelStep = 0
                                End If
                            End If
                        End If

                        ' Fade-in lowers _fadeLevel by 8 per step. From 255 it lands exactly on
                        ' 127 after 16 steps, where it holds before the battle starts until a
                        ' click moves it on.
                        If Me._isFadingFromBlack Then
                            ' While the ready screen holds at 127, the offset is pulled back to
                            ' 177 here on each step, before the not-running block below adds
                            ' _scrollStep again.
                            If Me._isBattleRunning = False AndAlso Me._fadeLevel = 127 Then
                                If Me._scrollOffset >= 177 Then
                                    Me._scrollOffset = 177
                                End If

                            Else
                                Me._fadeLevel -= 8
                            End If

                            ' Below zero the fade-in ends, the battle starts running (_isBattleRunning)
                            ' and the level is clamped to 0.
                            If Me._fadeLevel < 0 Then
                                Me._isFadingFromBlack = False
                                Me._isBattleRunning = True

                                Me._fadeLevel = 0
                                ' The battle music starts as the fade-in ends, in the same step
                                ' that sets _isBattleRunning.
                                Call AudioPlayer.PlayBgm(-2)

                            End If
                        ElseIf Me._isFadingToBlack Then
                            ' Fade-out raises _fadeLevel by 8 up to 255. When leaving (_isLeaving),
                            ' it then waits at least 30 steps and until no audio plays before
                            ' returning to the world map.
                            Me._fadeLevel += 8
                            If Me._fadeLevel > 255 Then
                                Me._fadeLevel = 255

                                If Me._isLeaving Then
                                    Me._fadeHoldCount += 1
                                    If Me._fadeHoldCount >= 30 AndAlso AudioPlayer.GetPlayingCount() = 0 Then
                                        Call Me.SaveAndClose()

                                    End If

                                Else
                                    ' A fade-out that is not leaving stops at full black and stays
                                    ' there.
                                    Me._isFadingToBlack = False
                                End If

                            End If
                        End If


                        ' Before the battle runs, the ready screen animates. Every 8 steps
                        ' _bobPhase moves one way and turns at the ends, giving 0, 1, 2, 1, 0, 1,
                        ' 2, …, while the scroll grows by _scrollStep; both scroll branches add
                        ' the same step.
                        If Me._isBattleRunning = False Then

                            Me._bobCounter += 1
                            If Me._bobCounter >= 8 Then
                                Me._bobCounter = 0
                                If Me._bobDirection Then
                                    Me._bobPhase += 1
                                    If Me._bobPhase > 2 Then
                                        Me._bobDirection = False
                                        Me._bobPhase = 1
                                    End If
                                Else
                                    Me._bobPhase -= 1
                                    If Me._bobPhase < 0 Then
                                        Me._bobDirection = True
                                        Me._bobPhase = 1
                                    End If
                                End If
                            End If

                            If Me._fadeLevel < 127 Then
                                Me._scrollOffset += Me._scrollStep
                            Else
                                Me._scrollOffset += Me._scrollStep

                            End If


                            ' Before the battle runs, the controller's frame still advances, here
                            ' instead of in the running block.
                            Call Me._controller.AdvanceFrame()
                        End If


                        ' The result screen keeps the controller's queues, frame and shake
                        ' advancing whether or not the running block ran.
                        If Me._isResultScreen Then
                            Me._controller.CompactQueues()
                            Call Me._controller.AdvanceFrame()

                            If Me._controller.IsShaking() Then
                                Me._controller.TickShake()

                            End If

                        End If

                        ' Both counters grow once per logic step, not once per tick;
                        ' _framesThisSecond restarts at 1 on the one-second reset.
                        Me._framesThisSecond += 1
                        Me._stepsThisSecond += 1
                    Next
                    ' The current slot is marked after each pass, including catch-up passes, whose
                    ' older slots were marked above.
                    GlobalData.ActiveSession.SteppedSlots(frameIndex) = True
                Next
            End If
            ' Cleared at the end of every tick within the second, whether or not a slot was due.
            Me._isInGameLoop = False
        End If

    End Sub

    Private Sub OnRedrawTick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerFPS.Tick
        ' Paint pacing mirrors OnGameTick with its own clock and DrawnSlots, but there are
        ' FrameRate slots (at most 30) of _msPerDraw each. At 20 per second, 525 ms gives 10.5,
        ' which CType rounds to slot 10.
        If Me._fpsClock.ElapsedMilliseconds >= 1000 Then
            'フレームコンテンツを初期化

            For i As Integer = 0 To GlobalData.ActiveSession.DrawnSlots.Length - 1
                GlobalData.ActiveSession.DrawnSlots(i) = False
            Next

            Call Me._fpsClock.Reset()
            Call Me._fpsClock.Start()

        Else
            '次に描画可能な時間がきていれば描画する
            Dim frameIndex As Integer = CType(Me._fpsClock.ElapsedMilliseconds / Me._msPerDraw, Integer)
            If frameIndex < GlobalData.ActiveSession.FrameRate AndAlso GlobalData.ActiveSession.DrawnSlots(frameIndex) = False Then

                '描画中フラグ
                Me._isRedrawing = True
                Call Me.RepaintCanvas()
                Me._isRedrawing = False

                ' The music is updated once per painted slot, so its updates follow the draw rate.
                Call AudioPlayer.UpdateBgm()
                Me._drawsThisSecond += 1

                GlobalData.ActiveSession.DrawnSlots(frameIndex) = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' The region tag of a canvas point and the point in that region's coordinates, for clicks
    ''' and hover alike.
    ''' </summary>
    Private Function MapToRegion(ByVal mea As System.Windows.Forms.MouseEventArgs, ByRef tag As Integer) As Point
        Dim cmdPoint As Point

        ' Regions are tested in this order, and the bounds set in the constructor do not overlap,
        ' so each point matches at most one. The tags are 2 for the game window, 5–7 for the unit
        ' panels, 4 for the gauge, 3 for the message panel and 1 for anywhere else.
        If Me._gameWindow.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._gameWindow.Bounds.X, mea.Y - Me._gameWindow.Bounds.Y)
            tag = 2
        ElseIf Me._panelSlot1.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._panelSlot1.Bounds.X, mea.Y - Me._panelSlot1.Bounds.Y)
            tag = 5
        ElseIf Me._panelSlot2.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._panelSlot2.Bounds.X, mea.Y - Me._panelSlot2.Bounds.Y)
            tag = 6
        ElseIf Me._panelSlot3.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._panelSlot3.Bounds.X, mea.Y - Me._panelSlot3.Bounds.Y)
            tag = 7
        ElseIf Me._panelGauge.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._panelGauge.Bounds.X, mea.Y - Me._panelGauge.Bounds.Y)
            tag = 4
        ElseIf Me._panelMessage.Bounds.Contains(mea.Location) Then
            cmdPoint = New Point(mea.X - Me._panelMessage.Bounds.X, mea.Y - Me._panelMessage.Bounds.Y)
            tag = 3
        Else
            ' Outside every region, the point keeps its default value, (0, 0).
            cmdPoint = New Point(cmdPoint.X, cmdPoint.Y)
            tag = 1
        End If
        Return cmdPoint
    End Function

    Private Sub OnBoardMouseUp(ByVal sender As Object, ByVal mea As System.Windows.Forms.MouseEventArgs)

        'クリック位置を調べる
        Dim tag As Integer
        Dim cmdPoint As Point = Me.MapToRegion(mea, tag)

        ' During a fade, only the ready screen takes clicks: widget 27 moves the intro on and
        ' widget 28 leaves. A click during a fade-out after the battle has run does nothing.
        If Me._isFadingFromBlack OrElse Me._isFadingToBlack Then

            If Not Me._isBattleRunning Then
                If Me._controller.TestWidgetHit(27, cmdPoint) Then
                    ' The first click skips the fade-in to the hold at 127, with the scroll at
                    ' 177. Later clicks lower the level by 8 and size _scrollStep so the scroll
                    ' covers the rest of 576 in about the steps the fade-in still needs: at 119,
                    ' (576 − 177) \ (119 \ 8) = 399 \ 14 = 28 per step. Below 8, the whole
                    ' remainder goes in one step.
                    If Me._fadeLevel > 127 Then
                        Me._fadeLevel = 127
                        Me._scrollOffset = 177
                    Else
                        Me._fadeLevel -= 8
                        If Me._fadeLevel < 8 Then
                            Me._scrollStep = 576 - Me._scrollOffset

                        Else
                            Me._scrollStep = (576 - Me._scrollOffset) \ (Me._fadeLevel \ 8)

                        End If
                    End If
                ElseIf Me._controller.TestWidgetHit(28, cmdPoint) Then
                    ' Leaving: fade out and then close. Disabling the form stops further clicks
                    ' during the fade.
                    Call CloseRankingBrowser()

                    Me._isLeaving = True
                    Call BeginFadeOut()
                    Me.Enabled = False
                    Exit Sub
                End If
                Exit Sub
            End If
            Exit Sub
        End If

        ' A right click backs out one level. In the message panel during phase 2, a chosen row is
        ' cleared first, then the unit list or the class-up list is closed; every other right
        ' click returns to phase 0.
        If mea.Button = Windows.Forms.MouseButtons.Right Then
            Select Case tag
                Case 3
                    Select Case _controller.GetPhase()
                        Case 2
                            If Not Me._squadUnits(Me._controller.GetSelectedIndex()).IsDeployed() Then
                                If Me._controller.GetSubIndex() = -1 Then
                                    Me._controller.SetPhase(0)
                                Else
                                    Me._controller.SetSubIndex(-1)
                                End If
                                Exit Sub
                            Else
                                If Me._controller.IsClassUpOpen() Then
                                    If Me._controller.GetSubIndex() = -1 Then
                                        Me._controller.SetClassUpOpen(False)
                                    Else
                                        Me._controller.SetSubIndex(-1)
                                    End If
                                    Exit Sub
                                End If
                            End If
                    End Select


            End Select

            Me._controller.SetPhase(0)
            Exit Sub
        End If

        Select Case tag
            Case 2
                ' With input blocked, the game window shows the result screen (_isBattleOver) or
                ' the pause screen, and its clicks go to widgets 24, 25 and 26, whose meaning
                ' depends on the page.
                If Me._isInputBlocked Then
                    If Me._isBattleOver = True Then
                        If Me._isRankingPage = True Then

                            ' On the ranking page, widget 26 toggles the ranking browser only when
                            ' _canShowRanking and network use both allow it. Widget 24 starts the
                            ' battle again, and 25 leaves, fading out from 180, which passes 255
                            ' in 10 steps.
                            If Me._canShowRanking AndAlso GlobalData.ActiveSession.EnableNetConnect AndAlso Me._controller.TestWidgetHit(26, cmdPoint) Then

                                If _browser Is Nothing Then
                                    Call ShowRankingBrowser()
                                Else
                                    Call CloseRankingBrowser()
                                End If


                            ElseIf Me._controller.TestWidgetHit(24, cmdPoint) Then
                                Call StartBattle()
                                Me._isInputBlocked = False
                                Exit Sub
                            ElseIf Me._controller.TestWidgetHit(25, cmdPoint) Then
                                Call CloseRankingBrowser()

                                Me._isLeaving = True
                                Me._fadeLevel = 180
                                Call BeginFadeOut()
                                Exit Sub
                            End If
                        Else
                            ' On the first result page, widget 26 opens the ranking page. When
                            ' there is a ranking to show, the three buttons are laid out in a row
                            ' from widget 24's rectangle, moved 92 left and then 180 apart: a
                            ' rectangle at X 300 gives 208, 388 and 568. Otherwise the buttons
                            ' return to their default rectangles.
                            If Me._controller.TestWidgetHit(26, cmdPoint) Then
                                Me._isRankingPage = True
                                If Me._canShowRanking Then
                                    Dim buttonRect As Rectangle = Me._controller.GetWidgetRect(24)
                                    buttonRect.X -= 92
                                    Call Me._controller.SetWidgetRect(24, buttonRect, 2)
                                    buttonRect.X += 180
                                    Call Me._controller.SetWidgetRect(25, buttonRect, 2)
                                    buttonRect.X += 180
                                    Call Me._controller.SetWidgetRect(26, buttonRect, 2)
                                Else
                                    Me._controller.RestoreWidget(24)
                                    Me._controller.RestoreWidget(25)
                                    Me._controller.RestoreWidget(26)
                                End If


                            End If
                        End If
                    Else
                        ' On the pause screen, widget 24 resumes after restoring the buttons the
                        ' ranking page may have moved and closing the browser; 25 leaves and
                        ' disables the form for the fade; 26 starts the battle again.
                        If Me._controller.TestWidgetHit(24, cmdPoint) Then
                            Me._controller.RestoreWidget(24)
                            Me._controller.RestoreWidget(25)
                            Me._controller.RestoreWidget(26)
                            Call CloseRankingBrowser()
                            Me._isInputBlocked = False
                            Exit Sub
                        ElseIf Me._controller.TestWidgetHit(25, cmdPoint) Then
                            Call CloseRankingBrowser()

                            Me._isLeaving = True
                            Me._fadeLevel = 180
                            Call BeginFadeOut()
                            Me.Enabled = False
                            Exit Sub
                        ElseIf Me._controller.TestWidgetHit(26, cmdPoint) Then
                            Call StartBattle()
                            Me._isInputBlocked = False
                            Exit Sub
                        End If

                    End If
                Else
                    ' The point is mapped to a 32-pixel cell by rounding |X − 16| / 32 to the
                    ' nearest integer, ties to even. X 100 gives 2.625, so cell 3, and X 40 gives
                    ' 0.75, cell 1; away from ties this equals X \ 32, and Math.Abs keeps points
                    ' left of 16 in cell 0.
                    Dim cellX As Integer = CType(Math.Abs((cmdPoint.X - 16) / 32), Integer)
                    Dim cellY As Integer = CType(Math.Abs((cmdPoint.Y - 16) / 32), Integer)
                    If cellX < Me._cellGrid.GetLength(0) Then
                        If cellY < Me._cellGrid.GetLength(1) Then
                            ' With a deployed squad unit selected in phase 2, a game-window click
                            ' targets a cell for it, and the click ends whether or not
                            ' TryTargetCell succeeds.
                            If Me._controller.GetPhase() = 2 AndAlso Me._squadUnits(Me._controller.GetSelectedIndex()).IsDeployed() Then
                                If Not Me._squadUnits(Me._controller.GetSelectedIndex()).HasBuff(0) Then
                                    If Me._controller.TryTargetCell(Me._squadUnits(Me._controller.GetSelectedIndex()), Me._commanders(Me._squadUnits(Me._controller.GetSelectedIndex()).GetCommanderIndex()), Me._cellGrid, cellX, cellY) Then
                                        Me._controller.SetPhase(0)
                                    End If
                                Else
                                    ' A unit with buff 0 may still target once its buff-0 timer
                                    ' rounds up to at most 3 × 300: ceiling(700 / 300) = 3 passes,
                                    ' but ceiling(901 / 300) = 4 does not. On success,
                                    ' TryApplyStun(-1) is called on the unit before the phase
                                    ' resets.
                                    Dim remainingTurns As Integer = CType(Math.Ceiling(Me._squadUnits(Me._controller.GetSelectedIndex()).GetBuffTimer(0) / 300), Integer)
                                    If remainingTurns <= 3 Then
                                        If Me._controller.TryTargetCell(Me._squadUnits(Me._controller.GetSelectedIndex()), Me._commanders(Me._squadUnits(Me._controller.GetSelectedIndex()).GetCommanderIndex()), Me._cellGrid, cellX, cellY) Then
                                            Me._squadUnits(Me._controller.GetSelectedIndex()).TryApplyStun(-1)
                                            Me._controller.SetPhase(0)
                                        End If
                                    End If
                                End If

                                Exit Sub
                            End If
                            ' Otherwise the click selects what is on the cell. A locked cell
                            ' selects its source squad unit unless that unit is moving, and an
                            ' occupied cell selects one occupant picked at random, in phase 3.
                            If Me._cellGrid(cellX, cellY).IsLocked() AndAlso Not Me._squadUnits(Me._cellGrid(cellX, cellY).GetSourceId()).IsMoving() Then
                                Me._controller.SetPhase(2)
                                Me._controller.SetSelectedIndex(Me._cellGrid(cellX, cellY).GetSourceId())
                            ElseIf Me._cellGrid(cellX, cellY).IsOccupied() Then
                                Me._controller.SetPhase(3)
                                Me._controller.SetSelectedIndex(Me._cellGrid(cellX, cellY).PickRandomOccupant())
                            Else
                                ' A click on the anchor cell, when that cell is not locked, picks
                                ' the next squad unit that is not deployed. The search starts
                                ' after the selected unit in phase 2, or at 0 outside phase 2 or
                                ' past the last unit; units before the start are not searched.
                                ' Only the first unit found is tried: with no allowed pool unit,
                                ' the phase resets and the click ends.
                                If Me._controller.GetAnchor().X = cellX AndAlso Me._controller.GetAnchor().Y = cellY AndAlso Not Me._cellGrid(cellX, cellY).IsLocked() Then
                                    Dim startIndex As Integer = Me._controller.GetSelectedIndex() + 1
                                    If Me._controller.GetPhase() <> 2 OrElse startIndex >= Me._squadUnits.Length Then
                                        startIndex = 0
                                    End If
                                    For i As Integer = startIndex To Me._squadUnits.Length - 1
                                        If Me._squadUnits(i).IsDeployed() = False Then
                                            Dim candidates As System.Collections.ArrayList = New System.Collections.ArrayList()
                                            For j As Integer = 0 To Me._unitPool.Length - 1
                                                If Me._unitPool(j).GetNextLevelCost() > 0 Then
                                                    ' A pool unit is listed only when its attack is
                                                    ' above zero and its index appears in AllowedUnits.
                                                    If Me._controller.AllowedUnits.IndexOf(j) > -1 Then
                                                        candidates.Add(Me._unitPool(j).GetIndex())
                                                    End If
                                                End If

                                            Next

                                            If candidates.Count > 0 Then

                                                ' The unit list opens as phase 2 for that unit with
                                                ' no row chosen; its sub-phase is the unit's squad
                                                ' slot, by which the message-panel purchase picks
                                                ' the commander.
                                                Me._controller.SetPhase(2)
                                                Me._controller.SetSelectedIndex(i)

                                                Me._controller.SetSubIndex(-1)
                                                Me._controller.SetSubPhase(Me._squadUnits(i).GetSquadSlot())
                                                Me._controller.SetRowsB(candidates.ToArray(GetType(Integer)))
                                                Exit Sub
                                            Else
                                                Me._controller.SetPhase(0)
                                            End If
                                            Exit Sub
                                        End If
                                    Next

                                End If
                            End If

                        End If
                    End If
                End If
            ' In the message panel, clicks depend on the phase: the unit list, the class-up list
            ' or unit actions in phase 2, and the commander list in phase 1.
            Case 3
                If Me._isInputBlocked Then
                    Exit Sub
                End If
                Select Case Me._controller.GetPhase()
                    Case 2
                        If Not Me._squadUnits(Me._controller.GetSelectedIndex()).IsDeployed() Then
                            If Me._controller.GetSubIndex() = -1 Then
                                ' Widgets 29 to 34 choose rows 0 to 5, each only when the list has
                                ' that many rows; widget 21 closes the list.
                                If Me._controller.TestWidgetHit(29, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 1 Then
                                    Me._controller.SetSubIndex(0)
                                ElseIf Me._controller.TestWidgetHit(30, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 2 Then
                                    Me._controller.SetSubIndex(1)
                                ElseIf Me._controller.TestWidgetHit(31, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 3 Then
                                    Me._controller.SetSubIndex(2)
                                ElseIf Me._controller.TestWidgetHit(32, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 4 Then
                                    Me._controller.SetSubIndex(3)
                                ElseIf Me._controller.TestWidgetHit(33, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 5 Then
                                    Me._controller.SetSubIndex(4)
                                ElseIf Me._controller.TestWidgetHit(34, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 6 Then
                                    Me._controller.SetSubIndex(5)
                                ElseIf Me._controller.TestWidgetHit(21, cmdPoint) Then
                                    Me._controller.SetPhase(0)
                                End If
                            ElseIf Me._controller.TestWidgetHit(18, cmdPoint) Then
                                ' Widgets 18 and 19 step the chosen row with wrap-around: back
                                ' from row 0 goes to the last row, and forward from the last row
                                ' goes to row 0.
                                Me._controller.SetSubIndex(Me._controller.GetSubIndex() - 1)
                                If Me._controller.GetSubIndex() < 0 Then Me._controller.SetSubIndex(Me._controller.GetRowsB().Length - 1)
                            ElseIf Me._controller.TestWidgetHit(19, cmdPoint) Then
                                Me._controller.SetSubIndex(Me._controller.GetSubIndex() + 1)
                                If Me._controller.GetSubIndex() >= Me._controller.GetRowsB().Length Then Me._controller.SetSubIndex(0)
                            ElseIf Me._controller.TestWidgetHit(20, cmdPoint) AndAlso Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())).GetNextLevelCost() <= Me._controller.GetHp() Then
                                If Me._controller.TryConsumeHp(Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())).GetNextLevelCost()) Then
                                    '行動力を減らして、スロットにユニットを設定
                                    Me._controller.ShowHpDelta(-Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())).GetNextLevelCost())

                                    ' The new unit is placed under the commander of the panel
                                    ' named by the sub-phase, 5, 6 or 7.
                                    Select Case Me._controller.GetSubPhase()
                                        Case 5
                                            Me._controller.PlaceUnit(Me._cellGrid, Me._squadUnits(Me._controller.GetSelectedIndex()), Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())), Me._commanders(Me._controller.GetSlotValue(5)))
                                        Case 6
                                            Me._controller.PlaceUnit(Me._cellGrid, Me._squadUnits(Me._controller.GetSelectedIndex()), Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())), Me._commanders(Me._controller.GetSlotValue(6)))
                                        Case 7
                                            Me._controller.PlaceUnit(Me._cellGrid, Me._squadUnits(Me._controller.GetSelectedIndex()), Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())), Me._commanders(Me._controller.GetSlotValue(7)))
                                    End Select

                                    ' Each unit ID is added to UsedUnitNumbers only once, and the
                                    ' array is kept sorted after each addition.
                                    If Array.IndexOf(GlobalData.ActiveSession.UsedUnitNumbers, Me._controller.GetRowsB()(Me._controller.GetSubIndex())) = -1 Then
                                        ReDim Preserve GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length)
                                        GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length - 1) = Me._controller.GetRowsB()(Me._controller.GetSubIndex())
                                        Array.Sort(GlobalData.ActiveSession.UsedUnitNumbers)
                                    End If
                                Else
                                    Me._controller.SetPhase(0)
                                End If
                            ElseIf Me._controller.TestWidgetHit(21, cmdPoint) Then
                                Me._controller.SetSubIndex(-1)
                            End If
                        Else
                            If Me._controller.IsClassUpOpen() Then
                                If Me._controller.GetSubIndex() = -1 Then
                                    If Me._controller.TestWidgetHit(29, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 1 Then
                                        Me._controller.SetSubIndex(0)
                                    ElseIf Me._controller.TestWidgetHit(30, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 2 Then
                                        Me._controller.SetSubIndex(1)
                                    ElseIf Me._controller.TestWidgetHit(31, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 3 Then
                                        Me._controller.SetSubIndex(2)
                                    ElseIf Me._controller.TestWidgetHit(32, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 4 Then
                                        Me._controller.SetSubIndex(3)
                                    ElseIf Me._controller.TestWidgetHit(33, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 5 Then
                                        Me._controller.SetSubIndex(4)
                                    ElseIf Me._controller.TestWidgetHit(34, cmdPoint) AndAlso Me._controller.GetRowsB().Length >= 6 Then
                                        Me._controller.SetSubIndex(5)
                                    ElseIf Me._controller.TestWidgetHit(21, cmdPoint) Then
                                        'キャンセル
                                        Me._controller.SetClassUpOpen(False)
                                    End If
                                ElseIf Me._controller.TestWidgetHit(18, cmdPoint) Then
                                    Me._controller.SetSubIndex(Me._controller.GetSubIndex() - 1)
                                    If Me._controller.GetSubIndex() < 0 Then Me._controller.SetSubIndex(Me._controller.GetRowsB().Length - 1)
                                ElseIf Me._controller.TestWidgetHit(19, cmdPoint) Then
                                    Me._controller.SetSubIndex(Me._controller.GetSubIndex() + 1)
                                    If Me._controller.GetSubIndex() >= Me._controller.GetRowsB().Length Then Me._controller.SetSubIndex(0)
                                ElseIf Me._controller.TestWidgetHit(20, cmdPoint) Then
                                    ' Class-up uses the chosen tier row and the unit's own
                                    ' commander, then closes the list.
                                    Me._controller.ClassUpUnit(Me._cellGrid, Me._squadUnits(Me._controller.GetSelectedIndex()), Me._unitPool(Me._controller.GetRowsB()(Me._controller.GetSubIndex())), Me._commanders(Me._squadUnits(Me._controller.GetSelectedIndex()).GetCommanderIndex()))
                                    Me._controller.SetClassUpOpen(False)
                                ElseIf Me._controller.TestWidgetHit(21, cmdPoint) Then
                                    Me._controller.SetSubIndex(-1)
                                End If
                            Else
                                If Me._controller.TestWidgetHit(22, cmdPoint) Then
                                    ' A level-up costs the difference between GetNextLevelCost and GetExperience,
                                    ' and applies only when that difference is positive.
                                    Dim levelUpCost As Integer = Me._squadUnits(Me._controller.GetSelectedIndex()).GetNextLevelCost() - Me._squadUnits(Me._controller.GetSelectedIndex()).GetExperience()
                                    ' For example, a next-level cost of 120 with 80 experience
                                    ' costs 40. If AddExperience returns False the click ends
                                    ' there; on success, the unit's state is updated and the
                                    ' level-up and the cost are shown.
                                    If levelUpCost > 0 Then
                                        If Me._controller.TryConsumeHp(levelUpCost) Then
                                            If Not Me._squadUnits(Me._controller.GetSelectedIndex()).AddExperience(levelUpCost) Then Exit Sub
                                            Me._squadUnits(Me._controller.GetSelectedIndex()).UpdateState(Me._commanders(Me._squadUnits(Me._controller.GetSelectedIndex()).GetCommanderIndex()), Me._cellGrid)
                                            Me._controller.ShowLevelUpUnit(Me._squadUnits(Me._controller.GetSelectedIndex()))
                                            Me._controller.ShowHpDelta(-levelUpCost)
                                            Exit Sub
                                        Else
                                            Me._controller.SetPhase(0)
                                        End If
                                    End If
                                End If
                                If Me._controller.TestWidgetHit(23, cmdPoint) Then
                                    ' Class-up opens only when GetTiers is not the single entry -1
                                    ' and the unit's level is at least 19; the tiers become the
                                    ' list rows.
                                    If Not Me._squadUnits(Me._controller.GetSelectedIndex()).GetTiers().Length = 1 OrElse Not Me._squadUnits(Me._controller.GetSelectedIndex()).GetTiers()(0) = -1 Then
                                        If Me._squadUnits(Me._controller.GetSelectedIndex()).GetLevel() >= 19 Then
                                            Me._controller.SetRowsB(Me._squadUnits(Me._controller.GetSelectedIndex()).GetTiers())
                                            Me._controller.SetSubIndex(-1)
                                            Me._controller.SetClassUpOpen(True)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Case 1

                        ' In the commander list (phase 1), rows step the same way over GetRowsA.
                        ' Widget 20 assigns the chosen commander to the sub-phase's panel when its
                        ' GetLevelCost(0) fits within GetHp and is consumed.
                        If Me._controller.TestWidgetHit(18, cmdPoint) Then
                            Me._controller.SetSubIndex(Me._controller.GetSubIndex() - 1)
                            If Me._controller.GetSubIndex() < 0 Then Me._controller.SetSubIndex(Me._controller.GetRowsA().Length - 1)
                        ElseIf Me._controller.TestWidgetHit(19, cmdPoint) Then
                            Me._controller.SetSubIndex(Me._controller.GetSubIndex() + 1)
                            If Me._controller.GetSubIndex() >= Me._controller.GetRowsA().Length Then Me._controller.SetSubIndex(0)
                        ElseIf Me._controller.TestWidgetHit(20, cmdPoint) AndAlso Me._commanders(Me._controller.GetRowsA()(Me._controller.GetSubIndex())).GetLevelCost(0) <= Me._controller.GetHp() Then
                            If Me._controller.TryConsumeHp(Me._commanders(Me._controller.GetRowsA()(Me._controller.GetSubIndex())).GetLevelCost(0)) Then
                                Select Case Me._controller.GetSubPhase()
                                    Case 5
                                        Me._controller.AssignCommander(Me._commanders(Me._controller.GetRowsA()(Me._controller.GetSubIndex())), 5)
                                    Case 6
                                        Me._controller.AssignCommander(Me._commanders(Me._controller.GetRowsA()(Me._controller.GetSubIndex())), 6)
                                    Case 7
                                        Me._controller.AssignCommander(Me._commanders(Me._controller.GetRowsA()(Me._controller.GetSubIndex())), 7)
                                End Select
                                Me._controller.SetPhase(0)
                                Exit Sub
                            Else
                                Me._controller.SetPhase(0)
                            End If

                        ElseIf Me._controller.TestWidgetHit(21, cmdPoint) Then
                            Me._controller.SetPhase(0)
                        End If
                End Select

            ' The gauge takes no clicks beyond the blocked check.
            Case 4
                If Me._isInputBlocked Then
                    Exit Sub
                End If
            Case 5, 6, 7
                If Me._isInputBlocked Then
                    Exit Sub
                End If
                ' Unit panels act only from phase 0; a click on a panel in any other phase only
                ' returns to phase 0.
                If Me._controller.GetPhase() = 0 Then

                    Dim slotIndex As Integer = 0
                    Select Case tag
                        Case 5
                            slotIndex = 0
                        Case 6
                            slotIndex = 1
                        Case 7
                            slotIndex = 2

                    End Select

                    Dim widgetIndex As Integer = -1
                    ' Widget 15 is the commander face. An occupied slot only resets the phase; an
                    ' empty one lists every commander whose GetSquadSlot is 0 and opens phase 1 on
                    ' the first, with the panel tag as sub-phase.
                    If Me._controller.TestWidgetHit(15, cmdPoint) Then
                        Select Case tag
                            Case 5
                                If Me._controller.GetSlotValue(5) <> -1 Then
                                    Me._controller.SetPhase(0)
                                    Exit Sub
                                End If
                            Case 6
                                If Me._controller.GetSlotValue(6) <> -1 Then
                                    Me._controller.SetPhase(0)
                                    Exit Sub
                                End If
                            Case 7
                                If Me._controller.GetSlotValue(7) <> -1 Then
                                    Me._controller.SetPhase(0)
                                    Exit Sub
                                End If
                        End Select
                        '生産
                        Dim producible As System.Collections.ArrayList = New System.Collections.ArrayList()
                        For i As Integer = 0 To Me._commanders.Length - 1
                            If Me._commanders(i).GetSquadSlot() = 0 Then
                                producible.Add(i)
                            End If
                        Next

                        If producible.Count > 0 Then
                            Me._controller.SetPhase(1)
                            Me._controller.SetSubIndex(0)
                            Me._controller.SetSelectedIndex(Integer.Parse(producible(Me._controller.GetSubIndex()).ToString))
                            Me._controller.SetSubPhase(tag)
                            Me._controller.SetRowsA(producible.ToArray(GetType(Integer)))
                            Exit Sub
                        Else
                            Me._controller.SetPhase(0)
                        End If
                        Exit Sub
                    End If

                    ' Widgets 0 to 4 are the five unit buttons; a click on none of them resets the
                    ' phase.
                    If Me._controller.TestWidgetHit(0, cmdPoint) Then
                        widgetIndex = 0
                    ElseIf Me._controller.TestWidgetHit(1, cmdPoint) Then
                        widgetIndex = 1
                    ElseIf Me._controller.TestWidgetHit(2, cmdPoint) Then
                        widgetIndex = 2
                    ElseIf Me._controller.TestWidgetHit(3, cmdPoint) Then
                        widgetIndex = 3
                    ElseIf Me._controller.TestWidgetHit(4, cmdPoint) Then
                        widgetIndex = 4
                    End If

                    If widgetIndex < 0 OrElse widgetIndex > 4 Then
                        Me._controller.SetPhase(0)
                        Exit Sub
                    End If

                    Me._controller.SetPhase(2)
                    ' Squad units are numbered five per panel, in panel order: tag 6 (slotIndex 1)
                    ' with widget 3 selects unit 1 × 5 + 3 = 8, the same index DrawUnitPanel
                    ' computes.
                    Me._controller.SetSelectedIndex(slotIndex * 5 + widgetIndex)
                    Me._controller.SetSubPhase(tag)

                    If Not Me._squadUnits(Me._controller.GetSelectedIndex()).IsDeployed() Then
                        ' An undeployed unit opens the purchase list unless the anchor cell is
                        ' locked; the list uses the same pool filter as the anchor-cell click in
                        ' the game window.
                        If Me._cellGrid(Me._controller.GetAnchor().X, Me._controller.GetAnchor().Y).IsLocked() Then

                            Me._controller.SetPhase(0)
                            Exit Sub
                        End If
                        Dim candidates As System.Collections.ArrayList = New System.Collections.ArrayList()
                        For i As Integer = 0 To Me._unitPool.Length - 1
                            If Me._unitPool(i).GetNextLevelCost() > 0 Then
                                If Me._controller.AllowedUnits.IndexOf(i) > -1 Then
                                    candidates.Add(Me._unitPool(i).GetIndex())
                                End If
                            End If

                        Next

                        If candidates.Count > 0 Then
                            Me._controller.SetSubIndex(-1)
                            Me._controller.SetRowsB(candidates.ToArray(GetType(Integer)))
                        Else
                            Me._controller.SetPhase(0)
                        End If


                    Else
                        ' A deployed unit stays selected unless it is moving.
                        If Me._squadUnits(Me._controller.GetSelectedIndex()).IsMoving() Then
                            Me._controller.SetPhase(0)
                        End If
                    End If

                Else
                    Me._controller.SetPhase(0)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Hover: passes the point and region tag, mapped by MapToRegion as a click is, to the
    ''' controller, whose widgets and panels show the hover from them. Nothing happens during a
    ''' fade.
    ''' </summary>
    Private Sub OnCanvasMouseMove(ByVal sender As Object, ByVal mea As System.Windows.Forms.MouseEventArgs)

        If Me._isFadingFromBlack OrElse Me._isFadingToBlack Then Exit Sub

        Dim tag As Integer
        Dim cmdPoint As Point = Me.MapToRegion(mea, tag)

        Me._controller.SetTarget(cmdPoint, tag)

        ' Over the game window the cell under the mouse, mapped as a click maps it, is the hover
        ' cell DrawStage previews; elsewhere there is no preview.
        If tag = 2 Then
            Me._controller.SetHoverCell(New Point(CType(Math.Abs((cmdPoint.X - 16) / 32), Integer), CType(Math.Abs((cmdPoint.Y - 16) / 32), Integer)))
        End If
        ' SetMouseOverMap is updated on every move, but the hover cell is set only over the game
        ' window, so elsewhere it keeps its last value.
        Me._controller.SetMouseOverMap(tag = 2)

    End Sub

    ''' <summary>
    ''' Space switches the game speed (ゲーム速度はSpaceキーで切り替わります): _speedIndex moves to the next
    ''' positive entry of GameSpeeds, trying at most five entries and wrapping to 0, and _gameSpeed,
    ''' the logic steps per slot, takes its value; with none found the speed is 1. This is the
    ''' search MenuForm.InitFrameTiming makes. Escape enters the pause screen, as the "PAUSE"
    ''' command does. Keys do nothing during a fade (the ready screen included) or while input is
    ''' blocked (pause and result screens).
    ''' </summary>
    Private Sub OnCanvasKeyUp(ByVal sender As Object, ByVal kea As System.Windows.Forms.KeyEventArgs)

        If Me._isFadingFromBlack OrElse Me._isFadingToBlack OrElse Me._isInputBlocked Then Exit Sub

        Select Case kea.KeyCode
            Case Keys.Space
                Dim tries As Integer = 5
                ' For example, with GameSpeeds {1, 2, 0, 4} and index 1, the first try lands on a
                ' 0, so the next try gives index 3 and speed 4; tries reaches 0 only after five
                ' non-positive entries in a row.
                Do While tries > 0
                    Me._speedIndex += 1
                    If Me._speedIndex >= GlobalData.ActiveSession.GameSpeeds.Length Then Me._speedIndex = 0

                    If GlobalData.ActiveSession.GameSpeeds(Me._speedIndex) > 0 Then
                        Exit Do
                    End If
                    tries -= 1
                Loop

                If tries = 0 Then
                    Me._gameSpeed = 1
                Else
                    Me._gameSpeed = GlobalData.ActiveSession.GameSpeeds(Me._speedIndex)
                End If
            Case Keys.Escape
                ' Escape only blocks input, and the running block of OnGameTick then stops
                ' stepping the battle.
                Me._isInputBlocked = True
        End Select

    End Sub

    ''' <summary>
    ''' Paints the whole canvas: the three unit panels, the gauge and the info panel each in its
    ''' own region, then the stage, whose overlays cover all 800×600 and so come last, and the
    ''' rate text when SpsCheckTimer runs. A paint that OnRedrawTick did not start, outside a
    ''' fade, uses up the current logic slot so OnGameTick skips that slot's step, as
    ''' MenuForm.Canvas_Paint does; when the slot is already taken nothing is painted.
    ''' </summary>
    Private Sub OnCanvasPaint(ByVal sender As Object, ByVal pea As System.Windows.Forms.PaintEventArgs)

        If Not Me._isRedrawing AndAlso Not Me._isFadingFromBlack AndAlso Not Me._isFadingToBlack Then
            Dim frameIndex As Integer = CType(Me._frameClock.ElapsedMilliseconds / Me._msPerTick, Integer)

            ' Taking the slot here means OnGameTick will not step it; a frameIndex of 30 or more,
            ' or a slot already stepped, skips this whole paint.
            If frameIndex < 30 AndAlso GlobalData.ActiveSession.SteppedSlots(frameIndex) = False Then
                GlobalData.ActiveSession.SteppedSlots(frameIndex) = True
                Me._drawsThisSecond += 1
            Else
                Exit Sub
            End If
        End If

        Dim g As Graphics = pea.Graphics
        ' The quality hints hold for all drawing that follows on this Graphics.
        TextEffects.SetQualityHints(g)

        ' The whole 800×600 area is cleared to black first; each region drawn next covers only its
        ' own rectangle.
        TextEffects.FillRect(g, Color.Black, Me._panelWindow.Bounds)

        ' DrawUnitPanel sets and resets its own transform and clip, so the three calls need no
        ' reset between them.
        Call Me.DrawUnitPanel(g, Me._panelSlot1.Bounds, 5)
        Call Me.DrawUnitPanel(g, Me._panelSlot2.Bounds, 6)
        Call Me.DrawUnitPanel(g, Me._panelSlot3.Bounds, 7)

        ' Each region draws from its own origin and is clipped to its size.
        g.TranslateTransform(Me._panelGauge.Bounds.X, Me._panelGauge.Bounds.Y)
        g.SetClip(New Rectangle(0, 0, Me._panelGauge.Bounds.Width, Me._panelGauge.Bounds.Height))
        Call Me.DrawGauge(g)
        g.ResetClip()
        g.ResetTransform()

        g.TranslateTransform(Me._panelMessage.Bounds.X, Me._panelMessage.Bounds.Y)
        g.SetClip(New Rectangle(0, 0, Me._panelMessage.Bounds.Width, Me._panelMessage.Bounds.Height))
        Call Me.DrawInfoPanel(g)
        g.ResetClip()
        g.ResetTransform()

        ' Not clipped: the fade and result overlays move back by the game window's position and
        ' fill _panelWindow.
        g.TranslateTransform(Me._gameWindow.Bounds.X, Me._gameWindow.Bounds.Y)
        Call Me.DrawStage(g)
        g.ResetTransform()

        ' Drawn frames (_lastDrawRate) and logic steps (_lastStepRate) of the last second, counted by
        ' FrameTimerTick, in the free strip under the game window.
        If Me.SpsCheckTimer.Enabled AndAlso Me._fpsStopwatch.IsRunning Then
            Dim rateFont As New Font("ＭＳ ゴシック", 8.5, FontStyle.Bold)
            ' The rates are padded to three characters and made full-width, so the text keeps its
            ' width as the values change; it starts at the game window's bottom edge, Y 588, in
            ' the 12-pixel strip above 600.
            TextEffects.DrawOutlinedText(g, "フレームレート：" & StrConv(Me._lastDrawRate.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0) & "　システムレート：" & StrConv(Me._lastStepRate.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0), rateFont, Color.White, Me._gameWindow.Bounds.X, Me._gameWindow.Bounds.Bottom)
        End If

    End Sub

    ''' <summary>
    ''' One unit panel (tag 5, 6 or 7) in its region: the commander of the panel's slot at widget
    ''' 15 with name, level and experience, the squad's five units (_squadUnits from (tag − 5) ×
    ''' 5) on widgets 0–4, and the panel's effect queue, which has the tag's number, on top. The
    ''' hover from OnCanvasMouseMove and the selection of OnBoardMouseUp are outlined.
    ''' </summary>
    Private Sub DrawUnitPanel(ByRef g As Graphics, ByVal bounds As Rectangle, ByVal tag As Integer)

        ' Drawing here uses panel-local coordinates, the same ones MapToRegion gives clicks, so
        ' the controller's widget rectangles serve both for hit tests and for drawing.
        g.TranslateTransform(bounds.X, bounds.Y)
        g.SetClip(New Rectangle(0, 0, bounds.Width, bounds.Height))

        TextEffects.FillRect(g, GameSettings.DarkGrayColor, New Rectangle(0, 0, bounds.Width, bounds.Height))
        g.DrawRectangle(Pens.Gray, New Rectangle(0, 0, bounds.Width - 1, bounds.Height - 1))

        ' Hover applies only when the last mouse move was over this panel's tag.
        Dim isHoverPanel As Boolean = Me._controller.GetTargetValue() = tag
        Dim hoverPoint As Point = Me._controller.GetTargetPosition()
        ' The selection pen's alpha is _blinkAlpha, read from the controller on each running step.
        Dim selectPen As New Pen(Color.FromArgb(Me._blinkAlpha, GameSettings.LightYellowColor), 2)

        '指揮官
        Dim faceRect As Rectangle = Me._controller.GetWidgetRect(15)
        Dim commander As Integer = Me._controller.GetSlotValue(tag)
        Dim textFont As New Font("ＭＳ ゴシック", 8.5, FontStyle.Regular)
        ' A slot value below 0 draws the empty slot.
        If commander >= 0 Then
            TextEffects.DrawTexture(g, GlobalData.CommanderFaces(0, commander), faceRect.Location)

            Dim nameFont As New Font("ＭＳ ゴシック", 10, FontStyle.Bold)
            TextEffects.DrawOutlinedText(g, Me._commanders(commander).GetName(), nameFont, Color.White, faceRect.Right + 6, faceRect.Y + 2)
            ' "Lv:MAX" has no next value, so the experience alone fills the "nnnn/nnnn" width.
            If Me._commanders(commander).GetLevelText().CompareTo("MAX") <> 0 Then
                TextEffects.DrawOutlinedText(g, "Lv:" & Me._commanders(commander).GetLevelText().PadLeft(3, " "c), textFont, Color.White, faceRect.Right + 6, faceRect.Y + 22)
                TextEffects.DrawOutlinedText(g, "EXP:" & Me._commanders(commander).GetExperience().ToString.PadLeft(4, " "c) & "/" & Me._commanders(commander).GetNextLevelCost().ToString.PadLeft(4, " "c), textFont, Color.White, faceRect.Right + 6, faceRect.Y + 37)
            Else
                TextEffects.DrawOutlinedText(g, "Lv:MAX", textFont, Color.White, faceRect.Right + 6, faceRect.Y + 22)
                TextEffects.DrawOutlinedText(g, "EXP:" & Me._commanders(commander).GetExperience().ToString.PadLeft(9, " "c), textFont, Color.White, faceRect.Right + 6, faceRect.Y + 37)
            End If
        Else
            ' An empty slot: a click on widget 15 opens the list of free commanders.
            TextEffects.FillRect(g, Color.Black, faceRect)
            TextEffects.DrawOutlinedText(g, "未配属", textFont, Color.Gray, faceRect.X + 12, faceRect.Y + 24)
        End If
        ' The face is outlined with the blinking pen while the commander list is open for this
        ' panel, and otherwise in white under the hover.
        If (Me._controller.GetPhase() = 1 AndAlso Me._controller.GetSubPhase() = tag) Then
            g.DrawRectangle(selectPen, faceRect)
        ElseIf isHoverPanel AndAlso faceRect.Contains(hoverPoint) Then
            g.DrawRectangle(Pens.White, faceRect)
        End If

        'ユニット
        For widgetIndex As Integer = 0 To 4
            Dim unitRect As Rectangle = Me._controller.GetWidgetRect(widgetIndex)
            ' The unit index comes from the tag: tag 7 with widget 2 gives (7 − 5) × 5 + 2 = 12.
            Dim unitIndex As Integer = (tag - 5) * 5 + widgetIndex

            TextEffects.FillRect(g, Color.Black, unitRect)
            If Me._squadUnits(unitIndex).IsDeployed() Then
                TextEffects.DrawTexture(g, GlobalData.UnitIcons(Me._squadUnits(unitIndex).GetIndex()), New Point(unitRect.X + 3, unitRect.Y + 4))
                ' A downed unit (buff 0) is shaded until it stands up again.
                If Me._squadUnits(unitIndex).HasBuff(0) Then
                    TextEffects.FillRect(g, GameSettings.DarkOverlayColor, unitRect)
                End If

                ' Health bar under the button: red behind, green for the health left.
                TextEffects.FillRect(g, GameSettings.RedColor, New Rectangle(unitRect.X, unitRect.Bottom + 1, unitRect.Width, 3))
                ' The green width uses integer division: a 40-pixel button at 30 of 120 health
                ' gets 40 × 30 \ 120 = 10 pixels.
                TextEffects.FillRect(g, GameSettings.GreenColor, New Rectangle(unitRect.X, unitRect.Bottom + 1, unitRect.Width * Me._squadUnits(unitIndex).GetHealth() \ Me._squadUnits(unitIndex).GetMaxHealth(), 3))
            End If
            g.DrawRectangle(Pens.Gray, unitRect)

            ' The blinking outline marks the selected squad unit in phase 2; otherwise a white
            ' outline follows the hover.
            If Me._controller.GetPhase() = 2 AndAlso Me._controller.GetSelectedIndex() = unitIndex Then
                g.DrawRectangle(selectPen, unitRect)
            ElseIf isHoverPanel AndAlso unitRect.Contains(hoverPoint) Then
                g.DrawRectangle(Pens.White, unitRect)
            End If
        Next

        ' Effects are drawn after the buttons, still inside the panel's transform and clip, so
        ' they lie on top; the reset afterwards leaves the Graphics untransformed and unclipped
        ' for OnCanvasPaint.
        Call Me._controller.DrawUnitEffects(g, tag)

        g.ResetClip()
        g.ResetTransform()

    End Sub

#End Region

End Class
