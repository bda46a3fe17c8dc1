''' <summary>
''' Commanders (BattleState) and event lines (EventScript).
''' </summary>
Public Class BattleStateTests

    ''' <summary>
    ''' Three levels: the rate arrays are read by level index, 50 is the deploy cost, and 100 and
    ''' 200 are the experience needed to reach levels 2 and 3.
    ''' </summary>
    Private Shared Function LoadCommander(ByVal skill As String) As BattleState
        Dim commander As BattleState
        ' As WorldMapForm reads a Commander.sgf section: rates per level, deploy cost then the
        ' experience each next level needs.
        commander.Initialize(0, "隊長", New Double() {1.0, 1.5, 2.0}, New Double() {1.0, 0.8, 0.5}, New Double() {1.0, 1.2, 1.4}, New Double() {1.0, 1.1, 1.2}, skill, New Integer() {50, 100, 200})
        Return commander
    End Function

    <Fact>
    Public Sub CommanderGainsLevels()
        Dim commander As BattleState = LoadCommander("")
        ' 60 is short of the 100 that level 2 needs, so no level is gained.
        Assert.False(commander.GainExperience(60))
        Assert.Equal("1", commander.GetLevelText())
        ' 60 + 70 = 130 reaches 100; the 30 over is kept as experience toward the 200 of level 3.
        Assert.True(commander.GainExperience(70))
        Assert.Equal("2", commander.GetLevelText())
        Assert.Equal(30, commander.GetExperience())
        Assert.Equal(200, commander.GetNextLevelCost())
        ' Level 2 reads the second entry of each rate array.
        Assert.Equal(1.5, commander.GetAtpRate())
        Assert.Equal(0.8, commander.GetIntervalRate(), 6)
        Assert.Equal(0, commander.GetMoveRateBonus())
        Assert.Equal(1.2, commander.GetExpRate())

        ' 30 + 500 = 530 passes 200, leaving 330 at the top level, where no next cost remains.
        Assert.True(commander.GainExperience(500))
        Assert.Equal("MAX", commander.GetLevelText())
        ' An ATI rate of 0.5 gives (0.7 - 0.5) / 0.1 = 2 move-rate points; above 0.6 gives none.
        Assert.Equal(2, commander.GetMoveRateBonus())
        Assert.Equal(0, commander.GetNextLevelCost())
        Assert.Equal(330, commander.GetExperience())
        ' At the top level more experience raises no level, yet every amount given still adds to
        ' the kill count.
        Assert.False(commander.GainExperience(1000))
        Assert.Equal(60 + 70 + 500 + 1000, commander.GetKills())
    End Sub

    <Fact>
    Public Sub CommanderSkillsFollowTheLevel()
        ' Skill 14 is level 1, then level 2 as the commander levels; skill 8 stays at 11, shown
        ' through digits as B.
        Dim commander As BattleState = LoadCommander("14:1/2,8:11")
        Dim labels() As String = New String(19) {}
        labels(8) = "治癒"
        labels(14) = "攻UP"
        Dim digits() As String = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}

        ' Names come in skill-number order, 8 before 14, though the text lists 14 first.
        Assert.Equal(New String() {"治癒(B)", "攻UP(1)"}, commander.GetSkillNames(labels, digits))
        ' 100 is exactly the experience that level 2 needs.
        commander.GainExperience(100)
        Assert.Equal(2, commander.GetSkillLevels()(14))
        Assert.Equal(New String() {"治癒(B)", "攻UP(2)"}, commander.GetSkillNames(labels, digits))
    End Sub

    <Fact>
    Public Sub EventLineIsDequeuedInTimeOrder()
        Dim settings As GameSettings2 = Nothing
        settings.TeamComrades = New Integer() {2, 0, 1}
        Dim script As EventScript = Nothing
        script.AddLine("Quake:1")
        script.AddLine("W:10,D:20,Com:9:1:x,Com:0:3:やあ+またね,Quake:4,↑TeamBUnit")
        ' Index 1 is the second line added; the lone Quake:1 line is never read.
        script.LoadLine(1)

        ' W and D set the wait (30) and display time (60); unit 9 is in no team slot and is skipped.
        Assert.True(script.TryGetNextEvent(100, settings))
        Assert.Equal("Com", script._eventType)
        Assert.Equal(0, script._unitId)
        Assert.Equal(3, script._amount)
        Assert.Equal(6, script._effectQueue)
        Assert.Equal(60, script._delayTime)
        Assert.Equal("やあ+またね", script._text)

        ' Nothing is due until the 30-frame wait from 100 has passed.
        Assert.False(script.TryGetNextEvent(101, settings))
        Assert.True(script.TryGetNextEvent(130, settings))
        Assert.Equal("Quake", script._eventType)
        Assert.Equal(4, script._unitId)

        ' The next due time is 130 + 30 = 160.
        Assert.True(script.TryGetNextEvent(160, settings))
        Assert.Equal("↑TeamBUnit", script._eventType)
        ' After the last command the line's statements are cleared, so 190 finds nothing.
        Assert.Null(script._statements)
        Assert.False(script.TryGetNextEvent(190, settings))
    End Sub

    <Fact>
    Public Sub RepeatedCommandWaitsForThePreviousOne()
        Dim settings As GameSettings2 = Nothing
        settings.TeamComrades = New Integer() {0, 1, 2}
        Dim script As EventScript = Nothing
        script.AddLine("Unit:3:a+b,Unit:3:c")
        script.LoadLine(0)

        ' Busy until 100 + 60 + 45 = 205; the wait would make the second due at 130.
        Assert.True(script.TryGetNextEvent(100, settings))
        ' 131 is past the wait but still inside the first command's busy time.
        Assert.False(script.TryGetNextEvent(130, settings))
        Assert.False(script.TryGetNextEvent(131, settings))
        ' At exactly 205 the busy time is over.
        Assert.True(script.TryGetNextEvent(205, settings))
        Assert.Equal("c", script._text)
    End Sub

End Class
