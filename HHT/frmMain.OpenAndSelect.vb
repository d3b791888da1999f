' Opens and closes map files and responds to selections in the tag tree and the dependency lists.
' Opening a map, either from the menu or from a path given on the command line at load, sets
' HaloMap.MapFile before calling LoadMap. Selecting a tag node copies that entry of HaloMap.Tags
' into the shared TagInfo, reads its swap value from the map, fills the labels, and then,
' depending on EditingMode, either scans the tag's meta through temp.meta or opens the tag editor.
' The arrow switches EditingMode by trading panel heights. The swapper fills two parallel combo
' boxes with the tags of one class and writes the chosen tag's identifier, pointer and class into
' the map at the offset stored for the selected dependency.
Imports Functions.Functions
Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Returns True when Tag equals one of the four-character class codes in either list, and False
	''' otherwise. Several codes end in a space, and that space must be present for a match, as with
	''' "hmt " or "sky ".
	''' </summary>
	Function IsTag(ByVal Tag As Object) As Boolean
		Select Case Tag
			Case "bitm"
				Return True
			Case "snd!"
				Return True
			Case "lsnd"
				Return True
			Case "weap"
				Return True
			Case "vehi"
				Return True
			Case "mode"
				Return True
			Case "mod2"
				Return True
            Case "proj"
                Return True
            Case "lens"
                Return True
            Case "scnr"
                Return True
            Case "ssce"
                Return True
            Case "snde"
                Return True
            Case "obje"
                Return True
            Case "unit"
                Return True
            Case "bipd"
                Return True
            Case "item"
                Return True
            Case "eqip"
                Return True
            Case "garb"
                Return True
            Case "scen"
                Return True
            Case "devi"
                Return True
            Case "mach"
                Return True
            Case "ctrl"
                Return True
            Case "lifi"
                Return True
            Case "plac"
                Return True
            Case "shdr"
                Return True
            Case "ustr"
                Return True
            Case "sbsp"
                Return True
            Case "mply"
                Return True
            Case "itmc"
                Return True
            Case "hmt "
                Return True
            Case "trak"
                Return True
            Case "actr"
                Return True
            Case "actv"
                Return True
            Case "antr"
                Return True
            Case "sky "
                Return True
            Case "grhi"
                Return True
            Case "unhi"
                Return True
            Case "wphi"
                Return True
            Case "coll"
                Return True
            Case "cont"
                Return True
            Case "deca"
                Return True
            Case "effe"
                Return True
            Case "part"
                Return True
            Case "pctl"
                Return True
            Case "rain"
                Return True
            Case "matg"
                Return True
            Case "hud#"
                Return True
            Case "hudg"
                Return True
            Case "jpt!"
                Return True
            Case "ligh"
                Return True
            Case "glw!"
                Return True
            Case "mgs2"
                Return True
            Case "phys"
                Return True
            Case "pphy"
                Return True
            Case "fog "
                Return True
            Case "wind"
                Return True
            Case "senv"
                Return True
            Case "dobc"
                Return True
            Case "font"
                Return True
            Case "udlg"
                Return True
            Case "soso"
                Return True
            Case "sotr"
                Return True
            Case "swat"
                Return True
            Case "sgla"
                Return True
            Case "smet"
                Return True
            Case "spla"
                Return True
            Case "schi"
                Return True
            Case "scex"
                Return True
            Case "tagc"
                Return True
            Case "foot"
                Return True
            Case "ant!"
                Return True
            Case "str#"
                Return True
            Case "colo"
                Return True
            Case "flag"
                Return True
            Case "metr"
                Return True
            Case "devc"
                Return True
            Case "DeLa"
                Return True
            Case "Soul"
                Return True
            Case "elec"
                Return True
            Case "vcky"
                Return True
            ' The second list is consulted only for codes the first list did not match, so codes
            ' that appear in both lists, such as "matg" or "bitm", are already answered above.
            Case Else
                Select Case Tag
                    Case "matg"
                        Return True
                    Case "sncl"
                        Return True
                    Case "spk!"
                        Return True
                    Case "scnr"
                        Return True
                    Case "sky "
                        Return True
                    Case "mode"
                        Return True
                    Case "shad"
                        Return True
                    Case "stem"
                        Return True
                    Case "spas"
                        Return True
                    Case "bitm"
                        Return True
                    Case "vrtx"
                        Return True
                    Case "lens"
                        Return True
                    Case "weap"
                        Return True
                    Case "coll"
                        Return True
                    Case "foot"
                        Return True
                    Case "snd!"
                        Return True
                    Case "effe"
                        Return True
                    Case "deca"
                        Return True
                    Case "prt3"
                        Return True
                    Case "pmov"
                        Return True
                    Case "ligh"
                        Return True
                    Case "jpt!"
                        Return True
                    Case "nhdt"
                        Return True
                    Case "eqip"
                        Return True
                    Case "lsnd"
                        Return True
                    Case "proj"
                        Return True
                    Case "cont"
                        Return True
                    Case "pphy"
                        Return True
                    Case "PRTM"
                        Return True
                    Case "MGS2"
                        Return True
                    Case "unic"
                        Return True
                    Case "mulg"
                        Return True
                    Case "scen"
                        Return True
                    Case "vehi"
                        Return True
                    Case "bloc"
                        Return True
                    Case "char"
                        Return True
                    Case "styl"
                        Return True
                    Case "mach"
                        Return True
                    Case "bipd"
                        Return True
                    Case "udlg"
                        Return True
                    Case "adlg"
                        Return True
                    Case "trak"
                        Return True
                    Case "garb"
                        Return True
                    Case "ant!"
                        Return True
                    Case "ssce"
                        Return True
                    Case "snde"
                        Return True
                    Case "crea"
                        Return True
                    Case "DECR"
                        Return True
                    Case "fog "
                        Return True
                    Case "mdlg"
                        Return True
                    Case "sfx+"
                        Return True
                    Case "<fx>"
                        Return True
                    Case "snmx"
                        Return True
                    Case "colo"
                        Return True
                    Case "hudg"
                        Return True
                    Case "wgtz"
                        Return True
                    Case "wigl"
                        Return True
                    Case "skin"
                        Return True
                    Case "wgit"
                        Return True
                    Case "bsdt"
                        Return True
                    Case "gldf"
                        Return True
                    Case "ltmp"
                        Return True
                    Case "sbsp"
                        Return True
                    Case "ugh!"
                        Return True
                    Case "ctrl"
                        Return True
                    Case "phmo"
                        Return True
                    Case "egor"
                        Return True
                    Case "weat"
                        Return True
                    Case "vehc"
                        Return True
                    Case "hlmt"
                        Return True
                    Case "fpch"
                        Return True
                    Case "jmad"
                        Return True
                    Case "itmc"
                        Return True
                    Case "clwd"
                        Return True
                    Case "tdtl"
                        Return True
                    Case "phys"
                        Return True
                    ' A code found in neither list, such as "abcd", falls through both selects to
                    ' False.
                    Case Else
                        Return False
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Searches tags 1 through HaloMap.NOTS in turn, because the tag table is indexed from 1. It
    ''' returns the index of the first tag whose TagType1 and Filename both equal the arguments. It
    ''' returns -1 when nothing matches, so callers must test for -1 before they index HaloMap.Tags
    ''' with the result.
    ''' </summary>
    Public Function LocateByTagClassAndFilename(ByVal strDependencyTagClass As String, ByVal strDependencyFilename As String) As Integer
        Dim i As Integer
        For i = 1 To HaloMap.NOTS
            If (HaloMap.Tags(i).TagType1 = strDependencyTagClass) And (HaloMap.Tags(i).Filename = strDependencyFilename) Then
                Return i
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' The title label's text serves as the mode flag. The panel that was showing hands its height
    ''' to the hidden one and then collapses to 0. The label must read exactly "Dependency Swapper"
    ''' for the toggle to go back to the editor.
    ''' </summary>
    Private Sub Arrow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        If lblMetaEditorTitle.Text = "Dependency Swapper" Then
            p.Height = p2.Height
            p2.Height = 0
            lblMetaEditorTitle.Text = "Tag Editor"
            EditingMode = True
        Else
            p2.Height = p.Height
            p.Height = 0
            lblMetaEditorTitle.Text = "Dependency Swapper"
            EditingMode = False
        End If
        ' Switching to the swapper rescans only when a map path is set. Switching to the editor
        ' calls OpenTagEditor whether or not a map is loaded.
        If Not (EditingMode) Then
            If Not (HaloMap.MapFile = "") Then
                'if we clicked swap, then we have to scan the meta.
                GetMeta(Application.StartupPath & "\temp.meta")
                ScanMeta(Application.StartupPath & "\temp.meta")
                Application.DoEvents()
            End If
        Else
            OpenTagEditor()
        End If

    End Sub

    ''' <summary>
    ''' Shows a new, non-modal About window each time the item is clicked.
    ''' </summary>
    Private Sub itmAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmAbout.Click
        Dim fAbout As New frmABout
        fAbout.Show()
    End Sub

    ''' <summary>
    ''' Cancelling the dialog, or ending it with no file name, returns before HaloMap.MapFile is
    ''' touched, so the map that is already loaded stays in place.
    ''' </summary>
    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        With Me.ofdOpen
            .Title = "Select a map to open."
            .FileName = ""
            .Filter = "Halo Map File (*.map)|*.map"
            Dim Ret As DialogResult = .ShowDialog
            If Ret = DialogResult.Cancel Then
                Exit Sub
            ElseIf .FileName = "" Then
                Exit Sub
            End If
            ' MapFile is set before LoadMap(True) is called, in the same order frmMain_Load uses.
            HaloMap.MapFile = ofdOpen.FileName
            LoadMap(True)
        End With
    End Sub

    ''' <summary>
    ''' Returns the title, labels, lists and combo boxes to their empty state, with each label
    ''' keeping only its prefix. It also disables the save, inject and swap buttons until they are
    ''' enabled again.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Me.Text = "Halo Hacker Tools v5"
        trwTags.Nodes.Clear()
        lstTagTypes.Items.Clear()
        lblMetaOffset.Text = "Meta Offset - "
        lblOffset.Text = "Offset - "
        lblValue.Text = "Value - "
        lblIdent.Text = "Identifier - "
        lblMetaSize.Text = "Meta Size - "
        txtFilename.Text = ""
        comT1.Items.Clear()
        comT2.Items.Clear()
        comT3.Items.Clear()
        lblIndexOffset.Text = "Index Offset - "
        lblNOTS.Text = "Number of Tags - "
        lblMagic.Text = "Magic - "
        lstDependencies.Items.Clear()
        lstDependInfo.Items.Clear()
        cmbDependToSwap.Items.Clear()
        cmbDependIdents.Items.Clear()
        btnSaveMeta.Enabled = False
        btnSaveChanges.Enabled = False
        btnInjectMeta.Enabled = False
        btnSwapDepend.Enabled = False
    End Sub

    ''' <summary>
    ''' Set as Default Editor registers the program as "<exe> %1" for .map files, so a map named on
    ''' the command line is opened at start.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Command() returns the whole argument string, and its double quotes are removed. A path
        ' passed as a quoted %1 therefore becomes a plain path. When no argument is given, or the
        ' text is not an existing file (for example, when several arguments are joined together),
        ' the form opens with no map.
        Dim path As String = Replace(Command(), """", "")
        If Not IO.File.Exists(path) Then Exit Sub
        HaloMap.MapFile = path
        LoadMap(True)
    End Sub

    ''' <summary>
    ''' Closing the main form goes through the form's normal close sequence.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A tag node's Tag holds the tag's number; a class node, at the root, changes nothing.
    ''' </summary>
    Private Sub trwTags_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trwTags.AfterSelect
        ' Only child nodes carry a tag number in Tag; class nodes at the root return before
        ' TagInfo is changed.
        If e.Node.Parent Is Nothing Then Exit Sub
        ' Node.Tag is an Object and is converted implicitly to an Integer, which is then used as
        ' the 1-based index into HaloMap.Tags.
        Dim n As Integer = e.Node.Tag
        TagInfo.TagNumber = n
        TagInfo.MetaOffset = HaloMap.Tags(n).MetaOffset
        TagInfo.MetaSize = HaloMap.Tags(n).MetaSize
        TagInfo.Identifier = HaloMap.Tags(n).Identifier
        TagInfo.Filename = HaloMap.Tags(n).Filename
        TagInfo.TagType1 = HaloMap.Tags(n).TagType1
        TagInfo.TagType2 = HaloMap.Tags(n).TagType2
        TagInfo.TagType3 = HaloMap.Tags(n).TagType3
        TagInfo.Offset = HaloMap.Tags(n).Offset
        ' The map file is opened only for the duration of GetSwapValue and is closed before the
        ' labels are filled.
        Dim BR As New IO.BinaryReader(New IO.FileStream(HaloMap.MapFile, IO.FileMode.Open))
        TagInfo.Value = GetSwapValue(n, BR)
        BR.Close()
        ' Offsets, the value and the identifier are shown as hexadecimal with a 0x prefix, while
        ' the meta size is shown in decimal.
        lblOffset.Text = "Offset - 0x" & Hex(CLng(TagInfo.Offset))
        lblValue.Text = "Value - 0x" & Hex(CInt(TagInfo.Value))
        lblMetaOffset.Text = "Meta Offset - 0x" & Hex(CLng(TagInfo.MetaOffset))
        lblMetaSize.Text = "Meta Size - " & TagInfo.MetaSize
        lblIdent.Text = "Identifier - 0x" & Hex(CInt(TagInfo.Identifier))
        txtFilename.Text = TagInfo.Filename
        FindTag1(TagInfo.TagType1)
        FindTag2(TagInfo.TagType2)
        FindTag3(TagInfo.TagType3)
        ' Uses the same branch as Arrow_Click. In swapper mode the newly selected tag's meta is
        ' rescanned; in editor mode OpenTagEditor is called for it.
        If Not EditingMode Then
            GetMeta(Application.StartupPath & "\temp.meta")
            ScanMeta(Application.StartupPath & "\temp.meta")
            Application.DoEvents()
        Else
            OpenTagEditor()
        End If
    End Sub

    ''' <summary>
    ''' Lists the file names of the chosen class's tags, and their identifiers in the same order, which
    ''' lstDependencies_Click relies on.
    ''' </summary>
    Private Sub SwapTags_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SwapTags.SelectedIndexChanged
        ' Both combo boxes are cleared and then filled in the same loop, so item k of
        ' cmbDependToSwap and item k of cmbDependIdents always describe the same tag.
        ' cmbDependToSwap_SelectedIndexChanged depends on this.
        cmbDependToSwap.Items.Clear()
        cmbDependIdents.Items.Clear()
        For I As Integer = 1 To HaloMap.NOTS
            ' Only tags whose TagType1 equals the selected class text exactly are listed. If the
            ' class is "weap", for example, only tags of that class are listed, in table order.
            If HaloMap.Tags(I).TagType1 = SwapTags.Text Then
                cmbDependToSwap.Items.Add(HaloMap.Tags(I).Filename)
                cmbDependIdents.Items.Add(HaloMap.Tags(I).Identifier)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors the chosen file name's position into the identifier list. This works only because
    ''' both lists share one order, and a -1 here also clears the identifier selection.
    ''' </summary>
    Private Sub cmbDependToSwap_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDependToSwap.SelectedIndexChanged
        cmbDependIdents.SelectedIndex = cmbDependToSwap.SelectedIndex
    End Sub

    ''' <summary>
    ''' Points the selected dependency at the chosen tag: its identifier at the offset in field 0 of
    ''' the matching lstDependInfo item, its name pointer 8 bytes before and its class 12 bytes before,
    ''' as Null Out and RecursiveFix write them.
    ''' </summary>
    Private Sub btnSwapDepend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwapDepend.Click
        ' Both a dependency and a replacement tag must be chosen; otherwise the handler shows a
        ' message and writes nothing.
        Dim iDepend As Integer = lstDependencies.SelectedIndex
        If iDepend = -1 Or cmbDependIdents.SelectedIndex = -1 Then MsgBox("Select a dependency and the tag to swap it with.") : Exit Sub
        ' The replacement tag is looked up from the identifier text shown in cmbDependIdents, not
        ' from the file name.
        Dim iTag As Integer = LocateByID(cmbDependIdents.Text)
        ' Each lstDependInfo item holds "|"-separated fields. Field 0 is the offset of the
        ' dependency's identifier, and field 3 is carried over unchanged when the item is rebuilt,
        ' so the item needs at least four fields.
        Dim Info() As String = Split(lstDependInfo.Items(iDepend), "|")
        ' Writes into the map file in place at three positions derived from one offset. With an
        ' offset of 1000, the identifier goes at 1000, the pointer at 992 and the class at 988.
        Dim bw As New IO.BinaryWriter(New IO.FileStream(HaloMap.MapFile, IO.FileMode.Open))
        WriteValue(Val(Info(0)), CInt(HaloMap.Tags(iTag).Identifier), bw)
        ' The pointer written is the tag's FileOffset plus HaloMap.Magic, 8 bytes before the
        ' identifier.
        WriteValue(Val(Info(0)) - 8, CInt(HaloMap.Tags(iTag).FileOffset + HaloMap.Magic), bw)
        ' The class is written reversed, 12 bytes before the identifier, so "weap" is stored as
        ' "paew".
        HHT_Functions.WriteString(Val(Info(0)) - 12, StrReverse(HaloMap.Tags(iTag).TagType1), bw)
        bw.Close()
        ' Rebuilds the info item with the same offset and field 3, but with the new class and the
        ' identifier in hexadecimal without a prefix, so 255 becomes "FF". A later swap of the
        ' same item therefore writes to the same place.
        lstDependInfo.Items(iDepend) = Info(0) & "|" & HaloMap.Tags(iTag).TagType1 & "|" & Hex(CInt(HaloMap.Tags(iTag).Identifier)) & "|" & Info(3)
        ' The visible list entry is updated to "class - filename" so that it matches what was just
        ' written to the map.
        lstDependencies.Items(iDepend) = HaloMap.Tags(iTag).TagType1 & " - " & HaloMap.Tags(iTag).Filename
        MsgBox("Swapping dependencies done!")
    End Sub

End Class
