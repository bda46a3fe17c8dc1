''' <summary>
''' The enemy (Unit2) as the battle runs it: a wave line spawns it from its template through
''' BattleForm.AdvanceWave, and BattleForm.UpdateEnemies walks it one tick per call. Both are Private,
''' so they are reached by reflection on a bare BattleForm holding only the map, the slots, the
''' templates and the wave state they read. Slot i is made with Kill(i), which gives it the index
''' the cells list it under.
''' </summary>
Public Class Unit2Tests

    Private ReadOnly battle As BattleForm = BareBattleForm()
    Private ReadOnly units(1) As Unit2
    Private ReadOnly templates(0) As Unit2
    Private grid(,) As Tile2

    Public Sub New()
        ' HP 100, attack 10 in range 1, base damage 0, 4 ticks per cell, half damage from channel 0,
        ' experience 7 and reward 30.
        templates(0).Initialize("Slime", 100, 10, 0, 1, 4, 0, New Integer() {50, 100, 100}, "", 0, New Size(32, 32), New Integer() {0, 0, 0, 0, 0, 0}, 5, 7, 30, 1, -1, -1, 0, 0, New Integer() {})
        For i As Integer = 0 To units.Length - 1
            units(i).Kill(i)
        Next
        SetField(battle, "_enemies", units)
        SetField(battle, "_enemyTemplates", templates)
        SetField(battle, "_squadUnits", New Unit() {})
        SetField(battle, "_roadCells", New Point() {})
    End Sub

    ''' <summary>rows(y) holds the terrain digits of row y.</summary>
    Private Sub MakeMap(ByVal ParamArray rows() As String)
        grid = New Tile2(rows(0).Length - 1, rows.Length - 1) {}
        For y As Integer = 0 To rows.Length - 1
            For x As Integer = 0 To rows(0).Length - 1
                grid(x, y).Reset(Integer.Parse(rows(y).Substring(x, 1)))
            Next
        Next
        SetField(battle, "_cellGrid", grid)
    End Sub

    ''' <summary>One wave whose only line "0:1" spawns one enemy of template 0 at spawn.</summary>
    Private Sub SpawnWave(ByVal spawn As Point)
        SetField(battle, "_currentSpawnPoints", New Point() {spawn})
        SetField(battle, "_waveStatements", New String() {"0:1"})
        SetField(battle, "_waveLines", New String() {"0:1"})
        SetField(battle, "_waveStatementIndex", -1)
        SetField(battle, "_waveIndex", 0)
        SetField(battle, "_waveWait", 0)
        SetField(battle, "_spawnTemplate", -1)
        SetField(battle, "_spawnsLeft", 0)
        SetField(battle, "_spawnInterval", 0)
        Invoke(battle, "AdvanceWave")
    End Sub

    Private Sub Tick()
        Invoke(battle, "UpdateEnemies", -1)
    End Sub

    <Fact>
    Public Sub SpawnedEnemyWalksTheRoadCellByCellAndLeavesAtTheExit()
        MakeMap("230",
                "025")
        SpawnWave(New Point(0, 0))
        Assert.True(units(0).IsAlive() AndAlso units(0).IsReady)
        Dim cells As New List(Of String)
        Dim aim As Point = units(0).GetAimPoint()
        For n As Integer = 1 To 15
            Tick()
            If units(0).IsAlive() Then
                cells.Add(units(0).GetColumn() & "," & units(0).GetRow())
                Assert.True(grid(units(0).GetColumn(), units(0).GetRow()).IsOccupied())
                ' The sprite glides 32 px per 4-tick cell, round the corner too.
                Dim p As Point = units(0).GetAimPoint()
                Assert.InRange(Math.Abs(p.X - aim.X) + Math.Abs(p.Y - aim.Y), 0, 8)
                aim = p
            Else
                cells.Add("gone")
            End If
        Next
        Assert.Equal("0,0 0,0 1,0 1,0 1,0 1,0 1,1 1,1 1,1 1,1 2,1 2,1 2,1 2,1 gone", String.Join(" ", cells))
        ' It waited at the centre of the exit, and the exit no longer lists it.
        Assert.Equal(New Point(80, 48), aim)
        Assert.False(grid(2, 1).IsOccupied())
    End Sub

    <Fact>
    Public Sub EnemyHitOnTheRoadDiesWithItsRewardsAndItsSlotRespawnsAFreshCopy()
        MakeMap("2225")
        SpawnWave(New Point(0, 0))
        Tick()
        ' Channel 0 at a 50% rate: 40 becomes 20.
        Assert.False(units(0).TakeDamage(New Integer() {40, 0, 0}, New Point(3, 0)))
        Assert.Equal(80, units(0).GetHp())
        Assert.True(units(0).ShowGauge())
        ' Weakened (status 2, +20%) and hit on its own cell (x1.5): 100 becomes 180, halved to 90.
        units(0).ApplyFragile(2)
        Assert.True(units(0).TakeDamage(New Integer() {100, 0, 0}, units(0).GetPosition()))
        Assert.False(units(0).IsAlive())
        grid(0, 0).RemoveOccupant(units(0))
        Tick()
        Assert.Equal(New Point(0, 0), units(0).GetPosition())

        SpawnWave(New Point(0, 0))
        Assert.True(units(0).IsAlive())
        Assert.False(units(1).IsAlive())
        Assert.Equal(100, units(0).GetHp())
        Assert.Equal(0, units(0).CountStatuses())
        Assert.False(units(0).ShowGauge())
        Assert.Equal(New Object() {0}, grid(0, 0).GetOccupants().ToArray())
    End Sub

    ''' <summary>
    ''' A summoner (産, rank 1: at half HP or less) whose summon turn is due as it is removed at the
    ''' exit summons nothing: its slot, the only one, stays empty.
    ''' </summary>
    <Fact>
    Public Sub SummonerRemovedAtTheExitSummonsNothing()
        templates(0).Initialize("Caller", 100, 0, 0, 1, 4, 0, New Integer() {100, 100, 100}, "産", 0, New Size(32, 32), New Integer() {0, 0, 0, 0, 0, 0}, 5, 7, 30, 1, -1, -1, 1, 1, New Integer() {0})
        Dim lone(0) As Unit2
        lone(0).Kill(0)
        SetField(battle, "_enemies", lone)
        ' A summon queues its effect, so the controller's effect queues are made.
        SkipEffectSheet()
        Dim controller As New BattleState2
        controller.Initialize(2)
        SetField(battle, "_controller", controller)
        MakeMap("25")
        SpawnWave(New Point(0, 0))
        For n As Integer = 1 To 12
            Tick()
        Next
        Assert.False(lone(0).IsAlive())
        Assert.False(grid(1, 0).IsOccupied())
    End Sub

    ''' <summary>
    ''' An enemy slowed at level 1 (status 0, as 鈍化 gives) takes 4.8 ticks a cell for 30 ticks;
    ''' then it has its own pace back, though, like most enemies, it has no summon interval.
    ''' </summary>
    <Fact>
    Public Sub SlowedEnemyGetsItsPaceBackWhenTheSlowEnds()
        MakeMap("2222222225")
        SpawnWave(New Point(0, 0))
        Assert.True(units(0).ApplySlow(1))
        Assert.Equal(5, units(0).GetMaxGaugeRounded())
        For n As Integer = 1 To 31
            Tick()
        Next
        Assert.Equal(0, units(0).CountStatuses())
        Assert.Equal(4, units(0).GetMaxGaugeRounded())
    End Sub

    <Fact>
    Public Sub EnemyStopsCentredWhereTheRoadEnds()
        MakeMap("220")
        SpawnWave(New Point(0, 0))
        For n As Integer = 1 To 20
            Tick()
        Next
        Assert.True(units(0).IsAlive())
        Assert.Equal(New Point(1, 0), units(0).GetPosition())
        Assert.Equal(New Point(48, 16), units(0).GetAimPoint())
    End Sub

End Class
