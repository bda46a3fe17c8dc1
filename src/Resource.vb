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
	''' shareId -1 marks an unused slot, and argument must be positive.
	''' </summary>
	Public Function IsValid() As Boolean
		'Resourceがuseされているか
		If shareId = -1 OrElse argument <= 0 Then Return False
		Return True
	End Function

End Structure
