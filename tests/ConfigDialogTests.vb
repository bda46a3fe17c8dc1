Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The config dialog opened modally as MenuForm opens it, the player's actions run once it is shown
''' (under Xvfb). Mono's MessageBox is a Form listed in Application.OpenForms, so a timer answers each
''' box in turn.
''' </summary>
Public Class ConfigDialogTests
    Implements IDisposable

    Private ReadOnly savedSession As GameSettings2 = GlobalData.ActiveSession
    Private ReadOnly savedDataFolder As String = GameSettings.DataFolder
    Private ReadOnly savedRankingFile As String = GameSettings.RankingFilePath
    Private ReadOnly savedTracks() As Integer = AudioPlayer.BgmTracks

    Public Sub New()
        Dim s As GameSettings2
        s.TimeLimit = 20
        s.SpawnRates = New Integer() {1, 2, 4, 8, 16, 0}
        s.BgmVolume = 40
        s.SeVolume = 60
        s.EnableExtra = False
        s.EnableBonus = True
        s.UseSavedPosition = True
        s.EnableRanking = False
        s.RankingName = "もとの名前"
        s.RankingKeyCode = "1234"
        GlobalData.ActiveSession = s
        ' the title's music, as MenuForm.InitializeMenu leaves it before the dialog can open
        AudioPlayer.BgmTracks = New Integer() {0}
        AudioPlayer.PlayBgm(0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalData.ActiveSession = savedSession
        GameSettings.DataFolder = savedDataFolder
        GameSettings.RankingFilePath = savedRankingFile
        AudioPlayer.BgmTracks = savedTracks
    End Sub

    Private Shared Function RunDialog(ByVal player As Action(Of ConfigDialog), ByVal ParamArray answers() As DialogResult) As DialogResult
        Dim pending As New Queue(Of DialogResult)(answers)
        Dim failure As Exception = Nothing
        Dim result As DialogResult
        Using dlg As New ConfigDialog, boxWatcher As New Timer
            boxWatcher.Interval = 50
            AddHandler boxWatcher.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms
                        If f.GetType().Name = "MessageBoxForm" Then
                            f.DialogResult = If(pending.Count > 0, pending.Dequeue(), DialogResult.Cancel)
                            Exit For
                        End If
                    Next
                End Sub
            AddHandler dlg.Shown,
                Sub()
                    boxWatcher.Start()
                    Try
                        player(dlg)
                    Catch ex As Exception
                        failure = ex
                        dlg.Close()
                    End Try
                End Sub
            result = dlg.ShowDialog()
        End Using
        If failure IsNot Nothing Then Throw New Exception("while the dialog was open", failure)
        Assert.Empty(pending)
        Return result
    End Function

    ''' <summary>Ranking.sgf written encrypted, then copied to a fresh folder so it is read from the file.</summary>
    Private Shared Function WriteRankingFile(ByVal ParamArray sectionKeyValues() As String) As String
        Dim source As String = Path.Combine(NewFolder(), "Ranking.sgf")
        For i As Integer = 0 To sectionKeyValues.Length - 1 Step 3
            RecordCache.SetValue(sectionKeyValues(i), sectionKeyValues(i + 1), sectionKeyValues(i + 2), source, False)
        Next
        RecordCache.SaveEncryptedIni(source)
        GameSettings.RankingFilePath = Path.Combine(NewFolder(), "Ranking.sgf")
        File.Copy(source, GameSettings.RankingFilePath)
        Return GameSettings.RankingFilePath
    End Function

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "config-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        GameSettings.DataFolder = folder
        Return folder
    End Function

    <Fact>
    Public Sub OkStoresEveryControlAfterTheBoxRules()
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                Assert.Equal("もとの名前", dlg.RankingNameTextBox.Text)
                Assert.Equal(20, dlg.FpsTrackBar.Value)
                dlg.RankingNameTextBox.Text = "とても長いプレイヤー名です"
                dlg.RankingKeyCodeTextBox.Text = "7"
                dlg.XSpeed1TextBox.Text = "1234"
                dlg.XSpeed2TextBox.Text = "abc"
                dlg.XSpeed3TextBox.Text = "3"
                dlg.XSpeed4TextBox.Text = "-5"
                dlg.XSpeed5TextBox.Text = "12"
                dlg.FpsTrackBar.Value = 15
                dlg.BgmVolumeTrackBar.Value = 70
                dlg.SeVolumeTrackBar.Value = 20
                dlg.NetConnectCheckBox.Checked = True
                dlg.ShowFpsCheckBox.Checked = False
                dlg.FullWindowCheckBox.Checked = False
                dlg.ShowEventCheckBox.Checked = True
                dlg.OkButton.PerformClick()
            End Sub)

        Assert.Equal(DialogResult.OK, result)
        With GlobalData.ActiveSession
            Assert.Equal("とても長いプレイヤー", .RankingName)
            Assert.Equal("0007", .RankingKeyCode)
            Assert.Equal(New Integer() {1, 999, 0, 3, 0, 12}, .SpawnRates)
            Assert.Equal(15, .TimeLimit)
            Assert.Equal(70, .BgmVolume)
            Assert.Equal(20, .SeVolume)
            Assert.True(.EnableExtra)
            Assert.False(.EnableBonus)
            Assert.False(.UseSavedPosition)
            Assert.True(.EnableRanking)
        End With
    End Sub

    <Fact>
    Public Sub CancelKeepsNothingAndUndoesTheBgmPreview()
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                dlg.XSpeed1TextBox.Text = "99"
                dlg.ShowFpsCheckBox.Checked = False
                dlg.BgmVolumeTrackBar.Value = 90
                ' the Scroll event a drag of the slider raises
                GetType(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg.BgmVolumeTrackBar, New Object() {EventArgs.Empty})
                Assert.Equal("90", dlg.BgmValueLabel.Text)
                Assert.Equal(90, GlobalData.ActiveSession.BgmVolume)
                dlg.CancelDialogButton.PerformClick()
            End Sub)

        Assert.Equal(DialogResult.Cancel, result)
        Assert.Equal(40, GlobalData.ActiveSession.BgmVolume)
        Assert.Equal(2, GlobalData.ActiveSession.SpawnRates(1))
        Assert.True(GlobalData.ActiveSession.EnableBonus)
    End Sub

    <Fact>
    Public Sub InitResetsSettingsAndZeroesRankingScoresKeepingTheClearMark()
        Dim ranking As String = WriteRankingFile(
            "0", "01", "0000001200/20240102030405/☆,0000000300/20240101000000/　",
            "1", "02", "0000000500/20240101000000/　")

        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                dlg.InitButton.PerformClick()
                Assert.Equal(30, dlg.FpsTrackBar.Value)
                dlg.OkButton.PerformClick()
            End Sub, DialogResult.Yes, DialogResult.Yes, DialogResult.Yes)

        Assert.Equal(DialogResult.OK, result)
        With GlobalData.ActiveSession
            Assert.Equal(30, .TimeLimit)
            Assert.Equal(50, .BgmVolume)
            Assert.Equal(50, .SeVolume)
            Assert.Equal(New Integer() {1, 8, 0, 0, 0, 0}, .SpawnRates)
            Assert.True(.EnableExtra)
            Assert.False(.EnableBonus)
            Assert.False(.UseSavedPosition)
            Assert.True(.EnableRanking)
        End With
        Dim lines() As String = Array.ConvertAll(File.ReadAllLines(ranking), AddressOf RecordCache.DecryptText)
        Assert.Contains(lines, Function(l) Regex.IsMatch(l, "^01=0{10}/\d{14}/☆$"))
        Assert.Contains(lines, Function(l) Regex.IsMatch(l, "^02=0{10}/\d{14}/　$"))
    End Sub

    <Fact>
    Public Sub InitDeclinedKeepsSettingsAndRanking()
        Dim ranking As String = WriteRankingFile("0", "01", "0000001200/20240102030405/☆")
        Dim before() As Byte = File.ReadAllBytes(ranking)

        ' No to the settings reset; Yes to the ranking reset, then No to its second confirmation.
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                dlg.InitButton.PerformClick()
                dlg.OkButton.PerformClick()
            End Sub, DialogResult.No, DialogResult.Yes, DialogResult.No)

        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(20, GlobalData.ActiveSession.TimeLimit)
        Assert.Equal(New Integer() {1, 2, 4, 8, 16, 0}, GlobalData.ActiveSession.SpawnRates)
        Assert.Equal("0000001200/20240102030405/☆", RecordCache.GetValue("0", "01", "", ranking))
        Assert.Equal(before, File.ReadAllBytes(ranking))
    End Sub
End Class
