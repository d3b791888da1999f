Imports System.IO

''' <summary>
''' A version 8 model ("mode") tag. The meta holds the compression bounds (a block at +16, the
''' x, y, z, u and v ranges from +4 of its first entry) and the sections (a block at +32, 92 bytes
''' each: vertex count at +4, raw offset, raw size and header size at +56, +60 and +64, and the
''' resource block at +72). The two top bits of the raw offset name the map that holds the raw
''' data, read as hex digits: 0 this map, 1 mainmenu.map, 16 shared.map, 17
''' single_player_shared.map. A resource entry is 16 bytes: type at +0, locator at +4, size at +8
''' and offset at +12, its data at raw offset + header size + offset. The strip indices are the
''' type 0 resource at locator 32; the type 2 resources are the vertex buffers, positions first and
''' texture coordinates second, each value a compressed Int16 spread over its bounds.
''' </summary>
Public Class model
    Public Structure Range
        Dim min As Single
        Dim max As Single
    End Structure
    Public Structure Bounds
        Dim x, y, z, u, v As Range
    End Structure
    Public Structure Resource
        Dim Type As Byte
        Dim Locator As Short
        Dim Size As Integer
        Dim Offset As Integer
    End Structure
    Public Structure Section
        Dim VertexCount As Integer
        Dim RawOffset As Integer
        Dim RawSize As Integer
        Dim HeaderSize As Integer
        Dim Resources() As Resource
        Dim Position(,) As Single
        Dim TexCoord(,) As Single
        Dim Strip() As Short
    End Structure
    Public Structure ModelMeta
        Dim pieces() As Section
        Dim box As Bounds
        Dim map As Integer
        Dim raw As Boolean
    End Structure

    Public meta As ModelMeta
    Private Name As String

    Private Shared Function ReadRange(ByVal br As BinaryReader) As Range
        ReadRange.min = br.ReadSingle
        ReadRange.max = br.ReadSingle
    End Function

    Public Sub Read(ByVal br As BinaryReader, ByVal tag As TagInfoStructMap, ByVal magic As Long)
        Name = Split(tag.Filename, "\")(UBound(Split(tag.Filename, "\")))
        br.BaseStream.Seek(tag.MetaOffset + 16, SeekOrigin.Begin)
        Dim Count As Integer = br.ReadInt32
        Dim Pointer As Long = br.ReadInt32 - magic
        If Count > 0 Then
            br.BaseStream.Seek(Pointer + 4, SeekOrigin.Begin)
            meta.box.x = ReadRange(br) : meta.box.y = ReadRange(br) : meta.box.z = ReadRange(br)
            meta.box.u = ReadRange(br) : meta.box.v = ReadRange(br)
        End If
        br.BaseStream.Seek(tag.MetaOffset + 32, SeekOrigin.Begin)
        Count = br.ReadInt32
        Pointer = br.ReadInt32 - magic
        ReDim meta.pieces(Count - 1)
        For i As Integer = 0 To Count - 1
            With meta.pieces(i)
                br.BaseStream.Seek(Pointer + i * 92 + 4, SeekOrigin.Begin)
                .VertexCount = br.ReadUInt16
                br.BaseStream.Seek(Pointer + i * 92 + 56, SeekOrigin.Begin)
                .RawOffset = br.ReadInt32
                .RawSize = br.ReadInt32
                .HeaderSize = br.ReadInt32
                br.BaseStream.Seek(Pointer + i * 92 + 72, SeekOrigin.Begin)
                Dim ResourceCount As Integer = br.ReadInt32
                Dim ResourcePointer As Long = br.ReadInt32 - magic
                ReDim .Resources(ResourceCount - 1)
                For j As Integer = 0 To ResourceCount - 1
                    br.BaseStream.Seek(ResourcePointer + j * 16, SeekOrigin.Begin)
                    .Resources(j).Type = br.ReadByte
                    br.BaseStream.Seek(3, SeekOrigin.Current)
                    .Resources(j).Locator = br.ReadInt16
                    br.BaseStream.Seek(2, SeekOrigin.Current)
                    .Resources(j).Size = br.ReadInt32
                    .Resources(j).Offset = br.ReadInt32
                Next
            End With
        Next
        meta.map = 0
        If Count > 0 Then meta.map = ((meta.pieces(0).RawOffset >> 31) And 1) * 16 + ((meta.pieces(0).RawOffset >> 30) And 1)
        meta.raw = False
    End Sub

    Private Shared Function Spread(ByVal Value As Short, ByVal r As Range) As Single
        Return r.min + (CInt(Value) + 32768) / 65535.0F * (r.max - r.min)
    End Function

    ''' <summary>Reads every section's vertices and strip; False when the raw data is in another map.</summary>
    Public Function ReadRaw(ByVal br As BinaryReader) As Boolean
        If meta.map <> 0 Then Return False
        For i As Integer = 0 To meta.pieces.Length - 1
            With meta.pieces(i)
                Dim DataStart As Long = (.RawOffset And &H3FFFFFFF) + .HeaderSize
                Dim Buffer As Integer = 0
                ReDim .Position(.VertexCount - 1, 2), .TexCoord(.VertexCount - 1, 1), .Strip(-1)
                For Each r As Resource In .Resources
                    If r.Type = 0 AndAlso r.Locator = 32 Then
                        br.BaseStream.Seek(DataStart + r.Offset, SeekOrigin.Begin)
                        ReDim .Strip(r.Size \ 2 - 1)
                        For k As Integer = 0 To .Strip.Length - 1
                            .Strip(k) = br.ReadInt16
                        Next
                    ElseIf r.Type = 2 AndAlso Buffer < 2 AndAlso .VertexCount > 0 Then
                        Dim Stride As Integer = r.Size \ .VertexCount
                        For k As Integer = 0 To .VertexCount - 1
                            br.BaseStream.Seek(DataStart + r.Offset + k * Stride, SeekOrigin.Begin)
                            If Buffer = 0 Then
                                .Position(k, 0) = Spread(br.ReadInt16, meta.box.x)
                                .Position(k, 1) = Spread(br.ReadInt16, meta.box.y)
                                .Position(k, 2) = Spread(br.ReadInt16, meta.box.z)
                            Else
                                .TexCoord(k, 0) = Spread(br.ReadInt16, meta.box.u)
                                .TexCoord(k, 1) = Spread(br.ReadInt16, meta.box.v)
                            End If
                        Next
                        Buffer += 1
                    End If
                Next
            End With
        Next
        meta.raw = True
        Return True
    End Function

    ''' <summary>The strip's triangles as zero-based vertex numbers, every other one turned round and degenerate ones left out.</summary>
    Private Shared Function Triangles(ByVal Strip() As Short) As List(Of Integer())
        Triangles = New List(Of Integer())
        For k As Integer = 0 To Strip.Length - 3
            Dim a As Integer = Strip(k), b As Integer = Strip(k + 1), c As Integer = Strip(k + 2)
            If a <> b AndAlso b <> c AndAlso a <> c Then Triangles.Add(IIf(k Mod 2 = 0, New Integer() {a, b, c}, New Integer() {a, c, b}))
        Next
    End Function

    Public Sub WriteObj(ByVal Path As String)
        Directory.CreateDirectory(Path)
        Dim sw As New StreamWriter(IO.Path.Combine(Path, Name & ".obj"))
        Dim First As Integer = 1
        For i As Integer = 0 To meta.pieces.Length - 1
            With meta.pieces(i)
                sw.WriteLine("g piece_" & i)
                For k As Integer = 0 To .VertexCount - 1
                    sw.WriteLine("v " & .Position(k, 0) & " " & .Position(k, 1) & " " & .Position(k, 2))
                Next
                For k As Integer = 0 To .VertexCount - 1
                    sw.WriteLine("vt " & .TexCoord(k, 0) & " " & .TexCoord(k, 1))
                Next
                For Each t As Integer() In Triangles(.Strip)
                    sw.WriteLine("f " & String.Join(" ", t.Select(Function(n) (n + First) & "/" & (n + First))))
                Next
                First += .VertexCount
            End With
        Next
        sw.Close()
    End Sub

    Public Sub WriteX(ByVal Path As String)
        Directory.CreateDirectory(Path)
        Dim Points As New List(Of String), Coords As New List(Of String), Faces As New List(Of String)
        For Each s As Section In meta.pieces
            Dim First As Integer = Points.Count
            For k As Integer = 0 To s.VertexCount - 1
                Points.Add(s.Position(k, 0) & ";" & s.Position(k, 1) & ";" & s.Position(k, 2) & ";")
                Coords.Add(s.TexCoord(k, 0) & ";" & s.TexCoord(k, 1) & ";")
            Next
            For Each t As Integer() In Triangles(s.Strip)
                Faces.Add("3;" & String.Join(",", t.Select(Function(n) n + First)) & ";")
            Next
        Next
        Dim sw As New StreamWriter(IO.Path.Combine(Path, Name & ".x"))
        sw.WriteLine("xof 0303txt 0032")
        sw.WriteLine("Mesh " & Name & " {")
        WriteList(sw, Points)
        WriteList(sw, Faces)
        sw.WriteLine("MeshTextureCoords {")
        WriteList(sw, Coords)
        sw.WriteLine("}")
        sw.WriteLine("}")
        sw.Close()
    End Sub

    ''' <summary>A count, then the items parted by commas and closed by a semicolon, as .x lists are.</summary>
    Private Shared Sub WriteList(ByVal sw As StreamWriter, ByVal Items As List(Of String))
        sw.WriteLine(Items.Count & ";")
        For k As Integer = 0 To Items.Count - 1
            sw.WriteLine(Items(k) & IIf(k = Items.Count - 1, ";", ","))
        Next
    End Sub
End Class
