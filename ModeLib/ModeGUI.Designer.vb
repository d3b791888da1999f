Partial Class ModeGUI
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ZoomBar As System.Windows.Forms.HScrollBar
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents XBar As System.Windows.Forms.HScrollBar
    Friend WithEvents btnExportAll As System.Windows.Forms.Button
    Friend WithEvents btnInject As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ZBar As System.Windows.Forms.HScrollBar
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents modelInfoLabel As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents YBar As System.Windows.Forms.HScrollBar
    Friend WithEvents btnExportSingle As System.Windows.Forms.Button
    Friend WithEvents infoLabel As System.Windows.Forms.Label
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.XBar = New System.Windows.Forms.HScrollBar
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.modelInfoLabel = New System.Windows.Forms.Label
        Me.btnExportSingle = New System.Windows.Forms.Button
        Me.btnInject = New System.Windows.Forms.Button
        Me.infoLabel = New System.Windows.Forms.Label
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnExportAll = New System.Windows.Forms.Button
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.ZBar = New System.Windows.Forms.HScrollBar
        Me.YBar = New System.Windows.Forms.HScrollBar
        Me.ZoomBar = New System.Windows.Forms.HScrollBar
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'XBar
        '
        Me.XBar.Location = New System.Drawing.Point(16, 160)
        Me.XBar.Maximum = 360
        Me.XBar.Name = "XBar"
        Me.XBar.TabIndex = 0
        '
        'PictureBox1
        '
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.NoMove2D
        Me.PictureBox1.Location = New System.Drawing.Point(32, 208)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(256, 224)
        Me.PictureBox1.TabIndex = 2
        Me.PictureBox1.TabStop = False
        '
        'modelInfoLabel
        '
        Me.modelInfoLabel.Location = New System.Drawing.Point(8, 0)
        Me.modelInfoLabel.Name = "modelInfoLabel"
        Me.modelInfoLabel.Size = New System.Drawing.Size(64, 16)
        Me.modelInfoLabel.TabIndex = 4
        Me.modelInfoLabel.Text = "Model info:"
        '
        'btnExportSingle
        '
        Me.btnExportSingle.BackColor = System.Drawing.Color.Black
        Me.btnExportSingle.ForeColor = System.Drawing.Color.White
        Me.btnExportSingle.Location = New System.Drawing.Point(24, 128)
        Me.btnExportSingle.Name = "btnExportSingle"
        Me.btnExportSingle.Size = New System.Drawing.Size(80, 24)
        Me.btnExportSingle.TabIndex = 5
        Me.btnExportSingle.Text = "Export Model"
        '
        'btnInject
        '
        Me.btnInject.BackColor = System.Drawing.Color.Black
        Me.btnInject.ForeColor = System.Drawing.Color.White
        Me.btnInject.Location = New System.Drawing.Point(216, 128)
        Me.btnInject.Name = "btnInject"
        Me.btnInject.Size = New System.Drawing.Size(80, 24)
        Me.btnInject.TabIndex = 6
        Me.btnInject.Text = "Import Model"
        '
        'infoLabel
        '
        Me.infoLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.infoLabel.Location = New System.Drawing.Point(8, 16)
        Me.infoLabel.Name = "infoLabel"
        Me.infoLabel.Size = New System.Drawing.Size(304, 48)
        Me.infoLabel.TabIndex = 7
        '
        'ListBox1
        '
        Me.ListBox1.Location = New System.Drawing.Point(8, 88)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(304, 30)
        Me.ListBox1.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 16)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Sub-objects:"
        '
        'btnExportAll
        '
        Me.btnExportAll.BackColor = System.Drawing.Color.Black
        Me.btnExportAll.ForeColor = System.Drawing.Color.White
        Me.btnExportAll.Location = New System.Drawing.Point(128, 128)
        Me.btnExportAll.Name = "btnExportAll"
        Me.btnExportAll.Size = New System.Drawing.Size(64, 24)
        Me.btnExportAll.TabIndex = 10
        Me.btnExportAll.Text = "Export All"
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'ZBar
        '
        Me.ZBar.Location = New System.Drawing.Point(224, 160)
        Me.ZBar.Maximum = 360
        Me.ZBar.Name = "ZBar"
        Me.ZBar.TabIndex = 13
        '
        'YBar
        '
        Me.YBar.Location = New System.Drawing.Point(120, 160)
        Me.YBar.Maximum = 360
        Me.YBar.Name = "YBar"
        Me.YBar.TabIndex = 14
        '
        'ZoomBar
        '
        Me.ZoomBar.Location = New System.Drawing.Point(16, 184)
        Me.ZoomBar.Maximum = 5000
        Me.ZoomBar.Name = "ZoomBar"
        Me.ZoomBar.Size = New System.Drawing.Size(176, 16)
        Me.ZoomBar.TabIndex = 15
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Items.AddRange(New Object() {"Point", "Wireframe", "Solid", "Textured"})
        Me.ComboBox1.Location = New System.Drawing.Point(208, 184)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(96, 21)
        Me.ComboBox1.TabIndex = 16
        '
        'ModeGUI
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.ZoomBar)
        Me.Controls.Add(Me.YBar)
        Me.Controls.Add(Me.ZBar)
        Me.Controls.Add(Me.btnExportAll)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.infoLabel)
        Me.Controls.Add(Me.btnInject)
        Me.Controls.Add(Me.btnExportSingle)
        Me.Controls.Add(Me.modelInfoLabel)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.XBar)
        Me.Name = "ModeGUI"
        Me.Size = New System.Drawing.Size(328, 448)
        Me.ResumeLayout(False)

    End Sub

End Class
