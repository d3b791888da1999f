Imports Microsoft.DirectX.Direct3D
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



#Region "Go Deeper"

#End Region

    ''' <summary>
    ''' Dumps one tag's meta as raw 32-bit integers to the file MetaID and writes a companion
    ''' MetaID.data text file of pipe-separated records (Filename, Tags, optional BSPMagic,
    ''' Reflexive, Dependency, LoneID). It then extracts the tag's raw sound, bitmap or model data.
    ''' With Recursive set, it calls itself for every Dependency it recorded, so a whole tag tree is
    ''' written under one folder.
    ''' </summary>
    Public Function SaveMeta(ByVal intID As Integer, ByVal strPath As String, ByVal BR As BinaryReader, ByVal Recursive As Boolean)

        Dim MetaID As String
        ' The Else clause covers both statements after it. In recursive mode MetaID is built from
        ' the base folder and the tag, and strPath stays the folder. Otherwise strPath is the
        ' output file name itself and is then reformatted with FormatPath for the raw-data paths.
        If Recursive = True Then MetaID = FormatPath(strPath, intID) Else MetaID = strPath : strPath = FormatPath(strPath)

        Dim OutFile As BinaryWriter, OutData As StreamWriter

        If HaloMap.Tags(intID).External = False Then

            ' An existing output file ends the call before any writing or raw extraction. This
            ' stops the recursion from revisiting a tag, and so keeps tags that depend on each
            ' other from looping forever.
            If Recursive = True AndAlso File.Exists(MetaID) = True Then Exit Function
            ' GetInts reads MetaSize / 4 words from MetaOffset into Data as strings; for example,
            ' a MetaSize of 100 gives 25 entries.
            Dim Data() As String : GetInts(HaloMap.Tags(intID).MetaOffset, HaloMap.Tags(intID).MetaSize / 4, Data, BR)

            ' For map version 97, every word equal to the first fixed value is replaced with the
            ' second before anything is written or scanned.
            If HaloMap.MapVersion = 97 Then
                For i As Integer = 0 To Data.Length - 1
                    If CDbl(Data(i)) = 1836016690 Then Data(i) = CInt(1836016741)
                Next
            End If

            ' FileMode.Create overwrites any earlier dump, and each word goes back out as a 4-byte
            ' integer.
            OutFile = New BinaryWriter(New FileStream(MetaID, FileMode.Create))
            For i As Integer = 0 To Data.Length - 1
                OutFile.Write(CInt(Data(i)))
            Next
            OutFile.Close() : OutFile = Nothing

            Dim Magic As Long, MetaOffset As Long

            ' NewLine is set to vbCrLf because the recursive pass below splits this same file on
            ' vbCrLf.
            OutData = New StreamWriter(MetaID & ".data") : OutData.AutoFlush = True : OutData.NewLine = vbCrLf
            OutData.WriteLine("Filename|" & HaloMap.Tags(intID).Filename)
            ' The three class fields are joined with no separator, and any field made of four
            ' Chr(255) characters is written as "null".
            OutData.WriteLine("Tags|" & IIf(HaloMap.Tags(intID).TagType1 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType1) & IIf(HaloMap.Tags(intID).TagType2 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType2) & IIf(HaloMap.Tags(intID).TagType3 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType3))
            If HaloMap.Tags(intID).TagType1 = "sbsp" Then OutData.WriteLine("BSPMagic|" & SelectedBSP.Magic)
            ' sbsp tags use their own Magic and a base offset of 0, while other tags use the map's
            ' magic and their own MetaOffset, so ReflexiveData - MetaOffset is an offset inside
            ' this meta.
            Magic = IIf(HaloMap.Tags(intID).TagType1 = "sbsp", HaloMap.Tags(intID).Magic, HaloMap.Magic)
            MetaOffset = IIf(HaloMap.Tags(intID).TagType1 = "sbsp", 0, HaloMap.Tags(intID).MetaOffset)

            Dim ReflexiveOffset As Integer
            Dim ReflexiveData As Long

            For i As Integer = 0 To Data.Length - 1
                ReflexiveOffset = CInt(Data(i))

                ' Zero, -1 and one further fixed value are never treated as pointers or IDs.
                If ReflexiveOffset <> 0 And ReflexiveOffset <> -1 And ReflexiveOffset <> -892679478 Then
                    ReflexiveData = ReflexiveOffset - Magic
                    ' Worked example: with Magic 1000, MetaOffset 5000 and MetaSize 400, a word at
                    ' index 10 holding 6100 gives 5100. That lies in 5000..5400, so the line
                    ' written is "Reflexive|40|100". The first number is the word's byte position
                    ' (i * 4).
                    If ReflexiveData >= MetaOffset And ReflexiveData <= MetaOffset + HaloMap.Tags(intID).MetaSize Then
                        OutData.WriteLine("Reflexive|" & i * 4 & "|" & ReflexiveData - MetaOffset)
                    End If

                    If IsID(Data(i)) = True Then
                        ' The word three slots before an ID decides its kind: a valid tag class
                        ' there makes a Dependency, anything else a LoneID. The first three words
                        ' use 0.
                        Dim TempClass As Integer = If(i >= 3, Data(i - 3), 0)
                        Dim TempID As Long = Data(i)
                        If IsTag(IntToString(TempClass)) = True Then
                            ' On version 97, mod2 targets are recorded as "mode"; the recursive
                            ' pass maps them back to "mod2" before looking the tag up.
                            OutData.WriteLine("Dependency|" & i * 4 & "|" & HaloMap.Tags(LocateByID(TempID)).Filename & "|" & IIf(HaloMap.MapVersion = 97 And HaloMap.Tags(LocateByID(TempID)).TagType1 = "mod2", "mode", HaloMap.Tags(LocateByID(TempID)).TagType1))
                        Else
                            OutData.WriteLine("LoneID|" & i * 4 & "|" & HaloMap.Tags(LocateByID(TempID)).Filename & "|" & IIf(HaloMap.MapVersion = 97 And HaloMap.Tags(LocateByID(TempID)).TagType1 = "mod2", "mode", HaloMap.Tags(LocateByID(TempID)).TagType1))
                        End If
                    End If
                End If
            Next

            OutData.Close() : OutData = Nothing
            Data = Nothing

            If Recursive = True Then

                ' The .data file just written is read back. The loop stops one short of UBound
                ' because the text ends with CrLf, which leaves an empty last element.
                Dim DataArray() As String = Split(ReadFile(MetaID & ".data"), vbCrLf)
                Dim DataArray2() As String

                For i As Integer = LBound(DataArray) To UBound(DataArray) - 1

                    DataArray2 = Split(DataArray(i), "|")

                    If DataArray2(0) = "Dependency" Then

                        If HaloMap.MapVersion = 97 And DataArray2(3) = "mode" Then DataArray2(3) = "mod2"
                        ' Only Dependency lines whose class and filename resolve to a tag index
                        ' above 0 are followed; the lookup runs again for the call itself.
                        If LocateByTagClassAndFilename(DataArray2(3), DataArray2(2)) > 0 Then

                            SaveMeta(LocateByTagClassAndFilename(DataArray2(3), DataArray2(2)), strPath, BR, True)
                            ' DoEvents keeps the form responsive while deep dependency trees are
                            ' written.
                            Application.DoEvents()

                        End If
                    End If

                Next
            End If

        Else

            ' Of the external tags, only bitmaps are dumped, read from the separate BitmapCE file.
            ' Here the tag's MetaOffset serves as an index into Bitms rather than as a file
            ' offset.
            If HaloMap.Tags(intID).TagType1 = "bitm" Then

                Dim BReader As New BinaryReader(New FileStream(HaloMap.BitmapCE.FilePath, FileMode.Open))

                Dim Data() As String : GetInts(HaloMap.BitmapCE.Bitms(HaloMap.Tags(intID).MetaOffset).Offset, HaloMap.BitmapCE.Bitms(HaloMap.Tags(intID).MetaOffset).Len / 4, Data, BReader)

                OutFile = New BinaryWriter(New FileStream(MetaID, FileMode.Create))
                For i As Integer = 0 To Data.Length - 1
                    OutFile.Write(CInt(Data(i)))
                Next
                OutFile.Close() : OutFile = Nothing

                BReader.Close() : BReader = Nothing

                OutData = New StreamWriter(MetaID & ".data") : OutData.AutoFlush = True : OutData.NewLine = vbCrLf
                OutData.WriteLine("Filename|" & HaloMap.Tags(intID).Filename)
                OutData.WriteLine("Tags|" & IIf(HaloMap.Tags(intID).TagType1 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType1) & IIf(HaloMap.Tags(intID).TagType2 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType2) & IIf(HaloMap.Tags(intID).TagType3 = Chr(255) & Chr(255) & Chr(255) & Chr(255), "null", HaloMap.Tags(intID).TagType3))

                ' The word at index 21 is used as an entry count and the word at index 22 as a
                ' byte offset. Records are written for byte positions 88 and 100 with the values
                ' of words 22 and 25.
                Dim RefCount As Integer, RefL As Integer : RefCount = Data(21) : RefL = Data(22)
                OutData.WriteLine("Reflexive|88|" & Data(22))
                OutData.WriteLine("Reflexive|100|" & Data(25))
                ' Each entry is 64 bytes long, and its record sits 56 bytes in. For example, with
                ' RefL 200 and i = 1, the record is "Reflexive|320|" followed by the value of word
                ' 80.
                For i As Integer = 0 To RefCount - 1
                    OutData.WriteLine("Reflexive|" & RefL + 56 + (64 * i) & "|" & Data((RefL + 56 + (64 * i)) / 4))
                Next

                Dim ReflexiveOffset As Integer
                Dim ReflexiveData As Int64

                For i As Integer = 0 To Data.Length - 1
                    ReflexiveOffset = CInt(Data(i))
                    If ReflexiveOffset <> 0 And ReflexiveOffset <> -1 And ReflexiveOffset <> -892679478 Then
                        ReflexiveData = ReflexiveOffset - HaloMap.Magic
                        If IsID(Data(i)) = True Then
                            Dim TempClass As Integer = If(i >= 3, Data(i - 3), 0)
                            Dim TempID As Long = Data(i)
                            ' Only LoneID records are produced for external bitmaps. They are
                            ' named after the Bitms entry and always carry the class "bitm".
                            If IsTag(IntToString(TempClass)) = False Then
                                OutData.WriteLine("LoneID|" & i * 4 & "|" & HaloMap.BitmapCE.Bitms(HaloMap.Tags(intID).MetaOffset).Name & "|bitm")
                            End If
                        End If
                    End If
                Next

                OutData.Close() : OutData = Nothing
                Data = Nothing
            Else

                ' Other external tags only have their filename printed; no meta or .data file is
                ' created for them.
                Console.WriteLine(HaloMap.Tags(intID).Filename)

            End If

        End If

        ' Raw extraction depends on map version. Version 5 handles snd!, bitm and mode; any other
        ' version handles mod2, bitm and snd!. Recursive runs derive raw paths from the folder
        ' with FormatRawPath, single runs from MetaID with FormatRawPath2.
        If HaloMap.MapVersion = 5 Then

            If Recursive = True Then

                Select Case HaloMap.Tags(intID).TagType1

                    Case "snd!"

                        SND = New _snd.Sound
                        SND.SelectSound2(HaloMap, intID, BR)
                        SND.ExtractData2(FormatRawPath(strPath, intID), BR)
                        SND = Nothing

                    Case "bitm"

                        BIT = New bitm.Bitmap
                        BIT.SelectBitmap2(HaloMap, intID, BR)
                        BIT.ExtractData2(FormatRawPath(strPath, intID), BR)
                        BIT = Nothing

                    Case "mode"

                        MDL = New RawMode.Model
                        MDL.SelectModel2(HaloMap, intID, BR)
                        MDL.ExtractIndex2(FormatRawPath(strPath, intID), BR)
                        MDL.ExtractVerts2(FormatRawPath(strPath, intID), BR)

                End Select
            Else

                Select Case HaloMap.Tags(intID).TagType1

                    Case "snd!"

                        SND = New _snd.Sound
                        SND.SelectSound2(HaloMap, intID, BR)
                        SND.ExtractData2(FormatRawPath2(MetaID, intID), BR)
                        SND = Nothing

                    Case "bitm"

                        BIT = New bitm.Bitmap
                        BIT.SelectBitmap2(HaloMap, intID, BR)
                        BIT.ExtractData2(FormatRawPath2(MetaID, intID), BR)
                        BIT = Nothing

                    Case "mode"

                        MDL = New RawMode.Model
                        MDL.SelectModel2(HaloMap, intID, BR)
                        MDL.ExtractIndex2(FormatRawPath2(MetaID, intID), BR)
                        MDL.ExtractVerts2(FormatRawPath2(MetaID, intID), BR)

                End Select
            End If
        Else
            If Recursive = True Then
                Select Case HaloMap.Tags(intID).TagType1
                    Case "mod2"

                        ' Raw index and vertex data are extracted before MetaID is renamed, so
                        ' they use the mod2-based path.
                        MD2 = New mod2.Mod2
                        MD2.SelectModel2(HaloMap, intID, BR)
                        MD2.ExtractIndex2(FormatRawPath(strPath, intID), BR)
                        MD2.ExtractVerts2(FormatRawPath(strPath, intID), BR)

                        ' The mod2 dump and its .data are deleted, and ConvertMeta writes a
                        ' converted meta under the name with "mod2" replaced by "mode".
                        ' WriteDataFile then rebuilds the .data from that new file.
                        Kill(MetaID)
                        Kill(MetaID & ".data")
                        MetaID = MetaID.Replace("mod2", "mode")

                        MD2.ConvertMeta(BR, MetaID)

                        WriteDataFile(MetaID, intID)

                    Case "bitm"


                        If HaloMap.Tags(intID).External = False Then
                            BIT = New bitm.Bitmap
                            BIT.SelectBitmap2(HaloMap, intID, BR)
                            BIT.ExtractData2(FormatRawPath(strPath, intID), BR)
                            BIT = Nothing
                        Else
                            ' External bitmaps read header and pixel data from the BitmapCE file
                            ' through their own reader, found at the Bitms entry's offset. The
                            ' reader is closed once extraction ends.
                            Dim BReader As New BinaryReader(New FileStream(HaloMap.BitmapCE.FilePath, FileMode.Open))
                            BIT = New bitm.Bitmap

                            BIT.ReadHeader3(BReader, HaloMap.BitmapCE.Bitms(HaloMap.Tags(intID).MetaOffset).Offset)
                            BIT.ExtractData2(FormatRawPath(strPath, intID), BReader)

                            BIT = Nothing
                            BReader.Close() : BReader = Nothing
                        End If

                    Case "snd!"

                        ' External sounds get no raw extraction at all.
                        If HaloMap.Tags(intID).External = False Then
                            SND = New _snd.Sound
                            SND.SelectSound2(HaloMap, intID, BR)
                            SND.ExtractData2(FormatRawPath(strPath, intID), BR)
                            SND = Nothing
                        End If

                End Select
            Else

                Select Case HaloMap.Tags(intID).TagType1

                    Case "mod2"

                        MD2 = New mod2.Mod2
                        MD2.SelectModel2(HaloMap, intID, BR)
                        MD2.ExtractIndex2(FormatRawPath2(MetaID, intID), BR)
                        MD2.ExtractVerts2(FormatRawPath2(MetaID, intID), BR)

                        Kill(MetaID)
                        Kill(MetaID & ".data")
                        MetaID = MetaID.Replace("mod2", "mode")

                        MD2.ConvertMeta(BR, MetaID)

                        WriteDataFile(MetaID, intID)

                    Case "bitm"

                        If HaloMap.Tags(intID).External = False Then
                            BIT = New bitm.Bitmap
                            BIT.SelectBitmap2(HaloMap, intID, BR)
                            BIT.ExtractData2(FormatRawPath2(MetaID, intID), BR)
                            BIT = Nothing
                        Else
                            Dim BReader As New BinaryReader(New FileStream(HaloMap.BitmapCE.FilePath, FileMode.Open))
                            BIT = New bitm.Bitmap

                            BIT.ReadHeader3(BReader, HaloMap.BitmapCE.Bitms(HaloMap.Tags(intID).MetaOffset).Offset)
                            BIT.ExtractData2(FormatRawPath2(MetaID, intID), BReader)

                            BIT = Nothing
                            BReader.Close() : BReader = Nothing
                        End If

                    Case "snd!"

                        If HaloMap.Tags(intID).External = False Then
                            SND = New _snd.Sound
                            SND.SelectSound2(HaloMap, intID, BR)
                            SND.ExtractData2(FormatRawPath2(MetaID, intID), BR)
                            SND = Nothing
                        End If

                End Select
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebuilds Filename.data from a meta file already on disk and always labels it "modenullnull".
    ''' Unlike SaveMeta, a word is first checked against the map's address range. Only words outside
    ''' that range are tested as tag IDs.
    ''' </summary>
    Public Sub WriteDataFile(ByVal Filename As String, ByVal intID As Integer)

        Dim Reader As New BinaryReader(New FileStream(Filename, FileMode.Open))
        ' The whole file is read as words, so its length is taken as a multiple of 4 bytes.
        Dim Data() As String : GetInts(0, Reader.BaseStream.Length / 4, Data, Reader)
        Dim OutData As New StreamWriter(Filename & ".data") : OutData.AutoFlush = True : OutData.NewLine = vbCrLf

        OutData.WriteLine("Filename|" & HaloMap.Tags(intID).Filename)
        OutData.WriteLine("Tags|" & "modenullnull")
        If HaloMap.Tags(intID).TagType1 = "sbsp" Then OutData.WriteLine("BSPMagic|" & SelectedBSP.Magic)

        For i As Integer = 0 To Data.Length - 1

            Dim ReflexiveOffset As Integer = CInt(Data(i))

            If ReflexiveOffset <> 0 And ReflexiveOffset <> -1 And ReflexiveOffset <> -892679478 Then
                Dim ReflexiveData As Int64 = ReflexiveOffset - HaloMap.Magic

                ' The range test uses the raw word, not the word minus magic. An in-range word
                ' becomes a Reflexive only for non-sbsp tags and only when it falls inside this
                ' tag's meta.
                If IsOffset(ReflexiveOffset) = True Then
                    If HaloMap.Tags(intID).TagType1 <> "sbsp" Then
                        If ReflexiveData >= HaloMap.Tags(intID).MetaOffset And ReflexiveData <= HaloMap.Tags(intID).MetaOffset + HaloMap.Tags(intID).MetaSize Then
                            OutData.WriteLine("Reflexive|" & i * 4 & "|" & ReflexiveData - HaloMap.Tags(intID).MetaOffset)
                        End If
                    End If
                Else

                    If IsID(Data(i)) = True Then
                        Dim TempClass As Integer = If(i >= 3, Data(i - 3), 0)
                        Dim TempID As Int64 = Data(i)
                        If IsTag(IntToString(TempClass)) = True Then
                            OutData.WriteLine("Dependency|" & i * 4 & "|" & HaloMap.Tags(LocateByID(TempID)).Filename & "|" & HaloMap.Tags(LocateByID(TempID)).TagType1)
                        Else
                            OutData.WriteLine("LoneID|" & i * 4 & "|" & HaloMap.Tags(LocateByID(TempID)).Filename & "|" & HaloMap.Tags(LocateByID(TempID)).TagType1)
                        End If
                    End If
                End If

            End If
        Next

        OutData.Close()
        Reader.Close()

    End Sub

    ''' <summary>
    ''' Positive values and -65535 are rejected at once, as are values whose lower 31 bits are below
    ''' a fixed threshold. Anything left is searched linearly against tags 1..NOTS, so a full meta
    ''' scan costs words × tags comparisons.
    ''' </summary>
    Function IsID(ByVal ID As Integer) As Boolean
        If ID > 0 Or ID = -65535 Then Return False
        If (ID And Integer.MaxValue) < 1634992128 Then Return False
        For i As Integer = 1 To HaloMap.NOTS
            If CDbl(HaloMap.Tags(i).Identifier) = ID Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' True for values greater than Magic and up to Magic + MapLength inclusive.
    ''' </summary>
    Function IsOffset(ByVal intOffset As Long) As Boolean
        If intOffset > HaloMap.Magic And intOffset <= HaloMap.Magic + HaloMap.MapLength Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Turns a word into four characters in hex-digit order. For example, &amp;H61626364 becomes TR
    ''' "64636261", then the characters "dcba", and after StrReverse "abcd". This is how class words
    ''' are compared with tag class names.
    ''' </summary>
    Private Function IntToString(ByVal s As Integer) As String
        Dim Hex As String = Conversion.Hex(s), TR As String, TRF As String

        For n As Integer = 1 To 8 Step 2
            TR = Mid(Hex, n, 2) & TR
        Next

        For n As Integer = 1 To 8 Step 2
            TRF = TRF & Chr(Val("&H" & Mid(TR, n, 2)))
        Next

        TRF = StrReverse(TRF)

        Return TRF

    End Function

    ''' <summary>
    ''' Copies only the top two levels of Tree into trwTags, with Text and Tag for each node. Any
    ''' deeper nodes are not copied.
    ''' </summary>
    Public Function LoadTreeview(ByVal Tree As TreeView)
        trwTags.Nodes.Clear()
        Dim TN As TreeNode, TN2 As TreeNode
        For i As Integer = 0 To Tree.GetNodeCount(False) - 1
            TN = New TreeNode
            TN.Text = Tree.Nodes(i).Text : TN.Tag = Tree.Nodes(i).Tag
            For d As Integer = 0 To Tree.Nodes(i).GetNodeCount(False) - 1
                TN2 = New TreeNode
                TN2.Text = Tree.Nodes(i).Nodes(d).Text : TN2.Tag = Tree.Nodes(i).Nodes(d).Tag
                TN.Nodes.Add(TN2)
            Next
            trwTags.Nodes.Add(TN)
        Next
    End Function

    Public Function LoadMeNow(ByVal Map As Object)
        ' The form is shown and the map assigned before LoadMap(True) runs, so the loading code
        ' works on this map.
        Me.Show() : HaloMap = Map
        LoadMap(True)

        If EditingMode = False Then
            ' In viewing mode the tag's meta goes to temp.meta in the startup folder, and the same
            ' path is then handed to ScanMeta.
            GetMeta(Application.StartupPath & "\temp.meta")
            ScanMeta(Application.StartupPath & "\temp.meta")
            Application.DoEvents()
        Else
            Call OpenTagEditor()
        End If
    End Function

    ''' <summary>
    ''' Shows the editor of the selected tag in the panels at the right: p holds a model editor,
    ''' BSPPanel is the BSP editor, and Panel4 says the tag is not supported. The editor shown
    ''' before, GUI, is unloaded first.
    ''' </summary>
    Public Sub OpenTagEditor()
        ' The previous editor is unloaded and disposed before its container is cleared, so the old
        ' control is not just dropped from p.
        If Not GUI Is Nothing Then GUI.Unload() : GUI.Dispose() : GUI = Nothing
        p.Controls.Clear()
        Dim Tag As Integer = TagInfo.TagNumber
        ' TagClass is empty when no map file is set or no tag is selected, which leaves only
        ' Panel4 visible.
        Dim TagClass As String = If(HaloMap.MapFile <> "" And Tag > 0, HaloMap.Tags(Tag).TagType1, "")
        ' And binds tighter than Or, so this reads as (mode on version 5) or (mod2 on version 7).
        If TagClass = "mode" And HaloMap.MapVersion = 5 Or TagClass = "mod2" And HaloMap.MapVersion = 7 Then
            GUI = New ModeLib.ModeGUI(HaloMap, Tag)
            GUI.Dock = DockStyle.Fill
            p.Controls.Add(GUI)
        ElseIf TagClass = "mode" And HaloMap.MapVersion = 8 Then
            ' H2Model is created once and reused for later tags; it is added to p only when it
            ' reports itself visible.
            If H2Model Is Nothing Then H2Model = New DefaultControl
            H2Model.LibraryLoad(HaloMap)
            H2Model.TagChanged(Tag)
            If H2Model.IsVisible Then p.Controls.Add(H2Model)
        ElseIf TagClass = "sbsp" Then
            ' If several BSP entries share the identifier, the last match becomes SelectedBSP.
            For Each BSP As BSPInfoStruct In BSPS
                If BSP.TagID = HaloMap.Tags(Tag).Identifier Then SelectedBSP = BSP
            Next
            LoadLoneIDS()
        End If
        p.Visible = p.Controls.Count > 0
        BSPPanel.Visible = TagClass = "sbsp"
        ' Panel4 shows only when neither p nor BSPPanel is visible.
        Panel4.Visible = Not p.Visible And Not BSPPanel.Visible
    End Sub

End Class
