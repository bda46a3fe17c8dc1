Partial Friend Structure Unit
    ''' <summary>
    ''' Buff slots 0 to 4 in _buffLevels and _buffTimers are set by TryApplyStun,
    ''' TryApplyPoison, TryApplyFragile, TryApplySlow and TryApplySeal in that order. Element 0 of
    ''' _maxHealths, _attackPowers and _intervals holds the value in use.
    ''' </summary>
    Private _squadSlot As Integer
    Private _flag As Boolean
    Private _slotId As Integer
    Private _commanderIndex As Integer
    Private _index As Integer
    Private _name As String
    Private _level As Integer
    Private _experience As Integer
    Private _levelCosts() As Integer
    Private _tiers() As Integer
    Private _downCost As Integer
    Private _moving As Boolean
    Private _timer As Integer
    Private _moveDistance As Integer
    Private _health As Integer
    Private _maxHealths() As Integer
    Private _attackPowers() As Integer
    Private _damage As Integer
    Private _intervals() As Integer
    Private _interval As Integer
    Private _damageSplit() As Integer
    Private _weaponKind As Integer
    Private _effectFrames As Integer
    Private _pose As Integer
    Private _poseFrames As Integer
    Private _grid(,) As Integer
    Private _baseRate As Double
    Private _rateScale As Double
    Private _path() As Point
    Private _target As Point
    Private _waypoints() As Point
    Public _skillRows()() As Integer
    Public _skillTotals() As Integer
    Private _facing As Integer
    Private _posX As Integer
    Private _posY As Integer
    Public _position As Point
    Private _moveDirX As Double
    Private _moveDirY As Double
    Private _pierce As Integer
    Private _reviveTime As Integer
    Private _extra As Integer
    Private _active As Boolean
    Private _animFrame As Integer
    Private _animInterval As Integer
    Private _animTimer As Integer
    Private _animRising As Boolean
    Private _combo As Integer
    Private _streak As Integer
    Private _fatigue As Integer
    Private _counters() As Integer
    Private _buffLevels() As Integer
    Private _buffTimers() As Integer
    Private _slowStrength As Integer

    ''' <summary>
    ''' The arrays passed in are stored by reference, apart from damageSplit when it is resized.
    ''' Health starts full at maxHealths(0). _skillRows is not set here, but CopyFrom reads it from its
    ''' source.
    ''' maxHealths, attackPowers, intervalTexts (intervals in steps, as text) and levelCosts (the
    ''' summon cost, which is also the first level's cost) hold the level 1 value, then optionally
    ''' what each level-up adds. grid is the range pattern with the unit on its middle cell, baseRate
    ''' the move speed in pixels per step, skillText the skill text (see ParseSkills), tiers the pool
    ''' indexes it can change class into ({-1} for none), downCost what a down costs the team beyond 1,
    ''' and reviveTime the down level (at least 1).
    ''' </summary>
    Public Sub Initialize(ByVal slotId As Integer, ByVal index As Integer, ByVal name As String, ByVal maxHealths() As Integer, ByVal attackPowers() As Integer, ByVal damageSplit() As Integer, ByVal intervalTexts() As String, ByVal grid(,) As Integer, ByVal baseRate As Double, ByVal skillText As String, ByVal levelCosts() As Integer, ByVal tiers() As Integer, ByVal downCost As Integer, ByVal reviveTime As Integer, ByVal weaponType As String)
        _flag = False
        _slotId = slotId
        _index = index
        _name = name
        _maxHealths = maxHealths
        _health = maxHealths(0)
        _attackPowers = attackPowers
        _intervals = New Integer(intervalTexts.Length - 1) {}
        For i As Integer = 0 To _intervals.Length - 1
            _intervals(i) = GlobalData.ParseHundredths(intervalTexts(i))
        Next
        _grid = grid
        _baseRate = baseRate
        _rateScale = 1
        _levelCosts = levelCosts
        _tiers = tiers
        _downCost = downCost
        _level = 0
        _experience = 0
        _timer = 0
        _facing = 3
        _active = True
        _pierce = 0
        _extra = 0
        _reviveTime = reviveTime
        _animRising = True
        _animTimer = 0
        _animFrame = 0
        _animInterval = 6
        _moving = False
        ParseSkills(skillText)
        _pose = 0
        _poseFrames = 0
        ' An unknown weapon type gets the same kind and cost as 剣１.
        Select Case weaponType
            Case "剣１"
                _weaponKind = 10
                _effectFrames = 5
            Case "剣２"
                _weaponKind = 11
                _effectFrames = 7
            Case "剣３"
                _weaponKind = 12
                _effectFrames = 7
            Case "魔法剣"
                _weaponKind = 39
                _effectFrames = 8
            Case "弓"
                _weaponKind = 20
                _effectFrames = 8
            Case "弾"
                _weaponKind = 21
                _effectFrames = 8
            Case "魔法(浄化)"
                _weaponKind = 30
                _effectFrames = 5
            Case "魔法(鈍足)"
                _weaponKind = 31
                _effectFrames = 5
            Case "魔法(毒化)"
                _weaponKind = 32
                _effectFrames = 5
            Case "魔法(封魔)"
                _weaponKind = 33
                _effectFrames = 5
            Case "魔法(火)"
                _weaponKind = 34
                _effectFrames = 7
            Case "魔法(風)"
                _weaponKind = 35
                _effectFrames = 7
            Case "拳"
                _weaponKind = 19
                _effectFrames = 9
            Case Else
                _weaponKind = 10
                _effectFrames = 5
        End Select
        _damageSplit = damageSplit
        ' ComputeDamage reads exactly indices 0 to 2. ReDim Preserve pads with zeros or truncates
        ' into a new array, leaving the caller's array unchanged.
        If _damageSplit.Length <> 3 Then
            ReDim Preserve _damageSplit(2)
        End If
        _buffLevels = New Integer(4) {}
        _buffTimers = New Integer(4) {}
        For i As Integer = 0 To 4
            _buffLevels(i) = 0
            _buffTimers(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Builds a battle copy scaled by fidelity. The lookup uses this unit's own _commanderIndex, so
    ''' SetCommanderIndex must come first, and it uses _index only after the line above sets it. A stored
    ''' value of 1000 gives fidelity 1: health and attack x1.5, interval x0.9, base rate x1.5.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As Unit)
        _flag = False
        _index = source._index
        _name = source._name
        Dim fidelity As Double = GlobalData.ActiveSession.UnitFidelity(_commanderIndex)(_index) / 1000
        _maxHealths = New Integer(source._maxHealths.Length - 1) {}
        For i As Integer = 0 To _maxHealths.Length - 1
            _maxHealths(i) = CInt(source._maxHealths(i) * (1 + 0.5 * fidelity))
        Next
        _health = _maxHealths(0)
        _attackPowers = New Integer(source._attackPowers.Length - 1) {}
        For i As Integer = 0 To _attackPowers.Length - 1
            _attackPowers(i) = CInt(source._attackPowers(i) * (1 + 0.5 * fidelity))
        Next
        _intervals = New Integer(source._intervals.Length - 1) {}
        For i As Integer = 0 To _intervals.Length - 1
            _intervals(i) = CInt(source._intervals(i) * (1 - 0.1 * fidelity))
        Next
        ' _grid, _tiers and _damageSplit stay shared with the source, while _levelCosts and the buff
        ' arrays are cloned.
        _grid = source._grid
        _baseRate = source._baseRate * (1 + 0.5 * fidelity)
        _rateScale = 1
        _levelCosts = CType(source._levelCosts.Clone(), Integer())
        _tiers = source._tiers
        _downCost = source.GetDownCost()
        _level = 0
        _experience = 0
        _facing = 3
        _timer = 0
        _active = True
        _pierce = 0
        _extra = 0
        _reviveTime = source._reviveTime
        _animRising = True
        _animTimer = 0
        _animFrame = 0
        _animInterval = 6
        _moving = False
        ' Each trail row holds 20 entries, one per skill id used by GetTotal. Row 0 starts at
        ' zero, so adding the source row makes it an exact copy.
        _skillTotals = New Integer(19) {}
        _skillRows = New Integer(source._skillRows.Length - 1)() {}
        For i As Integer = 0 To _skillRows.Length - 1
            _skillRows(i) = New Integer(19) {}
        Next
        For j As Integer = 0 To 19
            For k As Integer = 1 To source._skillRows.Length - 1
                _skillRows(k)(j) = source._skillRows(k)(j)
            Next
            _skillRows(0)(j) += source._skillRows(0)(j)
            ' Totals hold the raw row 0 values until RecomputeTotals divides them by 100 and adds
            ' the bonuses.
            _skillTotals(j) = source._skillRows(0)(j)
        Next
        _pose = 0
        _poseFrames = 0
        _weaponKind = source._weaponKind
        _effectFrames = source._effectFrames
        _damageSplit = source._damageSplit
        ' An existing three-element counter array is kept, values included.
        If _counters Is Nothing OrElse _counters.Length <> 3 Then
            _counters = New Integer(2) {}
        End If
        _buffLevels = CType(source._buffLevels.Clone(), Integer())
        _buffTimers = CType(source._buffTimers.Clone(), Integer())
    End Sub

    Public Function IsMoving() As Boolean
        Return _moving
    End Function

    ''' <summary>
    ''' Fragile adds 20% per level and skill 19 adds 20% per point, and skill 18 then takes two
    ''' thirds. With 100, fragile 1 and skill 19 at 2: floor(100 x 1.6) = 160, then 106.
    ''' </summary>
    Private Function ScaleByBuffs(ByVal value As Integer) As Integer
        If GetBuffLevel(2) > 0 Then
            If CanUseSkill(19) Then
                value = CInt(Math.Floor(value * (1 + GetBuffLevel(2) * 0.2 + GetTotal(19) * 0.2)))
            Else
                value = CInt(Math.Floor(value * (1 + GetBuffLevel(2) * 0.2)))
            End If
        ElseIf CanUseSkill(19) Then
            value = CInt(Math.Floor(value * (1 + GetTotal(19) * 0.2)))
        End If
        If CanUseSkill(18) Then
            value = CInt(Math.Floor(value / 3 * 2))
        End If
        Return value
    End Function

    ''' <summary>
    ''' Like ScaleByBuffs, but skill 19 adds 5% per point and skill 18 halves. The result is at
    ''' least 1: 1 halved floors to 0, then becomes 1.
    ''' </summary>
    Private Function ScaleByBuffsMinimumOne(ByVal value As Integer) As Integer
        If GetBuffLevel(2) > 0 Then
            If CanUseSkill(19) Then
                value = CInt(Math.Floor(value * (1 + GetBuffLevel(2) * 0.2 + GetTotal(19) * 0.05)))
            Else
                value = CInt(Math.Floor(value * (1 + GetBuffLevel(2) * 0.2)))
            End If
        ElseIf CanUseSkill(19) Then
            value = CInt(Math.Floor(value * (1 + GetTotal(19) * 0.05)))
        End If
        If CanUseSkill(18) Then
            value = CInt(Math.Floor(value * 0.5))
        End If
        If value <= 0 Then
            value = 1
        End If
        Return value
    End Function

    ''' <summary>
    ''' Capped at the maximum. A negative amount is not stopped at zero.
    ''' </summary>
    Public Sub Heal(ByVal amount As Integer)
        _health += amount
        If _health > _maxHealths(0) Then
            _health = _maxHealths(0)
        End If
    End Sub

    ''' <summary>
    ''' Buff timers drop by ticks x 150 before health changes by +amount, so a positive amount
    ''' raises health. A level 1 buff (3000) runs out after 20 ticks.
    ''' </summary>
    Public Sub AdjustHealth(ByVal amount As Integer, ByVal ticks As Integer)
        For i As Integer = 0 To 4
            If _buffLevels(i) > 0 Then
                _buffTimers(i) -= ticks * 150
                If _buffTimers(i) <= 0 Then
                    _buffLevels(i) = 0
                    _buffTimers(i) = 0
                    ' When slot 0 expires at exactly zero health, 5% of max health is restored
                    ' (500 gives 25) and poison is cleared. This happens before amount is applied.
                    If i = 0 AndAlso _health = 0 Then
                        _health += _maxHealths(0) \ 20
                        TryApplyPoison(0)
                    End If
                End If
            End If
        Next
        _health += amount
        If _health > _maxHealths(0) Then
            _health = _maxHealths(0)
        End If
    End Sub

    Public Sub SetSquadSlot(ByVal value As Integer)
        _squadSlot = value
    End Sub

    Public Sub SetSlotId(ByVal value As Integer)
        _slotId = value
    End Sub

    Public Sub SetCommanderIndex(ByVal value As Integer)
        _commanderIndex = value
    End Sub

    Public Sub SetTimer(ByVal value As Integer)
        _timer = value
    End Sub

    Public Function GetSquadSlot() As Integer
        Return _squadSlot
    End Function

    Public Function GetCommanderIndex() As Integer
        Return _commanderIndex
    End Function

    Public Function GetSlotId() As Integer
        Return _slotId
    End Function

    Public Function GetName() As String
        Return _name
    End Function

    Public Function GetIndex() As Integer
        Return _index
    End Function

    Public Function GetExperience() As Integer
        Return _experience
    End Function

    ''' <summary>
    ''' Level 99, the cap, has no next level and costs 0.
    ''' </summary>
    Public Function GetNextLevelCost() As Integer
        If _level = 99 Then
            Return 0
        End If
        Return _levelCosts(0)
    End Function

    Public Function GetLevel() As Integer
        Return _level
    End Function

    Public Function GetHealth() As Integer
        Return _health
    End Function

    Public Function GetMaxHealth() As Integer
        Return _maxHealths(0)
    End Function

    ''' <summary>
    ''' Damage is attack x (score - 1 + multiplier), where poison lowers the multiplier by 5% per
    ''' level. Attack 50, score 2 and streak 0 give 100, and a split of 60/30/10 gives 60, 30 and
    ''' 10.
    ''' </summary>
    Public Function ComputeDamage(ByVal state As BattleState) As Integer()
        If _buffLevels(1) > 0 Then
            _damage = CInt(Math.Floor(_attackPowers(0) * (state.GetAtpRate() - 1 + GetStreakBonus() * (1 - _buffLevels(1) * 0.05))))
            If _damage < 0 Then
                _damage = 0
            End If
        Else
            _damage = CInt(Math.Floor(_attackPowers(0) * (state.GetAtpRate() - 1 + GetStreakBonus())))
        End If
        Dim result As Integer() = New Integer(2) {}
        For i As Integer = 0 To 2
            result(i) = CInt(Math.Floor(_damage / 100 * _damageSplit(i)))
        Next
        Return result
    End Function

    Public Function GetAttackPower() As Integer
        Return _attackPowers(0)
    End Function

    Public Function GetAttackMultiplier() As Double
        If _buffLevels(1) > 0 Then
            Return GetStreakBonus() * (1 - _buffLevels(1) * 0.05)
        End If
        Return GetStreakBonus()
    End Function

    ''' <summary>
    ''' The interval is scaled by state.GetIntervalRate() and 20% per slow level (GetIntervalRate),
    ''' rounded up, divided by 100, then rounded by CInt (250 gives 2). The return value is at least
    ''' 1, while _interval keeps the unclamped value.
    ''' </summary>
    Public Function ComputeInterval(ByVal state As BattleState) As Integer
        _interval = CInt(Math.Ceiling(_intervals(0) * state.GetIntervalRate() * GetIntervalRate()) / 100)
        If _interval <= 0 Then
            Return 1
        End If
        Return _interval
    End Function

    Public Function GetBaseInterval() As Integer
        Return CInt(_intervals(0) / 100)
    End Function

    Public Function GetTotals() As Integer()
        Return _skillTotals
    End Function

    Public Function GetTimer() As Integer
        Return _timer
    End Function

    Public Function GetPosition() As Point
        Return New Point(_posX, _posY)
    End Function

    Public Function GetPosX() As Integer
        Return _posX
    End Function

    Public Function GetPosY() As Integer
        Return _posY
    End Function

    Public Function GetFacing() As Integer
        Return _facing
    End Function

    Public Function GetMoveDistance() As Integer
        Return _moveDistance
    End Function

    Public Function GetMoveDirX() As Double
        Return _moveDirX
    End Function

    Public Function GetMoveDirY() As Double
        Return _moveDirY
    End Function

    Public Function GetDownCost() As Integer
        Return _downCost
    End Function

    Public Function GetPierce() As Integer
        Return _pierce
    End Function

    Public Function GetAnimFrame() As Integer
        Return _animFrame
    End Function

    Public Function GetPose() As Integer
        Return _pose
    End Function

    Public Function GetPoseFrames() As Integer
        Return _poseFrames
    End Function

    Public Function GetWeaponKind() As Integer
        Return _weaponKind
    End Function

    Public Function GetEffectFrames() As Integer
        Return _effectFrames
    End Function

    Public Function GetTiers() As Integer()
        Return _tiers
    End Function

    Public Function GetTotal(ByVal id As Integer) As Integer
        Return _skillTotals(id)
    End Function

    Public Function HasTotal(ByVal id As Integer) As Boolean
        If _skillTotals(id) > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' While slot 4 is active, only skill 19 can be used. Any other skill needs a positive total.
    ''' </summary>
    Public Function CanUseSkill(ByVal id As Integer) As Boolean
        Return (_buffLevels(4) = 0 OrElse id = 19) AndAlso HasTotal(id)
    End Function

    Public Sub ResetCombo()
        _combo = 0
        _streak = 0
    End Sub

    ''' <summary>
    ''' Truncates, so a streak of 5 becomes 2.
    ''' </summary>
    Public Sub HalveStreak()
        _streak = CInt(Math.Truncate(_streak / 2))
        _combo = 0
    End Sub

    Public Function GetStreakBonus() As Integer
        Return _streak + 1
    End Function

    Public Function GetCombo() As Integer
        Return _combo
    End Function

    Public Sub SetFatigue(ByVal value As Integer)
        _fatigue = value
    End Sub

    Public Function GetFatigue() As Integer
        Return _fatigue
    End Function

    Public Function GetCounters() As Integer()
        Return _counters
    End Function

    ''' <summary>
    ''' _counters must exist, as CopyFrom ensures.
    ''' </summary>
    Public Sub ClearCounters()
        _fatigue = 0
        For i As Integer = 0 To _counters.Length - 1
            _counters(i) = 0
        Next
    End Sub

    Public Function HasBuff(ByVal id As Integer) As Boolean
        If _buffLevels(id) > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function GetBuffLevel(ByVal id As Integer) As Integer
        Return _buffLevels(id)
    End Function

    Public Function GetBuffTimer(ByVal id As Integer) As Integer
        Return _buffTimers(id)
    End Function

    ''' <summary>
    ''' Level -1 clears slot 0 and poison, and raises health to at least 30% of max. Otherwise only a
    ''' higher level replaces the buff, lasting 2100 + 900 x level: level 2 gives 3900, which is 26
    ''' ticks.
    ''' </summary>
    Public Function TryApplyStun(ByVal level As Integer) As Boolean
        If level = -1 Then
            _buffLevels(0) = 0
            _buffTimers(0) = 0
            _timer = 0
            If _health < _maxHealths(0) * 0.3 Then
                _health = CInt(_maxHealths(0) * 0.3)
            End If
            TryApplyPoison(0)
            Return True
        End If
        If _buffLevels(0) >= level Then
            Return False
        End If
        _buffLevels(0) = level
        _buffTimers(0) = 2100 + level * 900
        _timer = 0
        Return True
    End Function

    Public Function TryApplyPoison(ByVal level As Integer) As Boolean
        If level = 0 Then
            _buffLevels(1) = 0
            _buffTimers(1) = 0
            Return True
        End If
        ' Poison is refused when the current level is not lower, when skill 8 has a positive total,
        ' or when the level does not exceed the skill 4 total.
        If _buffLevels(1) >= level OrElse GetTotal(8) > 0 OrElse level <= GetTotal(4) Then
            Return False
        End If
        _buffLevels(1) = level
        _buffTimers(1) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplySeal(ByVal level As Integer) As Boolean
        If _buffLevels(4) >= level Then
            Return False
        End If
        _buffLevels(4) = level
        _buffTimers(4) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplyFragile(ByVal level As Integer) As Boolean
        If _buffLevels(2) >= level Then
            Return False
        End If
        _buffLevels(2) = level
        _buffTimers(2) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplySlow(ByVal level As Integer) As Boolean
        If _buffLevels(3) >= level Then
            Return False
        End If
        _buffLevels(3) = level
        _buffTimers(3) = 2100 + level * 900
        ' Slow levels 1 and 2 give strength 1, and levels 3 and 4 give strength 2.
        _slowStrength = (_buffLevels(3) + 1) \ 2
        Return True
    End Function

    ''' <summary>
    ''' Row 0 is divided by 100 in integer division, then the bonus is added, so 250 gives 2 plus
    ''' the bonus. Id 13 also adds GetMoveRateBonus. GetSkillLevels() must return at least 20 entries.
    ''' </summary>
    Public Sub RecomputeTotals(ByVal state As BattleState)
        Dim bonuses() As Integer = state.GetSkillLevels()
        For i As Integer = 0 To 19
            If i = 13 Then
                _skillTotals(i) = _skillRows(0)(i) \ 100 + bonuses(i) + state.GetMoveRateBonus()
            Else
                _skillTotals(i) = _skillRows(0)(i) \ 100 + bonuses(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the skill rows from the skill text: entries joined by ",", each "id:level" or
    ''' "id:level:gain" with id 0 to 19. Row 0 holds the levels and row 1 the level each level-up
    ''' adds, both in hundredths, so "3:1:0.25" gives skill 3 100 and 25. Entries without a
    ''' numeric id are skipped, and an empty text gives no skills.
    ''' </summary>
    Private Sub ParseSkills(ByVal skillText As String)
        _skillRows = New Integer(1)() {}
        _skillRows(0) = New Integer(19) {}
        _skillRows(1) = New Integer(19) {}
        Dim id As Integer
        For Each entry As String In Split(skillText, ",")
            Dim parts() As String = Split(entry, ":")
            If parts.Length < 2 OrElse Integer.TryParse(parts(0), id) = False Then
                Continue For
            End If
            _skillRows(0)(id) += GlobalData.ParseHundredths(parts(1))
            If parts.Length >= 3 Then
                _skillRows(1)(id) += GlobalData.ParseHundredths(parts(2))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A slot holds a unit from CopyFrom on. An empty slot reports False.
    ''' </summary>
    Public Function IsDeployed() As Boolean
        Return _active
    End Function

    ''' <summary>
    ''' Places the unit on cell facing dir (1 up, 2 right, 3 down, 4 left), with no move.
    ''' </summary>
    Public Sub SetLocation(ByVal cell As Point, ByVal dir As Integer)
        _posX = cell.X
        _posY = cell.Y
        _position = cell
        _facing = dir
    End Sub

    ''' <summary>
    ''' The centre of the unit's cell in pixels (32 px cells): cell (3, 2) gives (112, 80).
    ''' </summary>
    Public Function GetScreenLocation() As Point
        Return New Point(_posX * 32 + 16, _posY * 32 + 16)
    End Function

    ''' <summary>
    ''' The cells of the range pattern _grid laid with its middle cell on center, row by row from
    ''' the top. A pattern value other than 0 marks a cell, and cells off the map tiles are left
    ''' out.
    ''' </summary>
    Public Function GetMoveCells(ByVal center As Point, ByVal tiles As Tile2(,)) As Point()
        Dim cells As New ArrayList
        Dim midX As Integer = _grid.GetLength(0) \ 2
        Dim midY As Integer = _grid.GetLength(1) \ 2
        For y As Integer = 0 To _grid.GetLength(1) - 1
            For x As Integer = 0 To _grid.GetLength(0) - 1
                If _grid(x, y) <> 0 Then
                    Dim cell As New Point(center.X + x - midX, center.Y + y - midY)
                    If cell.X >= 0 AndAlso cell.X < tiles.GetLength(0) AndAlso cell.Y >= 0 AndAlso cell.Y < tiles.GetLength(1) Then
                        cells.Add(cell)
                    End If
                End If
            Next
        Next
        Return CType(cells.ToArray(GetType(Point)), Point())
    End Function

    ''' <summary>
    ''' The cells the unit attacks, as UpdateState last found them.
    ''' </summary>
    Public Function GetTargetTiles() As Point()
        Return _waypoints
    End Function

    ''' <summary>
    ''' Recomputes the skill totals with the commander's bonuses, the move rate (skill 13 adds
    ''' 20% per point) and the target tiles: the range cells around the unit that are road or exit
    ''' (terrain 1 to 5), in GetMoveCells order.
    ''' </summary>
    Public Sub UpdateState(ByVal state As BattleState, ByVal tiles As Tile2(,))
        RecomputeTotals(state)
        _rateScale = 1 + GetTotal(13) * 0.2
        Dim targets As New ArrayList
        For Each cell As Point In GetMoveCells(GetPosition(), tiles)
            Select Case tiles(cell.X, cell.Y).GetTerrain()
                Case 1, 2, 3, 4, 5
                    targets.Add(cell)
            End Select
        Next
        _waypoints = CType(targets.ToArray(GetType(Point)), Point())
    End Sub

    ''' <summary>
    ''' Starts a move to cell. The unit keeps its cell (GetPosX/GetPosY) and is drawn from there
    ''' at GetMoveDirX/GetMoveDirY (the direction) x GetMoveDistance (pixels gone) while IsMoving; it is listed
    ''' as a target of that cell (_position) so the map draws it, and it faces along the longer
    ''' axis of the move.
    ''' </summary>
    Public Sub StartMove(ByVal cell As Point, ByVal tiles As Tile2(,))
        Dim dx As Integer = (cell.X - _posX) * 32
        Dim dy As Integer = (cell.Y - _posY) * 32
        Dim distance As Double = Math.Sqrt(dx * dx + dy * dy)
        _target = cell
        _position = GetPosition()
        tiles(_posX, _posY).AddTarget(_slotId)
        _moveDirX = 0
        _moveDirY = 0
        If distance > 0 Then
            _moveDirX = dx / distance
            _moveDirY = dy / distance
        End If
        If Math.Abs(dx) >= Math.Abs(dy) Then
            If dx > 0 Then _facing = 2 Else _facing = 4
        Else
            If dy > 0 Then _facing = 3 Else _facing = 1
        End If
        _moveDistance = 0
        _moving = True
    End Sub

    ''' <summary>
    ''' For a moving unit, one step of the move: _baseRate x _rateScale pixels, rounded up. On
    ''' reaching the target cell the unit stands there and True is returned, while _position still
    ''' names the cell it was listed at, for the caller to clear. A unit that is not moving gets
    ''' UpdateState and False.
    ''' </summary>
    Public Function UpdateStatus(ByVal state As BattleState, ByVal tiles As Tile2(,)) As Boolean
        If _moving Then
            _moveDistance += CInt(Math.Ceiling(_baseRate * _rateScale))
            Dim dx As Integer = (_target.X - _posX) * 32
            Dim dy As Integer = (_target.Y - _posY) * 32
            If _moveDistance >= Math.Sqrt(dx * dx + dy * dy) Then
                _posX = _target.X
                _posY = _target.Y
                _moveDistance = 0
                _moving = False
                Return True
            End If
            Return False
        End If
        UpdateState(state, tiles)
        Return False
    End Function

    ''' <summary>
    ''' Starts pose 1 (a hop) or 2 (a turn) for frames steps; UpdateTimers counts them down
    ''' (GetPoseFrames) and then returns to pose 0.
    ''' </summary>
    Public Sub SetAnimation(ByVal pose As Integer, ByVal frames As Integer)
        _pose = pose
        _poseFrames = frames
    End Sub

    ''' <summary>
    ''' Runs every step for a deployed unit. The walking frame (GetAnimFrame) steps 1, 2, 1, 0, 1, ...
    ''' every _animInterval steps, a pose counts down its frames, and the buff timers drop by 10, so
    ''' 300 is one second at 30 steps. A buff that runs out is cleared; when the down (slot 0)
    ''' runs out at 0 health the unit gets up with 5% of max health and poison cleared, as in
    ''' AdjustHealth.
    ''' </summary>
    Public Sub UpdateTimers()
        _animTimer += 1
        If _animTimer >= _animInterval Then
            _animTimer = 0
            If _animRising Then
                _animFrame += 1
                If _animFrame >= 3 Then
                    _animRising = False
                    _animFrame = 1
                End If
            Else
                _animFrame -= 1
                If _animFrame < 0 Then
                    _animRising = True
                    _animFrame = 1
                End If
            End If
        End If
        If _poseFrames > 0 Then
            _poseFrames -= 1
            If _poseFrames = 0 Then
                _pose = 0
            End If
        End If
        For i As Integer = 0 To 4
            If _buffLevels(i) > 0 Then
                _buffTimers(i) -= 10
                If _buffTimers(i) <= 0 Then
                    _buffLevels(i) = 0
                    _buffTimers(i) = 0
                    If i = 0 AndAlso _health = 0 Then
                        _health += _maxHealths(0) \ 20
                        TryApplyPoison(0)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' One step of the attack timer, True once it has reached the interval (ComputeInterval);
    ''' ResolveAttacks resets it after a hit. A downed unit (buff 0) neither counts nor attacks.
    ''' With skill 2 a unit waiting at a full timer charges: _combo counts to the interval, then
    ''' the streak rises by one, up to the skill 2 total, and each streak adds 1 to the attack
    ''' multiplier (GetStreakBonus).
    ''' </summary>
    Public Function Advance(ByVal state As BattleState) As Boolean
        If HasBuff(0) Then
            Return False
        End If
        Dim interval As Integer = ComputeInterval(state)
        If _timer < interval Then
            _timer += 1
        ElseIf CanUseSkill(2) AndAlso _streak < GetTotal(2) Then
            _combo += 1
            If _combo >= interval Then
                _combo = 0
                _streak += 1
            End If
        End If
        Return _timer >= interval
    End Function

    ''' <summary>
    ''' The attack the panel shows: ComputeDamage's total before the split.
    ''' </summary>
    Public Function GetAttack(ByVal state As BattleState) As Integer
        ComputeDamage(state)
        Return _damage
    End Function

    ''' <summary>
    ''' The unit's own interval factor: 20% more per slow level (buff 3). ComputeInterval scales by it.
    ''' </summary>
    Public Function GetIntervalRate() As Double
        If _buffLevels(3) > 0 Then
            Return 1 + _buffLevels(3) * 0.2
        End If
        Return 1
    End Function

    Public Sub SetCounters(ByVal counters() As Integer)
        _counters = counters
    End Sub

    ''' <summary>
    ''' Health 0 and the down (buff 0) at the unit's revive level plus bonus.
    ''' </summary>
    Private Sub KnockDown(ByVal bonus As Integer)
        _health = 0
        TryApplyStun(_reviveTime + bonus)
    End Sub

    ''' <summary>
    ''' A hit of power (a trap cell passes its level), scaled by ScaleByBuffs and taken from
    ''' health; returns the damage. At 0 health the unit is downed, bonus (the enemy's ability 6)
    ''' raising the down level.
    ''' </summary>
    Public Function ApplyDamage(ByVal power As Integer, Optional ByVal bonus As Integer = 0) As Integer
        Dim amount As Integer = ScaleByBuffs(power)
        _health -= amount
        If _health <= 0 Then
            KnockDown(bonus)
        End If
        Return amount
    End Function

    ''' <summary>
    ''' One tick of poison: 1% of max health per poison level (buff 1), through
    ''' ScaleByBuffsMinimumOne, so at least 1. Returns the damage; at 0 health the unit is downed.
    ''' </summary>
    Public Function ApplyPoison() As Integer
        Dim amount As Integer = ScaleByBuffsMinimumOne(_maxHealths(0) * _buffLevels(1) \ 100)
        _health -= amount
        If _health <= 0 Then
            KnockDown(0)
        End If
        Return amount
    End Function

    ''' <summary>
    ''' Damage taken as it is (reflected damage): AdjustHealth with the amount negated, so the buff
    ''' timers drop by ticks x 150 first. At 0 health the unit is downed.
    ''' </summary>
    Public Sub ReceiveDamage(ByVal amount As Integer, ByVal ticks As Integer)
        AdjustHealth(-amount, ticks)
        If _health <= 0 Then
            KnockDown(0)
        End If
    End Sub

    ''' <summary>
    ''' Level 1 is state 0; state 99 is the cap and shows "MAX".
    ''' </summary>
    Public Function GetLevelText() As String
        If _level = 99 Then
            Return "MAX"
        End If
        Return (_level + 1).ToString
    End Function

    ''' <summary>
    ''' Adds experience and levels up each time it reaches the next-level cost (GetNextLevelCost), which
    ''' is spent: at cost 100 growing by 20, 250 gives two levels and leaves 30. True when a level
    ''' was gained. At the cap experience only adds up.
    ''' </summary>
    Public Function AddExperience(ByVal amount As Integer) As Boolean
        Dim levelUp As Boolean = False
        _experience += amount
        Do While _level < 99 AndAlso _experience >= _levelCosts(0)
            _experience -= _levelCosts(0)
            _level += 1
            ' Element 1 of each stat array and row 1 of the skill rows are the growth per level.
            If _maxHealths.Length > 1 Then
                _maxHealths(0) += _maxHealths(1)
                _health += _maxHealths(1)
            End If
            If _attackPowers.Length > 1 Then
                _attackPowers(0) += _attackPowers(1)
            End If
            If _intervals.Length > 1 Then
                _intervals(0) += _intervals(1)
            End If
            If _levelCosts.Length > 1 Then
                _levelCosts(0) += _levelCosts(1)
            End If
            For j As Integer = 0 To 19
                _skillRows(0)(j) += _skillRows(1)(j)
            Next
            levelUp = True
        Loop
        Return levelUp
    End Function

    ''' <summary>
    ''' The class change to target, a pool entry from GetTiers. The unit takes the target's
    ''' class, image, range, weapon, class-up targets and growth, adds the target's max health,
    ''' attack, skill levels and next-level cost to its own and shortens its interval by the
    ''' target's, as the class-up list shows them. Level and experience restart at 0.
    ''' </summary>
    Public Sub ChangeClass(ByVal target As Unit)
        _index = target._index
        _name = target._name
        _tiers = target._tiers
        _grid = target._grid
        _weaponKind = target._weaponKind
        _effectFrames = target._effectFrames
        _damageSplit = target._damageSplit
        _downCost = target._downCost
        _reviveTime = target._reviveTime
        _health += target._maxHealths(0)
        _maxHealths = WithFirst(_maxHealths(0) + target._maxHealths(0), target._maxHealths)
        _attackPowers = WithFirst(_attackPowers(0) + target._attackPowers(0), target._attackPowers)
        _intervals = WithFirst(_intervals(0) - target._intervals(0), target._intervals)
        _levelCosts = WithFirst(_levelCosts(0) + target._levelCosts(0), target._levelCosts)
        For j As Integer = 0 To 19
            _skillRows(0)(j) += target._skillRows(0)(j)
            _skillRows(1)(j) = target._skillRows(1)(j)
        Next
        _level = 0
        _experience = 0
    End Sub

    ''' <summary>
    ''' A copy of source with element 0 replaced by first.
    ''' </summary>
    Private Shared Function WithFirst(ByVal first As Integer, ByVal source() As Integer) As Integer()
        Dim result() As Integer = CType(source.Clone(), Integer())
        result(0) = first
        Return result
    End Function

    ''' <summary>
    ''' The unit's fidelity (0 to 1000) with each of the three commanders; the panel shows a medal
    ''' for each one above 0.
    ''' </summary>
    Public Function GetMedals() As Integer()
        Dim medals(2) As Integer
        For i As Integer = 0 To 2
            medals(i) = GlobalData.ActiveSession.UnitFidelity(i)(_index)
        Next
        Return medals
    End Function

    ''' <summary>
    ''' "label(level)" for each skill total above 0, in id order; levels of 10 or more are
    ''' written with digits (base 36: 10 is "A").
    ''' </summary>
    Public Function GetSkillNames(ByVal names() As String, ByVal digits() As String) As String()
        Return FormatSkillNames(names, digits, _skillTotals)
    End Function

    ''' <summary>
    ''' The same for a pool entry, which has no totals: its own levels (row 0, whole levels) plus
    ''' bonus, such as the skill totals of a unit about to change class.
    ''' </summary>
    Public Function GetSkillNames(ByVal names() As String, ByVal digits() As String, ByVal bonus() As Integer) As String()
        Dim levels(19) As Integer
        For i As Integer = 0 To 19
            levels(i) = _skillRows(0)(i) \ 100 + bonus(i)
        Next
        Return FormatSkillNames(names, digits, levels)
    End Function

    Friend Shared Function FormatSkillNames(ByVal names() As String, ByVal digits() As String, ByVal levels() As Integer) As String()
        Dim labels As New ArrayList
        Dim text As String
        For i As Integer = 0 To 19
            If levels(i) > 0 Then
                If levels(i) >= 10 Then
                    text = GlobalData.FormatDigits(levels(i), digits)
                Else
                    text = levels(i).ToString
                End If
                labels.Add(names(i) & "(" & text & ")")
            End If
        Next
        Return CType(labels.ToArray(GetType(String)), String())
    End Function

End Structure
