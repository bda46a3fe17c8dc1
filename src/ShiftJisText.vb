Module ShiftJisText

	''' <summary>
	''' Counts are Shift-JIS bytes, so each double-byte character counts as 2.
	''' </summary>
	Public Function LeftShiftJis(ByVal text As String, ByVal byteCount As Integer) As String
		'文字をByte単位で見て先頭からbyteCountByte分返す
		Return MidShiftJis(text, 1, byteCount)
	End Function

	''' <summary>
	''' start is 1-based; start 1 returns the whole text.
	''' </summary>
	Public Function FromShiftJis(ByVal text As String, ByVal start As Integer) As String
		'文字をByte単位で見てstartByte目以降を返す
		Dim bytes() As Byte
		Dim sjis As Text.Encoding
		sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
		bytes = sjis.GetBytes(text)
		Return sjis.GetString(bytes, start - 1, bytes.Length - start + 1)
	End Function

	Public Function MidShiftJis(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
		'文字をByte単位で見てstartByte目からlengthByte分返す
		Dim bytes() As Byte
		Dim sjis As Text.Encoding
		sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
		bytes = sjis.GetBytes(text)
		' Length is clamped to the bytes left: "abcd", start 2, length 9 returns "bcd".
		If bytes.Length - start + 1 <= length Then length = bytes.Length - start + 1
		' start must lie between 1 and the byte count plus 1, or GetString throws.
		Return sjis.GetString(bytes, start - 1, length)
	End Function

	Public Function RightShiftJis(ByVal text As String, ByVal byteCount As Integer) As String
		'文字をByte単位で見て後ろからbyteCountByte分返す
		Dim bytes() As Byte
		Dim sjis As Text.Encoding
		sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
		bytes = sjis.GetBytes(text)
		' A count past the end returns the whole text.
		If bytes.Length <= byteCount Then byteCount = bytes.Length
		Return sjis.GetString(bytes, bytes.Length - byteCount, byteCount)
	End Function

	Public Function ByteCountShiftJis(ByVal text As String) As Integer
		Return System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(text)
	End Function

End Module

''' One effect slot: a sprite or text effect counting down its frames as it moves.
Structure TargetInfo
	Private effectId As Integer			'エフェクトID
	Private effectCategory As Integer		'固定のフレーム番号 (向きなど)
	Private effectText As String			'表示する文字
	Private framesLeft As Integer			'残りフレーム数
	Private totalFrames As Integer			'全フレーム数
	Private startPosition As Point		'開始座標
	Private displayPosition As Point	'表示座標
	Private velocity As Point			'1フレームの移動量(×100)

	''' <summary>
	''' Starts a sprite effect: framesLeft counts the frames left from duration down, and
	''' totalFrames keeps duration. Velocity is in hundredths of a pixel per frame, so (0, -200)
	''' moves 2 pixels up each frame. Id -1 with duration 0 leaves the slot unused.
	''' </summary>
	Public Sub Start(ByVal id As Integer, ByVal category As Integer, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point)
		effectId = id
		effectCategory = category
		effectText = ""
		framesLeft = duration
		totalFrames = duration
		startPosition = origin
		displayPosition = origin
		Me.velocity = velocity
	End Sub

	''' <summary>
	''' Starts a text effect, a number or a balloon, with the same countdown and movement.
	''' </summary>
	Public Sub Start(ByVal id As Integer, ByVal text As String, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point)
		Start(id, 0, duration, origin, velocity)
		effectText = text
	End Sub

	Public Sub Clear()
		effectId = -1
		framesLeft = 0
	End Sub

	Public Function GetIndex() As Integer
		Return effectId
	End Function

	Public Function GetCategory() As Integer
		Return effectCategory
	End Function

	Public Function GetCount() As Integer
		Return totalFrames
	End Function

	Public Function GetPosition() As Point
		Return displayPosition
	End Function

	''' <summary>
	''' Frames left; it equals GetCount() on the first frame and is 1 on the last.
	''' </summary>
	Public Function GetFrame() As Integer
		Return framesLeft
	End Function

	Public Function GetText() As String
		Return effectText
	End Function

	''' <summary>
	''' One frame of the effect: the frames left drop by one and the position is set to the
	''' origin plus velocity / 100 for every frame passed. Returns False once no frame is left,
	''' and the slot is then unused (IsValid False).
	''' </summary>
	Public Function StepFrame() As Boolean
		framesLeft -= 1
		Dim passed As Integer = totalFrames - framesLeft
		displayPosition = New Point(startPosition.X + velocity.X * passed \ 100, startPosition.Y + velocity.Y * passed \ 100)
		Return framesLeft > 0
	End Function

	''' <summary>
	''' effectId -1 marks an unused slot, and framesLeft must be positive.
	''' </summary>
	Public Function IsValid() As Boolean
		'スロットが使用中か
		If effectId = -1 OrElse framesLeft <= 0 Then Return False
		Return True
	End Function

End Structure
