Public Class BattleState2Tests

    ' Top row of anything the queue-2 effects draw on a blank canvas, or -1 when nothing shows.
    Private Shared Function TopRow(ByRef c As BattleState2) As Integer
        Using bmp As New Bitmap(200, 200, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                c.DrawUnitEffects(g, 2)
            End Using
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    If bmp.GetPixel(x, y).A > 0 Then Return y
                Next
            Next
        End Using
        Return -1
    End Function

    <Fact>
    Public Sub SummonIsRefusedWhenItCostsMoreThanTheHpLeft()
        Dim c As New BattleState2
        c.SetMaxHp(100)
        Assert.False(c.TryConsumeHp(101))
        Assert.Equal(100, c.GetHp())
        Assert.True(c.TryConsumeHp(100))
        Assert.Equal(0, c.GetHp())
        ' A kill's drain is the result screen's GetHpRestored line; heals count apart from it.
        c.RestoreHp(5)
        c.ApplyHeal(10)
        Assert.Equal(5, c.GetHpRestored())
        Assert.True(c.IsHpConsistent())
    End Sub

    <Fact>
    Public Sub LosingGaugeMovesScoreIntoThePenalty()
        Dim c As New BattleState2
        c.SetGauge(1616)
        c.GainAp(600)
        ' 600 / (2000 - 1600) x Sqrt(16) x 50 = 300 points are lost.
        Assert.False(c.AdvanceGauge(16))
        Assert.Equal(300, c.GetAp())
        Assert.Equal(300, c.GetApLost())
        ' The rest of the gauge ends the stage at 0, and subtotal - penalty stays the score.
        Assert.True(c.AdvanceGauge(5000))
        Assert.Equal(0, c.GetGauge())
        Assert.Equal(c.GetApGained(), c.GetAp() + c.GetApLost())
    End Sub

    <Fact>
    Public Sub UnitIsSentOnlyToAnOpenCellAndTakesItsLock()
        Dim c As New BattleState2
        Dim state As New BattleState
        Dim tiles(2, 2) As Tile2
        For x As Integer = 0 To 2
            For y As Integer = 0 To 2
                tiles(x, y).Reset(0)
                tiles(x, y).Placeable = True
            Next
        Next
        tiles(2, 2).Placeable = False
        Dim u As New Unit
        u.SetLocation(New Point(0, 0), 3)
        tiles(0, 0).TryLock(u)
        Assert.False(c.TryTargetCell(u, state, tiles, 2, 2))
        Assert.False(c.TryTargetCell(u, state, tiles, 0, 0))
        Assert.True(c.TryTargetCell(u, state, tiles, 1, 0))
        Assert.True(tiles(1, 0).IsLocked())
        Assert.False(tiles(0, 0).IsLocked())
        ' Walking now, so a second order waits for the arrival.
        Assert.True(u.IsMoving())
        Assert.False(c.TryTargetCell(u, state, tiles, 0, 1))
    End Sub

    ''' <summary>
    ''' The effect countdown (CompactQueues, a frame a call): a number rises by its velocity and is gone
    ''' after its frames; a balloon (990) holds the win check for its frames.
    ''' </summary>
    <Fact>
    Public Sub TextEffectsMoveAndLastTheirFrames()
        Dim c As New BattleState2
        c.Initialize(1)
        c.QueueTextEffect(90, "１２", 10, New Point(100, 100), New Point(0, -500), 2)
        Dim start As Integer = TopRow(c)
        Assert.True(start > 0)
        c.CompactQueues()
        c.CompactQueues()
        ' 5 pixels up per frame.
        Assert.Equal(start - 10, TopRow(c))
        Assert.False(c.AreAllEffectsFinished())
        For i As Integer = 1 To 8
            c.CompactQueues()
        Next
        Assert.True(c.AreAllEffectsFinished())
        Assert.Equal(-1, TopRow(c))

        c.QueueTextEffect(990, "msg", 2, New Point(0, 0), New Point(0, 0), 2)
        c.CompactQueues()
        Assert.False(c.AreMessagesFinished())
        c.CompactQueues()
        Assert.True(c.AreMessagesFinished())
    End Sub

End Class
