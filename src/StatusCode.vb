Structure StatusCode
	'クライアントにおけるユーザー入力関連
	Friend Primary As Integer	'スレッドID
	Friend Secondary As Integer	'レスID
	Friend Tertiary As Integer	'アクションSTATE

	Public Const [Single] As Integer = 1
	Public Const [Double] As Integer = 2
	Public Const Triple As Integer = 3
	Public Const Quad As Integer = 4
	''' <summary>
	''' Unset equals 0, the value every new Integer field starts with.
	''' </summary>
	Public Const Unset As Integer = 0
End Structure
