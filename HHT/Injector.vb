Imports System.IO

Public Class Injector
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    ''' <summary>
    ''' Path is the base folder chosen in btnOpen_Click, and every dependency file is resolved
    ''' against it.
    ''' </summary>
    Dim Path, AddedFile As String
    ''' <summary>
    ''' Set by LoadMeNow, which must be called before any tree or injection step.
    ''' </summary>
    Dim HaloMap As Functions.Functions.HaloMapStruct
    Dim Pos As Integer

#Region " Everything "

    ''' <summary>
    ''' Load the injector and asks the user how he wants to inject the file.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        FBD.Description = "Select the folder that you saved the meta recursively."
        If FBD.ShowDialog = DialogResult.Cancel Then Exit Sub
        Path = FBD.SelectedPath
        OFD.InitialDirectory = Path
        OFD.Title = "Select the file that you started extraction with."
        If OFD.ShowDialog = DialogResult.Cancel Then Exit Sub
        If OFD.FileName = "" Then Exit Sub
        ' For example, "C:\x\gi\levels\multiplayer\snowbound\snowbound[sbsp].meta" with base
        ' "C:\x" is shown as "sbsp - gi\levels\multiplayer\snowbound\snowbound". Everything after
        ' the first "." is cut, and the leading backslash is dropped.
        trvFiles.Nodes.Add(FormatLine(Replace(OFD.FileName, "/", "\"), Replace(Path, "/", "\")) & " - (" & GetNum(OFD.FileName & ".data") & ")")
        ' The root has no parent offset, but every Tag needs a second "|" part because the
        ' handlers rebuild it with Split(Tag, "|")(1).
        trvFiles.Nodes(0).Tag = "l|l"
        ScanForFiles(OFD.FileName & ".data", trvFiles.Nodes(0).FullPath)
        Application.DoEvents()
        Dim Buf2 As String = MsgBox("Do you want HHT to automatically search for files that already exists in the map and use them?", MsgBoxStyle.YesNo, "Search?")
        If Buf2 = vbYes Then FindFiles(trvFiles.Nodes(0))
        MsgBox("Done")
    End Sub

    ''' <summary>
    ''' Reads a file and returns all the text inside of it.
    ''' </summary>
    ''' <param name="Filename">Filename of the file to read.</param>
    ''' <returns>Returns the text inside of the file.</returns>
    ''' <remarks></remarks>
    Function ReadFile(ByVal Filename) As String
        Dim F As StreamReader = File.OpenText(Filename)
        ReadFile = F.ReadToEnd
        F.Close()
    End Function

    ''' <summary>
    ''' Scans the file for dependencies.
    ''' </summary>
    ''' <param name="Filename">Filename of the META.</param>
    ''' <param name="category">Category that you are currently scanning.</param>
    ''' <remarks></remarks>
    Function ScanForFiles(ByVal Filename, ByVal category)
        Dim Lines() As String = Split(ReadFile(Filename), vbCrLf)

        Dim K As Integer
        ' The loop stops one short of UBound because the text is expected to end with CRLF, which
        ' leaves an empty last element. A last line without CRLF is skipped.
        For K = LBound(Lines) To UBound(Lines) - 1
            Dim Fields() As String = Split(Lines(K), "|")
            ' A dependency line reads Dependency|offset|name|type. The file looked for is
            ' name[type].meta.data under the base folder, with doubled backslashes collapsed.
            If Fields(0) = "Dependency" Then
                'This is a dependency
                If File.Exists(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) Then
                    AddFile(Fields(3) & " - " & Fields(2) & IIf(GetNum(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) <> 0, " - (" & GetNum(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) & ")", ""), category, Fields(1))
                    ' snd! dependencies are listed, but their own dependencies are not scanned. Nor
                    ' are those of a file already on the path to this node, whose label has a count,
                    ' so two files that depend on each other end the scan.
                    If Fields(3) <> "snd!" And InStr("|" & category & "|", "|" & Fields(3) & " - " & Fields(2) & " - (") = 0 Then
                        ' The category passed down must equal the FullPath of the node just added.
                        ' That is why it repeats AddFile's label and joins with "|", the tree's
                        ' PathSeparator.
                        Me.ScanForFiles(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\"), category & "|" & Fields(3) & " - " & Fields(2) & IIf(GetNum(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) <> 0, " - (" & GetNum(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) & ")", ""))
                    End If

                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Will find the file name in the path.
    ''' </summary>
    ''' <param name="Stringer"></param>
    ''' <returns>Returns the filename without the path.</returns>
    ''' <remarks></remarks>
    Function SplitFileName(ByVal Stringer) As String
        Dim X() As String = Split(Stringer, "\")
        SplitFileName = X(UBound(X))
    End Function

    ''' <summary>
    ''' Will find the path of the file.
    ''' </summary>
    ''' <param name="Stringer"></param>
    ''' <returns>Path of the file without the file name.</returns>
    ''' <remarks></remarks>
    Function GetPath(ByVal Stringer) As String
        Dim X() As String = Split(Stringer, "\")

        Dim I As Integer
        For I = 0 To UBound(X) - 1
            ' Keeps the trailing backslash. A name with no backslash gives Nothing.
            GetPath &= X(I) & "\"
        Next
    End Function

    ''' <summary>
    ''' Adds file recursivly in the treeview.
    ''' </summary>
    ''' <param name="Filename">File that is dependent.</param>
    ''' <param name="Category">Category which the dependent is called.</param>
    ''' <param name="Position">The id (reflexive) of the dependent.</param>
    ''' <remarks></remarks>
    Function AddFile(ByVal Filename, ByVal Category, ByVal Position)
        'We know that together the category and the filename is unique. So I just have to find the category of the parent
        Me.AddedFile = Filename
        ' CheckNodes is recursive, so the new node's label and offset travel through these fields.
        ' They must be set before the call.
        Pos = Position
        CheckNodes(Me.trvFiles.Nodes(0), Category)
    End Function

#End Region

    Private Sub trvFiles_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvFiles.AfterSelect
        Dim AllResolved As Boolean
        ' Inject is enabled only when every child is marked as resolved, because the children's
        ' identifiers are written during injection.
        If e.Node.GetNodeCount(0) = 0 Then
            AllResolved = True
        Else
            AllResolved = True
            Dim I As Integer
            For I = 0 To e.Node.GetNodeCount(0) - 1
                Dim NodeColor As Color = e.Node.Nodes(I).ForeColor
                ' The resolved mark is set with Color.FromArgb(RGB(255, 0, 0)) and compared
                ' against the same RGB value, so both sides must change together.
                If NodeColor.ToArgb = RGB(255, 0, 0) Then
                Else
                    AllResolved = False
                End If
            Next
        End If
        If AllResolved = True Then
            Me.btInject.Enabled = True
            ' The map tag chosen on the right must still fit this node's meta.
            If Not Me.trwfiles.SelectedNode Is Nothing Then trwfiles_AfterSelect(Me.trwfiles, New TreeViewEventArgs(Me.trwfiles.SelectedNode))
        Else
            Me.btInject.Enabled = False
        End If
        If IsNumeric(Split(e.Node.Tag, "|")(0)) Then
            Me.lblStatus.Text = "This Item Replaces or Uses: " & HaloMap.Tags(Split(e.Node.Tag, "|")(0)).Filename
        Else
            Me.lblStatus.Text = "This Item Replaces or Uses: Nothing"
        End If
    End Sub


    Private Function CheckNodes(ByVal iNode As System.Windows.Forms.TreeNode, ByVal nPath As String)
        Dim NewNode As New TreeNode
        Dim I As Integer = 0
        For I = 0 To iNode.GetNodeCount(0) - 1
            If iNode.Nodes(I).FullPath = nPath Then
                'This means yes we found the parent
                'now we need to check if the parent can handle the file.
                If Val(Split(Split(iNode.Nodes(I).FullPath, "|")(UBound(Split(iNode.Nodes(I).FullPath, "|"))), " - ")(2).Replace("(", "").Replace(")", "")) > iNode.Nodes(I).GetNodeCount(0) Then
                    'meaning yes parent can handle the node
                    NewNode = New TreeNode
                    NewNode.Text = Me.AddedFile
                    ' The blank first part means no map tag is assigned yet. The second part is
                    ' the offset in the parent's meta where this tag's identifier goes.
                    NewNode.Tag = " |" & Me.Pos
                    iNode.Nodes(I).Nodes.Add(NewNode)
                    Exit Function
                Else
                    'We tried
                End If
            Else
                'File can't be here, maybe somewhere else
                If iNode.Nodes(I).GetNodeCount(0) <> 0 Then CheckNodes(iNode.Nodes(I), nPath)
            End If
        Next
        If iNode.FullPath = nPath Then
            'Same junk here
            If InStr(iNode.FullPath, "|") = -1 Then
                'This means it either a category or the file name
                If Val(Split(Split(iNode.FullPath, "|")(UBound(Split(iNode.FullPath, "|"))), " - ")(2).Replace("(", "").Replace(")", "")) > iNode.GetNodeCount(0) Then
                    NewNode = New TreeNode
                    NewNode.Text = Me.AddedFile
                    NewNode.Tag = " |" & Me.Pos
                    iNode.Nodes.Add(NewNode)
                Else
                    Exit Function
                End If
            Else
                If Val(Split(iNode.FullPath, " - ")(2).Replace("(", "").Replace(")", "")) > iNode.GetNodeCount(0) Then
                    NewNode = New TreeNode
                    NewNode.Text = Me.AddedFile
                    NewNode.Tag = " |" & Me.Pos
                    iNode.Nodes.Add(NewNode)
                Else
                    Exit Function
                End If
            End If
        Else
            'This is definatly not the right selection
        End If
    End Function

    ''' <summary>
    ''' This function checks to see if you are trying to inject the same file more than once.
    ''' </summary>
    ''' <param name="iNode">First node.</param>
    ''' <param name="nPath">Tag id that you want to check to see if it was already used.</param>
    ''' <returns>Returns boolean.</returns>
    ''' <remarks></remarks>
    Private Function CheckNodes2(ByVal iNode As System.Windows.Forms.TreeNode, ByVal nPath As String) As Boolean
        Dim NewNode As New TreeNode
        Dim I As Integer = 0
        CheckNodes2 = False
        For I = 0 To iNode.GetNodeCount(0) - 1
            If Split(iNode.Nodes(I).Tag, "|")(0) = nPath Then
                'This means file is already in use.
                CheckNodes2 = True
                Exit For
            Else
                'File can't be here, maybe somewhere else
                If iNode.Nodes(I).GetNodeCount(0) <> 0 Then
                    If CheckNodes2(iNode.Nodes(I), nPath) Then
                        CheckNodes2 = True
                        Exit For
                    End If
                End If
            End If
        Next
        ' The start node itself counts as well.
        If Split(iNode.Tag, "|")(0) = nPath Then
            'Same junk here
            CheckNodes2 = True
        Else
            'This is definatly not the right selection
        End If
    End Function

    ''' <summary>
    ''' Loads a halo map object into this class so that it can use it.
    ''' </summary>
    ''' <param name="Map">Halo map object.</param>
    ''' <remarks>Halo map object must be of the type HaloMapStruct from Functions.</remarks>
    Function LoadMeNow(ByVal Map) As Object
        Me.Show()
        HaloMap = Map
        LoadTreeview(Map.Tree)
    End Function

    Function LoadTreeview(ByVal Tree As TreeView)
        Dim I As Integer = 0
        Dim CategoryNode As New TreeNode
        Dim TagNode As New TreeNode
        ' Copies two levels only: category nodes whose Tag is the type, and tag nodes whose Tag is
        ' the map tag number. FindFiles depends on this layout.
        For I = 0 To Tree.GetNodeCount(0) - 1
            CategoryNode = New TreeNode
            CategoryNode.Text = Tree.Nodes(I).Text
            CategoryNode.Tag = Tree.Nodes(I).Tag
            Dim J As Integer = 0
            For J = 0 To Tree.Nodes(I).GetNodeCount(0) - 1
                TagNode = New TreeNode
                TagNode.Text = Tree.Nodes(I).Nodes(J).Text
                TagNode.Tag = Tree.Nodes(I).Nodes(J).Tag
                CategoryNode.Nodes.Add(TagNode)
            Next
            Me.trwfiles.Nodes.Add(CategoryNode)
        Next
    End Function

    Private Sub trwfiles_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trwfiles.AfterSelect
        'Checks to see if the node selected is gonna prove usefull ^_^
        If IsNumeric(e.Node.Tag) Then
            'Alright the node is usefull, now we have to check if file exists
            Me.btUse.Enabled = True
            ' sbsp targets can only be reused, not injected.
            If e.Node.Parent.Tag = "sbsp" Then
                Me.btInject.Enabled = False
            Else
                'First we have to find the allocated space
                Dim Pos As Integer
                ' This reads the selected node in the left tree, so a node must be selected there.
                ' The length of the .meta file, not the .meta.data, is compared with the slot
                ' size, and equal sizes are accepted.
                Pos = FileLen(Replace(Path & "\" & Split(Me.trvFiles.SelectedNode.Text, " - ")(1) & "[" & Split(Me.trvFiles.SelectedNode.Text, " - ")(0) & "].meta", "\\", "\"))
                Dim Space As Integer = HaloMap.Tags(e.Node.Tag).MetaSize
                If Pos > Space Then
                    Me.lblSize.Text = "Allocated space is too small. Can't Inject"
                    Me.btInject.Enabled = False
                ElseIf Pos <= Space Then
                    Me.lblSize.Text = "Allocated space is greater than or equal to necessary space. Can Inject"
                    ' Every child of the node on the left must be resolved too, as in trvFiles_AfterSelect.
                    Me.btInject.Enabled = Me.trvFiles.SelectedNode.Nodes.Cast(Of TreeNode).All(Function(n) n.ForeColor.ToArgb = RGB(255, 0, 0))
                End If
            End If
        Else
            Me.btInject.Enabled = False
            Me.btUse.Enabled = False
        End If
    End Sub

    Private Sub btInject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btInject.Click
        Dim Lamebutt As String

        ' Warns when another node in the tree already maps to this tag.
        If Me.CheckNodes2(Me.trvFiles.Nodes(0), trwfiles.SelectedNode.Tag) = True Then
            Lamebutt = MsgBox("This Item is in use by another item, do you want to continue with the injection?", MsgBoxStyle.YesNoCancel)
            If Lamebutt <> vbYes Then Exit Sub
        Else
        End If

        ' The map tag number replaces the first part, and the offset from the parent's Dependency
        ' line is kept.
        trvFiles.SelectedNode.Tag = trwfiles.SelectedNode.Tag & "|" & Split(trvFiles.SelectedNode.Tag, "|")(1)

        InjectMeta(Replace(Path & "\" & Split(Me.trvFiles.SelectedNode.Text, " - ")(1) & "[" & Split(Me.trvFiles.SelectedNode.Text, " - ")(0) & "].meta", "\\", "\"), Me.trwfiles.SelectedNode.Tag, Split(Me.trvFiles.SelectedNode.Text, " - ")(0))
        Me.trvFiles.SelectedNode.ForeColor = Color.FromArgb(RGB(255, 0, 0))
        ' Every other node with the same type and name is bound to the same map tag and marked
        ' resolved.
        FindFiles(Me.trvFiles.Nodes(0), Me.trvFiles.SelectedNode.Text)
        ' Reaching the root ends the session and returns the map to the main form.
        If Me.trvFiles.SelectedNode Is Me.trvFiles.Nodes(0) Then
            MsgBox("You are done injecting.")
            Me.Close()
        Else

        End If
    End Sub

    ''' <summary>
    ''' Simply gets the 4 letter tag type out of the meta name.
    ''' </summary>
    ''' <param name="Stringer">Meta name.</param>
    ''' <returns>Returns the tag type.</returns>
    ''' <remarks></remarks>
    Function GetTag(ByVal Stringer) As String
        Dim I As Integer = 0
        For I = 1 To Len(Stringer)
            If Mid(Stringer, I, 1) = "[" Then
                ' Returns the four characters after the first "[". With no "[", the result is
                ' Nothing.
                GetTag = Mid(Stringer, I + 1, 4)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Injects the meta into the filename located.
    ''' </summary>
    ''' <param name="Filename">Filename of the meta(data).</param>
    ''' <param name="TagNumber">Id of the tag being injected into.</param>
    ''' <param name="TagType">The type of the tag (raw meta).</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function InjectMeta(ByVal Filename, ByVal TagNumber, ByVal TagType) As String
        ' The meta goes into the target tag's existing slot; its offset and size stay as they are.
        Dim MetaOffset As Integer = HaloMap.Tags(TagNumber).MetaOffset
        Dim MetaSize As Integer = HaloMap.Tags(TagNumber).MetaSize

        Dim fs As New FileStream(Filename, FileMode.Open)
        Dim br As New BinaryReader(fs)

        Dim fs2 As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim bw As New BinaryReader(fs2)

        bw.BaseStream.Seek(MetaOffset, SeekOrigin.Begin)

        Dim r As Integer
        For r = 1 To br.BaseStream.Length
            bw.BaseStream.WriteByte(br.ReadByte)
        Next
        If fs.Length < MetaSize Then
            ' When the new meta is shorter than the slot, zeros are written through the last byte
            ' of the slot, MetaOffset + MetaSize - 1.
            bw.BaseStream.Seek(MetaOffset + fs.Length, SeekOrigin.Begin)
            For p As Integer = 1 To MetaSize - fs.Length
                bw.BaseStream.WriteByte(0)
            Next
        End If
        br.Close()
        fs.Close()
        br = Nothing
        fs = Nothing
        bw.Close()
        fs2.Close()
        bw = Nothing
        fs2 = Nothing

        ' These patches must run after the copy, or the copy would overwrite them. They must also
        ' run after the map stream is closed, because each helper opens the map again with
        ' FileMode.Open and a stream still open here would block it.
        FixReflexives(Filename & ".data", MetaOffset)
        ' Each child of the selected node must already carry a map tag number in its Tag. That
        ' tag's identifier is written at MetaOffset plus the child's offset from its Dependency
        ' line.
        FixIdents(Me.trvFiles.SelectedNode, MetaOffset)
        'Now we have to change the tag type
        SetTagType1(TagNumber, TagType)
        If HaloMap.MapVersion = 5 Then
            ' Raw data is offered only for map version 5, and only when a folder named after the
            ' file without ".meta" exists beside it.
            If IO.Directory.Exists(Filename.Remove(Len(Filename) - 5, 5) & "\") Then
                If InStr(Filename, "[bitm]") <> 0 Then
                    Dim Buf As String = MsgBox("Do you want to inject the raw meta?", MsgBoxStyle.YesNo)
                    If Buf = vbYes Then
                        Me.BIT = New bitm.Bitmap()
                        Me.BIT.SelectBitmap(HaloMap, Me.trwfiles.SelectedNode.Tag)
                        Me.BIT.InjectData(Filename.Remove(Len(Filename) - 5, 5) & "\")
                        Me.BIT = Nothing
                        Exit Function
                    End If
                ElseIf InStr(Filename, "[snd!]") <> 0 Then
                    Dim Buf As String = MsgBox("Do you want to inject the raw meta?", MsgBoxStyle.YesNo)
                    If Buf = vbYes Then
                        Me.SND = New _snd.Sound
                        Me.SND.SelectSound(HaloMap, Me.trwfiles.SelectedNode.Tag)
                        Me.SND.InjectData(Filename.Remove(Len(Filename) - 5, 5) & "\")
                        Me.SND = Nothing
                        Exit Function
                    End If
                Else
                End If
            Else
            End If
        Else
            'nothing special
        End If
    End Function

#Region " Fix Tag Pointers "

    ''' <summary>
    ''' Gets the tag id from the identifier in the head of the meta.
    ''' </summary>
    ''' <param name="TagNumber">Identifier.</param>
    ''' <returns>Returns the tagnumber.</returns>
    ''' <remarks></remarks>
    Function GetIdent(ByVal TagNumber) As String
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As New BinaryReader(fs)

        ' Index entries are 32 bytes each and tag numbers start at 1. For example, tag 3 with
        ' IndexOffset 4096 starts at 4096 + 2 * 32 = 4160, so its identifier is read at 4172.
        br.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 12, SeekOrigin.Begin)
        GetIdent = br.ReadInt32
        br.Close()
        fs.Close()
        br = Nothing
        fs = Nothing
    End Function

    ''' <summary>
    ''' Fixes the types of the meta.
    ''' </summary>
    ''' <param name="TagNumber">Tag id (Reflexive)</param>
    ''' <param name="TagTypeData">Tag type (bsp, weapon, scnr, etc).</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SetTagType1(ByVal TagNumber, ByVal TagTypeData) As String
        If Len(TagTypeData) <> 4 Then Exit Function
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim bw As New BinaryReader(fs)

        bw.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32), SeekOrigin.Begin)

        ' The type is stored with its four characters reversed, so "bitm" is written as "mtib". A
        ' type that is not exactly four characters leaves the entry untouched.
        TagTypeData = HHT_Functions.ReverseString(TagTypeData)
        bw.BaseStream.WriteByte(Asc(Mid(TagTypeData, 1, 1)))
        bw.BaseStream.WriteByte(Asc(Mid(TagTypeData, 2, 1)))
        bw.BaseStream.WriteByte(Asc(Mid(TagTypeData, 3, 1)))
        bw.BaseStream.WriteByte(Asc(Mid(TagTypeData, 4, 1)))

        bw.Close()
        fs.Close()
        bw = Nothing
        fs = Nothing
    End Function

#End Region

    Function LocateByTagClassAndFilename(ByVal strDependencyTagClass As String, ByVal strDependencyFilename As String) As Integer
        'Find the dependency in the map
        Dim I As Integer
        For I = 1 To HaloMap.NOTS
            ' Tag numbers are 1-based and run up to NOTS.
            If HaloMap.Tags(I).TagType1 = strDependencyTagClass And HaloMap.Tags(I).Filename = strDependencyFilename Then
                'fix tag pointer locator
                Return I
            End If
        Next
        'Clearly we cannot find this dependency
        'we're probably looking at a corrupt, bad or incompatible halo map/meta
        Return -1
    End Function

    Function FixReflexives(ByVal Filename, ByVal MetaOffset) As String

        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim bw As New BinaryWriter(fs)

        Dim Buf() As String = Split(ReadFile(Filename), vbCrLf)
        Dim K As Integer
        Dim TagType1 As String, TagType2, TagType3
        For K = LBound(Buf) To UBound(Buf) - 1
            Dim Fields() As String = Split(Buf(K), "|")
            If Fields(0) = "Tags" Then
                TagType1 = Fields(1).Substring(0, 4)
                TagType2 = Fields(1).Substring(4, 4)
                TagType3 = Fields(1).Substring(8, 4)
            ElseIf Fields(0) = "Reflexive" Then
                bw.BaseStream.Seek(Val(Fields(1)) + MetaOffset, SeekOrigin.Begin)
                ' The value written is a map address, not a file offset. With Fields(2) = 16,
                ' MetaOffset = 1000 and Magic = 5000, the value 6016 is written at file offset
                ' Val(Fields(1)) + 1000.
                Dim IV As Integer = Val(Fields(2)) + MetaOffset + HaloMap.Magic
                bw.Write(IV)
            ElseIf Fields(0) = "LoneID" Then
                ' Only the first tag with this class and filename is used. With no match (-1) the
                ' field keeps its injected value.
                Dim S As String = LocateByTagClassAndFilename(Fields(3), Fields(2))
                If S > 0 Then
                    bw.BaseStream.Seek(Val(Fields(1)) + MetaOffset, SeekOrigin.Begin)
                    Dim sValue As Integer = CInt(HaloMap.Tags(S).Identifier)
                    bw.Write(sValue)
                End If
                ' This relies on the Tags line coming before the LoneID lines. When both the
                ' injected tag and the referenced tag are snd!, the target tag's own identifier is
                ' written, replacing any value written just above.
                If Fields(0) = "LoneID" And TagType1 = "snd!" And Fields(3) = "snd!" Then
                    bw.BaseStream.Seek(Val(Fields(1)) + MetaOffset, SeekOrigin.Begin)
                    Dim sValue As Integer = CInt(HaloMap.Tags(Me.trwfiles.SelectedNode.Tag).Identifier)
                    bw.Write(sValue)
                End If
            Else
                'We dont care, this is useless
            End If
        Next
        bw.Close()
        fs.Close()
        bw = Nothing
        fs = Nothing
    End Function

    ''' <summary>
    ''' Fixes the identifiers in the new meta.
    ''' </summary>
    ''' <param name="Node">First node.</param>
    ''' <param name="MetaOffset">Meta offset.</param>
    ''' <returns>Nothing.</returns>
    ''' <remarks></remarks>
    Function FixIdents(ByVal Node As TreeNode, ByVal MetaOffset As Integer)
        Dim iNode As Integer
        For iNode = 0 To Node.GetNodeCount(0) - 1
            Me.WriteValue(Val(Split(Node.Nodes(iNode).Tag, "|")(1) + MetaOffset), CInt(GetIdent(Val(Split(Node.Nodes(iNode).Tag, "|")(0)))))
        Next
    End Function

    ''' <summary>
    ''' Writes a value of type integer to a certain offset in the meta.
    ''' </summary>
    ''' <param name="Offset">Where to write the value to.</param>
    ''' <param name="Value">Value to be written of type integer (4 bytes).</param>
    ''' <remarks></remarks>
    Function WriteValue(ByVal Offset As Integer, ByVal Value As Integer)
        ' Any error while opening or writing is swallowed, and the value is simply not written.
        On Error GoTo olluso
        Dim fs2 As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim bw As New BinaryWriter(fs2)

        bw.BaseStream.Seek(Offset, SeekOrigin.Begin)
        bw.Write(Value)
        bw.Close()
        fs2.Close()
        bw = Nothing
        fs2 = Nothing
olluso:
    End Function

    ''' <summary>
    ''' If you want to use the currently loaded file instead of injecting a new one.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btUse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btUse.Click

        Me.trvFiles.SelectedNode.Tag = Me.trwfiles.SelectedNode.Tag & "|" & Split(trvFiles.SelectedNode.Tag, "|")(1)
        ' Only sbsp nodes get their children's identifiers patched into the existing meta. Other
        ' reused tags are left as they are.
        If trvFiles.SelectedNode.Text.Substring(0, 4) = "sbsp" Then
            Me.FixIdents(Me.trvFiles.SelectedNode, HaloMap.Tags(Me.trwfiles.SelectedNode.Tag).MetaOffset)
        End If
        Me.trvFiles.SelectedNode.ForeColor = Color.FromArgb(RGB(255, 0, 0))
        FindFiles(Me.trvFiles.Nodes(0), Me.trvFiles.SelectedNode.Text)
        If Me.trvFiles.SelectedNode Is Me.trvFiles.Nodes(0) Then
            MsgBox("You are done injecting.")
            Me.Close()
        Else
            'Continue
        End If

    End Sub

    ''' <summary>
    ''' Formats the lines to be added in the treeview.
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <param name="PathToRemove"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FormatLine(ByVal Path, ByVal PathToRemove) As String
        ' gi\levels\multiplayer\snowbound\snowbound[sbsp].data
        Return GetTag(Split(Replace(Path, PathToRemove, ""), ".")(0)) & " - " & Mid(Split(Split(Replace(Path, PathToRemove, ""), ".")(0), "[")(0), 2, Len(Split(Split(Replace(Path, PathToRemove, ""), ".")(0), "[")(0)) - 1)
    End Function

    ''' <summary>
    ''' Marks every node whose tag type and name match a tag that already exists in the map and links it to that tag.
    ''' </summary>
    ''' <param name="iNode">First Node.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindFiles(ByVal inode As TreeNode)
        ' Node text is "type - name" or "type - name - (n)". Only the first two parts are matched.
        Dim Category As String = Split(inode.Text, " - ")(0)
        Dim Filename As String = Split(inode.Text, " - ")(1)
        Dim I, J As Integer
        For I = 0 To Me.trwfiles.GetNodeCount(0) - 1
            If Me.trwfiles.Nodes(I).Tag = Category Then
                For J = 0 To Me.trwfiles.Nodes(I).GetNodeCount(0) - 1
                    If Me.trwfiles.Nodes(I).Nodes(J).Text = Filename Then
                        ' If several map tags share the same type and name, the last one in the
                        ' list wins. The offset part of the Tag is kept.
                        inode.Tag = Me.trwfiles.Nodes(I).Nodes(J).Tag & "|" & Split(inode.Tag, "|")(1)
                        inode.ForeColor = Color.FromArgb(RGB(255, 0, 0))
                    Else
                    End If
                Next
            Else
            End If
        Next
        If inode.GetNodeCount(0) <> 0 Then
            For I = 0 To inode.GetNodeCount(0) - 1
                FindFiles(inode.Nodes(I))
            Next
        End If
    End Function

    Private Function FindFiles(ByVal Inode As TreeNode, ByVal ItemName As String)
        Dim category As String = Split(ItemName, " - ")(0)
        Dim Filename As String = Split(ItemName, " - ")(1)
        ItemName = category & " - " & Filename
        ' The "(n)" count is ignored, so every copy of the same tag matches regardless of where it
        ' sits in the tree.
        If Split(Inode.Text, " - ")(0) & " - " & Split(Inode.Text, " - ")(1) = ItemName Then
            Inode.Tag = Me.trwfiles.SelectedNode.Tag & "|" & Split(Inode.Tag, "|")(1)
            Inode.ForeColor = Color.FromArgb(RGB(255, 0, 0))
        End If
        If Inode.GetNodeCount(0) <> 0 Then
            Dim I As Integer
            For I = 0 To Inode.GetNodeCount(0) - 1
                FindFiles(Inode.Nodes(I), ItemName)
            Next
        End If
    End Function

    ''' <summary>
    ''' Reads the meta.data file and gets the amount of dependencies in it.
    ''' </summary>
    ''' <param name="Filename">Filename of the meta.data file.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetNum(ByVal Filename) As Integer
        GetNum = 0
        Dim Lines() As String = Split(ReadFile(Filename), vbCrLf)
        Dim K As Integer
        ' This uses the same existence test as ScanForFiles, so the count matches the number of
        ' children that can be added.
        For K = LBound(Lines) To UBound(Lines) - 1
            Dim Fields() As String = Split(Lines(K), "|")
            If Fields(0) = "Dependency" Then
                If File.Exists(Replace(Path & "\" & Fields(2) & "[" & Fields(3) & "].meta.data", "\\", "\")) Then
                    GetNum += 1
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Changes the filename to the new filename (used for NULL (previously) or scenario tag).
    ''' </summary>
    ''' <param name="TagNumber">Identifier of the tag.</param>
    ''' <param name="Text">New filename.</param>
    ''' <param name="LenOfT">Length of the Text variable (Len(Text)).</param>
    ''' <param name="MaxLen">Max number of characters allowed to write.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SetFilename(ByVal TagNumber As Integer, ByVal Text As String, ByVal LenOfT As Integer, ByVal MaxLen As Integer)
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As New BinaryReader(fs)

        ' The filename pointer sits 16 bytes into the index entry and is a map address.
        ' Subtracting Magic turns it back into a file offset.
        br.BaseStream.Seek((HaloMap.IndexOffset + ((TagNumber - 1) * 32)) + 16, SeekOrigin.Begin)
        Dim nOffset As Double
        nOffset = br.ReadInt32
        nOffset = nOffset - HaloMap.Magic
        br.BaseStream.Seek(nOffset, SeekOrigin.Begin)

        ' Shorter text is padded with Chr(0) up to MaxLen, and exactly MaxLen bytes are written.
        If LenOfT < MaxLen Then
            Do Until Len(Text) = MaxLen
                If Len(Text) < MaxLen Then
                    Text = Text & Chr(0)
                End If
            Loop
        End If

        Dim ua As Integer
        For ua = 1 To MaxLen
            br.BaseStream.WriteByte(Asc(Mid(Text, ua, 1)))
        Next
        br.Close()
        fs.Close()
        br = Nothing
        fs = Nothing
    End Function

    Private Sub Injector_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Hands the map back to the main form however this window is closed.
        Call HHT_Functions.fmain.LoadMeNow(Me.HaloMap)
    End Sub

#Region " Variables "

    Dim BIT As bitm.Bitmap
    Dim SND As _snd.Sound

#End Region
End Class
