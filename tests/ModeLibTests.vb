Imports ModeLib

Public Class ModeLibTests
    ''' <summary>
    ''' One row per vertex as x, y, z; only the last corner has a nonzero z, 2.
    ''' </summary>
    Private Shared ReadOnly Corners(,) As Single = {{0, 0, 0}, {1, 0, 0}, {0, 1, 0}, {1, 1, 2}}
    ''' <summary>
    ''' 836 = 556, where the vertices start, + 4 vertices × 68 bytes + 4 indices × 2 bytes; the
    ''' indices begin at 828.
    ''' </summary>
    Private Const MetaLength As Integer = 836

    ''' <summary>
    ''' A PC (version 7) map with a mod2 tag (one model, one sub-object of four vertices as a
    ''' four-index strip), the shader it names and that shader's bitmap, whose pixels are in
    ''' bitmaps.map beside the map. Vertex data starts at VerticesStart, indices 272 bytes after it.
    ''' </summary>
    Public Shared Function ModelMap() As HaloMapStruct
        Dim path As String = TempFile("model.map")
        ' WriteMap gives mod2 Ident(0), the shader Ident(1) and the bitmap Ident(2); these
        ' identifiers link the three tags below.
        Dim magic As Integer = WriteMap(path, 7, New MapTag("mod2", "models\box", Zeros(MetaLength)), New MapTag("soso", "shaders\box", Zeros(16)), New MapTag("bitm", "bitmaps\box", Zeros(160)))
        Dim map As HaloMapStruct = LoadMap(path)
        ' base is the model meta's file offset; each pointer below is base + offset + magic, an
        ' address inside this same meta.
        Dim base As Integer = map.Tags(1).MetaOffset
        Dim w As IO.BinaryWriter = Layout(MetaLength)
        w.Seek(48, 0) : w.Write(1.0F) : w.Write(1.0F)
        ' Three reflexives with count 1 point at the blocks at 232, 308 and 524.
        w.Seek(196, 0) : w.Write(1) : w.Write(base + 232 + magic)
        w.Seek(208, 0) : w.Write(1) : w.Write(base + 308 + magic)
        w.Seek(220, 0) : w.Write(1) : w.Write(base + 524 + magic)
        ' The name at 232 is what the sub-object listing shows as base.
        w.Seek(232, 0) : w.Write(Text.Encoding.ASCII.GetBytes("base"))
        w.Seek(232 + 68, 0) : w.Write(base + 232 + magic)
        w.Seek(344, 0) : w.Write(1) : w.Write(base + 392 + magic)
        w.Seek(392 + 72, 0) : w.Write(4 - 2) : w.Write(0)
        w.Seek(392 + 88, 0) : w.Write(4)
        ' The block at 524 names the shader by its identifier, Ident(1).
        w.Seek(524 + 12, 0) : w.Write(Ident(1))
        For v As Integer = 0 To 3
            ' Vertices are 68 bytes apart with the position as the first three floats; the other
            ' 56 bytes stay zero.
            w.Seek(556 + v * 68, 0)
            w.Write(Corners(v, 0)) : w.Write(Corners(v, 1)) : w.Write(Corners(v, 2))
        Next
        w.Seek(828, 0)
        ' The strip indices 0 to 3 as 16-bit values at 828 = 556 + 272.
        For i As Short = 0 To 3 : w.Write(i) : Next
        PokeBytes(path, base, Done(w))
        ' The index header gets the file offset of the first vertex at +20 and, at +28, 272, the
        ' distance from the first vertex to the indices (4 × 68).
        Poke(path, IndexHeader + 20, base + 556)
        Poke(path, IndexHeader + 28, 272)
        ' The shader meta points at the bitmap by Ident(2) at 8.
        Poke(path, map.Tags(2).MetaOffset + 8, Ident(2))
        WriteBitmap(path, map.Tags(3).MetaOffset, magic)
        ' Reloaded so the returned struct reflects the patched bytes.
        Return LoadMap(path)
    End Function

    ''' <summary>One 4x4 DXT1 image (format 14) whose 8 bytes sit at 16 in bitmaps.map.</summary>
    Private Shared Sub WriteBitmap(ByVal path As String, ByVal meta As Integer, ByVal magic As Integer)
        Dim w As IO.BinaryWriter = Layout(160)
        ' The single image block at 112 is reached through the reflexive at 96; it holds width and
        ' height 4 as shorts, format 14, and the pixels' offset 16 and size 8 in bitmaps.map.
        w.Seek(96, 0) : w.Write(1) : w.Write(meta + 112 + magic)
        w.Seek(112 + 4, 0) : w.Write(CShort(4)) : w.Write(CShort(4))
        w.Seek(112 + 12, 0) : w.Write(CShort(14))
        w.Seek(112 + 24, 0) : w.Write(16) : w.Write(8)
        PokeBytes(path, meta, Done(w))
        Dim raw As Byte() = Zeros(24)
        ' Each pixel byte equals its own position, 16 to 23, so the extracted DDS can be checked
        ' byte for byte; a 4x4 DXT1 block takes 8 bytes.
        For i As Integer = 16 To 23 : raw(i) = i : Next
        IO.File.WriteAllBytes(IO.Path.Combine(IO.Path.GetDirectoryName(path), "bitmaps.map"), raw)
    End Sub

    <Fact>
    Public Sub ReadModelListsSubObjects()
        Dim gui As New ModeGUI(ModelMap(), 1)
        Assert.Equal({"base (0) - 4 vertices  --  4 indices"}, gui.ListBox1.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ExportWritesVerticesAndFaces()
        Dim map As HaloMapStruct = ModelMap()
        Poke(map.MapFile, map.Tags(1).MetaOffset + 556 + 16, &H400)
        Dim gui As New ModeGUI(map, 1)
        Dim obj As String = TempFile("box.obj")
        gui.ExportModel(obj, 0)
        Dim lines As String() = IO.File.ReadAllLines(obj)
        Assert.Equal({"v 0 0 0", "v 1 0 0", "v 0 1 0", "v 1 1 2"}, lines.Where(Function(l) l.StartsWith("v ")))
        ' The strip 0,1,2,3 becomes triangles (0,1,2) and (1,3,2), the second with its winding
        ' flipped, written 1-based with one index shared by position, texture and normal.
        Assert.Equal({"f 1/1/1 2/2/2 3/3/3", "f 2/2/2 4/4/4 3/3/3"}, lines.Where(Function(l) l.StartsWith("f ")))
        Assert.StartsWith("vn -1 ", lines.First(Function(l) l.StartsWith("vn ")))
    End Sub

    <Fact>
    Public Sub SaveRawLeavesTheMapClosed()
        Dim map As HaloMapStruct = ModelMap()
        Dim mesh As String = TempFile("box.mesh")
        ' SaveRaw is given an XML file with the mesh's name beside it.
        IO.File.WriteAllText(mesh.Replace(".mesh", ".xml"), "<model/>")
        Call New ModelLib().SaveRaw(map, Ident(0), mesh)
        ' Opening the map with FileMode.Open fails if SaveRaw still holds it open in a conflicting
        ' mode, so reaching End Using is the assertion.
        Using New IO.FileStream(map.MapFile, IO.FileMode.Open)
        End Using
    End Sub

    <Fact>
    Public Sub ImportWritesVerticesBackIntoTheMap()
        Dim map As HaloMapStruct = ModelMap()
        Dim gui As New ModeGUI(map, 1)
        Dim obj As String = TempFile("box.obj")
        gui.ExportModel(obj, 0)
        ' The edited OBJ moves vertex 1 to x 3 and vertex 3 to 5, 6, 7, with LF line ends and no
        ' final newline, so the import must read that form too.
        IO.File.WriteAllText(obj, IO.File.ReadAllText(obj).Replace("v 1 1 2", "v 5 6 7").Replace("v 1 0 0", "v 3 0 0").Replace(vbCrLf, vbLf).TrimEnd())
        Using boxes As New Boxes With {.Answer = DialogResult.Yes}
            gui.ImportModel(obj, 0)
            Assert.StartsWith("Successfully imported", boxes.Shown.Last)
        End Using
        Dim data As Byte() = IO.File.ReadAllBytes(map.MapFile)
        Dim vertices As Integer = map.Tags(1).MetaOffset + 556
        ' Vertex v's floats sit at 556 + v × 68, so vertex 1's x is at +68 and vertex 3's position
        ' at +204.
        Assert.Equal(3.0F, BitConverter.ToSingle(data, vertices + 68))
        Assert.Equal({5.0F, 6.0F, 7.0F}, {0, 4, 8}.Select(Function(o) BitConverter.ToSingle(data, vertices + 3 * 68 + o)))
        ' A fresh load still lists the same sub-object and counts after the import.
        Assert.Equal({"base (0) - 4 vertices  --  4 indices"}, New ModeGUI(LoadMap(map.MapFile), 1).ListBox1.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ExtractDDSWritesHeaderAndPixels()
        Dim map As HaloMapStruct = ModelMap()
        Dim target As String = TempFile("tex")
        Dim meta As New BitmLib.BitmMeta(map, 3, "bitmaps.map")
        meta.ExtractDDS(map, 1, target)
        Dim dds As Byte() = IO.File.ReadAllBytes(target & ".1.dds")
        ' 128 header bytes plus one 8-byte block.
        Assert.Equal(128 + 8, dds.Length)
        Assert.Equal("DDS ", Text.Encoding.ASCII.GetString(dds, 0, 4))
        ' The header size 124 is at 4, and the height and width 4 are at 12 and 16.
        Assert.Equal({124, 4, 4}, {4, 12, 16}.Select(Function(o) BitConverter.ToInt32(dds, o)))
        Assert.Equal("DXT1", Text.Encoding.ASCII.GetString(dds, 84, 4))
        ' Everything after the header is exactly the 8 bytes read from offset 16 of bitmaps.map.
        Assert.Equal(Enumerable.Range(16, 8).Select(Function(b) CByte(b)), dds.Skip(128))
    End Sub
End Class
