''' <summary>
''' Runs the main window's tool menu actions on small maps written to disk and checks the files and
''' bytes they leave behind. CycleMap gives the unreferenced-tag search a weapon and a bitmap that
''' reach each other only through a cycle. Each test opens a map with MainWindowTests.Opened and
''' queues any dialog answers in a Boxes scope before clicking a menu item. It then reads the result
''' back from disk or through LoadMap.
''' </summary>
Public Class ToolsTests
    ''' <summary>
    ''' A scenario that depends on a weapon, a weapon and a bitmap that depend on each other
    ''' (class at 0, identifier at 12), and a sound that nothing depends on.
    ''' </summary>
    Public Shared Function CycleMap() As String
        Dim path As String = TempFile("cycle.map")
        Dim meta = Function(cls As String, tag As Integer, size As Integer)
                       Dim w As IO.BinaryWriter = Layout(size)
                       ' StrReverse stores the class code backwards, so "weap" goes in as "paew",
                       ' and the referenced tag's identifier sits at byte 12.
                       w.Write(Text.Encoding.ASCII.GetBytes(StrReverse(cls))) : w.Seek(12, 0) : w.Write(Ident(tag))
                       Return Done(w)
                   End Function
        WriteMap(path, 7, New MapTag("scnr", "levels\a", meta("weap", 1, 16)), New MapTag("weap", "weapons\gun", meta("bitm", 2, 16)), New MapTag("bitm", "bitmaps\one", meta("weap", 1, 160)), New MapTag("snd!", "sounds\three", Zeros(256)))
        Return path
    End Function

    <Fact>
    Public Sub FindLoneTagsSavesWhatNothingReachesAgainAndAgain()
        Dim main As HHT.frmMain = MainWindowTests.Opened(CycleMap())
        Dim folder As String = TempFolder()
        main.BeginFind(folder)
        ' A second run into the same folder must leave exactly what the first wrote, so a repeated
        ' Dependency line fails the check below.
        main.BeginFind(folder)
        Assert.Equal({"Filename|ui\other\root tags\", "Tags|tagcnullnull", "Dependency|8|sounds\three|snd!"}, IO.File.ReadAllLines(IO.Path.Combine(folder, "UI Tags[tagc].meta.data")))
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "sounds", "three[snd!].meta")))
    End Sub

    <Fact>
    Public Sub AdjustMapSizeSetsTheLengthAndCancelChangesNothing()
        Dim path As String = MainWindowTests.DependencyMap()
        Dim main As HHT.frmMain = MainWindowTests.Opened(path)
        Using boxes As New Boxes
            boxes.Answers.Enqueue("1")
            main.itmAdjust.PerformClick()
            boxes.Answers.Enqueue(DialogResult.Cancel)
            main.itmAdjust.PerformClick()
        End Using
        ' The answer "1" gives 1 × 1024 × 1024 = 1048576 bytes, and the cancelled second prompt
        ' must leave that size unchanged.
        Assert.Equal(1048576L, New IO.FileInfo(path).Length)
    End Sub

    <Fact>
    Public Sub BatchExtractSavesEveryTag()
        Dim main As HHT.frmMain = MainWindowTests.Opened(MainWindowTests.DependencyMap())
        Dim folder As String = TempFolder()
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            main.itmBE.PerformClick()
            ' Exactly one message appears for the whole batch, not one per tag.
            Assert.Equal({"Done Extracting Tags."}, boxes.Shown)
        End Using
        For Each saved As String In {"weapons/gun[weap]", "bitmaps/one[bitm]", "bitmaps/two[bitm]", "sounds/three[snd!]"}
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, saved & ".meta")))
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, saved & ".meta.data")))
        Next
    End Sub

    <Fact>
    Public Sub RebuildAddsASavedTagAndItsMissingDependency()
        For Each version As Byte In {5, 7}
            Dim folder As String = MainWindowTests.RecursiveSave(version)
            Dim target As String = TempFile("b.map")
            ' The target already holds bitmaps\two, with TTTT at bytes 124 to 127 of its 128-byte
            ' meta, so the rebuild must keep that copy rather than add another.
            WriteMap(target, version, New MapTag("scnr", "levels\b", Zeros(16)), New MapTag("bitm", "bitmaps\two", Zeros(124).Concat(Text.Encoding.ASCII.GetBytes("TTTT")).ToArray))
            Dim main As HHT.frmMain = MainWindowTests.Opened(target)
            Using boxes As New Boxes
                boxes.Answers.Enqueue(folder)
                boxes.Answers.Enqueue(IO.Path.Combine(folder, "weapons", "gun[weap].meta"))
                main.itmRebuild.PerformClick()
            End Using
            Dim map As HaloMapStruct = LoadMap(target)
            Assert.Equal({"levels\b", "bitmaps\two", "weapons\gun", "bitmaps\one"}, map.Tags.Skip(1).Select(Function(t) t.Filename))
            Assert.Equal("TTTT", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(target), map.Tags(2).MetaOffset + 124, 4))
            ' Entry 3 of the 32-byte index records starts at IndexOffset + 96, and its bytes 4 to
            ' 11 must all be 0xFF.
            Assert.Equal(Enumerable.Repeat(CByte(&HFF), 8), IO.File.ReadAllBytes(target).Skip(map.IndexOffset + 3 * 32 + 4).Take(8))
            Dim gun As Integer = map.Tags(3).MetaOffset
            ' The gun's reference must now carry the identifier bitmaps\one received in this map
            ' at byte 12, and that tag's file offset shifted by Magic at byte 4.
            Assert.Equal(CInt(map.Tags(4).Identifier), Peek(target, gun + 12))
            Assert.Equal(CInt(map.Tags(4).FileOffset + map.Magic), Peek(target, gun + 4))
            Assert.Equal(CInt(gun + 16 + map.Magic), Peek(target, gun + 24))
        Next
    End Sub
End Class
