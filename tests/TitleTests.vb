Imports System.IO
Imports System.Linq
Imports System.Threading

''' <summary>
''' The title (MenuForm) shown over the shipped images, sounds and unit file and a new Setting.sgf,
''' its buttons pressed through the canvas's MouseUp handler (Private, reached by reflection). The
''' MCI commands it sends are logged by the winmm stand-in (WINMM_LOG).
''' </summary>
Public Class TitleTests
    Inherits GameStateTest

    Private ReadOnly setting As String = Path.Combine(NewFolder(), "Setting.sgf")
    Private ReadOnly log As String = Path.ChangeExtension(setting, "log")
    Private ReadOnly title As MenuForm

    Public Sub New()
        GameSettings.SettingFilePath = setting
        Environment.SetEnvironmentVariable("WINMM_LOG", log)
        title = New MenuForm
        title.Show()
    End Sub

    Public Overrides Sub Dispose()
        Environment.SetEnvironmentVariable("WINMM_LOG", Nothing)
        title.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>A click on button 0 開始, 1 説明, 2 設定 or 3 終了, the opening fade being over.</summary>
    Private Sub Press(ByVal button As Integer)
        SetField(title, "b_FadingFromBlack", False)
        Invoke(title, "Canvas_MouseUp", title.Canvas, New MouseEventArgs(MouseButtons.Left, 1, 400, 252 + 60 * button, 0))
    End Sub

    ''' <summary>Shown loads the title image and the units' sprites; the form's timers then start BGM_00.</summary>
    <Fact>
    Public Sub StartShowsTheTitleAndPlaysItsMusic()
        Assert.NotNull(Field(Of TextEffects.CachedTexture)(title, "s_os_MenuBase").Brush)
        Assert.NotNull(GlobalData.UnitIcons(GlobalData.UnitIcons.Length - 1).Brush)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until File.ReadAllText(log).Contains("play BGM_00") OrElse watch.Elapsed.TotalSeconds > 5
            Application.DoEvents()
            Thread.Sleep(2)
        Loop
        Dim lines() As String = File.ReadAllLines(log)
        Assert.Contains(lines, Function(l) l.EndsWith("open """ & Path.Combine(GameSettings.SoundFolder, "BGM_00.sgs") & """ type MPEGVideo alias BGM_00 => 0"))
        Assert.Contains(lines, Function(l) l.EndsWith("play BGM_00 from 0 => 0"))
        Assert.Equal(1, AudioPlayer.GetPlayingCount())
    End Sub

    ''' <summary>
    ''' 説明 with the site stand-in up opens the help panel; with it stopped only the connection
    ''' message comes, and the title keeps its buttons.
    ''' </summary>
    <Fact>
    Public Sub HelpOpensOnlyWhileTheSiteAnswers()
        Dim site As RankingStub.RankingServer = StartSite(Path.ChangeExtension(setting, "txt"))
        Press(1)
        Assert.Contains(Field(Of WebBrowser)(title, "obj_WebBrowser"), title.Controls.OfType(Of WebBrowser)())
        ' A right click closes it.
        Invoke(title, "Canvas_MouseUp", title.Canvas, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))

        site.Stop()
        Dim boxes As New List(Of String)
        Using OkMessageBoxes(boxes)
            Press(1)
        End Using
        Assert.Equal(New String() {"インターネット接続エラー"}, boxes.ToArray())
        Assert.Null(Field(Of WebBrowser)(title, "obj_WebBrowser"))
        Assert.False(Field(Of Boolean)(title, "b_ShowHelpClick"))
    End Sub

    ''' <summary>
    ''' 開始 over a commander file whose ATP is no number: the map cannot be built, the message
    ''' comes, and the title fades back in with its timers running again.
    ''' </summary>
    <Fact>
    Public Sub StartWithABrokenCommanderFileComesBackToTheTitle()
        GameSettings.CommanderFilePath = WriteSgf("Commander.sgf", False, "0", "IMG", "Dummy.sgi,0,0,0,0", "0", "ATP", "x")
        Dim boxes As New List(Of String)
        Using OkMessageBoxes(boxes)
            Press(0)
            RunTimer(title, "SpsTimer_Tick", title.SpsTimer, Function() boxes.Count > 0, 10)
        End Using
        Assert.Equal(New String() {"エラー：ステージファイル取得失敗"}, boxes.ToArray())
        Assert.True(title.Canvas.Visible)
        Assert.True(title.SpsTimer.Enabled)
        Assert.True(title.FpsTimer.Enabled)
    End Sub

    ''' <summary>終了 fades the title out (SpsTimer's steps), closes it and writes the session to Setting.sgf.</summary>
    <Fact>
    Public Sub QuitSavesTheSessionToSettingSgf()
        GlobalData.ActiveSession.TeamComrades = New Integer() {2, 0, 1}
        Press(3)
        RunTimer(title, "SpsTimer_Tick", title.SpsTimer, Function() title.IsDisposed, 10)
        Dim saved As String = CopyToNewFolder(setting)
        Assert.Equal("2,0,1", RecordCache.GetValue("CommonSetting", "TeamComList", "", saved))
        Assert.Equal("001", RecordCache.GetValue("CommonSetting", "UnLockStages", "", saved))
    End Sub

    ''' <summary>決定 in the config dialog opened by 設定: the title retimes, shows the rates and goes full screen.</summary>
    <Fact>
    Public Sub ConfigOkAppliesTheNewSettingsToTheTitle()
        Using AnswerBoxes(Function(f)
                              Dim dlg As ConfigDialog = TryCast(f, ConfigDialog)
                              If dlg Is Nothing Then Return False
                              dlg.FpsTrackBar.Value = 15
                              dlg.ShowFpsCheckBox.Checked = True
                              dlg.FullWindowCheckBox.Checked = True
                              dlg.NetConnectCheckBox.Checked = False
                              dlg.OkButton.PerformClick()
                              Return True
                          End Function)
            Press(2)
        End Using
        Assert.Equal(15, GlobalData.ActiveSession.DrawnSlots.Length)
        Assert.True(title.SpsCheckTimer.Enabled)
        Assert.Equal(FormBorderStyle.None, title.FormBorderStyle)
    End Sub
End Class
