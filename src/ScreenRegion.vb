''' <summary>
''' As a value type, a changed copy leaves the original bounds untouched.
''' </summary>
Structure ScreenRegion

	'上の基本価の場所 Rect
	Private regionId As Integer 'RectTransformName
	Private bounds As Rectangle

End Structure
