Partial Friend Structure Unit
    ''' <summary>
    ''' Buff slots 0 to 4 in _buffLevels and _buffTimers are set by TryApplyEnhancement,
    ''' TryApplyHaste, TryApplyRegen, TryApplyCurse and TryApplyShield in that order. Element 0 of
    ''' _maxHealths, _attackPowers and _hitChances holds the value in use.
    ''' </summary>
    Private _power As Integer
    Private _flag As Boolean
    Private _range As Integer
    Private _cooldown As Integer
    Private _index As Integer
    Private _name As String
    Private _state As Integer
    Private _step As Integer
    Private _attacks() As Integer
    Private _tiers() As Integer
    Private _speed As Integer
    Private _finished As Boolean
    Private _timer As Integer
    Private _mana As Integer
    Private _health As Integer
    Private _maxHealths() As Integer
    Private _attackPowers() As Integer
    Private _damage As Integer
    Private _hitChances() As Integer
    Private _hitChance As Integer
    Private _damageSplit() As Integer
    Private _weaponKind As Integer
    Private _cost As Integer
    Private _kind As Integer
    Private _stage As Integer
    Private _grid(,) As Integer
    Private _baseRate As Double
    Private _rateScale As Double
    Private _path() As Point
    Private _target As Point
    Private _waypoints() As Point
    Public _trails()() As Integer
    Public _totals() As Integer
    Private _tempo As Integer
    Private _posX As Integer
    Private _posY As Integer
    Public _position As Point
    Private _ratio As Double
    Private _scale As Double
    Private _pierce As Integer
    Private _reviveTime As Integer
    Private _extra As Integer
    Private _active As Boolean
    Private _hits As Integer
    Private _hitLimit As Integer
    Private _hitCount As Integer
    Private _ready As Boolean
    Private _combo As Integer
    Private _streak As Integer
    Private _fatigue As Integer
    Private _counters() As Integer
    Private _buffLevels() As Integer
    Private _buffTimers() As Integer
    Private _curseStrength As Integer

    ''' <summary>
    ''' The arrays passed in are stored by reference, apart from damageSplit when it is resized.
    ''' Health starts full at maxHealths(0). _trails is not set here, but CopyFrom reads it from its
    ''' source.
    ''' </summary>
    Public Sub Initialize(ByVal range As Integer, ByVal index As Integer, ByVal name As String, ByVal maxHealths() As Integer, ByVal attackPowers() As Integer, ByVal damageSplit() As Integer, ByVal hitChanceNames() As String, ByVal grid(,) As Integer, ByVal baseRate As Double, ByVal scriptName As String, ByVal attacks() As Integer, ByVal tiers() As Integer, ByVal speed As Integer, ByVal reviveTime As Integer, ByVal weaponType As String)
        _flag = False
        _range = range
        _index = index
        _name = name
        _maxHealths = maxHealths
        _health = maxHealths(0)
        _attackPowers = attackPowers
        _hitChances = New Integer(hitChanceNames.Length - 1) {}
        For i As Integer = 0 To _hitChances.Length - 1
            _hitChances(i) = GlobalData.hz(hitChanceNames(i))
        Next
        _grid = grid
        _baseRate = baseRate
        _rateScale = 1
        _attacks = attacks
        _tiers = tiers
        _speed = speed
        _state = 0
        _step = 0
        _timer = 0
        _tempo = 3
        _active = True
        _pierce = 0
        _extra = 0
        _reviveTime = reviveTime
        _ready = True
        _hitCount = 0
        _hits = 0
        _hitLimit = 6
        _finished = False
        ans(scriptName)
        _kind = 0
        _stage = 0
        ' An unknown weapon type gets the same kind and cost as 剣１.
        Select Case weaponType
            Case "剣１"
                _weaponKind = 10
                _cost = 5
            Case "剣２"
                _weaponKind = 11
                _cost = 7
            Case "剣３"
                _weaponKind = 12
                _cost = 7
            Case "魔法剣"
                _weaponKind = 39
                _cost = 8
            Case "弓"
                _weaponKind = 20
                _cost = 8
            Case "弾"
                _weaponKind = 21
                _cost = 8
            Case "魔法(浄化)"
                _weaponKind = 30
                _cost = 5
            Case "魔法(鈍足)"
                _weaponKind = 31
                _cost = 5
            Case "魔法(毒化)"
                _weaponKind = 32
                _cost = 5
            Case "魔法(封魔)"
                _weaponKind = 33
                _cost = 5
            Case "魔法(火)"
                _weaponKind = 34
                _cost = 7
            Case "魔法(風)"
                _weaponKind = 35
                _cost = 7
            Case "拳"
                _weaponKind = 19
                _cost = 9
            Case Else
                _weaponKind = 10
                _cost = 5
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
    ''' Builds a battle copy scaled by fidelity. The lookup uses this unit's own _cooldown, so
    ''' SetCooldown must come first, and it uses _index only after the line above sets it. A stored
    ''' value of 1000 gives fidelity 1: health and attack x1.5, hit chance x0.9, base rate x1.5.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As Unit)
        _flag = False
        _index = source._index
        _name = source._name
        Dim fidelity As Double = GlobalData.ActiveSession.UnitFidelity(_cooldown)(_index) / 1000
        _maxHealths = New Integer(source._maxHealths.Length - 1) {}
        For i As Integer = 0 To _maxHealths.Length - 1
            _maxHealths(i) = CInt(source._maxHealths(i) * (1 + 0.5 * fidelity))
        Next
        _health = _maxHealths(0)
        _attackPowers = New Integer(source._attackPowers.Length - 1) {}
        For i As Integer = 0 To _attackPowers.Length - 1
            _attackPowers(i) = CInt(source._attackPowers(i) * (1 + 0.5 * fidelity))
        Next
        _hitChances = New Integer(source._hitChances.Length - 1) {}
        For i As Integer = 0 To _hitChances.Length - 1
            _hitChances(i) = CInt(source._hitChances(i) * (1 - 0.1 * fidelity))
        Next
        ' _grid, _tiers and _damageSplit stay shared with the source, while _attacks and the buff
        ' arrays are cloned.
        _grid = source._grid
        _baseRate = source._baseRate * (1 + 0.5 * fidelity)
        _rateScale = 1
        _attacks = CType(source._attacks.Clone(), Integer())
        _tiers = source._tiers
        _speed = source.GetSpeed()
        _state = 0
        _step = 0
        _tempo = 3
        _timer = 0
        _active = True
        _pierce = 0
        _extra = 0
        _reviveTime = source._reviveTime
        _ready = True
        _hitCount = 0
        _hits = 0
        _hitLimit = 6
        _finished = False
        ' Each trail row holds 20 entries, one per skill id used by GetTotal. Row 0 starts at
        ' zero, so adding the source row makes it an exact copy.
        _totals = New Integer(19) {}
        _trails = New Integer(source._trails.Length - 1)() {}
        For i As Integer = 0 To _trails.Length - 1
            _trails(i) = New Integer(19) {}
        Next
        For j As Integer = 0 To 19
            For k As Integer = 1 To source._trails.Length - 1
                _trails(k)(j) = source._trails(k)(j)
            Next
            _trails(0)(j) += source._trails(0)(j)
            ' Totals hold the raw row 0 values until RecomputeTotals divides them by 100 and adds
            ' the bonuses.
            _totals(j) = CInt(Math.Truncate(source._trails(0)(j)))
        Next
        _kind = 0
        _stage = 0
        _weaponKind = source._weaponKind
        _cost = source._cost
        _damageSplit = source._damageSplit
        ' An existing three-element counter array is kept, values included.
        If _counters Is Nothing OrElse _counters.Length <> 3 Then
            _counters = New Integer(2) {}
        End If
        _buffLevels = CType(source._buffLevels.Clone(), Integer())
        _buffTimers = CType(source._buffTimers.Clone(), Integer())
    End Sub

    Public Function IsFinished() As Boolean
        Return _finished
    End Function

    ''' <summary>
    ''' Regen adds 20% per level and skill 19 adds 20% per point, and skill 18 then takes two
    ''' thirds. With 100, regen 1 and skill 19 at 2: floor(100 x 1.6) = 160, then 106.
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
    Public Sub TakeDamage(ByVal amount As Integer, ByVal ticks As Integer)
        For i As Integer = 0 To 4
            If _buffLevels(i) > 0 Then
                _buffTimers(i) -= ticks * 150
                If _buffTimers(i) <= 0 Then
                    _buffLevels(i) = 0
                    _buffTimers(i) = 0
                    ' When slot 0 expires at exactly zero health, 5% of max health is restored
                    ' (500 gives 25) and haste is cleared. This happens before amount is applied.
                    If i = 0 AndAlso _health = 0 Then
                        _health += _maxHealths(0) \ 20
                        TryApplyHaste(0)
                    End If
                End If
            End If
        Next
        _health += amount
        If _health > _maxHealths(0) Then
            _health = _maxHealths(0)
        End If
    End Sub

    Public Sub SetPower(ByVal value As Integer)
        _power = value
    End Sub

    Public Sub SetRange(ByVal value As Integer)
        _range = value
    End Sub

    Public Sub SetCooldown(ByVal value As Integer)
        _cooldown = value
    End Sub

    Public Sub SetTimer(ByVal value As Integer)
        _timer = value
    End Sub

    Public Function GetPower() As Integer
        Return _power
    End Function

    Public Function GetCooldown() As Integer
        Return _cooldown
    End Function

    Public Function GetRange() As Integer
        Return _range
    End Function

    Public Function GetName() As String
        Return _name
    End Function

    Public Function GetIndex() As Integer
        Return _index
    End Function

    Public Function GetStep() As Integer
        Return _step
    End Function

    ''' <summary>
    ''' State 99 reports no attack.
    ''' </summary>
    Public Function GetAttack() As Integer
        If _state = 99 Then
            Return 0
        End If
        Return _attacks(0)
    End Function

    Public Function GetState() As Integer
        Return _state
    End Function

    Public Function GetHealth() As Integer
        Return _health
    End Function

    Public Function GetMaxHealth() As Integer
        Return _maxHealths(0)
    End Function

    ''' <summary>
    ''' Damage is attack x (score - 1 + multiplier), where haste lowers the multiplier by 5% per
    ''' level. Attack 50, score 2 and streak 0 give 100, and a split of 60/30/10 gives 60, 30 and
    ''' 10.
    ''' </summary>
    Public Function ComputeDamage(ByVal state As BattleState) As Integer()
        If _buffLevels(1) > 0 Then
            _damage = CInt(Math.Floor(_attackPowers(0) * (state.GetTotalScore() - 1 + GetStreakBonus() * (1 - _buffLevels(1) * 0.05))))
            If _damage < 0 Then
                _damage = 0
            End If
        Else
            _damage = CInt(Math.Floor(_attackPowers(0) * (state.GetTotalScore() - 1 + GetStreakBonus())))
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
    ''' The hit chance is scaled by atk() and 20% per curse level, rounded up, divided by 100, then
    ''' rounded by CInt (250 gives 2). The return value is at least 1, while _hitChance keeps the
    ''' unclamped value.
    ''' </summary>
    Public Function ComputeHitChance(ByVal state As BattleState) As Integer
        If _buffLevels(3) > 0 Then
            _hitChance = CInt(Math.Ceiling(_hitChances(0) * state.atk() * (1 + _buffLevels(3) * 0.2)) / 100)
        Else
            _hitChance = CInt(Math.Ceiling(_hitChances(0) * state.atk()) / 100)
        End If
        If _hitChance <= 0 Then
            Return 1
        End If
        Return _hitChance
    End Function

    Public Function GetHitChance() As Integer
        Return CInt(_hitChances(0) / 100)
    End Function

    Public Function GetTotals() As Integer()
        Return _totals
    End Function

    Public Function GetTimer() As Integer
        Return _timer
    End Function

    Public Function GetPosition() As Point
        Dim p As New Point(_posX, _posY)
        Return p
    End Function

    Public Function GetPosX() As Integer
        Return _posX
    End Function

    Public Function GetPosY() As Integer
        Return _posY
    End Function

    Public Function GetTempo() As Integer
        Return _tempo
    End Function

    Public Function GetMana() As Integer
        Return _mana
    End Function

    Public Function GetRatio() As Double
        Return _ratio
    End Function

    Public Function GetScale() As Double
        Return _scale
    End Function

    Public Function GetSpeed() As Integer
        Return _speed
    End Function

    Public Function GetPierce() As Integer
        Return _pierce
    End Function

    Public Function GetHits() As Integer
        Return _hits
    End Function

    Public Function GetKind() As Integer
        Return _kind
    End Function

    Public Function GetStage() As Integer
        Return _stage
    End Function

    Public Function GetWeaponKind() As Integer
        Return _weaponKind
    End Function

    Public Function GetCost() As Integer
        Return _cost
    End Function

    Public Function GetTiers() As Integer()
        Return _tiers
    End Function

    Public Function GetTotal(ByVal id As Integer) As Integer
        Return _totals(id)
    End Function

    Public Function HasTotal(ByVal id As Integer) As Boolean
        If _totals(id) > 0 Then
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
    ''' Level -1 clears slot 0 and haste, and raises health to at least 30% of max. Otherwise only a
    ''' higher level replaces the buff, lasting 2100 + 900 x level: level 2 gives 3900, which is 26
    ''' ticks.
    ''' </summary>
    Public Function TryApplyEnhancement(ByVal level As Integer) As Boolean
        If level = -1 Then
            _buffLevels(0) = 0
            _buffTimers(0) = 0
            _timer = 0
            If _health < _maxHealths(0) * 0.3 Then
                _health = CInt(_maxHealths(0) * 0.3)
            End If
            TryApplyHaste(0)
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

    Public Function TryApplyHaste(ByVal level As Integer) As Boolean
        If level = 0 Then
            _buffLevels(1) = 0
            _buffTimers(1) = 0
            Return True
        End If
        ' Haste is refused when the current level is not lower, when skill 8 has a positive total,
        ' or when the level does not exceed the skill 4 total.
        If _buffLevels(1) >= level OrElse GetTotal(8) > 0 OrElse level <= GetTotal(4) Then
            Return False
        End If
        _buffLevels(1) = level
        _buffTimers(1) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplyShield(ByVal level As Integer) As Boolean
        If _buffLevels(4) >= level Then
            Return False
        End If
        _buffLevels(4) = level
        _buffTimers(4) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplyRegen(ByVal level As Integer) As Boolean
        If _buffLevels(2) >= level Then
            Return False
        End If
        _buffLevels(2) = level
        _buffTimers(2) = 2100 + level * 900
        Return True
    End Function

    Public Function TryApplyCurse(ByVal level As Integer) As Boolean
        If _buffLevels(3) >= level Then
            Return False
        End If
        _buffLevels(3) = level
        _buffTimers(3) = 2100 + level * 900
        ' Curse levels 1 and 2 give strength 1, and levels 3 and 4 give strength 2.
        _curseStrength = _buffLevels(3) \ 2 + 1
        Return True
    End Function

    ''' <summary>
    ''' Row 0 is divided by 100 in integer division, then the bonus is added, so 250 gives 2 plus
    ''' the bonus. Id 13 also adds the rating. atm() must return at least 20 entries.
    ''' </summary>
    Public Sub RecomputeTotals(ByVal state As BattleState)
        Dim bonuses() As Integer = state.atm()
        For i As Integer = 0 To 19
            If i = 13 Then
                _totals(i) = CInt(Math.Truncate(_trails(0)(i) \ 100 + bonuses(i) + state.GetRating()))
            Else
                _totals(i) = CInt(Math.Truncate(_trails(0)(i) \ 100 + bonuses(i)))
            End If
        Next
    End Sub

End Structure
