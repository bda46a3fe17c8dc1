Imports System.IO
Imports System.Linq

''' <summary>
''' The world map (WorldMapForm): LoadStageEntries over encrypted Setting.sgf and Ranking.sgf files,
''' and the shipped area-0 map shown from a shown title, its canvas clicked and its steps run
''' through its MouseUp and SpsTimer handlers (Private, reached by reflection; under Xvfb).
''' </summary>
Public Class WorldMapTests
    Inherits GameStateTest

    Private title As MenuForm
    Private map As WorldMapForm

    Public Overrides Sub Dispose()
        For Each f As Form In Application.OpenForms.OfType(Of BattleForm)().ToArray()
            f.Dispose()
        Next
        If map IsNot Nothing Then map.Dispose()
        If title IsNot Nothing Then title.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' The map opened as the title's 開始 opens it, over a new Setting.sgf (stage 1 open, squads
    ''' 0,1,2), once its opening fade is over.
    ''' </summary>
    Private Sub OpenMap(ByVal setting As String)
        GameSettings.SettingFilePath = setting
        ' NewFolder made a temp folder the data folder; the battle reads its stage from the shipped one.
        GameSettings.DataFolder = Path.GetDirectoryName(GameSettings.FileListPath)
        title = New MenuForm
        title.Show()
        map = New WorldMapForm(title, 0)
        map.Show()
        SetField(map, "fadingFromBlack", False)
    End Sub

    ''' <summary>A left click on the canvas at (x, y) of the map, which sits at (16, 12).</summary>
    Private Sub ClickMap(ByVal x As Integer, ByVal y As Integer)
        Invoke(map, "Canvas_MouseUp", map.PB_Canvas, New MouseEventArgs(MouseButtons.Left, 1, 16 + x, 12 + y, 0))
    End Sub

    ''' <summary>Runs the map's SpsTimer steps until done or ten seconds have passed.</summary>
    Private Sub StepUntil(ByVal done As Func(Of Boolean))
        RunTimer(map, "SpsTimer_Tick", map.SpsTimer, done, 10)
    End Sub

    <Fact>
    Public Sub ClearsFromRankingOrSettingOpenTheirStagesOnly()
        ' Stage 2 was cleared on an earlier run; 101 and 103 belong to area 1.
        GameSettings.SettingFilePath = WriteSgf("Setting.sgf", True,
            "CommonSetting", "UnLockStages", "101",
            "CommonSetting", "ClearStages", "002,103")
        ' A ☆ entry clears stage 1, even with the score a ranking reset leaves; stage 3 has no ☆.
        GameSettings.RankingFilePath = WriteSgf("Ranking.sgf", True,
            "0", "01", "0000000000/20240101000000/☆",
            "0", "02", "0000000500/20240101000000/　",
            "0", "03", "0000000900/20240101000000/　,0000000400/20240101000000/　")
        Dim stageFile As String = WriteSgf("WorldMap.sgf", False,
            "01", "Title", "はじまり", "01", "StageUnLock", "002,003",
            "02", "Title", "つぎ", "02", "StageUnLock", "004",
            "03", "Title", "そのつぎ", "03", "StageUnLock", "005",
            "CommonSetting", "BGM_00", "1")
        GameSettings.WorldMapPath = Path.Combine(Path.GetDirectoryName(stageFile), "WorldMap")

        Using frm As New Form
            GlobalData.ActiveSession.LoadSettings(frm)
        End Using
        Using map As New WorldMapForm(Nothing, 0)
            ' InitializeWorldMap sizes stages from the highest stage number on the map
            SetField(map, "stages", New StageRecord(3) {})
            map.LoadStageEntries()

            Dim stages() As StageRecord = Field(Of StageRecord())(map, "stages")
            ' only entries with a score make a ranking line
            Assert.Equal(2, stages(3).RankingLines.Length)
            Assert.Empty(stages(1).RankingLines)
        End Using

        GlobalData.ActiveSession.ClearedStages.Sort()
        Assert.Equal(New Object() {"001", "002", "103"}, GlobalData.ActiveSession.ClearedStages.ToArray())
        GlobalData.ActiveSession.UnlockedStages.Sort()
        Assert.Equal(New Object() {"001", "002", "003", "004", "101"}, GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub

    ''' <summary>Stage 1's cell (4, 12), then はい: once the map has faded out, stage 1's battle is shown instead.</summary>
    <Fact>
    Public Sub YesOnAnOpenStageOpensItsBattle()
        OpenMap(Path.Combine(NewFolder(), "Setting.sgf"))
        ClickMap(4 * 32 + 16, 12 * 32 + 16)
        ClickMap(536, 282)
        StepUntil(Function() Application.OpenForms.OfType(Of BattleForm)().Any())

        Dim battle As BattleForm = Application.OpenForms.OfType(Of BattleForm)().Single()
        Assert.True(battle.Visible)
        Assert.False(map.Visible)
        Assert.Equal(1, Field(Of Integer)(battle, "_stageNo"))
    End Sub

    ''' <summary>
    ''' はい on stage 1 with its stage file missing: only the missing-file message comes, the battle
    ''' form closes once shown, and the map is back.
    ''' </summary>
    <Fact>
    Public Sub YesWithTheStageFileMissingReportsItAndStaysOnTheMap()
        OpenMap(Path.Combine(NewFolder(), "Setting.sgf"))
        NewFolder()
        Dim boxes As New List(Of String)
        Using OkMessageBoxes(boxes)
            ClickMap(4 * 32 + 16, 12 * 32 + 16)
            ClickMap(536, 282)
            StepUntil(Function() boxes.Count > 0)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do While Application.OpenForms.OfType(Of BattleForm)().Any() AndAlso watch.Elapsed.TotalSeconds < 10
                Application.DoEvents()
            Loop
        End Using
        Assert.Equal(New String() {"エラー：ファイルが存在しません"}, boxes.ToArray())
        Assert.Empty(Application.OpenForms.OfType(Of BattleForm)())
        Assert.True(map.Visible)
    End Sub

    ''' <summary>タイトル画面: once the map has faded out it closes, and the title is back with its music list.</summary>
    <Fact>
    Public Sub TitleButtonGoesBackToTheTitle()
        OpenMap(Path.Combine(NewFolder(), "Setting.sgf"))
        Assert.False(title.Visible)
        ClickMap(636, 517)
        StepUntil(Function() map.IsDisposed)
        Assert.True(title.Visible)
        Assert.Equal(New Integer() {0}, AudioPlayer.BgmTracks)
    End Sub

    ''' <summary>
    ''' ◎, squad A, then commander 2, who led squad C: the two squads swap. The window's close
    ''' (WM_SYSCOMMAND SC_CLOSE, as the title bar sends it) saves the session and ends the program
    ''' with Environment.Exit, so this part runs in a child test runner given this test and the
    ''' Setting.sgf to write (MAP_CLOSE_SETTING); the runner must end with code 0 and the file hold
    ''' the swap.
    ''' </summary>
    <Fact>
    Public Sub CommanderSwapIsSavedWhenTheWindowIsClosed()
        Dim setting As String = Environment.GetEnvironmentVariable("MAP_CLOSE_SETTING")
        If setting Is Nothing Then
            setting = Path.Combine(NewFolder(), "Setting.sgf")
            Dim runner As New ProcessStartInfo("mono", "xunit.console.exe Battle.Tests.dll -noshadow -method " & GetType(WorldMapTests).FullName & ".CommanderSwapIsSavedWhenTheWindowIsClosed")
            runner.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            runner.UseShellExecute = False
            runner.RedirectStandardOutput = True
            runner.RedirectStandardError = True
            runner.EnvironmentVariables("MAP_CLOSE_SETTING") = setting
            Using child As Process = Process.Start(runner)
                If Not child.WaitForExit(60000) Then child.Kill()
                Assert.True(child.ExitCode = 0, child.StandardOutput.ReadToEnd() & child.StandardError.ReadToEnd())
            End Using
            Assert.Equal("2,1,0", RecordCache.GetValue("CommonSetting", "TeamComList", "", setting))
            Return
        End If

        OpenMap(setting)
        ClickMap(19 * 32 + 16, 4 * 32 + 16)
        ClickMap(128, 145)
        ClickMap(484, 342)
        Assert.Equal(New Integer() {2, 1, 0}, GlobalData.ActiveSession.TeamComrades)
        Dim close As Message = Message.Create(map.Handle, &H112, New IntPtr(&HF060), IntPtr.Zero)
        map.GetType().GetMethod("WndProc", Hidden).Invoke(map, New Object() {close})
        Assert.True(False, "the program did not end")
    End Sub
End Class
