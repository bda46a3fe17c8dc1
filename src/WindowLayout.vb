''' Information
Structure WindowLayout
	''' <summary>
	''' A new layout is Normal state, None border and empty size.
	''' </summary>
	Public WindowState As FormWindowState	'state
	Public BorderStyle As FormBorderStyle	'style
	Public WindowSize As Size				'size
End Structure
