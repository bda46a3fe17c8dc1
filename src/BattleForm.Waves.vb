' Runs the battle's per-tick wave and unit logic on the shared _enemies pool, _squadUnits,
' _cellGrid and _controller. AdvanceWave reads comma-separated wave statements, spawning enemies
' from _enemyTemplates and running letter commands, and calls UpdateEnemies at once for each new
' spawn. UpdateEnemies runs each live enemy's turn: the hit from its poisoner, leaving the board
' at terrain 5, stepping one cell, attacking, healing and summoning. ApplyPlacementEffects lets
' controller slot groups act on squad units standing on locked cells, and ApplyCommanderBonuses
' refreshes deployed units from active commanders. An enemy slot is free when it is not IsAlive;
' it is reused by CopyFrom, PlaceAt and AddOccupant, and a unit leaving a cell calls
' RemoveOccupant. Option Strict Off lets the ArrayList from CollectTargets feed an Integer loop
' variable.
Option Strict Off

Imports System.Timers
Imports System.Math

Partial Public Class BattleForm
    Inherits Form

#Region " 変数宣言 "

    ''' <summary>
    ''' Rises on each spawn attempt, but only while at most _waveIndex.
    ''' </summary>
    Private _spawnCounter As Integer

#End Region

#Region " ユーザープロシージャ "

    '■ 配置マスの効果をユニットに反映する
    Private Sub ApplyPlacementEffects()

        ' Handles five slot groups in turn, and a group array that is Nothing is skipped. For each
        ' slot, its locked cell's GetSourceId picks the squad unit that is acted on. A slot whose
        ' cell is not locked is reset instead: Drain for groups 1 to 4, and IsLoaded set back to
        ' True for group 5.
        Dim i As Integer
        Dim j As Integer
        Dim PosNO As Integer
        Dim Masu As Point
        Dim PopDirection As String

        ' Group 1 tries poison at the slot's Level only when the unit neither has HasBuff(0) nor
        ' is moving, and only on calls where Tick returns True. The effect is queued whether
        ' TryApplyPoison succeeds or not.
        If _controller.SlotGroup1 IsNot Nothing Then
            For i = 0 To _controller.SlotGroup1.Length - 1
                If _cellGrid(_controller.SlotGroup1(i).PosX, _controller.SlotGroup1(i).PosY).IsLocked Then
                    ' GetSourceId gives the _squadUnits index of the unit placed on the locked
                    ' cell.
                    PosNO = _cellGrid(_controller.SlotGroup1(i).PosX, _controller.SlotGroup1(i).PosY).GetSourceId
                    If Not _squadUnits(PosNO).HasBuff(0) AndAlso Not _squadUnits(PosNO).IsMoving Then
                        If _controller.SlotGroup1(i).Tick Then
                            _squadUnits(PosNO).TryApplyPoison(_controller.SlotGroup1(i).Level)
                            _controller.QueueEffect(110, 0, 10, _squadUnits(PosNO).GetScreenLocation, New Point(0, 0), 2)
                        End If
                    End If
                Else
                    _controller.SlotGroup1(i).Drain()
                End If
            Next
        End If

        ' Group 2 tries slow. Unlike groups 1 and 4 it does not test HasBuff(0), so it also acts
        ' on units with that buff, as long as they are not moving.
        If _controller.SlotGroup2 IsNot Nothing Then
            For i = 0 To _controller.SlotGroup2.Length - 1
                If _cellGrid(_controller.SlotGroup2(i).PosX, _controller.SlotGroup2(i).PosY).IsLocked Then
                    PosNO = _cellGrid(_controller.SlotGroup2(i).PosX, _controller.SlotGroup2(i).PosY).GetSourceId
                    If Not _squadUnits(PosNO).IsMoving Then
                        If _controller.SlotGroup2(i).Tick Then
                            _squadUnits(PosNO).TryApplySlow(_controller.SlotGroup2(i).Level)
                            _controller.QueueEffect(106, 0, 15, _squadUnits(PosNO).GetScreenLocation, New Point(0, 0), 2)
                        End If
                    End If
                Else
                    _controller.SlotGroup2(i).Drain()
                End If
            Next
        End If

        ' Group 3 tries seal under the same checks as group 2: the cell is locked, the unit is not
        ' moving and Tick returns True.
        If _controller.SlotGroup3 IsNot Nothing Then
            For i = 0 To _controller.SlotGroup3.Length - 1
                If _cellGrid(_controller.SlotGroup3(i).PosX, _controller.SlotGroup3(i).PosY).IsLocked Then
                    PosNO = _cellGrid(_controller.SlotGroup3(i).PosX, _controller.SlotGroup3(i).PosY).GetSourceId
                    If Not _squadUnits(PosNO).IsMoving Then
                        If _controller.SlotGroup3(i).Tick Then
                            _squadUnits(PosNO).TryApplySeal(_controller.SlotGroup3(i).Level)
                            _controller.QueueEffect(114, 0, 10, _squadUnits(PosNO).GetScreenLocation, New Point(0, 0), 2)
                        End If
                    End If
                Else
                    _controller.SlotGroup3(i).Drain()
                End If
            Next
        End If

        ' Group 4 deals direct damage of the slot's Level. ApplyDamage's return value is the
        ' figure passed to ShowDamage.
        If _controller.SlotGroup4 IsNot Nothing Then
            For i = 0 To _controller.SlotGroup4.Length - 1
                If _cellGrid(_controller.SlotGroup4(i).PosX, _controller.SlotGroup4(i).PosY).IsLocked Then
                    PosNO = _cellGrid(_controller.SlotGroup4(i).PosX, _controller.SlotGroup4(i).PosY).GetSourceId
                    If Not _squadUnits(PosNO).HasBuff(0) AndAlso Not _squadUnits(PosNO).IsMoving Then
                        If _controller.SlotGroup4(i).Tick Then
                            _controller.ShowDamage(_squadUnits(PosNO), _squadUnits(PosNO).ApplyDamage(_controller.SlotGroup4(i).Level))
                            _controller.QueueEffect(122, 0, 9, _squadUnits(PosNO).GetScreenLocation, New Point(0, 0), 2)
                            ' HasBuff(0) had to be False before the hit, so finding it True now
                            ' means this hit caused it. DefeatCount then rises by 1 plus
                            ' GetDownCost, so a down cost of 2 adds 3.
                            If _squadUnits(PosNO).HasBuff(0) Then
                                _controller.DefeatCount += 1 + _squadUnits(PosNO).GetDownCost
                            End If
                        End If
                    End If
                Else
                    _controller.SlotGroup4(i).Drain()
                End If
            Next
        End If

        ' Group 5 spawns enemies instead of acting on the unit. IsLoaded works as a latch: it
        ' allows one spawn per lock and is set again only while the cell is unlocked. Charge caps
        ' the total, so a Charge of 3 allows at most three spawns over three lock cycles.
        If _controller.SlotGroup5 IsNot Nothing Then
            For i = 0 To _controller.SlotGroup5.Length - 1
                If _cellGrid(_controller.SlotGroup5(i).PosX, _controller.SlotGroup5(i).PosY).IsLocked Then
                    PosNO = _cellGrid(_controller.SlotGroup5(i).PosX, _controller.SlotGroup5(i).PosY).GetSourceId
                    If Not _squadUnits(PosNO).IsMoving AndAlso _controller.SlotGroup5(i).IsLoaded AndAlso _controller.SlotGroup5(i).Charge > 0 Then
                        ' Charge and IsLoaded are used up, and the effect is queued, before a free
                        ' enemy slot is searched for. If every slot is alive, the charge is spent
                        ' and nothing spawns.
                        _controller.SlotGroup5(i).Charge -= 1
                        _controller.SlotGroup5(i).IsLoaded = False
                        _controller.QueueEffect(124, 0, 11, _squadUnits(PosNO).GetScreenLocation, New Point(0, 0), 2)
                        ' Bonus indexes _pointTable for the spawn cell, and Level indexes
                        ' _enemyTemplates.
                        Masu = _pointTable(_controller.SlotGroup5(i).Bonus)
                        '空いているユニット枠にユニットを発生させる
                        For j = 0 To _enemies.Length - 1
                            If Not _enemies(j).IsAlive Then
                                _enemies(j).CopyFrom(_enemyTemplates(_controller.SlotGroup5(i).Level))
                                ' The placement key is the spawn cell's terrain digit written
                                ' twice. UpdateEnemies reads the second character of
                                ' GetPlacementKey as the step direction.
                                PopDirection = CStr(_cellGrid(Masu.X, Masu.Y).GetTerrain) & CStr(_cellGrid(Masu.X, Masu.Y).GetTerrain)
                                _enemies(j).PlaceAt(Masu, PopDirection)
                                _cellGrid(Masu.X, Masu.Y).AddOccupant(_enemies(j))
                                Exit For
                            End If
                        Next
                    End If
                Else
                    _controller.SlotGroup5(i).IsLoaded = True
                End If
            Next
        End If

    End Sub

    '■ ユニットの行動を処理する（-1の場合は全ユニット）
    Private Sub UpdateEnemies(ByVal Index As Integer)

        ' An Index of -1 runs every enemy slot; any other value runs only that slot, which is how
        ' AdvanceWave lets a fresh spawn act at once. The turn body runs only for live enemies
        ' whose ProcessTurn returns True or whose HasActed is already set. The summon check after
        ' it runs on every live enemy, whatever ProcessTurn returned.
        Dim First As Integer
        Dim Last As Integer
        If Index = -1 Then
            First = 0
            Last = _enemies.Length - 1
        Else
            First = Index
            Last = Index
        End If

        Dim i As Integer
        Dim k As Integer
        Dim Result As String
        Dim LineNO As Integer
        Dim Masu As Point
        Dim Damage As Integer
        Dim PopDirection As String
        Dim Direction As Integer
        Dim Targets As ArrayList
        Dim Offset As Point
        Dim TargetNO As Integer
        Dim Bonus As Integer
        Dim Dealt As Integer
        Dim Power As Integer
        Dim Healed As Boolean
        Dim AllyNO As Integer
        Dim Amount As Integer
        Dim SelfHeal As Integer
        Dim Summon As Boolean
        Dim SpawnPos As Point
        Dim Ratio As Double
        Dim j As Integer
        Dim SpawnDirection As String

        For i = First To Last
            If _enemies(i).IsAlive Then

                ' ProcessTurn is always called first, and OrElse short-circuits, so it runs even
                ' when HasActed is set. A True result or a pending HasActed lets the enemy act in
                ' this pass.
                If _enemies(i).ProcessTurn(_cellGrid) OrElse _enemies(i).HasActed Then

                    If _enemies(i).HasStatus(1) Then
                        Result = _controller.ResolveSingleHit(_cellGrid, _squadUnits(_enemies(i).GetPoisonerSlot), _commanders(_squadUnits(_enemies(i).GetPoisonerSlot).GetCommanderIndex), _enemies(i))
                        If Result.Length > 0 Then
                            For Each Word As String In Result.Split(","c)
                                If Word.CompareTo("COMLVUP") = 0 Then
                                    Select Case _squadUnits(_enemies(i).GetPoisonerSlot).GetSquadSlot
                                        Case 5
                                            For k = 0 To 4
                                                If _squadUnits(k).IsDeployed Then
                                                    _squadUnits(k).UpdateState(_commanders(_squadUnits(k).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case 6
                                            For k = 5 To 9
                                                If _squadUnits(k).IsDeployed Then
                                                    _squadUnits(k).UpdateState(_commanders(_squadUnits(k).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                        Case 7
                                            For k = 10 To 14
                                                If _squadUnits(k).IsDeployed Then
                                                    _squadUnits(k).UpdateState(_commanders(_squadUnits(k).GetCommanderIndex), _cellGrid)
                                                End If
                                            Next
                                    End Select
                                ElseIf Integer.TryParse(Word, LineNO) Then
                                    _eventScript.LoadLine(LineNO)
                                End If
                            Next
                        End If
                    End If

                    ' IsAlive is tested again because the poisoner's hit may have ended the enemy.
                    If _enemies(i).IsAlive Then
                        Masu = _enemies(i).GetPosition
                        ' On terrain 5 without an extra turn, the enemy leaves the board. If it
                        ' has base damage and the cell's marker Kind is nonzero, the gauge
                        ' advances by that damage and the sound value is 2 plus twice the damage,
                        ' capped at 30. Base 10 gives 22, and base 20 gives 42, which is capped to
                        ' 30.
                        If _cellGrid(Masu.X, Masu.Y).GetTerrain = 5 AndAlso Not _enemies(i).HasExtraTurn Then
                            If _enemies(i).GetBaseDamage > 0 Then
                                If _controller.FindMarker(Masu.X, Masu.Y).Kind <> 0 Then
                                    Damage = 2 + _enemies(i).GetBaseDamage * 2
                                    If Damage > 30 Then
                                        Damage = 30
                                    End If
                                    _controller.PlayHitSound(Damage)
                                    ' StrConv with Wide writes the number in full-width digits, so
                                    ' 7 is shown as "７" after the full-width minus.
                                    _controller.QueueTextEffect(92, "－" & StrConv(_enemies(i).GetBaseDamage.ToString, VbStrConv.Wide), 10, _enemies(i).GetAimPoint, New Point(0, -200), 2)
                                    _controller.AdvanceGauge(_enemies(i).GetBaseDamage)
                                    _controller.ShowGaugeDelta(-_enemies(i).GetBaseDamage)
                                End If
                            End If
                            ' Damage equal to the enemy's own max HP is applied. If the player is
                            ' in phase 3 with this enemy selected, the phase is set to 0 and the
                            ' selection to -1 before the unit leaves the cell.
                            _enemies(i).TakeFlatDamage(_enemies(i).GetMaxHp)
                            If _controller.GetPhase = 3 AndAlso _controller.GetSelectedIndex = i Then
                                _controller.SetPhase(0)
                                _controller.SetSelectedIndex(-1)
                            End If
                            _cellGrid(Masu.X, Masu.Y).RemoveOccupant(_enemies(i))
                        Else
                            '移動処理
                            If Not _enemies(i).HasActed AndAlso Not _enemies(i).HasExtraTurn Then
                                ' The second character of the placement key picks the step: 1
                                ' moves to Y-1, 2 to X+1, 3 to Y+1 and 4 to X-1. The target cell
                                ' must be inside the grid and have terrain 1 to 5. The new key is
                                ' the old direction digit followed by the terrain of the entered
                                ' cell, so that cell's terrain sets the next step. A blocked or
                                ' unknown step leaves the position unchanged and calls
                                ' SetMarked(False).
                                PopDirection = _enemies(i).GetPlacementKey.Substring(1, 1)
                                Direction = Integer.Parse(PopDirection)
                                Select Case Direction
                                    Case 1
                                        If Masu.Y - 1 >= 0 Then
                                            Select Case _cellGrid(Masu.X, Masu.Y - 1).GetTerrain
                                                Case 1 To 5
                                                    PopDirection &= CStr(_cellGrid(Masu.X, Masu.Y - 1).GetTerrain)
                                                    _cellGrid(Masu.X, Masu.Y).RemoveOccupant(_enemies(i))
                                                    Masu.Y = Masu.Y - 1
                                                    _cellGrid(Masu.X, Masu.Y).AddOccupant(_enemies(i))
                                                    _enemies(i).PlaceAt(Masu, PopDirection)
                                                Case Else
                                                    _enemies(i).SetMarked(False)
                                            End Select
                                        Else
                                            _enemies(i).SetMarked(False)
                                        End If
                                    Case 2
                                        ' GetLength(0) is the X extent of _cellGrid and
                                        ' GetLength(1) is the Y extent, matching the _cellGrid(X,
                                        ' Y) indexing.
                                        If Masu.X + 1 <= _cellGrid.GetLength(0) - 1 Then
                                            Select Case _cellGrid(Masu.X + 1, Masu.Y).GetTerrain
                                                Case 1 To 5
                                                    PopDirection &= CStr(_cellGrid(Masu.X + 1, Masu.Y).GetTerrain)
                                                    _cellGrid(Masu.X, Masu.Y).RemoveOccupant(_enemies(i))
                                                    Masu.X = Masu.X + 1
                                                    _cellGrid(Masu.X, Masu.Y).AddOccupant(_enemies(i))
                                                    _enemies(i).PlaceAt(Masu, PopDirection)
                                                Case Else
                                                    _enemies(i).SetMarked(False)
                                            End Select
                                        Else
                                            _enemies(i).SetMarked(False)
                                        End If
                                    Case 3
                                        If Masu.Y + 1 <= _cellGrid.GetLength(1) - 1 Then
                                            Select Case _cellGrid(Masu.X, Masu.Y + 1).GetTerrain
                                                Case 1 To 5
                                                    PopDirection &= CStr(_cellGrid(Masu.X, Masu.Y + 1).GetTerrain)
                                                    _cellGrid(Masu.X, Masu.Y).RemoveOccupant(_enemies(i))
                                                    Masu.Y = Masu.Y + 1
                                                    _cellGrid(Masu.X, Masu.Y).AddOccupant(_enemies(i))
                                                    _enemies(i).PlaceAt(Masu, PopDirection)
                                                Case Else
                                                    _enemies(i).SetMarked(False)
                                            End Select
                                        Else
                                            _enemies(i).SetMarked(False)
                                        End If
                                    Case 4
                                        If Masu.X - 1 >= 0 Then
                                            Select Case _cellGrid(Masu.X - 1, Masu.Y).GetTerrain
                                                Case 1 To 5
                                                    PopDirection &= CStr(_cellGrid(Masu.X - 1, Masu.Y).GetTerrain)
                                                    _cellGrid(Masu.X, Masu.Y).RemoveOccupant(_enemies(i))
                                                    Masu.X = Masu.X - 1
                                                    _cellGrid(Masu.X, Masu.Y).AddOccupant(_enemies(i))
                                                    _enemies(i).PlaceAt(Masu, PopDirection)
                                                Case Else
                                                    _enemies(i).SetMarked(False)
                                            End Select
                                        Else
                                            _enemies(i).SetMarked(False)
                                        End If
                                    Case Else
                                        _enemies(i).SetMarked(False)
                                End Select
                            End If

                            '攻撃・補助処理
                            Targets = _controller.CollectTargets(_cellGrid, _squadUnits, _enemies(i).GetPosition, _enemies(i).GetAttackRange, _enemies(i).CanApplyAbility(0))
                            ' CollectTargets is given the enemy's position, attack range and
                            ' CanApplyAbility(0), and each entry it returns is a _squadUnits
                            ' index.
                            For Each TargetNO In Targets
                                Offset = _squadUnits(TargetNO).GetScreenLocation
                                ' Offset is the screen vector from the enemy's aim point to the
                                ' target, times 100. Each effect below divides it by the same
                                ' number it passes as its third argument. A target 30 pixels to
                                ' the right gives X 3000, and 3000 \ 10 is 300 for the seal
                                ' effect.
                                Offset = New Point((Offset.X - _enemies(i).GetAimPoint.X) * 100, (Offset.Y - _enemies(i).GetAimPoint.Y) * 100)
                                ' Seal, poison and fragile (abilities 5, 2 and 3) are tried only
                                ' on targets whose GetBuffLevel(0) is 0. Each effect is queued
                                ' only when its try returns True.
                                If _squadUnits(TargetNO).GetBuffLevel(0) = 0 Then
                                    If _enemies(i).CanApplyAbility(5) AndAlso _squadUnits(TargetNO).TryApplySeal(_enemies(i).GetAbilityLevel(5)) Then
                                        _controller.QueueEffect(114, 0, 10, _enemies(i).GetAimPoint, New Point(Offset.X \ 10, Offset.Y \ 10), 2)
                                    End If
                                    If _enemies(i).CanApplyAbility(2) AndAlso _squadUnits(TargetNO).TryApplyPoison(_enemies(i).GetAbilityLevel(2)) Then
                                        _controller.QueueEffect(110, 0, 10, _enemies(i).GetAimPoint, New Point(Offset.X \ 10, Offset.Y \ 10), 2)
                                    End If
                                    If _enemies(i).CanApplyAbility(3) AndAlso _squadUnits(TargetNO).TryApplyFragile(_enemies(i).GetAbilityLevel(3)) Then
                                        _controller.QueueEffect(125, 0, 10, _enemies(i).GetAimPoint, New Point(Offset.X \ 10, Offset.Y \ 10), 2)
                                    End If
                                End If
                                ' Ability 6 supplies Bonus, which is passed into ApplyDamage and
                                ' added to DefeatCount on a kill. Its stun is tried only on
                                ' targets whose health is already 0.
                                If _enemies(i).GetBaseAttack > 0 OrElse _enemies(i).CanApplyAbility(6) Then
                                    Bonus = 0
                                    If _enemies(i).CanApplyAbility(6) Then
                                        Bonus = _enemies(i).GetAbilityLevel(6)
                                        If _squadUnits(TargetNO).GetHealth = 0 AndAlso _squadUnits(TargetNO).TryApplyStun(Bonus) Then
                                            _controller.QueueEffect(120, 0, 5, _enemies(i).GetAimPoint, New Point(Offset.X \ 5, Offset.Y \ 5), 2)
                                        End If
                                    End If
                                    If _enemies(i).GetBaseAttack > 0 AndAlso _squadUnits(TargetNO).GetHealth > 0 AndAlso Not _squadUnits(TargetNO).HasBuff(0) Then
                                        ' Base attack is split evenly over all targets by integer
                                        ' division, with a floor of 1. Attack 10 on 3 targets
                                        ' gives 3 each, and attack 2 on 3 targets gives 0, which
                                        ' is raised to 1.
                                        Power = _enemies(i).GetBaseAttack \ Targets.Count
                                        If Power <= 0 Then
                                            Power = 1
                                        End If
                                        Dealt = _squadUnits(TargetNO).ApplyDamage(Power, Bonus)
                                        If _enemies(i).GetPosition.Equals(_squadUnits(TargetNO).GetPosition) Then
                                            ' The doubling for sharing the target's cell happens
                                            ' after ApplyDamage has run with Power. It changes
                                            ' only the figure tested against 0 and shown by
                                            ' ShowDamage.
                                            Dealt *= 2
                                        End If
                                        If Dealt > 0 Then
                                            _controller.ShowDamage(_squadUnits(TargetNO), Dealt)
                                            If _squadUnits(TargetNO).GetHealth <= 0 Then
                                                ' A target brought to 0 health or below adds 1 plus
                                                ' its down cost to DefeatCount, and Bonus on top
                                                ' when ability 6 is present. Down cost 1 with Bonus
                                                ' 2 adds 4.
                                                _controller.DefeatCount += 1 + _squadUnits(TargetNO).GetDownCost
                                                If _enemies(i).CanApplyAbility(6) Then
                                                    _controller.DefeatCount += Bonus
                                                End If
                                            End If
                                        End If
                                        _controller.QueueEffect(122, 0, 9, _enemies(i).GetAimPoint, New Point(Offset.X \ 9, Offset.Y \ 9), 2)
                                    End If
                                End If
                                ' Slow is tried on every target whatever its buff level, and its
                                ' effect is queued whether or not the try succeeds.
                                If _enemies(i).CanApplyAbility(4) Then
                                    ' The return value of TryApplySlow is not used.
                                    _squadUnits(TargetNO).TryApplySlow(_enemies(i).GetAbilityLevel(4))
                                    _controller.QueueEffect(106, 0, 15, _enemies(i).GetAimPoint, New Point(Offset.X \ 15, Offset.Y \ 15), 2)
                                End If
                            Next

                            '範囲回復
                            If _enemies(i).CanApplyAbility(8) Then
                                ' Healed makes the 117 effect appear once per area heal, however
                                ' many allies are healed, while each healed ally still gets its
                                ' own text. Entries from CollectUnitsInRange index _enemies, and
                                ' allies with HasStatus(1) are skipped.
                                Healed = False
                                For Each AllyNO In _controller.CollectUnitsInRange(_cellGrid, _enemies(i).GetPosition, _enemies(i).GetAttackRange)
                                    If Not _enemies(AllyNO).HasStatus(1) Then
                                        ' Allies with max HP below 100000 heal 1% per ability
                                        ' level, and larger ones 0.1%. Max HP 5000 at level 3
                                        ' gives 150, and 200000 at level 3 gives 600. CInt rounds
                                        ' to the nearest integer, with halves going to the even
                                        ' one. The effect and text appear only when Heal returns
                                        ' more than 0.
                                        If _enemies(AllyNO).GetMaxHp < 100000 Then
                                            Amount = _enemies(AllyNO).Heal(CInt(_enemies(AllyNO).GetMaxHp * 0.01 * _enemies(i).GetAbilityLevel(8)))
                                        Else
                                            Amount = _enemies(AllyNO).Heal(CInt(_enemies(AllyNO).GetMaxHp * 0.001 * _enemies(i).GetAbilityLevel(8)))
                                        End If
                                        If Amount > 0 Then
                                            If Not Healed Then
                                                _controller.QueueEffect(117, 0, 15, _enemies(i).GetAimPoint, New Point(0, 0), 2)
                                                Healed = True
                                            End If
                                            _controller.QueueTextEffect(91, "＋" & StrConv(Amount.ToString, VbStrConv.Wide), 10, _enemies(AllyNO).GetAimPoint, New Point(0, -200), 2)
                                        End If
                                    End If
                                Next
                            End If

                            '自己回復
                            If _enemies(i).CanApplyAbility(7) Then
                                ' Self-heal is 2% of max HP per ability-7 level, or 0.2% when max
                                ' HP is 100000 or more. Max HP 1000 at level 2 asks Heal for 40,
                                ' and the number shown is what Heal returns.
                                If _enemies(i).GetMaxHp < 100000 Then
                                    SelfHeal = _enemies(i).Heal(CInt(_enemies(i).GetMaxHp * 0.02 * _enemies(i).GetAbilityLevel(7)))
                                Else
                                    SelfHeal = _enemies(i).Heal(CInt(_enemies(i).GetMaxHp * 0.002 * _enemies(i).GetAbilityLevel(7)))
                                End If
                                If SelfHeal > 0 Then
                                    _controller.QueueEffect(119, 0, 10, _enemies(i).GetAimPoint, New Point(0, 0), 2)
                                    _controller.QueueTextEffect(91, StrConv("＋" & SelfHeal.ToString, VbStrConv.Wide), 10, _enemies(i).GetAimPoint, New Point(0, -200), 2)
                                End If
                            End If
                        End If
                    End If

                    ' Both flags are cleared after every turn body, so each lasts for only one
                    ' pass.
                    _enemies(i).HasActed = False
                    _enemies(i).HasExtraTurn = False
                End If

                '召喚処理
                If _enemies(i).IsAlive AndAlso Not _enemies(i).HasStatus(3) AndAlso _enemies(i).CanApplyAbility(9) AndAlso _enemies(i)._turnGauge >= _enemies(i)._maxTurnGauge Then
                    ' The turn gauge is reset when it is full, even when the summon rule then
                    ' fails, so a failed check waits a full gauge before trying again.
                    _enemies(i)._turnGauge = 0
                    Summon = False
                    ' SummonRule 0 always summons. Rules 1 and 2 need HP at most 1/2 and 1/4 of max;
                    ' rules 3 and 4 need at least 1/2 and 1/4; other rules never summon. "/"
                    ' divides as Double, so max HP 101 gives a threshold of 50.5.
                    If _enemies(i).SummonRule = 0 Then
                        Summon = True
                    ElseIf _enemies(i).SummonRule = 1 AndAlso _enemies(i).GetHp <= _enemies(i).GetMaxHp / 2 Then
                        Summon = True
                    ElseIf _enemies(i).SummonRule = 2 AndAlso _enemies(i).GetHp <= _enemies(i).GetMaxHp / 4 Then
                        Summon = True
                    ElseIf _enemies(i).SummonRule = 3 AndAlso _enemies(i).GetHp >= _enemies(i).GetMaxHp / 2 Then
                        Summon = True
                    ElseIf _enemies(i).SummonRule = 4 AndAlso _enemies(i).GetHp >= _enemies(i).GetMaxHp / 4 Then
                        Summon = True
                    End If
                    If Summon Then
                        _controller.QueueEffect(124, 0, 11, _enemies(i).GetAimPoint, New Point(0, 0), 2)
                        SpawnPos = _enemies(i).GetPosition
                        ' Ratio is the summoner's gauge fill. The child gets the same fill of its
                        ' own max gauge: a summoner at 30 of 60 gives 0.5, so a child with max 40
                        ' starts at 20.
                        Ratio = CDbl(_enemies(i).GetGauge) / CDbl(_enemies(i).GetMaxGauge)
                        ' Only the first free slot is filled, so each check summons at most one
                        ' enemy. If no slot is free, NextSummon is not advanced.
                        For j = 0 To _enemies.Length - 1
                            If Not _enemies(j).IsAlive Then
                                ' SummonTemplateIndexes holds indexes into _enemyTemplates, used in turn. NextSummon
                                ' wraps to 0 and advances only when a slot is free.
                                _enemies(j).CopyFrom(_enemyTemplates(_enemies(i).SummonTemplateIndexes(_enemies(i).NextSummon)))
                                _enemies(i).NextSummon += 1
                                If _enemies(i).SummonTemplateIndexes.Length <= _enemies(i).NextSummon Then
                                    _enemies(i).NextSummon = 0
                                End If
                                ' The key is the summoner's ActionType digit followed by the
                                ' cell's terrain. With a Ratio of 0.5 or more, the child's
                                ' ActionType becomes the terrain digit, and below 0.5 it keeps the
                                ' summoner's. With ActionType 2 on terrain 3, Ratio 0.5 gives 3
                                ' and Ratio 0.4 gives 2.
                                SpawnDirection = CStr(_enemies(i).ActionType) & CStr(_cellGrid(SpawnPos.X, SpawnPos.Y).GetTerrain)
                                _enemies(j).PlaceAt(SpawnPos, SpawnDirection)
                                If Ratio >= 0.5 Then
                                    _enemies(j).ActionType = Integer.Parse(SpawnDirection.Substring(1, 1))
                                Else
                                    _enemies(j).ActionType = Integer.Parse(SpawnDirection.Substring(0, 1))
                                End If
                                _enemies(j)._gauge = _enemies(j).GetMaxGauge * Ratio
                                _cellGrid(SpawnPos.X, SpawnPos.Y).AddOccupant(_enemies(j))
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Next i

        ' After any update, the occupants of the cells in _roadCells are re-sorted.
        For Each Pos As Point In _roadCells
            _cellGrid(Pos.X, Pos.Y).SortOccupants(_enemies, False)
        Next

    End Sub

    '■ 配置中の指揮官の補正を、その部隊の配置ユニットに反映する
    Private Sub ApplyCommanderBonuses()

        ' Commander IDs from the session's TeamComrades index _commanders directly, and only
        ' commanders that are IsActive are applied. Here any squad slot other than 5 or 6 maps to
        ' units 10 to 14. The COMLVUP branch in UpdateEnemies refreshes units only for slots 5, 6
        ' and 7.
        Dim First As Integer
        Dim SquadSlot As Integer
        Dim k As Integer

        For Each ID As Integer In GlobalData.ActiveSession.TeamComrades
            If _commanders(ID).IsActive Then
                SquadSlot = _commanders(ID).GetSquadSlot
                ' Squad slot 5 maps to unit slots 0 to 4, 6 maps to 5 to 9, and any other slot maps
                ' to 10 to 14.
                Select Case SquadSlot
                    Case 5
                        First = 0
                    Case 6
                        First = 5
                    Case Else
                        First = 10
                End Select
                For k = First To First + 4
                    ' Only deployed units take the commander's state.
                    If _squadUnits(k).IsDeployed Then
                        _squadUnits(k).UpdateState(_commanders(ID), _cellGrid)
                    End If
                Next
            End If
        Next

    End Sub

#End Region

#Region " イベント関連処理 "

    '■ ウェーブの命令を処理してユニットを発生させる
    Private Sub AdvanceWave()

        ' Called once per tick. _waveWait counts ticks, and intervals and waits are multiplied by
        ' 3. The loop keeps reading statements in the same call while waves remain and the wait is
        ' 0, so command lines run back to back. A spawn line or a W command ends the call.
        Dim deploy As Integer
        Dim i As Integer
        Dim PopDirection As String
        Dim Fields() As String
        Dim Argument As Integer
        Dim GroupPoints() As Integer
        Dim k As Integer

        Do
            If _waveWait <= 0 Then

                ' A batch needs a template set by a numeric line and at least one spawn left. Each
                ' point in _currentSpawnPoints gets one unit per batch.
                If _spawnTemplate >= 0 AndAlso _spawnsLeft >= 1 Then
                    ' Every path point gets one unit per batch even when fewer remain, so _spawnsLeft
                    ' can end below zero. For example, 1 left with 3 points spawns 3 units and
                    ' leaves -2.
                    For deploy = 0 To _currentSpawnPoints.Length - 1
                        If deploy < _currentSpawnPoints.Length Then
                            ' Each point takes the first free enemy slot. When the scan reaches
                            ' the last slot without finding one, the attempt is still counted and
                            ' _spawnsLeft still falls, so a full pool uses up spawns.
                            For i = 0 To _enemies.Length - 1
                                If Not (_enemies(i).IsAlive) Then
                                    ' _spawnCounter stops rising once it reaches _waveIndex + 1.
                                    If _spawnCounter <= _waveIndex Then
                                        _spawnCounter += 1
                                    End If

                                    _enemies(i).CopyFrom(_enemyTemplates(_spawnTemplate))
                                    PopDirection = CStr(_cellGrid(_currentSpawnPoints(deploy).X, _currentSpawnPoints(deploy).Y).GetTerrain) & CStr(_cellGrid(_currentSpawnPoints(deploy).X, _currentSpawnPoints(deploy).Y).GetTerrain)
                                    _enemies(i).PlaceAt(_currentSpawnPoints(deploy), PopDirection)
                                    _cellGrid(_currentSpawnPoints(deploy).X, _currentSpawnPoints(deploy).Y).AddOccupant(_enemies(i))
                                    ' The new enemy takes its turn at once, through the
                                    ' single-index path of UpdateEnemies.
                                    UpdateEnemies(i)

                                    _spawnsLeft -= 1
                                    Exit For
                                End If

                                If i = _enemies.Length - 1 Then
                                    If _spawnCounter <= _waveIndex Then
                                        _spawnCounter += 1
                                    End If

                                    _spawnsLeft -= 1
                                End If
                            Next i
                        End If
                    Next deploy
                    ' An exhausted count clears the template; otherwise the wait is set again for
                    ' the next batch.
                    If _spawnsLeft <= 0 Then
                        _spawnTemplate = -1
                    Else
                        _waveWait = _spawnInterval * 3
                    End If
                End If

                If _spawnsLeft <= 0 Then
                    ' Reached after command lines too, since they leave _spawnsLeft unchanged, so the
                    ' next pass moves on to the following line.
                    _waveStatementIndex += 1

                    ' After the last line of a wave, the next wave's text is split. Past the last
                    ' wave, _waveIndex becomes -1 and reading stops.
                    If _waveStatements.Length = _waveStatementIndex Then
                        _waveStatementIndex = 0
                        _waveIndex += 1
                        If _waveLines.Length = _waveIndex Then
                            _waveIndex = -1
                        Else
                            ' TextEffects is cleared each time a new wave's text is split into
                            ' statements.
                            TextEffects.Clear()
                            _waveStatements = _waveLines(_waveIndex).Split(","c)
                        End If
                    End If

                    If _waveIndex >= 0 Then
                        ' A statement's fields are separated by colons. A numeric first field is a
                        ' spawn line: "template:count:interval", "template:count" or "template". A
                        ' failed TryParse sets _spawnTemplate to 0 on a command line, but no batch
                        ' follows because _spawnsLeft is still at or below zero.
                        Fields = _waveStatements(_waveStatementIndex).Split(":"c)

                        If Integer.TryParse(Fields(0), _spawnTemplate) Then

                            ' With three fields, a count or interval that does not parse falls
                            ' back to 1. "4:5:2" spawns template 4 five times per point, 6 ticks
                            ' apart, and "4:x:2" spawns it once.
                            If Fields.Length = 3 Then
                                If Not Integer.TryParse(Fields(1), _spawnsLeft) Then
                                    _spawnsLeft = 1
                                End If

                                If Not Integer.TryParse(Fields(2), _spawnInterval) Then
                                    _spawnInterval = 1
                                End If
                            ElseIf Fields.Length = 1 OrElse Not Integer.TryParse(Fields(1), _spawnsLeft) Then
                                _spawnsLeft = 1
                            End If

                            ' A spawn line waits one full interval before its first batch, because
                            ' the loop exits here. The exception is _spawnInterval of 0, which lets the
                            ' batch spawn in this same call.
                            _waveWait = _spawnInterval * 3

                        Else
                            ' A command line clears the wait so the loop goes on to the next
                            ' statement in this call, unless W sets a new wait.
                            _waveWait = 0

                            ' A command runs only when a second field exists and parses as an
                            ' integer; otherwise the line does nothing but use up its turn.
                            If Fields.Length > 1 AndAlso Integer.TryParse(Fields(1), Argument) Then
                                If Fields(0).CompareTo("I") = 0 Then
                                    _spawnInterval = Argument

                                ElseIf Fields(0).CompareTo("G") = 0 AndAlso Argument < _pointGroups.Count Then
                                    ' G replaces the spawn points with those of the group at
                                    ' Argument. The group holds _pointTable indexes, and each
                                    ' index is turned into its Point.
                                    GroupPoints = CType(_pointGroups(Argument), Integer())
                                    _currentSpawnPoints = New Point(GroupPoints.Length - 1) {}
                                    For k = 0 To _currentSpawnPoints.Length - 1
                                        _currentSpawnPoints(k) = _pointTable(GroupPoints(k))
                                    Next

                                ElseIf Fields(0).CompareTo("P") = 0 Then
                                    ' P reuses the array when it already has exactly one element,
                                    ' and otherwise makes a new one-element array. X and Y
                                    ' commands that follow then edit that point.
                                    If _currentSpawnPoints.Length <> 1 Then
                                        _currentSpawnPoints = New Point() {_pointTable(Argument)}
                                    Else
                                        _currentSpawnPoints(0) = _pointTable(Argument)
                                    End If

                                ElseIf Fields(0).CompareTo("X") = 0 Then
                                    ' X and Y change only the first spawn point, as a _cellGrid
                                    ' coordinate.
                                    _currentSpawnPoints(0).X = Argument

                                ElseIf Fields(0).CompareTo("Y") = 0 Then
                                    _currentSpawnPoints(0).Y = Argument

                                ElseIf Fields(0).CompareTo("B") = 0 Then
                                    ' A track number past the end of BgmTracks becomes -1 before
                                    ' PlayBgm is called; a negative argument is passed as it is.
                                    If Argument >= AudioPlayer.BgmTracks.Length Then
                                        Argument = -1
                                    End If
                                    AudioPlayer.PlayBgm(Argument)

                                ElseIf Fields(0).CompareTo("H") = 0 Then
                                    '隠れイベント発生コマンド
                                    SetBackgroundLevel(Argument)

                                ElseIf Fields(0).CompareTo("W") = 0 Then
                                    ' W sets a wait of Argument times 3 ticks, which ends this
                                    ' call; W:4 waits 12 ticks. W:0 leaves the wait at 0, so
                                    ' reading goes on.
                                    _waveWait = Argument * 3

                                ElseIf Fields(0).CompareTo("E") = 0 Then
                                    _eventScript.LoadLine(Argument)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Loop While _waveIndex >= 0 AndAlso _waveWait = 0

        ' The decrement runs once per call. An interval of 2 sets the wait to 6, and this line
        ' leaves 5 after the first call. Five more calls bring it to 0, so the next batch comes on
        ' the seventh call, six calls after the spawn line was read.
        _waveWait -= 1

    End Sub

    ''' <summary>
    ''' The hidden event H:n, from a wave line (AdvanceWave) or an event line (ProcessEvent):
    ''' the stage background moves to level n. OnGameTick then cross-fades _currentLevel to it
    ''' under the _levelStep veil, and DrawStage draws _backgrounds(_currentLevel).
    ''' </summary>
    Private Sub SetBackgroundLevel(ByVal level As Integer)
        _targetLevel = level
    End Sub

    Private Sub OnCanvasDisposed(ByVal sender As Object, ByVal e As EventArgs) Handles PB_Canvas.Disposed
    End Sub

#End Region

End Class
