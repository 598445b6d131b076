''' <summary>
''' Shows build progress; Percent sets the bar and redraws it immediately.
''' </summary>
Public Class Form2
Public Sub Percent(ByVal x As Integer)
	ProgressBar1.Value = x
	ProgressBar1.Refresh()
End Sub
End Class
