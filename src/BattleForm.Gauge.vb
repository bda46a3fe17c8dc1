' Paints the battle gauge panel by clearing it to black, outlining two boxes, filling a bar whose
' height and colour follow the controller's gauge ratio, then overlaying a level marker, the gauge
' and HP numbers, and finally the controller's unit effects.
Partial Public Class BattleForm
    Inherits Form

    'グローバル変数の宣言部

    Public Sub DrawGauge(ByRef G As Graphics)
        TextEffects.FillRect(G, Color.Black, New Rectangle(0, 0, _panelGauge.Bounds.Width, _panelGauge.Bounds.Height)) 'バックバッファクリア

        G.DrawRectangle(Pens.Gray, New Rectangle(1, 1, 97, 17))
        G.DrawRectangle(Pens.Gray, New Rectangle(101, 1, 97, 17))

        ' Ratio of gauge to maximum, e.g. 30/60 gives 0.5.
        Dim R As Double = _controller.GetGauge() / _controller.GetGaugeMax()
        ' Marker index runs from 4 when empty down to 0 when full; 0.5 gives 2.
        Dim B As Integer = Convert.ToInt32(4 - 4 * R)

        '得点等々描画
        TextEffects.DrawTexture(G, _marker, New Point(105, 0))

        ' Bar height in pixels, drawn up from the bottom edge: 0.5 fills rows 10 to 20.
        Dim YP As Integer = Convert.ToInt32(20 * R)
        ' Above half the bar is blue, otherwise red, with alpha from the controller's animation
        ' value.
        If R > 0.5 Then
            TextEffects.DrawTexture(G, _levelMarkers(B), New Point(5, 0))
            TextEffects.FillRect(G, Color.FromArgb(_controller.GetAnimationValue(), 100, 100, 255), New Rectangle(0, 20 - YP, 100, YP))
        Else
            TextEffects.FillRect(G, Color.FromArgb(_controller.GetAnimationValue(), 255, 100, 100), New Rectangle(0, 20 - YP, 100, YP))
        End If
        ' Drawn after the fill so the marker sits on top.
        If B < Me._levelMarkers.Length Then TextEffects.DrawTexture(G, _levelMarkers(B), New Point(5, 0))

        Dim f As New Font("ＭＳ ゴシック", 10, FontStyle.Bold)
        ' Black copy one pixel lower and right shadows the white copy drawn next.
        TextEffects.DrawText(G, _controller.GetGauge().ToString().PadLeft(3, " "c) + "/ " + _controller.GetGaugeMax().ToString().PadLeft(3, " "c), f, Color.Black, 31, 5)
        TextEffects.DrawText(G, _controller.GetGauge().ToString().PadLeft(3, " "c) + "/ " + _controller.GetGaugeMax().ToString().PadLeft(3, " "c), f, Color.White, 30, 4)
        f.Dispose()
        f = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)
        TextEffects.DrawText(G, _controller.GetHp().ToString().PadLeft(7, " "c), f, Color.White, 127, 3)
        f.Dispose()

        _controller.DrawUnitEffects(G, 4)
    End Sub
End Class
