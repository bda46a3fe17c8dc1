Structure StatusCode
	'ステージのマーカー
	Friend CellX As Integer	'セルX
	Friend CellY As Integer	'セルY
	Friend Kind As Integer	'種類 (1 拠点, 2 線, 3 対象, 4 護衛, 0 なし)

	Public Const [Single] As Integer = 1
	Public Const [Double] As Integer = 2
	Public Const Triple As Integer = 3
	Public Const Quad As Integer = 4
	''' <summary>
	''' Unset equals 0, the value every new Integer field starts with.
	''' </summary>
	Public Const Unset As Integer = 0
End Structure
