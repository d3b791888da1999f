' Loads a Halo map into the main form and edits the map file in place by inserting bytes and
' moving pointers. LoadMap resets the form, calls HaloMap.Load and fills labels, tag lists, BSP
' info and the recent-files menu from the loaded map. The BSP injection handler and AddTag change
' the file directly through SaveMeta, InjectMeta2, FixRawPointers, FixModReflexives and the shared
' WriteValue/AddTo helpers. They then call LoadMap again, because HaloMap's cached offsets, sizes
' and tag list only match the file after a reload.
Imports XMLLib.XMLI
Imports CrystalDecisions.CrystalReports.Engine
Imports Functions.Functions
Imports HHT.HHT_Functions
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Map structure

    'Most recent files handler

    Public Function LoadTags(ByVal ComboBox As ComboBox)
        ' Clears the box first so that repeated map loads do not pile up duplicate entries. Every
        ' item is a four-character tag type code, padded with a space where the code is shorter.
        ComboBox.Items.Clear()
        ComboBox.Items.Add(Chr(255) & Chr(255) & Chr(255) & Chr(255))
        ComboBox.Items.Add("bitm")
        ComboBox.Items.Add("snd!")
        ComboBox.Items.Add("lsnd")
        ComboBox.Items.Add("weap")
        ComboBox.Items.Add("vehi")
        ComboBox.Items.Add("mode")
        ComboBox.Items.Add("mod2")
        ComboBox.Items.Add("proj")
        ComboBox.Items.Add("lens")
        ComboBox.Items.Add("scnr")
        ComboBox.Items.Add("ssce")
        ComboBox.Items.Add("snde")
        ComboBox.Items.Add("obje")
        ComboBox.Items.Add("unit")
        ComboBox.Items.Add("bipd")
        ComboBox.Items.Add("item")
        ComboBox.Items.Add("eqip")
        ComboBox.Items.Add("garb")
        ComboBox.Items.Add("scen")
        ComboBox.Items.Add("devi")
        ComboBox.Items.Add("mach")
        ComboBox.Items.Add("ctrl")
        ComboBox.Items.Add("lifi")
        ComboBox.Items.Add("plac")
        ComboBox.Items.Add("shdr")
        ComboBox.Items.Add("ustr")
        ComboBox.Items.Add("sbsp")
        ComboBox.Items.Add("mply")
        ComboBox.Items.Add("itmc")
        ComboBox.Items.Add("hmt ")
        ComboBox.Items.Add("trak")
        ComboBox.Items.Add("actr")
        ComboBox.Items.Add("actv")
        ComboBox.Items.Add("antr")
        ComboBox.Items.Add("sky ")
        ComboBox.Items.Add("grhi")
        ComboBox.Items.Add("unhi")
        ComboBox.Items.Add("wphi")
        ComboBox.Items.Add("coll")
        ComboBox.Items.Add("cont")
        ComboBox.Items.Add("deca")
        ComboBox.Items.Add("effe")
        ComboBox.Items.Add("part")
        ComboBox.Items.Add("pctl")
        ComboBox.Items.Add("rain")
        ComboBox.Items.Add("matg")
        ComboBox.Items.Add("hud#")
        ComboBox.Items.Add("hudg")
        ComboBox.Items.Add("jpt!")
        ComboBox.Items.Add("ligh")
        ComboBox.Items.Add("glw!")
        ComboBox.Items.Add("mgs2")
        ComboBox.Items.Add("phys")
        ComboBox.Items.Add("pphy")
        ComboBox.Items.Add("fog ")
        ComboBox.Items.Add("wind")
        ComboBox.Items.Add("senv")
        ComboBox.Items.Add("dobc")
        ComboBox.Items.Add("font")
        ComboBox.Items.Add("udlg")
        ComboBox.Items.Add("soso")
        ComboBox.Items.Add("sotr")
        ComboBox.Items.Add("swat")
        ComboBox.Items.Add("sgla")
        ComboBox.Items.Add("smet")
        ComboBox.Items.Add("spla")
        ComboBox.Items.Add("schi")
        ComboBox.Items.Add("scex")
        ComboBox.Items.Add("tagc")
        ComboBox.Items.Add("foot")
        ComboBox.Items.Add("ant!")
        ComboBox.Items.Add("str#")
        ComboBox.Items.Add("colo")
        ComboBox.Items.Add("flag")
        ComboBox.Items.Add("metr")
        ComboBox.Items.Add("devc")
        ComboBox.Items.Add("DeLa")
        ComboBox.Items.Add("Soul")
    End Function

    ''' <summary>
    ''' DoTree chooses whether the tag tree is rebuilt. Injection code passes False so the tree
    ''' already shown is kept while every other field is refreshed.
    ''' </summary>
    Public Function LoadMap(ByVal DoTree As Boolean)
        ' Every label and list is reset before loading. A map that fails the checks below
        ' therefore leaves an empty form rather than data from the previous map.
        Me.Text = "Halo Hacker Tools v5"
        lstTagTypes.Items.Clear()
        lblMetaOffset.Text = "Meta Offset - "
        lblOffset.Text = "Offset - "
        lblValue.Text = "Value - "
        lblIdent.Text = "Identifier - "
        lblMetaSize.Text = "Meta Size - "
        txtFilename.Text = ""
        comT1.Items.Clear()
        comT2.Items.Clear()
        comT3.Items.Clear()
        lblIndexOffset.Text = "Index Offset - "
        lblNOTS.Text = "Number of Tags - "
        lblMagic.Text = "Magic - "
        lstDependencies.Items.Clear()
        lstDependInfo.Items.Clear()
        cmbDependToSwap.Items.Clear()
        cmbDependIdents.Items.Clear()

        'Load me
        HaloMap.Load()

        'Load file info and etc
        If Not (HaloMap.Compression = True) Then

            ' An empty Title is the only sign used here of a map that did not load. In that case
            ' the form stays cleared and no buttons are enabled.
            If Not (HaloMap.Title = "") Then

                Me.Text = HaloMap.Title

                lblNOTS.Text = "Number of Tags - " & CStr(HaloMap.NOTS)
                lblIndexOffset.Text = "Index Offset - 0x" & Hex(HaloMap.IndexOffset)

                '//Bitmap dude
                If HaloMap.MapVersion = "97" Then

                    'LoadBitmaps
                    HaloMap.BitmapCE.FilePath = GetPath()

                    ' GetPath returns the literal "WRONG MAP FILE" on a mismatch, and in that case
                    ' the bitmap data is not loaded.
                    If Not (HaloMap.BitmapCE.FilePath = "WRONG MAP FILE") Then HaloMap.BitmapCE.Load()

                End If

                ' Hex of a negative Integer would show its sign-extended form, so 2^32 is added to
                ' print the unsigned 32-bit value. For example, a Magic of -1 becomes 4294967295
                ' and shows as FFFFFFFF.
                If HaloMap.Magic < 0 Then
                    lblMagic.Text = "Magic - " & Hex(HaloMap.Magic + 4294967296)
                Else
                    lblMagic.Text = "Magic - " & Hex(HaloMap.Magic)
                End If

                ' Sorting is switched off while the tree is filled and switched back on
                ' afterwards, so the nodes are sorted once at the end rather than on each insert.
                trwTags.Sorted = False

                'Load new tree
                If (DoTree = True) Then LoadTreeview(HaloMap.Tree)

                trwTags.Sorted = True

                'Load these guys.
                LoadTags(comT1)
                ' The same list of tag codes feeds all three type boxes and the swap box.
                LoadTags(comT2)
                LoadTags(comT3)
                LoadTags(SwapTags)

                'Enable buttons
                btnSaveMeta.Enabled = True
                btnSaveChanges.Enabled = True
                btnInjectMeta.Enabled = True
                btnSwapDepend.Enabled = True

                ' The H2 BSP reader is chosen by the map version, and both readers are skipped
                ' when the map has no tags.
                If HaloMap.MapVersion = 8 Then
                    If Not (HaloMap.NOTS = 0) Then GetBSPInfoH2()
                Else
                    If Not (HaloMap.NOTS = 0) Then GetBSPInfo()
                End If

                ' The loaded path is stored in the recent-files list before the menu is rebuilt,
                ' so the menu already contains the map just opened. The rows are also echoed to
                ' the console.
                RC.SaveItem(HaloMap.MapFile)
                Dim recentFiles As DataTable = RC.GetRecentFilesList
                For Each dr As DataRow In recentFiles.Rows
                    Console.WriteLine(dr(0))
                Next
                UpdateRecentFilesOnMenu()
            End If
        Else
            ' A compressed map is never parsed here. Declining the prompt clears MapFile, and the
            ' map is decompressed to the chosen path only if the user confirms and picks a
            ' non-empty file name.
            If Not (MsgBox("Would you like to decompress the map?", MsgBoxStyle.YesNo, "Decompress") = MsgBoxResult.Yes) Then
                HaloMap.MapFile = ""
                Exit Function
            Else
                sfdSave.Filter = "Halo Map Files (*.map)|*.map"
                If (sfdSave.ShowDialog = Windows.Forms.DialogResult.Cancel) Then Exit Function
                If (sfdSave.FileName = "") Then Exit Function
            End If

            DecompressMap(sfdSave.FileName)
        End If

    End Function

    ''' <summary>
    ''' Copies Size bytes, starting at Offset in the current map, into a new file at Path, replacing
    ''' any file already there. A Size of zero produces an empty file. Reading past the end of the
    ''' map throws from ReadByte.
    ''' </summary>
    Public Function SaveMeta(ByVal Path As String, ByVal Offset As Integer, ByVal Size As Integer)
        'Save data from 'offset' with size 'size' to 'path', bound with HaloMap.map

        Dim bw As BinaryReader
        ' The output is written through the BaseStream of a BinaryReader. Closing the reader
        ' closes both streams.
        Dim fs1 As FileStream = New FileStream(Path, FileMode.Create)
        bw = New BinaryReader(fs1)

        Dim fs As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As BinaryReader = New BinaryReader(fs)

        'Seek to the offset
        br.BaseStream.Seek(Offset, SeekOrigin.Begin)

        'Write the metadata out
        Dim x As Integer
        For x = 1 To Size
            bw.BaseStream.WriteByte(br.ReadByte)
        Next

        br.Close()
        br = Nothing
        fs = Nothing


        bw.Close()
        bw = Nothing
        fs1 = Nothing
    End Function

    ''' <summary>
    ''' Adds ValueBIT to every raw-data pointer in each bitm and snd! tag, so those pointers follow
    ''' data that moved further into the file. Each tag's meta holds a count and a memory pointer,
    ''' and subtracting Magic turns the pointer into a file offset.
    ''' </summary>
    Private Sub FixRawPointers(ByVal ValueBIT As Integer)
        Dim fs As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim br As BinaryReader = New BinaryReader(fs)
        Dim bw As BinaryWriter = New BinaryWriter(fs)

        Dim x, NUM, RAWNUM, RAWSTART, RAWPOINTER, ACTUALVALUE As Integer

        For x = 1 To HaloMap.NOTS
            If HaloMap.Tags(x).TagType1 = "bitm" Then
                NUM = Val(HaloMap.Tags(x).MetaOffset)
                ' For bitm, the count sits at meta +96 and is followed by the table pointer. Each
                ' entry is 48 bytes, and the pointer field sits at +24. Entry 2, for example, is
                ' patched at RAWSTART+72.
                br.BaseStream.Seek(NUM + 96, SeekOrigin.Begin)
                RAWNUM = Val(br.ReadInt32)
                RAWSTART = Val(br.ReadInt32) - Val(HaloMap.Magic)
                For ACTUALVALUE = 1 To RAWNUM
                    br.BaseStream.Seek(RAWSTART + (ACTUALVALUE * 48 - 48) + 24, SeekOrigin.Begin)
                    RAWPOINTER = Val(br.ReadInt32)
                    bw.BaseStream.Seek(RAWSTART + (ACTUALVALUE * 48 - 48) + 24, SeekOrigin.Begin)
                    bw.Write(RAWPOINTER + ValueBIT)
                Next
            ElseIf HaloMap.Tags(x).TagType1 = "snd!" Then
                NUM = Val(HaloMap.Tags(x).MetaOffset)
                ' For snd!, the count sits at meta +224, each entry is 124 bytes, and the pointer
                ' field sits at +72.
                br.BaseStream.Seek(NUM + 224, SeekOrigin.Begin)
                RAWNUM = Val(br.ReadInt32)
                RAWSTART = Val(br.ReadInt32) - Val(HaloMap.Magic)
                For ACTUALVALUE = 1 To RAWNUM
                    br.BaseStream.Seek(RAWSTART + (ACTUALVALUE * 124 - 124) + 72, SeekOrigin.Begin)
                    RAWPOINTER = Val(br.ReadInt32)
                    bw.BaseStream.Seek(RAWSTART + (ACTUALVALUE * 124 - 124) + 72, SeekOrigin.Begin)
                    bw.Write(RAWPOINTER + ValueBIT)
                Next
            End If
        Next

        bw.Close()
        br.Close()
        fs.Close()
        bw = Nothing
        br = Nothing
        fs = Nothing
    End Sub

    ''' <summary>
    ''' Overwrites the map, starting at Offset, with the whole content of Filename, one byte at a
    ''' time. Nothing is inserted, so any bytes after Offset are replaced.
    ''' </summary>
    Public Function InjectMeta2(ByVal Filename, ByVal Offset) As String
        'Inject metadata on filename=path, with offset
        Dim fsMeta As FileStream = New FileStream(Filename, FileMode.Open)
        Dim brMeta As BinaryReader = New BinaryReader(fsMeta)

        'Filestream for datamap bin
        Dim fsMap As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim bwData As BinaryReader = New BinaryReader(fsMap)

        'Write to e
        bwData.BaseStream.Seek(Offset, SeekOrigin.Begin)
        Dim x As Integer
        For x = 1 To brMeta.BaseStream.Length
            bwData.BaseStream.WriteByte(brMeta.ReadByte)
        Next

        brMeta.Close()
        fsMeta.Close()

        brMeta = Nothing
        fsMeta = Nothing

        bwData.Close()
        fsMap.Close()

        bwData = Nothing
        fsMap = Nothing

    End Function

    ''' <summary>
    ''' Injects a BSP meta file chosen by the user over the selected BSP. The file's companion
    ''' ".data" file supplies the new magic value and the reflexive fixes.
    ''' </summary>
    Private Sub InjectBSP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InjectBSP.Click

        ofdOpen.FileName = ""

        ofdOpen.Filter = "Metadata File (*.meta)|*.meta"
        If (ofdOpen.ShowDialog() = Windows.Forms.DialogResult.Cancel) Then
            Exit Sub
        Else
            If (ofdOpen.FileName = "") Then Exit Sub
        End If

        'If theres a need to expand the map, we expand it on the first injecting.

        If FileLen(ofdOpen.FileName) > SelectedBSP.Size Then

            'We got to adjust the metadata filesize (all sizes) and magic too :S
            WriteValue(Val(SelectedBSP.SizeOffset), Val(FileLen(ofdOpen.FileName)), HaloMap.MapFile)
            ' The growth is the new file length minus the old BSP size. For example, a 1000-byte
            ' BSP replaced by a 1500-byte file gives 500, which is added to the raw pointers and
            ' to the two header values below.
            WriteValue(Val(SelectedBSP.MagicOffset), GetMagic(ofdOpen.FileName & ".data"), HaloMap.MapFile)

            'Then we must...
            'change all rawpointers for bitms and sounds
            FixRawPointers(FileLen(ofdOpen.FileName) - SelectedBSP.Size)

            'Save the data 'after' the bsp to temporary file
            SaveMeta(Application.StartupPath & "\injecttemp.meta", SelectedBSP.Offset + SelectedBSP.Size, HaloMap.MapLength - SelectedBSP.Offset - SelectedBSP.Size)

            'Inject bsp
            InjectMeta2(ofdOpen.FileName, SelectedBSP.Offset)

            'Fix reflexives after the bsp
            FixReflexives(ofdOpen.FileName & ".data")

            'Now inject back the file to a new offset
            InjectMeta2(Application.StartupPath & "\injecttemp.meta", (SelectedBSP.Offset + FileLen(ofdOpen.FileName)))

            'Fix uncomplen and filedata length
            WriteValue(&H8, HaloMap.UncompLength + (FileLen(ofdOpen.FileName) - SelectedBSP.Size), HaloMap.MapFile)
            ' The header values at 0x8 and 0x10 grow by the same amount as the BSP.
            WriteValue(&H10, HaloMap.IndexHeader + (FileLen(ofdOpen.FileName) - SelectedBSP.Size), HaloMap.MapFile)

            'Delete data (not longer needed)
            Kill(Application.StartupPath & "\injecttemp.meta")

        ElseIf FileLen(ofdOpen.FileName) <= SelectedBSP.Size Then


            '=========================================================================================================
            '======   Code for previous injection method   ===========================================================
            '=========================================================================================================

            ' *Inject metadata at bspoffset
            InjectMeta2(ofdOpen.FileName, SelectedBSP.Offset)

            ' *Write the original date in the metadata file
            FixReflexives(ofdOpen.FileName & ".data")

            ' *Fix the bspsize!
            WriteValue(Val(SelectedBSP.SizeOffset), Val(FileLen(ofdOpen.FileName)), HaloMap.MapFile)

        End If

        ' Reloads the map without rebuilding the tree, so HaloMap reads the new sizes and offsets
        ' from the file.
        LoadMap(False)

        MsgBox("Injecting Meta Done.")
    End Sub

    ''' <summary>
    ''' Reads "key|value" lines and returns Val of the value on a BSPMagic line. If several lines
    ''' match, the last one wins. If none match, the result is 0.
    ''' </summary>
    Public Function GetMagic(ByVal Filename) As Long
        Dim LINES() As String = Split(ReadFile(Filename), vbCrLf)
        Dim TMP() As String

        'Parse lines, and set info
        Dim x As Integer
        ' The loop ends before the last element, which after a trailing CrLf is the empty text
        ' after the final line break.
        For x = LBound(LINES) To UBound(LINES) - 1
            TMP = Split(LINES(x), "|")
            If (TMP(0) = "BSPMagic") Then GetMagic = Val(TMP(1))
        Next
    End Function

    ''' <summary>
    ''' Truncates or extends the map file to an exact number of mebibytes. For example, 20 gives
    ''' 20971520 bytes.
    ''' </summary>
    Public Function AdjustSize(ByVal SizeInMegs)
        Dim fsMap As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        fsMap.SetLength(Val(SizeInMegs) * 1024 * 1024)
        fsMap.Close()
        fsMap = Nothing
    End Function

    Public Function RoundUp(ByVal X As Double)
        ' Raises a value to the next integer only when it is above its truncated part. For
        ' example, 2.3 becomes 3 and 4 stays 4. A negative value such as -2.3 is not above
        ' Fix(-2.3) = -2, so it is returned unchanged.
        If (X > Fix(X)) Then X = Fix(X) + 1
        RoundUp = X
    End Function

    ''' <summary>
    ''' Appends a new tag to the map. It shifts every pointer that lies past the index table,
    ''' inserts a 32-byte index entry plus the type string, moves the data that follows, injects the
    ''' meta and then reloads the map. YesorNo is passed on to LoadMap as the tree-rebuild flag.
    ''' </summary>
    Public Function AddTag(ByVal Filename As String, ByVal YesorNo As Boolean)
        'Adds a tag to my HaloMap class (Same as Add Tag in HWE)
        Dim Info As String = GetInfo(Filename & ".data")
        ' The ".data" info holds at least four "|"-separated fields: three type codes and the tag
        ' name.
        Dim TagType1 As String = Split(Info, "|")(0)
        Dim TagType2 As String = Split(Info, "|")(1)
        Dim TagType3 As String = Split(Info, "|")(2)
        Dim TagName As String = Split(Info, "|")(3)

        'ByteCount is the amount of bytes of space needed to store the reflexives
        Dim ByteCount As Integer = (Len(TagType1) + 33)

        'All the following code is to move up the indexheader AND fix the pointers
        'Idk what these pointers are, but I changed offset pointers, not the actual
        'value :D
        AddTo(8, ByteCount + FileLen(Filename), HaloMap.MapFile)
        ' The values at 8 and 20 grow by both the inserted index bytes and the whole meta file,
        ' since both are added to the map.
        AddTo(20, ByteCount + FileLen(Filename), HaloMap.MapFile)

        'Change some values on map depending on the tags
        'Indices
        Dim x As Integer
        For x = 1 To HaloMap.NOTS
            ' Each index entry is 32 bytes. The pointers at +16 and +20 move by ByteCount because
            ' everything after the index table shifts by that amount.
            AddTo(HaloMap.IndexOffset + ((x - 1) * 32) + 16, ByteCount, HaloMap.MapFile)
            AddTo(HaloMap.IndexOffset + ((x - 1) * 32) + 20, ByteCount, HaloMap.MapFile)
            If HaloMap.Tags(x).TagType1 = "mode" Then FixModReflexives(x, ByteCount)
        Next

        For x = 1 To HaloMap.VerticesStart.Count
            ' The vertex and index tables use 12-byte entries with the pointer at +4.
            AddTo(HaloMap.VerticesStart.Offset + ((x - 1) * 12) + 4, ByteCount, HaloMap.MapFile)
        Next

        For x = 1 To HaloMap.IndicesStart.Count
            AddTo(HaloMap.IndicesStart.Offset + ((x - 1) * 12) + 4, ByteCount, HaloMap.MapFile)
        Next

        'Reflexives
        DoReflexives(ByteCount)

        'Now index header
        AddTo(HaloMap.IndexHeader + 12, 1, HaloMap.MapFile)
        AddTo(HaloMap.IndexHeader + 20, ByteCount, HaloMap.MapFile)
        AddTo(HaloMap.IndexHeader + 28, ByteCount, HaloMap.MapFile)

        'Now alot of weird stuff . GetData
        Dim brData As BinaryReader
        Dim fsData As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        brData = New BinaryReader(fsData)


        ' The read starts one byte before the end of the index table and runs to UncompLength. The
        ' write below starts at the same point plus ByteCount. For example, with a table end of
        ' 1000, UncompLength 5000 and ByteCount 37, 4001 bytes are read from 999 and written at
        ' 1036, so each byte moves up by exactly 37.
        brData.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) - 1, SeekOrigin.Begin)
        Dim DataArray() As Byte = brData.ReadBytes(HaloMap.UncompLength - (HaloMap.IndexOffset + (HaloMap.NOTS * 32)) + 1)

        brData.Close()
        brData = Nothing
        fsData.Close()

        'So the first few empty bytes wont be part of the dataArray
        'so no manual editing is needed. Now you want to WriteInfo out for the newtag cell

        WriteString(HaloMap.IndexOffset + (HaloMap.NOTS * 32), StrReverse(TagType2), HaloMap.MapFile)
        WriteString(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 4, StrReverse(TagType3), HaloMap.MapFile)
        WriteString(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 8, StrReverse(TagName), HaloMap.MapFile)

        ' The identifier is the last tag's identifier plus 65537, which is 0x10001, so both 16-bit
        ' halves go up by one.
        WriteValue(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 12, HaloMap.Tags(HaloMap.NOTS).Identifier + 65537, HaloMap.MapFile)
        ' The first pointer addresses the TagType1 string written right after the entry. The
        ' second addresses the meta at UncompLength + ByteCount, the place where InjectMeta2
        ' writes it below. Magic is added to both to turn the file offsets into memory values.
        WriteValue(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 16, HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 32 + HaloMap.Magic, HaloMap.MapFile)
        WriteValue(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 20, HaloMap.UncompLength + ByteCount + HaloMap.Magic, HaloMap.MapFile)
        WriteValue(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 24, 0, HaloMap.MapFile)
        WriteValue(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 28, 0, HaloMap.MapFile)
        WriteString(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + 32, TagType1, HaloMap.MapFile)

        '/// Work on the dataarray now. Then write it back ///

        Dim bwData As BinaryWriter
        fsData = New FileStream(HaloMap.MapFile, FileMode.Open)
        bwData = New BinaryWriter(fsData)

        bwData.BaseStream.Seek(HaloMap.IndexOffset + (HaloMap.NOTS * 32) + ByteCount - 1, SeekOrigin.Begin)
        bwData.Write(DataArray)
        bwData.Close()
        fsData.Close()


        ' The meta goes at the old data end, shifted by ByteCount, which is the offset stored in
        ' the new entry.
        InjectMeta2(Filename, HaloMap.UncompLength + ByteCount)
        ' The reload must come before RecursiveFix, so that HaloMap already contains the new tag
        ' and the new offsets from the file.
        LoadMap(YesorNo)


        'Now fix the reflexives of the new tag
        RecursiveFix(Filename & ".data")

    End Function

    ''' <summary>
    ''' Runs the same pointer shifts as AddTag with a fixed amount of 10. It does not change the tag
    ''' count and moves no bytes, so only the stored pointer values change.
    ''' </summary>
    Public Function MoveModels()
        Dim x As Integer
        Const ByteCount As Integer = 10

        'Change some values on map depending on the tags
        'Indices
        For x = 1 To HaloMap.NOTS
            AddTo(HaloMap.IndexOffset + ((x - 1) * 32) + 16, ByteCount, HaloMap.MapFile)
            AddTo(HaloMap.IndexOffset + ((x - 1) * 32) + 20, ByteCount, HaloMap.MapFile)
            If HaloMap.Tags(x).TagType1 = "mode" Then FixModReflexives(x, ByteCount)
        Next

        For x = 1 To HaloMap.VerticesStart.Count
            AddTo(HaloMap.VerticesStart.Offset + ((x - 1) * 12) + 4, ByteCount, HaloMap.MapFile)
        Next

        For x = 1 To HaloMap.IndicesStart.Count
            AddTo(HaloMap.IndicesStart.Offset + ((x - 1) * 12) + 4, ByteCount, HaloMap.MapFile)
        Next

        'Reflexives
        DoReflexives(ByteCount)

        'Now index header
        AddTo(HaloMap.IndexHeader + 20, ByteCount, HaloMap.MapFile)
        AddTo(HaloMap.IndexHeader + 28, ByteCount, HaloMap.MapFile)

        MsgBox("Done")
    End Function

    ''' <summary>
    ''' Adds Value to three fields in every sub-element of the fourth reflexive, index 3, in a mode
    ''' tag.
    ''' </summary>
    Public Function FixModReflexives(ByVal TagNumber As Integer, ByVal Value As Integer)
        'For the models info, Reflexives(4) <- pay attention
        Dim ReflexivesStart(4) As Reflexive

        Dim fsMeta As FileStream = New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim brData As BinaryReader = New BinaryReader(fsMeta)
        Dim bwData As BinaryWriter = New BinaryWriter(fsMeta)

        'Fill it up
        brData.BaseStream.Seek(HaloMap.Tags(TagNumber).MetaOffset + 172, SeekOrigin.Begin)
        ' Five reflexives begin at meta +172. Each is 12 bytes long: count, pointer, and four
        ' bytes that are skipped.
        For x As Integer = 0 To 4
            ReflexivesStart(x).Count = brData.ReadInt32
            ReflexivesStart(x).Offset = brData.ReadInt32
            brData.BaseStream.Position = brData.BaseStream.Position + 4
        Next

        '/// Check for subreflexives/// (Verticies value is weird)
        Dim x1 As Integer

        Dim x3, Y3, Z3 As Integer


        Dim Subs() As SubStruct

        ' With a count of zero this creates an empty array, and both loops are skipped.
        ReDim Subs(0 To ReflexivesStart(3).Count - 1)

        For x3 = 0 To ReflexivesStart(3).Count - 1

            ' Each element of reflexive 3 is 48 bytes and holds a sub-reflexive at +36. Magic is
            ' subtracted to turn its pointer into a file offset.
            brData.BaseStream.Seek(ReflexivesStart(3).Offset + (x3 * 48) + 36 - HaloMap.Magic, SeekOrigin.Begin)
            Subs(x3).First.Count = brData.ReadInt32
            Subs(x3).First.Offset = brData.ReadInt32

            ReDim Subs(x3).SubObject(0 To Subs(x3).First.Count - 1)

        Next

        For Y3 = 0 To ReflexivesStart(3).Count - 1
            For Z3 = 0 To Subs(Y3).First.Count - 1
                ' Each sub-element is 104 bytes. The fields patched are at +76, +80 and +100. For
                ' Z3 = 1, for example, they sit at the base plus 180, 184 and 204.
                Dim LABEL As Long = Subs(Y3).First.Offset + 76 - HaloMap.Magic + (Z3 * 104)

                brData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                x1 = brData.ReadInt32

                'ismtax_count
                bwData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                bwData.Write(Value + x1)

                LABEL = LABEL + 4
                brData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                x1 = brData.ReadInt32

                'ismtax_start
                bwData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                bwData.Write(Value + x1)

                ' The step of 20 after the previous 4 reaches +100 of the sub-element.
                LABEL = LABEL + 20
                brData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                x1 = brData.ReadInt32

                'ismtax_start
                bwData.BaseStream.Seek(LABEL, SeekOrigin.Begin)
                bwData.Write(Value + x1)
            Next
        Next


        bwData.Close()
        bwData = Nothing

        brData.Close()
        brData = Nothing

        fsMeta.Close()
        fsMeta = Nothing

    End Function

End Class
