Imports System.IO
Imports System.Linq
Imports System.Net

''' <summary>
''' The online ranking against the site stand-in (stubs/ranking), started here on a free loopback
''' port and reached, as Battle.exe.config's proxy makes the game reach it, through
''' WebRequest.DefaultWebProxy. The result screen's name prompt (InputBox) and its message boxes
''' are answered by a timer while they are open (under Xvfb).
''' </summary>
Public Class RankingTests
    Inherits GameStateTest

    Private ReadOnly store As String = Path.Combine(NewFolder(), "scores.txt")
    Private ReadOnly site As RankingStub.RankingServer = StartSite(store)

    Public Overrides Sub Dispose()
        site.Stop()
        MyBase.Dispose()
    End Sub

    ''' <summary>A won stage's ranking page: the ranking button's name prompt and the posts.</summary>
    <Fact>
    Public Sub WonScoreIsPostedFromTheResultScreen()
        UseEmptyBattleFiles()
        GlobalData.ActiveSession.RankingName = ""
        GlobalData.ActiveSession.RankingKeyCode = "0042"
        Dim boxes As Integer = 0
        Using form As New BattleForm(Nothing, 1, 1)
            For Each flag As String In New String() {"_isBattleOver", "_isRankingPage", "_canShowRanking", "_isRankUp", "_isStageCleared"}
                SetField(form, flag, True)
            Next
            Dim state As BattleState2 = ControllerOf(form)
            state.SetAp(12345)
            SetField(form, "_controller", state)
            Using answerer As Timer = AnswerBoxes(
                Function(f)
                    If f.Text = "ランキングに参加する" Then
                        ' twelve characters; ten are sent
                        f.Controls.OfType(Of TextBox)().First().Text = "ランキング参加テスト一二"
                        f.AcceptButton.PerformClick()
                        Return True
                    ElseIf IsMessageBox(f) Then
                        boxes += 1
                        f.DialogResult = DialogResult.OK
                        Return True
                    End If
                    Return False
                End Function)
                form.ShowRankingBrowser()
            End Using

            ' one box (送信完了！), and the entry loop left as after a sent score
            Assert.Equal(1, boxes)
            Assert.False(Field(Of Boolean)(form, "_isRankUp"))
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
            Assert.Equal(Invoke(form, "ComputeSaveHash"), posted("Option"))
            Assert.Equal(Invoke(form, "GetSystemInfo"), posted("Info"))
        End Using
    End Sub
End Class
