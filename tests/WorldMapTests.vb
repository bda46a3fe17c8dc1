Imports System.IO
Imports System.Reflection

''' <summary>
''' WorldMapForm.LoadStageEntries over encrypted Setting.sgf and Ranking.sgf files (under Xvfb).
''' </summary>
Public Class WorldMapTests
    Implements IDisposable

    Private ReadOnly savedSession As GameSettings2 = GlobalData.ActiveSession
    Private ReadOnly savedDataFolder As String = GameSettings.DataFolder
    Private ReadOnly savedSettingFile As String = GameSettings.SettingFilePath
    Private ReadOnly savedRankingFile As String = GameSettings.RankingFilePath
    Private ReadOnly savedWorldMap As String = GameSettings.WorldMapPath
    Private ReadOnly savedTracks() As Integer = AudioPlayer.BgmTracks

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalData.ActiveSession = savedSession
        GameSettings.DataFolder = savedDataFolder
        GameSettings.SettingFilePath = savedSettingFile
        GameSettings.RankingFilePath = savedRankingFile
        GameSettings.WorldMapPath = savedWorldMap
        AudioPlayer.BgmTracks = savedTracks
    End Sub

    ''' <summary>
    ''' Writes section/key/value triples encrypted through RecordCache. With copy, the file is copied to
    ''' a fresh folder so it is read from disk; the stage file stays in RecordCache's memory instead,
    ''' since a file read of it would be checked against FileList.sgfx.
    ''' </summary>
    Private Shared Function WriteSgf(ByVal name As String, ByVal copy As Boolean, ByVal ParamArray sectionKeyValues() As String) As String
        Dim file As String = Path.Combine(NewFolder(), name)
        For i As Integer = 0 To sectionKeyValues.Length - 1 Step 3
            RecordCache.SetValue(sectionKeyValues(i), sectionKeyValues(i + 1), sectionKeyValues(i + 2), file, False)
        Next
        RecordCache.SaveEncryptedIni(file)
        If Not copy Then Return file
        Dim fresh As String = Path.Combine(NewFolder(), name)
        IO.File.Copy(file, fresh)
        Return fresh
    End Function

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "worldmap-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        GameSettings.DataFolder = folder
        Return folder
    End Function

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
            GetType(WorldMapForm).GetField("stages", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(map, New StageRecord(3) {})
            map.LoadStageEntries()

            Dim stages() As StageRecord = DirectCast(GetType(WorldMapForm).GetField("stages", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(map), StageRecord())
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
