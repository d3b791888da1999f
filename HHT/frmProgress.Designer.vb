<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblState = New System.Windows.Forms.Label
        Me.pbProgress = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lblState
        '
        Me.lblState.Location = New System.Drawing.Point(12, 9)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(296, 20)
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(12, 34)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(296, 20)
        '
        'frmProgress
        '
        Me.ClientSize = New System.Drawing.Size(320, 66)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblState)
        Me.Controls.Add(Me.pbProgress)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmProgress"
        Me.Text = "Rebuilding"
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
End Class
