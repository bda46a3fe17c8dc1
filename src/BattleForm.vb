<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base disposal run even if disposing the components throws.
        Try
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private _components As System.ComponentModel.IContainer
    Friend WithEvents P_Base As System.Windows.Forms.Panel
    Friend WithEvents PB_Canvas As System.Windows.Forms.PictureBox
    Friend WithEvents TimerFPS As System.Windows.Forms.Timer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BattleForm))
        Me.P_Base = New System.Windows.Forms.Panel
        Me.PB_Canvas = New System.Windows.Forms.PictureBox
        Me.SpsCheckTimer = New System.Windows.Forms.Timer(Me._components)
        Me.SpsTimer = New System.Windows.Forms.Timer(Me._components)
        Me.TimerFPS = New System.Windows.Forms.Timer(Me._components)
        Me.P_Base.SuspendLayout()
        CType(Me.PB_Canvas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'P_Base
        '
        Me.P_Base.BackColor = System.Drawing.Color.Black
        Me.P_Base.Controls.Add(Me.PB_Canvas)
        Me.P_Base.Location = New System.Drawing.Point(0, 0)
        Me.P_Base.Name = "P_Base"
        Me.P_Base.Size = New System.Drawing.Size(800, 600)
        Me.P_Base.TabIndex = 9
        '
        'PB_Canvas
        '
        Me.PB_Canvas.BackColor = System.Drawing.Color.Black
        Me.PB_Canvas.Location = New System.Drawing.Point(0, 0)
        Me.PB_Canvas.Name = "PB_Canvas"
        Me.PB_Canvas.Size = New System.Drawing.Size(800, 600)
        Me.PB_Canvas.TabIndex = 8
        Me.PB_Canvas.TabStop = False
        '
        'SpsCheckTimer
        '
        Me.SpsCheckTimer.Interval = 1
        '
        'SpsTimer
        '
        Me.SpsTimer.Interval = 1
        '
        'TimerFPS
        '
        Me.TimerFPS.Interval = 1
        '
        'FormGame
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.P_Base)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormGame"
        Me.Text = "ニュースレ・ディフェンス！"
        Me.P_Base.ResumeLayout(False)
        CType(Me.PB_Canvas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#Region "スレッド関連メンバ"

    Friend WithEvents SpsCheckTimer As System.Windows.Forms.Timer
    Friend WithEvents SpsTimer As System.Windows.Forms.Timer

#Region "初期化・更新・終了　BackgroundWorker"

    Private Sub SaveRecord()
        _isAnimating = True
        Me.SetControlsEnabled(False)
        _timestamp = Date.Now.ToString("yyyyMMddHHmmss")
        If _controller.GetGauge > 0 Then
            Call AudioPlayer.PlayResultJingle(1)
            _isDebugMode = True
            _hasSubMenu = True
            _controller.GainAp(_controller.GetHp)
            If _controller.GetGauge = _controller.GetGaugeMax Then
                ' The gauge bonus is the whole percentage of gauge left, times 1000 when the gauge
                ' is full and times 500 otherwise. For example, 30 of 40 gives 75 × 500 = 37,500,
                ' and a full gauge gives 100,000.
                _controller.GainAp(Math.Floor(_controller.GetGauge / _controller.GetGaugeMax * 100) * 1000)
            Else
                _controller.GainAp(Math.Floor(_controller.GetGauge / _controller.GetGaugeMax * 100) * 500)
            End If
            ' When GetApLost is 0, the whole running total, HP and gauge bonuses included, is
            ' multiplied by 1.5 and floored.
            If _controller.GetApLost = 0 Then
                _comboRate = 1.5
                _controller.SetAp(Math.Floor(_controller.GetAp * _comboRate))
            Else
                _comboRate = 1
            End If
            ' d counts the groups of five slots, up to three, that have at least one deployed
            ' unit. Exit For leaves only the inner loop. One group gives ×1.5, two give ×1.25, and
            ' none or three give ×1. For example, 10,000 with the zero-damage bonus and one group
            ' becomes 15,000, then 22,500.
            Dim d As Integer = 0
            For i As Integer = 0 To 2
                For id As Integer = 0 To 4
                    If _activeUnits2(i * 5 + id).IsDeployed Then
                        d += 1
                        Exit For
                    End If
                Next
            Next
            Select Case d
                Case 1
                    _multiplier = 1.5
                Case 2
                    _multiplier = 1.25
                Case Else
                    _multiplier = 1
            End Select
            _controller.SetAp(Math.Floor(_controller.GetAp * _multiplier))

            ' Only keys not already unlocked are added, so repeated wins add no duplicates.
            For Each stageKey As String In GlobalData.ActiveSession.PendingUnlocks
                If GlobalData.ActiveSession.UnlockedStages.IndexOf(stageKey) = -1 Then
                    GlobalData.ActiveSession.UnlockedStages.Add(stageKey)
                End If
            Next
        Else
            Call AudioPlayer.PlayResultJingle(2)
            _isDebugMode = False
            _hasSubMenu = True
            _multiplier = 1

        End If
        For i As Integer = 0 To GlobalData.ActiveSession.TeamComrades.Length - 1
            Dim teamId As Integer = GlobalData.ActiveSession.TeamComrades(i)
            For id As Integer = 0 To 4
                ' This assumes _activeUnits2 holds five slots for each entry of TeamComrades.
                Dim unitSlot As Integer = i * 5 + id
                If _activeUnits2(unitSlot).IsDeployed Then
                    Dim unitIndex As Integer = _activeUnits2(unitSlot).GetIndex
                    ' A win adds one use per deployed unit, capped at 1000. A loss removes one,
                    ' floored at 0.
                    If _isDebugMode Then
                        GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) += 1
                        If GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) > 1000 Then
                            GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) = 1000
                        End If
                        If Array.IndexOf(Of Integer)(GlobalData.ActiveSession.UsedUnitNumbers, unitIndex) = -1 Then
                            ' The new upper bound equals the old length, which adds one element.
                            ' The index is stored at the end and the array is re-sorted ascending.
                            ReDim Preserve GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length)

                            GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length - 1) = unitIndex
                            Array.Sort(Of Integer)(GlobalData.ActiveSession.UsedUnitNumbers)
                        End If
                    Else
                        GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) -= 1
                        If GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) < 0 Then
                            GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) = 0
                        End If
                    End If
                End If
            Next
        Next

        If _isDebugMode Then
            ' Padding the score to 10 digits lets the string sort below order entries by score,
            ' and equal scores by timestamp. Each entry reads "score/timestamp/mark", with a star
            ' for a win and a full-width space for a loss.
            _commandArgs(0) = _controller.GetAp.ToString.PadLeft(10, "0"c) & "/" & _timestamp & "/" & "☆"
        Else
            _commandArgs(0) = _controller.GetAp.ToString.PadLeft(10, "0"c) & "/" & _timestamp & "/" & "　"
        End If
        ' A single element means only the new record exists, so any positive score counts as a
        ' rank-up.
        If _commandArgs.Length = 1 Then
            If _controller.GetAp > 0 Then
                _isRankUp = True
            Else
                _isRankUp = False
            End If
        Else
            Dim Temp As Integer
            ' This compares against the entry at index 1, read before the new record is sorted in.
            ' A non-numeric score there means no rank-up.
            If Integer.TryParse(Split(_commandArgs(1).ToString, "/")(0), Temp) Then
                If _controller.GetAp > Temp Then
                    _isRankUp = True
                Else
                    _isRankUp = False
                End If
            Else
                _isRankUp = False
            End If
        End If
        If _isRankUp Then
            ' A failed HP consistency check cancels the rank-up whatever the score.
            If _controller.IsHpConsistent = False Then
                _isRankUp = False
            End If
        End If
        If GlobalData.ActiveSession.EnableNetConnect Then
            _canShowRanking = GlobalData.CanSubmitRanking()
        Else
            _canShowRanking = False
        End If
        Array.Sort(Of String)(_commandArgs)
        Array.Reverse(_commandArgs)

        Dim A As New ArrayList
        ' Index 0 stays empty because the next SaveRecord writes the new record there. Ranked
        ' entries start at index 1.
        A.Add("")
        A.Add(_commandArgs(0))
        For i As Integer = 0 To _commandArgs.Length - 1
            If i + 1 > _commandArgs.Length - 1 Then Exit For
            ' Equal scores sit next to each other after the sort, so comparing each entry with its
            ' neighbour keeps only the first of each score. After the descending sort that is the
            ' one with the later timestamp. Every entry must be at least 10 characters long.
            If _commandArgs(i).Substring(0, 10).CompareTo(_commandArgs(i + 1).Substring(0, 10)) <> 0 Then
                A.Add(_commandArgs(i + 1))
            End If
            ' The loop stops after comparing index 8 with index 9. So at most the first ten sorted
            ' entries are kept, plus the empty slot at index 0.
            If i + 1 = 9 Then
                Exit For
            End If
        Next
        _commandArgs = DirectCast(A.ToArray(GetType(String)), String())
        A.Clear()
        For i As Integer = 1 To _commandArgs.Length - 1
            Dim tmp As String() = Split(_commandArgs(i), "/")
            Dim itmp As Integer
            ' Entries whose score is 0 or unparsable are not displayed, and an entry that fails to
            ' format is dropped by the Catch. The rank shown is the list position, so a dropped
            ' entry leaves a gap in the numbering.
            Integer.TryParse(tmp(0), itmp)
            If itmp > 0 Then
                Try
                    A.Add(StrConv(i.ToString.PadLeft(2, " "c), vbWide) & "位　" & StrConv(itmp.ToString.PadLeft(10, " "c), vbWide) & "点" & tmp(2) & "　" & Long.Parse(tmp(1)).ToString("0000/00/00 00:00:00"))
                Catch ex As Exception

                End Try
            End If
        Next
        _rankingLines = DirectCast(A.ToArray(GetType(String)), String())
        _controller.SetPhase(0)
        BeginFadeOut()
    End Sub

    Private Sub UpdateUnits()
        ' Experience, poison and healing below run only when TickCounter converts to True.
        Dim isTick As Boolean = _controller.TickCounter
        For neko As Integer = 0 To _activeUnits2.Length - 1
            If _activeUnits2(neko).IsDeployed Then
                If _activeUnits2(neko).IsMoving Then
                    ' When UpdateStatus returns True, the unit's range is cleared from its cell
                    ' before UpdateStatus runs again.
                    If _activeUnits2(neko).UpdateStatus(_activeTemplates(_activeUnits2(neko).GetCommanderIndex), _cellGrid) Then
                        _cellGrid(_activeUnits2(neko)._position.X, _activeUnits2(neko)._position.Y).RemoveTarget(_activeUnits2(neko).GetSlotId)
                        _activeUnits2(neko).UpdateStatus(_activeTemplates(_activeUnits2(neko).GetCommanderIndex), _cellGrid)
                    End If

                Else
                    If _activeUnits2(neko).Advance(_activeTemplates(_activeUnits2(neko).GetCommanderIndex)) Then
                        Dim result As String = _controller.ResolveAttacks(_cellGrid, _activeUnits2(neko), _activeUnits2, _activeTemplates(_activeUnits2(neko).GetCommanderIndex), _activeUnits)
                        If result.Length > 0 Then
                            ' The result is a comma-separated list. COMLVUP and PAUSE are
                            ' commands, a number is passed to LoadLine, and anything else is
                            ' ignored.
                            For Each command As String In result.Split(","c)
                                If command.CompareTo("COMLVUP") = 0 Then
                                    ' Power 5, 6 and 7 refresh the deployed units in slots 0–4,
                                    ' 5–9 and 10–14 respectively. Other powers refresh nothing.
                                    Select Case _activeUnits2(neko).GetSquadSlot
                                        Case 5
                                            For ik As Integer = 0 To 4
                                                If _activeUnits2(ik).IsDeployed Then
                                                    _activeUnits2(ik).UpdateStatus(_activeTemplates(_activeUnits2(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next

                                        Case 6
                                            For ik As Integer = 5 To 9
                                                If _activeUnits2(ik).IsDeployed Then
                                                    _activeUnits2(ik).UpdateStatus(_activeTemplates(_activeUnits2(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case 7
                                            For ik As Integer = 10 To 14
                                                If _activeUnits2(ik).IsDeployed Then
                                                    _activeUnits2(ik).UpdateStatus(_activeTemplates(_activeUnits2(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case Else
                                    End Select
                                ElseIf command.CompareTo("PAUSE") = 0 Then
                                    _isInputBlocked = True

                                Else
                                    Dim tmp As Integer
                                    If Integer.TryParse(command, tmp) Then
                                        _animator.LoadLine(tmp)

                                    End If
                                End If
                            Next
                        End If
                    End If
                    If isTick Then
                        If _activeUnits2(neko).CanUseSkill(18) Then
                            If _activeUnits2(neko).GetLevel < 99 AndAlso _activeUnits2(neko).HasBuff(0) = False Then
                                ' Experience per tick is (state + 11) \ 10. For example, state 0
                                ' gives 1, state 9 gives 2 and state 98 gives 10. There is no gain
                                ' once state reaches 99.
                                If _activeUnits2(neko).AddExperience((_activeUnits2(neko).GetLevel + 11) \ 10) Then
                                    _controller.ShowLevelUpUnit(_activeUnits2(neko))
                                    _activeUnits2(neko).UpdateStatus(_activeTemplates(_activeUnits2(neko).GetCommanderIndex), _cellGrid)

                                End If
                            End If
                        End If
                        ' Poison and healing exclude each other within a tick, so a poisoned unit
                        ' with health above 0 does not heal.
                        If _activeUnits2(neko).GetBuffLevel(1) > 0 AndAlso _activeUnits2(neko).GetHealth > 0 Then
                            Dim wasBuffed As Boolean = _activeUnits2(neko).HasBuff(0)
                            Dim damage As Integer = _activeUnits2(neko).ApplyPoison
                            ' DefeatCount grows only on the tick where the poison itself sets buff
                            ' 0, not when buff 0 was already set.
                            If wasBuffed = False AndAlso _activeUnits2(neko).HasBuff(0) Then
                                _controller.DefeatCount += 1 + (_activeUnits2(neko).GetDownCost)
                            End If
                            _controller.ShowDamage(_activeUnits2(neko), damage)

                        Else
                            If _activeUnits2(neko).GetHealth < _activeUnits2(neko).GetMaxHealth Then
                                If _activeUnits2(neko).CanUseSkill(18) Then
                                    If _activeUnits2(neko).HasBuff(0) = False Then
                                        ' Heal per tick is bonus total × max health, divided by
                                        ' 750 or 1000 with skill 18 and by 1000 or 2000 without
                                        ' it. The smaller divisor applies when the timer has
                                        ' reached the interval, and the heal is at least 1. For
                                        ' example, bonus 30 and max health 500 give 20, 15 or 7.
                                        ' The product must fit in an Integer.
                                        If _activeUnits2(neko).GetTimer >= _activeUnits2(neko).ComputeInterval(_activeTemplates(_activeUnits2(neko).GetCommanderIndex)) Then
                                            Dim tmp As Integer = _activeTemplates(_activeUnits2(neko).GetCommanderIndex).GetBonusTotal * _activeUnits2(neko).GetMaxHealth \ 750
                                            If tmp = 0 Then tmp = 1
                                            _activeUnits2(neko).Heal(tmp)
                                        Else
                                            Dim tmp As Integer = _activeTemplates(_activeUnits2(neko).GetCommanderIndex).GetBonusTotal * _activeUnits2(neko).GetMaxHealth \ 1000
                                            If tmp = 0 Then tmp = 1
                                            _activeUnits2(neko).Heal(tmp)
                                        End If
                                    End If
                                Else
                                    If _activeUnits2(neko).HasBuff(0) = False Then
                                        If _activeUnits2(neko).GetTimer >= _activeUnits2(neko).ComputeInterval(_activeTemplates(_activeUnits2(neko).GetCommanderIndex)) Then
                                            Dim tmp As Integer = _activeTemplates(_activeUnits2(neko).GetCommanderIndex).GetBonusTotal * _activeUnits2(neko).GetMaxHealth \ 1000
                                            If tmp = 0 Then tmp = 1
                                            _activeUnits2(neko).Heal(tmp)
                                        Else
                                            Dim tmp As Integer = _activeTemplates(_activeUnits2(neko).GetCommanderIndex).GetBonusTotal * _activeUnits2(neko).GetMaxHealth \ 2000
                                            If tmp = 0 Then tmp = 1
                                            _activeUnits2(neko).Heal(tmp)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This is a second Advance in the same tick. Its result is ignored, so no
                    ' attacks are resolved for it.
                    If _activeUnits2(neko).GetTimer >= _activeUnits2(neko).ComputeInterval(_activeTemplates(_activeUnits2(neko).GetCommanderIndex)) Then
                        If _activeUnits2(neko).CanUseSkill(2) Then

                            _activeUnits2(neko).Advance(_activeTemplates(_activeUnits2(neko).GetCommanderIndex))
                        End If
                    End If
                End If
                ' Timers advance for every deployed unit, finished or not.
                _activeUnits2(neko).UpdateTimers()
                If _activeUnits2(neko).IsMoving OrElse _activeUnits2(neko).HasBuff(4) Then
                    If _activeUnits2(neko).HasTotal(2) OrElse _activeUnits2(neko).HasTotal(3) Then

                        _activeUnits2(neko).ResetCombo()
                        _activeUnits2(neko).ClearCounters()
                    End If
                End If
            End If
        Next
    End Sub


#End Region


#End Region

#Region "メンバ変数"


    Private _parentMenu As WorldMapForm
    Private _stageFilePath As String
    Private _rankingText As String
    Private _chapterNo As Integer


    Private _stageNo As Integer

    Private _dataSlot As Integer
    Private _lastMessage As String



    Private _msPerTick As Double
    Private _framesThisSecond As Integer
    Private _spawnLimit As Integer
    Private _bonusRate As Double

    Private _currentFrames As Integer
    Private _kills As Integer

    Private _pendingFrames As Integer
    Private _lastPendingFrames As Integer


    Private _highScore As Integer
    Private _coins As Integer


    Private _frameClock As Stopwatch
    Private _fpsStopwatch As Stopwatch

    Private _fpsClock As Stopwatch
    Private _isRedrawing As Boolean
    Private _isPaused As Boolean
    Private _panelWindow As RectHolder
    Private _gameWindow As RectHolder
    Private _panelSlot1 As RectHolder
    Private _panelSlot2 As RectHolder
    Private _panelSlot3 As RectHolder
    Private _host As RectHolder
    Private _panelMessage As RectHolder
    Private _cursorTile As TextEffects.CachedTexture
    Private _hoverTile As TextEffects.CachedTexture
    Private _selectedTile As TextEffects.CachedTexture
    Private _marker As TextEffects.CachedTexture
    Private _levelMarkers() As TextEffects.CachedTexture
    Private _goalTile As TextEffects.CachedTexture
    Private _startTile As TextEffects.CachedTexture
    Private _previousTile As TextEffects.CachedTexture
    Private _nextTile As TextEffects.CachedTexture
    Private _markedTile As TextEffects.CachedTexture
    Private _targetTile As TextEffects.CachedTexture
    Private _cellGrid(,) As Tile2
    Private _spawnTiles() As TextEffects.CachedTexture
    Private _clickPoints() As Point
    Private _controller As BattleState2
    Private _animator As EventScript
    Private _queuedWaves As Integer
    Private _isAutoMode As Boolean
    Private _primaryDelay As Integer
    Private _isLoaded As Boolean
    Private _isInputBlocked As Boolean
    Private _isDirty As Boolean
    Private _isAnimating As Boolean
    Private _hasSubMenu As Boolean
    Private _isBoss As Boolean
    Private _hasRecord As Boolean
    Private _canShowRanking As Boolean
    Private _isForcedClose As Boolean


    ''' <summary>
    ''' True after a win and False after a loss. It decides whether unit usage counts rise or fall.
    ''' </summary>
    Private _isDebugMode As Boolean
    Private _isRankUp As Boolean


    Private _fadeHoldCount As Integer
    Private _isFadingFromBlack As Boolean
    Private _isFadingToBlack As Boolean
    Private _fadeLevel As Integer
    Private _cursorX As Integer


    Private _currentLevel As Integer
    Private _cellSize As Integer
    Private _levelStep As Integer

    ''' <summary>
    ''' Ranking entries in the form "score/timestamp/mark". Index 0 holds the record being saved.
    ''' </summary>
    Private _commandArgs() As String
    Private _rankingLines() As String
    Private _timestamp As String
    Private _savedLines() As String
    Private _pendingLines() As String


    Private _gridWidth As Integer
    Private _entryIndex As Integer
    Private _turnCount As Integer
    Private _comboCount As Integer
    Private _maxCombo As Integer
    Private _deaths As Integer
    Private _stepCount As Integer
    Private _pathPoints() As Point
    Private _pointTable() As Point


    Private _groupTable As ArrayList

    Private _baseTemplates() As Unit2
    Private _activeUnits() As Unit2
    Private _layerTiles(,,) As TextEffects.CachedTexture
    Private _snapshotTiles(,,) As TextEffects.CachedTexture
    Private _unitPool() As Unit
    Private _activeUnits2() As Unit
    Private _mapTiles(,) As TextEffects.CachedTexture
    Private _mapTilesBackup(,) As TextEffects.CachedTexture
    Private _effects() As BattleState
    Private _activeTemplates() As BattleState
    Private _browser As WebBrowser


    Private _idleCounterA As Integer
    Private _idleCounterB As Integer


    Private _origin As Point
    Private _dragStart As Point
    Private _scrollOffset As Integer

    Private _scrollStep As Integer


    Private _bobPhase As Integer
    Private _bobCounter As Integer
    Private _bobDirection As Boolean
    Private _titleText As String
    Private _subtitleText As String
    Private _helpText As String
    Private _nameInput As String
    Private _playerName As String
    Private _modeText As String
    Private _stageName As String
    Private _footerText As String
    Private _scoreText As String
    Private _goldText As String
    Private _waveText As String
    Private _multiplier As Double
    Private _comboRate As Double
    Private _pathKey As String
    Private _logText As String
    Private _rankText As String
    Private _pointText As String
    Private _coinText As String

    Private _leftovers() As String


#End Region

End Class
