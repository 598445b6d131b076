''' <summary>
''' Shows build progress by setting the bar and repainting it at once.
''' </summary>
Public Class Form2

    Public Sub Percent(ByVal x As Integer)
        ProgressBar1.Value = x
        ProgressBar1.Refresh()
    End Sub

End Class
