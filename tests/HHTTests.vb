''' <summary>
''' Tests main-window features that need no menu path to open a map: recent files kept in the
''' registry, compressing a map and decompressing it on open, the export of a version 8 model, and
''' which editor panel each tag class gets. Opened sets MapFile directly and calls LoadMap(True) on
''' a shown window. H2ModelMap builds the version 8 mode tag by hand, and EditorTests and JobsTests
''' reuse it.
''' </summary>
Public Class HHTTests
    Private Shared Function Opened(ByVal path As String) As HHT.frmMain
        Dim main As New HHT.frmMain
        main.HaloMap.MapFile = path
        main.Show()
        main.LoadMap(True)
        Return main
    End Function

    <Fact>
    Public Sub RecentFilesComeBackNewestFirstOnce()
        ' A fresh name for each run keeps runs from sharing registry entries; the key is deleted
        ' at the end of the test.
        Dim name As String = "HHT-Test-" & Guid.NewGuid.ToString("N")
        Dim first As New HHT.RecentFile With {.Application_Name = name, .Session_ID = 1}
        first.SaveItem("a.map")
        first.SaveItem("b.map")
        ' Saving a.map again moves it to the front without adding a second entry.
        first.SaveItem("a.map")
        Dim second As New HHT.RecentFile With {.Application_Name = name, .Session_ID = 1}
        Assert.Equal({"a.map", "b.map"}, second.GetRecentFilesList.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & name)
    End Sub

    <Fact>
    Public Sub CompressedCopyOpensDecompressedWithTheSameBytes()
        Dim path As String = TempFile("c.map")
        ' The 20000 bytes repeat i Mod 7, so they compress well.
        WriteMap(path, 7, New MapTag("bitm", "a", Enumerable.Range(0, 20000).Select(Function(i) CByte(i Mod 7)).ToArray))
        Dim padded As Byte() = IO.File.ReadAllBytes(path)
        ' This pads the map to 12 * 2048 = 24576 bytes and rewrites the int at byte 8 to that
        ' length.
        ReDim Preserve padded(12 * 2048 - 1)
        BitConverter.GetBytes(padded.Length).CopyTo(padded, 8)
        IO.File.WriteAllBytes(path, padded)
        Dim main As HHT.frmMain = Opened(path)
        Dim packed As String = TempFile("packed.map"), unpacked As String = TempFile("unpacked.map")
        Using boxes As New Boxes
            boxes.Answers.Enqueue(packed)
            main.itmCompress.PerformClick()
            Assert.True(New IO.FileInfo(packed).Length < padded.Length)
            ' Answers in the order they are asked for: the compressed file to open, OK to "Map is
            ' compressed.", Yes to decompress, and the path for the decompressed copy.
            For Each answer As Object In {packed, DialogResult.OK, DialogResult.Yes, unpacked}
                boxes.Answers.Enqueue(answer)
            Next
            main.mnuOpen.PerformClick()
            Assert.Equal({"Done", "Map is compressed.", "Would you like to decompress the map?", "Done"}, boxes.Shown)
        End Using
        ' The round trip must give back the padded file byte for byte.
        Assert.Equal(padded, IO.File.ReadAllBytes(unpacked))
        Assert.Equal(unpacked, main.HaloMap.MapFile)
        Assert.Equal("[bitm] Bitmap (1 Items)", main.trwTags.Nodes(0).Text)
    End Sub

    ''' <summary>
    ''' A version 8 map with a mode tag: one section of three vertices and the strip 0 1 2 2, whose
    ''' raw data (a 16-byte header, the strip, positions and texture coordinates) sits in the meta.
    ''' </summary>
    Public Shared Function H2ModelMap() As String
        Dim path As String = TempFile("h2.map")
        WriteMap(path, 8, New MapTag("mode", "objects\box", Zeros(512)))
        Dim map As HaloMapStruct = LoadMap(path)
        Dim base As Integer = map.Tags(1).MetaOffset, magic As Integer = map.Magic
        Dim w As IO.BinaryWriter = Layout(512)
        ' At meta + 16 is a reflexive with 1 entry, pointing to meta + 64 as a map address (hence
        ' the added magic); at meta + 32, a reflexive pointing to the section at meta + 128.
        w.Seek(16, 0) : w.Write(1) : w.Write(base + 64 + magic)
        w.Seek(32, 0) : w.Write(1) : w.Write(base + 128 + magic)
        w.Seek(64 + 4, 0)
        ' These are ten float bounds at meta + 68. The pairs -1..1, -1..1 and 0..2 scale X, Y and
        ' Z, and the two pairs 0..1 scale U and V. That is why the label reads "0 - 2".
        For Each f As Single In {-1, 1, -1, 1, 0, 2, 0, 1, 0, 1} : w.Write(f) : Next
        ' The section's vertex count is 3.
        w.Seek(128 + 4, 0) : w.Write(CShort(3))
        ' The raw data is at meta + 320, with size 64 and a 16-byte header.
        w.Seek(128 + 56, 0) : w.Write(base + 320) : w.Write(64) : w.Write(16)
        w.Seek(128 + 72, 0) : w.Write(3) : w.Write(base + 240 + magic)
        w.Seek(240, 0)
        ' Each row is a type byte, 3 pad bytes, two shorts, a size and an offset past the header:
        ' 8 bytes at 0 for the strip's four shorts, 18 at 8 for nine position shorts, and 12 at 26
        ' for six texture shorts.
        For Each r As Integer() In {({0, 32, 8, 0}), ({2, 0, 18, 8}), ({2, 0, 12, 26})}
            w.Write(CByte(r(0))) : w.Write(New Byte(2) {}) : w.Write(CShort(r(1))) : w.Write(CShort(0)) : w.Write(r(2)) : w.Write(r(3))
        Next
        w.Seek(320 + 16, 0)
        ' Shorts span the bounds from -32768 to 32767. The first position, (-32768, -32768,
        ' -32768), becomes v -1 -1 0, and the texture pair (32767, -32768) becomes vt 1 0.
        For Each s As Short In {0, 1, 2, 2, -32768, -32768, -32768, 32767, -32768, 32767, -32768, 32767, 32767, -32768, -32768, 32767, -32768, -32768, 32767} : w.Write(s) : Next
        ' The whole 512-byte layout is written over the tag's zeroed meta.
        PokeBytes(path, base, Done(w))
        Return path
    End Function

    <Fact>
    Public Sub H2ModelEditorExportsXAndObj()
        Dim main As HHT.frmMain = Opened(H2ModelMap())
        EditorTests.Arrow(main)
        MainWindowTests.SelectTag(main, 1)
        Dim editor As HHT.DefaultControl = main.p.Controls.OfType(Of HHT.DefaultControl).Single
        Assert.Equal("1", Part(editor, "lblPiecesVal").Text)
        Assert.Equal("0 - 2", Part(editor, "lblBoundZVal").Text)
        Dim folder As String = TempFolder()
        CType(Part(editor, "chkObj"), CheckBox).Checked = True
        CType(Part(editor, "chkX"), CheckBox).Checked = True
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            CType(Part(editor, "btnExport"), Button).PerformClick()
        End Using
        Dim obj As String() = IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "box.obj", IO.SearchOption.AllDirectories).Single)
        Assert.Equal({"v -1 -1 0", "v 1 -1 2", "v -1 1 2"}, obj.Where(Function(l) l.StartsWith("v ")))
        Assert.Equal({"vt 0 0", "vt 1 0", "vt 0 1"}, obj.Where(Function(l) l.StartsWith("vt ")))
        ' The strip 0 1 2 2 gives only one face; its second triangle (1, 2, 2) repeats an index
        ' and produces no face line.
        Assert.Equal({"f 1/1 2/2 3/3"}, obj.Where(Function(l) l.StartsWith("f ")))
        Dim x As String = String.Join(" ", IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "box.x", IO.SearchOption.AllDirectories).Single))
        Assert.StartsWith("xof 0303txt 0032", x)
        Assert.Contains("3; -1;-1;0;, 1;-1;2;, -1;1;2;; 1; 3;0,1,2;; MeshTextureCoords { 3; 0;0;, 1;0;, 0;1;; }", x)
    End Sub

    <Fact>
    Public Sub TagEditorShowsThePanelOfTheTagClass()
        ' In this map, tag 1 is a mode tag and tag 2 is a tag of another class.
        Dim model As HaloMapStruct = ModeLibTests.ModelMap()
        Dim main As HHT.frmMain = Opened(model.MapFile)
        main.TagInfo.TagNumber = 1
        main.OpenTagEditor()
        Assert.True(main.p.Visible)
        Assert.IsType(Of ModeLib.ModeGUI)(main.p.Controls(0))
        main.TagInfo.TagNumber = 2
        main.OpenTagEditor()
        Assert.True(main.Panel4.Visible)
        Assert.False(main.p.Visible)
        ' This writes 97 at byte 4, the value that JobsTests passes as the CE map version. After
        ' that, the same mode tag opens in the generic Panel4 instead of ModeGUI.
        Poke(model.MapFile, 4, 97)
        main = Opened(model.MapFile)
        main.TagInfo.TagNumber = 1
        main.OpenTagEditor()
        Assert.True(main.Panel4.Visible)
        Dim path As String = TempFile("bsp.map")
        WriteMap(path, 7, New MapTag("scnr", "levels\a", Zeros(16)), New MapTag("sbsp", "levels\a_bsp", Zeros(16)), New MapTag("bitm", "b", Zeros(16)), New MapTag("snd!", "s", Zeros(16)))
        main = Opened(path)
        main.TagInfo.TagNumber = 2
        ' An sbsp tag gets BSPPanel and hides both other panels.
        main.OpenTagEditor()
        Assert.True(main.BSPPanel.Visible)
        Assert.False(main.Panel4.Visible Or main.p.Visible)
    End Sub
End Class
