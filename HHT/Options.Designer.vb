<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Options
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblBitmaps = New System.Windows.Forms.Label
        Me.txtBitmaps = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.ofdBitmaps = New System.Windows.Forms.OpenFileDialog
        Me.SuspendLayout()
        '
        'lblBitmaps
        '
        Me.lblBitmaps.Location = New System.Drawing.Point(12, 9)
        Me.lblBitmaps.Name = "lblBitmaps"
        Me.lblBitmaps.Size = New System.Drawing.Size(360, 16)
        Me.lblBitmaps.Text = "Bitmaps file for CE maps"
        '
        'txtBitmaps
        '
        Me.txtBitmaps.Location = New System.Drawing.Point(12, 28)
        Me.txtBitmaps.Name = "txtBitmaps"
        Me.txtBitmaps.Size = New System.Drawing.Size(280, 20)
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(297, 26)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.Text = "Browse"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(297, 56)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.Text = "Save"
        '
        'Options
        '
        Me.ClientSize = New System.Drawing.Size(384, 90)
        Me.Controls.Add(Me.lblBitmaps)
        Me.Controls.Add(Me.txtBitmaps)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Options"
        Me.Text = "Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblBitmaps As System.Windows.Forms.Label
    Friend WithEvents txtBitmaps As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents ofdBitmaps As System.Windows.Forms.OpenFileDialog
End Class
