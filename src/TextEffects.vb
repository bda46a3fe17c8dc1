Imports System.Drawing.Drawing2D
Friend Structure RectHolder
    Public Bounds As Rectangle
    Public Sub SetBounds(ByVal rect As Rectangle)
        Me.Bounds = rect
    End Sub
    Public Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Me.Bounds = New Rectangle(x, y, width, height)
    End Sub
End Structure

Module TextEffects

#Region "文字表示"

    ''' <summary>
    ''' 文字参照 maps a cache key to its drawn texture. 最終使用 maps the same key to the tick of its last
    ''' use.
    ''' </summary>
    Private 文字参照 As Hashtable = New Hashtable
    Private 最終使用 As Hashtable = New Hashtable
    Private 作成中画像 As New Bitmap(1, 1)
    Private 寿命 As Long = 5 * 60
    Private 前回整理 As Long = 0
    Private 削除候補 As Hashtable = New Hashtable
    Public BaseTextureSize As Integer = 64

    Public Sub SetQualityHints(ByRef 画面 As System.Drawing.Graphics)
        画面.CompositingQuality = CompositingQuality.HighSpeed
        画面.InterpolationMode = InterpolationMode.High
        画面.PixelOffsetMode = PixelOffsetMode.HighQuality
        画面.SmoothingMode = SmoothingMode.HighQuality
        画面.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
    End Sub
    ''' <summary>
    ''' Draws cached text with a one-pixel black outline. The key carries the font size but not the
    ''' family or style, so any font of that size shares the texture for the same text and colour.
    ''' </summary>
    Public Sub DrawOutlinedText(ByRef 画面 As System.Drawing.Graphics, _
                          ByVal 文章 As String, _
                          ByVal フォント As Font, _
                          ByVal 色 As Color, ByVal X As Integer, ByVal Y As Integer)

        Dim Index As String = "PSB:" & フォント.Size & "," & 色.R & "," & 色.G & "," & 色.B & "," & 色.A & "," & 文章

        Dim 文字文庫 As CachedTexture = Nothing
        If 文字参照.ContainsKey(Index) = False Then
            ' The width is font size x ShiftJisText.ByteCountShiftJis of the text + 10, and the
            ' height is size + 10. Size 12 with a count of 4 gives 58 x 22.
            Dim 字画像 As New Bitmap( _
            CInt(フォント.Size * ShiftJisText.ByteCountShiftJis(文章)) + 10, _
            CInt(フォント.Size + 10), _
            Imaging.PixelFormat.Format32bppArgb)
            ' Four black copies offset diagonally by one pixel, with the colour drawn on top, form
            ' the outline. The (1, 1) shift keeps the -1 offsets inside the bitmap.
            Dim 字画面 As Graphics = Graphics.FromImage(字画像)
            SetQualityHints(字画面)
            字画面.TranslateTransform(1, 1)
            字画面.DrawString(文章, フォント, Brushes.Black, -1, 1)
            字画面.DrawString(文章, フォント, Brushes.Black, 1, 1)
            字画面.DrawString(文章, フォント, Brushes.Black, -1, -1)
            字画面.DrawString(文章, フォント, Brushes.Black, 1, -1)
            Dim 字色 As New SolidBrush(色)
            字画面.DrawString(文章, フォント, 字色, 0, 0)
            字色.Dispose()
            字画面.Dispose()
            文字文庫.BuildTexture(字画像)
            字画像.Dispose()
            文字参照.Add(Index, 文字文庫)
            最終使用.Add(Index, GlobalData.FrameTicks)
        Else
            文字文庫 = CType(文字参照(Index), CachedTexture)
            最終使用(Index) = GlobalData.FrameTicks
        End If

        画面.TranslateTransform(X, Y)
        文字文庫.Brush.ResetTransform()
        画面.FillRectangle(文字文庫.Brush, New Rectangle(0, 0, 文字文庫.Width, 文字文庫.Height))
        画面.TranslateTransform(-X, -Y)
    End Sub
    ''' <summary>
    ''' Same as DrawOutlinedText, but the outline uses 縁色. The key includes 縁色's alpha but not 色's.
    ''' </summary>
    Public Sub DrawTwoToneOutlinedText(ByRef 画面 As System.Drawing.Graphics, _
                          ByVal 文章 As String, _
                          ByVal フォント As Font, _
                          ByVal 色 As Color, ByVal 縁色 As Color, ByVal X As Integer, ByVal Y As Integer)


        Dim Index As String = "PSB:" & フォント.Size & "," & 色.R & "," & 色.G & "," & 色.B & "," & 縁色.R & "," & 縁色.G & "," & 縁色.B & "," & 縁色.A & "," & 文章

        Dim 文字文庫 As CachedTexture = Nothing
        If 文字参照.ContainsKey(Index) = False Then
            Dim 字画像 As New Bitmap( _
            CInt(フォント.Size * ShiftJisText.ByteCountShiftJis(文章)) + 10, _
            CInt(フォント.Size + 10), _
            Imaging.PixelFormat.Format32bppArgb)
            Dim 字画面 As Graphics = Graphics.FromImage(字画像)
            SetQualityHints(字画面)
            字画面.TranslateTransform(1, 1)
            Dim 塗色 As New SolidBrush(縁色)
            字画面.DrawString(文章, フォント, 塗色, -1, 1)
            字画面.DrawString(文章, フォント, 塗色, 1, 1)
            字画面.DrawString(文章, フォント, 塗色, -1, -1)
            字画面.DrawString(文章, フォント, 塗色, 1, -1)
            Dim 字色 As New SolidBrush(色)
            字画面.DrawString(文章, フォント, 字色, 0, 0)
            塗色.Dispose()
            字色.Dispose()
            字画面.Dispose()
            文字文庫.BuildTexture(字画像)
            文字参照.Add(Index, 文字文庫)
            最終使用.Add(Index, GlobalData.FrameTicks)
        Else
            文字文庫 = CType(文字参照(Index), CachedTexture)
            最終使用(Index) = GlobalData.FrameTicks
        End If
        画面.TranslateTransform(X, Y)
        文字文庫.Brush.ResetTransform()
        画面.FillRectangle(文字文庫.Brush, New Rectangle(0, 0, 文字文庫.Width, 文字文庫.Height))
        画面.TranslateTransform(-X, -Y)
    End Sub
    ''' <summary>
    ''' A TextureBrush is anchored at the drawing origin, not at 枠's corner. The texture lines up with 枠 only
    ''' if the graphics is translated first, as the text methods do.
    ''' </summary>
    Public Sub FillTexturedRect(ByRef 画面 As System.Drawing.Graphics, _
                        ByRef 文字素材 As CachedTexture, _
                          ByRef 枠 As Rectangle)
        画面.FillRectangle(文字素材.Brush, _
                          枠.X, 枠.Y, 枠.Width, 枠.Height)
    End Sub

    ''' <summary>
    ''' Plain text in one colour, drawn straight onto 画面 without a cache or an outline.
    ''' </summary>
    Public Sub DrawText(ByRef 画面 As System.Drawing.Graphics, _
                          ByVal 文章 As String, _
                          ByVal フォント As Font, _
                          ByVal 色 As Color, ByVal X As Integer, ByVal Y As Integer)
        画面.DrawString(文章, フォント, New SolidBrush(色), X, Y)
    End Sub
    ''' <summary>
    ''' Draws the image stored under 鍵 (CreateCache, then StoreCachedImage) at 点, at its own size.
    ''' A key with no image draws nothing.
    ''' </summary>
    Public Sub DrawCached(ByRef 画面 As System.Drawing.Graphics, ByVal 鍵 As String, ByVal 点 As Point)
        If 文字参照.ContainsKey(鍵) = False Then Exit Sub
        最終使用(鍵) = GlobalData.FrameTicks
        DrawTexture(画面, CType(文字参照(鍵), CachedTexture), 点)
    End Sub
    ''' <summary>
    ''' Draws 文字文庫 with its top-left corner at 点, the way the text methods draw theirs. A texture
    ''' that was never built draws nothing.
    ''' </summary>
    Public Sub DrawTexture(ByRef 画面 As System.Drawing.Graphics, ByVal 文字文庫 As CachedTexture, ByVal 点 As Point)
        If 文字文庫.Brush Is Nothing Then Exit Sub
        画面.TranslateTransform(点.X, 点.Y)
        文字文庫.Brush.ResetTransform()
        画面.FillRectangle(文字文庫.Brush, New Rectangle(0, 0, 文字文庫.Width, 文字文庫.Height))
        画面.TranslateTransform(-点.X, -点.Y)
    End Sub

    Public Sub FillRect(ByRef 画面 As System.Drawing.Graphics, ByVal 色 As Color, ByVal 枠 As Rectangle)
        画面.FillRectangle(New SolidBrush(色), 枠)
    End Sub
    ''' <summary>
    ''' Fills 枠 with corners of radius 半径. A radius of 0 fills a plain rectangle.
    ''' </summary>
    Public Sub FillRoundedRect(ByRef 画面 As System.Drawing.Graphics, ByVal 枠 As Rectangle, ByVal 半径 As Integer, ByVal 色 As Color)
        If 半径 = 0 Then
            FillRect(画面, 色, 枠)
            Exit Sub
        End If
        画面.FillPath(New SolidBrush(色), 角丸(枠, 半径))
    End Sub
    ''' <summary>
    ''' Outlines 枠 with corners of radius 半径 and a pen 太さ wide. A width of 0 fills it instead.
    ''' </summary>
    Public Sub DrawRoundRect(ByRef 画面 As System.Drawing.Graphics, ByVal 枠 As Rectangle, ByVal 半径 As Integer, ByVal 太さ As Integer, ByVal 色 As Color)
        If 太さ = 0 Then
            FillRoundedRect(画面, 枠, 半径, 色)
            Exit Sub
        End If
        画面.DrawPath(New Pen(色, 太さ), 角丸(枠, 半径))
    End Sub
    Private Function 角丸(ByVal 枠 As Rectangle, ByVal 半径 As Integer) As GraphicsPath
        Dim 径 As Integer = 半径 * 2
        Dim 経路 As New GraphicsPath
        経路.AddArc(枠.X, 枠.Y, 径, 径, 180, 90)
        経路.AddArc(枠.Right - 径, 枠.Y, 径, 径, 270, 90)
        経路.AddArc(枠.Right - 径, 枠.Bottom - 径, 径, 径, 0, 90)
        経路.AddArc(枠.X, 枠.Bottom - 径, 径, 径, 90, 90)
        経路.CloseFigure()
        Return 経路
    End Function
    ''' <summary>
    ''' Outlines the ellipse in 枠 with a pen 太さ wide. A width of 0 fills it instead.
    ''' </summary>
    Public Sub DrawEllipse(ByRef 画面 As System.Drawing.Graphics, ByVal 枠 As Rectangle, ByVal 太さ As Integer, ByVal 色 As Color)
        If 太さ = 0 Then
            画面.FillEllipse(New SolidBrush(色), 枠)
        Else
            画面.DrawEllipse(New Pen(色, 太さ), 枠)
        End If
    End Sub
    ''' <summary>
    ''' DrawEllipse for each element in turn, so later ones are drawn over earlier ones.
    ''' </summary>
    Public Sub DrawEllipses(ByRef 画面 As System.Drawing.Graphics, ByVal 枠() As Rectangle, ByVal 太さ() As Integer, ByVal 色() As Color)
        For i As Integer = 0 To 枠.Length - 1
            DrawEllipse(画面, 枠(i), 太さ(i), 色(i))
        Next
    End Sub
    ''' <summary>
    ''' An arc 10 pixels wide, as thick as the middle band of the selection rings, from 開始 degrees
    ''' (0 is three o'clock, -90 the top) sweeping 角度 degrees clockwise.
    ''' </summary>
    Public Sub DrawArc(ByRef 画面 As System.Drawing.Graphics, ByVal 枠 As Rectangle, ByVal 開始 As Integer, ByVal 角度 As Integer, ByVal 色 As Color)
        画面.DrawArc(New Pen(色, 10), 枠, 開始, 角度)
    End Sub
    ''' <summary>
    ''' One line from each 始点(i) to 終点(i), all with the same pen.
    ''' </summary>
    Public Sub DrawLines(ByRef 画面 As System.Drawing.Graphics, ByVal 始点() As Point, ByVal 終点() As Point, ByVal 太さ As Integer, ByVal 色 As Color)
        Dim 線 As New Pen(色, 太さ)
        For i As Integer = 0 To 始点.Length - 1
            画面.DrawLine(線, 始点(i), 終点(i))
        Next
    End Sub
    ''' <summary>
    ''' A new 32-bit bitmap holding the pixels of 元 inside 枠, copied as they are.
    ''' </summary>
    Public Function CropBitmap(ByVal 元 As Bitmap, ByVal 枠 As Rectangle) As Bitmap
        Dim 切 As New Bitmap(枠.Width, 枠.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim 画切 As Graphics = Graphics.FromImage(切)
        画切.CompositingMode = CompositingMode.SourceCopy
        画切.DrawImage(元, New Rectangle(0, 0, 枠.Width, 枠.Height), 枠, GraphicsUnit.Pixel)
        Return 切
    End Function
    ''' <summary>
    ''' CropBitmap with a drop shadow: the crop's outline in GameSettings.ShadowColor, 影 pixels
    ''' right and down, under the crop itself. The result is 影 pixels wider and taller than 枠.
    ''' </summary>
    Public Function CropBitmapWithShadow(ByVal 元 As Bitmap, ByVal 枠 As Rectangle, ByVal 影 As Integer) As Bitmap
        Dim 切 As Bitmap = CropBitmap(元, 枠)
        Dim 結 As New Bitmap(枠.Width + 影, 枠.Height + 影, Imaging.PixelFormat.Format32bppArgb)
        ' Every pixel takes the shadow colour, and its alpha is scaled by the shadow's alpha.
        Dim 行列 As New Imaging.ColorMatrix(New Single()() { _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, CSng(ShadowColor.A / 255), 0}, _
            New Single() {CSng(ShadowColor.R / 255), CSng(ShadowColor.G / 255), CSng(ShadowColor.B / 255), 0, 1}})
        Dim 属性 As New Imaging.ImageAttributes
        属性.SetColorMatrix(行列)
        Dim 画結 As Graphics = Graphics.FromImage(結)
        画結.DrawImage(切, New Rectangle(影, 影, 枠.Width, 枠.Height), 0, 0, 枠.Width, 枠.Height, GraphicsUnit.Pixel, 属性)
        画結.DrawImage(切, New Rectangle(0, 0, 枠.Width, 枠.Height), 0, 0, 枠.Width, 枠.Height, GraphicsUnit.Pixel)
        Return 結
    End Function
    ''' <summary>
    ''' Sets every pixel of 表 to 色, alpha included.
    ''' </summary>
    Public Sub ClearBitmap(ByVal 表 As Bitmap, ByVal 色 As Color)
        Graphics.FromImage(表).Clear(色)
    End Sub
    ''' <summary>
    ''' A caption: 枠 filled with 背景色, and 文章 in 色 centred in it, in the 14-point bold gothic of
    ''' the map screen's text.
    ''' </summary>
    Public Sub DrawCaption(ByRef 画面 As System.Drawing.Graphics, ByVal 文章 As String, ByVal 色 As Color, ByVal 背景色 As Color, ByVal 枠 As Rectangle)
        FillRect(画面, 背景色, 枠)
        Dim 配置 As New StringFormat
        配置.Alignment = StringAlignment.Center
        配置.LineAlignment = StringAlignment.Center
        画面.DrawString(文章, New Font("ＭＳ ゴシック", 14, FontStyle.Bold), New SolidBrush(色), 枠, 配置)
    End Sub
    ''' <summary>
    ''' DrawRoundRect for each element in turn: 枠(i), 半径(i), 太さ(i) (0 fills), 色(i).
    ''' </summary>
    Public Sub DrawRoundRects(ByRef 画面 As System.Drawing.Graphics, ByVal 枠() As Rectangle, ByVal 半径() As Integer, ByVal 太さ() As Integer, ByVal 色() As Color)
        For i As Integer = 0 To 枠.Length - 1
            DrawRoundRect(画面, 枠(i), 半径(i), 太さ(i), 色(i))
        Next
    End Sub

    ''' <summary>
    ''' Starts a cache image the size of 枠 in 作成中画像 and returns its Graphics. The image is kept only
    ''' once StoreCachedImage is called with its key.
    ''' </summary>
    Public Function CreateCache(ByVal 枠 As Rectangle) As Graphics
        作成中画像 = New Bitmap(枠.Width, 枠.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim 作成中画面 As Graphics = Graphics.FromImage(作成中画像)
        SetQualityHints(作成中画面)
        Return 作成中画面
    End Function
    ''' <summary>
    ''' CreateCache with a square twice BaseTextureSize across, room for a 64-pixel badge with its
    ''' 10-pixel margins.
    ''' </summary>
    Public Function BeginCachedImage() As Graphics
        Return CreateCache(New Rectangle(0, 0, BaseTextureSize * 2, BaseTextureSize * 2))
    End Function
    ''' <summary>
    ''' Keeps the image in 作成中画像 under 鍵, replacing whatever the key held.
    ''' </summary>
    Public Sub StoreCachedImage(ByVal 鍵 As String)
        Dim 文字文庫 As CachedTexture = Nothing
        文字文庫.BuildTexture(作成中画像)
        文字参照(鍵) = 文字文庫
        最終使用(鍵) = GlobalData.FrameTicks
    End Sub
    Public Function HasCache(ByVal 鍵 As String) As Boolean
        Return 文字参照.ContainsKey(鍵)
    End Function
    ''' <summary>
    ''' Draws the image under 鍵 at 枠's corner, unscaled (DrawCached). Returns False, drawing nothing,
    ''' when the key holds no image.
    ''' </summary>
    Public Function DrawCachedImage(ByRef 画面 As System.Drawing.Graphics, ByVal 鍵 As String, ByVal 枠 As Rectangle) As Boolean
        If 文字参照.ContainsKey(鍵) = False Then Return False
        DrawCached(画面, 鍵, 枠.Location)
        Return True
    End Function
    ''' <summary>
    ''' Drops every cached image and text texture.
    ''' </summary>
    Public Sub Clear()
        文字参照.Clear()
        最終使用.Clear()
    End Sub
    ''' <summary>
    ''' Called once per frame. Every 寿命 ticks (前回整理 holds the tick of the last sweep) each entry
    ''' not used for more than 寿命 ticks is dropped; 削除候補 collects their keys, since a Hashtable
    ''' cannot be changed while it is being walked.
    ''' </summary>
    Public Sub DropStaleCache()
        If GlobalData.FrameTicks - 前回整理 < 寿命 Then Exit Sub
        前回整理 = GlobalData.FrameTicks
        For Each 鍵 As Object In 最終使用.Keys
            If 前回整理 - CLng(最終使用(鍵)) > 寿命 Then 削除候補(鍵) = 鍵
        Next
        For Each 鍵 As Object In 削除候補.Keys
            文字参照.Remove(鍵)
            最終使用.Remove(鍵)
        Next
        削除候補.Clear()
    End Sub

    Public Structure CachedTexture
        Public Brush As TextureBrush
        Public Width As Integer
        Public Height As Integer
        ''' <summary>
        ''' Clamp stops the texture from tiling past the bitmap. The stored size gives the rectangle
        ''' to fill.
        ''' </summary>
        Public Sub BuildTexture(ByRef 表 As Bitmap)
            Width = 表.Width
            Height = 表.Height
            Me.Brush = New TextureBrush( _
                Image:=表, _
                wrapMode:=WrapMode.Clamp, _
                dstRect:=New Rectangle(0, 0, Width, Height))
        End Sub
        Public Sub BuildTextureWithWrap(ByRef 表 As Bitmap, ByVal 詰め As System.Drawing.Drawing2D.WrapMode)
            Width = 表.Width
            Height = 表.Height
            Me.Brush = New TextureBrush( _
                Image:=表, _
                wrapMode:=詰め, _
                dstRect:=New Rectangle(0, 0, Width, Height))
        End Sub
    End Structure

    Public Structure BitmapGrid
        Public Frames() As Bitmap
        Public Columns As Integer
        Public Rows As Integer
        Public MassWidth As Integer '盤面横幅 pw
        Public MassHeight As Integer '盤面縦幅 ph
        ''' <summary>
        ''' Reads Frames.Length, so Frames must be set before this is called.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s(9) As String
            s(0) = "BMPLength: "
            s(1) = Frames.Length.ToString
            s(2) = " colLength: "
            s(3) = Columns.ToString
            s(4) = " rowLength: "
            s(5) = Rows.ToString
            s(6) = " massWidth:"
            s(7) = MassWidth.ToString
            s(8) = " massHeight:"
            s(9) = MassHeight.ToString
            Return String.Concat(s)
        End Function
    End Structure

#End Region

End Module
