Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Reflection

''' <summary>
''' The online ranking against the site stand-in (stubs/ranking), started here on a free loopback
''' port and reached, as Battle.exe.config's proxy makes the game reach it, through
''' WebRequest.DefaultWebProxy. The result screen's name prompt (InputBox) and its message boxes
''' are answered by a timer while they are open (under Xvfb).
''' </summary>
Public Class RankingTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private ReadOnly savedPaths() As String = {GameSettings.DataFolder, GameSettings.CommanderFilePath, GameSettings.UnitFilePath, GameSettings.RankingFilePath}
    Private ReadOnly savedSession As GameSettings2 = GlobalData.ActiveSession
    Private ReadOnly savedProxy As IWebProxy = WebRequest.DefaultWebProxy
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "RankingTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly store As String = Path.Combine(folder, "scores.txt")
    Private ReadOnly site As RankingStub.RankingServer

    Public Sub New()
        Directory.CreateDirectory(folder)
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        site = New RankingStub.RankingServer(port, store)
        site.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        site.Stop()
        WebRequest.DefaultWebProxy = savedProxy
        GlobalData.ActiveSession = savedSession
        GameSettings.DataFolder = savedPaths(0)
        GameSettings.CommanderFilePath = savedPaths(1)
        GameSettings.UnitFilePath = savedPaths(2)
        GameSettings.RankingFilePath = savedPaths(3)
    End Sub

    ''' <summary>A won boss stage's result screen: the ranking button's name prompt and the posts.</summary>
    <Fact>
    Public Sub WonScoreIsPostedFromTheResultScreen()
        GameSettings.DataFolder = folder
        GameSettings.CommanderFilePath = Path.Combine(folder, "Commander.sgf")
        GameSettings.UnitFilePath = Path.Combine(folder, "Unit.sgf")
        GameSettings.RankingFilePath = Path.Combine(folder, "Ranking.sgf")
        For Each name As String In New String() {"Stage101.sgf", "Commander.sgf", "Unit.sgf"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        GlobalData.ActiveSession.RankingName = ""
        GlobalData.ActiveSession.RankingKeyCode = "0042"
        Dim boxes As Integer = 0
        Using form As New BattleForm(Nothing, 1, 1), answerer As New Timer
            For Each flag As String In New String() {"_hasSubMenu", "_isBoss", "_canShowRanking", "_isRankUp", "_isDebugMode"}
                GetType(BattleForm).GetField(flag, Hidden).SetValue(form, True)
            Next
            Dim controller As FieldInfo = GetType(BattleForm).GetField("_controller", Hidden)
            Dim state As BattleState2 = CType(controller.GetValue(form), BattleState2)
            state.SetAp(12345)
            controller.SetValue(form, state)
            answerer.Interval = 50
            AddHandler answerer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms
                        If f.Text = "ランキングに参加する" Then
                            ' twelve characters; ten are sent
                            f.Controls.OfType(Of TextBox)().First().Text = "ランキング参加テスト一二"
                            f.AcceptButton.PerformClick()
                            Exit For
                        ElseIf f.GetType().Name = "MessageBoxForm" Then
                            boxes += 1
                            f.DialogResult = DialogResult.OK
                            Exit For
                        End If
                    Next
                End Sub
            answerer.Start()
            form.ShowRankingBrowser()
            answerer.Stop()

            ' one box (送信完了！), and the entry loop left as after a sent score
            Assert.Equal(1, boxes)
            Assert.False(CBool(GetType(BattleForm).GetField("_isRankUp", Hidden).GetValue(form)))
            Dim lines() As String = File.ReadAllLines(store)
            Assert.Single(lines)
            Dim posted As New Dictionary(Of String, String)
            For Each pair As String In lines(0).Split("&"c)
                posted(WebUtility.UrlDecode(pair.Split("="c)(0))) = WebUtility.UrlDecode(pair.Split("="c)(1))
            Next
            Assert.Equal("01", posted("Game"))
            Assert.Equal(GameSettings.VersionText, posted("Version"))
            Assert.Equal("101", posted("Stage"))
            Assert.Equal("0000012345", posted("Score"))
            Assert.Equal("ランキング参加テスト", posted("Name"))
            Assert.Equal("0042", posted("KeyCode"))
            Assert.Equal("99", posted("Win"))
            Assert.Equal(GetType(BattleForm).GetMethod("ComputeSaveHash", Hidden).Invoke(form, Nothing), posted("Option"))
            Assert.Equal(GetType(BattleForm).GetMethod("awa", Hidden).Invoke(form, Nothing), posted("Info"))
        End Using
    End Sub

    ''' <summary>hz() and the start-up check (network setting on) ask the site each time.</summary>
    <Fact>
    Public Sub SiteCheckFollowsTheStandIn()
        Assert.True(GlobalData.hz())
        site.Stop()
        GlobalData.EnableExtraMode()
        Assert.False(GlobalData.CanSubmitRanking())
        Assert.False(GlobalData.hz())
    End Sub
End Class
