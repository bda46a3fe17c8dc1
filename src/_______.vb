Imports System.Drawing.Drawing2D
Friend Structure RectHolder
    Public Bounds As Rectangle
    Public Sub SetBounds(ByVal rect As Rectangle)
        Me.Bounds = rect
    End Sub
End Structure

Module TextEffects

#Region "文字表示"

    ''' <summary>
    ''' 文字参照 maps a cache key to its drawn texture. 文字表示 maps the same key to the tick of its last
    ''' use.
    ''' </summary>
    Private 文字参照 As Hashtable = New Hashtable
    Private 文字表示 As Hashtable = New Hashtable
    Private 雫 As New Bitmap(1, 1)
    Private 寿命 As Long = 5 * 60
    Private 録終 As Long = 0
    Private 文字予備 As Hashtable = New Hashtable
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
            Dim 以字 As New Bitmap( _
            CInt(フォント.Size * ShiftJisText.ByteCountShiftJis(文章)) + 10, _
            CInt(フォント.Size + 10), _
            Imaging.PixelFormat.Format32bppArgb)
            ' Four black copies offset diagonally by one pixel, with the colour drawn on top, form
            ' the outline. The (1, 1) shift keeps the -1 offsets inside the bitmap.
            Dim 画文 As Graphics = Graphics.FromImage(以字)
            SetQualityHints(画文)
            画文.TranslateTransform(1, 1)
            画文.DrawString(文章, フォント, Brushes.Black, -1, 1)
            画文.DrawString(文章, フォント, Brushes.Black, 1, 1)
            画文.DrawString(文章, フォント, Brushes.Black, -1, -1)
            画文.DrawString(文章, フォント, Brushes.Black, 1, -1)
            画文.DrawString(文章, フォント, New SolidBrush(色), 0, 0)
            文字文庫.BuildTexture(以字)
            文字参照.Add(Index, 文字文庫)
            文字表示.Add(Index, GlobalData.StartTicks)
        Else
            文字文庫 = CType(文字参照(Index), CachedTexture)
            文字表示(Index) = GlobalData.StartTicks
        End If

        画面.TranslateTransform(X, Y)
        画面.FillRectangle(文字文庫.Brush, New Rectangle(0, 0, 文字文庫.Width, 文字文庫.Height))
        画面.TranslateTransform(-X, -Y)
    End Sub
    ''' <summary>
    ''' Same as DrawOutlinedText, but the outline uses 色表. The key includes 色表's alpha but not 色's.
    ''' </summary>
    Public Sub DrawTwoToneOutlinedText(ByRef 画面 As System.Drawing.Graphics, _
                          ByVal 文章 As String, _
                          ByVal フォント As Font, _
                          ByVal 色 As Color, ByVal 色表 As Color, ByVal X As Integer, ByVal Y As Integer)


        Dim Index As String = "PSB:" & フォント.Size & "," & 色.R & "," & 色.G & "," & 色.B & "," & 色表.R & "," & 色表.G & "," & 色表.B & "," & 色表.A & "," & 文章

        Dim 文字文庫 As CachedTexture = Nothing
        If 文字参照.ContainsKey(Index) = False Then
            Dim 以字 As New Bitmap( _
            CInt(フォント.Size * ShiftJisText.ByteCountShiftJis(文章)) + 10, _
            CInt(フォント.Size + 10), _
            Imaging.PixelFormat.Format32bppArgb)
            Dim 画文 As Graphics = Graphics.FromImage(以字)
            SetQualityHints(画文)
            画文.TranslateTransform(1, 1)
            Dim 塗色 As New SolidBrush(色表)
            画文.DrawString(文章, フォント, 塗色, -1, 1)
            画文.DrawString(文章, フォント, 塗色, 1, 1)
            画文.DrawString(文章, フォント, 塗色, -1, -1)
            画文.DrawString(文章, フォント, 塗色, 1, -1)
            画文.DrawString(文章, フォント, New SolidBrush(色), 0, 0)
            文字文庫.BuildTexture(以字)
            文字参照.Add(Index, 文字文庫)
            文字表示.Add(Index, GlobalData.StartTicks)
        Else
            文字文庫 = CType(文字参照(Index), CachedTexture)
            文字表示(Index) = GlobalData.StartTicks
        End If
        画面.TranslateTransform(X, Y)
        画面.FillRectangle(文字文庫.Brush, New Rectangle(0, 0, 文字文庫.Width, 文字文庫.Height))
        画面.TranslateTransform(-X, -Y)
    End Sub
    ''' <summary>
    ''' A TextureBrush is anchored at the drawing origin, not at 点. The texture lines up with 点 only
    ''' if the graphics is translated first, as the text methods do.
    ''' </summary>
    Public Sub FillTexturedRect(ByRef 画面 As System.Drawing.Graphics, _
                        ByRef 文字素材 As CachedTexture, _
                          ByRef 点 As Rectangle)
        画面.FillRectangle(文字素材.Brush, _
                          点.X, 点.Y, 点.Width, 点.Height)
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
