' Shows summary data for the model tag selected in a loaded map and exports that model to the
' folder the user picks. LibraryLoad must store the map before any other call, because every other
' method reads its file path and tag table. TagChanged reads the model's metadata, fills the bound
' labels and enables export only when meta.map is zero. The export button then loads raw data if
' needed and writes each checked format.
Imports Functions.Functions

Partial Public Class DefaultControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.ShowMe = False
        Me.lblTitle.Text = "3rd Party Model Extraction Tool" & ControlChars.Lf & " ~ by ObdaLia"
        Me.lblShared.Visible = False
    End Sub

    Private ShowMe As Boolean
    Private Map As Functions.Functions.HaloMapStruct
    ''' <summary>
    ''' Holds the model loaded by TagChanged for the export button, or Nothing after a non-model
    ''' tag.
    ''' </summary>
    Private myModel As model
    ''' <summary>
    ''' Kept so the export button can look up the selected tag's file name.
    ''' </summary>
    Private myTag As Integer

    Public Overridable ReadOnly Property IsVisible() As Boolean
        Get
            Return Me.ShowMe
        End Get
    End Property

    Public Overridable Sub TagChanged(ByVal iTag As Integer)
        Me.myTag = iTag
        ' Only tags of type "mode" are read; any other tag hides the control and drops the
        ' previous model.
        If Map.Tags(iTag).TagType1 <> "mode" Then
            Me.ShowMe = False
            Me.myModel = Nothing
        Else
            Me.ShowMe = True
            Me.myModel = New model
            Dim fs As New System.IO.FileStream(Map.MapFile, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As New System.IO.BinaryReader(fs)
            ' Read takes the tag entry and Map.Magic along with the reader; the file is closed
            ' once the metadata is in memory.
            Me.myModel.Read(br, Map.Tags(iTag), Map.Magic)
            fs.Close()
            Me.lblPiecesVal.Text = Me.myModel.meta.pieces.Length.ToString
            ' Each range shows min and max rounded to two places, e.g. -1.2345 and 3.4567 display
            ' as "-1.23 - 3.46".
            Me.lblBoundXVal.Text = Math.Round(Me.myModel.meta.box.x.min, 2) & " - " & Math.Round(Me.myModel.meta.box.x.max, 2)
            Me.lblBoundYVal.Text = Math.Round(Me.myModel.meta.box.y.min, 2) & " - " & Math.Round(Me.myModel.meta.box.y.max, 2)
            Me.lblBoundZVal.Text = Math.Round(Me.myModel.meta.box.z.min, 2) & " - " & Math.Round(Me.myModel.meta.box.z.max, 2)
            Me.lblBoundUVal.Text = Math.Round(Me.myModel.meta.box.u.min, 2) & " - " & Math.Round(Me.myModel.meta.box.u.max, 2)
            Me.lblBoundVVal.Text = Math.Round(Me.myModel.meta.box.v.min, 2) & " - " & Math.Round(Me.myModel.meta.box.v.max, 2)
            ' A nonzero meta.map disables both format boxes and the export button, and shows
            ' lblShared instead.
            If Me.myModel.meta.map = 0 Then
                Me.lblShared.Visible = False
                Me.chkX.Enabled = True
                Me.chkObj.Enabled = True
                Me.btnExport.Enabled = True
            Else
                If Me.myModel.meta.map = 17 Then
                    Me.lblShared.Text = "This model is contained in single_player_shared.map. Please extract it from there."
                ElseIf Me.myModel.meta.map = 16 Then
                    Me.lblShared.Text = "This model is contained in shared.map. Please extract it from there."
                ElseIf Me.myModel.meta.map = 1 Then
                    Me.lblShared.Text = "This model is contained in mainmenu.map. Please extract it from there."
                End If
                Me.lblShared.Visible = True
                Me.chkX.Enabled = False
                Me.chkObj.Enabled = False
                Me.btnExport.Enabled = False
            End If
        End If
    End Sub

    Public Overridable Sub LibraryLoad(ByRef iMap As Functions.Functions.HaloMapStruct)
        Me.Map = iMap
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Dim dlg As New FolderBrowserDialog
        If dlg.ShowDialog <> DialogResult.Cancel Then
            'load raw data if not already loaded
            Dim fs As New System.IO.FileStream(Map.MapFile, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As System.IO.BinaryReader
            br = New System.IO.BinaryReader(fs)

            ' meta.raw skips ReadRaw when raw data is already loaded; if ReadRaw fails, the file
            ' is closed and nothing is written.
            If Not Me.myModel.meta.raw Then
                If Not Me.myModel.ReadRaw(br) Then
                    MessageBox.Show("Error: Unable to read raw data.")
                    fs.Close()
                    Exit Sub
                End If
            End If

            ' Joins the chosen folder with the directory part of the tag's file name, so folder
            ' C:\out and tag a\b\c give C:\out\a\b.
            Dim fileToWrite As String = dlg.SelectedPath & "\" & System.IO.Path.GetDirectoryName(Map.Tags(Me.myTag).Filename)
            ' The two checks are independent, so one click can write both formats, or neither.
            If Me.chkX.Checked Then
                Me.myModel.WriteX(fileToWrite)
            End If
            If Me.chkObj.Checked Then
                Me.myModel.WriteObj(fileToWrite)
            End If

            fs.Close()
        End If
    End Sub

End Class
