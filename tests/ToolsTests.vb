Public Class ToolsTests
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
        Assert.Equal(1048576L, New IO.FileInfo(path).Length)
    End Sub

    <Fact>
    Public Sub BatchExtractSavesEveryTag()
        Dim main As HHT.frmMain = MainWindowTests.Opened(MainWindowTests.DependencyMap())
        Dim folder As String = TempFolder()
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            main.itmBE.PerformClick()
            Assert.Equal({"Done Extracting Tags."}, boxes.Shown)
        End Using
        For Each saved As String In {"weapons/gun[weap]", "bitmaps/one[bitm]", "bitmaps/two[bitm]", "sounds/three[snd!]"}
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, saved & ".meta")))
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, saved & ".meta.data")))
        Next
    End Sub

    <Fact>
    Public Sub RebuildAddsASavedTagAndItsMissingDependency()
        Dim folder As String = MainWindowTests.RecursiveSave(5)
        Dim target As String = TempFile("b.map")
        WriteMap(target, 5, New MapTag("scnr", "levels\b", Zeros(16)), New MapTag("bitm", "bitmaps\two", Zeros(128)))
        Dim main As HHT.frmMain = MainWindowTests.Opened(target)
        Using boxes As New Boxes
            boxes.Answers.Enqueue(folder)
            boxes.Answers.Enqueue(IO.Path.Combine(folder, "weapons", "gun[weap].meta"))
            main.MenuItem2.PerformClick()
        End Using
        Dim map As HaloMapStruct = LoadMap(target)
        Assert.Equal({"levels\b", "bitmaps\two", "weapons\gun", "bitmaps\one"}, map.Tags.Skip(1).Select(Function(t) t.Filename))
        Dim gun As Integer = map.Tags(3).MetaOffset
        Assert.Equal(CInt(map.Tags(4).Identifier), Peek(target, gun + 12))
        Assert.Equal(CInt(map.Tags(4).FileOffset + map.Magic), Peek(target, gun + 4))
        Assert.Equal(CInt(gun + 16 + map.Magic), Peek(target, gun + 24))
    End Sub
End Class
