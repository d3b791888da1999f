<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.cmdOpenfrm = New System.Windows.Forms.Button()
        Me.cmdopenfrm2 = New System.Windows.Forms.Button()
        Me.cmdopenfrm3 = New System.Windows.Forms.Button()
        Me.cmdopenfrmsetup = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdOpenfrm
        '
        Me.cmdOpenfrm.Location = New System.Drawing.Point(-2, 0)
        Me.cmdOpenfrm.Name = "cmdOpenfrm"
        Me.cmdOpenfrm.Size = New System.Drawing.Size(75, 23)
        Me.cmdOpenfrm.TabIndex = 0
        Me.cmdOpenfrm.Text = "AI"
        '
        'cmdopenfrm2
        '
        Me.cmdopenfrm2.Location = New System.Drawing.Point(-2, 30)
        Me.cmdopenfrm2.Name = "cmdopenfrm2"
        Me.cmdopenfrm2.Size = New System.Drawing.Size(75, 23)
        Me.cmdopenfrm2.TabIndex = 1
        Me.cmdopenfrm2.Text = "PMI"
        '
        'cmdopenfrm3
        '
        Me.cmdopenfrm3.Location = New System.Drawing.Point(-2, 60)
        Me.cmdopenfrm3.Name = "cmdopenfrm3"
        Me.cmdopenfrm3.Size = New System.Drawing.Size(75, 23)
        Me.cmdopenfrm3.TabIndex = 2
        Me.cmdopenfrm3.Text = "Rain/Snow"
        '
        'cmdopenfrmsetup
        '
        Me.cmdopenfrmsetup.Location = New System.Drawing.Point(495, 443)
        Me.cmdopenfrmsetup.Name = "cmdopenfrmsetup"
        Me.cmdopenfrmsetup.Size = New System.Drawing.Size(75, 23)
        Me.cmdopenfrmsetup.TabIndex = 3
        Me.cmdopenfrmsetup.Text = "Setup"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(569, 478)
        Me.Controls.Add(Me.cmdopenfrmsetup)
        Me.Controls.Add(Me.cmdopenfrm3)
        Me.Controls.Add(Me.cmdopenfrm2)
        Me.Controls.Add(Me.cmdOpenfrm)
        Me.Name = "Form1"
        Me.Text = "[Nightfall]'s Tutorials"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOpenfrm As System.Windows.Forms.Button
    Friend WithEvents cmdopenfrm2 As System.Windows.Forms.Button
    Friend WithEvents cmdopenfrm3 As System.Windows.Forms.Button
    Friend WithEvents cmdopenfrmsetup As System.Windows.Forms.Button

End Class
