<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmABout
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run here, or lblName stays Nothing and the form shows nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblName = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Name = "lblName"
        Me.lblName.Text = "Halo Hacker Tools v5"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmABout
        '
        Me.ClientSize = New System.Drawing.Size(260, 90)
        Me.Controls.Add(Me.lblName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmABout"
        Me.Text = "About"
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents lblName As System.Windows.Forms.Label
End Class
