' Works on one tag's meta block inside the map file. It copies the block out to a file, writes a
' file back over it, rewrites pointers and tag references from a text data file, and lists the tag
' references found in the block. Every method reads the selected tag's place from TagInfo
' (MetaOffset, MetaSize, TagNumber) and looks up other tags in HaloMap.Tags, which is indexed from
' 1 to NOTS. Each method opens and closes its own streams. ScanMeta reads an extracted meta file,
' while ScanMeta2 reads the map directly. Both fill lstDependencies with display text and
' lstDependInfo, in step with it, with "map offset|class|hex ID|tag file offset" records.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

Imports HHT.Functions.Functions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Member Variables "

#End Region

#Region " Located in Tag Manipulation "

#Region " Dynamic Parts "

    ''' <summary>
    ''' Rewrites words inside the meta already in the map, following a "|"-separated data file.
    ''' Field 1 of each line is an offset relative to MetaOffset, so TagInfo must describe the tag
    ''' the data file was made for.
    ''' </summary>
    Public Function FixReflexives(ByVal Filename) As String
        Dim varFSFixRef As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim varBWFixRef As New BinaryWriter(varFSFixRef)
        Dim intBitmID, intSndID As Integer
        Dim intLoop As Integer

        For intLoop = 1 To HaloMap.NOTS
            If HaloMap.Tags(intLoop).TagType1 = "bitm" Then
                intBitmID = CInt(HaloMap.Tags(intLoop).Identifier)
                Exit For
            Else : End If
        Next intLoop

        For intLoop = 1 To HaloMap.NOTS
            If HaloMap.Tags(intLoop).TagType1 = "snd!" Then
                intSndID = CInt(HaloMap.Tags(intLoop).Identifier)
                Exit For
            Else : End If
        Next intLoop

        ' A trailing newline leaves an empty last element, which the loop bound below skips.
        Dim strDataLines() As String = Split(ReadFile(Filename), vbNewLine)

        Dim strLineData() As String
        Dim strMainTagType, strMainFilename, strMainClass As String
        Dim intReflexiveCount As Integer
        Dim lngBSPMagic As Long = GetMagic(Filename)

        For intLoop = LBound(strDataLines) To UBound(strDataLines) - 1
            strLineData = Split(strDataLines(intLoop), "|")
            ' The "Tags" line sets strMainTagType from its first four characters. It must come
            ' before the Reflexive and LoneID lines, because their branches test that type.
            If strLineData(0) = "Tags" Then
                strMainTagType = strLineData(1).Substring(0, 4)
                strMainFilename = strLineData(1).Substring(4, 4)
                strMainClass = strLineData(1).Substring(8, 4)
            ElseIf strLineData(0) = "Reflexive" Then
                varBWFixRef.BaseStream.Seek(Val(strLineData(1)) + TagInfo.MetaOffset, SeekOrigin.Begin)
                ' Reflexive values in the data file are relative to the meta. Adding MetaOffset
                ' and Magic turns them into map addresses. For example, value 32 with MetaOffset
                ' 1000 and Magic 500 writes 1532 at file position offset + 1000. A BSP's values are
                ' relative to its own magic, the one saved on its BSPMagic line.
                intReflexiveCount = Val(strLineData(2)) + If(strMainTagType = "sbsp", lngBSPMagic, TagInfo.MetaOffset + HaloMap.Magic)
                varBWFixRef.Write(intReflexiveCount)
            ElseIf strLineData(0) = "Dependency" Or strLineData(0) = "LoneID" Then
                ' For these lines, field 2 is a filename and field 3 a tag class. When a matching
                ' tag exists, its identifier is written at the offset.
                If LocateByTagClassAndFilename(strLineData(3), strLineData(2)) > 0 Then
                    varBWFixRef.BaseStream.Seek(Val(strLineData(1)) + TagInfo.MetaOffset, SeekOrigin.Begin)
                    intReflexiveCount = HaloMap.Tags(LocateByTagClassAndFilename(strLineData(3), strLineData(2))).Identifier
                    varBWFixRef.Write(intReflexiveCount)
                ElseIf (strLineData(0) = "LoneID" And strMainTagType = "snd!" And strLineData(3) = "snd!") Or (strLineData(0) = "LoneID" And strMainTagType = "bitm" And strLineData(3) = "bitm") Then
                    varBWFixRef.BaseStream.Seek(Val(strLineData(1)) + TagInfo.MetaOffset, SeekOrigin.Begin)
                    intReflexiveCount = HaloMap.Tags(TagInfo.TagNumber).Identifier
                    varBWFixRef.Write(intReflexiveCount)
                ElseIf strLineData(0) = "LoneID" And strMainTagType = "sbsp" And strLineData(3) = "snd!" Then
                    ' A BSP's sound and bitmap lone IDs come from the slid and blid text boxes.
                    ' CInt throws if the text is not numeric.
                    intReflexiveCount = CInt(slid.Text)
                    varBWFixRef.BaseStream.Seek(Val(strLineData(1)) + TagInfo.MetaOffset, SeekOrigin.Begin)
                    varBWFixRef.Write(intReflexiveCount)
                ElseIf strLineData(0) = "LoneID" And strMainTagType = "sbsp" And strLineData(3) = "bitm" Then
                    intReflexiveCount = CInt(blid.Text)
                    varBWFixRef.BaseStream.Seek(Val(strLineData(1)) + TagInfo.MetaOffset, SeekOrigin.Begin)
                    varBWFixRef.Write(intReflexiveCount)
                Else : End If
            Else : End If
        Next intLoop

        ' The map stream is closed only after all lines are written, so every write lands in one
        ' pass.
        varBWFixRef.Close()
        varFSFixRef.Close()
        varBWFixRef = Nothing
        varFSFixRef = Nothing

    End Function

    ''' <summary>
    ''' Selects each item in turn, so comT1 is left on the first item whose text equals Tag. With no
    ''' match it stays on the last item, and an empty list leaves the selection untouched.
    ''' </summary>
    Public Function FindTag1(ByVal Tag)
        Dim intLoop As Integer
        For intLoop = 0 To comT1.Items.Count - 1
            comT1.SelectedIndex = intLoop
            If comT1.Text = Tag Then
                Exit For
            Else : End If
        Next intLoop
    End Function

    ''' <summary>
    ''' Same search as FindTag1, on comT2.
    ''' </summary>
    Public Function FindTag2(ByVal Tag)
        Dim intLoop As Integer
        For intLoop = 0 To comT2.Items.Count - 1
            comT2.SelectedIndex = intLoop
            If comT2.Text = Tag Then
                Exit For
            Else : End If
        Next intLoop
    End Function

    ''' <summary>
    ''' Same search as FindTag1, on comT3.
    ''' </summary>
    Public Function FindTag3(ByVal Tag)
        Dim intLoop As Integer
        For intLoop = 0 To comT3.Items.Count - 1
            comT3.SelectedIndex = intLoop
            If comT3.Text = Tag Then
                Exit For
            Else : End If
        Next intLoop
    End Function

#End Region

#Region " Meta "

    ''' <summary>
    ''' Overwrites the selected tag's meta in the map with the bytes of Filename. It returns True on
    ''' success, or False with a message when the file is larger than MetaSize.
    ''' </summary>
    Public Function InjectMeta(ByVal Filename) As Boolean
        Dim varFSMetaToInject As New FileStream(Filename, FileMode.Open)
        Dim varBRMetaToInject As New BinaryReader(varFSMetaToInject)

        Dim varFSTagMan As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim varBRTagMan As New BinaryReader(varFSTagMan)
        Dim intLoop As Integer

        ' An equal or smaller file fits in place, so no other data in the map moves.
        If varFSMetaToInject.Length <= TagInfo.MetaSize Then
            varBRTagMan.BaseStream.Seek(TagInfo.MetaOffset, SeekOrigin.Begin)
            For intLoop = 1 To varBRMetaToInject.BaseStream.Length
                varBRTagMan.BaseStream.WriteByte(varBRMetaToInject.ReadByte)
            Next intLoop
            ' Pads the rest of the old meta with byte 0, which is what the string "0" converts to.
            ' For example, a 60-byte file over a 100-byte meta copies 60 bytes and writes 40 zero
            ' bytes.
            If varFSMetaToInject.Length < TagInfo.MetaSize Then
                varBRTagMan.BaseStream.Seek(TagInfo.MetaOffset + varFSMetaToInject.Length, SeekOrigin.Begin)
                For intLoop = 1 To TagInfo.MetaSize - varFSMetaToInject.Length
                    varBRTagMan.BaseStream.WriteByte("0")
                Next intLoop
            Else : End If
            InjectMeta = True
        Else
            MsgBox("Meta being injected is larger than the current meta. Cannot inject.", MsgBoxStyle.Critical, "Error")
            InjectMeta = False
        End If

        varBRMetaToInject.Close()
        varFSMetaToInject.Close()
        varBRMetaToInject = Nothing
        varFSMetaToInject = Nothing

        varBRTagMan.Close()
        varFSTagMan.Close()
        varBRTagMan = Nothing
        varFSTagMan = Nothing

    End Function

    ''' <summary>
    ''' Copies MetaSize bytes starting at MetaOffset into Filename, giving the file that InjectMeta
    ''' and ScanMeta read back.
    ''' </summary>
    Public Function GetMeta(ByVal Filename) As String
        ' FileMode.Create truncates an existing file, so no older, longer copy leaves trailing
        ' bytes.
        Dim varFSMetaToGet As New FileStream(Filename, FileMode.Create)
        Dim varBRMetaToInject As New BinaryReader(varFSMetaToGet)

        Dim varFSTagMan As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim varBRTagMan As New BinaryReader(varFSTagMan)
        Dim intLoop As Integer

        varBRTagMan.BaseStream.Seek(TagInfo.MetaOffset, SeekOrigin.Begin)
        For intLoop = 1 To TagInfo.MetaSize
            varBRMetaToInject.BaseStream.WriteByte(varBRTagMan.ReadByte)
        Next intLoop

        varBRMetaToInject.Close()
        varFSMetaToGet.Close()
        varBRMetaToInject = Nothing
        varFSMetaToGet = Nothing

        varBRTagMan.Close()
        varFSTagMan.Close()
        varBRTagMan = Nothing
        varFSTagMan = Nothing

    End Function

#End Region

#Region " Dependecy "

    Public Function ScanMeta2(ByVal Filename)
        lstDependencies.Items.Clear()
        lstDependInfo.Items.Clear()
        cmbDependToSwap.Items.Clear()
        cmbDependIdents.Items.Clear()

        Dim strDependToSwap() As String
        Dim varFSDependencyScan2 As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim varBRDependencyScan2 As New BinaryReader(varFSDependencyScan2)

        ' Reads MetaSize/4 consecutive 32-bit values from the map, starting at MetaOffset, into
        ' strDependToSwap.
        HHT_Functions.GetInts(TagInfo.MetaOffset, TagInfo.MetaSize / 4, strDependToSwap, varBRDependencyScan2)

        varBRDependencyScan2.Close()
        varBRDependencyScan2 = Nothing
        varFSDependencyScan2.Close()
        varFSDependencyScan2 = Nothing

        Dim varCurrentLong As Long
        Dim varCurrentLong2, varOldLong As Integer
        Dim intLoop As Integer

        For intLoop = 0 To strDependToSwap.Length - 1
            varCurrentLong2 = CInt(strDependToSwap(intLoop))
            ' A tag class is stored three words, or 12 bytes, before its identifier, so the word
            ' three slots back is taken as the class. For the first three words there is no such
            ' slot and 0 is used.
            varOldLong = CInt(If(intLoop >= 3, strDependToSwap(intLoop - 3), 0))
            varCurrentLong = CLng(strDependToSwap(intLoop))
            ' A -1 word is listed as nulled out without checking the class slot.
            If varCurrentLong2 = -1 Then
                lstDependencies.Items.Add(IntToString(varOldLong) & " - " & "Nulled Out")
                ' The record's first field is the word's map address. For example, word 5 with
                ' MetaOffset 1000 gives 1020.
                lstDependInfo.Items.Add(intLoop * 4 + TagInfo.MetaOffset & "|" & IntToString(varOldLong) & "|" & Hex(varCurrentLong) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
            ElseIf varCurrentLong2 <> 0 And varCurrentLong2 <> -892679478 Then
                If IsOffset(varCurrentLong2) = False Then
                    If IsID(CInt(strDependToSwap(intLoop))) = True Then
                        ' An identifier is listed only when the word 12 bytes earlier reads as a
                        ' known tag class.
                        If IsTag(IntToString(varOldLong)) = True Then
                            lstDependencies.Items.Add(IntToString(varOldLong) & " - " & HaloMap.Tags(CInt(LocateByID(CInt(varCurrentLong)))).Filename)
                            lstDependInfo.Items.Add(intLoop * 4 + TagInfo.MetaOffset & "|" & IntToString(varOldLong) & "|" & Hex(varCurrentLong) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
                        Else : End If
                    Else
                        ' Words that are neither offsets nor identifiers are listed as unknown,
                        ' using whatever the class slot holds.
                        lstDependencies.Items.Add(IntToString(varOldLong) & " - " & "Unknown Dependency")
                        lstDependInfo.Items.Add(intLoop * 4 + TagInfo.MetaOffset & "|" & IntToString(varOldLong) & "|" & Hex(varCurrentLong) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
                    End If
                Else : End If
            Else : End If
        Next intLoop

    End Function

    ''' <summary>
    ''' Scans an extracted meta file, not the map, at every 4-byte-aligned position for a tag class
    ''' followed 12 bytes later by an identifier.
    ''' </summary>
    Public Function ScanMeta(ByVal Filename)
        Dim varFSDependencyScan As New FileStream(Filename, FileMode.Open)
        Dim varBRDependencyScan As New BinaryReader(varFSDependencyScan)
        Dim strDependToSwap, strIDFound As String
        Dim intOffsetInTagManFound As Integer
        Dim intLoop As Integer

        lstDependencies.Items.Clear()
        lstDependInfo.Items.Clear()
        cmbDependToSwap.Items.Clear()
        cmbDependIdents.Items.Clear()

        ' Upper bound (MetaSize - 4) / 4 makes the last class tried start 4 bytes before MetaSize.
        ' For MetaSize 100 the positions tried are 0 to 96.
        For intLoop = 0 To (TagInfo.MetaSize - 4) / 4
            varBRDependencyScan.BaseStream.Seek(intLoop * 4, SeekOrigin.Begin)
            ' Classes are stored byte-reversed, so the four characters are flipped to read as
            ' text.
            strDependToSwap = StrReverse(Chr(varBRDependencyScan.ReadByte) & _
                Chr(varBRDependencyScan.ReadByte) & Chr(varBRDependencyScan.ReadByte) & _
                Chr(varBRDependencyScan.ReadByte))
            If IsTag(strDependToSwap) = True Then
                ' Skips 8 bytes past the class to the identifier. After ReadInt32 the position is
                ' class + 16, so Position - 4 plus MetaOffset is the identifier's map address.
                varBRDependencyScan.BaseStream.Seek(varBRDependencyScan.BaseStream.Position + 8, SeekOrigin.Begin)
                strIDFound = CStr(varBRDependencyScan.ReadInt32)
                intOffsetInTagManFound = CInt(LocateByID(CInt(strIDFound)))
                ' LocateByID returns -1 when nothing matches, so a value above 0 means a tag was
                ' found.
                If intOffsetInTagManFound > 0 Then
                    lstDependencies.Items.Add(strDependToSwap & " - " & HaloMap.Tags(intOffsetInTagManFound).Filename)
                    lstDependInfo.Items.Add(varBRDependencyScan.BaseStream.Position - 4 + TagInfo.MetaOffset & "|" & strDependToSwap & "|" & Hex(strIDFound) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
                ElseIf Hex(CInt(strIDFound)) = Hex(&HFFFFFFFFL) Then
                    lstDependencies.Items.Add(strDependToSwap & " - " & "Nulled Out")
                    lstDependInfo.Items.Add(varBRDependencyScan.BaseStream.Position - 4 + TagInfo.MetaOffset & "|" & strDependToSwap & "|" & Hex(strIDFound) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
                Else
                    lstDependencies.Items.Add(strDependToSwap & " - " & "Unknown Dependency")
                    lstDependInfo.Items.Add(varBRDependencyScan.BaseStream.Position - 4 + TagInfo.MetaOffset & "|" & strDependToSwap & "|" & Hex(strIDFound) & "|" & HaloMap.Tags(TagInfo.TagNumber).FileOffset)
                End If
            End If
        Next intLoop

        varBRDependencyScan.Close()
        varFSDependencyScan.Close()
        varBRDependencyScan = Nothing
        varFSDependencyScan = Nothing

    End Function

    ''' <summary>
    ''' Linear search of HaloMap.Tags from 1 to NOTS. It returns the index of the first tag whose
    ''' identifier equals intID, or -1 if none matches.
    ''' </summary>
    Public Function LocateByID(ByVal intID As Integer)
        Dim intLoop As Integer

        For intLoop = 1 To HaloMap.NOTS
            ' The identifier is converted to Double before comparing, so it is compared as a
            ' number, not as text.
            If CDbl(HaloMap.Tags(intLoop).Identifier) = intID Then
                Return intLoop
            End If
        Next intLoop

        Return -1

    End Function

#End Region

#End Region

#Region " Windows Form Designer generated code "

#End Region

End Class
