''' <summary>
''' Shows mesh-building progress as a bar that is repainted immediately on each update.
''' </summary>
Public Class Form2

    ' 進捗状況作成
    Sub Percent(ByVal x As Integer)
        ProgressBar1.Value = x
        ProgressBar1.Refresh()
    End Sub

End Class
