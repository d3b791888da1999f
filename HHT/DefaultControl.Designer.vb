Partial Public Class DefaultControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.Container

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents btnExport As System.Windows.Forms.Button
    Private WithEvents chkX As System.Windows.Forms.CheckBox
    Private grpModelInfo As System.Windows.Forms.GroupBox
    Private lblBoundVVal As System.Windows.Forms.Label
    Private lblBonesVal As System.Windows.Forms.Label
    Private lblBoundUVal As System.Windows.Forms.Label
    Private lblBoundZVal As System.Windows.Forms.Label
    Private lblBoundXVal As System.Windows.Forms.Label
    Private lblBoundYVal As System.Windows.Forms.Label
    Private lblPiecesVal As System.Windows.Forms.Label
    Private lblBoundV As System.Windows.Forms.Label
    Private lblBoundU As System.Windows.Forms.Label
    Private lblBoundZ As System.Windows.Forms.Label
    Private lblBoundY As System.Windows.Forms.Label
    Private lblBoundX As System.Windows.Forms.Label
    Private lblBones As System.Windows.Forms.Label
    Private lblPieces As System.Windows.Forms.Label
    Private chkObj As System.Windows.Forms.CheckBox
    Private lblTitle As System.Windows.Forms.Label
    Private lblShared As System.Windows.Forms.Label
    Private Sub InitializeComponent()
        Me.grpModelInfo = New System.Windows.Forms.GroupBox
        Me.lblBoundVVal = New System.Windows.Forms.Label
        Me.lblBonesVal = New System.Windows.Forms.Label
        Me.lblBoundUVal = New System.Windows.Forms.Label
        Me.lblBoundZVal = New System.Windows.Forms.Label
        Me.lblBoundXVal = New System.Windows.Forms.Label
        Me.lblBoundYVal = New System.Windows.Forms.Label
        Me.lblPiecesVal = New System.Windows.Forms.Label
        Me.lblBoundV = New System.Windows.Forms.Label
        Me.lblBoundU = New System.Windows.Forms.Label
        Me.lblBoundZ = New System.Windows.Forms.Label
        Me.lblBoundY = New System.Windows.Forms.Label
        Me.lblBoundX = New System.Windows.Forms.Label
        Me.lblBones = New System.Windows.Forms.Label
        Me.lblPieces = New System.Windows.Forms.Label
        Me.btnExport = New System.Windows.Forms.Button
        Me.chkObj = New System.Windows.Forms.CheckBox
        Me.chkX = New System.Windows.Forms.CheckBox
        Me.lblTitle = New System.Windows.Forms.Label
        Me.lblShared = New System.Windows.Forms.Label
        Me.grpModelInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpModelInfo
        '
        Me.grpModelInfo.Controls.Add(Me.lblBoundVVal)
        Me.grpModelInfo.Controls.Add(Me.lblBonesVal)
        Me.grpModelInfo.Controls.Add(Me.lblBoundUVal)
        Me.grpModelInfo.Controls.Add(Me.lblBoundZVal)
        Me.grpModelInfo.Controls.Add(Me.lblBoundXVal)
        Me.grpModelInfo.Controls.Add(Me.lblBoundYVal)
        Me.grpModelInfo.Controls.Add(Me.lblPiecesVal)
        Me.grpModelInfo.Controls.Add(Me.lblBoundV)
        Me.grpModelInfo.Controls.Add(Me.lblBoundU)
        Me.grpModelInfo.Controls.Add(Me.lblBoundZ)
        Me.grpModelInfo.Controls.Add(Me.lblBoundY)
        Me.grpModelInfo.Controls.Add(Me.lblBoundX)
        Me.grpModelInfo.Controls.Add(Me.lblBones)
        Me.grpModelInfo.Controls.Add(Me.lblPieces)
        Me.grpModelInfo.Location = New System.Drawing.Point(24, 48)
        Me.grpModelInfo.Name = "grpModelInfo"
        Me.grpModelInfo.Size = New System.Drawing.Size(164, 132)
        Me.grpModelInfo.TabIndex = 12
        Me.grpModelInfo.TabStop = False
        Me.grpModelInfo.Text = "Model Info"
        '
        'lblBoundVVal
        '
        Me.lblBoundVVal.Location = New System.Drawing.Point(84, 112)
        Me.lblBoundVVal.Name = "lblBoundVVal"
        Me.lblBoundVVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBoundVVal.TabIndex = 13
        Me.lblBoundVVal.Text = "0.00 - 0.00"
        Me.lblBoundVVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBonesVal
        '
        Me.lblBonesVal.Location = New System.Drawing.Point(84, 32)
        Me.lblBonesVal.Name = "lblBonesVal"
        Me.lblBonesVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBonesVal.TabIndex = 12
        Me.lblBonesVal.Text = "0"
        Me.lblBonesVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBoundUVal
        '
        Me.lblBoundUVal.Location = New System.Drawing.Point(84, 96)
        Me.lblBoundUVal.Name = "lblBoundUVal"
        Me.lblBoundUVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBoundUVal.TabIndex = 11
        Me.lblBoundUVal.Text = "0.00 - 0.00"
        Me.lblBoundUVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBoundZVal
        '
        Me.lblBoundZVal.Location = New System.Drawing.Point(84, 80)
        Me.lblBoundZVal.Name = "lblBoundZVal"
        Me.lblBoundZVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBoundZVal.TabIndex = 10
        Me.lblBoundZVal.Text = "0.00 - 0.00"
        Me.lblBoundZVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBoundXVal
        '
        Me.lblBoundXVal.Location = New System.Drawing.Point(84, 48)
        Me.lblBoundXVal.Name = "lblBoundXVal"
        Me.lblBoundXVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBoundXVal.TabIndex = 9
        Me.lblBoundXVal.Text = "0.00 - 0.00"
        Me.lblBoundXVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBoundYVal
        '
        Me.lblBoundYVal.Location = New System.Drawing.Point(84, 64)
        Me.lblBoundYVal.Name = "lblBoundYVal"
        Me.lblBoundYVal.Size = New System.Drawing.Size(76, 16)
        Me.lblBoundYVal.TabIndex = 8
        Me.lblBoundYVal.Text = "0.00 - 0.00"
        Me.lblBoundYVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPiecesVal
        '
        Me.lblPiecesVal.Location = New System.Drawing.Point(84, 16)
        Me.lblPiecesVal.Name = "lblPiecesVal"
        Me.lblPiecesVal.Size = New System.Drawing.Size(76, 16)
        Me.lblPiecesVal.TabIndex = 7
        Me.lblPiecesVal.Text = "0"
        Me.lblPiecesVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBoundV
        '
        Me.lblBoundV.Location = New System.Drawing.Point(4, 112)
        Me.lblBoundV.Name = "lblBoundV"
        Me.lblBoundV.Size = New System.Drawing.Size(80, 16)
        Me.lblBoundV.TabIndex = 6
        Me.lblBoundV.Text = "Bounding V: "
        Me.lblBoundV.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBoundU
        '
        Me.lblBoundU.Location = New System.Drawing.Point(4, 96)
        Me.lblBoundU.Name = "lblBoundU"
        Me.lblBoundU.Size = New System.Drawing.Size(80, 16)
        Me.lblBoundU.TabIndex = 5
        Me.lblBoundU.Text = "Bounding U: "
        Me.lblBoundU.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBoundZ
        '
        Me.lblBoundZ.Location = New System.Drawing.Point(4, 80)
        Me.lblBoundZ.Name = "lblBoundZ"
        Me.lblBoundZ.Size = New System.Drawing.Size(80, 16)
        Me.lblBoundZ.TabIndex = 4
        Me.lblBoundZ.Text = "Bounding Z: "
        Me.lblBoundZ.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBoundY
        '
        Me.lblBoundY.Location = New System.Drawing.Point(4, 64)
        Me.lblBoundY.Name = "lblBoundY"
        Me.lblBoundY.Size = New System.Drawing.Size(80, 16)
        Me.lblBoundY.TabIndex = 3
        Me.lblBoundY.Text = "Bounding Y: "
        Me.lblBoundY.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBoundX
        '
        Me.lblBoundX.Location = New System.Drawing.Point(4, 48)
        Me.lblBoundX.Name = "lblBoundX"
        Me.lblBoundX.Size = New System.Drawing.Size(80, 16)
        Me.lblBoundX.TabIndex = 2
        Me.lblBoundX.Text = "Bounding X: "
        Me.lblBoundX.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBones
        '
        Me.lblBones.Location = New System.Drawing.Point(4, 32)
        Me.lblBones.Name = "lblBones"
        Me.lblBones.Size = New System.Drawing.Size(80, 16)
        Me.lblBones.TabIndex = 1
        Me.lblBones.Text = "Bones: "
        Me.lblBones.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPieces
        '
        Me.lblPieces.Location = New System.Drawing.Point(4, 16)
        Me.lblPieces.Name = "lblPieces"
        Me.lblPieces.Size = New System.Drawing.Size(80, 16)
        Me.lblPieces.TabIndex = 0
        Me.lblPieces.Text = "Pieces: "
        Me.lblPieces.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(16, 248)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(160, 24)
        Me.btnExport.TabIndex = 11
        Me.btnExport.Text = "Export Model"
        '
        'chkObj
        '
        Me.chkObj.Location = New System.Drawing.Point(24, 200)
        Me.chkObj.Name = "chkObj"
        Me.chkObj.Size = New System.Drawing.Size(160, 16)
        Me.chkObj.TabIndex = 10
        Me.chkObj.Text = "Wavefront OBJ"
        '
        'chkX
        '
        Me.chkX.Location = New System.Drawing.Point(24, 224)
        Me.chkX.Name = "chkX"
        Me.chkX.Size = New System.Drawing.Size(160, 16)
        Me.chkX.TabIndex = 9
        Me.chkX.Text = "DirectX Model (X File)"
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(4, 8)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(224, 28)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "3rd Party Model Extraction Tool by ObdaLia"
        '
        'lblShared
        '
        Me.lblShared.Location = New System.Drawing.Point(24, 312)
        Me.lblShared.Name = "lblShared"
        Me.lblShared.Size = New System.Drawing.Size(160, 60)
        Me.lblShared.TabIndex = 15
        Me.lblShared.Text = "This model is contained in mainmenu.map. Please extract it from there."
        '
        'DefaultControl
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(203, Byte), CType(225, Byte), CType(252, Byte))
        Me.Controls.Add(Me.lblShared)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.grpModelInfo)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.chkObj)
        Me.Controls.Add(Me.chkX)
        Me.Name = "DefaultControl"
        Me.Size = New System.Drawing.Size(232, 408)
        Me.grpModelInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
