''' <summary>
''' Holds a position, a level and a charge that counts down from a maximum, read from one
''' comma-separated line. Tick spends one unit per call and reports when the charge runs out. Refill
''' sets the charge to full, and Drain sets it to zero.
''' </summary>
Structure ChargeCounter
	Friend PosX As Integer		'座標X
	Friend PosY As Integer							'Y
	Friend Level As Integer							'レベル
	Friend Charge As Integer						'現在の遺志力
	Friend ChargeMax As Integer						'最大遺志力
	Friend IsLoaded As Boolean	'Available
	Friend Bonus As Integer                         '召喚先のポイント番号 (SlotGroup5)

	Friend Sub New(ByVal line As String)
		'独自の必殺技遺志力をロード
		Dim parts() As String
		parts = Split(line, ",")
		' With fewer than four fields every field stays 0 and IsLoaded stays False. A field that
		' fails to parse becomes 0. For example, "3,4,2,5" gives Charge 5 and Bonus 0.
		If parts.Length >= 4 Then
			Integer.TryParse(parts(0), PosX)
			Integer.TryParse(parts(1), PosY)
			Integer.TryParse(parts(2), Level)
			Integer.TryParse(parts(3), ChargeMax)
			Charge = ChargeMax
			If parts.Length >= 5 Then Integer.TryParse(parts(4), Bonus) Else Bonus = 0
			IsLoaded = True
		End If
	End Sub

	Friend Sub Refill()
		'遺志力を完全回復
		Charge = ChargeMax
		IsLoaded = True
	End Sub

	Friend Sub Drain()
		'遺志力をゼロにする
		Charge = 0
	End Sub

	Friend Function Tick() As Boolean
		'遺志力を消費
		Charge -= 1
		' With ChargeMax 3, successive calls return False, False, True, and the charge is back at
		' 3. The <= also catches a drained charge or a zero maximum.
		If Charge <= 0 Then
			Charge = ChargeMax
			Return True
		End If
		Return False
	End Function

	Friend Function Describe() As String
		Return "{X=" & PosX.ToString & " Y=" & PosY.ToString & " Level=" & Level.ToString & _
				" ChargeMax=" & ChargeMax.ToString & " Charge=" & Charge.ToString & "}"
	End Function
End Structure
