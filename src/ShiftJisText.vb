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

''' Resource
Structure TargetInfo
	Private shareId As Integer			'参照共有id
	Private resourceId As Integer		'ResourceID
	Private fileName As String			'Filename
	Private argument As Integer			'Argument
	Private manner As Integer			'Manner
	Private storePosition As Point		'Resource_image保存座標
	Private displayPosition As Point	'Window_image表示座標
	Private velocity As Point			'1フレームの移動量(×100)

	''' <summary>
	''' Starts a sprite effect: argument counts the frames left from duration down, and
	''' manner keeps duration. Velocity is in hundredths of a pixel per frame, so (0, -200)
	''' moves 2 pixels up each frame. Id -1 with duration 0 leaves the slot unused.
	''' </summary>
	Public Sub Start(ByVal id As Integer, ByVal category As Integer, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point)
		shareId = id
		resourceId = category
		fileName = ""
		argument = duration
		manner = duration
		storePosition = origin
		displayPosition = origin
		Me.velocity = velocity
	End Sub

	''' <summary>
	''' Starts a text effect, a number or a balloon, with the same countdown and movement.
	''' </summary>
	Public Sub Start(ByVal id As Integer, ByVal text As String, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point)
		Start(id, 0, duration, origin, velocity)
		fileName = text
	End Sub

	Public Sub Clear()
		shareId = -1
		argument = 0
	End Sub

	Public Function GetIndex() As Integer
		Return shareId
	End Function

	Public Function GetCategory() As Integer
		Return resourceId
	End Function

	Public Function GetCount() As Integer
		Return manner
	End Function

	Public Function GetPosition() As Point
		Return displayPosition
	End Function

	''' <summary>
	''' Frames left; it equals GetCount() on the first frame and is 1 on the last.
	''' </summary>
	Public Function GetFrame() As Integer
		Return argument
	End Function

	Public Function GetText() As String
		Return fileName
	End Function

	''' <summary>
	''' One frame of the effect: the frames left drop by one and the position is set to the
	''' origin plus velocity / 100 for every frame passed. Returns False once no frame is left,
	''' and the slot is then unused (IsValid False).
	''' </summary>
	Public Function IsPersistent() As Boolean
		argument -= 1
		Dim passed As Integer = manner - argument
		displayPosition = New Point(storePosition.X + velocity.X * passed \ 100, storePosition.Y + velocity.Y * passed \ 100)
		Return argument > 0
	End Function

	''' <summary>
	''' shareId -1 marks an unused slot, and argument must be positive.
	''' </summary>
	Public Function IsValid() As Boolean
		'Resourceがuseされているか
		If shareId = -1 OrElse argument <= 0 Then Return False
		Return True
	End Function

End Structure
