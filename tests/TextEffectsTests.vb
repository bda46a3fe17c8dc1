Public Class TextEffectsTests

    Private Shared Function Solid(ByVal w As Integer, ByVal h As Integer, ByVal c As Color) As Bitmap
        Dim b As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
        End Using
        Return b
    End Function

    Private Shared Function AnyPixel(ByVal b As Bitmap, ByVal r As Rectangle, ByVal test As Func(Of Color, Boolean)) As Boolean
        For x As Integer = r.Left To r.Right - 1
            For y As Integer = r.Top To r.Bottom - 1
                If test(b.GetPixel(x, y)) Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub PaintDrawsTextAndTextureWhereAsked()
        Dim tex As TextEffects.CachedTexture = Nothing
        tex.BuildTexture(Solid(6, 6, Color.Blue))
        Dim bmp As New Bitmap(80, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.DrawText(g, "■", New Font(FontFamily.GenericSansSerif, 20), Color.Red, 0, 0)
            TextEffects.DrawTexture(g, tex, New Point(50, 10))
            TextEffects.DrawTexture(g, Nothing, New Point(0, 0))
        End Using
        ' The same cached text drawn twice in a row lands at both points (each draw places the brush).
        Dim arrows As New Bitmap(120, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(arrows)
            TextEffects.DrawTwoToneOutlinedText(g, "■", New Font(FontFamily.GenericSansSerif, 12), Color.White, Color.Red, 0, 0)
            TextEffects.DrawTwoToneOutlinedText(g, "■", New Font(FontFamily.GenericSansSerif, 12), Color.White, Color.Red, 80, 0)
        End Using
        Assert.True(AnyPixel(arrows, New Rectangle(0, 0, 40, 40), Function(c) c.A > 200))
        Assert.True(AnyPixel(arrows, New Rectangle(80, 0, 40, 40), Function(c) c.A > 200))
        Assert.True(AnyPixel(bmp, New Rectangle(0, 0, 40, 40), Function(c) c.A > 200 AndAlso c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60))
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(52, 12).ToArgb())
        ' The texture covers its own size only: not tiled past it, not shifted before 点.
        Assert.Equal(0, bmp.GetPixel(60, 12).A)
        Assert.Equal(0, bmp.GetPixel(47, 12).A)
    End Sub

    <Fact>
    Public Sub CacheIsStoredAndDrawnByKeyWholeOrCutToARect()
        Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, 10, 8))
        TextEffects.FillRect(ic, Color.Lime, New Rectangle(0, 0, 10, 8))
        TextEffects.StoreCachedImage("tex:balloon")
        Assert.True(TextEffects.HasCache("tex:balloon"))
        Assert.False(TextEffects.HasCache("tex:none"))

        Dim bmp As New Bitmap(40, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.DrawText(g, "tex:balloon", New Point(20, 20))
            TextEffects.DrawText(g, "tex:none", New Point(0, 0))
        End Using
        Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(22, 22).ToArgb())
        Assert.Equal(0, bmp.GetPixel(34, 22).A)
        Assert.Equal(0, bmp.GetPixel(5, 5).A)

        ' DrawCachedImage draws the image at the rect's corner and answers a miss with False.
        bmp = New Bitmap(60, 60, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            Assert.False(TextEffects.DrawCachedImage(g, "tex:seal", New Rectangle(0, 0, 20, 20)))
            Dim cg As Graphics = TextEffects.BeginCachedImage()
            TextEffects.FillRect(cg, Color.Blue, New Rectangle(0, 0, 20, 20))
            TextEffects.StoreCachedImage("tex:seal")
            Assert.True(TextEffects.DrawCachedImage(g, "tex:seal", New Rectangle(10, 10, 20, 20)))
        End Using
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(15, 15).ToArgb())
        Assert.Equal(0, bmp.GetPixel(40, 40).A)
        Assert.Equal(0, bmp.GetPixel(5, 5).A)
    End Sub

    <Fact>
    Public Sub UnusedCacheAgesOutAndUsedOneStays()
        Dim t0 As Long = GlobalData.StartTicks + 100000
        GlobalData.StartTicks = t0
        TextEffects.CreateCache(New Rectangle(0, 0, 4, 4))
        TextEffects.StoreCachedImage("tex:old")
        TextEffects.CreateCache(New Rectangle(0, 0, 4, 4))
        TextEffects.StoreCachedImage("tex:used")
        GlobalData.StartTicks = t0 + 350
        Using g As Graphics = Graphics.FromImage(New Bitmap(8, 8))
            TextEffects.DrawText(g, "tex:used", New Point(0, 0))
        End Using
        TextEffects.AdvanceAnimation()
        Assert.False(TextEffects.HasCache("tex:old"))
        Assert.True(TextEffects.HasCache("tex:used"))
    End Sub

    <Fact>
    Public Sub CropCopiesTheRegionPixelForPixel()
        Dim src As Bitmap = Solid(20, 20, Color.White)
        src.SetPixel(12, 7, Color.Red)
        Dim part As Bitmap = TextEffects.CropBitmap(src, New Rectangle(10, 5, 5, 4))
        Assert.Equal(New Size(5, 4), part.Size)
        Assert.Equal(Color.Red.ToArgb(), part.GetPixel(2, 2).ToArgb())
        Assert.Equal(Color.White.ToArgb(), part.GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub CropWithShadowPutsTheShapesShadowBelowRight()
        Dim src As New Bitmap(10, 10, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(src)
            g.FillRectangle(Brushes.White, 0, 0, 4, 4)
        End Using
        Dim shaded As Bitmap = TextEffects.akt(src, New Rectangle(0, 0, 4, 4), 5)
        Assert.Equal(New Size(9, 9), shaded.Size)
        Assert.Equal(Color.White.ToArgb(), shaded.GetPixel(1, 1).ToArgb())
        Dim s As Color = shaded.GetPixel(7, 7)
        Assert.InRange(CInt(s.A), GameSettings.ShadowColor.A - 2, GameSettings.ShadowColor.A + 2)
        Assert.True(s.R < 5 AndAlso s.G < 5 AndAlso s.B < 5)
        Assert.Equal(0, shaded.GetPixel(7, 1).A)
    End Sub

    <Fact>
    Public Sub ShapesFillAtWidthZeroAndRoundRectsAreSquareAtRadiusZero()
        Dim bmp As New Bitmap(100, 50, Imaging.PixelFormat.Format32bppArgb)
        Dim r As New Rectangle(0, 0, 40, 40)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' The panel of the map screen: a filled box, then its border.
            TextEffects.akt(g, New Rectangle() {r, r}, New Integer() {10, 10}, New Integer() {0, 2}, New Color() {Color.Black, Color.White})
            TextEffects.FillRoundedRect(g, New Rectangle(50, 0, 40, 40), 0, Color.Red)
        End Using
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(20, 20).ToArgb())
        Assert.True(bmp.GetPixel(0, 20).R > 200)
        Assert.Equal(0, bmp.GetPixel(1, 1).A)
        Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(50, 0).ToArgb())

        ' Ellipses likewise fill at width 0 and are outlined otherwise.
        bmp = New Bitmap(60, 30, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.DrawEllipses(g, New Rectangle() {New Rectangle(0, 0, 20, 20), New Rectangle(30, 0, 20, 20)}, New Integer() {0, 2}, New Color() {Color.Red, Color.Blue})
        End Using
        Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(10, 10).ToArgb())
        Assert.Equal(0, bmp.GetPixel(40, 10).A)
        Assert.True(bmp.GetPixel(40, 0).B > 100)
    End Sub

    <Fact>
    Public Sub CaptionFillsTheBoxAndCentresTheText()
        Dim bmp As New Bitmap(200, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.akt(g, "■■", Color.White, Color.Black, New Rectangle(0, 0, 200, 40))
        End Using
        Dim white As Func(Of Color, Boolean) = Function(c) c.R > 200 AndAlso c.G > 200 AndAlso c.B > 200
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(2, 2).ToArgb())
        Assert.True(AnyPixel(bmp, New Rectangle(80, 10, 40, 20), white))
        Assert.False(AnyPixel(bmp, New Rectangle(0, 0, 40, 40), white))
    End Sub

End Class
