Partial Class Injector
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents OFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents FBD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents pnlCan As System.Windows.Forms.Panel
    Friend WithEvents trwfiles As System.Windows.Forms.TreeView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents trvFiles As System.Windows.Forms.TreeView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblSize As System.Windows.Forms.Label
    Friend WithEvents btInject As System.Windows.Forms.Button
    Friend WithEvents btUse As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Injector))
        Me.OFD = New System.Windows.Forms.OpenFileDialog
        Me.btnOpen = New System.Windows.Forms.Button
        Me.FBD = New System.Windows.Forms.FolderBrowserDialog
        Me.pnlCan = New System.Windows.Forms.Panel
        Me.Label3 = New System.Windows.Forms.Label
        Me.btUse = New System.Windows.Forms.Button
        Me.btInject = New System.Windows.Forms.Button
        Me.lblSize = New System.Windows.Forms.Label
        Me.trwfiles = New System.Windows.Forms.TreeView
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblStatus = New System.Windows.Forms.Label
        Me.trvFiles = New System.Windows.Forms.TreeView
        Me.Label2 = New System.Windows.Forms.Label
        Me.pnlCan.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OFD
        '
        Me.OFD.Filter = "Meta File|*.meta"
        '
        'btnOpen
        '
        Me.btnOpen.BackColor = System.Drawing.Color.White
        Me.btnOpen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOpen.ForeColor = System.Drawing.Color.Black
        Me.btnOpen.Location = New System.Drawing.Point(8, 424)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(320, 24)
        Me.btnOpen.TabIndex = 1
        Me.btnOpen.Text = "Open Base Folder and File"
        '
        'FBD
        '
        Me.FBD.RootFolder = System.Environment.SpecialFolder.DesktopDirectory
        '
        'pnlCan
        '
        Me.pnlCan.BackColor = System.Drawing.Color.White
        Me.pnlCan.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlCan.Controls.Add(Me.Label3)
        Me.pnlCan.Controls.Add(Me.btUse)
        Me.pnlCan.Controls.Add(Me.btInject)
        Me.pnlCan.Controls.Add(Me.lblSize)
        Me.pnlCan.Controls.Add(Me.trwfiles)
        Me.pnlCan.Location = New System.Drawing.Point(352, 8)
        Me.pnlCan.Name = "pnlCan"
        Me.pnlCan.Size = New System.Drawing.Size(336, 456)
        Me.pnlCan.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Black
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(336, 16)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "File To Overwrite or Use"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btUse
        '
        Me.btUse.BackColor = System.Drawing.Color.White
        Me.btUse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btUse.ForeColor = System.Drawing.Color.Black
        Me.btUse.Location = New System.Drawing.Point(176, 424)
        Me.btUse.Name = "btUse"
        Me.btUse.Size = New System.Drawing.Size(128, 24)
        Me.btUse.TabIndex = 4
        Me.btUse.Text = "Use Selected"
        '
        'btInject
        '
        Me.btInject.BackColor = System.Drawing.Color.White
        Me.btInject.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btInject.ForeColor = System.Drawing.Color.Black
        Me.btInject.Location = New System.Drawing.Point(24, 424)
        Me.btInject.Name = "btInject"
        Me.btInject.Size = New System.Drawing.Size(128, 24)
        Me.btInject.TabIndex = 3
        Me.btInject.Text = "Inject Here"
        '
        'lblSize
        '
        Me.lblSize.Location = New System.Drawing.Point(0, 392)
        Me.lblSize.Name = "lblSize"
        Me.lblSize.Size = New System.Drawing.Size(328, 32)
        Me.lblSize.TabIndex = 2
        Me.lblSize.Text = "Nothing Selected"
        Me.lblSize.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'trwfiles
        '
        Me.trwfiles.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trwfiles.ImageIndex = -1
        Me.trwfiles.Location = New System.Drawing.Point(8, 24)
        Me.trwfiles.Name = "trwfiles"
        Me.trwfiles.SelectedImageIndex = -1
        Me.trwfiles.Size = New System.Drawing.Size(320, 368)
        Me.trwfiles.Sorted = True
        Me.trwfiles.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lblStatus)
        Me.Panel1.Controls.Add(Me.trvFiles)
        Me.Panel1.Controls.Add(Me.btnOpen)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(8, 8)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(336, 456)
        Me.Panel1.TabIndex = 4
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(8, 392)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(320, 32)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "This Item Replaces or Uses: Nothing"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'trvFiles
        '
        Me.trvFiles.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trvFiles.ImageIndex = -1
        Me.trvFiles.Location = New System.Drawing.Point(8, 24)
        Me.trvFiles.Name = "trvFiles"
        Me.trvFiles.PathSeparator = "|"
        Me.trvFiles.SelectedImageIndex = -1
        Me.trvFiles.Size = New System.Drawing.Size(320, 368)
        Me.trvFiles.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Black
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(336, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Files To Inject"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Injector
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(696, 472)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlCan)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Injector"
        Me.Text = "Recursive Injection"
        Me.pnlCan.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
