''' <summary>
''' Lets the user choose a map file path: loading fills the text box from GetPath, Browse replaces
''' it with a chosen bitmaps.map or other .map file unless cancelled, and Save passes the text to
''' SetPath and closes.
''' </summary>
Public Class Options
    Private Sub Options_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtBitmaps.Text = HHT_Functions.GetPath()
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ofdBitmaps.Filter = "Bitmaps File (bitmaps.map)|bitmaps.map|Halo Map File (*.map)|*.map"
        If ofdBitmaps.ShowDialog = DialogResult.Cancel Then Exit Sub
        txtBitmaps.Text = ofdBitmaps.FileName
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        HHT_Functions.SetPath(txtBitmaps.Text)
        Me.Close()
    End Sub
End Class
