' Reads a model's section headers from a map file, locates each sub-object's vertex and index
' data, and writes them out as raw files, or writes a shrunk copy of the model's meta.
' SelectModel, SelectModel2 or the two-argument constructor must run first: they set Map and
' MetaOffset and fill Mode, which every extract call then walks by submodel and sub-object. The
' plain variants open Map.MapFile themselves, while the variants ending in 2 use the caller's
' BinaryReader and leave it open. ExtractVerts2 turns each 68-byte vertex into a 32-byte packed
' one through ConvertDecom, Compress and IntToString. ConvertMeta builds its own Encloser2 copy
' and never touches Mode.
Imports System.IO
Imports Functions.Functions
Partial Public Class Mod2
    Inherits System.Windows.Forms.UserControl
    Dim Map As HaloMapStruct
    ''' <summary>
    ''' Filled by ReadHeader or ReadHeader2 and read by every extract method; it stays empty until
    ''' one of them runs.
    ''' </summary>
    Dim Mode As Encloser
    ''' <summary>
    ''' File position of the selected tag's meta; the five header entries start at MetaOffset +
    ''' 0xAC.
    ''' </summary>
    Dim MetaOffset As Integer

    ''' <summary>
    ''' Designer constructor: leaves Map, MetaOffset and Mode unset, so SelectModel or SelectModel2
    ''' must be called before any extract or ConvertMeta call.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' A count and offset pair read from the meta; offsets taken straight from the map need
    ''' Map.Magic subtracted before seeking, but Packet offsets are already file positions.
    ''' </summary>
    Public Structure Reflexive
        Dim Count As Integer
        Dim Offset As Integer
    End Structure
    ''' <summary>
    ''' Where one sub-object's vertex and index data sit; ReadHeader turns both offsets into
    ''' absolute file positions.
    ''' </summary>
    Public Structure Packet
        Dim Vertice As Reflexive
        Dim Indice As Reflexive
    End Structure
    ''' <summary>
    ''' First is the sub-object count and offset from one submodel entry; SubObject has First.Count
    ''' elements.
    ''' </summary>
    Public Structure SubStruct
        Dim First As Reflexive
        Dim SubObject() As Packet
    End Structure
    ''' <summary>
    ''' NumSubObjects is the last index of SubModel (header 3 count minus one), so it is -1 and
    ''' every loop is skipped when that count is zero.
    ''' </summary>
    Public Structure Encloser
        Dim SubModel() As SubStruct
        Dim Header() As Reflexive
        Dim NumSubObjects As Integer
        Dim MaxU As Single
        Dim MaxV As Single
    End Structure

    Public Sub New(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer)
        InitializeComponent()
        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        ReadHeader()

    End Sub

    ''' <summary>
    ''' Points the control at a tag: stores the map, takes the tag's meta offset and refills Mode
    ''' from the map file.
    ''' </summary>
    Public Sub SelectModel(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer)
        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        ReadHeader()
    End Sub
    ''' <summary>
    ''' Same as SelectModel but reads through the caller's reader, which stays open afterwards.
    ''' </summary>
    Public Sub SelectModel2(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer, ByVal BR As BinaryReader)
        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        ReadHeader2(BR)
    End Sub
    Public Sub Unload()

    End Sub

    ''' <summary>
    ''' FileStream(path, FileMode.Open) asks for read/write access, so the map file must be
    ''' writable.
    ''' </summary>
    Function ReadHeader()


        Dim FS As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As BinaryReader = New BinaryReader(FS)

        ' Five 12-byte entries follow: a count, an offset and four skipped bytes each; entry 3
        ' lists the submodels.
        BR.BaseStream.Seek(Me.MetaOffset + &HAC, SeekOrigin.Begin)
        ReDim Mode.Header(4)
        For M = 0 To 4
            Me.Mode.Header(M).Count = BR.ReadInt32
            Me.Mode.Header(M).Offset = BR.ReadInt32
            BR.BaseStream.Position = BR.BaseStream.Position + 4
        Next
        Mode.NumSubObjects = Me.Mode.Header(3).Count - 1
        ReDim Mode.SubModel(Mode.NumSubObjects)
        For H = 0 To Mode.NumSubObjects
            ' Submodel entries are 0x30 bytes apart, with the sub-object count 36 bytes in and its
            ' offset right after. For example, H = 2 seeks Header(3).Offset + 96 + 36 - Magic.
            BR.BaseStream.Seek(Me.Mode.Header(3).Offset + (H * &H30) + 36 - Map.Magic, SeekOrigin.Begin)

            Me.Mode.SubModel(H).First.Count = BR.ReadInt32
            Me.Mode.SubModel(H).First.Offset = BR.ReadInt32
            ' Count minus one because ReDim takes the upper bound; a zero count gives an empty
            ' array.
            ReDim Me.Mode.SubModel(H).SubObject(Me.Mode.SubModel(H).First.Count - 1)
        Next
        For H = 0 To Mode.NumSubObjects
            For T = 0 To Me.Mode.SubModel(H).First.Count - 1
                ' Sub-object entries are 0x84 bytes apart: index count at 0x48, index offset at
                ' 0x4C, vertex count at 0x58 and vertex offset at 0x64 within each.
                BR.BaseStream.Seek(Me.Mode.SubModel(H).First.Offset + &H48 - Map.Magic + (&H84 * T), SeekOrigin.Begin)
                ' Two is added before TestIndex here, unlike ReadHeader2, so a stored count of 10
                ' becomes 12 and TestIndex then yields 30 or 36.
                Me.Mode.SubModel(H).SubObject(T).Indice.Count = BR.ReadInt32 + 2
                ' Index offsets are stored relative to VerticesStart plus IndicesStart and vertex
                ' offsets relative to VerticesStart alone; adding them gives absolute file
                ' positions.
                Me.Mode.SubModel(H).SubObject(T).Indice.Offset = BR.ReadInt32 + Map.VerticesStart.Offset + Map.IndicesStart.Offset
                BR.BaseStream.Position = BR.BaseStream.Position + 8
                Me.Mode.SubModel(H).SubObject(T).Vertice.Count = BR.ReadInt32
                BR.BaseStream.Position = BR.BaseStream.Position + &H8
                Me.Mode.SubModel(H).SubObject(T).Vertice.Offset = BR.ReadInt32 + Map.VerticesStart.Offset

                ' Replaces the count with the byte length ExtractIndex copies. TestIndex moves the
                ' reader, but the next entry is reached by Seek, so nothing depends on the
                ' position it leaves.
                Mode.SubModel(H).SubObject(T).Indice.Count = TestIndex(Mode.SubModel(H).SubObject(T).Indice.Count, Mode.SubModel(H).SubObject(T).Indice.Offset, BR)
            Next
        Next
        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing
    End Function
    ''' <summary>
    ''' Same reading as ReadHeader on a reader the caller owns and must close. The stored index
    ''' count goes to TestIndex without the extra 2, so 10 gives 26 or 32.
    ''' </summary>
    Function ReadHeader2(ByVal BR As BinaryReader)
        ReDim Mode.Header(4)
        BR.BaseStream.Seek(Me.MetaOffset + &HAC, SeekOrigin.Begin)
        For M = 0 To 4
            Me.Mode.Header(M).Count = BR.ReadInt32
            Me.Mode.Header(M).Offset = BR.ReadInt32
            BR.BaseStream.Position = BR.BaseStream.Position + 4
        Next
        Mode.NumSubObjects = Me.Mode.Header(3).Count - 1
        ReDim Mode.SubModel(Mode.NumSubObjects)
        For H = 0 To Mode.NumSubObjects
            BR.BaseStream.Seek(Me.Mode.Header(3).Offset + (H * &H30) + 36 - Map.Magic, SeekOrigin.Begin)

            Me.Mode.SubModel(H).First.Count = BR.ReadInt32
            Me.Mode.SubModel(H).First.Offset = BR.ReadInt32
            ReDim Me.Mode.SubModel(H).SubObject(Me.Mode.SubModel(H).First.Count - 1)
        Next
        For H = 0 To Mode.NumSubObjects
            For T = 0 To Me.Mode.SubModel(H).First.Count - 1
                BR.BaseStream.Seek(Me.Mode.SubModel(H).First.Offset + &H48 - Map.Magic + (&H84 * T), SeekOrigin.Begin)
                Me.Mode.SubModel(H).SubObject(T).Indice.Count = BR.ReadInt32
                Me.Mode.SubModel(H).SubObject(T).Indice.Offset = BR.ReadInt32 + Map.VerticesStart.Offset + Map.IndicesStart.Offset
                BR.BaseStream.Position = BR.BaseStream.Position + 8
                Me.Mode.SubModel(H).SubObject(T).Vertice.Count = BR.ReadInt32
                BR.BaseStream.Position = BR.BaseStream.Position + &H8
                Me.Mode.SubModel(H).SubObject(T).Vertice.Offset = BR.ReadInt32 + Map.VerticesStart.Offset
                Mode.SubModel(H).SubObject(T).Indice.Count = TestIndex(Mode.SubModel(H).SubObject(T).Indice.Count, Mode.SubModel(H).SubObject(T).Indice.Offset, BR)
            Next
        Next
    End Function

    ''' <summary>
    ''' Writes one Verts[Z-F].raw per sub-object under Path, overwriting any existing file, with
    ''' Count × 68 bytes copied unchanged. 68 is the size of one Decompressed record (sixteen
    ''' Singles and two Shorts). The Replace collapses the doubled backslash made when Path already
    ''' ends in one.
    ''' </summary>
    Function ExtractVerts(ByVal Path)
        Dim FS As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As BinaryReader = New BinaryReader(FS)

        For Z = 0 To Mode.NumSubObjects
            For F = 0 To Mode.SubModel(Z).First.Count - 1
                Dim FSW As New FileStream(Replace((Path & "\Verts[" & Z & "-" & F & "].raw"), "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(FSW)
                BR.BaseStream.Seek(Mode.SubModel(Z).SubObject(F).Vertice.Offset, SeekOrigin.Begin)
                ' Copies one byte per read, so 100 vertices take 6800 reads.
                For K = 1 To Me.Mode.SubModel(Z).SubObject(F).Vertice.Count * 68
                    BW.Write(BR.ReadByte)
                Next
                BW.Close()
                BW = Nothing
                FSW.Close()
                FSW = Nothing
            Next
        Next
        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing
    End Function
    ''' <summary>
    ''' Writes Index[Z-F].raw with Indice.Count bytes taken as they are from the index offset. That
    ''' count is the byte length TestIndex produced.
    ''' </summary>
    Function ExtractIndex(ByVal Path)


        Dim FS As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As BinaryReader = New BinaryReader(FS)

        For Z = 0 To Mode.NumSubObjects
            For F = 0 To Me.Mode.SubModel(Z).First.Count - 1
                Dim FSW As New FileStream(Replace((Path & "\Index[" & Z & "-" & F & "].raw"), "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(FSW)
                BR.BaseStream.Seek(Mode.SubModel(Z).SubObject(F).Indice.Offset, SeekOrigin.Begin)

                BW.Write(BR.ReadBytes(Mode.SubModel(Z).SubObject(F).Indice.Count))
                BW.Close()
                BW = Nothing
                FSW.Close()
                FSW = Nothing
            Next
        Next
        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing
    End Function
    ''' <summary>
    ''' Reads each 68-byte vertex, packs it with ConvertDecom and writes 32 bytes per vertex (three
    ''' Singles, three 4-byte vectors, three Shorts and two Bytes), so 100 vertices give a 3200-byte
    ''' file.
    ''' </summary>
    Function ExtractVerts2(ByVal Path As String, ByVal BR As BinaryReader)
        For Z = 0 To Mode.NumSubObjects
            For F = 0 To Mode.SubModel(Z).First.Count - 1
                Dim FSW As New FileStream(Replace((Path & "\Verts[" & Z & "-" & F & "].raw"), "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(FSW)
                ' DeCom is declared inside the loop but keeps its value across vertices; ReadDecom
                ' overwrites every field, so nothing carries over.
                Dim DeCom As Decompressed
                Dim Compr As Compressed
                BR.BaseStream.Seek(Mode.SubModel(Z).SubObject(F).Vertice.Offset, SeekOrigin.Begin)
                For K = 1 To Me.Mode.SubModel(Z).SubObject(F).Vertice.Count
                    DeCom.ReadDecom(BR)
                    Compr = ConvertDecom(DeCom)
                    Compr.WriteCompressed(BW)
                Next
                BW.Close()
                BW = Nothing
                FSW.Close()
                FSW = Nothing
            Next
        Next
    End Function
    ''' <summary>
    ''' Same as ExtractIndex but through the caller's reader, which stays open.
    ''' </summary>
    Function ExtractIndex2(ByVal Path As String, ByVal BR As BinaryReader)
        For Z = 0 To Mode.NumSubObjects
            For F = 0 To Me.Mode.SubModel(Z).First.Count - 1
                Dim FSW As New FileStream(Replace((Path & "\Index[" & Z & "-" & F & "].raw"), "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(FSW)
                BR.BaseStream.Seek(Mode.SubModel(Z).SubObject(F).Indice.Offset, SeekOrigin.Begin)
                BW.Write(BR.ReadBytes(Mode.SubModel(Z).SubObject(F).Indice.Count))
                BW.Close()
                BW = Nothing
                FSW.Close()
                FSW = Nothing
            Next
        Next
    End Function
    ''' <summary>
    ''' Turns an index count into a byte length: ((Count / 3) + 1) * 6, where / is floating division
    ''' rounded back to Integer. Six more are added when the byte 6 past that length is 0xFF.
    ''' Example: Count 12 gives 30, so the byte at RawOffset + 36 is read, and 36 is returned if it
    ''' is 0xFF.
    ''' </summary>
    Function TestIndex(ByVal Count As Integer, ByVal RawOffset As Integer, ByVal BR As BinaryReader) As Integer
        Count = ((Count / 3) + 1) * 6
        BR.BaseStream.Seek(RawOffset + Count + 6, SeekOrigin.Begin)
        If BR.ReadByte = &HFF Then Return Count + 6 Else Return Count
    End Function
    ''' <summary>
    ''' Packs a vector clamped to -1..1 into four little-endian bytes: X in bits 0–10, Y in bits
    ''' 11–21 and Z in bits 22–31. Negative values wrap through the mask as two's complement.
    ''' Example: (1, 0, 0) gives X = 1023 = 0x3FF and bytes FF 03 00 00, while X = -1 gives -1024,
    ''' masked to 0x400.
    ''' </summary>
    Function Compress(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Byte()
        If X > 1 Then X = 1
        If X < -1 Then X = -1
        If Y > 1 Then Y = 1
        If Y < -1 Then Y = -1
        If Z > 1 Then Z = 1
        If Z < -1 Then Z = -1

        X = Int(Math.Floor(X * 1023.5)) And &H7FF
        Y = Int(Math.Floor(Y * 1023.5)) And &H7FF
        Z = Int(Math.Floor(Z * 511.5)) And &H3FF

        Return IntToString(((CLng(Y) Or (CLng(Z) << 11)) << 11) Or CLng(X))
    End Function
    ''' <summary>
    ''' One 68-byte vertex as stored in the map; ReadDecom fills the fields in declaration order.
    ''' </summary>
    Structure Decompressed
        Dim PosX As Single
        Dim PosY As Single
        Dim PosZ As Single
        Dim Normal1 As Single
        Dim Normal2 As Single
        Dim Normal3 As Single
        Dim BiNormal1 As Single
        Dim BiNormal2 As Single
        Dim BiNormal3 As Single
        Dim Tangent1 As Single
        Dim Tangent2 As Single
        Dim Tangent3 As Single
        Dim TextureX As Single
        Dim TextureY As Single
        Dim Node0Index As Short
        Dim Node1Index As Short
        Dim Node0Weight As Single
        Dim Node1Weight As Single
        Public Function ReadDecom(ByVal Br As BinaryReader)
            PosX = Br.ReadSingle
            PosY = Br.ReadSingle
            PosZ = Br.ReadSingle
            Normal1 = Br.ReadSingle
            Normal2 = Br.ReadSingle
            Normal3 = Br.ReadSingle
            BiNormal1 = Br.ReadSingle
            BiNormal2 = Br.ReadSingle
            BiNormal3 = Br.ReadSingle
            Tangent1 = Br.ReadSingle
            Tangent2 = Br.ReadSingle
            Tangent3 = Br.ReadSingle
            TextureX = Br.ReadSingle
            TextureY = Br.ReadSingle
            Node0Index = Br.ReadInt16
            Node1Index = Br.ReadInt16
            Node0Weight = Br.ReadSingle
            Node1Weight = Br.ReadSingle
        End Function
    End Structure
    ''' <summary>
    ''' Packed vertex. Each byte array is written without a length prefix, so the record is 32 bytes
    ''' when each array holds the four bytes Compress returns.
    ''' </summary>
    Structure Compressed
        Dim PosX As Single
        Dim PosY As Single
        Dim PosZ As Single
        Dim Normal() As Byte
        Dim BiNormal() As Byte
        Dim Tangent() As Byte
        Dim TextureX As Short
        Dim TextureY As Short
        Dim Node0Index As Byte
        Dim Node1Index As Byte
        Dim Node0Weight As Short
        Public Function WriteCompressed(ByVal BW As BinaryWriter)
            BW.Write(PosX)
            BW.Write(PosY)
            BW.Write(PosZ)
            BW.Write(Normal)
            BW.Write(BiNormal)
            BW.Write(Tangent)
            BW.Write(TextureX)
            BW.Write(TextureY)
            BW.Write(Node0Index)
            BW.Write(Node1Index)
            BW.Write(Node0Weight)

        End Function
        ''' <summary>
        ''' Writes each character separately with no length prefix, unlike
        ''' BinaryWriter.Write(String).
        ''' </summary>
        Public Function WriteString(ByVal Value As String, ByVal BW As BinaryWriter)
            For K = 1 To Len(Value)
                BW.Write(Chr(Asc(Mid(Value, K, 1))))
            Next
        End Function
    End Structure
    ''' <summary>
    ''' On Error Resume Next makes a failing assignment leave that field at its default. For
    ''' example, Node0Index 86 times three is 258, which overflows a Byte, so the field stays 0.
    ''' </summary>
    Function ConvertDecom(ByVal Decom As Decompressed) As Compressed
        On Error Resume Next
        ConvertDecom.PosX = Decom.PosX
        ConvertDecom.PosY = Decom.PosY
        ConvertDecom.PosZ = Decom.PosZ
        ConvertDecom.Normal = Compress(Decom.Normal1, Decom.Normal2, Decom.Normal3)
        ConvertDecom.BiNormal = Compress(Decom.BiNormal1, Decom.BiNormal2, Decom.BiNormal3)
        ConvertDecom.Tangent = Compress(Decom.Tangent1, Decom.Tangent2, Decom.Tangent3)
        ' Scales 0..1 texture coordinates to 0..32767, rounded to nearest: 0.5 gives floor(16383.5
        ' + 0.5) = 16384. A result beyond Short range leaves the field 0.
        ConvertDecom.TextureX = Int(Math.Floor(Decom.TextureX * &H7FFF + 0.5))
        ConvertDecom.TextureY = Int(Math.Floor(Decom.TextureY * &H7FFF + 0.5))
        ' The index is tripled into a Byte, so index 5 becomes 15.
        ConvertDecom.Node0Index = Decom.Node0Index * 3
        ' The second node index is fixed at 0xFD, and the source Node1Index and Node1Weight are
        ' not carried over.
        ConvertDecom.Node1Index = &HFD
        ' A weight of 1 gives floor(32767.5) = 32767.
        ConvertDecom.Node0Weight = Int(Math.Floor(Val(Decom.Node0Weight) * &H7FFF + 0.5))

    End Function
    ''' <summary>
    ''' Turns a value into four bytes, least significant first, through its hex text. The first
    ''' eight hex digits are kept and left-padded with zeros to eight, then read two at a time into
    ''' BytesArray(3) down to BytesArray(0). Example: 0x3FF becomes "000003FF" and bytes FF 03 00
    ''' 00.
    ''' </summary>
    Function IntToString(ByVal s As Long) As Byte()
        Dim Value As String = Hex(s)
        Dim PrintOut As String
        Dim K As Integer
        For J = 1 To 8 Step 2
            PrintOut = PrintOut & (Mid(Value, J, 2))
        Next
        If Len(PrintOut) < 8 Then
            Do Until Len(PrintOut) = 8
                PrintOut = "0" & PrintOut
            Loop
        End If
        Dim BytesArray(3) As Byte
        K = 3
        For J = 1 To 8 Step 2
            If K > -1 Then BytesArray(K) = Val("&H" & Mid(PrintOut, J, 2))
            K = K - 1
        Next
        Return BytesArray



    End Function
    ''' <summary>
    ''' Raw-byte copy of a model used by ConvertMeta: HeaderBytes is the meta up to the first
    ''' sub-object array, Shaders is the header-4 block, and each SubStruct3 is one sub-object
    ''' entry.
    ''' </summary>
    Structure Encloser2
        Dim SubModel() As SubStruct2
        Dim Header() As Reflexive
        Dim NumSubObjects As Integer
        Dim Shaders() As Byte
        Dim HeaderBytes() As Byte
    End Structure
    Structure SubStruct2
        Dim First As Reflexive
        Dim SubObject() As SubStruct3
    End Structure
    Structure SubStruct3
        Dim BytePacket() As Byte
    End Structure
    ''' <summary>
    ''' Writes a new copy of the model meta to Filename: the meta bytes up to the first sub-object
    ''' array, then every sub-object entry cut from 132 to 104 bytes and packed back to back, then
    ''' the shader block. Each entry shrinks by 28 bytes, so offsets to later data are then patched
    ''' in the new file. It uses Map and MetaOffset, so a SelectModel call must come first.
    ''' </summary>
    Function ConvertMeta(ByVal BR As BinaryReader, ByVal Filename As String)
        BR.BaseStream.Seek(Me.MetaOffset + &HAC, SeekOrigin.Begin)
        Dim Mode2 As Encloser2
        ReDim Mode2.Header(4)
        For M = 0 To 4
            Mode2.Header(M).Count = BR.ReadInt32
            Mode2.Header(M).Offset = BR.ReadInt32
            BR.BaseStream.Position = BR.BaseStream.Position + 4
        Next
        BR.BaseStream.Seek(Mode2.Header(4).Offset - Map.Magic, SeekOrigin.Begin)
        ' 32 bytes per shader entry.
        Mode2.Shaders = BR.ReadBytes(32 * Mode2.Header(4).Count)
        Mode2.NumSubObjects = Mode2.Header(3).Count - 1
        ReDim Mode2.SubModel(Mode2.NumSubObjects)
        For H = 0 To Mode2.NumSubObjects
            BR.BaseStream.Seek(Mode2.Header(3).Offset + (H * &H30) + 36 - Map.Magic, SeekOrigin.Begin)
            Mode2.SubModel(H).First.Count = BR.ReadInt32
            Mode2.SubModel(H).First.Offset = BR.ReadInt32
            ReDim Mode2.SubModel(H).SubObject(Mode2.SubModel(H).First.Count - 1)
        Next
        BR.BaseStream.Seek(MetaOffset, SeekOrigin.Begin)
        ' Everything from the meta start up to the first submodel's sub-object array. The patches
        ' below assume the submodel entries and header entry 4 lie inside this span.
        Mode2.HeaderBytes = BR.ReadBytes(Mode2.SubModel(0).First.Offset - Map.Magic - MetaOffset)

        For H = 0 To Mode2.NumSubObjects
            For T = 0 To Mode2.SubModel(H).First.Count - 1
                BR.BaseStream.Seek(Mode2.SubModel(H).First.Offset - Map.Magic + (&H84 * T), SeekOrigin.Begin)
                Mode2.SubModel(H).SubObject(T).BytePacket = BR.ReadBytes(104)
                ' Offset 0x54 falls within the eight bytes that ReadHeader skips between the index
                ' offset and vertex count; every copied entry gets 5 there.
                Mode2.SubModel(H).SubObject(T).BytePacket(84) = &H5
            Next
        Next
        Dim TotalChange As Integer
        Dim FS As New FileStream(Filename, FileMode.Create)
        Dim BW As New BinaryWriter(FS)
        ' BW and BR2 share FS and therefore one position, so each read-then-write below seeks the
        ' same spot twice.
        Dim BR2 As New BinaryReader(FS)
        BW.Write(Mode2.HeaderBytes)
        For Z = 0 To Mode2.NumSubObjects
            For F = 0 To Mode2.SubModel(Z).First.Count - 1
                BW.Write(Mode2.SubModel(Z).SubObject(F).BytePacket)
            Next
        Next
        BW.Write(Mode2.Shaders)
        For I = 0 To Mode2.NumSubObjects
            ' Each submodel's sub-object offset moves back 28 bytes for every sub-object in the
            ' earlier submodels. Example: counts 2, 3 and 1 give shifts of 0, 56 and 140.
            For O = 0 To I - 1
                TotalChange = TotalChange + Mode2.SubModel(O).First.Count * 28
            Next
            ' The sub-object offset field (36 + 4 bytes into submodel entry I), moved into the new
            ' file by subtracting Magic and MetaOffset.
            BR2.BaseStream.Seek(Mode2.Header(3).Offset + (I * &H30) + 40 - Map.Magic - MetaOffset, SeekOrigin.Begin)
            Dim Value As Integer = BR2.ReadInt32
            BW.BaseStream.Seek(Mode2.Header(3).Offset + (I * &H30) + 40 - Map.Magic - MetaOffset, SeekOrigin.Begin)
            BW.Write(Value - (TotalChange))
            TotalChange = 0
        Next
        For H = 0 To Mode2.NumSubObjects
            TotalChange = TotalChange + Mode2.SubModel(H).First.Count * 28
        Next
        ' 0xE0 is the offset field of header entry 4 (0xAC + 4 × 12 + 4), the shader block
        ' pointer. It moves back by the total shrink, which is 168 bytes with 6 sub-objects.
        BR2.BaseStream.Seek(&HE0, SeekOrigin.Begin)
        Dim Value2 As Integer = BR2.ReadInt32
        BW.BaseStream.Seek(&HE0, SeekOrigin.Begin)
        BW.Write(Value2 - TotalChange)
        TotalChange = 0
        BW.Close()
        BR2.Close()
        FS.Close()

    End Function

End Class
