''' <summary>
''' Runs the main window's menu commands end to end on generated maps: opening through the File
''' menu, recent entries, closing, internal names, options, fixing names, registering as the default
''' editor, About, the dependency menu and adding saved tags. OpenedByMenu queues the map path and
''' clicks Open, on a new window or on the one passed in, so a test can open several maps in a row
''' in one window. Each test then checks the window's labels and tree, the registry or the bytes of
''' the map file.
''' </summary>
Public Class JobsTests
    Private Shared Function OpenedByMenu(ByVal path As String, Optional ByVal main As HHT.frmMain = Nothing) As HHT.frmMain
        ' In a single-line If, both statements after Then run only when no window was passed in.
        If main Is Nothing Then main = New HHT.frmMain : main.Show()
        Using boxes As New Boxes
            boxes.Answers.Enqueue(path)
            main.mnuOpen.PerformClick()
        End Using
        Return main
    End Function

    <Fact>
    Public Sub FileOpenShowsEachVersionAndRefusesOtherFiles()
        HHT.HHT_Functions.SetPath("WRONG MAP FILE")
        For Each version As Byte In {5, 7, 97}
            Dim main As HHT.frmMain = OpenedByMenu(MainWindowTests.DependencyMap(version))
            ' The version values map to systems as follows: 5 is Xbox, 7 is PC and 97 is CE.
            Dim system As String = If(version = 5, "Xbox Halo", If(version = 7, "PC", "CE"))
            Assert.Equal("Halo Hacker Tools v5 - " & system & " Multiplayer Map : Custom Map (testmap)", main.Text)
            Assert.Equal({"[bitm] Bitmap (2 Items)", "[snd!] Sound (1 Items)", "[weap] Weapon (1 Items)"}, main.trwTags.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            ' The magic and tag count are the same for every version; only the index offset moves,
            ' by the header length of that version.
            Assert.Equal({"Magic - 4043F800", "Number of Tags - 4", "Index Offset - 0x" & Hex(IndexHeader + HeaderLength(version))}, {main.lblMagic.Text, main.lblNOTS.Text, main.lblIndexOffset.Text})
        Next
        Dim empty As String = TempFile("empty.map"), other As String = TempFile("other.map")
        IO.File.WriteAllBytes(empty, New Byte() {})
        IO.File.WriteAllBytes(other, Zeros(4096))
        ' An empty file and one of 4096 zero bytes both leave the bare title and an empty tree.
        For Each path As String In {empty, other}
            Dim main As HHT.frmMain = OpenedByMenu(path)
            Assert.Equal("Halo Hacker Tools v5", main.Text)
            Assert.Empty(main.trwTags.Nodes)
        Next
    End Sub

    <Fact>
    Public Sub RecentEntriesOpenTheirMapAndCloseEmptiesTheWindow()
        Dim first As String = MainWindowTests.DependencyMap(), second As String = MainWindowTests.DependencyMap()
        ' Opening two maps in one window puts both in the File menu. Clicking the item whose text
        ' is the first path reopens that map.
        Dim main As HHT.frmMain = OpenedByMenu(second, OpenedByMenu(first))
        main.mnuFile.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = first).PerformClick()
        Assert.Equal(first, main.HaloMap.MapFile)
        Assert.Equal(3, main.trwTags.Nodes.Count)
        main.mnuClose.PerformClick()
        ' Close leaves nothing after the label's prefix.
        Assert.Equal({"Halo Hacker Tools v5", "Number of Tags - "}, {main.Text, main.lblNOTS.Text})
        Assert.Empty(main.trwTags.Nodes)
    End Sub

    <Fact>
    Public Sub ChangeInternalNameWritesTheNameAndTheWindowComesBack()
        Dim path As String = MainWindowTests.DependencyMap()
        Dim main As HHT.frmMain = MainWindowTests.Opened(path)
        main.itmInternalName.PerformClick()
        ' The main window stays hidden while the InternalName form is open.
        Assert.False(main.Visible)
        Dim names As HHT.InternalName = Application.OpenForms.OfType(Of HHT.InternalName).Single
        names.btnSetName.PerformClick()
        ' Setting a name without picking one writes "testmap" and a null into the 8 bytes at
        ' offset 32.
        Assert.Equal("testmap" & Chr(0), Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(path), 32, 8))
        main.itmInternalName.PerformClick()
        names = Application.OpenForms.OfType(Of HHT.InternalName).Single
        names.RealName.SelectedIndex = names.RealName.FindStringExact("Blood Gulch")
        names.btnSetName.PerformClick()
        Assert.True(main.Visible)
        Assert.EndsWith(" : Blood Gulch", main.Text)
        ' Picking Blood Gulch writes its 10-character internal name at 32 and shows the display
        ' name in the title.
        Assert.Equal("bloodgulch", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(path), 32, 10))
    End Sub

    <Fact>
    Public Sub OptionsSavesTheBitmapsFileThatCEMapsUse()
        Dim bitmaps As String = TempFile("bitmaps.map")
        IO.File.WriteAllBytes(bitmaps, New Byte() {1, 0, 0, 0, 16, 0, 0, 0, 16, 0, 0, 0, 0, 0, 0, 0})
        Dim main As New HHT.frmMain
        main.Show()
        main.itmOptions.PerformClick()
        Dim options As HHT.Options = Application.OpenForms.OfType(Of HHT.Options).Single
        Using boxes As New Boxes
            boxes.Answers.Enqueue(bitmaps)
            options.btnBrowse.PerformClick()
        End Using
        options.btnSave.PerformClick()
        ' A CE map (97) opened afterward in the same window takes its bitmaps file from the saved
        ' options.
        Assert.Equal(bitmaps, OpenedByMenu(MainWindowTests.DependencyMap(97), main).HaloMap.BitmapCE.FilePath)
    End Sub

    <Fact>
    Public Sub FixNamesNamesTagsThatShareTheFirstName()
        Dim path As String = TempFile("names.map")
        WriteMap(path, 7, New MapTag("bitm", "x", Zeros(64)), New MapTag("bitm", "x", Zeros(64)), New MapTag("snd!", "x", Zeros(64)))
        MainWindowTests.Opened(path).itmFixNames.PerformClick()
        ' Three tags that share the name "x" are numbered 1 to 3 in tag order, whatever their
        ' class.
        Assert.Equal({"levels\test\testmap\1", "levels\test\testmap\2", "levels\test\testmap\3"}, LoadMap(path).Tags.Skip(1).Select(Function(t) t.Filename))
    End Sub

    <Fact>
    Public Sub SetAsDefaultEditorRegistersTheProgramForMaps()
        Dim main As New HHT.frmMain
        main.Show()
        ' Yes answers the confirmation. The check then reads the .map association and the open
        ' command from HKEY_CLASSES_ROOT, where " %1" stands for the opened file.
        Using boxes As New Boxes With {.Answer = DialogResult.Yes}
            main.itmDefault.PerformClick()
            Assert.Equal("HHT is now your default map editor.", boxes.Shown.Last)
        End Using
        Assert.Equal("Halo Hacker Tools", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(".map").GetValue(""))
        Assert.EndsWith(" %1", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Halo Hacker Tools\shell\open\command").GetValue(""))
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramsName()
        Dim main As New HHT.frmMain
        main.Show()
        main.itmAbout.PerformClick()
        Assert.Equal(main.Text, Application.OpenForms.OfType(Of HHT.frmABout).Single.lblName.Text)
    End Sub

    <Fact>
    Public Sub DependencyMenuGoesToTheTagAndNullsItOut()
        Dim path As String = MainWindowTests.DependencyMap()
        Dim main As HHT.frmMain = MainWindowTests.Opened(path)
        MainWindowTests.SelectTag(main, 1)
        main.lstDependencies.SelectedIndex = 0
        main.itmGoto.PerformClick()
        Assert.Equal("bitmaps\one", main.trwTags.SelectedNode.Text)
        MainWindowTests.SelectTag(main, 1)
        ' The meta offset is taken before Null Out, which rewrites the selected dependency.
        Dim meta As Integer = main.TagInfo.MetaOffset
        main.lstDependencies.SelectedIndex = 0
        Using boxes As New Boxes
            main.itmNullOut.PerformClick()
            Assert.Equal({"Swapping dependencies done!"}, boxes.Shown)
        End Using
        ' Both ints of the reference, at meta + 12 and meta + 4, become -1.
        Assert.Equal({-1, -1}, {Peek(path, meta + 12), Peek(path, meta + 4)})
        Assert.Equal("bitm - Nulled Out", main.lstDependencies.Items(0))
    End Sub

    ''' <summary>
    ''' The saved meta's path is queued first, then any further answers that the Add Tag command
    ''' asks for.
    ''' </summary>
    Private Shared Sub AddTag(ByVal main As HHT.frmMain, ByVal meta As String, ByVal ParamArray answers() As Object)
        Using boxes As New Boxes
            boxes.Answers.Enqueue(meta)
            For Each answer As Object In answers
                boxes.Answers.Enqueue(answer)
            Next
            main.itmAddTag.PerformClick()
            Assert.Equal("Done Adding Tag.", boxes.Shown.Last)
        End Using
    End Sub

    <Fact>
    Public Sub AddTagAddsASavedTagWithItsRawDataAndDependencies()
        Dim source As String = MainWindowTests.DependencyMap(5)
        Dim map As HaloMapStruct = LoadMap(source)
        Dim bitmap As Integer = map.Tags(2).MetaOffset
        ' This gives the bitmap one image block in the layout that BitmMeta reads. The count goes
        ' at +96 and the pointer to +104 as a map address. In the block, the raw offset at +24 is
        ' bitmap + 152 and the raw size at +28 is 8.
        Poke(source, bitmap + 96, 1)
        Poke(source, bitmap + 100, bitmap + 104 + map.Magic)
        Poke(source, bitmap + 104 + 24, bitmap + 152)
        Poke(source, bitmap + 104 + 28, 8)
        ' These are the eight raw bytes the block points at, inside the map file itself.
        PokeBytes(source, bitmap + 152, {1, 2, 3, 4, 5, 6, 7, 8})
        Dim main As HHT.frmMain = MainWindowTests.Opened(source)
        Dim folder As String = TempFolder()
        For Each tag As Integer In {1, 2}
            MainWindowTests.SelectTag(main, tag)
            Using boxes As New Boxes
                ' Tag 1 (the weapon) is saved as gun[weap].meta and tag 2 (the bitmap) as
                ' one[bitm].meta.
                boxes.Answers.Enqueue(IO.Path.Combine(folder, {"gun[weap].meta", "one[bitm].meta"}(tag - 1)))
                main.btnSaveMeta.PerformClick()
            End Using
        Next
        Dim target As String = TempFile("b.map")
        WriteMap(target, 5, New MapTag("scnr", "levels\b", Zeros(16)), New MapTag("snd!", "sounds\b", Zeros(252).Concat(Text.Encoding.ASCII.GetBytes("TTTT")).ToArray))
        main = MainWindowTests.Opened(target)
        ' The bitmap is added before the weapon that depends on it; its add answers one question
        ' with Yes.
        AddTag(main, IO.Path.Combine(folder, "one[bitm].meta"), DialogResult.Yes)
        AddTag(main, IO.Path.Combine(folder, "gun[weap].meta"))
        Assert.Equal({"[bitm] Bitmap (1 Items)", "[scnr] Scenario (1 Items)", "[snd!] Sound (1 Items)", "[weap] Weapon (1 Items)"}, main.trwTags.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        map = LoadMap(target)
        Dim gun As Integer = map.Tags(4).MetaOffset
        bitmap = map.Tags(3).MetaOffset
        Assert.Equal({"bitmaps\one", "weapons\gun"}, {map.Tags(3).Filename, map.Tags(4).Filename})
        ' The eight bytes at +4 of the third 32-byte index entry, the added bitmap's, are all
        ' &HFF.
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 8), IO.File.ReadAllBytes(target).Skip(map.IndexOffset + 2 * 32 + 4).Take(8))
        ' The sound meta that was already there keeps its marker at 252.
        Assert.Equal("TTTT", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(target), map.Tags(2).MetaOffset + 252, 4))
        ' The weapon's dependency at gun + 12 now holds the identifier that the added bitmap got
        ' in this map.
        Assert.Equal(CInt(map.Tags(3).Identifier), Peek(target, gun + 12))
        ' The raw bytes were copied across, and the block's raw offset was rewritten to where they
        ' now lie in the target.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, IO.File.ReadAllBytes(target).Skip(Peek(target, bitmap + 104 + 24)).Take(8))
    End Sub
End Class
