<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ai_menu
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOpenfrm = New System.Windows.Forms.Button()
        Me.cmdopenfrm2 = New System.Windows.Forms.Button()
        Me.cmdopenfrm3 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdOpenfrm
        '
        Me.cmdOpenfrm.Location = New System.Drawing.Point(3, 3)
        Me.cmdOpenfrm.Name = "cmdOpenfrm"
        Me.cmdOpenfrm.Size = New System.Drawing.Size(150, 23)
        Me.cmdOpenfrm.TabIndex = 0
        Me.cmdOpenfrm.Text = "Adding AI"
        '
        'cmdopenfrm2
        '
        Me.cmdopenfrm2.Location = New System.Drawing.Point(3, 33)
        Me.cmdopenfrm2.Name = "cmdopenfrm2"
        Me.cmdopenfrm2.Size = New System.Drawing.Size(150, 23)
        Me.cmdopenfrm2.TabIndex = 1
        Me.cmdopenfrm2.Text = "Respawning AI"
        '
        'cmdopenfrm3
        '
        Me.cmdopenfrm3.Location = New System.Drawing.Point(3, 63)
        Me.cmdopenfrm3.Name = "cmdopenfrm3"
        Me.cmdopenfrm3.Size = New System.Drawing.Size(150, 23)
        Me.cmdopenfrm3.TabIndex = 2
        Me.cmdopenfrm3.Text = "Naming AI"
        '
        'ai_menu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(159, 96)
        Me.Controls.Add(Me.cmdopenfrm3)
        Me.Controls.Add(Me.cmdopenfrm2)
        Me.Controls.Add(Me.cmdOpenfrm)
        Me.ForeColor = System.Drawing.Color.Red
        Me.Name = "ai_menu"
        Me.Text = "AI Menu"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOpenfrm As System.Windows.Forms.Button
    Friend WithEvents cmdopenfrm2 As System.Windows.Forms.Button
    Friend WithEvents cmdopenfrm3 As System.Windows.Forms.Button
End Class
