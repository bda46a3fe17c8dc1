Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The config dialog opened modally as MenuForm opens it, the player's actions run once it is shown
''' (under Xvfb), and its message boxes answered in turn.
''' </summary>
Public Class ConfigDialogTests
    Inherits GameStateTest

    ''' <summary>
    ''' Every test starts from this session: 20 fps, speeds ending in 0, volumes 40 and 60, and each
    ''' flag set opposite to the defaults the init test expects. That way any stored or reset value
    ''' differs from what was there before.
    ''' </summary>
    Public Sub New()
        Dim s As GameSettings2 = Nothing
        s.FrameRate = 20
        s.GameSpeeds = New Integer() {1, 2, 4, 8, 16, 0}
        s.BgmVolume = 40
        s.SeVolume = 60
        s.EnableNetConnect = False
        s.ShowFps = True
        s.UseFullScreen = True
        s.ShowEvents = False
        s.RankingName = "もとの名前"
        s.RankingKeyCode = "1234"
        ' The dialog fills its controls from this session when it is shown and writes back to it,
        ' so the tests read the results from here afterwards.
        GlobalData.ActiveSession = s
        ' the title's music, as MenuForm.InitializeMenu leaves it before the dialog can open
        AudioPlayer.BgmTracks = New Integer() {0}
        AudioPlayer.PlayBgm(0)
    End Sub

    ''' <summary>
    ''' Opens the dialog modally and runs the given actions from its Shown handler, answering each
    ''' message box with the next entry of answers. A failure inside the handler is kept and the
    ''' dialog is closed so ShowDialog returns; the exception is then rethrown with the original as
    ''' its inner exception. Answers left over fail the test, so each expected box must really
    ''' appear.
    ''' </summary>
    Private Shared Function RunDialog(ByVal player As Action(Of ConfigDialog), ByVal ParamArray answers() As DialogResult) As DialogResult
        Dim pending As New Queue(Of DialogResult)(answers)
        Dim failure As Exception = Nothing
        Dim result As DialogResult
        Using dlg As New ConfigDialog, boxWatcher As Timer = AnswerBoxes(
            Function(f)
                ' Returning False leaves any other form, such as the dialog itself, unanswered.
                If Not IsMessageBox(f) Then Return False
                ' A box beyond the given answers gets Cancel instead of being left open.
                f.DialogResult = If(pending.Count > 0, pending.Dequeue(), DialogResult.Cancel)
                Return True
            End Function)
            AddHandler dlg.Shown,
                Sub()
                    Try
                        player(dlg)
                    Catch ex As Exception
                        failure = ex
                        ' Without this Close, ShowDialog would keep waiting for a button the
                        ' failed actions never clicked.
                        dlg.Close()
                    End Try
                End Sub
            result = dlg.ShowDialog()
        End Using
        If failure IsNot Nothing Then Throw New Exception("while the dialog was open", failure)
        Assert.Empty(pending)
        Return result
    End Function

    <Fact>
    Public Sub OkStoresEveryControlAfterTheBoxRules()
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                Assert.Equal("もとの名前", dlg.RankingNameTextBox.Text)
                Assert.Equal(20, dlg.FpsTrackBar.Value)
                ' Thirteen characters go in; only the first ten are stored.
                dlg.RankingNameTextBox.Text = "とても長いプレイヤー名です"
                ' Stored zero-padded to four digits, so 7 becomes 0007.
                dlg.RankingKeyCodeTextBox.Text = "7"
                ' The five boxes fill GameSpeeds(1) to (5), and element 0 stays 1. 1234 is capped
                ' to 999, abc and -5 become 0, and 3 and 12 are kept as typed.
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
            Assert.Equal(New Integer() {1, 999, 0, 3, 0, 12}, .GameSpeeds)
            Assert.Equal(15, .FrameRate)
            Assert.Equal(70, .BgmVolume)
            Assert.Equal(20, .SeVolume)
            Assert.True(.EnableNetConnect)
            Assert.False(.ShowFps)
            Assert.False(.UseFullScreen)
            Assert.True(.ShowEvents)
        End With
    End Sub

    <Fact>
    Public Sub CancelKeepsNothingAndUndoesTheBgmPreview()
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                dlg.XSpeed1TextBox.Text = "99"
                dlg.ShowFpsCheckBox.Checked = False
                ' Setting Value from code raises no Scroll event, so the preview handler runs only
                ' through the next call.
                dlg.BgmVolumeTrackBar.Value = 90
                ' the Scroll event a drag of the slider raises
                Invoke(dlg.BgmVolumeTrackBar, "OnScroll", EventArgs.Empty)
                Assert.Equal("90", dlg.BgmValueLabel.Text)
                ' The preview writes the volume into the session at once, before OK or Cancel is
                ' chosen.
                Assert.Equal(90, GlobalData.ActiveSession.BgmVolume)
                dlg.CancelDialogButton.PerformClick()
            End Sub)

        Assert.Equal(DialogResult.Cancel, result)
        ' Cancel puts the volume back to 40, and the typed speed and the unticked box are never
        ' stored.
        Assert.Equal(40, GlobalData.ActiveSession.BgmVolume)
        Assert.Equal(2, GlobalData.ActiveSession.GameSpeeds(1))
        Assert.True(GlobalData.ActiveSession.ShowFps)
    End Sub

    <Fact>
    Public Sub InitResetsSettingsAndZeroesRankingScoresKeepingTheClearMark()
        ' Two saved scores under key 01 in section 0, the top one marked ☆, and one unmarked score
        ' under key 02 in section 1.
        Dim ranking As String = WriteSgf("Ranking.sgf", True,
            "0", "01", "0000001200/20240102030405/☆,0000000300/20240101000000/　",
            "1", "02", "0000000500/20240101000000/　")
        GameSettings.RankingFilePath = ranking

        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                ' The three Yes answers accept the settings reset, then the ranking reset, then
                ' its second confirmation.
                dlg.InitButton.PerformClick()
                ' The reset reaches the controls at once, before OK stores them.
                Assert.Equal(30, dlg.FpsTrackBar.Value)
                dlg.OkButton.PerformClick()
            End Sub, DialogResult.Yes, DialogResult.Yes, DialogResult.Yes)

        Assert.Equal(DialogResult.OK, result)
        With GlobalData.ActiveSession
            Assert.Equal(30, .FrameRate)
            Assert.Equal(50, .BgmVolume)
            Assert.Equal(50, .SeVolume)
            Assert.Equal(New Integer() {1, 8, 0, 0, 0, 0}, .GameSpeeds)
            Assert.True(.EnableNetConnect)
            Assert.False(.ShowFps)
            Assert.False(.UseFullScreen)
            Assert.True(.ShowEvents)
        End With
        Dim lines() As String = Array.ConvertAll(File.ReadAllLines(ranking), AddressOf RecordCache.DecryptText)
        ' The pattern is anchored at both ends, so 01's whole line must be a single entry of ten
        ' zeros that keeps ☆. The timestamp is only checked to be 14 digits.
        Assert.Contains(lines, Function(l) Regex.IsMatch(l, "^01=0{10}/\d{14}/☆$"))
        Assert.Contains(lines, Function(l) Regex.IsMatch(l, "^02=0{10}/\d{14}/　$"))
    End Sub

    <Fact>
    Public Sub InitDeclinedKeepsSettingsAndRanking()
        Dim ranking As String = WriteSgf("Ranking.sgf", True, "0", "01", "0000001200/20240102030405/☆")
        GameSettings.RankingFilePath = ranking
        Dim before() As Byte = File.ReadAllBytes(ranking)

        ' No to the settings reset; Yes to the ranking reset, then No to its second confirmation.
        Dim result As DialogResult = RunDialog(
            Sub(dlg)
                dlg.InitButton.PerformClick()
                dlg.OkButton.PerformClick()
            End Sub, DialogResult.No, DialogResult.Yes, DialogResult.No)

        Assert.Equal(DialogResult.OK, result)
        ' The value is 20, not the default 30: the declined reset left the controls as loaded, and
        ' OK stored them unchanged.
        Assert.Equal(20, GlobalData.ActiveSession.FrameRate)
        Assert.Equal(New Integer() {1, 2, 4, 8, 16, 0}, GlobalData.ActiveSession.GameSpeeds)
        Assert.Equal("0000001200/20240102030405/☆", RecordCache.GetValue("0", "01", "", ranking))
        ' Equal bytes show the file was not rewritten at all, not merely that its value reads the
        ' same.
        Assert.Equal(before, File.ReadAllBytes(ranking))
    End Sub
End Class
