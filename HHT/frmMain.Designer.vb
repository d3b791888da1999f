Imports System.IO
Imports Functions.Module1
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuOpen = New System.Windows.Forms.MenuItem
        Me.mnuClose = New System.Windows.Forms.MenuItem
        Me.mnuSep = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mmuMain = New System.Windows.Forms.MainMenu
        Me.mnuTools = New System.Windows.Forms.MenuItem
        Me.itmCompress = New System.Windows.Forms.MenuItem
        Me.itmAdjust = New System.Windows.Forms.MenuItem
        Me.itmInternalName = New System.Windows.Forms.MenuItem
        Me.mnuToolsSep1 = New System.Windows.Forms.MenuItem
        Me.itmAddTag = New System.Windows.Forms.MenuItem
        Me.itmBE = New System.Windows.Forms.MenuItem
        Me.itmRebuild = New System.Windows.Forms.MenuItem
        Me.mnuToolsSep2 = New System.Windows.Forms.MenuItem
        Me.itmOptions = New System.Windows.Forms.MenuItem
        Me.itmFindLones = New System.Windows.Forms.MenuItem
        Me.itmFixNames = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.itmDefault = New System.Windows.Forms.MenuItem
        Me.mnuHelpSep = New System.Windows.Forms.MenuItem
        Me.itmAbout = New System.Windows.Forms.MenuItem
        Me.ofdOpen = New System.Windows.Forms.OpenFileDialog
        Me.trwTags = New System.Windows.Forms.TreeView
        Me.lblTagViewerTitle = New System.Windows.Forms.Label
        Me.lblMetaEditorTitle = New System.Windows.Forms.Label
        Me.sfdSave = New System.Windows.Forms.SaveFileDialog
        Me.lblMagic = New System.Windows.Forms.Label
        Me.lblNOTS = New System.Windows.Forms.Label
        Me.lblIndexOffset = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.chkRecursive = New System.Windows.Forms.CheckBox
        Me.btnInjectMeta = New System.Windows.Forms.Button
        Me.btnSaveMeta = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.comT3 = New System.Windows.Forms.ComboBox
        Me.comT2 = New System.Windows.Forms.ComboBox
        Me.comT1 = New System.Windows.Forms.ComboBox
        Me.lblTagInfoTitle = New System.Windows.Forms.Label
        Me.lblMetaSize = New System.Windows.Forms.Label
        Me.lblOffset = New System.Windows.Forms.Label
        Me.lblValue = New System.Windows.Forms.Label
        Me.lblIdent = New System.Windows.Forms.Label
        Me.lblMetaOffset = New System.Windows.Forms.Label
        Me.lbl3 = New System.Windows.Forms.Label
        Me.lbl2 = New System.Windows.Forms.Label
        Me.lbl1 = New System.Windows.Forms.Label
        Me.lblTagTypes = New System.Windows.Forms.Label
        Me.txtFilename = New System.Windows.Forms.TextBox
        Me.lblFilename = New System.Windows.Forms.Label
        Me.btnSaveChanges = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.FBD = New System.Windows.Forms.FolderBrowserDialog
        Me.p2 = New System.Windows.Forms.Panel
        Me.SwapTags = New System.Windows.Forms.ComboBox
        Me.cmbDependToSwap = New System.Windows.Forms.ComboBox
        Me.btnSwapDepend = New System.Windows.Forms.Button
        Me.lstTagTypes = New System.Windows.Forms.ListBox
        Me.cmbDependIdents = New System.Windows.Forms.ComboBox
        Me.lblIdentToSwap = New System.Windows.Forms.Label
        Me.lstDependInfo = New System.Windows.Forms.ListBox
        Me.lstDependencies = New System.Windows.Forms.ListBox
        Me.RightClick = New System.Windows.Forms.ContextMenu
        Me.itmGoto = New System.Windows.Forms.MenuItem
        Me.itmNullOut = New System.Windows.Forms.MenuItem
        Me.lblIdentSwap = New System.Windows.Forms.Label
        Me.p = New System.Windows.Forms.Panel
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.Label3 = New System.Windows.Forms.Label
        Me.BSPPanel = New System.Windows.Forms.Panel
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.slid = New System.Windows.Forms.Label
        Me.blid = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.DSND = New System.Windows.Forms.ComboBox
        Me.DBMP = New System.Windows.Forms.ComboBox
        Me.InjectBSP = New System.Windows.Forms.Button
        Me.lblBSPEditor = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.p2.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.BSPPanel.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOpen, Me.mnuClose, Me.mnuSep, Me.mnuExit})
        Me.mnuFile.Text = "File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Index = 0
        Me.mnuOpen.Text = "Open"
        '
        'mnuClose
        '
        Me.mnuClose.Index = 1
        Me.mnuClose.Text = "Close"
        '
        'mnuSep
        '
        Me.mnuSep.Index = 2
        Me.mnuSep.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 3
        Me.mnuExit.Text = "Exit"
        '
        'mmuMain
        '
        Me.mmuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuTools, Me.mnuHelp})
        '
        'mnuTools
        '
        Me.mnuTools.Index = 1
        Me.mnuTools.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.itmCompress, Me.itmAdjust, Me.itmInternalName, Me.mnuToolsSep1, Me.itmAddTag, Me.itmBE, Me.itmRebuild, Me.mnuToolsSep2, Me.itmOptions, Me.itmFindLones, Me.itmFixNames})
        Me.mnuTools.Text = "Tools"
        '
        'itmCompress
        '
        Me.itmCompress.Index = 0
        Me.itmCompress.Text = "Compress Map"
        '
        'itmAdjust
        '
        Me.itmAdjust.Index = 1
        Me.itmAdjust.Text = "Adjust Map Size"
        '
        'itmInternalName
        '
        Me.itmInternalName.Index = 2
        Me.itmInternalName.Text = "Change Internal Name"
        '
        'mnuToolsSep1
        '
        Me.mnuToolsSep1.Index = 3
        Me.mnuToolsSep1.Text = "-"
        '
        'itmAddTag
        '
        Me.itmAddTag.Index = 4
        Me.itmAddTag.Text = "Add Tag"
        '
        'itmBE
        '
        Me.itmBE.Index = 5
        Me.itmBE.Text = "Batch Extract"
        '
        'itmRebuild
        '
        Me.itmRebuild.Index = 6
        Me.itmRebuild.Text = "Rebuild"
        '
        'mnuToolsSep2
        '
        Me.mnuToolsSep2.Index = 7
        Me.mnuToolsSep2.Text = "-"
        '
        'itmOptions
        '
        Me.itmOptions.Index = 8
        Me.itmOptions.Text = "Options"
        '
        'itmFindLones
        '
        Me.itmFindLones.Index = 9
        Me.itmFindLones.Text = "Find Lone Tags"
        Me.itmFindLones.Visible = False
        '
        'itmFixNames
        '
        Me.itmFixNames.Index = 10
        Me.itmFixNames.Text = "Fix Names"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 2
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.itmDefault, Me.mnuHelpSep, Me.itmAbout})
        Me.mnuHelp.Text = "Help"
        '
        'itmDefault
        '
        Me.itmDefault.Index = 0
        Me.itmDefault.Text = "Set as Default Editor"
        '
        'mnuHelpSep
        '
        Me.mnuHelpSep.Index = 1
        Me.mnuHelpSep.Text = "-"
        Me.mnuHelpSep.Visible = False
        '
        'itmAbout
        '
        Me.itmAbout.Index = 2
        Me.itmAbout.Text = "About"
        '
        'ofdOpen
        '
        Me.ofdOpen.Filter = "Halo Map File (*.map)|*.map"
        '
        'trwTags
        '
        Me.trwTags.AllowDrop = True
        Me.trwTags.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trwTags.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trwTags.ImageIndex = -1
        Me.trwTags.Location = New System.Drawing.Point(208, 24)
        Me.trwTags.Name = "trwTags"
        Me.trwTags.PathSeparator = "|"
        Me.trwTags.SelectedImageIndex = -1
        Me.trwTags.Size = New System.Drawing.Size(290, 448)
        Me.trwTags.TabIndex = 23
        '
        'lblTagViewerTitle
        '
        Me.lblTagViewerTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTagViewerTitle.BackColor = System.Drawing.Color.Black
        Me.lblTagViewerTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTagViewerTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTagViewerTitle.ForeColor = System.Drawing.Color.White
        Me.lblTagViewerTitle.Location = New System.Drawing.Point(208, 8)
        Me.lblTagViewerTitle.Name = "lblTagViewerTitle"
        Me.lblTagViewerTitle.Size = New System.Drawing.Size(290, 17)
        Me.lblTagViewerTitle.TabIndex = 24
        Me.lblTagViewerTitle.Text = "Tag Viewer"
        Me.lblTagViewerTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMetaEditorTitle
        '
        Me.lblMetaEditorTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMetaEditorTitle.BackColor = System.Drawing.Color.Black
        Me.lblMetaEditorTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMetaEditorTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMetaEditorTitle.ForeColor = System.Drawing.Color.White
        Me.lblMetaEditorTitle.Location = New System.Drawing.Point(506, 8)
        Me.lblMetaEditorTitle.Name = "lblMetaEditorTitle"
        Me.lblMetaEditorTitle.Size = New System.Drawing.Size(328, 17)
        Me.lblMetaEditorTitle.TabIndex = 27
        Me.lblMetaEditorTitle.Text = "Dependency Swapper"
        Me.lblMetaEditorTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'sfdSave
        '
        Me.sfdSave.DefaultExt = "meta"
        Me.sfdSave.Filter = "Metadata File (*.meta)|*.meta"
        '
        'lblMagic
        '
        Me.lblMagic.BackColor = System.Drawing.Color.White
        Me.lblMagic.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMagic.Location = New System.Drawing.Point(16, 64)
        Me.lblMagic.Name = "lblMagic"
        Me.lblMagic.Size = New System.Drawing.Size(176, 17)
        Me.lblMagic.TabIndex = 49
        Me.lblMagic.Text = "Magic - "
        Me.lblMagic.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblNOTS
        '
        Me.lblNOTS.BackColor = System.Drawing.Color.White
        Me.lblNOTS.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblNOTS.Location = New System.Drawing.Point(16, 48)
        Me.lblNOTS.Name = "lblNOTS"
        Me.lblNOTS.Size = New System.Drawing.Size(176, 17)
        Me.lblNOTS.TabIndex = 48
        Me.lblNOTS.Text = "Number of Tags - "
        Me.lblNOTS.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblIndexOffset
        '
        Me.lblIndexOffset.BackColor = System.Drawing.Color.White
        Me.lblIndexOffset.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblIndexOffset.Location = New System.Drawing.Point(16, 32)
        Me.lblIndexOffset.Name = "lblIndexOffset"
        Me.lblIndexOffset.Size = New System.Drawing.Size(176, 17)
        Me.lblIndexOffset.TabIndex = 47
        Me.lblIndexOffset.Text = "Index Offset - "
        Me.lblIndexOffset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Black
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(192, 17)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Map Information"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.chkRecursive)
        Me.Panel1.Controls.Add(Me.btnInjectMeta)
        Me.Panel1.Controls.Add(Me.btnSaveMeta)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(8, 392)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(192, 80)
        Me.Panel1.TabIndex = 52
        '
        'chkRecursive
        '
        Me.chkRecursive.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkRecursive.Location = New System.Drawing.Point(56, 56)
        Me.chkRecursive.Name = "chkRecursive"
        Me.chkRecursive.Size = New System.Drawing.Size(80, 16)
        Me.chkRecursive.TabIndex = 53
        Me.chkRecursive.Text = "Recursive"
        '
        'btnInjectMeta
        '
        Me.btnInjectMeta.BackColor = System.Drawing.Color.White
        Me.btnInjectMeta.Enabled = False
        Me.btnInjectMeta.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnInjectMeta.ForeColor = System.Drawing.Color.Black
        Me.btnInjectMeta.Location = New System.Drawing.Point(104, 24)
        Me.btnInjectMeta.Name = "btnInjectMeta"
        Me.btnInjectMeta.Size = New System.Drawing.Size(80, 24)
        Me.btnInjectMeta.TabIndex = 1
        Me.btnInjectMeta.Text = "Inject Meta"
        '
        'btnSaveMeta
        '
        Me.btnSaveMeta.BackColor = System.Drawing.Color.White
        Me.btnSaveMeta.Enabled = False
        Me.btnSaveMeta.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveMeta.ForeColor = System.Drawing.Color.Black
        Me.btnSaveMeta.Location = New System.Drawing.Point(8, 24)
        Me.btnSaveMeta.Name = "btnSaveMeta"
        Me.btnSaveMeta.Size = New System.Drawing.Size(80, 24)
        Me.btnSaveMeta.TabIndex = 0
        Me.btnSaveMeta.Text = "Save Meta"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Black
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(192, 16)
        Me.Label2.TabIndex = 52
        Me.Label2.Text = "Meta Functions"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.comT3)
        Me.Panel2.Controls.Add(Me.comT2)
        Me.Panel2.Controls.Add(Me.comT1)
        Me.Panel2.Controls.Add(Me.lblTagInfoTitle)
        Me.Panel2.Controls.Add(Me.lblMetaSize)
        Me.Panel2.Controls.Add(Me.lblOffset)
        Me.Panel2.Controls.Add(Me.lblValue)
        Me.Panel2.Controls.Add(Me.lblIdent)
        Me.Panel2.Controls.Add(Me.lblMetaOffset)
        Me.Panel2.Controls.Add(Me.lbl3)
        Me.Panel2.Controls.Add(Me.lbl2)
        Me.Panel2.Controls.Add(Me.lbl1)
        Me.Panel2.Controls.Add(Me.lblTagTypes)
        Me.Panel2.Controls.Add(Me.txtFilename)
        Me.Panel2.Controls.Add(Me.lblFilename)
        Me.Panel2.Controls.Add(Me.btnSaveChanges)
        Me.Panel2.Location = New System.Drawing.Point(8, 96)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(192, 288)
        Me.Panel2.TabIndex = 53
        '
        'comT3
        '
        Me.comT3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comT3.Location = New System.Drawing.Point(40, 136)
        Me.comT3.Name = "comT3"
        Me.comT3.Size = New System.Drawing.Size(144, 21)
        Me.comT3.Sorted = True
        Me.comT3.TabIndex = 37
        '
        'comT2
        '
        Me.comT2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comT2.Location = New System.Drawing.Point(40, 112)
        Me.comT2.Name = "comT2"
        Me.comT2.Size = New System.Drawing.Size(144, 21)
        Me.comT2.Sorted = True
        Me.comT2.TabIndex = 36
        '
        'comT1
        '
        Me.comT1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comT1.Location = New System.Drawing.Point(40, 88)
        Me.comT1.Name = "comT1"
        Me.comT1.Size = New System.Drawing.Size(144, 21)
        Me.comT1.Sorted = True
        Me.comT1.TabIndex = 35
        '
        'lblTagInfoTitle
        '
        Me.lblTagInfoTitle.BackColor = System.Drawing.Color.Black
        Me.lblTagInfoTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTagInfoTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTagInfoTitle.ForeColor = System.Drawing.Color.White
        Me.lblTagInfoTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTagInfoTitle.Name = "lblTagInfoTitle"
        Me.lblTagInfoTitle.Size = New System.Drawing.Size(192, 17)
        Me.lblTagInfoTitle.TabIndex = 34
        Me.lblTagInfoTitle.Text = "Tag Information"
        Me.lblTagInfoTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMetaSize
        '
        Me.lblMetaSize.BackColor = System.Drawing.Color.White
        Me.lblMetaSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMetaSize.Location = New System.Drawing.Point(8, 216)
        Me.lblMetaSize.Name = "lblMetaSize"
        Me.lblMetaSize.Size = New System.Drawing.Size(176, 17)
        Me.lblMetaSize.TabIndex = 33
        Me.lblMetaSize.Text = "Meta Size - "
        Me.lblMetaSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblOffset
        '
        Me.lblOffset.BackColor = System.Drawing.Color.White
        Me.lblOffset.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblOffset.Location = New System.Drawing.Point(8, 168)
        Me.lblOffset.Name = "lblOffset"
        Me.lblOffset.Size = New System.Drawing.Size(176, 17)
        Me.lblOffset.TabIndex = 32
        Me.lblOffset.Text = "Offset - "
        Me.lblOffset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblValue
        '
        Me.lblValue.BackColor = System.Drawing.Color.White
        Me.lblValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblValue.Location = New System.Drawing.Point(8, 184)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(176, 17)
        Me.lblValue.TabIndex = 31
        Me.lblValue.Text = "Value - "
        Me.lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblIdent
        '
        Me.lblIdent.BackColor = System.Drawing.Color.White
        Me.lblIdent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblIdent.Location = New System.Drawing.Point(8, 232)
        Me.lblIdent.Name = "lblIdent"
        Me.lblIdent.Size = New System.Drawing.Size(176, 17)
        Me.lblIdent.TabIndex = 30
        Me.lblIdent.Text = "Identifier - "
        Me.lblIdent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMetaOffset
        '
        Me.lblMetaOffset.BackColor = System.Drawing.Color.White
        Me.lblMetaOffset.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMetaOffset.Location = New System.Drawing.Point(8, 200)
        Me.lblMetaOffset.Name = "lblMetaOffset"
        Me.lblMetaOffset.Size = New System.Drawing.Size(176, 17)
        Me.lblMetaOffset.TabIndex = 29
        Me.lblMetaOffset.Text = "Meta Offset - "
        Me.lblMetaOffset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl3
        '
        Me.lbl3.BackColor = System.Drawing.Color.White
        Me.lbl3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3.Location = New System.Drawing.Point(24, 136)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(17, 20)
        Me.lbl3.TabIndex = 28
        Me.lbl3.Text = "3"
        Me.lbl3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl2
        '
        Me.lbl2.BackColor = System.Drawing.Color.White
        Me.lbl2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl2.Location = New System.Drawing.Point(24, 112)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(17, 20)
        Me.lbl2.TabIndex = 27
        Me.lbl2.Text = "2"
        Me.lbl2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl1
        '
        Me.lbl1.BackColor = System.Drawing.Color.White
        Me.lbl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl1.Location = New System.Drawing.Point(24, 88)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(17, 20)
        Me.lbl1.TabIndex = 26
        Me.lbl1.Text = "1"
        Me.lbl1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTagTypes
        '
        Me.lblTagTypes.BackColor = System.Drawing.Color.White
        Me.lblTagTypes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTagTypes.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblTagTypes.Location = New System.Drawing.Point(8, 72)
        Me.lblTagTypes.Name = "lblTagTypes"
        Me.lblTagTypes.Size = New System.Drawing.Size(56, 17)
        Me.lblTagTypes.TabIndex = 25
        Me.lblTagTypes.Text = "Tag Types"
        Me.lblTagTypes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtFilename
        '
        Me.txtFilename.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFilename.Location = New System.Drawing.Point(24, 40)
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.Size = New System.Drawing.Size(160, 20)
        Me.txtFilename.TabIndex = 24
        Me.txtFilename.Text = ""
        '
        'lblFilename
        '
        Me.lblFilename.BackColor = System.Drawing.Color.White
        Me.lblFilename.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblFilename.Location = New System.Drawing.Point(8, 24)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(56, 17)
        Me.lblFilename.TabIndex = 23
        Me.lblFilename.Text = "Filename"
        Me.lblFilename.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnSaveChanges
        '
        Me.btnSaveChanges.BackColor = System.Drawing.Color.White
        Me.btnSaveChanges.Enabled = False
        Me.btnSaveChanges.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveChanges.ForeColor = System.Drawing.Color.Black
        Me.btnSaveChanges.Location = New System.Drawing.Point(48, 256)
        Me.btnSaveChanges.Name = "btnSaveChanges"
        Me.btnSaveChanges.Size = New System.Drawing.Size(96, 24)
        Me.btnSaveChanges.TabIndex = 0
        Me.btnSaveChanges.Text = "Save Changes"
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.White
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Location = New System.Drawing.Point(8, 24)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(192, 64)
        Me.Panel3.TabIndex = 54
        '
        'FBD
        '
        Me.FBD.Description = "Choose the directory to extract the recursive meta."
        '
        'p2
        '
        Me.p2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.p2.BackColor = System.Drawing.Color.White
        Me.p2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.p2.Controls.Add(Me.SwapTags)
        Me.p2.Controls.Add(Me.cmbDependToSwap)
        Me.p2.Controls.Add(Me.btnSwapDepend)
        Me.p2.Controls.Add(Me.lstTagTypes)
        Me.p2.Controls.Add(Me.cmbDependIdents)
        Me.p2.Controls.Add(Me.lblIdentToSwap)
        Me.p2.Controls.Add(Me.lstDependInfo)
        Me.p2.Controls.Add(Me.lstDependencies)
        Me.p2.Controls.Add(Me.lblIdentSwap)
        Me.p2.Location = New System.Drawing.Point(506, 24)
        Me.p2.Name = "p2"
        Me.p2.Size = New System.Drawing.Size(328, 448)
        Me.p2.TabIndex = 56
        '
        'SwapTags
        '
        Me.SwapTags.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SwapTags.Location = New System.Drawing.Point(8, 392)
        Me.SwapTags.Name = "SwapTags"
        Me.SwapTags.Size = New System.Drawing.Size(72, 21)
        Me.SwapTags.Sorted = True
        Me.SwapTags.TabIndex = 56
        '
        'cmbDependToSwap
        '
        Me.cmbDependToSwap.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDependToSwap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDependToSwap.DropDownWidth = 600
        Me.cmbDependToSwap.Location = New System.Drawing.Point(80, 392)
        Me.cmbDependToSwap.MaxDropDownItems = 15
        Me.cmbDependToSwap.Name = "cmbDependToSwap"
        Me.cmbDependToSwap.Size = New System.Drawing.Size(240, 21)
        Me.cmbDependToSwap.TabIndex = 55
        '
        'btnSwapDepend
        '
        Me.btnSwapDepend.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSwapDepend.BackColor = System.Drawing.Color.White
        Me.btnSwapDepend.Enabled = False
        Me.btnSwapDepend.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSwapDepend.ForeColor = System.Drawing.Color.Black
        Me.btnSwapDepend.Location = New System.Drawing.Point(120, 416)
        Me.btnSwapDepend.Name = "btnSwapDepend"
        Me.btnSwapDepend.Size = New System.Drawing.Size(80, 24)
        Me.btnSwapDepend.TabIndex = 54
        Me.btnSwapDepend.Text = "Swap"
        '
        'lstTagTypes
        '
        Me.lstTagTypes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstTagTypes.Location = New System.Drawing.Point(496, 304)
        Me.lstTagTypes.Name = "lstTagTypes"
        Me.lstTagTypes.Size = New System.Drawing.Size(72, 106)
        Me.lstTagTypes.TabIndex = 48
        Me.lstTagTypes.Visible = False
        '
        'cmbDependIdents
        '
        Me.cmbDependIdents.Location = New System.Drawing.Point(432, 376)
        Me.cmbDependIdents.Name = "cmbDependIdents"
        Me.cmbDependIdents.Size = New System.Drawing.Size(208, 21)
        Me.cmbDependIdents.TabIndex = 52
        Me.cmbDependIdents.Visible = False
        '
        'lblIdentToSwap
        '
        Me.lblIdentToSwap.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblIdentToSwap.BackColor = System.Drawing.Color.White
        Me.lblIdentToSwap.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblIdentToSwap.Location = New System.Drawing.Point(8, 376)
        Me.lblIdentToSwap.Name = "lblIdentToSwap"
        Me.lblIdentToSwap.Size = New System.Drawing.Size(312, 17)
        Me.lblIdentToSwap.TabIndex = 53
        Me.lblIdentToSwap.Text = "Tag and Dependency to Swap With"
        '
        'lstDependInfo
        '
        Me.lstDependInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstDependInfo.Location = New System.Drawing.Point(432, 368)
        Me.lstDependInfo.Name = "lstDependInfo"
        Me.lstDependInfo.Size = New System.Drawing.Size(208, 28)
        Me.lstDependInfo.TabIndex = 49
        Me.lstDependInfo.Visible = False
        '
        'lstDependencies
        '
        Me.lstDependencies.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDependencies.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstDependencies.ContextMenu = Me.RightClick
        Me.lstDependencies.HorizontalScrollbar = True
        Me.lstDependencies.Location = New System.Drawing.Point(8, 24)
        Me.lstDependencies.Name = "lstDependencies"
        Me.lstDependencies.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstDependencies.Size = New System.Drawing.Size(312, 340)
        Me.lstDependencies.TabIndex = 51
        '
        'RightClick
        '
        Me.RightClick.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.itmGoto, Me.itmNullOut})
        '
        'itmGoto
        '
        Me.itmGoto.Index = 0
        Me.itmGoto.Text = "Goto This Tag"
        '
        'itmNullOut
        '
        Me.itmNullOut.Index = 1
        Me.itmNullOut.Text = "Null Out"
        '
        'lblIdentSwap
        '
        Me.lblIdentSwap.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblIdentSwap.BackColor = System.Drawing.Color.White
        Me.lblIdentSwap.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblIdentSwap.Location = New System.Drawing.Point(8, 8)
        Me.lblIdentSwap.Name = "lblIdentSwap"
        Me.lblIdentSwap.Size = New System.Drawing.Size(312, 17)
        Me.lblIdentSwap.TabIndex = 50
        Me.lblIdentSwap.Text = "Dependencies"
        '
        'p
        '
        Me.p.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.p.BackColor = System.Drawing.Color.White
        Me.p.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.p.Location = New System.Drawing.Point(506, 24)
        Me.p.Name = "p"
        Me.p.Size = New System.Drawing.Size(328, 448)
        Me.p.TabIndex = 59
        Me.p.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(770, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(40, 16)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 60
        Me.PictureBox1.TabStop = False
        '
        'Panel4
        '
        Me.Panel4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel4.BackColor = System.Drawing.Color.White
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel4.Controls.Add(Me.Label3)
        Me.Panel4.Location = New System.Drawing.Point(506, 24)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(328, 448)
        Me.Panel4.TabIndex = 61
        Me.Panel4.Visible = False
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(328, 448)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "(Tag not supported or no item selected)"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BSPPanel
        '
        Me.BSPPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BSPPanel.BackColor = System.Drawing.Color.White
        Me.BSPPanel.Controls.Add(Me.GroupBox1)
        Me.BSPPanel.Controls.Add(Me.InjectBSP)
        Me.BSPPanel.Controls.Add(Me.lblBSPEditor)
        Me.BSPPanel.Location = New System.Drawing.Point(506, 24)
        Me.BSPPanel.Name = "BSPPanel"
        Me.BSPPanel.Size = New System.Drawing.Size(328, 448)
        Me.BSPPanel.TabIndex = 62
        Me.BSPPanel.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.slid)
        Me.GroupBox1.Controls.Add(Me.blid)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.DSND)
        Me.GroupBox1.Controls.Add(Me.DBMP)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 48)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(312, 128)
        Me.GroupBox1.TabIndex = 67
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Default LoneID's"
        '
        'slid
        '
        Me.slid.Location = New System.Drawing.Point(168, 80)
        Me.slid.Name = "slid"
        Me.slid.Size = New System.Drawing.Size(128, 16)
        Me.slid.TabIndex = 5
        Me.slid.Text = "Label7"
        Me.slid.Visible = False
        '
        'blid
        '
        Me.blid.Location = New System.Drawing.Point(168, 24)
        Me.blid.Name = "blid"
        Me.blid.Size = New System.Drawing.Size(120, 16)
        Me.blid.TabIndex = 4
        Me.blid.Text = "Label7"
        Me.blid.Visible = False
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 80)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 16)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Default Sound"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Default Bitmap"
        '
        'DSND
        '
        Me.DSND.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DSND.Location = New System.Drawing.Point(8, 96)
        Me.DSND.Name = "DSND"
        Me.DSND.Size = New System.Drawing.Size(296, 21)
        Me.DSND.Sorted = True
        Me.DSND.TabIndex = 1
        '
        'DBMP
        '
        Me.DBMP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DBMP.Location = New System.Drawing.Point(8, 40)
        Me.DBMP.Name = "DBMP"
        Me.DBMP.Size = New System.Drawing.Size(296, 21)
        Me.DBMP.Sorted = True
        Me.DBMP.TabIndex = 0
        '
        'InjectBSP
        '
        Me.InjectBSP.BackColor = System.Drawing.Color.White
        Me.InjectBSP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.InjectBSP.ForeColor = System.Drawing.Color.Black
        Me.InjectBSP.Location = New System.Drawing.Point(120, 184)
        Me.InjectBSP.Name = "InjectBSP"
        Me.InjectBSP.Size = New System.Drawing.Size(96, 24)
        Me.InjectBSP.TabIndex = 66
        Me.InjectBSP.Text = "Inject BSP"
        '
        'lblBSPEditor
        '
        Me.lblBSPEditor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBSPEditor.Location = New System.Drawing.Point(8, 16)
        Me.lblBSPEditor.Name = "lblBSPEditor"
        Me.lblBSPEditor.Size = New System.Drawing.Size(72, 16)
        Me.lblBSPEditor.TabIndex = 0
        Me.lblBSPEditor.Text = "BSP Editor:"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(842, 497)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblMagic)
        Me.Controls.Add(Me.lblNOTS)
        Me.Controls.Add(Me.lblIndexOffset)
        Me.Controls.Add(Me.lblMetaEditorTitle)
        Me.Controls.Add(Me.lblTagViewerTitle)
        Me.Controls.Add(Me.trwTags)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.p2)
        Me.Controls.Add(Me.p)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.BSPPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.mmuMain
        Me.Name = "frmMain"
        Me.Text = "Halo Hacker Tools v5"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.p2.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.BSPPanel.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
