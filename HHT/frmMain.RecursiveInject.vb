Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declare Variables "

#End Region

    ''' <summary>
    ''' Runs the whole injection for a root .meta file and its dependency folder without dialogs;
    ''' the drag-drop handler hides and shows the form. The stages run in a fixed order: collect
    ''' tags, grow the header and shift the existing pointers, move the data to open an index gap,
    ''' write the new entries, names and meta, fix pointers, place raw bitmaps and sounds, then add
    ''' models. HaloMap is reloaded between stages because each stage looks tags up in it.
    ''' </summary>
    Public Sub StartRecursive(ByVal filename As String, ByVal path As String)
        Dim beginning As TimeSpan = Now.TimeOfDay
        ' GetFiles writes into the last slot, so one empty slot puts the root tag at index 0.
        ReDim RTags(0)
        GetFiles(path, filename)
        Dim nextident As Long
        Dim FirstIndex As Long
        Dim IndexSpace As String
        Dim MetaSpace As Object
        Dim frmProgress As New frmProgress()
        With frmProgress
            Dim j As Integer
            ' Two tags, "a\b" (bitm, 500 bytes of meta) and "c" (sbsp), give IndexSpace 36 + 34 =
            ' 70 and MetaSpace 500. The header values at 8 and 20 then grow by 570.
            For j = 0 To RTags.Length - 1
                IndexSpace = IndexSpace + (Len(RTags(j).Filename) + 33)
                If Not RTags(j).Tags.Substring(0, 4) = "sbsp" Then MetaSpace = MetaSpace + RTags(j).MetaLen
            Next
            .State("Making space for injection.")
            .Progress(0)
            .Show()
            ' Inside the With block, dotted members belong to the progress form and bare Left,
            ' Top, Width and Height to the main form, which centers the progress window over it.
            .Left = Left + ((Width / 2) - (.Width / 2))
            .Top = Top + ((Height / 2) - (.Height / 2))
            .BringToFront()
            AddTo(8, CInt(IndexSpace + MetaSpace), HaloMap.MapFile)
            AddTo(20, CInt(IndexSpace + MetaSpace), HaloMap.MapFile)
            Application.DoEvents()
            .Progress(10)

            Dim i As Integer
            ' Tags are numbered from 1, but entry i starts at IndexOffset + (i - 1) * 32. With
            ' IndexOffset 1000, tag 3 has its name pointer at 1080 and its meta pointer at 1084.
            For i = 1 To HaloMap.NOTS
                AddTo(CInt(HaloMap.IndexOffset + ((i - 1) * 32) + 16), CInt(IndexSpace), HaloMap.MapFile)
                AddTo(CInt(HaloMap.IndexOffset + ((i - 1) * 32) + 20), CInt(IndexSpace), HaloMap.MapFile)
                If HaloMap.Tags(i).TagType1 = "mode" Then FixModReflexives(i, IndexSpace)
                Application.DoEvents()
            Next
            .Progress(20)
            For i = 1 To HaloMap.VerticesStart.Count
                AddTo(HaloMap.VerticesStart.Offset + ((i - 1) * 12) + 4, CInt(IndexSpace), HaloMap.MapFile)
                Application.DoEvents()
            Next
            .Progress(30)
            For i = 1 To HaloMap.IndicesStart.Count
                AddTo(HaloMap.IndicesStart.Offset + ((i - 1) * 12) + 4, CInt(IndexSpace), HaloMap.MapFile)
                Application.DoEvents()
            Next

            .Progress(40)

            ' DoReflexives reads and writes meta at the offsets HaloMap still holds. Those offsets
            ' match the file only until the block move below, so it must come first.
            DoReflexives(CInt(IndexSpace))
            AddTo(HaloMap.IndexHeader + 12, CInt(RTags.Length), HaloMap.MapFile)
            AddTo(HaloMap.IndexHeader + 20, CInt(IndexSpace), HaloMap.MapFile)
            AddTo(HaloMap.IndexHeader + 28, CInt(IndexSpace), HaloMap.MapFile)
            Application.DoEvents()

            .Progress(50)

            Dim MapReader As System.IO.BinaryReader
            Dim MapWriter As System.IO.BinaryWriter
            ' The reader and writer share one FileStream and so one position, which is why every
            ' read and write below seeks first.
            Dim fs As New System.IO.FileStream(HaloMap.MapFile, FileMode.Open)
            MapReader = New System.IO.BinaryReader(fs)
            MapWriter = New System.IO.BinaryWriter(fs)
            MapReader.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) - 1, SeekOrigin.Begin)
            Application.DoEvents()

            .Progress(60)

            ' The whole block is read into memory before it is written back, so the target may
            ' overlap the source. With IndexOffset 1000, 10 tags and UncompLength 5000, the index
            ' ends at 1320; 3681 bytes are read from 1319 and written at 1319 + IndexSpace.
            Dim neededbytes As Byte() = MapReader.ReadBytes(HaloMap.UncompLength - (HaloMap.IndexOffset + (HaloMap.NOTS * 32)) + 1)
            Application.DoEvents()

            .Progress(70)

            MapWriter.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + IndexSpace - 1, SeekOrigin.Begin)
            Application.DoEvents()

            .Progress(80)

            MapWriter.Write(neededbytes)
            neededbytes = Nothing
            Application.DoEvents()
            Debug.WriteLine("Injected bytes.")

            .Progress(90)

            HaloMap.UncompLength += IndexSpace
            ' Numbering continues from the identifier of the last existing tag.
            nextident = IIf(HaloMap.NOTS = 0, HaloMap.FirstIdent, HaloMap.Tags(HaloMap.NOTS).Identifier + 65537)
            ' With IndexOffset 1000, 10 existing tags and 2 new ones, the first name goes at 1384.
            ' Each name takes its length plus a null byte, so "a\b" moves the next name to 1388.
            FirstIndex = HaloMap.IndexOffset + ((HaloMap.NOTS + RTags.Length) * 32)

            .Progress(100)

            .State("Injecting Tags.")
            For i = 0 To RTags.Length - 1
                If Not RTags(i).Tags.Substring(0, 4) = "sbsp" Then
                    ' The meta file is written at the current UncompLength through the reader's
                    ' stream, which the writer shares.
                    InjectMeta2(RTags(i).FilePath, CInt(HaloMap.UncompLength), MapReader)
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32), StrReverse(RTags(i).Tags.Substring(0, 4)), MapWriter)
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 4, StrReverse(RTags(i).Tags.Substring(4, 4)), MapWriter)
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 8, StrReverse(RTags(i).Tags.Substring(8, 4)), MapWriter)
                    WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 12), CInt(nextident), MapWriter)
                    ' Name and meta pointers are stored as file offset plus Magic, the inverse of
                    ' the subtraction in DoReflexives.
                    WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 16), CInt(FirstIndex + HaloMap.Magic), MapWriter)
                    WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 20), CInt(HaloMap.UncompLength + HaloMap.Magic), MapWriter)
                    WriteValue(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 24, 0, MapWriter)
                    WriteValue(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 28, 0, MapWriter)
                    WriteString(FirstIndex, RTags(i).Filename + Chr(0), MapWriter)
                    HaloMap.UncompLength += RTags(i).MetaLen
                    nextident += 65537
                    FirstIndex += Len(RTags(i).Filename) + 1
                ElseIf RTags(i).Tags.Substring(0, 4) = "sbsp" Then
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32), StrReverse(RTags(i).Tags.Substring(0, 4)), MapWriter)
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 4, StrReverse(RTags(i).Tags.Substring(4, 4)), MapWriter)
                    WriteString(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 8, StrReverse(RTags(i).Tags.Substring(8, 4)), MapWriter)
                    WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 12), CInt(nextident), MapWriter)
                    WriteValue(CInt(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 16), CInt(FirstIndex + HaloMap.Magic), MapWriter)
                    WriteValue(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 20, 0, MapWriter)
                    WriteValue(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 24, 0, MapWriter)
                    WriteValue(HaloMap.IndexOffset + ((HaloMap.NOTS + i) * 32) + 28, 0, MapWriter)
                    WriteString(FirstIndex, RTags(i).Filename + Chr(0), MapWriter)
                    nextident += 65537
                    FirstIndex += Len(RTags(i).Filename) + 1
                End If
                .Progress(CInt(((i + 1) / (RTags.Length)) * 100))
                Debug.WriteLine("Injected " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                Application.DoEvents()
            Next
            HaloMap.Load(MapReader)
            .State("Fixing Reflexives and Dependencies.")
            For i = 0 To RTags.Length - 1
                ' Each tag's .data file sits beside its .meta file, at the same path with ".data"
                ' appended.
                If Not RTags(i).Tags.Substring(0, 4) = "sbsp" Then RecursiveFix(RTags(i).FilePath + ".data", MapWriter)
                Debug.WriteLine("Fixed " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                .Progress(CInt(((i + 1) / (RTags.Length)) * 100))
                Application.DoEvents()
            Next
            HaloMap.Load(MapReader)

            Dim RawLocation As Long
            Dim IndexAndMeta As Byte()
            .State("Making Space for Raw Bitmaps and Sounds.")
            .Progress(0)
            BIT = New bitm.Bitmap()
            SND = New _snd.Sound()

            ' RawLocation starts at IndexHeader and is passed to each RebuildFix call. The value
            ' it holds after the loop becomes the new start of the index and meta block.
            RawLocation = HaloMap.IndexHeader
            For i = 0 To RTags.Length - 1
                If Directory.Exists(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\") Then
                    If RTags(i).Tags.Substring(0, 4) = "bitm" Then
                        BIT.SelectBitmap2(HaloMap, (LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename)), MapReader)
                        BIT.RebuildFix(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\", MapWriter, RawLocation)
                    ElseIf RTags(i).Tags.Substring(0, 4) = "snd!" Then
                        SND.SelectSound2(HaloMap, (LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename)), MapReader)
                        SND.RebuildFix(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\", MapWriter, RawLocation)
                    End If
                    Debug.WriteLine("Fixed raw data for " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                End If
                Application.DoEvents()
                .Progress(CInt(((i + 1) / (RTags.Length)) * 100))
            Next
            MapReader.BaseStream.Seek(HaloMap.IndexHeader, SeekOrigin.Begin)
            ' The whole span from IndexHeader to UncompLength is read before it is written at
            ' RawLocation, so the two regions may overlap.
            IndexAndMeta = MapReader.ReadBytes(HaloMap.UncompLength - HaloMap.IndexHeader)
            MapWriter.BaseStream.Seek(RawLocation, SeekOrigin.Begin)
            MapWriter.Write(IndexAndMeta)

            MapWriter.BaseStream.Seek(RawLocation, SeekOrigin.Begin)
            ' CByte turns HeaderLength into the single byte written at the start of the moved
            ' block. The same byte is written at IndexHeader again after the raw injection pass.
            MapWriter.Write(CByte(HaloMap.HeaderLength))

            WriteValue(16, CInt(RawLocation), MapWriter)

            RawLocation = HaloMap.IndexHeader


            ' Reloading lets the lookups below use the map as it now stands.
            HaloMap.Load(MapReader)
            .State("Injecting Raw Bitmaps and Sounds.")
            .Progress(0)
            For i = 0 To RTags.Length - 1
                If Directory.Exists(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\") Then
                    If RTags(i).Tags.Substring(0, 4) = "bitm" Then
                        If LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename) > 0 Then
                            BIT.SelectBitmap2(HaloMap, (LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename)), MapReader)
                            BIT.RebuildInject(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\", MapWriter, RawLocation)
                            Debug.WriteLine("Injected raw data for " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                        End If
                    ElseIf RTags(i).Tags.Substring(0, 4) = "snd!" Then
                        If LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename) > 0 Then
                            SND.SelectSound2(HaloMap, (LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename)), MapReader)
                            SND.RebuildInject(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\", MapWriter, RawLocation)
                            Debug.WriteLine("Injected raw data for " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                        End If
                    End If
                End If
                Application.DoEvents()
                .Progress(CInt(((i + 1) / (RTags.Length)) * 100))
            Next
            BIT = Nothing
            SND = Nothing
            MapWriter.BaseStream.Seek(HaloMap.IndexHeader, SeekOrigin.Begin)
            ' This write at IndexHeader comes after the raw data has been placed in the region
            ' that starts there.
            MapWriter.Write(CByte(HaloMap.HeaderLength))
            HaloMap.Load(MapReader)
            Application.DoEvents()
            MapWriter.Close()
            MapWriter = Nothing
            MapReader.Close()
            MapReader = Nothing
            fs.Close()
            fs = Nothing
            .State("Injecting Raw Models.")
            .Progress(0)
            MDL = New RawMode.Model()
            For i = 0 To RTags.Length - 1
                If Directory.Exists(RTags(i).FilePath.Remove(Len(RTags(i).FilePath) - 5, 5) + "\") Then
                    If RTags(i).Tags.Substring(0, 4) = "mode" Then
                        If LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename) > 0 Then
                            ' AddModel gets the .meta path, HaloMap and the tag's index. The
                            ' lookup is made again for each model because HaloMap is reloaded
                            ' after every model.
                            MDL.AddModel(RTags(i).FilePath, HaloMap, LocateByTagClassAndFilename(RTags(i).Tags.Substring(0, 4), RTags(i).Filename))
                            Debug.WriteLine("Injected raw data for " + RTags(i).Filename + "[" + RTags(i).Tags.Substring(0, 4) + "]")
                            HaloMap.Load()
                        End If
                    End If
                End If
                Application.DoEvents()
                .Progress(CInt(((i + 1) / (RTags.Length)) * 100))
            Next
            MDL = Nothing
            Dim results As String = Now.TimeOfDay.Subtract(beginning).ToString

            .State("Finished in " & IIf(InStr(results, ".") <> 0, results.Split(CChar("."))(0), results) & ".")
            LoadMap(True)
            .Close()
            frmProgress = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Writes Value at the absolute Offset as a 4-byte little-endian integer, as BinaryWriter
    ''' always does, and leaves the stream just past it.
    ''' </summary>
    Public Function WriteValue(ByVal Offset As Integer, ByVal Value As Integer, ByVal BW As BinaryWriter)
        BW.BaseStream.Seek(Offset, SeekOrigin.Begin)
        BW.Write(Value)
    End Function

    ''' <summary>
    ''' Rewrites pointers in an injected tag's meta from its .data file through the caller's writer,
    ''' so the caller's stream stays open. A write happens only when its 4 bytes fit in the stream.
    ''' With MetaOffset 2000, "Dependency|64|a\b|bitm" puts the target's FileOffset + Magic at 2056
    ''' and its Identifier at 2064.
    ''' </summary>
    Public Function RecursiveFix(ByVal Filename As String, ByVal bw As BinaryWriter) As String
        Dim TagInfo As Object = GetInfo(Filename)
        ' Element 1 of GetInfo's result is the class and element 0 the name. The tag must already
        ' be in the reloaded map.
        Dim metaoff As Object = HaloMap.Tags(LocateByTagClassAndFilename(Split(TagInfo, "|")(1), Split(TagInfo, "|")(0))).MetaOffset
        ' The last split element is never read, so a final line needs a trailing vbCrLf.
        Dim s() As String = Split(ReadFile(Filename), vbCrLf)
        Dim i As Integer
        For i = LBound(s) To UBound(s) - 1
            Dim s2() As String = Split(s(i), "|")
            Dim t1 As String
            Dim t2 As String
            Dim t3 As String
            If s2(0) = "Tags" Then
                t1 = s2(1).Substring(0, 4)
                t2 = s2(1).Substring(4, 4)
                t3 = s2(1).Substring(8, 4)
            ElseIf s2(0) = "Reflexive" Then
                Dim pos As Long = CLng(Val(s2(1)) + metaoff)
                If FitsInStream(pos, bw.BaseStream) Then
                    bw.BaseStream.Seek(pos, SeekOrigin.Begin)
                    ' With MetaOffset 2000, "Reflexive|16|128" writes 2128 + Magic at 2016.
                    Dim temp As Integer = CInt(Val(s2(2)) + metaoff + HaloMap.Magic)
                    bw.Write(temp)
                End If
            ElseIf s2(0) = "Dependency" Then
                Dim pos As Long = CLng(Val(s2(1)) + metaoff)
                ' The field and the slot 8 bytes before it must both fit, or neither is written.
                If LocateByTagClassAndFilename(s2(3), s2(2)) > 0 AndAlso FitsInStream(pos - 8, bw.BaseStream) AndAlso FitsInStream(pos, bw.BaseStream) Then
                    bw.BaseStream.Seek(CLng(Val(s2(1)) + metaoff - 8), SeekOrigin.Begin)
                    Dim temp As Integer = CInt(HaloMap.Tags(LocateByTagClassAndFilename(s2(3), s2(2))).FileOffset + HaloMap.Magic)
                    bw.Write(temp)
                    bw.BaseStream.Seek(CLng(Val(s2(1)) + metaoff), SeekOrigin.Begin)
                    temp = CInt(HaloMap.Tags(LocateByTagClassAndFilename(s2(3), s2(2))).Identifier)
                    bw.Write(temp)
                End If
            ElseIf s2(0) = "LoneID" Then
                Dim pos As Long = CLng(Val(s2(1)) + metaoff)
                If LocateByTagClassAndFilename(s2(3), s2(2)) > 0 AndAlso FitsInStream(pos, bw.BaseStream) Then
                    bw.BaseStream.Seek(CLng(Val(s2(1)) + metaoff), SeekOrigin.Begin)
                    Dim temp As Integer = CInt(HaloMap.Tags(LocateByTagClassAndFilename(s2(3), s2(2))).Identifier)
                    bw.Write(temp)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' True when 4 bytes at Position lie wholly inside the stream. For length 100, positions 0 to
    ''' 96 fit and 97 does not.
    ''' </summary>
    Private Function FitsInStream(ByVal Position As Long, ByVal Target As Stream) As Boolean
        Return Position >= 0 AndAlso Position + 4 <= Target.Length
    End Function

    ''' <summary>
    ''' Copies the whole file byte by byte into br2's stream from Offset on, writing through the
    ''' reader's BaseStream. Writing past the end lengthens the map, and the stream is left just
    ''' after the copied bytes.
    ''' </summary>
    Public Function InjectMeta2(ByVal Filename As String, ByVal Offset As Integer, ByVal br2 As BinaryReader) As String
        Dim fs As New FileStream(Filename, FileMode.Open)
        Dim br As New BinaryReader(fs)
        br2.BaseStream.Seek(Offset, SeekOrigin.Begin)
        Dim i As Integer
        For i = 1 To br.BaseStream.Length
            br2.BaseStream.WriteByte(br.ReadByte())
        Next
        br.Close()
        fs.Close()
        br = Nothing
        fs = Nothing
    End Function

    ''' <summary>
    ''' Writes a compressed copy to Filename. The first 2048 bytes are copied unchanged, and the
    ''' bytes from 2048 up to UncompLength, after FixUncompressed rounds it, are compressed at the
    ''' best level. The copy stores UncompLength at offset 8, where DecompressMap reads it.
    ''' LoadMap(False) runs whether or not compression succeeded.
    ''' </summary>
    Public Function CompressMap(ByVal Filename)
        FixUncompressed()
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As New BinaryReader(fs)
        br.BaseStream.Seek(2048, SeekOrigin.Begin)
        Dim toZip() As Byte
        ReDim toZip(HaloMap.UncompLength - 2048)
        toZip = br.ReadBytes(HaloMap.UncompLength - 2048)
        Dim zlib As modCompress.ZCompressLevels = modCompress.ZCompressLevels.Z_BEST_COMPRESSION
        Dim zipped() As Byte
        Dim tmpZipLen As Integer
        Dim tmpStr As String = ""
        Dim tmpStrUn As String = ""
        Dim success As Boolean = modCompress.ZCompressByteArray(toZip, _
            zipped, _
            zlib, _
            True, _
            tmpZipLen, _
            tmpStr, _
            tmpStrUn)
        If success Then
            Application.DoEvents()
            br.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim fs2 As New FileStream(Filename, FileMode.Create)
            Dim bw As New BinaryWriter(fs2)
            bw.Write(br.ReadBytes(2048))
            Application.DoEvents()
            bw.Write(zipped)
            ' The output length becomes RoundUp of the 2048-byte block count, times 2048.
            Dim length As Integer = RoundUp(fs2.Length / 2048) * 2048
            fs2.SetLength(length)
            bw.BaseStream.Seek(8, SeekOrigin.Begin)
            bw.Write(HaloMap.UncompLength)
            bw.Close()
            fs2.Close()
            br.Close()
            fs.Close()
            MsgBox("Done")
        Else
            br.Close()
            fs.Close()
            MsgBox("Error while compressing map.")
        End If
        LoadMap(False)
    End Function

    ''' <summary>
    ''' Writes a decompressed copy to Filename, then makes that copy HaloMap.MapFile and reloads.
    ''' The first 2048 bytes are copied unchanged, and the rest is inflated using the size stored at
    ''' offset 8. On failure the current map file stays selected.
    ''' </summary>
    Public Function DecompressMap(ByVal Filename)
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As New BinaryReader(fs)
        br.BaseStream.Seek(2048, SeekOrigin.Begin)
        Dim toZip() As Byte
        ReDim toZip(fs.Length - 2048)
        toZip = br.ReadBytes(fs.Length - 2048)
        br.BaseStream.Seek(8, SeekOrigin.Begin)
        Dim zlib As Integer = br.ReadInt32
        Dim zipped() As Byte
        Dim tmpZipLen As Integer
        Dim tmpStr As String = ""
        Dim tmpStrUn As String = ""
        Dim success As Boolean = modCompress.ZDecompressByteArray(toZip, _
            zipped, _
            zlib, _
            tmpZipLen, _
            tmpStr, _
            tmpStrUn)
        If success Then
            Application.DoEvents()
            br.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim fs2 As New FileStream(Filename, FileMode.Create)
            Dim bw As New BinaryWriter(fs2)
            bw.Write(br.ReadBytes(2048))
            Application.DoEvents()
            bw.Write(zipped)
            bw.Close()
            fs2.Close()
            br.Close()
            fs.Close()
            HaloMap.MapFile = Filename
            LoadMap(True)
            MsgBox("Done")
        Else
            br.Close()
            fs.Close()
            MsgBox("Error while decompressing map.")
        End If
    End Function
    ''' <summary>
    ''' Rounds UncompLength in memory to the same 2048 multiple CompressMap pads to. The file itself
    ''' is not touched.
    ''' </summary>
    Public Function FixUncompressed()
        HaloMap.UncompLength = RoundUp(HaloMap.UncompLength / 2048) * 2048
    End Function

#Region " Drag Drop "

    ''' <summary>
    ''' The copy effect is offered only while a map is loaded and the drag carries files.
    ''' </summary>
    Private Sub trwTags_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trwTags.DragOver
        If Not HaloMap.MapFile = "" Then
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            End If
        End If
    End Sub
    ''' <summary>
    ''' Injects each dropped .meta file that has a .data file beside it. The form stays hidden
    ''' through every drop, and the message box appears once after the loop.
    ''' </summary>
    Private Sub trwTags_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trwTags.DragDrop
        If Not HaloMap.MapFile = "" Then
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim s() As String = e.Data.GetData(DataFormats.FileDrop)
                Dim i As Integer
                Dim s1, s2 As String
                For i = 0 To s.Length - 1
                    If s(i).EndsWith(".meta") Then
                        If File.Exists(s(i)) And File.Exists(s(i) + ".data") Then
                            s1 = GetInfo(s(i) + ".data")
                            ' The folder is the dropped path with "filename[class].meta" removed,
                            ' so "C:\t\a\b[bitm].meta" with filename "a\b" and class "bitm" gives
                            ' "C:\t\".
                            s2 = Replace(s(i), "/", "\").Replace(Split(s1, "|")(0) + "[" + Split(s1, "|")(1) + "].meta", "")
                            Me.Hide()
                            StartRecursive(s(i), s2)
                        End If
                    End If
                Next i
                MsgBox("Done Injecting Meta")
                Me.Show()
            End If
        End If
    End Sub

#End Region

End Class
