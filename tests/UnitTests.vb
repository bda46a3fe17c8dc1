''' <summary>
''' The player's unit (Unit) as the battle runs it: summoned from a pool entry by the controller's
''' PlaceUnit, stepped by BattleForm.UpdateSquadUnits and hit by a trap
''' cell through BattleForm.ApplyPlacementEffects. Those two are Private, so they are reached by
''' reflection on a bare BattleForm holding only what they read. The map has the stages' 18 x 18
''' cells, all unusable ground but the top row's first four: the deployment cells (0, 0) and (2, 0),
''' each followed by a road cell; an enemy that never moves is placed at (1, 0).
''' </summary>
Public Class UnitTests
    Inherits GameStateTest

    Private ReadOnly battle As BattleForm = BareBattleForm()
    Private ReadOnly grid(17, 17) As Tile2
    Private ReadOnly slots(4) As Unit
    Private ReadOnly pool(0) As Unit
    Private ReadOnly commanders(0) As BattleState
    Private ReadOnly enemies(0) As Unit2

    Public Sub New()
        ClearUnitUse()
        SkipEffectSheet()
        Dim c As BattleState2 = Nothing
        c.Initialize(2)
        c.SetAnchor(0, 0)
        c.SetSubPhase(5)
        c.SetSlotValue(5, 0)
        SetField(battle, "_controller", c)
        For y As Integer = 0 To 17
            For x As Integer = 0 To 17
                grid(x, y).Reset(-1)
            Next
        Next
        grid(0, 0).Reset(6)
        grid(1, 0).Reset(1)
        grid(2, 0).Reset(6)
        grid(3, 0).Reset(1)
        ' Every rate 1, and a first level that needs 1000 experience.
        commanders(0).Initialize(5, "隊長", New Double() {1.0}, New Double() {1.0}, New Double() {1.0}, New Double() {1.0}, "", New Integer() {0, 1000})
        Dim square(,) As Integer = {{1, 1, 1}, {1, 1, 1}, {1, 1, 1}}
        ' Pool 0: HP 100 (+10 a level), attack 20 (+5), interval 5, cost 5 (+5), skill 14 at level 1
        ' (+1), range the 3 x 3 square, down level 1.
        pool(0).Initialize(0, 0, "剣士", New Integer() {100, 10}, New Integer() {20, 5}, New Integer() {100, 0, 0}, New String() {"5"}, square, 4, "14:1:1", New Integer() {5, 5}, New Integer() {1}, 1, 1, "剣１")
        For i As Integer = 0 To slots.Length - 1
            slots(i).SetSlotId(i)
            slots(i).SetSquadSlot(5)
        Next
        enemies(0).Kill(0)
        SetField(battle, "_cellGrid", grid)
        SetField(battle, "_squadUnits", slots)
        SetField(battle, "_commanders", commanders)
        SetField(battle, "_enemies", enemies)
    End Sub

    ''' <summary>Summons pool 0 into slot 1 the way the 召喚 button does.</summary>
    Private Sub Summon()
        Dim c As BattleState2 = ControllerOf(battle)
        c.PlaceUnit(grid, slots(1), pool(0), commanders(0))
        SetField(battle, "_controller", c)
    End Sub

    ''' <summary>A live enemy with hp on the road cell, listed there as the cell's occupant.</summary>
    Private Sub PlaceEnemy(ByVal hp As Integer)
        Dim template As Unit2 = Nothing
        template.Initialize("Slime", hp, 0, 0, 0, 0, 0, New Integer() {100, 100, 100}, "", 0, New Size(32, 32), New Integer() {0, 0, 0, 0, 0, 0}, 5, 7, 0, 1, -1, -1, 0, 0, New Integer() {})
        enemies(0).CopyFrom(template)
        enemies(0).PlaceAt(New Point(1, 0), "11")
        grid(1, 0).AddOccupant(enemies(0))
    End Sub

    ''' <summary>One step of the player's units.</summary>
    Private Sub Tick(Optional ByVal count As Integer = 1)
        For n As Integer = 1 To count
            Invoke(battle, "UpdateSquadUnits")
        Next
    End Sub

    <Fact>
    Public Sub SummonedUnitStandsOnTheAnchorAndAimsAtTheRoadInRange()
        Summon()
        Assert.True(slots(1).IsDeployed())
        Assert.False(slots(2).IsDeployed())
        Assert.Equal(New Point(0, 0), slots(1).GetPosition())
        Assert.Equal(New Point(16, 16), slots(1).GetScreenLocation())
        Assert.True(grid(0, 0).IsLocked())
        Assert.Equal(1, grid(0, 0).GetSourceId())
        ' Of the square around (0, 0) on the map, only the road cell is a target.
        Assert.Equal(New Point() {New Point(1, 0)}, slots(1).GetTargetTiles())
        Dim labels(19) As String
        labels(14) = "攻UP"
        Assert.Equal(New String() {"攻UP(1)"}, slots(1).GetSkillNames(labels, ControllerOf(battle).Base36Digits))
        Assert.Equal("1", slots(1).GetLevelText())
        Assert.Equal(5, slots(1).GetNextLevelCost())
    End Sub

    <Fact>
    Public Sub UnitAttacksEveryIntervalAndOnlyThen()
        Summon()
        PlaceEnemy(1000)
        Tick(4)
        Assert.Equal(1000, enemies(0).GetHp())
        Tick()
        Dim hit As Integer = 1000 - enemies(0).GetHp()
        Assert.Equal(20, hit)
        Assert.Equal(0, slots(1).GetTimer())
        Tick(4)
        Assert.Equal(980, enemies(0).GetHp())
        Tick()
        Assert.Equal(960, enemies(0).GetHp())
    End Sub

    <Fact>
    Public Sub TrapDownsTheUnitWhichThenNeitherAttacksNorHealsUntilItGetsUp()
        Summon()
        PlaceEnemy(1000)
        Dim c As BattleState2 = ControllerOf(battle)
        c.SlotGroup4 = New ChargeCounter() {New ChargeCounter("0,0,150,1")}
        SetField(battle, "_controller", c)
        Invoke(battle, "ApplyPlacementEffects")
        Assert.Equal(0, slots(1).GetHealth())
        Assert.True(slots(1).HasBuff(0))
        ' A down costs the team 1 plus the unit's speed.
        Assert.Equal(2, ControllerOf(battle).DefeatCount)
        ' Down level 1 lasts 3000, 10 a step.
        Tick(299)
        Assert.True(slots(1).HasBuff(0))
        Assert.Equal(1000, enemies(0).GetHp())
        Assert.Equal(0, slots(1).GetHealth())
        Tick()
        Assert.False(slots(1).HasBuff(0))
        Assert.Equal(5, slots(1).GetHealth())
        Tick(5)
        Assert.True(enemies(0).GetHp() < 1000)
    End Sub

    <Fact>
    Public Sub KillExperienceLevelsTheUnitUp()
        Summon()
        PlaceEnemy(20)
        Tick(5)
        Assert.False(enemies(0).IsAlive())
        ' 7 experience against a cost of 5: level 2 with 2 left, and the level's growth added.
        Assert.Equal("2", slots(1).GetLevelText())
        Assert.Equal(2, slots(1).GetExperience())
        Assert.Equal(10, slots(1).GetNextLevelCost())
        Assert.Equal(110, slots(1).GetMaxHealth())
        Assert.Equal(25, slots(1).GetAttackPower())
        Assert.Equal(2, slots(1).GetTotal(14))
    End Sub

End Class
