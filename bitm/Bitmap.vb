' Reads a bitmap tag's table of raw data blocks from a map file, exports each block to its own
' numbered .raw file, and writes such files back into the map. The ReadHeader variants fill the
' shared SubBitmap table with one offset and size per block, and every extract or inject method
' walks that table, so a ReadHeader call must come first. InjectData rewrites the map in place: it
' repoints the table entries, saves everything from Map.IndexHeader to the end, writes the blocks
' padded to 2048 bytes, and then writes the saved data back after them. RebuildFix and
' RebuildInject split the same work into two passes over a caller's writer and a caller-owned
' RawLocation counter.
Imports Functions.Functions
Public Class Bitmap
    ''' <summary>
    ''' Copy of the caller's map record; AddBytes and FixReflexive move its IndexHeader and
    ''' UncompLength as data is inserted.
    ''' </summary>
    Dim Map As HaloMapStruct
    Dim TagNumber As Integer
    ''' <summary>
    ''' File position of this tag's meta, taken from Map.Tags; the table count and pointer sit 96
    ''' bytes past it.
    ''' </summary>
    Dim MetaOffset As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Bitmap"
    ''' <summary>
    ''' Loads the table as soon as the form is built, by opening the map file itself.
    ''' </summary>
    Public Sub New(ByVal Halomap As HaloMapStruct, ByVal Tag As Integer)
        Map = Halomap
        Me.Visible = True
        TagNumber = Tag
        ReadHeader()
    End Sub
    Public Sub SelectBitmap(ByRef Halomap As HaloMapStruct, ByVal Tag As Integer)
        Map = Halomap
        Me.Visible = True
        TagNumber = Tag
        ReadHeader()
    End Sub
    ''' <summary>
    ''' Same as SelectBitmap but reads through the caller's reader, which is left open for the
    ''' caller.
    ''' </summary>
    Public Sub SelectBitmap2(ByRef Halomap As HaloMapStruct, ByVal Tag As Integer, ByVal BR As System.IO.BinaryReader)
        Map = Halomap
        Me.Visible = True
        TagNumber = Tag
        ReadHeader2(BR)
    End Sub
    Public Sub Unload()
    End Sub

#End Region
#Region "Read/ExtractData/InjectData/RebuildFix/RebuildInject "
    Public Function ReadHeader()
        ' Offset 8 of the map file holds the length value that AddBytes later rewrites.
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Dim FS As System.IO.FileStream = New System.IO.FileStream(Map.MapFile, System.IO.FileMode.Open)
        Dim BR As System.IO.BinaryReader = New System.IO.BinaryReader(FS)
        BR.BaseStream.Seek(8, System.IO.SeekOrigin.Begin)
        Map.UncompLength = BR.ReadInt32
        BR.BaseStream.Seek(MetaOffset + 96, System.IO.SeekOrigin.Begin)
        SubBitmap.First.Count = BR.ReadInt32
        ' The stored pointer minus Map.Magic is then used directly as a file position for the
        ' table.
        SubBitmap.First.Offset = BR.ReadInt32 - Map.Magic
        If Not CountFits(BR, SubBitmap.First.Offset) Then
            BR.Close()
            FS.Close()
            Throw New System.IO.InvalidDataException("Bitmap count out of range.")
        End If
        ' With a count of 0 this makes an empty array and the loop below does nothing.
        ReDim SubBitmap.SubObject(0 To SubBitmap.First.Count - 1)
        For i = 0 To SubBitmap.First.Count - 1
            ' Each table entry is 48 bytes; the raw offset is at byte 24 and the size at byte 28.
            ' For example, entry 2 with the table at 1000 is read from 1000 + 96 + 24 = 1120.
            BR.BaseStream.Seek(SubBitmap.First.Offset + (48 * i) + 24, System.IO.SeekOrigin.Begin)
            SubBitmap.SubObject(i).RawOffset = BR.ReadInt32
            SubBitmap.SubObject(i).Size = BR.ReadInt32
        Next
        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing
    End Function
    Public Function ReadHeader2(ByVal BR As System.IO.BinaryReader)
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        BR.BaseStream.Seek(8, System.IO.SeekOrigin.Begin)
        Map.UncompLength = BR.ReadInt32
        BR.BaseStream.Seek(MetaOffset + 96, System.IO.SeekOrigin.Begin)
        SubBitmap.First.Count = BR.ReadInt32
        SubBitmap.First.Offset = BR.ReadInt32 - Map.Magic
        If Not CountFits(BR, SubBitmap.First.Offset) Then
            Throw New System.IO.InvalidDataException("Bitmap count out of range.")
        End If
        ReDim SubBitmap.SubObject(0 To SubBitmap.First.Count - 1)
        For i = 0 To SubBitmap.First.Count - 1
            BR.BaseStream.Seek(SubBitmap.First.Offset + (48 * i) + 24, System.IO.SeekOrigin.Begin)
            SubBitmap.SubObject(i).RawOffset = BR.ReadInt32
            SubBitmap.SubObject(i).Size = BR.ReadInt32
        Next

    End Function
    ''' <summary>
    ''' Here the stored pointer is taken as relative to the meta start rather than magic-adjusted,
    ''' so MetaOffset is added to every seek. The parameter hides the field of the same name.
    ''' </summary>
    Public Function ReadHeader3(ByVal BR As System.IO.BinaryReader, ByVal MetaOffset As Integer)
        BR.BaseStream.Seek(MetaOffset + 96, System.IO.SeekOrigin.Begin)
        SubBitmap.First.Count = BR.ReadInt32
        SubBitmap.First.Offset = BR.ReadInt32
        If Not CountFits(BR, CLng(SubBitmap.First.Offset) + MetaOffset) Then
            Throw New System.IO.InvalidDataException("Bitmap count out of range.")
        End If
        ReDim SubBitmap.SubObject(0 To SubBitmap.First.Count - 1)
        For i = 0 To SubBitmap.First.Count - 1
            BR.BaseStream.Seek(SubBitmap.First.Offset + (48 * i) + 24 + MetaOffset, System.IO.SeekOrigin.Begin)
            SubBitmap.SubObject(i).RawOffset = BR.ReadInt32
            SubBitmap.SubObject(i).Size = BR.ReadInt32
        Next
    End Function
    Public Function ExtractData(ByVal Path)
        Dim FS As System.IO.FileStream = New System.IO.FileStream(Map.MapFile, System.IO.FileMode.Open)
        Dim BR As System.IO.BinaryReader = New System.IO.BinaryReader(FS)
        For j = 0 To SubBitmap.First.Count - 1
            ' Names the files bitm[0].raw, bitm[1].raw and so on; collapsing a doubled backslash
            ' lets Path end with or without one, e.g. "out\" gives "out\bitm[0].raw".
            Dim NewFile As New System.IO.FileStream(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\"), IO.FileMode.Create)
            Dim BW As System.IO.BinaryWriter = New System.IO.BinaryWriter(NewFile)
            BR.BaseStream.Seek(SubBitmap.SubObject(j).RawOffset, System.IO.SeekOrigin.Begin)
            ' Copies Size bytes one at a time starting at RawOffset.
            For q = 1 To SubBitmap.SubObject(j).Size
                BW.Write(BR.ReadByte)
            Next
            BW.Close()
            BW = Nothing
            NewFile.Close()
            NewFile = Nothing
        Next
        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing
    End Function
    Public Function ExtractData2(ByVal Path As String, ByVal BR As System.IO.BinaryReader)
        For j = 0 To SubBitmap.First.Count - 1
            Dim NewFile As New System.IO.FileStream(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\"), IO.FileMode.Create)
            Dim BW As System.IO.BinaryWriter = New System.IO.BinaryWriter(NewFile)
            BR.BaseStream.Seek(SubBitmap.SubObject(j).RawOffset, System.IO.SeekOrigin.Begin)
            For q = 1 To SubBitmap.SubObject(j).Size
                BW.Write(BR.ReadByte)
            Next
            BW.Close()
            BW = Nothing
            NewFile.Close()
            NewFile = Nothing
        Next
    End Function
    Public Function InjectData(ByVal Path)
        If FilesExist(Path) = True Then
            Dim FS As System.IO.FileStream = New System.IO.FileStream(Map.MapFile, System.IO.FileMode.Open)
            Dim BW As System.IO.BinaryWriter = New System.IO.BinaryWriter(FS)
            Dim BR As System.IO.BinaryReader = New System.IO.BinaryReader(FS)
            ' FixReflexive advances IndexHeader while assigning new positions, so the start is
            ' saved and restored before the data is actually written at the same positions.
            Dim StartIndexHeader As Long = Map.IndexHeader
            For j = 0 To SubBitmap.First.Count - 1
                FixReflexive(j, FileLen(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\")), BW)
            Next
            Map.IndexHeader = StartIndexHeader
            BR.BaseStream.Seek(Map.IndexHeader, System.IO.SeekOrigin.Begin)
            ' Holds everything from the old IndexHeader to the end in memory so the inserted
            ' blocks can be placed in front of it.
            Dim RawData() As Byte = BR.ReadBytes(Map.UncompLength - Map.IndexHeader)
            For j = 0 To SubBitmap.First.Count - 1
                Inject(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\"), Map.IndexHeader, BW)
                AddBytes(FileLen(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\")), BW)
            Next
            ' After the loop, IndexHeader sits just past the last padded block, which is where the
            ' saved data goes.
            BW.BaseStream.Seek(Map.IndexHeader, System.IO.SeekOrigin.Begin)
            BW.Write(RawData)
            BR.Close()
            BR = Nothing
            FS.Close()
            FS = Nothing
        Else
            MsgBox("Some raw files are missing.")
        End If
    End Function
    ''' <summary>
    ''' First pass of a rebuild: writes the new block positions into the table and advances
    ''' RawLocation by each padded size. RebuildInject advances by the same amounts, so the caller
    ''' must start both passes from the same RawLocation for table and data to match.
    ''' </summary>
    Public Function RebuildFix(ByVal Path As String, ByVal BW As System.IO.BinaryWriter, ByRef RawLocation As Long)
        If FilesExist(Path) = True Then
            For j = 0 To SubBitmap.First.Count - 1
                FixReflexive2(j, FileLen(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\")), BW, RawLocation)
            Next
        Else
            MsgBox("Some raw files are missing.")
        End If
    End Function
    ''' <summary>
    ''' Second pass of a rebuild: writes each file at RawLocation, pads it, and advances
    ''' RawLocation.
    ''' </summary>
    Public Function RebuildInject(ByVal Path As String, ByVal BW As System.IO.BinaryWriter, ByRef RawLocation As Long)
        If FilesExist(Path) = True Then
            For j = 0 To SubBitmap.First.Count - 1
                Inject(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\"), RawLocation, BW)
                AddBytes2(FileLen(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\")), BW, RawLocation)
            Next
        Else
            MsgBox("Some raw files are missing.")
        End If

    End Function

#End Region
#Region "RoundUp/AddBytes/FixReflexive/WriteValue"
    ''' <summary>
    ''' Rounds a positive value up to the next whole number: 2.3 gives 3, while 3 stays 3.
    ''' </summary>
    Public Function RoundUp(ByVal X As Double)
        If X > Fix(X) Then
            X = Fix(X) + 1
        End If
        Return X
    End Function
    ''' <summary>
    ''' Moves IndexHeader and UncompLength past a block just written and fills up to the next 2048
    ''' boundary with zeros. For Len = 5000, RoundUp(2.44) = 3 and 3 * 2048 = 6144, so 1144 zero
    ''' bytes are written and both values grow by 6144 in total.
    ''' </summary>
    Public Function AddBytes(ByVal Len As Integer, ByVal BW As System.IO.BinaryWriter)
        Map.IndexHeader += Len
        Map.UncompLength += Len
        BW.BaseStream.Seek(Map.IndexHeader, System.IO.SeekOrigin.Begin)
        For q = 1 To ((RoundUp(Len / 2048) * 2048) - Len)
            BW.Write(CType(0, Byte))
        Next
        Map.IndexHeader += ((RoundUp(Len / 2048) * 2048) - Len)
        Map.UncompLength += ((RoundUp(Len / 2048) * 2048) - Len)
        ' Stores the new IndexHeader at file offset 16 and the new length at offset 8, the place
        ' ReadHeader reads it from.
        WriteValue(16, Map.IndexHeader, BW)
        WriteValue(8, Map.UncompLength, BW)
    End Function
    ''' <summary>
    ''' Like AddBytes, but advances the caller's RawLocation instead of Map.IndexHeader and writes
    ''' only the length at offset 8.
    ''' </summary>
    Public Function AddBytes2(ByVal Len As Integer, ByVal BW As System.IO.BinaryWriter, ByRef Rawlocation As Long)
        Rawlocation += Len
        Map.UncompLength += Len
        BW.BaseStream.Seek(Rawlocation, System.IO.SeekOrigin.Begin)
        For q = 1 To ((RoundUp(Len / 2048) * 2048) - Len)
            BW.Write(CType(0, Byte))
        Next
        Rawlocation += ((RoundUp(Len / 2048) * 2048) - Len)
        Map.UncompLength += ((RoundUp(Len / 2048) * 2048) - Len)
        WriteValue(8, Map.UncompLength, BW)
    End Function
    Public Function FixReflexive2(ByVal Number As Integer, ByVal Length As Integer, ByVal BW As System.IO.BinaryWriter, ByRef Rawlocation As Long)
        ' Overwrites the RawOffset field (byte 24 of entry Number) with the position the block
        ' will be written to.
        WriteValue(SubBitmap.First.Offset + (48 * Number) + 24, Rawlocation, BW)
        Rawlocation += RoundUp(Length / 2048) * 2048
    End Function
    Public Function FixReflexive(ByVal Number As Integer, ByVal Length As Integer, ByVal BW As System.IO.BinaryWriter)
        WriteValue(SubBitmap.First.Offset + (48 * Number) + 24, Map.IndexHeader, BW)
        Map.IndexHeader += RoundUp(Length / 2048) * 2048
    End Function
    Public Function WriteValue(ByVal Offset As Integer, ByVal Value As Integer, ByVal BW As System.IO.BinaryWriter)
        BW.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        BW.Write(Value)
    End Function
#End Region
#Region "Utility Functions"
    ''' <summary>
    ''' Checks that the whole table, through the Size field of the last entry (ends 32 bytes into
    ''' it), lies inside the stream. For example, 3 entries at 1000 need 1000 + 96 + 32 = 1128 bytes
    ''' or more. A negative count or offset fails, and a zero count passes without looking at the
    ''' offset.
    ''' </summary>
    Private Function CountFits(ByVal BR As System.IO.BinaryReader, ByVal TableOffset As Long) As Boolean
        Dim Count As Integer = SubBitmap.First.Count
        If Count < 0 Then Return False
        If Count = 0 Then Return True
        If TableOffset < 0 Then Return False
        Return TableOffset + (48L * (Count - 1)) + 32L <= BR.BaseStream.Length
    End Function
    ''' <summary>
    ''' True only if every bitm[j].raw file for the current count exists; with a count of 0 it
    ''' returns True.
    ''' </summary>
    Public Function FilesExist(ByVal Path) As Boolean
        FilesExist = False
        For j = 0 To SubBitmap.First.Count - 1
            If Not System.IO.File.Exists(Replace((Path & "\bitm[" & j & "].raw"), "\\", "\")) Then
                Exit Function
            End If
        Next
        FilesExist = True
    End Function
    ''' <summary>
    ''' Copies the whole file byte by byte into the writer, starting at Offset.
    ''' </summary>
    Public Function Inject(ByVal Filename As String, ByVal Offset As Integer, ByVal BW As IO.BinaryWriter) As String
        Dim FS As New IO.FileStream(Filename, IO.FileMode.Open)
        Dim BR As New IO.BinaryReader(FS)  'Binary Reader
        BW.BaseStream.Seek(Offset, IO.SeekOrigin.Begin)
        For i = 1 To BR.BaseStream.Length
            BW.Write(BR.ReadByte)
        Next
        BR.Close()
        FS.Close()
        BR = Nothing
        FS = Nothing
    End Function
#End Region
#Region "Structures"
    Public Structure SubStruct
        Dim First As Reflexive
        Dim SubObject() As Packet
    End Structure
    Public Structure Reflexive
        Dim Count As Integer
        Dim Offset As Integer
    End Structure
    Public Structure Packet
        Dim RawOffset As Integer
        Dim Size As Integer
    End Structure
#End Region
    ''' <summary>
    ''' The block table shared by all methods: set by the ReadHeader variants and read by the
    ''' extract, inject and fix methods.
    ''' </summary>
    Dim SubBitmap As SubStruct
End Class
