''' <summary>
''' Drives the main window's editor panels through their buttons and private handlers on small
''' generated maps, then reads the map file back to check what was written. Arrow calls the private
''' Arrow_Click handler to switch editors: after one call the title reads "Tag Editor" and after a
''' second it reads "Dependency Swapper". Before each click, the answers that its dialogs ask for
''' are queued on a Boxes instance, and the messages it shows are compared afterward. The three
''' tests cover a mode model exported to and imported from OBJ, a BSP saved, edited and injected
''' both in place and larger, and a saved tag dropped onto the tag tree.
''' </summary>
Public Class EditorTests
    ''' <summary>
    ''' Arrow_Click is private, so reflection with NonPublic and Instance reaches it, and
    ''' PictureBox1 stands in as the sender.
    ''' </summary>
    Public Shared Sub Arrow(ByVal main As HHT.frmMain)
        main.GetType.GetMethod("Arrow_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {main.PictureBox1, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub ModelEditorExportsAndImportsObjFiles()
        Dim map As HaloMapStruct = ModeLibTests.ModelMap()
        Dim main As HHT.frmMain = MainWindowTests.Opened(map.MapFile)
        Arrow(main)
        Assert.Equal("Tag Editor", main.lblMetaEditorTitle.Text)
        MainWindowTests.SelectTag(main, 1)
        Dim gui As ModeLib.ModeGUI = main.p.Controls.OfType(Of ModeLib.ModeGUI).Single
        Dim obj As String = TempFile("box.obj"), folder As String = TempFolder()
        ' Answer = Yes covers any yes/no question. Each path is queued just before the click that
        ' asks for it: a file for the single export, then a folder for exporting all.
        Using boxes As New Boxes With {.Answer = DialogResult.Yes}
            boxes.Answers.Enqueue(obj)
            gui.btnExportSingle.PerformClick()
            boxes.Answers.Enqueue(folder)
            gui.btnExportAll.PerformClick()
            ' The file that the export-all step names after the list's first entry must hold the
            ' same text as the single export.
            Assert.Equal(IO.File.ReadAllText(obj), IO.File.ReadAllText(IO.Path.Combine(folder, gui.ListBox1.Items(0))))
            ' This changes one vertex from (1, 1, 2) to (5, 6, 7). The check after the Using block
            ' reads it back as the fourth 68-byte vertex record, which starts 556 bytes into the
            ' meta: 556 + 3 * 68, plus 8 for Z, which must now be 7.
            IO.File.WriteAllText(obj, IO.File.ReadAllText(obj).Replace("v 1 1 2", "v 5 6 7"))
            boxes.Answers.Enqueue(obj)
            gui.btnInject.PerformClick()
            Assert.StartsWith("Successfully imported", boxes.Shown.Last)
        End Using
        Assert.Equal(7.0F, BitConverter.ToSingle(IO.File.ReadAllBytes(map.MapFile), map.Tags(1).MetaOffset + 556 + 3 * 68 + 8))
        Arrow(main)
        Assert.Equal("Dependency Swapper", main.lblMetaEditorTitle.Text)
    End Sub

    ''' <summary>
    ''' A PC map whose 64-byte BSP sits before the index: a reflexive at 8 to BSP + 32 and the
    ''' identifier of bitmaps\one at 20. The scenario's BSP block (at +1444) gives its offset, size,
    ''' magic (&H4E000000, not its offset plus the map's Magic) and the sbsp tag's identifier.
    ''' </summary>
    Private Shared Function BspMap() As String
        Dim path As String = TempFile("bsp.map")
        ' This value is added to file offsets to make the map addresses that the reflexive below
        ' stores.
        Dim magic As Integer = &H40440000 - IndexHeader - 64
        Dim bsp As IO.BinaryWriter = Layout(64)
        ' This pointer has BSP magic &H4E000000 plus 32, so it points 32 bytes into the BSP
        ' itself. The injection check expects it unchanged.
        bsp.Seek(8, 0) : bsp.Write(&H4E000020)
        bsp.Seek(20, 0) : bsp.Write(Ident(2))
        WriteMap(path, 7, Done(bsp), New MapTag("scnr", "levels\a", Zeros(1488)), New MapTag("sbsp", "levels\a_bsp", Zeros(16)), New MapTag("bitm", "bitmaps\one", Zeros(160)), New MapTag("bitm", "bitmaps\two", Zeros(160)), New MapTag("snd!", "sounds\s", Zeros(256)))
        Dim scenario As Integer = LoadMap(path).Tags(1).MetaOffset
        Dim block As IO.BinaryWriter = Layout(44)
        ' The count of 1 and its pointer form a reflexive at scenario + 1444. It points to
        ' scenario + 1456, which is block offset 12, the entry just after the 12-byte reflexive.
        block.Write(1) : block.Write(scenario + 1456 + magic) : block.Seek(12, 0)
        ' From block offset 12: the BSP's file offset (IndexHeader), its size of 64, its magic,
        ' and, at offset 40, Ident(1), which is the sbsp tag because Ident counts tags from 0.
        block.Write(IndexHeader) : block.Write(64) : block.Write(&H4E000000) : block.Seek(40, 0) : block.Write(Ident(1))
        PokeBytes(path, scenario + 1444, Done(block))
        Return path
    End Function

    <Fact>
    Public Sub BspEditorInjectsASavedBspInPlaceAndLarger()
        Dim path As String = BspMap()
        Dim main As HHT.frmMain = MainWindowTests.Opened(path)
        Arrow(main)
        MainWindowTests.SelectTag(main, 2)
        Assert.True(main.BSPPanel.Visible)
        Dim file As String = TempFile("a_bsp[sbsp].meta")
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.btnSaveMeta.PerformClick()
        End Using
        ' The .data file kept beside the saved meta records the BSP magic.
        Assert.Contains("BSPMagic|" & &H4E000000, IO.File.ReadAllLines(file & ".data"))
        ' This byte at offset 40 is a marker that must reach the map when the BSP is injected.
        Poke(file, 40, &H55)
        ' Once renamed, the reference no longer matches any tag. The bitmap chosen in DBMP,
        ' bitmaps\two, is what the check at the end expects in its place.
        IO.File.WriteAllText(file & ".data", IO.File.ReadAllText(file & ".data").Replace("bitmaps\one", "bitmaps\gone"))
        main.DBMP.SelectedIndex = main.DBMP.FindStringExact("bitmaps\two")
        Using boxes As New Boxes
            boxes.Answers.Enqueue(file)
            main.InjectBSP.PerformClick()
            ' Appending 16 bytes of 9 makes the second injection larger than the 64 bytes that the
            ' BSP occupies in the map.
            IO.File.WriteAllBytes(file, IO.File.ReadAllBytes(file).Concat(Enumerable.Repeat(CByte(9), 16)).ToArray)
            boxes.Answers.Enqueue(file)
            main.InjectBSP.PerformClick()
            Assert.Equal({"Injecting Meta Done.", "Injecting Meta Done."}, boxes.Shown)
        End Using
        ' BSP offset 40 keeps &H55, the pointer at 8 is unchanged, the identifier at 20 now names
        ' bitmaps\two (Ident(3)), and offset 64 holds the appended 9s, read as &H09090909.
        Assert.Equal({&H55, &H4E000020, Ident(3), &H9090909}, {40, 8, 20, 64}.Select(Function(o) Peek(path, IndexHeader + o)))
        Dim map As HaloMapStruct = LoadMap(path)
        ' The tag list is unchanged, so the unknown name "bitmaps\gone" added no tag.
        Assert.Equal({"levels\a", "levels\a_bsp", "bitmaps\one", "bitmaps\two", "sounds\s"}, map.Tags.Skip(1).Select(Function(t) t.Filename))
        ' Scenario + 1460 is block offset 16, the BSP size: 64 + 16 = 80.
        Assert.Equal(80, Peek(path, map.Tags(1).MetaOffset + 1460))
    End Sub

    <Fact>
    Public Sub DroppedRecursiveSaveAddsItsTags()
        Dim folder As String = MainWindowTests.RecursiveSave(7)
        Dim target As String = TempFile("b.map")
        WriteMap(target, 7, New MapTag("scnr", "levels\b", Zeros(12).Concat(Text.Encoding.ASCII.GetBytes("TTTT")).ToArray))
        Dim main As HHT.frmMain = MainWindowTests.Opened(target)
        ' The drop data carries one path, in the FileDrop format the tree handler reads.
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, {IO.Path.Combine(folder, "weapons", "gun[weap].meta")}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        Using boxes As New Boxes
            main.GetType.GetMethod("trwTags_DragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {main.trwTags, drop})
            Assert.Equal("Done Injecting Meta", boxes.Shown.Last)
        End Using
        Dim map As HaloMapStruct = LoadMap(target)
        ' The dropped weapon and the bitmap it depends on are appended after the existing
        ' scenario.
        Assert.Equal({"levels\b", "weapons\gun", "bitmaps\one"}, map.Tags.Skip(1).Select(Function(t) t.Filename))
        ' The scenario's own meta bytes at offset 12 survive the tags being added.
        Assert.Equal("TTTT", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(target), map.Tags(1).MetaOffset + 12, 4))
    End Sub
End Class
