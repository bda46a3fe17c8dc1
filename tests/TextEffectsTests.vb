''' <summary>
''' Checks TextEffects drawing by reading pixels back from 32-bit ARGB bitmaps: textures are drawn
''' once at a point without tiling, outlined text is drawn at each point asked, cached images are
''' drawn by key at a point and unused ones are dropped as FrameTicks advances, and a cropped shape
''' gains a shadow below and to its right. Solid builds the source images and AnyPixel scans the
''' results.
''' </summary>
Public Class TextEffectsTests

    Private Shared Function Solid(ByVal w As Integer, ByVal h As Integer, ByVal c As Color) As Bitmap
        Dim b As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
        End Using
        Return b
    End Function

    ''' <summary>
    ''' Scans column by column and stops at the first pixel that passes; Right and Bottom are
    ''' exclusive, so an empty rectangle gives False.
    ''' </summary>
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
        ' The 6 x 6 blue texture drawn at (50, 10) covers x 50 to 55 and y 10 to 15, so (52, 12)
        ' is blue while (60, 12) and (47, 12) lie outside it.
        Dim bmp As New Bitmap(80, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.DrawTexture(g, tex, New Point(50, 10))
            ' A Nothing texture must draw nothing, which (5, 5) staying transparent confirms.
            TextEffects.DrawTexture(g, Nothing, New Point(0, 0))
        End Using
        ' The same cached text drawn twice in a row lands at both points (each draw places the brush).
        Dim arrows As New Bitmap(120, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(arrows)
            TextEffects.DrawTwoToneOutlinedText(g, "■", New Font(FontFamily.GenericSansSerif, 12), Color.White, Color.Red, 0, 0)
            TextEffects.DrawTwoToneOutlinedText(g, "■", New Font(FontFamily.GenericSansSerif, 12), Color.White, Color.Red, 80, 0)
        End Using
        ' Alpha above 200 only needs some solid pixel in each 40 px window, not an exact glyph
        ' shape.
        Assert.True(AnyPixel(arrows, New Rectangle(0, 0, 40, 40), Function(c) c.A > 200))
        Assert.True(AnyPixel(arrows, New Rectangle(80, 0, 40, 40), Function(c) c.A > 200))
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(52, 12).ToArgb())
        ' The texture covers its own size only: not tiled past it, not shifted before 点.
        Assert.Equal(0, bmp.GetPixel(60, 12).A)
        Assert.Equal(0, bmp.GetPixel(47, 12).A)
        Assert.Equal(0, bmp.GetPixel(5, 5).A)
    End Sub

    ''' <summary>A cached image is drawn by its key at the point asked; one left unused ages out.</summary>
    <Fact>
    Public Sub CacheIsDrawnByKeyWhereAskedAndUnusedEntriesAgeOut()
        ' Both entries are stored at t0; only tex:used is drawn again after the clock moves on.
        Dim t0 As Long = GlobalData.FrameTicks + 100000
        GlobalData.FrameTicks = t0
        TextEffects.CreateCache(New Rectangle(0, 0, 4, 4))
        TextEffects.StoreCachedImage("tex:old")
        Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, 10, 8))
        TextEffects.FillRect(ic, Color.Lime, New Rectangle(0, 0, 10, 8))
        TextEffects.StoreCachedImage("tex:used")
        ' Drawing tex:used at t0 + 350 refreshes it, so DropStaleCache below removes tex:old and
        ' keeps tex:used.
        GlobalData.FrameTicks = t0 + 350
        Dim bmp As New Bitmap(40, 40, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            TextEffects.DrawCached(g, "tex:used", New Point(20, 20))
            TextEffects.DrawCached(g, "tex:none", New Point(0, 0))
        End Using
        ' The 10 x 8 lime image at (20, 20) spans x 20 to 29, so (34, 22) stays empty, and the
        ' missing key tex:none leaves (5, 5) empty.
        Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(22, 22).ToArgb())
        Assert.Equal(0, bmp.GetPixel(34, 22).A)
        Assert.Equal(0, bmp.GetPixel(5, 5).A)

        TextEffects.DropStaleCache()
        Assert.False(TextEffects.HasCache("tex:old"))
        Assert.True(TextEffects.HasCache("tex:used"))
    End Sub

    <Fact>
    Public Sub CropWithShadowPutsTheShapesShadowBelowRight()
        Dim src As New Bitmap(10, 10, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(src)
            g.FillRectangle(Brushes.White, 0, 0, 4, 4)
        End Using
        ' A 4 x 4 shape plus a shadow offset of 5 gives 9 x 9, and shape pixel (2, 2) casts its
        ' shadow at (7, 7).
        Dim shaded As Bitmap = TextEffects.CropBitmapWithShadow(src, New Rectangle(0, 0, 4, 4), 5)
        Assert.Equal(New Size(9, 9), shaded.Size)
        Assert.Equal(Color.White.ToArgb(), shaded.GetPixel(1, 1).ToArgb())
        Dim s As Color = shaded.GetPixel(7, 7)
        Assert.InRange(CInt(s.A), GameSettings.ShadowColor.A - 2, GameSettings.ShadowColor.A + 2)
        Assert.True(s.R < 5 AndAlso s.G < 5 AndAlso s.B < 5)
        ' (7, 1) is shifted right but not down past the shape, so no shadow falls there.
        Assert.Equal(0, shaded.GetPixel(7, 1).A)
    End Sub

End Class
