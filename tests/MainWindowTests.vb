''' <summary>
''' Drives frmMain and the Injector form through their controls against small maps built with
''' TestMaps, then checks labels, lists and the bytes written back to disk. DependencyMap builds the
''' shared fixture, Opened loads it into a shown frmMain, and SelectTag picks a tag as a tree click
''' would. Most tests call these three in that order before pressing a button. SavedMeta and
''' RecursiveSave answer the save dialogs through a Boxes queue, and their output files feed the
''' inject tests. Each test works on maps and files in its own temporary folder, and the assembly
''' attribute keeps tests from running in parallel.
''' </summary>
Public Class MainWindowTests
    ''' <summary>
    ''' A weapon whose meta holds one bitmap dependency (class at 0, identifier at 12) and a
    ''' reflexive (count at 20, pointer at 24 to meta + 16), two bitmaps and a sound.
    ''' </summary>
    Public Shared Function DependencyMap(Optional ByVal version As Byte = 7) As String
        Dim path As String = TempFile("dep.map")
        ' The 32-byte weapon meta gets mtib at 0, the bitmap class byte-reversed as WriteMap
        ' stores classes, and Ident(1) at 12, the first bitmap's identifier, since WriteMap gives
        ' the tag written i-th Ident(i).
        Dim weapon As IO.BinaryWriter = Layout(32)
        weapon.Write(Text.Encoding.ASCII.GetBytes("mtib")) : weapon.Seek(12, 0) : weapon.Write(Ident(1))
        WriteMap(path, version, New MapTag("weap", "weapons\gun", Done(weapon)), New MapTag("bitm", "bitmaps\one", Zeros(160)), New MapTag("bitm", "bitmaps\two", Zeros(160)), New MapTag("snd!", "sounds\three", Zeros(256)))
        ' The reflexive needs the weapon's file offset and the map's Magic, which are only known
        ' once the map exists, so the map is loaded back and two words are patched in place;
        ' Tags(1) is the weapon, the first tag written.
        Dim map As HaloMapStruct = LoadMap(path)
        Poke(path, map.Tags(1).MetaOffset + 20, 1)
        ' Pointers hold file offset plus Magic: WriteMap places this weapon meta at 0x8DC, so the
        ' word becomes 0x8DC + 16 + 0x4043F800 = 0x404400EC.
        Poke(path, map.Tags(1).MetaOffset + 24, map.Tags(1).MetaOffset + 16 + map.Magic)
        Return path
    End Function

    Public Shared Function Opened(ByVal path As String) As HHT.frmMain
        ' The form is shown before the path is set and loaded; the caller gets the live form and
        ' closes it when it needs to.
        Dim main As New HHT.frmMain
        main.Show()
        main.HaloMap.MapFile = path
        main.LoadMap(True)
        Return main
    End Function

    Public Shared Sub SelectTag(ByVal main As HHT.frmMain, ByVal tag As Integer)
        ' Searches only the second tree level, the children of each top-level node, for a node
        ' whose Tag equals the tag index; First throws if none matches, and setting SelectedNode
        ' is what fills the labels and lists read afterwards.
        main.trwTags.SelectedNode = main.trwTags.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag = tag)
    End Sub

    <Fact>
    Public Sub MapNamedOnTheCommandLineOpensAtStart()
        ' The space in the file name checks that the path reaches the program as one quoted
        ' argument.
        Dim path As String = TempFile("my map.map")
        IO.File.Move(DependencyMap(), path)
        Dim registry As String = IO.Path.GetDirectoryName(path)
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HHT.exe") & """ """ & path & """") With {.UseShellExecute = False}
        ' HOME points at the map's own temporary folder, so any XML the program saves under its
        ' home lands where the loop below searches.
        start.EnvironmentVariables("HOME") = registry
        Using program As Process = Process.Start(start)
            Dim saved As Boolean = False
            ' Polls up to 60 times at 500 ms, about 30 seconds, for an XML file that contains the
            ' map path; finding one counts as the map having opened at start.
            For i As Integer = 1 To 60
                Threading.Thread.Sleep(500)
                saved = IO.Directory.GetFiles(registry, "*.xml", IO.SearchOption.AllDirectories).Any(Function(f) IO.File.ReadAllText(f).Contains(path))
                If saved Then Exit For
            Next
            ' The process is killed whether or not the path showed up, and before the assert, so a
            ' failing run does not leave it open.
            program.Kill()
            Assert.True(saved)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingATagShowsItsValuesAndDependencies()
        Dim main As HHT.frmMain = Opened(DependencyMap())
        SelectTag(main, 1)
        ' The offset label is hex and the size label decimal; the identifier is Ident(0) because
        ' the weapon was written first.
        Assert.Equal("Meta Offset - 0x" & Hex(CLng(main.HaloMap.Tags(1).MetaOffset)), main.lblMetaOffset.Text)
        Assert.Equal("Meta Size - 32", main.lblMetaSize.Text)
        Assert.Equal("Identifier - 0x" & Hex(Ident(0)), main.lblIdent.Text)
        Assert.Equal("weapons\gun", main.txtFilename.Text)
        Assert.Equal("weap", main.comT1.Text)
        ' Exactly one dependency is listed, the identifier at 12; bitmaps\two and the sound are
        ' not referenced by the weapon's meta.
        Assert.Equal({"bitm - bitmaps\one"}, main.lstDependencies.Items.Cast(Of String))
        ' A rescan must keep that same dependency in the list.
        main.ScanMeta2(Nothing)
        Assert.Contains("bitm - bitmaps\one", main.lstDependencies.Items.Cast(Of String))
        main.mnuExit.PerformClick()
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub SwapWritesTheChosenTagIntoTheDependency()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        ' Picks class snd!, then the first tag of that class, sounds\three, the only one, then the
        ' single dependency to replace.
        main.SwapTags.SelectedIndex = main.SwapTags.FindStringExact("snd!")
        main.cmbDependToSwap.SelectedIndex = 0
        main.lstDependencies.SelectedIndex = 0
        Using boxes As New Boxes
            main.btnSwapDepend.PerformClick()
            Assert.Equal({"Swapping dependencies done!"}, boxes.Shown)
        End Using
        Dim meta As Integer = main.HaloMap.Tags(1).MetaOffset
        ' The swap rewrites all three words of the dependency: the class at 0 byte-reversed, the
        ' word at 4 as the sound's FileOffset plus Magic, and the identifier at 12 as Ident(3),
        ' the sound being the fourth tag written.
        Assert.Equal("!dns", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(path), meta, 4))
        Assert.Equal(CInt(main.HaloMap.Tags(4).FileOffset + main.HaloMap.Magic), Peek(path, meta + 4))
        Assert.Equal(Ident(3), Peek(path, meta + 12))
        Assert.Equal("snd! - sounds\three", main.lstDependencies.Items(0))
    End Sub

    <Fact>
    Public Sub SwapWithNothingChosenWritesNothing()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        Dim before As Byte() = IO.File.ReadAllBytes(path)
        Using boxes As New Boxes
            main.btnSwapDepend.PerformClick()
            ' With no class, tag or dependency chosen, the click shows exactly one message and
            ' must leave every byte of the map unchanged.
            Assert.Single(boxes.Shown)
        End Using
        Assert.Equal(before, IO.File.ReadAllBytes(path))
    End Sub

    Private Shared Function SavedMeta(ByVal main As HHT.frmMain) As String
        ' Saves the selected tag through the save dialog answered with a fresh temporary path; the
        ' Boxes instance must live through PerformClick because the modal dialog is answered from
        ' its timer during that call.
        Dim file As String = TempFile("gun[weap].meta")
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.btnSaveMeta.PerformClick()
        End Using
        Return file
    End Function

    <Fact>
    Public Sub SaveMetaWritesTheMetaAndItsData()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        Dim file As String = SavedMeta(main)
        ' The .meta file is the raw 32 meta bytes copied out of the map.
        Assert.Equal(IO.File.ReadAllBytes(path).Skip(main.TagInfo.MetaOffset).Take(32), IO.File.ReadAllBytes(file))
        ' The parent classes, 0xFF in the index, come out as null; the dependency line gives
        ' offset 12 with its target's name and class, the reflexive line offset 24 and target 16,
        ' its pointer minus the meta's own address.
        Assert.Equal({"Filename|weapons\gun", "Tags|weapnullnull", "Dependency|12|bitmaps\one|bitm", "Reflexive|24|16"}, IO.File.ReadAllLines(file & ".data"))
        ' A bare identifier with no class beside it, planted at 4 in the sound's zeroed meta, is
        ' saved as a LoneID line naming the tag it points to.
        Poke(path, main.HaloMap.Tags(4).MetaOffset + 4, Ident(1))
        SelectTag(main, 4)
        file = SavedMeta(main)
        Assert.Contains("LoneID|4|bitmaps\one|bitm", IO.File.ReadAllLines(file & ".data"))
    End Sub

    ''' <summary>Saves the weapon of a DependencyMap recursively and returns the folder.</summary>
    Public Shared Function RecursiveSave(ByVal version As Byte) As String
        ' With chkRecursive set, the queued path goes to the folder browser rather than a file
        ' dialog; the function's name serves as its return variable.
        Dim main As HHT.frmMain = Opened(DependencyMap(version))
        SelectTag(main, 1)
        main.chkRecursive.Checked = True
        RecursiveSave = TempFolder()
        Using boxes As New Boxes
            boxes.Answers.Enqueue(RecursiveSave)
            main.btnSaveMeta.PerformClick()
        End Using
    End Function

    <Fact>
    Public Sub RecursiveSaveMetaAlsoSavesTheDependencies()
        Dim folder As String = RecursiveSave(7)
        ' Each tag is saved under subfolders taken from its name as name[class].meta with .data
        ' beside it, and the bitmap is saved because the weapon depends on it.
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "weapons", "gun[weap].meta.data")))
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "bitmaps", "one[bitm].meta")))
    End Sub

    <Fact>
    Public Sub InjectMetaPutsAnEditedMetaBackAndRefusesALargerOne()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        Dim file As String = SavedMeta(main)
        ' pointer is the reflexive's address at 24 in the map, kept to compare after injecting.
        Dim meta As Integer = main.TagInfo.MetaOffset, pointer As Integer = Peek(path, meta + 24)
        ' The saved copy gets a zeroed reflexive pointer and &H1234 at 28.
        Poke(file, 24, 0)
        Poke(file, 28, &H1234)
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.btnInjectMeta.PerformClick()
            Assert.Equal({"Injecting Meta Done."}, boxes.Shown)
        End Using
        ' The new word is copied in, but the map keeps its own pointer at 24 instead of the zero
        ' from the file.
        Assert.Equal(&H1234, Peek(path, meta + 28))
        Assert.Equal(pointer, Peek(path, meta + 24))
        Dim before As Byte() = IO.File.ReadAllBytes(path)
        ' A file 4 bytes longer than the 32-byte meta is refused with a message containing larger,
        ' and the map stays byte for byte as it was.
        IO.File.WriteAllBytes(file, IO.File.ReadAllBytes(file).Concat(Zeros(4)).ToArray)
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.btnInjectMeta.PerformClick()
            Assert.Contains("larger", boxes.Shown.Single)
        End Using
        Assert.Equal(before, IO.File.ReadAllBytes(path))
        ' A 30-byte file is accepted and overwrites only the start of the meta: bytes 28 and 29
        ' become 78 56 while 30 and 31 keep 00 00 from &H1234, so the word reads &H5678.
        IO.File.WriteAllBytes(file, IO.File.ReadAllBytes(file).Take(28).Concat(New Byte() {&H78, &H56}).ToArray)
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.btnInjectMeta.PerformClick()
        End Using
        Assert.Equal(&H5678, Peek(path, meta + 28))
    End Sub

    <Fact>
    Public Sub RecursiveInjectPutsARecursiveSaveThroughTheInjector()
        Dim folder As String = RecursiveSave(7)
        Dim file As String = IO.Path.Combine(folder, "weapons", "gun[weap].meta")
        Poke(file, 28, &H12345678)
        Dim path As String = TempFile("target.map")
        ' The target weapon's 48 bytes are all 0xFF, so any byte the injection leaves alone would
        ' show in the final compare.
        Dim magic As Integer = WriteMap(path, 7, New MapTag("weap", "weapons\gun", Enumerable.Repeat(CByte(&HFF), 48).ToArray), New MapTag("bitm", "bitmaps\one", Zeros(160)))
        Dim main As HHT.frmMain = Opened(path)
        main.chkRecursive.Checked = True
        ' In recursive mode the button opens the Injector form and hides the main window.
        main.btnInjectMeta.PerformClick()
        Dim injector As HHT.Injector = Application.OpenForms.OfType(Of HHT.Injector).Single
        Assert.Equal(main.trwTags.Nodes.Count, injector.trwfiles.Nodes.Count)
        ' Part finds the panels by name even though they are private; both must lie fully inside
        ' the injector's client area.
        Assert.True({"Panel1", "pnlCan"}.All(Function(n) injector.ClientRectangle.Contains(Part(injector, n).Bounds)))
        Assert.False(main.Visible)
        ' Answer Yes covers the injector's message boxes; the queue gives the folder browser the
        ' saved folder and then the file dialog the weapon's .meta, in that order.
        Using boxes As New Boxes With {.Answer = DialogResult.Yes}
            boxes.Answers.Enqueue(folder)
            boxes.Answers.Enqueue(file)
            injector.btnOpen.PerformClick()
            Assert.Equal("1|l", injector.trvFiles.Nodes(0).Tag)
            injector.trvFiles.SelectedNode = injector.trvFiles.Nodes(0)
            ' Same two-level search as SelectTag, on the injector's copy of the tag tree.
            injector.trwfiles.SelectedNode = injector.trwfiles.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag = 1)
            injector.btInject.PerformClick()
            Assert.Equal("You are done injecting.", boxes.Shown.Last)
        End Using
        Assert.True(main.Visible)
        Dim meta As Integer = LoadMap(path).Tags(1).MetaOffset
        Dim expected As IO.BinaryWriter = Layout(48)
        expected.Write(Text.Encoding.ASCII.GetBytes("mtib")) : expected.Seek(12, 0) : expected.Write(Ident(1))
        ' The expected meta is the saved one rebased to the target: the reflexive pointer uses
        ' this map's meta offset and Magic, &H12345678 sits at 28, and bytes 32 to 47, 0xFF
        ' before, must be zero.
        expected.Seek(20, 0) : expected.Write(1) : expected.Write(meta + 16 + magic) : expected.Write(&H12345678)
        Assert.Equal(Done(expected), IO.File.ReadAllBytes(path).Skip(meta).Take(48))
    End Sub

    <Fact>
    Public Sub InjectorEndsAtACycleAndInjectsOnlyWhatFitsAndIsBound()
        Dim main As HHT.frmMain = Opened(ToolsTests.CycleMap())
        SelectTag(main, 2)
        main.chkRecursive.Checked = True
        Dim folder As String = TempFolder()
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            main.btnSaveMeta.PerformClick()
        End Using
        Dim path As String = TempFile("target.map")
        ' The target is small: 8 bytes of weapon meta and 64 of bitmap meta.
        WriteMap(path, 7, New MapTag("weap", "weapons\gun", Zeros(8)), New MapTag("bitm", "bitmaps\one", Zeros(64)))
        main = Opened(path)
        main.chkRecursive.Checked = True
        main.btnInjectMeta.PerformClick()
        Dim injector As HHT.Injector = Application.OpenForms.OfType(Of HHT.Injector).Single
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            boxes.Answers.Enqueue(IO.Path.Combine(folder, "weapons", "gun[weap].meta"))
            ' Order matters: the two strings go to the folder and file dialogs, and a message box
            ' only takes DialogResult.No once it reaches the head of the queue.
            boxes.Answers.Enqueue(DialogResult.No)
            injector.btnOpen.PerformClick()
        End Using
        Dim root As TreeNode = injector.trvFiles.Nodes(0), leaf As TreeNode = root.Nodes(0).Nodes(0)
        ' The weapon appears again on the second level as a leaf with no children, so expansion
        ' ends there.
        Assert.Equal("weap - weapons\gun - (1)", leaf.Text)
        Assert.Empty(leaf.Nodes)
        Dim tags As TreeNode() = injector.trwfiles.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).ToArray
        injector.trvFiles.SelectedNode = root
        injector.trwfiles.SelectedNode = tags.First(Function(n) n.Tag = 2)
        ' The button is enabled only for the pairing set last, the leaf with target tag 2; the
        ' root with tag 2 and the leaf with tag 1 both leave it disabled.
        Assert.False(injector.btInject.Enabled)
        injector.trwfiles.SelectedNode = tags.First(Function(n) n.Tag = 1)
        injector.trvFiles.SelectedNode = leaf
        Assert.False(injector.btInject.Enabled)
        injector.trwfiles.SelectedNode = tags.First(Function(n) n.Tag = 2)
        Assert.True(injector.btInject.Enabled)
        injector.Close()
    End Sub

    <Fact>
    Public Sub SaveChangesWritesTypesAndName()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        ' Both class boxes are chosen by exact text and a new name is typed; saving must write all
        ' three into the index so a fresh load reads them back.
        main.comT1.SelectedIndex = main.comT1.FindStringExact("bipd")
        main.comT2.SelectedIndex = main.comT2.FindStringExact("unit")
        main.txtFilename.Text = "weapons\ax"
        main.btnSaveChanges.PerformClick()
        Dim map As HaloMapStruct = LoadMap(path)
        Assert.Equal({"bipd", "unit", "weapons\ax"}, {map.Tags(1).TagType1, map.Tags(1).TagType2, map.Tags(1).Filename})
        Assert.Equal("weapons\ax", main.txtFilename.Text)
    End Sub
End Class
