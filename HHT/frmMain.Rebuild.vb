' Rebuilds the open map by injecting a folder of extracted tags, listed from a chosen .meta file,
' and works directly on the map file on disk. StartRecursive first enlarges the map. It widens the
' tag index and name area by one gap, shifts every stored pointer that lies past that gap, and
' appends the new meta at the end of the data. It then writes the index entries, runs RecursiveFix
' on each tag's .data file, makes and fills room for raw bitmap and sound data, and adds raw
' models after closing its streams. HaloMap is reloaded between phases because later phases look
' tags up by class and filename in the rewritten index.
Imports System.IO
Imports Functions.Functions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region
#Region " Global Varibles "


#End Region
    ''' <summary>
    ''' Both dialogs must succeed; cancelling either, or confirming an empty filename, returns
    ''' before anything in the map is read or changed.
    ''' </summary>
    Public Sub StartRecursive()
        FBD.Description = "Select the folder that you saved the meta recursively."
        If FBD.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If
        Application.DoEvents()
        ofdOpen.InitialDirectory = FBD.SelectedPath
        ofdOpen.Title = "Select the file that you started extraction with."
        ofdOpen.FileName = ""
        ofdOpen.Filter = "Metadata File (*.meta)|*.meta"
        If ofdOpen.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        ElseIf ofdOpen.FileName = "" Then
            Exit Sub
        End If
        Dim t As TimeSpan = Now.TimeOfDay
        Dim TotalD As String, NoneSbspLen
        ' RTags is reset to a single element so that GetFiles refills it from the selected folder
        ' and the chosen file.
        ReDim RTags(0)
        GetFiles(FBD.SelectedPath, ofdOpen.FileName)
        Dim I As Integer
        Dim FPgs As New frmProgress
        ' Each new tag needs a 32-byte index entry plus its filename and a terminating zero, hence
        ' length + 33; two names of 10 and 20 characters give TotalD = 43 + 53 = 96. NoneSbspLen
        ' totals only the meta that will be appended, because sbsp tags get an entry but no meta.
        For I = 0 To RTags.Length - 1
            TotalD += Len(RTags(I).Filename) + 33
            If Not RTags(I).Tags.Substring(0, 4) = "sbsp" Then
                NoneSbspLen += RTags(I).MetaLen
            End If
        Next
        Me.Hide()
        FPgs.State("Making space for injection.")
        FPgs.Progress(0)
        FPgs.Show()
        ' Centres the progress form over the main form; with Left 100, Width 800 and a 300-wide
        ' progress form, its Left becomes 100 + 400 - 150 = 350.
        FPgs.Left = Me.Left + (Me.Width / 2 - FPgs.Width / 2)
        FPgs.Top = Me.Top + (Me.Height / 2 - FPgs.Height / 2)
        FPgs.BringToFront()
        ' Header offsets 8 and 20 are both passed the full growth of the file, which is the index
        ' gap plus the appended meta.
        AddTo(8, CInt(TotalD + NoneSbspLen), HaloMap.MapFile)
        AddTo(20, CInt(TotalD + NoneSbspLen), HaloMap.MapFile)
        Application.DoEvents()
        FPgs.Progress(10)
        ' The fields at +16 and +20 of each existing index entry point into data after the index,
        ' so both move by TotalD; mode tags also get their reflexives adjusted through
        ' FixModReflexives.
        For I = 1 To HaloMap.NOTS
            AddTo(CInt(HaloMap.IndexOffset + ((I - 1) * 32) + 16), TotalD, HaloMap.MapFile)
            AddTo(CInt(HaloMap.IndexOffset + ((I - 1) * 32) + 20), TotalD, HaloMap.MapFile)
            If HaloMap.Tags(I).TagType1 = "mode" Then
                FixModReflexives(I, TotalD)
            End If
            Application.DoEvents()
        Next
        FPgs.Progress(20)
        ' Vertex and index blocks are 12-byte records whose value at +4 is shifted by TotalD like
        ' the other positions that lie past the gap.
        For I = 1 To HaloMap.VerticesStart.Count
            AddTo(CInt(HaloMap.VerticesStart.Offset + ((I - 1) * 12)) + 4, TotalD, HaloMap.MapFile)
            Application.DoEvents()
        Next
        FPgs.Progress(30)
        For I = 1 To HaloMap.IndicesStart.Count
            AddTo(CInt(HaloMap.IndicesStart.Offset + ((I - 1) * 12)) + 4, TotalD, HaloMap.MapFile)
            Application.DoEvents()
        Next
        FPgs.Progress(40)
        DoReflexives(TotalD)
        ' The index header is passed the count of new tags at +12 and TotalD at +20 and +28.
        AddTo(CInt(HaloMap.IndexHeader + 12), RTags.Length, HaloMap.MapFile)
        AddTo(CInt(HaloMap.IndexHeader + 20), TotalD, HaloMap.MapFile)
        AddTo(CInt(HaloMap.IndexHeader + 28), TotalD, HaloMap.MapFile)
        Application.DoEvents()
        FPgs.Progress(50)
        Dim NMap As New FileStream(HaloMap.MapFile, FileMode.Open), HBR As BinaryReader, HBW As BinaryWriter
        HBR = New BinaryReader(NMap)
        HBW = New BinaryWriter(NMap)
        Dim Data() As Byte
        ' The block from one byte before the end of the index up to UncompLength moves exactly
        ' TotalD bytes down and opens a gap for the new entries and names.
        HBR.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) - 1, 0)
        Application.DoEvents()
        FPgs.Progress(60)
        Data = HBR.ReadBytes(CInt(HaloMap.UncompLength - (HaloMap.IndexOffset + (HaloMap.NOTS * 32)) + 1))
        Application.DoEvents()
        FPgs.Progress(70)
        ' With IndexOffset 1000, NOTS 100 and TotalD 96, the index ends at 4200, the read starts
        ' at 4199 and the block is written back from 4295; writing past the old end lengthens the
        ' file.
        HBW.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + TotalD - 1, 0)
        Application.DoEvents()
        FPgs.Progress(80)
        HBW.Write(Data)
        Data = Nothing
        Application.DoEvents()
        Debug.WriteLine("Injected bytes.")
        FPgs.Progress(90)
        ' UncompLength now marks the end of the shifted data, which is where each new meta is
        ' appended.
        HaloMap.UncompLength += TotalD
        ' Identifiers advance by 65537 per tag, adding 1 to both 16-bit halves; a last identifier
        ' of &HE1740000 makes the first new one &HE1750001.
        Dim RIdent As Long = IIf(HaloMap.NOTS = 0, HaloMap.FirstIdent, HaloMap.Tags(HaloMap.NOTS).Identifier + 65537)
        ' NewFile is the first byte after the enlarged index, where new names are written one
        ' after another; the gap fits exactly, since TotalD equals RTags.Length × 32 plus each
        ' name length + 1.
        Dim NewFile As Long = HaloMap.IndexOffset + ((HaloMap.NOTS + RTags.Length) * 32)
        FPgs.Progress(100)
        FPgs.State("Injecting Tags.")
        For I = 0 To RTags.Length - 1
            ' InjectMeta2 is given UncompLength as its position, the three four-character class
            ' codes are stored reversed, and the name and meta pointers both add Magic.
            ' UncompLength then advances by MetaLen so that the next meta follows directly.
            If Not RTags(I).Tags.Substring(0, 4) = "sbsp" Then
                InjectMeta2(RTags(I).FilePath, CInt(HaloMap.UncompLength), HBR)
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32)), StrReverse(RTags(I).Tags.Substring(0, 4)), HBW)
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 4), StrReverse(RTags(I).Tags.Substring(4, 4)), HBW)
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 8), StrReverse(RTags(I).Tags.Substring(8, 4)), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 12), CInt(RIdent), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 16), CInt(NewFile + HaloMap.Magic), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 20), CInt(HaloMap.UncompLength + HaloMap.Magic), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 24), 0, HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 28), 0, HBW)
                WriteString(CInt(NewFile), RTags(I).Filename & Chr(0), HBW)
                HaloMap.UncompLength += RTags(I).MetaLen
                RIdent += 65537
                NewFile += Len(RTags(I).Filename) + 1
            ElseIf RTags(I).Tags.Substring(0, 4) = "sbsp" Then
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32)), StrReverse(RTags(I).Tags.Substring(0, 4)), HBW)
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 4), StrReverse(RTags(I).Tags.Substring(4, 4)), HBW)
                WriteString(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 8), StrReverse(RTags(I).Tags.Substring(8, 4)), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 12), CInt(RIdent), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 16), CInt(NewFile + HaloMap.Magic), HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 20), 0, HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 24), 0, HBW)
                WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + I) * 32) + 28), 0, HBW)
                WriteString(CInt(NewFile), RTags(I).Filename & Chr(0), HBW)
                RIdent += 65537
                NewFile += Len(RTags(I).Filename) + 1
            End If
            FPgs.Progress(CInt(((I + 1) / RTags.Length) * 100))
            Debug.WriteLine("Injected " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
            Application.DoEvents()
        Next
        ' Reloading from the same reader makes the new entries part of HaloMap before their
        ' dependencies are fixed.
        HaloMap.Load(HBR)
        FPgs.State("Fixing Reflexives and Dependencies.")
        For I = 0 To RTags.Length - 1
            If Not RTags(I).Tags.Substring(0, 4) = "sbsp" Then
                ' Each tag's .data file is the meta path with ".data" appended.
                RecursiveFix(RTags(I).FilePath & ".data", HBW)
            End If
            Debug.WriteLine("Fixed " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
            FPgs.Progress(CInt(((I + 1) / RTags.Length) * 100))
            Application.DoEvents()
        Next
        HaloMap.Load(HBR)
        FPgs.State("Making Space for Raw Bitmaps and Sounds.")
        FPgs.Progress(0)
        BIT = New bitm.Bitmap
        SND = New _snd.Sound
        ' RawLocation starts at IndexHeader and is handed to RebuildFix for each bitm or snd! tag
        ' that has a folder named after its path without the last five characters; the value it
        ' holds afterwards is where the block below is moved.
        Dim RawLocation As Long = HaloMap.IndexHeader
        For I = 0 To RTags.Length - 1
            If Directory.Exists(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\") Then
                If RTags(I).Tags.Substring(0, 4) = "bitm" Then
                    BIT.SelectBitmap2(HaloMap, LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename), HBR)
                    BIT.RebuildFix(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\", HBW, RawLocation)
                ElseIf RTags(I).Tags.Substring(0, 4) = "snd!" Then
                    SND.SelectSound2(HaloMap, LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename), HBR)
                    SND.RebuildFix(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\", HBW, RawLocation)
                End If
                Debug.WriteLine("Fixed raw data for " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
            End If
            Application.DoEvents()
            FPgs.Progress(CInt(((I + 1) / RTags.Length) * 100))
        Next
        HBR.BaseStream.Seek(HaloMap.IndexHeader, 0)
        ' The block from IndexHeader to UncompLength is copied to RawLocation. The bytes between
        ' IndexHeader and RawLocation are left free for raw data, and the header value at &H10 is
        ' set to RawLocation.
        Data = HBR.ReadBytes(CInt(HaloMap.UncompLength - HaloMap.IndexHeader))
        HBW.BaseStream.Seek(RawLocation, 0)
        HBW.Write(Data)
        HBW.BaseStream.Seek(RawLocation, 0)
        HBW.Write(CByte(HaloMap.HeaderLength))
        WriteValue(&H10, RawLocation, HBW)
        ' Resetting to IndexHeader makes the injection pass write raw data from the start of the
        ' freed region.
        RawLocation = HaloMap.IndexHeader
        HaloMap.Load(HBR)
        FPgs.State("Injecting Raw Bitmaps and Sounds.")
        FPgs.Progress(0)
        For I = 0 To RTags.Length - 1
            If Directory.Exists(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\") Then
                If RTags(I).Tags.Substring(0, 4) = "bitm" Then
                    ' Only tags that the reloaded index finds (lookup above 0) get raw data in
                    ' this pass.
                    If LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename) > 0 Then
                        BIT.SelectBitmap2(HaloMap, LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename), HBR)
                        BIT.RebuildInject(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\", HBW, RawLocation)
                        Debug.WriteLine("Injected raw data for " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
                    End If
                ElseIf RTags(I).Tags.Substring(0, 4) = "snd!" Then
                    If LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename) > 0 Then
                        SND.SelectSound2(HaloMap, LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename), HBR)
                        SND.RebuildInject(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\", HBW, RawLocation)
                        Debug.WriteLine("Injected raw data for " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
                    End If
                End If
            End If
            Application.DoEvents()
            FPgs.Progress(CInt(((I + 1) / RTags.Length) * 100))
        Next
        BIT = Nothing
        SND = Nothing
        ' Rewrites the HeaderLength byte at IndexHeader after the raw data has been written from
        ' there.
        HBW.BaseStream.Seek(HaloMap.IndexHeader, 0)
        HBW.Write(CByte(HaloMap.HeaderLength))
        HaloMap.Load(HBR)
        Application.DoEvents()
        ' The reader, writer and stream are closed before model injection, so the map file is no
        ' longer held by this method while AddModel runs and HaloMap.Load() is called without a
        ' reader.
        HBW.Close()
        HBW = Nothing
        HBR.Close()
        HBR = Nothing
        NMap.Close()
        NMap = Nothing
        FPgs.State("Injecting Raw Models.")
        FPgs.Progress(0)
        MDL = New RawMode.Model
        For I = 0 To RTags.Length - 1
            If Directory.Exists(RTags(I).FilePath.Remove(Len(RTags(I).FilePath) - 5, 5) & "\") Then
                If RTags(I).Tags.Substring(0, 4) = "mode" Then
                    If LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename) > 0 Then
                        MDL.AddModel(CStr(RTags(I).FilePath), HaloMap, LocateByTagClassAndFilename(RTags(I).Tags.Substring(0, 4), RTags(I).Filename))
                        Debug.WriteLine("Injected raw data for " & RTags(I).Filename & "[" & RTags(I).Tags.Substring(0, 4) & "]")
                        ' Reloading after each model keeps the next lookup in step with the file.
                        HaloMap.Load()
                    End If
                End If
            End If
            Application.DoEvents()
            FPgs.Progress(CInt(((I + 1) / RTags.Length) * 100))
        Next
        MDL = Nothing
        Dim TimeTaken As String = Now.TimeOfDay.Subtract(t).ToString
        ' TimeSpan text such as "00:01:23.4567890" is cut at the dot, which gives "00:01:23".
        FPgs.State("Finished in " & IIf(InStr(TimeTaken, ".") <> 0, TimeTaken.Split(CChar("."))(0), TimeTaken) & ".")
        MsgBox("Done Injecting Meta")
        Me.Show()
        ' The main form is shown again before LoadMap(True) reloads the rebuilt map into it.
        LoadMap(True)

        FPgs.Close()
        FPgs = Nothing
    End Sub

End Class
