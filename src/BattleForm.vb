' Provides a fixed 800×600 battle window whose black panel holds a picture-box canvas, plus three
' Windows Forms timers owned by the form's component container. When a battle ends, FinishBattle
' scores it: it grants AP bonuses from HP, gauge, damage taken and how many squad groups were
' used, raises or lowers the fidelity of each deployed unit in GlobalData.ActiveSession, then
' rebuilds the ranking table and its display lines. UpdateSquadUnits steps every deployed squad
' unit once per call, covering movement, attacks and the commands they return, experience, poison,
' healing and timers. Both methods share _controller, _squadUnits, _commanders and _cellGrid.
' FinishBattle must run last, because it ends with SetPhase(0) and BeginFadeOut.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form dispose even if disposing the container throws.
        Try
            ' The container is disposed only on an explicit Dispose call, not from a finalizer.
            ' Disposing it also disposes the three timers that were created with it.
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Owns SpsCheckTimer, SpsTimer and TimerFPS, because each is constructed with this container.
    ''' </summary>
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

    ''' <summary>
    ''' Both timers are created with a 1 ms interval but are not enabled in InitializeComponent. A
    ''' Windows Forms timer raises Tick on the UI thread.
    ''' </summary>
    Friend WithEvents SpsCheckTimer As System.Windows.Forms.Timer
    Friend WithEvents SpsTimer As System.Windows.Forms.Timer

#Region "初期化・更新・終了　BackgroundWorker"

    ''' <summary>
    ''' Sets the result flags and disables the controls before any scoring, so the screen is already
    ''' in result mode while the AP and session data are updated.
    ''' </summary>
    Private Sub FinishBattle()
        _isResultScreen = True
        Me.SetControlsEnabled(False)
        ' The 14-digit timestamp is stored in each ranking record. It is later parsed as a Long
        ' and shown with the "0000/00/00 00:00:00" pattern.
        _timestamp = Date.Now.ToString("yyyyMMddHHmmss")
        ' A gauge above zero counts as a win. Zero or less takes the loss branch.
        If _controller.GetGauge > 0 Then
            Call AudioPlayer.PlayResultJingle(1)
            _isStageCleared = True
            _isBattleOver = True
            _controller.GainAp(_controller.GetHp)
            ' The gauge bonus is its floored percentage times 1000 when the gauge is full,
            ' otherwise times 500. For example, 75 of 100 gives 75×500 = 37500, and 100 of 100
            ' gives 100×1000 = 100000.
            If _controller.GetGauge = _controller.GetGaugeMax Then
                _controller.GainAp(Math.Floor(_controller.GetGauge / _controller.GetGaugeMax * 100) * 1000)
            Else
                _controller.GainAp(Math.Floor(_controller.GetGauge / _controller.GetGaugeMax * 100) * 500)
            End If
            ' When GetApLost is 0, the whole running total, HP and gauge bonuses included, is
            ' multiplied by 1.5 and floored.
            If _controller.GetApLost = 0 Then
                ' Both branches set the rate, so after a win the field holds the multiplier that
                ' was actually applied.
                _noDamageRate = 1.5
                _controller.SetAp(Math.Floor(_controller.GetAp * _noDamageRate))
            Else
                _noDamageRate = 1
            End If
            ' Counts the groups of five slots (groups 0 to 2) that have at least one deployed
            ' unit. Exit For leaves the inner loop at the first deployed member, so each group
            ' adds at most 1. For example, deployed slots 0, 3 and 7 give d = 2.
            Dim d As Integer = 0
            For i As Integer = 0 To 2
                For id As Integer = 0 To 4
                    If _squadUnits(i * 5 + id).IsDeployed Then
                        d += 1
                        Exit For
                    End If
                Next
            Next
            ' Fewer groups earn a larger multiplier. A d of 0 or 3 falls to Case Else and gets 1.
            Select Case d
                Case 1
                    _squadBonusRate = 1.5
                Case 2
                    _squadBonusRate = 1.25
                Case Else
                    _squadBonusRate = 1
            End Select
            ' This is applied after the no-damage multiplier, so the two compound. For example,
            ' 10000 AP becomes 15000 and then 22500 when one group won without damage.
            _controller.SetAp(Math.Floor(_controller.GetAp * _squadBonusRate))

            ' Pending unlocks are merged only on a win. The IndexOf check keeps UnlockedStages
            ' free of duplicates.
            For Each stageKey As String In GlobalData.ActiveSession.PendingUnlocks
                If GlobalData.ActiveSession.UnlockedStages.IndexOf(stageKey) = -1 Then
                    GlobalData.ActiveSession.UnlockedStages.Add(stageKey)
                End If
            Next
        Else
            Call AudioPlayer.PlayResultJingle(2)
            _isStageCleared = False
            _isBattleOver = True
            _squadBonusRate = 1

        End If
        ' Each deployed unit gains 1 fidelity on a win, capped at 1000, or loses 1 on a loss,
        ' floored at 0. The value is stored per team id and unit index.
        For i As Integer = 0 To GlobalData.ActiveSession.TeamComrades.Length - 1
            Dim teamId As Integer = GlobalData.ActiveSession.TeamComrades(i)
            For id As Integer = 0 To 4
                ' This assumes _squadUnits holds five slots for each entry of TeamComrades.
                Dim unitSlot As Integer = i * 5 + id
                If _squadUnits(unitSlot).IsDeployed Then
                    Dim unitIndex As Integer = _squadUnits(unitSlot).GetIndex
                    If _isStageCleared Then
                        GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) += 1
                        If GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) > 1000 Then
                            GlobalData.ActiveSession.UnitFidelity(teamId)(unitIndex) = 1000
                        End If
                        ' Records each unit index at most once in UsedUnitNumbers.
                        If Array.IndexOf(Of Integer)(GlobalData.ActiveSession.UsedUnitNumbers, unitIndex) = -1 Then
                            ' ReDim Preserve with the current Length as the new upper bound grows
                            ' the array by one element. For example, 3 elements become 4, and the
                            ' new slot at index 3 receives the unit index.
                            ReDim Preserve GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length)

                            GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length - 1) = unitIndex
                            ' Re-sorting after every insert keeps UsedUnitNumbers ascending.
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

        ' A record reads "score/timestamp/mark", with the score zero-padded to 10 digits so that
        ' string order matches numeric order. For example, 4500 AP on a win becomes
        ' "0000004500/<timestamp>/☆". A loss uses a full-width space as the mark.
        If _isStageCleared Then
            _rankingEntries(0) = _controller.GetAp.ToString.PadLeft(10, "0"c) & "/" & _timestamp & "/" & "☆"
        Else
            _rankingEntries(0) = _controller.GetAp.ToString.PadLeft(10, "0"c) & "/" & _timestamp & "/" & "　"
        End If
        ' With only slot 0 present, any positive AP counts as a rank-up. Otherwise the new AP is
        ' compared with the score in slot 1, which this method's own rebuild leaves holding the
        ' highest earlier score.
        If _rankingEntries.Length = 1 Then
            If _controller.GetAp > 0 Then
                _isRankUp = True
            Else
                _isRankUp = False
            End If
        Else
            Dim Temp As Integer
            ' An unreadable score in slot 1 means no rank-up. A 10-digit score above
            ' Integer.MaxValue also fails TryParse.
            If Integer.TryParse(Split(_rankingEntries(1).ToString, "/")(0), Temp) Then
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
            ' A rank-up is withdrawn whenever IsHpConsistent returns False.
            If _controller.IsHpConsistent = False Then
                _isRankUp = False
            End If
        End If
        ' Ranking can be shown only when net connect is enabled and CanSubmitRanking agrees.
        If GlobalData.ActiveSession.EnableNetConnect Then
            _canShowRanking = GlobalData.CanSubmitRanking()
        Else
            _canShowRanking = False
        End If
        ' Sorting and then reversing puts the highest zero-padded score first. Equal scores end up
        ' ordered by timestamp descending, so the newest comes first.
        Array.Sort(Of String)(_rankingEntries)
        Array.Reverse(_rankingEntries)

        ' Rebuilds the table as a blank slot 0 followed by the sorted records. A record is kept
        ' only if its score differs from the record just before it, so runs of equal scores
        ' collapse to their first (newest) entry.
        Dim A As New ArrayList
        ' Index 0 stays empty because the next FinishBattle writes the new record there. Ranked
        ' entries start at index 1.
        A.Add("")
        A.Add(_rankingEntries(0))
        For i As Integer = 0 To _rankingEntries.Length - 1
            ' Stops before i + 1 would pass the end of the array.
            If i + 1 > _rankingEntries.Length - 1 Then Exit For
            If _rankingEntries(i).Substring(0, 10).CompareTo(_rankingEntries(i + 1).Substring(0, 10)) <> 0 Then
                A.Add(_rankingEntries(i + 1))
            End If
            ' Only sorted positions up to 9 are examined, so the new table holds at most 11
            ' strings: the blank slot 0 and up to 10 ranked records.
            If i + 1 = 9 Then
                Exit For
            End If
        Next
        _rankingEntries = DirectCast(A.ToArray(GetType(String)), String())
        A.Clear()
        ' Builds display lines from slot 1 onward. Records with a score of 0, or one that fails to
        ' parse, are skipped because itmp stays 0. The rank number is the slot index, so a skipped
        ' record leaves a gap in the numbering.
        For i As Integer = 1 To _rankingEntries.Length - 1
            Dim tmp As String() = Split(_rankingEntries(i), "/")
            Dim itmp As Integer
            Integer.TryParse(tmp(0), itmp)
            If itmp > 0 Then
                ' Any record with fewer than three fields, or a timestamp that does not parse as a
                ' Long, throws here and is dropped without a line.
                Try
                    ' The rank is padded to 2 characters and the score to 10, both with spaces,
                    ' then converted to full-width by StrConv with vbWide. The mark and the
                    ' formatted timestamp follow.
                    A.Add(StrConv(i.ToString.PadLeft(2, " "c), vbWide) & "位　" & StrConv(itmp.ToString.PadLeft(10, " "c), vbWide) & "点" & tmp(2) & "　" & Long.Parse(tmp(1)).ToString("0000/00/00 00:00:00"))
                Catch ex As Exception

                End Try
            End If
        Next
        _rankingLines = DirectCast(A.ToArray(GetType(String)), String())
        ' Runs after all scoring and ranking work, then starts the fade-out.
        _controller.SetPhase(0)
        BeginFadeOut()
    End Sub

    ''' <summary>
    ''' Walks every slot in index order and processes only deployed units. A moving unit is only
    ''' updated; a unit that is not moving advances, attacks, gains experience, is poisoned or
    ''' healed, and may advance a second time.
    ''' </summary>
    Private Sub UpdateSquadUnits()
        ' Read once before the loop, so every unit in this pass sees the same tick state.
        Dim isTick As Boolean = _controller.TickCounter
        For slot As Integer = 0 To _squadUnits.Length - 1
            If _squadUnits(slot).IsDeployed Then
                If _squadUnits(slot).IsMoving Then
                    ' When UpdateStatus returns True, the unit's slot id is removed from the tile
                    ' at its position. UpdateStatus then runs a second time, with that tile no
                    ' longer listing the unit.
                    If _squadUnits(slot).UpdateStatus(_commanders(_squadUnits(slot).GetCommanderIndex), _cellGrid) Then
                        _cellGrid(_squadUnits(slot)._position.X, _squadUnits(slot)._position.Y).RemoveTarget(_squadUnits(slot).GetSlotId)
                        _squadUnits(slot).UpdateStatus(_commanders(_squadUnits(slot).GetCommanderIndex), _cellGrid)
                    End If

                Else
                    ' Only when Advance returns True are attacks resolved. The result is a
                    ' comma-separated list of commands.
                    If _squadUnits(slot).Advance(_commanders(_squadUnits(slot).GetCommanderIndex)) Then
                        Dim result As String = _controller.ResolveAttacks(_cellGrid, _squadUnits(slot), _squadUnits, _commanders(_squadUnits(slot).GetCommanderIndex), _enemies)
                        If result.Length > 0 Then
                            For Each command As String In result.Split(","c)
                                If command.CompareTo("COMLVUP") = 0 Then
                                    ' "COMLVUP" refreshes the status of the deployed units in the
                                    ' group that matches the acting unit's squad slot: 5 covers
                                    ' slots 0–4, 6 covers 5–9 and 7 covers 10–14. Any other squad
                                    ' slot refreshes nothing.
                                    Select Case _squadUnits(slot).GetSquadSlot
                                        Case 5
                                            For ik As Integer = 0 To 4
                                                If _squadUnits(ik).IsDeployed Then
                                                    _squadUnits(ik).UpdateStatus(_commanders(_squadUnits(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next

                                        Case 6
                                            For ik As Integer = 5 To 9
                                                If _squadUnits(ik).IsDeployed Then
                                                    _squadUnits(ik).UpdateStatus(_commanders(_squadUnits(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case 7
                                            For ik As Integer = 10 To 14
                                                If _squadUnits(ik).IsDeployed Then
                                                    _squadUnits(ik).UpdateStatus(_commanders(_squadUnits(ik).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case Else
                                    End Select
                                ElseIf command.CompareTo("PAUSE") = 0 Then
                                    ' A "PAUSE" command sets the input block flag.
                                    _isInputBlocked = True

                                Else
                                    Dim tmp As Integer
                                    ' Any other command that parses as an integer loads that event
                                    ' script line. Non-numeric or empty entries, such as the empty
                                    ' string between two adjacent commas, are ignored.
                                    If Integer.TryParse(command, tmp) Then
                                        _eventScript.LoadLine(tmp)

                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Experience, poison and healing run only on passes where the tick value read
                    ' at the start is True.
                    If isTick Then
                        If _squadUnits(slot).CanUseSkill(18) Then
                            If _squadUnits(slot).GetLevel < 99 AndAlso _squadUnits(slot).HasBuff(0) = False Then
                                ' The experience gain is (level + 11) \ 10 using integer division.
                                ' Level 9 gains 2, level 89 gains 10 and level 98 gains 10. Units
                                ' at level 99 or with buff 0 gain nothing.
                                If _squadUnits(slot).AddExperience((_squadUnits(slot).GetLevel + 11) \ 10) Then
                                    _controller.ShowLevelUpUnit(_squadUnits(slot))
                                    _squadUnits(slot).UpdateStatus(_commanders(_squadUnits(slot).GetCommanderIndex), _cellGrid)

                                End If
                            End If
                        End If
                        ' A unit with buff level 1 and health above zero takes poison damage
                        ' instead of healing on this tick. The two branches never both run.
                        If _squadUnits(slot).GetBuffLevel(1) > 0 AndAlso _squadUnits(slot).GetHealth > 0 Then
                            Dim wasBuffed As Boolean = _squadUnits(slot).HasBuff(0)
                            Dim damage As Integer = _squadUnits(slot).ApplyPoison
                            ' Buff 0 turning on during ApplyPoison adds 1 + GetDownCost to
                            ' DefeatCount. Because wasBuffed must be False, a unit that already
                            ' had buff 0 is not counted again.
                            If wasBuffed = False AndAlso _squadUnits(slot).HasBuff(0) Then
                                _controller.DefeatCount += 1 + (_squadUnits(slot).GetDownCost)
                            End If
                            _controller.ShowDamage(_squadUnits(slot), damage)

                        Else
                            ' Healing applies only below max health and never while buff 0 is
                            ' active.
                            If _squadUnits(slot).GetHealth < _squadUnits(slot).GetMaxHealth Then
                                If _squadUnits(slot).CanUseSkill(18) Then
                                    If _squadUnits(slot).HasBuff(0) = False Then
                                        ' Heal per tick is bonus total × max health, divided by
                                        ' 750 or 1000 with skill 18 and by 1000 or 2000 without
                                        ' it. The smaller divisor applies when the timer has
                                        ' reached the interval, and the heal is at least 1. For
                                        ' example, bonus 30 and max health 500 give 20, 15 or 7.
                                        ' The product must fit in an Integer.
                                        If _squadUnits(slot).GetTimer >= _squadUnits(slot).ComputeInterval(_commanders(_squadUnits(slot).GetCommanderIndex)) Then
                                            Dim tmp As Integer = _commanders(_squadUnits(slot).GetCommanderIndex).GetBonusTotal * _squadUnits(slot).GetMaxHealth \ 750
                                            If tmp = 0 Then tmp = 1
                                            _squadUnits(slot).Heal(tmp)
                                        Else
                                            Dim tmp As Integer = _commanders(_squadUnits(slot).GetCommanderIndex).GetBonusTotal * _squadUnits(slot).GetMaxHealth \ 1000
                                            If tmp = 0 Then tmp = 1
                                            _squadUnits(slot).Heal(tmp)
                                        End If
                                    End If
                                Else
                                    If _squadUnits(slot).HasBuff(0) = False Then
                                        If _squadUnits(slot).GetTimer >= _squadUnits(slot).ComputeInterval(_commanders(_squadUnits(slot).GetCommanderIndex)) Then
                                            Dim tmp As Integer = _commanders(_squadUnits(slot).GetCommanderIndex).GetBonusTotal * _squadUnits(slot).GetMaxHealth \ 1000
                                            If tmp = 0 Then tmp = 1
                                            _squadUnits(slot).Heal(tmp)
                                        Else
                                            Dim tmp As Integer = _commanders(_squadUnits(slot).GetCommanderIndex).GetBonusTotal * _squadUnits(slot).GetMaxHealth \ 2000
                                            If tmp = 0 Then tmp = 1
                                            _squadUnits(slot).Heal(tmp)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' A unit whose timer has reached its interval and that has skill 2 advances a
                    ' second time. That call's return value is ignored, so ResolveAttacks does not
                    ' run for it.
                    If _squadUnits(slot).GetTimer >= _squadUnits(slot).ComputeInterval(_commanders(_squadUnits(slot).GetCommanderIndex)) Then
                        If _squadUnits(slot).CanUseSkill(2) Then

                            _squadUnits(slot).Advance(_commanders(_squadUnits(slot).GetCommanderIndex))
                        End If
                    End If
                End If
                ' Runs for every deployed unit, moving or not, after all the timer comparisons
                ' above. Those comparisons therefore use the timer value from before this update.
                _squadUnits(slot).UpdateTimers()
                ' A unit that is moving or has buff 4 loses its combo and counters, but only when
                ' HasTotal(2) or HasTotal(3) is True.
                If _squadUnits(slot).IsMoving OrElse _squadUnits(slot).HasBuff(4) Then
                    If _squadUnits(slot).HasTotal(2) OrElse _squadUnits(slot).HasTotal(3) Then

                        _squadUnits(slot).ResetCombo()
                        _squadUnits(slot).ClearCounters()
                    End If
                End If
            End If
        Next
    End Sub


#End Region


#End Region

#Region "メンバ変数"


    Private _worldMap As WorldMapForm
    Private _stageFilePath As String
    Private _rankingText As String
    Private _gameNo As Integer


    Private _stageNo As Integer

    Private _areaNo As Integer
    Private _stageKey As String



    Private _msPerTick As Double
    Private _framesThisSecond As Integer
    Private _spawnLimit As Integer
    Private _msPerDraw As Double

    Private _stepsThisSecond As Integer
    Private _lastStepRate As Integer

    Private _drawsThisSecond As Integer
    Private _lastDrawRate As Integer


    Private _speedIndex As Integer
    Private _gameSpeed As Integer


    Private _frameClock As Stopwatch
    Private _fpsStopwatch As Stopwatch

    Private _fpsClock As Stopwatch
    Private _isRedrawing As Boolean
    Private _isInGameLoop As Boolean
    Private _panelWindow As RectHolder
    Private _gameWindow As RectHolder
    Private _panelSlot1 As RectHolder
    Private _panelSlot2 As RectHolder
    Private _panelSlot3 As RectHolder
    Private _panelGauge As RectHolder
    Private _panelMessage As RectHolder
    Private _cursorTile As TextEffects.CachedTexture
    Private _attackIcon As TextEffects.CachedTexture
    Private _intervalIcon As TextEffects.CachedTexture
    Private _marker As TextEffects.CachedTexture
    Private _levelMarkers() As TextEffects.CachedTexture
    Private _medalIcon0 As TextEffects.CachedTexture
    Private _elementIcon0 As TextEffects.CachedTexture
    Private _medalIcon1 As TextEffects.CachedTexture
    Private _elementIcon1 As TextEffects.CachedTexture
    Private _medalIcon2 As TextEffects.CachedTexture
    Private _elementIcon2 As TextEffects.CachedTexture
    ''' <summary>
    ''' Indexed by X and Y positions. UpdateSquadUnits removes a unit's slot id from the tile at its
    ''' position.
    ''' </summary>
    Private _cellGrid(,) As Tile2
    Private _backgrounds() As TextEffects.CachedTexture
    Private _roadCells() As Point
    ''' <summary>
    ''' Holds the AP total, gauge, HP, phase and tick values that both methods read and write.
    ''' </summary>
    Private _controller As BattleState2
    ''' <summary>
    ''' Receives line numbers from the numeric commands that ResolveAttacks returns.
    ''' </summary>
    Private _eventScript As EventScript
    Private _clearEventLine As Integer
    Private _hasClearEvent As Boolean
    Private _loseEventLine As Integer
    Private _hasLoseEvent As Boolean
    ''' <summary>
    ''' Set to True by a "PAUSE" command during UpdateSquadUnits.
    ''' </summary>
    Private _isInputBlocked As Boolean
    Private _isBattleRunning As Boolean
    Private _isResultScreen As Boolean
    Private _isBattleOver As Boolean
    Private _isRankingPage As Boolean
    Private _isLeaving As Boolean
    Private _canShowRanking As Boolean
    Private _isForcedClose As Boolean


    ''' <summary>
    ''' Set together with _isBattleOver in both branches of FinishBattle, so after a battle the two
    ''' flags distinguish a win from a loss.
    ''' </summary>
    Private _isStageCleared As Boolean
    ''' <summary>
    ''' True only when the new AP beats the earlier top score and IsHpConsistent returns True.
    ''' </summary>
    Private _isRankUp As Boolean


    Private _fadeHoldCount As Integer
    Private _isFadingFromBlack As Boolean
    Private _isFadingToBlack As Boolean
    Private _fadeLevel As Integer
    Private _blinkAlpha As Integer


    Private _currentLevel As Integer
    Private _targetLevel As Integer
    Private _levelStep As Integer

    ''' <summary>
    ''' After FinishBattle, slot 0 is blank for the next record and slots 1 onward hold up to 10
    ''' "score/timestamp/mark" strings in descending order.
    ''' </summary>
    Private _rankingEntries() As String
    ''' <summary>
    ''' One formatted line per ranked record with a positive score, built at the end of
    ''' FinishBattle.
    ''' </summary>
    Private _rankingLines() As String
    Private _timestamp As String
    Private _waveStatements() As String
    Private _waveLines() As String


    Private _waveIndex As Integer
    Private _waveStatementIndex As Integer
    Private _waveWait As Integer
    Private _spawnTemplate As Integer
    Private _spawnInterval As Integer
    Private _spawnsLeft As Integer
    Private _stepCount As Integer
    Private _currentSpawnPoints() As Point
    Private _pointTable() As Point


    Private _pointGroups As ArrayList

    Private _enemyTemplates() As Unit2
    ''' <summary>
    ''' Passed to ResolveAttacks together with the squad, the grid and the acting unit's commander.
    ''' </summary>
    Private _enemies() As Unit2
    Private _enemySprites(,,) As TextEffects.CachedTexture
    Private _enemyPortraits(,,) As TextEffects.CachedTexture
    Private _unitPool() As Unit
    ''' <summary>
    ''' Grouped five slots per team, indexed as group × 5 + member. The "COMLVUP" handling touches
    ''' slots 0–14.
    ''' </summary>
    Private _squadUnits() As Unit
    Private _statusIcons(,) As TextEffects.CachedTexture
    Private _statusIconsLarge(,) As TextEffects.CachedTexture
    Private _effects() As BattleState
    ''' <summary>
    ''' Indexed by each squad unit's GetCommanderIndex. Every per-unit step uses the commander at
    ''' that index.
    ''' </summary>
    Private _commanders() As BattleState
    Private _browser As WebBrowser


    Private _readyUnitLeft As Integer
    Private _readyUnitRight As Integer


    Private _readyLeftPos As Point
    Private _readyRightPos As Point
    Private _scrollOffset As Integer

    Private _scrollStep As Integer


    Private _bobPhase As Integer
    Private _bobCounter As Integer
    Private _bobDirection As Boolean
    Private _winTitle As String
    Private _loseTitle As String
    Private _killBonusLabel As String
    Private _collectBonusLabel As String
    Private _remainingCurrencyLabel As String
    Private _defenceRateLabel As String
    Private _squadBonusLabel As String
    Private _subtotalLabel As String
    Private _damageLabel As String
    Private _noDamageBonusLabel As String
    Private _totalLabel As String
    ''' <summary>
    ''' Set to 1.5, 1.25 or 1 from the number of groups used on a win, and to 1 on a loss.
    ''' </summary>
    Private _squadBonusRate As Double
    ''' <summary>
    ''' Set to 1.5 when a win had no AP lost, otherwise 1. The loss branch does not assign it.
    ''' </summary>
    Private _noDamageRate As Double
    Private _currencyName As String
    Private _frailLabel As String
    Private _slowLabel As String
    Private _poisonLabel As String
    Private _sealLabel As String

    Private _enemyAbilityLabels() As String


#End Region

End Class
