''' A form's windowed look, kept for switching out of full screen.
Structure WindowLayout
	''' <summary>
	''' A new layout is Normal state, None border and empty size.
	''' </summary>
	Public WindowState As FormWindowState	'state
	Public BorderStyle As FormBorderStyle	'style
	Public WindowSize As Size				'size

	''' <summary>
	''' Records the form's windowed look (state, border and client size) for ApplyLayout.
	''' </summary>
	Public Sub CaptureLayout(ByVal frm As Form)
		WindowState = frm.WindowState
		BorderStyle = frm.FormBorderStyle
		WindowSize = frm.ClientSize
	End Sub

	''' <summary>
	''' With the full-screen setting (UseFullScreen) the form loses its border, is maximised and
	''' the panel is centred in it. Otherwise the recorded state, border and client size come back
	''' and the panel sits at 0,0.
	''' </summary>
	Public Sub ApplyLayout(ByVal frm As Form, ByVal panel As Panel)
		If GlobalData.ActiveSession.UseFullScreen Then
			frm.FormBorderStyle = FormBorderStyle.None
			frm.WindowState = FormWindowState.Maximized
			panel.Location = New Point((frm.ClientSize.Width - panel.Width) \ 2, (frm.ClientSize.Height - panel.Height) \ 2)
			GlobalData.IsFullscreen = True
		Else
			frm.WindowState = WindowState
			frm.FormBorderStyle = BorderStyle
			frm.ClientSize = WindowSize
			panel.Location = New Point(0, 0)
			GlobalData.IsFullscreen = False
		End If
	End Sub

	''' <summary>
	''' The working area of the screen the form is on.
	''' </summary>
	Public Function GetScreenArea(ByVal frm As Form) As Rectangle
		Return Screen.FromControl(frm).WorkingArea
	End Function

	''' <summary>
	''' The location that centres the form in its screen's working area.
	''' </summary>
	Public Function GetCenterPosition(ByVal frm As Form) As Point
		Dim area As Rectangle = GetScreenArea(frm)
		Return New Point(area.X + (area.Width - frm.Width) \ 2, area.Y + (area.Height - frm.Height) \ 2)
	End Function
End Structure
