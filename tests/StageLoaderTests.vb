Imports System.Reflection
Imports System.Threading

''' <summary>
''' StartBattle on the shipped stage 1 (data/Stage001.sgf, commanders and unit pool beside it),
''' played through the form's own handlers: 準備ＯＫ？ ends the opening fade, a panel click, a row
''' and 召喚 put a sword unit on the anchor, and OnGameTick runs the battle (StartBattle and the
''' handlers are Private, so they are reached by reflection) until SaveRecord shows the result.
''' </summary>
Public Class StageLoaderTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private ReadOnly savedSession As GameSettings2 = GlobalData.ActiveSession
    Private ReadOnly savedTracks() As Integer = AudioPlayer.BgmTracks
    Private ReadOnly form As BattleForm

    Public Sub New()
        With GlobalData.ActiveSession
            .TeamComrades = New Integer() {0, 1, 2}
            .UnitFidelity = New Integer()() {New Integer(24) {}, New Integer(24) {}, New Integer(24) {}}
            .UsedUnitNumbers = New Integer() {}
            .UnlockedStages = New ArrayList
            .ExtraStrings = New String() {"002"}
            .TimeLimit = 30
            .SeVolume = 0
        End With
        AudioPlayer.BgmTracks = New Integer() {0, 1, 2, 3}
        form = New BattleForm(Nothing, 0, 1)
        Invoke("StartBattle")
        SetField("_coins", 40)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        GlobalData.ActiveSession = savedSession
        AudioPlayer.BgmTracks = savedTracks
    End Sub

    Private Sub Invoke(ByVal method As String, ByVal ParamArray args() As Object)
        GetType(BattleForm).GetMethod(method, Hidden).Invoke(form, args)
    End Sub

    Private Function Field(Of T)(ByVal name As String) As T
        Return CType(GetType(BattleForm).GetField(name, Hidden).GetValue(form), T)
    End Function

    Private Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(BattleForm).GetField(name, Hidden).SetValue(form, value)
    End Sub

    Private Sub Click(ByVal x As Integer, ByVal y As Integer)
        Invoke("OnBoardMouseUp", form.PB_Canvas, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>Runs OnGameTick, as SpsTimer does, until done or a minute has passed.</summary>
    Private Sub TickUntil(ByVal done As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until done() OrElse watch.Elapsed.TotalSeconds > 60
            Invoke("OnGameTick", form.SpsTimer, EventArgs.Empty)
            Thread.Sleep(2)
        Loop
    End Sub

    ''' <summary>準備ＯＫ？ (widget 27, game window at (12, 12)) twice: to the hold level, then on.</summary>
    Private Sub StartPlaying()
        Click(300, 300)
        Click(300, 300)
        TickUntil(Function() Field(Of Boolean)("_isDirty"))
    End Sub

    Private ReadOnly Property Controller As BattleState2
        Get
            Return Field(Of BattleState2)("_controller")
        End Get
    End Property

    <Fact>
    Public Sub SwordUnitOnTheAnchorWinsTheStage()
        ' The stage as loaded: the map and its anchor, the two waves, the squads' commanders.
        Assert.Equal(New Point(9, 5), Controller.GetAnchor())
        Assert.Equal(2, Field(Of String())("_pendingLines").Length)
        Assert.Equal(10, Controller.GetGauge())
        Assert.Equal(100, Controller.GetHp())
        Assert.Equal(1, Field(Of BattleState())("_activeTemplates")(1).GetLevel() - 5)

        StartPlaying()
        ' Panel 1's first button, pool row 0 (剣士, cost 50) and 召喚.
        Click(620, 115)
        Click(631, 485)
        Click(684, 579)
        Assert.True(Field(Of Unit())("_activeUnits2")(0).IsDeployed())
        Assert.Equal(50, Controller.GetHp())

        TickUntil(Function() Field(Of Boolean)("_isAnimating"))

        Assert.True(Field(Of Boolean)("_isDebugMode"), "STAGE CLEAR")
        Assert.Equal(-1, Field(Of Integer)("_gridWidth"))
        Assert.Equal(10, Controller.GetGauge())
        Assert.True(Controller.GetAp() > 0)
        Assert.Contains("002", GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub

    ''' <summary>
    ''' A move: the summoned unit stays selected, and a click on the open cell (11, 4) sends it
    ''' there; it walks over and stands on that cell, which it now holds instead of the anchor.
    ''' </summary>
    <Fact>
    Public Sub CellClickSendsTheSelectedUnitThere()
        StartPlaying()
        Click(620, 115)
        Click(631, 485)
        Click(684, 579)

        Click(12 + 11 * 32 + 16, 12 + 4 * 32 + 16)
        Dim sword As Func(Of Unit) = Function() Field(Of Unit())("_activeUnits2")(0)
        Assert.True(sword().IsFinished(), "walking")
        TickUntil(Function() Not sword().IsFinished())

        Assert.Equal(New Point(11, 4), New Point(sword().GetPosX(), sword().GetPosY()))
        Assert.True(Field(Of Tile2(,))("_cellGrid")(11, 4).IsLocked())
        Assert.False(Field(Of Tile2(,))("_cellGrid")(9, 5).IsLocked())
    End Sub

    <Fact>
    Public Sub OpenRoadLosesTheStageAndRetryStartsAfresh()
        StartPlaying()
        TickUntil(Function() Field(Of Boolean)("_isAnimating"))

        Assert.False(Field(Of Boolean)("_isDebugMode"), "STAGE FAILED")
        Assert.Equal(0, Controller.GetGauge())
        Assert.Empty(GlobalData.ActiveSession.UnlockedStages)

        ' はい again: the same stage from the top, its enemies gone and the fade back at black.
        Invoke("StartBattle")
        Assert.Equal(10, Controller.GetGauge())
        Assert.Equal(0, Field(Of Integer)("_gridWidth"))
        Assert.Equal(255, Field(Of Integer)("_fadeLevel"))
        Assert.False(Field(Of Boolean)("_isAnimating"))
        Assert.DoesNotContain(Field(Of Unit2())("_activeUnits"), Function(u) u.IsAlive())
    End Sub

End Class
