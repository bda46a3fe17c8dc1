Imports System.Linq

''' <summary>
''' The end of a battle: FinishBattle (Private, reached by reflection) on a form built over empty
''' stage, commander and unit files, with the stage's saved ranking (Ranking.sgf, read by the
''' constructor) and the run's controller and squads set by hand.
''' </summary>
Public Class ResultTests
    Inherits GameStateTest

    Private form As BattleForm

    Public Sub New()
        UseEmptyBattleFiles()
        ClearUnitUse()
        With GlobalData.ActiveSession
            .TeamComrades = New Integer() {2, 0, 1}
            .UnlockedStages = New ArrayList From {"101"}
            .PendingUnlocks = New String() {"102"}
            .EnableNetConnect = False
            .SeVolume = 0
        End With
        ' the battle's music, which the result jingle stops
        AudioPlayer.BgmTracks = New Integer() {0, 1, 2, 3}
    End Sub

    Public Overrides Sub Dispose()
        If form IsNot Nothing Then form.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Stage 101 with the saved ranking given (Ranking.sgf, section 1, key 01), then a battle
    ''' ended with the gauge at gauge of gaugeMax, hp gold left, ap points and damage lost, and
    ''' sword units (pool index 4) deployed in the slots given; FinishBattle runs on that.
    ''' </summary>
    Private Sub EndBattle(ByVal ranking As String, ByVal gauge As Integer, ByVal gaugeMax As Integer, ByVal hp As Integer, ByVal ap As Integer, ByVal damage As Boolean, ByVal ParamArray slots() As Integer)
        RecordCache.SetValue("1", "01", ranking, GameSettings.RankingFilePath, False)
        form = New BattleForm(Nothing, 1, 1)

        Dim controller As BattleState2 = ControllerOf(form)
        controller.SetGauge(gaugeMax)
        If damage Then
            ' An enemy through drains points, which count as damage; then the gauge is refilled.
            controller.SetAp(ap)
            controller.AdvanceGauge(1)
            ap = controller.GetAp()
            controller.SetGauge(gaugeMax)
        End If
        ' With no points the enemies through drain nothing.
        controller.SetAp(0)
        controller.AdvanceGauge(gaugeMax - gauge)
        controller.SetAp(ap)
        controller.SetMaxHp(hp)
        SetField(form, "_controller", controller)

        Dim units() As Unit = New Unit(14) {}
        For Each slot As Integer In slots
            units(slot).Initialize(slot, 4, "剣士", New Integer() {100}, New Integer() {10}, New Integer() {100, 0, 0}, New String() {"30"}, New Integer(0, 0) {}, 1, "", New Integer() {50}, New Integer() {-1}, 0, 1, "剣１")
        Next
        SetField(form, "_squadUnits", units)

        Invoke(form, "FinishBattle")
    End Sub

    ''' <summary>
    ''' A win with 30 of 40 gauge left, no damage and one squad used: (320 + 130 gold + 75 % × 500)
    ''' × 1.5 × 1.5. It is the stage's first entry (a rank-up), the unit's use counts, and the
    ''' stages the win opens are open.
    ''' </summary>
    <Fact>
    Public Sub WinScoresTheGaugeWithTheNoDamageAndSquadBonuses()
        EndBattle("", 30, 40, 130, 320, False, 1, 3)

        Dim score As Integer = CInt(Math.Floor(Math.Floor((320 + 130 + 75 * 500) * 1.5) * 1.5))
        Assert.Equal(score, ControllerOf(form).GetAp())
        Assert.True(Field(Of Boolean)(form, "_isStageCleared"), "STAGE CLEAR")
        Assert.True(Field(Of Boolean)(form, "_isRankUp"))

        Dim entries() As String = Field(Of String())(form, "_rankingEntries")
        Assert.Equal(2, entries.Length)
        Assert.Equal("", entries(0))
        Assert.Matches("^" & score.ToString.PadLeft(10, "0"c) & "/\d{14}/☆$", entries(1))
        Assert.StartsWith("　１位　", Field(Of String())(form, "_rankingLines")(0))

        ' Squad 0's commander is TeamComrades(0) = 2; two units of the same kind count twice.
        Assert.Equal(2, GlobalData.ActiveSession.UnitFidelity(2)(4))
        Assert.Equal(New Integer() {4}, GlobalData.ActiveSession.UsedUnitNumbers)
        Assert.Equal(New Object() {"101", "102"}, GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub

    ''' <summary>
    ''' A full gauge gives 100 % × 1000; damage taken drops the ×1.5, and units in all three squads
    ''' give no squad bonus.
    ''' </summary>
    <Fact>
    Public Sub FullGaugeCountsDoubleAndDamageOrThreeSquadsGiveNoBonus()
        EndBattle("", 10, 10, 50, 2000, True, 0, 5, 10)

        Dim controller As BattleState2 = ControllerOf(form)
        Assert.True(controller.GetApLost() > 0)
        Assert.Equal(2000 - controller.GetApLost() + 50 + 100000, controller.GetAp())
    End Sub

    ''' <summary>
    ''' A loss adds no bonus, records its score with a blank mark instead of ☆, opens nothing, and
    ''' the units used lose a use (never below 0).
    ''' </summary>
    <Fact>
    Public Sub LossRecordsABlankEntryAndOpensNothing()
        GlobalData.ActiveSession.UnitFidelity(2)(4) = 1
        EndBattle("", 0, 10, 80, 0, False, 0, 1)

        Assert.False(Field(Of Boolean)(form, "_isStageCleared"), "STAGE FAILED")
        Assert.Equal(0, ControllerOf(form).GetAp())
        Assert.Matches("^0000000000/\d{14}/　$", Field(Of String())(form, "_rankingEntries")(1))
        ' A score of 0 is kept but not listed.
        Assert.Empty(Field(Of String())(form, "_rankingLines"))
        Assert.Equal(0, GlobalData.ActiveSession.UnitFidelity(2)(4))
        Assert.Empty(GlobalData.ActiveSession.UsedUnitNumbers)
        Assert.Equal(New Object() {"101"}, GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub

    ''' <summary>
    ''' The new score is sorted into a full saved list of ten: of equal scores only the newest is
    ''' kept, the list stops at the tenth entry, and a score below the best is no rank-up.
    ''' </summary>
    <Fact>
    Public Sub NewScoreIsSortedIntoTheTopTen()
        Dim saved As New List(Of String)
        For Each points As Integer In New Integer() {9000, 8000, 7000, 6000, 5000, 4000, 3000, 2000, 1000, 500}
            saved.Add(points.ToString.PadLeft(10, "0"c) & "/20200101" & (points \ 100).ToString.PadLeft(6, "0"c) & "/☆")
        Next
        ' 3000 of points, no gold and no gauge left: a loss scoring 3000.
        EndBattle(String.Join(",", saved), 0, 10, 0, 3000, False)

        Assert.False(Field(Of Boolean)(form, "_isRankUp"))
        Dim entries() As String = Field(Of String())(form, "_rankingEntries")
        Assert.Equal("", entries(0))
        Assert.Equal(New String() {"0000009000", "0000008000", "0000007000", "0000006000", "0000005000", "0000004000", "0000003000", "0000002000", "0000001000"},
                     entries.Skip(1).Select(Function(e) e.Substring(0, 10)).ToArray())
        ' The 3000 kept is this run's (blank mark), not the saved ☆ one.
        Assert.EndsWith("/　", entries(7))
        Assert.Equal(9, Field(Of String())(form, "_rankingLines").Length)
        Assert.StartsWith("　７位　", Field(Of String())(form, "_rankingLines")(6))
    End Sub
End Class
