''' <summary>
''' StartBattle on the shipped stage 1 (data/Stage001.sgf, commanders and unit pool beside it),
''' played through the form's own handlers: 準備ＯＫ？ ends the opening fade, a panel click, a row
''' and 召喚 put a sword unit on the anchor, and OnGameTick runs the battle (StartBattle and the
''' handlers are Private, so they are reached by reflection) until FinishBattle shows the result.
''' </summary>
Public Class StageLoaderTests
    Inherits GameStateTest

    Private ReadOnly form As BattleForm

    Public Sub New()
        ClearUnitUse()
        With GlobalData.ActiveSession
            .TeamComrades = New Integer() {0, 1, 2}
            .UnlockedStages = New ArrayList
            .PendingUnlocks = New String() {"002"}
            .FrameRate = 30
            .SeVolume = 0
        End With
        AudioPlayer.BgmTracks = New Integer() {0, 1, 2, 3}
        form = New BattleForm(Nothing, 0, 1)
        Invoke(form, "StartBattle")
        SetField(form, "_gameSpeed", 40)
    End Sub

    Public Overrides Sub Dispose()
        form.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>Runs OnGameTick, as SpsTimer does, until done or a minute has passed.</summary>
    Private Sub TickUntil(ByVal done As Func(Of Boolean))
        RunTimer(form, "OnGameTick", form.SpsTimer, done, 60)
    End Sub

    ''' <summary>準備ＯＫ？ (widget 27, game window at (12, 12)) twice: to the hold level, then on.</summary>
    Private Sub StartPlaying()
        Click(form, 300, 300)
        Click(form, 300, 300)
        TickUntil(Function() Field(Of Boolean)(form, "_isBattleRunning"))
    End Sub

    ''' <summary>Panel 1's first button, pool row 0 (剣士, cost 50) and 召喚.</summary>
    Private Sub SummonSword()
        Click(form, 620, 115)
        Click(form, 631, 485)
        Click(form, 684, 579)
    End Sub

    <Fact>
    Public Sub SwordUnitOnTheAnchorWinsTheStage()
        ' The stage as loaded: the map and its anchor, the two waves, the squads' commanders.
        Assert.Equal(New Point(9, 5), ControllerOf(form).GetAnchor())
        Assert.Equal(2, Field(Of String())(form, "_waveLines").Length)
        Assert.Equal(10, ControllerOf(form).GetGauge())
        Assert.Equal(100, ControllerOf(form).GetHp())
        Assert.Equal(1, Field(Of BattleState())(form, "_commanders")(1).GetSquadSlot() - 5)

        StartPlaying()
        SummonSword()
        Assert.True(Field(Of Unit())(form, "_squadUnits")(0).IsDeployed())
        Assert.Equal(50, ControllerOf(form).GetHp())

        TickUntil(Function() Field(Of Boolean)(form, "_isResultScreen"))

        Assert.True(Field(Of Boolean)(form, "_isStageCleared"), "STAGE CLEAR")
        Assert.Equal(-1, Field(Of Integer)(form, "_waveIndex"))
        Assert.Equal(10, ControllerOf(form).GetGauge())
        Assert.True(ControllerOf(form).GetAp() > 0)
        Assert.Contains("002", GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub

    ''' <summary>
    ''' A move: the summoned unit stays selected, and a click on the open cell (11, 4) sends it
    ''' there; it walks over and stands on that cell, which it now holds instead of the anchor.
    ''' </summary>
    <Fact>
    Public Sub CellClickSendsTheSelectedUnitThere()
        StartPlaying()
        SummonSword()

        Click(form, 12 + 11 * 32 + 16, 12 + 4 * 32 + 16)
        Dim sword As Func(Of Unit) = Function() Field(Of Unit())(form, "_squadUnits")(0)
        Assert.True(sword().IsMoving(), "walking")
        TickUntil(Function() Not sword().IsMoving())

        Assert.Equal(New Point(11, 4), New Point(sword().GetPosX(), sword().GetPosY()))
        Assert.True(Field(Of Tile2(,))(form, "_cellGrid")(11, 4).IsLocked())
        Assert.False(Field(Of Tile2(,))(form, "_cellGrid")(9, 5).IsLocked())
    End Sub

    ''' <summary>
    ''' Class-up as the unit panel offers it: 見習い (pool row 3) bought up to level 20 with LvUP
    ''' (the stage's points raised to pay for it), then CLASS UP, the list's one entry and 決定
    ''' make it the 騎士 that only class-up reaches: level 1 again, its HP added to the unit's and
    ''' its 6 ticks taken off the interval of 30.
    ''' </summary>
    <Fact>
    Public Sub ClassUpListTurnsTheTraineeIntoAKnight()
        StartPlaying()
        Dim controller As BattleState2 = ControllerOf(form)
        controller.SetMaxHp(1000)
        SetField(form, "_controller", controller)
        Click(form, 620, 115)
        Click(form, 631, 543)
        Click(form, 684, 579)
        For i As Integer = 1 To 19
            Click(form, 728, 580)
        Next
        Click(form, 765, 469)
        Click(form, 631, 485)
        Click(form, 684, 579)

        Dim knight As Unit = Field(Of Unit())(form, "_squadUnits")(0)
        Assert.Equal("騎士", knight.GetName())
        Assert.Equal("1", knight.GetLevelText())
        Assert.Equal(50 + 19 * 5 + 60, knight.GetMaxHealth())
        Assert.Equal(24, knight.GetBaseInterval())
    End Sub

    ''' <summary>
    ''' Escape in a running battle opens the pause screen: the enemies stand still through the
    ''' ticks until ポーズ解除 (widget 24) lets them walk on.
    ''' </summary>
    <Fact>
    Public Sub EscapePausesTheBattleUntilPauseRelease()
        Dim walk As Func(Of String) = Function() String.Join(";", Array.ConvertAll(Field(Of Unit2())(form, "_enemies"), Function(u) u.GetPosition().ToString()))
        StartPlaying()
        Dim start As String = walk()
        TickUntil(Function() walk() <> start)

        Raise(form, "OnCanvasKeyUp", New KeyEventArgs(Keys.Escape))
        Dim paused As String = walk()
        Dim pause As Stopwatch = Stopwatch.StartNew()
        TickUntil(Function() pause.ElapsedMilliseconds > 200)
        Assert.Equal(paused, walk())

        Click(form, 209, 183)
        TickUntil(Function() walk() <> paused)
        Assert.NotEqual(paused, walk())
    End Sub

    <Fact>
    Public Sub OpenRoadLosesTheStageAndRetryStartsAfresh()
        StartPlaying()
        TickUntil(Function() Field(Of Boolean)(form, "_isResultScreen"))

        Assert.False(Field(Of Boolean)(form, "_isStageCleared"), "STAGE FAILED")
        Assert.Equal(0, ControllerOf(form).GetGauge())
        Assert.Empty(GlobalData.ActiveSession.UnlockedStages)

        ' はい again: the same stage from the top, its enemies gone and the fade back at black.
        Invoke(form, "StartBattle")
        Assert.Equal(10, ControllerOf(form).GetGauge())
        Assert.Equal(0, Field(Of Integer)(form, "_waveIndex"))
        Assert.Equal(255, Field(Of Integer)(form, "_fadeLevel"))
        Assert.False(Field(Of Boolean)(form, "_isResultScreen"))
        Assert.DoesNotContain(Field(Of Unit2())(form, "_enemies"), Function(u) u.IsAlive())
    End Sub

End Class
