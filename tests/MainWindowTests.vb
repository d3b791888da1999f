Public Class MainWindowTests
    ''' <summary>
    ''' A weapon whose meta holds one bitmap dependency (class at 0, identifier at 12), two
    ''' bitmaps and a sound.
    ''' </summary>
    Public Shared Function DependencyMap() As String
        Dim path As String = TempFile("dep.map")
        Dim weapon As IO.BinaryWriter = Layout(32)
        weapon.Write(Text.Encoding.ASCII.GetBytes("mtib")) : weapon.Seek(12, 0) : weapon.Write(Ident(1))
        WriteMap(path, 7, New MapTag("weap", "weapons\gun", Done(weapon)), New MapTag("bitm", "bitmaps\one", Zeros(16)), New MapTag("bitm", "bitmaps\two", Zeros(16)), New MapTag("snd!", "sounds\three", Zeros(16)))
        Return path
    End Function

    Public Shared Function Opened(ByVal path As String) As HHT.frmMain
        Dim main As New HHT.frmMain
        main.Show()
        main.HaloMap.MapFile = path
        main.LoadMap(True)
        Return main
    End Function

    Public Shared Sub SelectTag(ByVal main As HHT.frmMain, ByVal tag As Integer)
        main.trwTags.SelectedNode = main.trwTags.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag = tag)
    End Sub

    <Fact>
    Public Sub MapNamedOnTheCommandLineOpensAtStart()
        Dim path As String = DependencyMap()
        Dim registry As String = IO.Path.GetDirectoryName(path)
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HHT.exe") & """ " & path) With {.UseShellExecute = False}
        start.EnvironmentVariables("HOME") = registry
        Using program As Process = Process.Start(start)
            Dim saved As Boolean = False
            For i As Integer = 1 To 60
                Threading.Thread.Sleep(500)
                saved = IO.Directory.GetFiles(registry, "*.xml", IO.SearchOption.AllDirectories).Any(Function(f) IO.File.ReadAllText(f).Contains(path))
                If saved Then Exit For
            Next
            program.Kill()
            Assert.True(saved)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingATagShowsItsValuesAndDependencies()
        Dim main As HHT.frmMain = Opened(DependencyMap())
        SelectTag(main, 1)
        Assert.Equal("Meta Offset - 0x" & Hex(CLng(main.HaloMap.Tags(1).MetaOffset)), main.lblMetaOffset.Text)
        Assert.Equal("Meta Size - 32", main.lblMetaSize.Text)
        Assert.Equal("Identifier - 0x" & Hex(Ident(0)), main.lblIdent.Text)
        Assert.Equal("weapons\gun", main.txtFilename.Text)
        Assert.Equal("weap", main.comT1.Text)
        Assert.Equal({"bitm - bitmaps\one"}, main.lstDependencies.Items.Cast(Of String))
        main.mnuExit.PerformClick()
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub SwapWritesTheChosenTagIntoTheDependency()
        Dim path As String = DependencyMap()
        Dim main As HHT.frmMain = Opened(path)
        SelectTag(main, 1)
        main.SwapTags.SelectedIndex = main.SwapTags.FindStringExact("snd!")
        main.cmbDependToSwap.SelectedIndex = 0
        main.lstDependencies.SelectedIndex = 0
        Using boxes As New Boxes
            main.btnSwapDepend.PerformClick()
            Assert.Equal({"Swapping dependencies done!"}, boxes.Shown)
        End Using
        Dim meta As Integer = main.HaloMap.Tags(1).MetaOffset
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
            Assert.Single(boxes.Shown)
        End Using
        Assert.Equal(before, IO.File.ReadAllBytes(path))
    End Sub
End Class
