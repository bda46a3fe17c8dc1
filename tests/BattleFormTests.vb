''' <summary>
''' BattleForm's own canvas and key handlers, called as the canvas raises them (OnFormShown joins
''' them; they are Private, so they are reached by reflection). The form is built over empty stage,
''' commander and unit files, which is all its constructor checks. A loaded stage awaits
''' StartBattle, so the summon test sets by hand only what the panel click reads; placing the
''' unit (召喚) and moving it are left to the loader's tests.
''' </summary>
Public Class BattleFormTests
    Inherits GameStateTest

    Private ReadOnly form As BattleForm

    Public Sub New()
        UseEmptyBattleFiles()
        form = New BattleForm(Nothing, 1, 1)
    End Sub

    Public Overrides Sub Dispose()
        form.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>A pool unit whose summon cost (GetNextLevelCost) is cost.</summary>
    Private Shared Function PoolUnit(ByVal index As Integer, ByVal cost As Integer) As Unit
        Dim u As Unit = Nothing
        u.Initialize(0, index, "U" & index, New Integer() {100}, New Integer() {10}, New Integer() {100, 0, 0}, New String() {"1"}, New Integer(0, 0) {}, 1, "", New Integer() {cost}, New Integer() {-1}, 1, 0, "剣１")
        Return u
    End Function

    <Fact>
    Public Sub SpaceSwitchesToTheNextPositiveSpeed()
        GlobalData.ActiveSession.GameSpeeds = New Integer() {1, 2, 0, 4, 0, 0}
        Dim speeds As New List(Of Integer)
        For i As Integer = 1 To 3
            Raise(form, "OnCanvasKeyUp", New KeyEventArgs(Keys.Space))
            speeds.Add(Field(Of Integer)(form, "_gameSpeed"))
        Next
        ' Zero entries are skipped, and past the end the list wraps to entry 0.
        Assert.Equal(New Integer() {2, 4, 1}, speeds.ToArray())
    End Sub

    <Fact>
    Public Sub MouseMoveHoversInRegionCoordinatesExceptDuringFades()
        ' Over the game window (12, 12) the cell under the mouse is the map preview's hover cell.
        Raise(form, "OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 12 + 3 * 32 + 20, 12 + 5 * 32 + 2, 0))
        Assert.True(ControllerOf(form).IsMouseOverMap())
        Assert.Equal(New Point(3, 5), ControllerOf(form).GetHoverCell())

        ' Panel 2 starts at (594, 148); off the map there is no preview.
        Raise(form, "OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 624, 238, 0))
        Assert.Equal(6, ControllerOf(form).GetTargetValue())
        Assert.Equal(New Point(30, 90), ControllerOf(form).GetTargetPosition())
        Assert.False(ControllerOf(form).IsMouseOverMap())

        SetField(form, "_isFadingFromBlack", True)
        Raise(form, "OnCanvasMouseMove", New MouseEventArgs(MouseButtons.None, 0, 100, 100, 0))
        Assert.Equal(New Point(30, 90), ControllerOf(form).GetTargetPosition())
    End Sub

    ''' <summary>
    ''' The first step of a summon: a click on an empty unit button of panel 2 selects that unit
    ''' and lists the pool units with a cost above zero that the stage allows (controller AllowedUnits).
    ''' </summary>
    <Fact>
    Public Sub PanelClickOnEmptyUnitListsSummonableUnits()
        SkipEffectSheet()
        Dim controller As BattleState2 = ControllerOf(form)
        controller.Initialize(2)
        controller.AllowedUnits.Add(0)
        controller.AllowedUnits.Add(2)
        SetField(form, "_controller", controller)
        SetField(form, "_cellGrid", New Tile2(17, 17) {})
        SetField(form, "_squadUnits", New Unit(14) {})
        SetField(form, "_unitPool", New Unit() {PoolUnit(10, 5), PoolUnit(11, 5), PoolUnit(12, 0)})

        ' Button 1 of panel 2: (594 + 47 + 16, 148 + 79 + 24).
        Click(form, 657, 251)

        controller = ControllerOf(form)
        Assert.Equal(2, controller.GetPhase())
        Assert.Equal(6, controller.GetSelectedIndex())
        Assert.Equal(New Integer() {10}, controller.GetRowsB())
    End Sub

End Class
