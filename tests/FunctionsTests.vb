''' <summary>
''' Checks the map loader's header, index and tag fields, and its refusal of empty or unmarked
''' files, on maps written in place. It also checks the bitmaps-file index reader on a hand-built
''' file with two entries, and its refusal when the stored count is out of range.
''' </summary>
Public Class FunctionsTests
    ''' <summary>
    ''' This returns n zero bytes; n = 0 gives an empty array, because the upper bound is -1.
    ''' </summary>
    Private Shared Function Bytes(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Return b
    End Function

    <Fact>
    Public Sub LoadReadsHeaderIndexAndTags()
        Dim path As String = TempFile("a.map")
        Dim magic As Integer = WriteMap(path, 7, New MapTag("bitm", "ui\one", Bytes(64)), New MapTag("weap", "weapons\two", Bytes(32)))
        Dim map As HaloMapStruct = LoadMap(path)
        Assert.Equal(path, map.MapFile)
        Assert.Equal(2, map.NOTS)
        Assert.Equal(CLng(magic), map.Magic)
        ' For version 7 the index starts 40 bytes past IndexHeader.
        Assert.Equal(CLng(IndexHeader + 40), map.IndexOffset)
        Assert.Equal("bitm", map.Tags(1).TagType1)
        Assert.Equal("weapons\two", map.Tags(2).Filename)
        Assert.Equal(CStr(Ident(1)), map.Tags(2).Identifier)
        Assert.Equal(64.0, map.Tags(1).MetaSize)
        Assert.Equal(32.0, map.Tags(2).MetaSize)
        ' Metas lie back to back, so the second starts 64 bytes after the first, the first one's
        ' size.
        Assert.Equal(map.Tags(1).MetaOffset + 64, map.Tags(2).MetaOffset)
        Assert.Equal(2, map.Tree.Nodes.Count)
        Assert.StartsWith("[bitm] Bitmap (1 Items)", map.Tree.Nodes(0).Text)
    End Sub

    <Fact>
    Public Sub LoadRefusesEmptyAndUnmarkedFiles()
        Dim empty As String = TempFile("empty.map")
        IO.File.WriteAllBytes(empty, New Byte() {})
        Dim other As String = TempFile("other.map")
        IO.File.WriteAllBytes(other, Bytes(4096))
        Using boxes As New Boxes
            ' Loading each file twice shows that a refusal leaves nothing behind that changes the
            ' next attempt; the four messages must come in this order.
            For i As Integer = 1 To 2
                Assert.Equal("", LoadMap(empty).MapFile)
                Assert.Equal("", LoadMap(other).MapFile)
            Next
            Assert.Equal({"File is empty.", "Invalid map.", "File is empty.", "Invalid map."}, boxes.Shown)
        End Using
    End Sub

    Private Shared Function BitmapsFile(ByVal count As Integer) As String
        Dim path As String = TempFile("bitmaps.map")
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            ' Entries start at byte 16, right after these four ints; the names go at 64, where the
            ' Seek below puts them.
            w.Write(0) : w.Write(64) : w.Write(16) : w.Write(count)
            w.Write(0) : w.Write(100) : w.Write(200)
            ' The second entry has name offset 6, the length of "first" plus its null, then length
            ' 300 and offset 400, which the test after this one reads back.
            w.Write(6) : w.Write(300) : w.Write(400)
            w.Seek(64, 0)
            w.Write(Text.Encoding.ASCII.GetBytes("first" & Chr(0) & "second" & Chr(0)))
        End Using
        Return path
    End Function

    <Fact>
    Public Sub BitmapMapLoadsIndexAndNames()
        Dim bm As New BitmapMap
        bm.FilePath = BitmapsFile(2)
        bm.Load()
        Assert.Equal(2, bm.Count)
        Assert.Equal("second", bm.Bitms(1).Name)
        Assert.Equal(300, bm.Bitms(1).Len)
        Assert.Equal(400L, bm.Bitms(1).Offset)
    End Sub

    <Fact>
    Public Sub BitmapMapRefusesCountOutOfRange()
        Dim bm As New BitmapMap
        ' A count of 1000 where the file holds two entries makes Load refuse the file and leave
        ' Bitms as Nothing.
        bm.FilePath = BitmapsFile(1000)
        Using boxes As New Boxes
            bm.Load()
            Assert.Equal({"Invalid bitmaps file."}, boxes.Shown)
        End Using
        Assert.Null(bm.Bitms)
    End Sub
End Class
