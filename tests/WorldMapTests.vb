Imports System.IO

''' <summary>
''' WorldMapForm.LoadStageEntries over encrypted Setting.sgf and Ranking.sgf files (under Xvfb).
''' </summary>
Public Class WorldMapTests
    Inherits GameStateTest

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
            ' init_World_Map sizes stages from the highest stage number on the map
            SetField(map, "stages", New StageRecord(3) {})
            map.LoadStageEntries()

            Dim stages() As StageRecord = Field(Of StageRecord())(map, "stages")
            ' only entries with a score make a ranking line
            Assert.Equal(2, stages(3).Values.Length)
            Assert.Empty(stages(1).Values)
        End Using

        GlobalData.ActiveSession.ClearedStages.Sort()
        Assert.Equal(New Object() {"001", "002", "103"}, GlobalData.ActiveSession.ClearedStages.ToArray())
        GlobalData.ActiveSession.UnlockedStages.Sort()
        Assert.Equal(New Object() {"001", "002", "003", "004", "101"}, GlobalData.ActiveSession.UnlockedStages.ToArray())
    End Sub
End Class
