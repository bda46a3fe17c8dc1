Imports System.IO
Imports System.Reflection

''' <summary>
''' BattleForm's own canvas and key handlers, called as the canvas raises them (OnFormShown joins
''' them; they are Private, so they are reached by reflection). The form is built over empty stage,
''' commander and unit files, which is all its constructor checks. A loaded stage awaits
''' StartBattle, so the summon test sets by hand only what the panel click reads; placing the
''' unit (召喚) and moving it are left to the loader's tests.
''' </summary>
Public Class BattleFormTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private ReadOnly savedPaths() As String = {GameSettings.DataFolder, GameSettings.CommanderFilePath, GameSettings.UnitFilePath, GameSettings.RankingFilePath}
    Private ReadOnly savedRates() As Integer = GlobalData.ActiveSession.SpawnRates
    Private ReadOnly form As BattleForm

    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "BattleFormTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        GameSettings.DataFolder = folder
        GameSettings.CommanderFilePath = Path.Combine(folder, "Commander.sgf")
        GameSettings.UnitFilePath = Path.Combine(folder, "Unit.sgf")
        GameSettings.RankingFilePath = Path.Combine(folder, "Ranking.sgf")
        For Each name As String In New String() {"Stage101.sgf", "Commander.sgf", "Unit.sgf"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        form = New BattleForm(Nothing, 1, 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        GameSettings.DataFolder = savedPaths(0)
        GameSettings.CommanderFilePath = savedPaths(1)
        GameSettings.UnitFilePath = savedPaths(2)
        GameSettings.RankingFilePath = savedPaths(3)
        GlobalData.ActiveSession.SpawnRates = savedRates
    End Sub

    Private Sub Raise(ByVal handler As String, ByVal e As EventArgs)
        GetType(BattleForm).GetMethod(handler, Hidden).Invoke(form, New Object() {form.PB_Canvas, e})
    End Sub

    Private Function Field(Of T)(ByVal name As String) As T
        Return CType(GetType(BattleForm).GetField(name, Hidden).GetValue(form), T)
    End Function

    Private Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(BattleForm).GetField(name, Hidden).SetValue(form, value)
    End Sub

    Private Sub Click(ByVal x As Integer, ByVal y As Integer)
        Raise("OnBoardMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>A pool unit whose summon cost (GetAttack) is cost.</summary>
    Private Shared Function PoolUnit(ByVal index As Integer, ByVal cost As Integer) As Unit
        Dim u As Unit
        u.Initialize(0, index, "U" & index, New Integer() {100}, New Integer() {10}, New Integer() {100, 0, 0}, New String() {"1"}, New Integer(0, 0) {}, 1, "", New Integer() {cost}, New Integer() {-1}, 1, 0, "剣１")
        Return u
    End Function

    <Fact>
    Public Sub SpaceSwitchesToTheNextPositiveSpeed()
        GlobalData.ActiveSession.SpawnRates = New Integer() {1, 2, 0, 4, 0, 0}
        Dim speeds As New List(Of Integer)
        For i As Integer = 1 To 3
            Raise("OnCanvasKeyUp", New KeyEventArgs(Keys.Space))
            speeds.Add(Field(Of Integer)("_coins"))
        Next
        ' Zero entries are skipped, and past the end the list wraps to entry 0.
        Assert.Equal(New Integer() {2, 4, 1}, speeds.ToArray())
    End Sub

    ''' <summary>SaveRecord turns the controls off when a battle ends.</summary>
    <Fact>
    Public Sub BattleEndDropsTheSpeedAndIgnoresSpace()
        GlobalData.ActiveSession.SpawnRates = New Integer() {1, 8, 0, 0, 0, 0}
        Raise("OnCanvasKeyUp", New KeyEventArgs(Keys.Space))
        Assert.Equal(8, Field(Of Integer)("_coins"))

        GetType(BattleForm).GetMethod("SetControlsEnabled", Hidden).Invoke(form, New Object() {False})
        Assert.Equal(1, Field(Of Integer)("_coins"))
        Raise("OnCanvasKeyUp", New KeyEventArgs(Keys.Space))
        Assert.Equal(1, Field(Of Integer)("_coins"))
    End Sub

    <Fact>
    Public Sub MouseMoveHoversInRegionCoordinatesExceptDuringFades()
        ' Over the game window (12, 12) the cell under the mouse is the map preview's hover cell.
        Raise("OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 12 + 3 * 32 + 20, 12 + 5 * 32 + 2, 0))
        Assert.True(Field(Of BattleState2)("_controller").IsLocked2())
        Assert.Equal(New Point(3, 5), Field(Of BattleState2)("_controller").GetOrigin())

        ' Panel 2 starts at (594, 148); off the map there is no preview.
        Raise("OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 624, 238, 0))
        Assert.Equal(6, Field(Of BattleState2)("_controller").GetTargetValue())
        Assert.Equal(New Point(30, 90), Field(Of BattleState2)("_controller").GetTargetPosition())
        Assert.False(Field(Of BattleState2)("_controller").IsLocked2())

        SetField("_isFadingOut", True)
        Raise("OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 100, 100, 0))
        Assert.Equal(New Point(30, 90), Field(Of BattleState2)("_controller").GetTargetPosition())
    End Sub

    ''' <summary>
    ''' The first step of a summon: a click on an empty unit button of panel 2 selects that unit
    ''' and lists the pool units with a cost above zero that the stage allows (controller Log).
    ''' </summary>
    <Fact>
    Public Sub PanelClickOnEmptyUnitListsSummonableUnits()
        ' Marks the effect sheet as loaded, so Initialize(2) does not read images/Effect.sgi.
        If GlobalData.AllyRecords Is Nothing Then GlobalData.AllyRecords = New TextEffects.CachedTexture(0) {}
        Dim controller As BattleState2 = Field(Of BattleState2)("_controller")
        controller.Initialize(2)
        controller.Log.Add(0)
        controller.Log.Add(2)
        SetField("_controller", controller)
        SetField("_cellGrid", New Tile2(17, 17) {})
        SetField("_activeUnits2", New Unit(14) {})
        SetField("_unitPool", New Unit() {PoolUnit(10, 5), PoolUnit(11, 5), PoolUnit(12, 0)})

        ' Button 1 of panel 2: (594 + 47 + 16, 148 + 79 + 24).
        Click(657, 251)

        controller = Field(Of BattleState2)("_controller")
        Assert.Equal(2, controller.GetPhase())
        Assert.Equal(6, controller.GetSelectedIndex())
        Assert.Equal(New Integer() {10}, controller.GetRowsB())
    End Sub

End Class
