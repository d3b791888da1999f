''' <summary>
''' Shows a status line and progress value; State repaints at once so new text appears even while a
''' long task holds the UI thread.
''' </summary>
Public Class frmProgress
    Public Sub State(ByVal Text As String)
        lblState.Text = Text
        Me.Refresh()
    End Sub

    Public Sub Progress(ByVal Percent As Integer)
        pbProgress.Value = Percent
    End Sub
End Class
