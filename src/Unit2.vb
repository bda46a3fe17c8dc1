' Holds one enemy, either as a template filled by Initialize or as a live copy that CopyFrom makes
' from a template and Place or PlaceAt puts on a cell with a two-digit direction key. ProcessTurn
' runs once per tick: it steps the animation, advances the movement and summon gauges, sets
' ActionType from the key, counts statuses down, refreshes the aim point and returns True when the
' unit should act. TakeDamage, TakeFlatDamage and ApplyTickDamage lower HP and clear the alive
' flag at zero or below, while CalculateDamage and PreviewTickDamage compute the same figures
' without changing state. As a structure, a unit changes only when its methods are called on the
' array element or variable itself.
Imports System.Text

Friend Partial Structure Unit2
    Private _alive As Boolean
    Private _marked As Boolean
    Private _slotIndex As Integer
    Private _waveNo As Integer
    Private _name As String
    Friend Footprint As System.Drawing.Size
    Friend HasActed As Boolean
    Friend IsReady As Boolean
    Private _cachedPosition As Point
    Private _nearbyTiles As Point()
    Private _abilities() As Integer
    Private _attackRange As Integer
    ''' <summary>
    ''' Parallel to _statusTurns. Index 0 is set by ApplySlow, 1 by ApplyPoison, 2 by ApplyFragile
    ''' and 3 by ApplySeal, and a level above zero means the status is active.
    ''' </summary>
    Private _statusLevels() As Integer
    Private _statusTurns() As Integer
    ''' <summary>
    ''' The gauge maxima from before ApplySlow stretched them. ProcessTurn, and a later ApplySlow,
    ''' scale both gauges back to these values.
    ''' </summary>
    Private _savedMaxGauge As Double
    Private _savedMaxTurnGauge As Double
    Private _poisonerSlot As Integer
    Private _equipment() As Integer
    Private _maxHp As Integer
    Private _hp As Integer
    Private _baseStats() As Integer
    ''' <summary>
    ''' A percent per damage element. Values of -999 and up multiply by value/100, so 100 is normal
    ''' and negative values restore HP. Values of -1000 and lower feed ReflectedDamage at
    ''' (-value-1000)/100, so -1050 reflects 50%.
    ''' </summary>
    Private _elementRates() As Integer
    Private _maxGauge As Double
    Friend _gauge As Double
    Friend _maxTurnGauge As Double
    Friend _turnGauge As Double
    Friend SummonTemplateIndexes() As Integer
    Friend NextSummon As Integer
    Friend SummonRule As Integer
    Friend _partnerIndex As Integer
    Friend MaxCharges As Integer
    Friend Charges As Integer
    Friend HasExtraTurn As Boolean
    Friend DeathEventLine As Integer
    Private _experience As Integer
    Private _reward As Integer
    Private _pendingHeal As Integer
    Private _pendingDamage As Integer
    Friend ActionType As Integer
    ''' <summary>
    ''' Two direction digits, read by ProcessTurn and UpdateAimPoint: 1 is the row above, 2 the next
    ''' column, 3 the row below and 4 the previous column. A character that is not a digit makes
    ''' Integer.Parse throw.
    ''' </summary>
    Private _placementKey As String
    Private _column As Integer
    Private _row As Integer
    Friend Group As Integer
    Friend Initiative As Integer
    Private _aimPoint As Point
    Private _animFrame As Integer
    Private _animInterval As Integer
    Private _animTimer As Integer
    Private _animRising As Boolean
    Private _spriteOffsets() As Integer
    Friend ReflectedDamage As Integer
    Private _imageKind As Integer
    Public Function ProcessTurn(ByVal tiles As Tile2(,)) As Boolean
        '毎秒
        _animTimer += 1
        If _animTimer >= _animInterval Then
            'フラッシュ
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
            _animTimer = 0
        End If
        ' Units with a gauge maximum of zero never move: the gauge, ActionType and the
        ' blocked-road check are all skipped.
        If _maxGauge > 0 Then
            _gauge += 1
            ' Before the half, only a first digit from 1 to 4 changes ActionType; any other digit
            ' leaves it as it was.
            If _gauge < _maxGauge / 2 Then
                Select Case Integer.Parse(_placementKey.Substring(0, 1))
                    Case 1, 2, 3, 4
                        ActionType = Integer.Parse(_placementKey.Substring(0, 1))
                End Select
            Else
                ' From the half on, the cell ahead in the second digit's direction is checked. If
                ' it is off the grid, or its terrain is outside 1 to 5, _marked is cleared, which
                ' pins the aim point to the cell centre. Nothing here sets _marked back; CopyFrom
                ' or SetMarked does.
                Select Case Integer.Parse(_placementKey.Substring(1, 1))
                    Case 1
                        ActionType = Integer.Parse(_placementKey.Substring(1, 1))
                        If _row - 1 < 0 Then
                            _marked = False
                        Else
                            Select Case tiles(_column, _row - 1).GetTerrain()
                                Case 1, 2, 3, 4, 5
                                Case Else
                                    _marked = False
                            End Select
                        End If
                    Case 2
                        ActionType = Integer.Parse(_placementKey.Substring(1, 1))
                        If _column + 1 >= tiles.GetLength(0) Then
                            _marked = False
                        Else
                            Select Case tiles(_column + 1, _row).GetTerrain()
                                Case 1, 2, 3, 4, 5
                                Case Else
                                    _marked = False
                            End Select
                        End If
                    Case 3
                        ActionType = Integer.Parse(_placementKey.Substring(1, 1))
                        If _row + 1 >= tiles.GetLength(1) Then
                            _marked = False
                        Else
                            Select Case tiles(_column, _row + 1).GetTerrain()
                                Case 1, 2, 3, 4, 5
                                Case Else
                                    _marked = False
                            End Select
                        End If
                    Case 4
                        ActionType = Integer.Parse(_placementKey.Substring(1, 1))
                        If _column - 1 < 0 Then
                            _marked = False
                        Else
                            Select Case tiles(_column - 1, _row).GetTerrain()
                                Case 1, 2, 3, 4, 5
                                Case Else
                                    _marked = False
                            End Select
                        End If
                    ' A second digit outside 1 to 4 leaves ActionType alone and clears _marked.
                    Case Else
                        _marked = False
                End Select
            End If
        End If
        ' The summon gauge advances on every tick, even when its maximum is zero, and this method
        ' never resets it.
        _turnGauge += 1
        ' When status 0 runs out, both gauges are scaled back to their saved maxima so the fill
        ' fraction survives. With max 120, saved 100 and gauge 60, the gauge becomes 50. CInt
        ' rounds halves to even. A unit without a summon interval (max 0) has no fraction to keep.
        If HasStatus(0) Then
            _statusTurns(0) -= 1
            If _statusTurns(0) <= 0 Then
                _statusLevels(0) = 0
                _gauge = CInt(_gauge * _savedMaxGauge / _maxGauge)
                _maxGauge = _savedMaxGauge
                If _maxTurnGauge > 0 Then _turnGauge = CInt(_turnGauge * _savedMaxTurnGauge / _maxTurnGauge)
                _maxTurnGauge = _savedMaxTurnGauge
            End If
        End If
        ' Fragile and seal lose one turn per tick, so a level 2 fragile, which gets 60 turns, ends
        ' 60 ticks later.
        If HasStatus(2) Then
            _statusTurns(2) -= 1
            If _statusTurns(2) <= 0 Then
                _statusLevels(2) = 0
            End If
        End If
        If HasStatus(3) Then
            _statusTurns(3) -= 1
            If _statusTurns(3) <= 0 Then
                _statusLevels(3) = 0
            End If
        End If
        ' This runs before the full-gauge reset below. On the tick the gauge fills, the aim point
        ' therefore sits at the outgoing cell edge: progress 0.5 gives a shift of 16 px.
        UpdateAimPoint()
        ' A full gauge means a move. The gauge restarts and the extra actions are refilled.
        If _gauge >= _maxGauge AndAlso _maxGauge > 0 Then
            _gauge = 0
            Charges = MaxCharges
            Return True
        ElseIf MaxCharges > 0 AndAlso Charges > 0 AndAlso _gauge >= _maxGauge / (MaxCharges + 1) * (MaxCharges + 1 - Charges) Then
            HasExtraTurn = True
            Charges -= 1
            Return True
        Else
            Return False
        End If
    End Function
    Public Function GetNearbyTiles() As Point()
        Dim colList, rowList As New ArrayList
        Dim pos As Point = New Point(_column, _row)
        ' The cache is keyed by cell only. CopyFrom invalidates it for a new range on the same
        ' cell.
        If pos.Equals(_cachedPosition) Then
            Return _nearbyTiles
        End If
        _cachedPosition = pos
        Dim minPt, maxPt As New Point
        minPt.X = pos.X - _attackRange
        If minPt.X < 0 Then
            minPt.X = 0
        End If
        minPt.Y = pos.Y - _attackRange
        If minPt.Y < 0 Then
            minPt.Y = 0
        End If
        maxPt.X = pos.X + _attackRange
        ' Columns and rows are clamped to 0 through 17, an 18-by-18 grid. Cell (1, 1) with range 2
        ' covers columns and rows 0 to 3, which is 16 points listed row by row.
        If maxPt.X >= 18 Then
            maxPt.X = 17
        End If
        maxPt.Y = pos.Y + _attackRange
        If maxPt.Y >= 18 Then
            maxPt.Y = 17
        End If
        Dim row, col, i As Integer
        For row = minPt.Y To maxPt.Y
            For col = minPt.X To maxPt.X
                colList.Add(col)
                rowList.Add(row)
            Next
        Next
        ReDim _nearbyTiles(colList.Count - 1)
        For i = 0 To _nearbyTiles.Length - 1
            _nearbyTiles(i).X = Integer.Parse(colList(i).ToString())
            _nearbyTiles(i).Y = Integer.Parse(rowList(i).ToString())
        Next
        ' Returns the cached array itself, so a caller that edits it changes what later calls
        ' return.
        Return _nearbyTiles
    End Function
    Public Function TakeDamage(ByVal damage() As Integer, ByVal hitPoint As Point) As Boolean
        '消去されたらTrue
        Dim total As Integer = 0
        Dim rate As Double = 1
        ' A hit point on the unit's own cell multiplies every element by 1.5 before truncation.
        If hitPoint.X = _column AndAlso hitPoint.Y = _row Then
            rate = 1.5
        End If
        ' Cleared on every call, so it only ever reports the current hit.
        ReflectedDamage = 0
        If damage(0) + damage(1) + damage(2) > 0 Then
            Dim amount As Integer
            Dim i As Integer
            For i = 0 To 2
                amount = CInt(Math.Truncate(damage(i) * rate))
                If HasStatus(2) Then
                    amount = CInt(Math.Floor(amount * (1 + 0.1 * _statusLevels(2))))
                End If
                ' CanApplyAbility lets index 1 through under seal, so it is the seal check here
                ' that switches the reduction off. Each level removes 10%, rounded by CInt to
                ' even. For 150 hit on the own cell with fragile 2 and ability level 3, 180
                ' becomes 126. At level 10 or more the amount clamps to 0.
                If CanApplyAbility(1) AndAlso Not HasStatus(3) Then
                    amount -= CInt(amount / 10 * GetAbilityLevel(1))
                    If amount < 0 Then
                        amount = 0
                    End If
                End If
                ' Entries of -1000 and lower go to ReflectedDamage instead of HP loss.
                If _elementRates(i) >= -999 Then
                    total += CInt(Math.Floor(amount * (_elementRates(i) / 100)))
                Else
                    ReflectedDamage += CInt(Math.Floor(amount * ((-_elementRates(i) - 1000) / 100)))
                End If
            Next
        End If
        ' A negative total restores HP, capped at the maximum. HP of zero or less ends the unit.
        _hp -= total
        If _hp <= 0 Then
            'HPが0以下ならば消去
            _alive = False
            Return True
        Else
            If _hp > _maxHp Then
                _hp = _maxHp
            End If
            Return False
        End If
    End Function
    Public Function TakeFlatDamage(ByVal amount As Integer) As Boolean
        '消滅したらTrue
        _hp -= amount
        If _hp <= 0 Then
            'HPが0以下ならば消去
            _alive = False
            Return True
        Else
            If _hp > _maxHp Then
                _hp = _maxHp
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' EnemyReborn: a live enemy with a partner template turns into it in place, keeping its cell,
    ''' its direction and its gauge fraction, as the defeat branch of BattleState2 does.
    ''' </summary>
    Public Function RebornAsPartner(ByVal state As BattleState2, ByRef tiles As Tile2(,), ByVal units() As Unit2) As Boolean
        ' Only a unit with a partner template turns. The partner takes over this same slot in
        ' place.
        If _partnerIndex >= 0 Then
            state.QueueEffect(123, 0, 10, GetAimPoint(), New Point(0, 0), 2)
            Dim pos As Point = GetPosition()
            ' The fraction is read before CopyFrom resets the gauge. A unit without a gauge reads
            ' 1 of 2, a fraction of 0.5.
            Dim ratio As Double = GetGauge() / GetMaxGauge()
            ' Still listed in its cell, so it leaves before being added again below.
            tiles(pos.X, pos.Y).RemoveOccupant(Me)
            CopyFrom(units(_partnerIndex))
            ' CopyFrom leaves the old ActionType in place, so the new key is that digit followed
            ' by the cell's terrain code; ActionType 2 on terrain 3 gives "23".
            Dim key As String = ActionType & tiles(pos.X, pos.Y).GetTerrain()
            PlaceAt(pos, key)
            ' The same half split as ProcessTurn applies. Old gauge 30 of 60 gives ratio 0.5, so
            ' the second digit sets ActionType, and a new maximum of 80 resumes at a gauge of 40.
            If ratio >= 0.5 Then
                ActionType = Integer.Parse(key.Substring(1, 1))
            Else
                ActionType = Integer.Parse(key.Substring(0, 1))
            End If
            _gauge = GetMaxGauge() * ratio
            tiles(pos.X, pos.Y).AddOccupant(Me)
        End If
        Return False
    End Function
    Public Function CalculateDamage(ByVal damage() As Integer, ByVal hitPoint As Point) As Integer
        'イベント用に、自分への攻撃によるダメージを計算
        If damage(0) + damage(1) + damage(2) <= 0 Then
            Return 0
        End If
        Dim total As Integer = 0
        Dim rate As Double = 1
        If hitPoint.X = _column AndAlso hitPoint.Y = _row Then
            rate = 1.5
        End If
        Dim amount As Integer
        Dim i As Integer
        For i = 0 To 2
            amount = CInt(Math.Truncate(damage(i) * rate))
            If HasStatus(2) Then
                amount = CInt(Math.Floor(amount * (1 + 0.1 * _statusLevels(2))))
            End If
            If CanApplyAbility(1) AndAlso Not HasStatus(3) Then
                amount -= CInt(amount / 10 * GetAbilityLevel(1))
                If amount < 0 Then
                    amount = 0
                End If
            End If
            If _elementRates(i) >= -999 Then
                total += CInt(Math.Floor(amount * (_elementRates(i) / 100)))
            End If
        Next
        Return total
    End Function
    Public Function ApplyTickDamage() As Boolean
        Dim baseHp As Integer
        ' Below 100000 max HP the maximum is the base. Above that, current HP is the base while it
        ' exceeds half the maximum, and half the maximum after. At max 200000 and HP 80000 the
        ' base is 100000.
        If _maxHp < 100000 Then
            baseHp = _maxHp
        ElseIf _hp > _maxHp / 2 Then
            baseHp = _hp
        Else
            baseHp = _maxHp \ 2
        End If
        ' The two formulas meet at 40000, where 0.5% and the square root are both 200 per level.
        ' Max 20000 with poison 2 loses 200.
        If baseHp > 40000 Then
            _hp -= CInt(Math.Sqrt(baseHp) * _statusLevels(1) * (1 + 0.1 * _statusLevels(2)))
        Else
            _hp -= CInt(baseHp * 0.005 * _statusLevels(1) * (1 + 0.1 * _statusLevels(2)))
        End If
        ' Turns fall by one per call, not per tick, and the level clears at zero.
        _statusTurns(1) -= 1
        If _statusTurns(1) <= 0 Then
            _statusLevels(1) = 0
        End If
        If _hp <= 0 Then
            'HPが0以下ならば消去
            _alive = False
            Return True
        Else
            Return False
        End If
    End Function
    Public Function PreviewTickDamage() As Integer
        ' Gives the figure ApplyTickDamage would subtract, or 0 without poison, and changes
        ' nothing.
        If HasStatus(1) = False Then
            Return 0
        End If
        Dim baseHp As Integer
        Dim result As Integer = 0
        If _maxHp < 100000 Then
            baseHp = _maxHp
        ElseIf _hp > _maxHp / 2 Then
            baseHp = _hp
        Else
            baseHp = _maxHp \ 2
        End If
        If baseHp > 40000 Then
            result = CInt(Math.Sqrt(baseHp) * _statusLevels(1) * (1 + 0.1 * _statusLevels(2)))
        Else
            result = CInt(baseHp * 0.005 * _statusLevels(1) * (1 + 0.1 * _statusLevels(2)))
        End If
        Return result
    End Function
    Public Sub Place(ByVal x As Integer, ByVal y As Integer, ByVal key As String)
        _column = x
        _row = y
        ' The first key digit sets the initial ActionType, before any gauge progress.
        ActionType = Integer.Parse(key.Substring(0, 1))
        _placementKey = key
        UpdateAimPoint()
    End Sub
    ''' <summary>
    ''' Does the same as Place, with the cell given as a Point.
    ''' </summary>
    Public Sub PlaceAt(ByVal pos As Point, ByVal key As String)
        _column = pos.X
        _row = pos.Y
        ActionType = Integer.Parse(key.Substring(0, 1))
        _placementKey = key
        UpdateAimPoint()
    End Sub
    Public Function IsAlive() As Boolean
        Return _alive
    End Function
    Public Function IsMarked() As Boolean
        Return _marked
    End Function
    Public Function GetSlotIndex() As Integer
        Return _slotIndex
    End Function
    Public Function GetWaveNo() As Integer
        Return _waveNo
    End Function
    Public Function GetName() As String
        Return _name
    End Function
    Public Function GetExperience() As Integer
        Return _experience
    End Function
    Public Function GetReward() As Integer
        Return _reward
    End Function
    ''' <summary>
    ''' Takes up to amount from the pool and returns what was taken. A pool of 30 asked for 50
    ''' returns 30 and empties.
    ''' </summary>
    Public Function ConsumePendingDamage(ByVal amount As Integer) As Integer
        If _pendingDamage <= 0 Then
            Return 0
        End If
        If _pendingDamage < amount Then
            amount = _pendingDamage
            _pendingDamage = 0
            Return amount
        Else
            _pendingDamage -= amount
            Return amount
        End If
    End Function
    ''' <summary>
    ''' Hands over the whole pool at once and empties it.
    ''' </summary>
    Public Function TakePendingHeal() As Integer
        If _pendingHeal <= 0 Then
            Return 0
        End If
        Dim amount As Integer = _pendingHeal
        _pendingHeal = 0
        Return amount
    End Function
    Public Function GetMaxHp() As Integer
        Return _maxHp
    End Function
    Public Function GetHp() As Integer
        Return _hp
    End Function
    Public Function GetBaseDamage() As Integer
        Return _baseStats(1)
    End Function
    Public Function GetBaseAttack() As Integer
        Return _baseStats(0)
    End Function
    Public Function GetElementRates() As Integer()
        Return _elementRates
    End Function
    Public Function GetPosition() As Point
        Return New Point(_column, _row)
    End Function
    Public Function GetColumn() As Integer
        Return _column
    End Function
    Public Function GetRow() As Integer
        Return _row
    End Function
    Public Function GetActionType() As Integer
        Return ActionType
    End Function
    Public Function GetSpriteOffset(ByVal index As Integer) As Integer
        Return _spriteOffsets(index)
    End Function
    Public Function GetGauge() As Integer
        ' A unit without a gauge reads 1 of 2. The fraction is then 0.5, and callers that divide
        ' never divide by zero.
        If _maxGauge = 0 Then
            Return 1
        End If
        Return CInt(_gauge)
    End Function
    Public Function GetMaxGauge() As Integer
        If _maxGauge = 0 Then
            Return 2
        End If
        Return CInt(_maxGauge)
    End Function
    Public Function GetMaxGaugeRounded() As Integer
        ' Unlike GetMaxGauge, this returns 0 for a unit without a gauge.
        Return CInt(_maxGauge)
    End Function
    Public Function GetAnimFrame() As Integer
        Return _animFrame
    End Function
    Public Sub Kill(ByVal cause As Integer)
        ' Overwrites the slot index with the argument. CopyFrom keeps that value, so cell lists
        ' and units-array lookups rely on it.
        _slotIndex = cause
        _alive = False
    End Sub
    Public Function GetPlacementKey() As String
        Return _placementKey
    End Function
    Public Sub SetMarked(ByVal value As Boolean)
        _marked = value
    End Sub
    Public Sub SetAimPoint(ByVal pos As Point)
        _aimPoint = pos
    End Sub
    Public Function GetAimPoint() As Point
        Return _aimPoint
    End Function
    ''' <summary>
    ''' Returns the HP actually gained after the cap: HP 90 of 100 healed by 30 returns 10. A
    ''' negative amount lowers HP without any death check.
    ''' </summary>
    Public Function Heal(ByVal amount As Integer) As Integer
        'HP増減
        _hp += amount
        If _hp > _maxHp Then
            amount = amount - (_hp - _maxHp)
            _hp = _maxHp
        End If
        Return amount
    End Function
    Public Function ApplySlow(ByVal level As Integer) As Boolean
        ' Units without a gauge are refused. A weaker level than the current one is refused, and
        ' an equal or higher level replaces it.
        If _maxGauge <= 0 Then
            Return False
        End If
        If _statusLevels(0) > level Then
            'レベルが足りないなら付加できない
            Return False
        End If
        ' Both gauges are restored to their unslowed maxima first, so repeated slows do not
        ' compound. Level 1 then level 2 on max 50 gives 70, not 84.
        If _statusLevels(0) > 0 Then
            '上書きの場合
            _gauge = _gauge * _savedMaxGauge / _maxGauge
            _maxGauge = _savedMaxGauge
            If _maxTurnGauge > 0 Then _turnGauge = _turnGauge * _savedMaxTurnGauge / _maxTurnGauge
            _maxTurnGauge = _savedMaxTurnGauge
        End If
        _statusLevels(0) = level
        ' Level 2 on max 50 with gauge 20 gives max 70, gauge 28 and 60 turns.
        _statusTurns(0) = 30 * level
        _savedMaxGauge = _maxGauge
        _gauge *= 1 + 0.2 * level
        _maxGauge *= 1 + 0.2 * level
        _savedMaxTurnGauge = _maxTurnGauge
        _turnGauge *= 1 + 0.2 * level
        _maxTurnGauge *= 1 + 0.2 * level
        Return True
    End Function
    Public Function ApplyPoison(ByVal level As Integer, ByVal poisonerSlot As Integer) As Boolean
        If _maxGauge <= 0 Then
            Return False
        End If
        If _statusLevels(1) > level Then
            Return False
        End If
        '再度罠を仕掛け直したとき、継続時間も延長される
        _statusLevels(1) = level
        ' Level 2 gets 5 turns, and level 3 or more is capped at 6.
        _statusTurns(1) = 3 + level
        If _statusTurns(1) > 6 Then
            _statusTurns(1) = 6
        End If
        ' The most recent successful poisoner replaces any earlier one.
        _poisonerSlot = poisonerSlot
        Return True
    End Function
    Public Function GetPoisonerSlot() As Integer
        Return _poisonerSlot
    End Function
    ''' <summary>
    ''' Lasts 30 ticks per level. Unlike ApplySlow and ApplyPoison, this applies to units without a
    ''' gauge too.
    ''' </summary>
    Public Function ApplyFragile(ByVal level As Integer) As Boolean
        If _statusLevels(2) > level Then
            Return False
        End If
        _statusLevels(2) = level
        _statusTurns(2) = 30 * level
        Return True
    End Function
    Public Function ApplySeal(ByVal level As Integer) As Boolean
        If _statusLevels(3) > level Then
            Return False
        End If
        _statusLevels(3) = level
        ' Seal turns are counted down by ProcessTurn, one per tick.
        _statusTurns(3) = 30 * level
        Return True
    End Function
    ''' <summary>
    ''' Only slots 2 to 8 are stored; any other slot is ignored.
    ''' </summary>
    Public Sub SetEquipment(ByVal slot As Integer, ByVal value As Integer)
        Select Case slot
            Case 7
                _equipment(7) = value
            Case 8
                _equipment(8) = value
            Case 6
                _equipment(6) = value
            Case 2
                _equipment(2) = value
            Case 3
                _equipment(3) = value
            Case 4
                _equipment(4) = value
            Case 5
                _equipment(5) = value
        End Select
    End Sub
    Public Function GetAbilityLevel(ByVal index As Integer) As Integer
        Return _abilities(index)
    End Function
    Public Function GetAttackRange() As Integer
        Return _attackRange
    End Function
    Public Function GetStatusLevel(ByVal index As Integer) As Integer
        Return _statusLevels(index)
    End Function
    Public Function GetStatusTurns(ByVal index As Integer) As Integer
        Return _statusTurns(index)
    End Function
    Public Function CountAbilities() As Integer
        Dim count As Integer = 0
        For Each level As Integer In _abilities
            If level > 0 Then count += 1
        Next
        Return count
    End Function
    Public Function CountStatuses() As Integer
        Dim count As Integer = 0
        For Each level As Integer In _statusLevels
            If level > 0 Then count += 1
        Next
        Return count
    End Function
    Public Function HasStatus(ByVal index As Integer) As Boolean
        If _statusLevels(index) > 0 Then Return True

        Return False
    End Function
    Public Function HasAbility(ByVal index As Integer) As Boolean
        If _abilities(index) > 0 Then
            Return True
        End If

        Return False
    End Function
    Public Function CanApplyAbility(ByVal index As Integer) As Boolean
        ' Under seal, only indexes 0, 1 and 9 go on to the checks below.
        If HasStatus(3) AndAlso index <> 0 AndAlso index <> 1 AndAlso index <> 9 Then
            Return False
        End If
        ' Index 7 is decided by poison alone: it passes without poison and fails with it.
        If index = 7 Then
            If HasStatus(1) Then
                Return False
            Else
                Return True
            End If
        ElseIf HasAbility(index) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub ParseAbilities(ByVal text As String)
        ' Entries are separated by colons. The first character of each entry picks the ability
        ' index, and unknown characters are ignored. Repeated entries add up, so "防2:防" gives
        ' index 1 a level of 3. An empty text leaves all ten levels at zero.
        Dim parts As String() = Split(text, ":")
        ReDim _abilities(9)
        Dim level As Integer
        Dim head As String
        For Each part As String In parts
            If part.Length <= 0 Then
                Continue For
            End If
            head = part.Substring(0, 1)
            ' The level defaults to 1 when the rest of the entry is missing or is not an integer.
            If part.Length <= 1 OrElse Int32.TryParse(part.Substring(1, part.Length - 1), level) = False Then
                level = 1
            End If
            If head.CompareTo("狩") = 0 Then
                _abilities(0) += level
            ElseIf head.CompareTo("防") = 0 Then
                _abilities(1) += level
            ElseIf head.CompareTo("再") = 0 Then
                _abilities(7) += level
            ElseIf head.CompareTo("回") = 0 Then
                _abilities(8) += level
            ElseIf head.CompareTo("気") = 0 Then
                _abilities(6) += level
            ElseIf head.CompareTo("瘴") = 0 Then
                _abilities(2) += level
            ElseIf head.CompareTo("脆") = 0 Then
                _abilities(3) += level
            ElseIf head.CompareTo("鈍") = 0 Then
                _abilities(4) += level
            ElseIf head.CompareTo("封") = 0 Then
                _abilities(5) += level
            ElseIf head.CompareTo("産") = 0 Then
                _abilities(9) += level
            End If
        Next
    End Sub
    Public Function BuildAbilityLabels(ByVal names() As String, ByVal digits() As String, ByVal padded As Boolean) As String()
        '戦闘画面でのステータス上のスキル一覧
        Dim labels As New ArrayList
        Dim text As String
        Dim i As Integer
        ' Adds one label per held ability, in index order 0 to 9.
        For i = 0 To 9
            If HasAbility(i) Then
                If i = 7 AndAlso HasStatus(1) = True Then
                    text = "!"
                ElseIf i = 0 Then
                    text = "-"
                Else
                    ' Levels of 10 or more are formatted by GlobalData.FormatDigits with the given
                    ' digit strings.
                    If _abilities(i) >= 10 Then
                        text = GlobalData.FormatDigits(_abilities(i), digits)
                    Else
                        text = _abilities(i).ToString
                    End If
                End If
                ' In padded mode only indexes 0 and 9 keep their text. Every other label becomes
                ' spaces as wide as its Shift_JIS byte count: two double-byte characters plus
                ' "(3)" give 7 spaces.
                If padded Then
                    If i = 0 OrElse i = 9 Then
                        '狩人のみ半角数字
                        labels.Add(names(i) & "(" & text & ")")
                    Else
                        '他は全角数字なので。さらに空欄を付加
                        labels.Add("".PadLeft(Encoding.GetEncoding("Shift_JIS").GetByteCount(names(i) & "(" & text & ")"), " "c))
                    End If
                Else
                    labels.Add(names(i) & "(" & text & ")")
                End If
            End If
        Next
        Return labels.ToArray(GetType(String))
    End Function
    ''' <summary>
    ''' Fills a template (_enemyTemplates, the same array as Partners) from one enemy entry of a
    ''' stage section; live enemies are made from it by CopyFrom. Parameters: name (info panel),
    ''' maxHp, attack (power shared by the targets in range), baseDamage (what the base loses when
    ''' the enemy reaches the exit), range (attack range in cells), moveInterval (ticks per cell, the
    ''' gauge maximum; 0 never moves), extraActions (actions without moving per cell, MaxCharges),
    ''' elementRates (three damage rates in %: negative heals, -1000 and lower reflect), abilityText
    ''' (as ParseAbilities reads it, "防3:再"), imageKind (sprite sheet, first index of the enemy
    ''' tiles), spriteSize (frame size in px), spriteOffsets (vertical sprite shift per direction,
    ''' indexed by ActionType), animInterval (ticks per animation frame), experience and reward (paid
    ''' on defeat), waveNo (the number the Enemy/EnemyReborn/EnemyKillAll events address it by),
    ''' deathEvent (event line run on defeat, -1 none), partnerIndex (template it turns into on
    ''' defeat or EnemyReborn, -1 none), summonInterval (ticks between summons, ability 産),
    ''' summonRank (0 always, 1 and 2 at HP up to 1/2 and 1/4, 3 and 4 at HP from 1/2 and 1/4) and
    ''' summonTemplates (template indexes summoned in turn).
    ''' </summary>
    Public Sub Initialize(ByVal name As String, ByVal maxHp As Integer, ByVal attack As Integer, ByVal baseDamage As Integer, ByVal range As Integer, ByVal moveInterval As Integer, ByVal extraActions As Integer, ByVal elementRates() As Integer, ByVal abilityText As String, ByVal imageKind As Integer, ByVal spriteSize As Size, ByVal spriteOffsets() As Integer, ByVal animInterval As Integer, ByVal experience As Integer, ByVal reward As Integer, ByVal waveNo As Integer, ByVal deathEvent As Integer, ByVal partnerIndex As Integer, ByVal summonInterval As Integer, ByVal summonRank As Integer, ByVal summonTemplates() As Integer)
        ' A template never counts as alive; CopyFrom marks each copy alive.
        _alive = False
        _name = name
        _maxHp = maxHp
        _hp = maxHp
        _baseStats = New Integer() {attack, baseDamage}
        _attackRange = range
        _maxGauge = moveInterval
        MaxCharges = extraActions
        _elementRates = elementRates
        ParseAbilities(abilityText)
        _imageKind = imageKind
        Footprint = spriteSize
        _spriteOffsets = spriteOffsets
        _animInterval = animInterval
        _experience = experience
        _reward = reward
        _waveNo = waveNo
        DeathEventLine = deathEvent
        _partnerIndex = partnerIndex
        _maxTurnGauge = summonInterval
        SummonRule = summonRank
        SummonTemplateIndexes = summonTemplates
        ' Four status slots. CopyFrom sizes its status arrays from these.
        _statusLevels = New Integer(3) {}
        _statusTurns = New Integer(3) {}
    End Sub
    ''' <summary>
    ''' Makes this slot a fresh live copy of a template: arrays are cloned, HP is full, gauges,
    ''' statuses and the summon turn start at zero, and it counts as ready for the win check. The
    ''' slot keeps its own index (GetSlotIndex, given by Kill when the slots are made), which the
    ''' cells list it under. Cell, placement key and ActionType are left to PlaceAt. SummonTemplateIndexes is only
    ''' read, so it stays shared.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As Unit2)
        _alive = True
        ' Set so that the aim point follows the gauge until ProcessTurn finds the road ahead
        ' blocked.
        _marked = True
        IsReady = True
        HasActed = False
        HasExtraTurn = False
        _name = source._name
        _waveNo = source._waveNo
        Footprint = source.Footprint
        _imageKind = source._imageKind
        _spriteOffsets = CType(source._spriteOffsets.Clone(), Integer())
        _animInterval = source._animInterval
        _animTimer = 0
        _animFrame = 1
        _animRising = True
        _maxHp = source._maxHp
        _hp = _maxHp
        _baseStats = CType(source._baseStats.Clone(), Integer())
        _elementRates = CType(source._elementRates.Clone(), Integer())
        _abilities = CType(source._abilities.Clone(), Integer())
        _attackRange = source._attackRange
        ' GetNearbyTiles caches by cell only, so a new range on the same cell must rebuild it.
        _cachedPosition = New Point(-1, -1)
        _maxGauge = source._maxGauge
        _savedMaxGauge = _maxGauge
        _gauge = 0
        _maxTurnGauge = source._maxTurnGauge
        _savedMaxTurnGauge = _maxTurnGauge
        _turnGauge = 0
        MaxCharges = source.MaxCharges
        Charges = MaxCharges
        ' New zeroed arrays, so no status carries over from the slot's previous enemy.
        _statusLevels = New Integer(source._statusLevels.Length - 1) {}
        _statusTurns = New Integer(source._statusTurns.Length - 1) {}
        _poisonerSlot = 0
        _experience = source._experience
        _reward = source._reward
        DeathEventLine = source.DeathEventLine
        _partnerIndex = source._partnerIndex
        SummonRule = source.SummonRule
        SummonTemplateIndexes = source.SummonTemplateIndexes
        NextSummon = 0
        Group = source.Group
        Initiative = source.Initiative
        ReflectedDamage = 0
        _pendingHeal = 0
        _pendingDamage = 0
    End Sub
    ''' <summary>
    ''' Refreshes the aim point, the pixel point that the sprite, effects and labels use, from the
    ''' cell (32 px), the placement key and the gauge. Over the first half of the gauge the enemy
    ''' comes in along the first digit and over the second half it heads out along the second, half
    ''' a cell at each end, so it crosses one cell per gauge. Column 2, row 1, key "23", gauge 1 of
    ''' 4 gives (72, 48), 8 px short of the centre (80, 48). A unit without a gauge, or whose mark
    ''' was cleared because the road ahead is blocked, stays at the centre.
    ''' </summary>
    Private Sub UpdateAimPoint()
        _aimPoint = New Point(_column * 32 + 16, _row * 32 + 16)
        If _maxGauge <= 0 OrElse Not _marked Then
            Exit Sub
        End If
        Dim progress As Double = _gauge / _maxGauge - 0.5
        Dim digit As Integer
        If progress < 0 Then
            digit = Integer.Parse(_placementKey.Substring(0, 1))
        Else
            digit = Integer.Parse(_placementKey.Substring(1, 1))
        End If
        ' At exactly half, progress is 0 and the second digit is chosen with zero shift, so the
        ' turn happens at the cell centre.
        Dim shift As Integer = CInt(progress * 32)
        Select Case digit
            Case 1
                _aimPoint.Y -= shift
            Case 2
                _aimPoint.X += shift
            Case 3
                _aimPoint.Y += shift
            Case 4
                _aimPoint.X -= shift
        End Select
    End Sub
    ''' <summary>
    ''' Left edge of the sprite, centred on the aim point.
    ''' </summary>
    Public Function PosX() As Integer
        Return _aimPoint.X - Footprint.Width \ 2
    End Function
    ''' <summary>
    ''' Top edge of the sprite, centred on the aim point.
    ''' </summary>
    Public Function PosY() As Integer
        Return _aimPoint.Y - Footprint.Height \ 2
    End Function
    Public Function GetImageKind() As Integer
        Return _imageKind
    End Function
    ''' <summary>
    ''' The HP bar shows once the enemy has lost HP. A selected enemy shows it anyway.
    ''' </summary>
    Public Function ShowGauge() As Boolean
        Return _hp < _maxHp
    End Function
    ''' <summary>
    ''' Ticks between actions: one gauge shared by the move and the MaxCharges extra actions. Max 90
    ''' with MaxCharges 2 acts every 30 ticks.
    ''' </summary>
    Public Function GetAttackInterval() As Integer
        ' CInt rounds the result: max 100 with MaxCharges 2 gives 33.
        Return CInt(_maxGauge / (MaxCharges + 1))
    End Function
End Structure
