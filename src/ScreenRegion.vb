''' <summary>
''' As a value type, a changed copy leaves the original bounds untouched.
''' </summary>
Structure ScreenRegion

	'この領域が応える画面 (キャンバスの Tag)
	Private screenId As Integer
	Private bounds As Rectangle

	Public Sub SetBounds(ByVal rect As Rectangle)
		bounds = rect
	End Sub

	''' <summary>
	''' The style is the screen id (the canvas Tag) the region answers to in IsPressed.
	''' </summary>
	Public Sub SetStyle(ByVal style As Integer)
		screenId = style
	End Sub

	Public Function GetBounds() As Rectangle
		Return bounds
	End Function

	''' <summary>
	''' Rectangle.Contains: the right and bottom edges are outside.
	''' </summary>
	Public Function HitTest(ByVal pt As Point) As Boolean
		Return bounds.Contains(pt)
	End Function

	''' <summary>
	''' True when the point is inside and was reported by the screen this region belongs to.
	''' </summary>
	Public Function IsPressed(ByVal pt As Point, ByVal style As Integer) As Boolean
		Return screenId = style AndAlso bounds.Contains(pt)
	End Function

End Structure
