' Reads a model tag out of a map file. SaveRaw seeks to the tag's meta and fills the shared
' modelHeader. It then walks the header's Submeshes chunk, reading a geometry header for each
' entry and, where that header lists submesh headers, reading those as well. Each structure's Read
' takes its fields one at a time from a BinaryReader, so the order of calls in each Read must
' match the byte order in the file. LoadSubMeshes then shifts index and vertex-reference offsets
' by m_IndexOffset and m_VertexOffset, so those fields must be set before SaveRaw runs.
Imports System.IO
Imports System.Array
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Functions.Functions
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class ModelLib

    ''' <summary>
    ''' Overwritten by each SaveRaw call, so it holds the header of the last tag read.
    ''' </summary>
    Public modelHeader As STRUCT_MODEL_HEADER
    Public modelBones As STRUCT_PC_MODEL_BONE
    Public modelSubmeshInfo As STRUCT_MODEL_SUBMESH_INFO

    ''' <summary>
    ''' LoadSubMeshes adds these to every submesh's IndexOffset and VertexRefOffset; both stay 0
    ''' unless set from outside, which leaves those offsets as read.
    ''' </summary>
    Public m_IndexOffset As Integer, m_VertexOffset As Integer

    ''' <summary>
    ''' The layout attribute does not shape the reading, since Read takes each field from the stream
    ''' in turn. As read, the header spans 108 bytes: seven UInt32s (28), six Int16s (12), two
    ''' Singles (8) and five 12-byte chunks (60).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_HEADER
        Public zero1 As UInt32
        Public unknown1a As UInt32
        Public offset1 As UInt32
        Public offset2 As UInt32
        Public offset3 As UInt32
        Public offset4 As UInt32
        Public offset5 As UInt32
        Public unknown2() As Short
        Public unknown1b() As UInt32
        Public uScale As Single
        Public vScale As Single
        Public unknown3() As UInt32

        Public AttachmentPoints As CHUNK
        Public Bones As CHUNK
        Public Models As CHUNK
        Public Submeshes As CHUNK
        Public Shaders As CHUNK

        Public Sub Read(ByRef br As BinaryReader)
            Me.zero1 = br.ReadUInt32
            Me.unknown1a = br.ReadUInt32
            Me.offset1 = br.ReadUInt32      '0x00000020 = 32
            Me.offset2 = br.ReadUInt32      '0x000000A8 = 168 bytes from base
            Me.offset3 = br.ReadUInt32      '0x000339E0 = 211936 Bytes from base
            Me.offset4 = br.ReadUInt32      '0x00051BE0 = about 350k from base
            Me.offset5 = br.ReadUInt32      'zero
            ' ReDim to 6 gives indices 0 to 6 and the loop fills 1 to 6, so slot 0 keeps its
            ' default of 0; the other arrays here follow the same one-based pattern.
            ReDim Me.unknown2(6)
            For i As Integer = 1 To 6
                Me.unknown2(i) = br.ReadInt16()
            Next
            Me.uScale = br.ReadSingle()
            Me.vScale = br.ReadSingle()

            Me.AttachmentPoints.Read(br)
            Me.Bones.Read(br)
            Me.Models.Read(br)
            Me.Submeshes.Read(br)
            Me.Shaders.Read(br)
        End Sub

    End Structure

    ''' <summary>
    ''' A 12-byte descriptor holding an element count, the position of the first element, and a
    ''' third value kept as read.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure CHUNK
        Public count As Integer
        Public offset As UInt32
        Public unknown As UInt32

        Public Sub Read(ByRef br As BinaryReader)
            Me.count = br.ReadInt32()
            Me.offset = br.ReadUInt32()
            Me.unknown = br.ReadUInt32()
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_GEOMETRY_HEADER
        Public unknown() As UInt32

        Public SubmeshHeaders As CHUNK

        Public Sub Read(ByRef br As BinaryReader)
            ' Consumes nine pairs of a UInt32 and a 12-byte chunk, 144 bytes in all. Each pass
            ' overwrites SubmeshHeaders, so after the loop it holds the ninth chunk, and the
            ' UInt32s go to a local array.
            Dim ary(9) As Object
            For i As Integer = 1 To 9
                ary(i) = br.ReadUInt32
                SubmeshHeaders.Read(br)
            Next

        End Sub

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_SUBMESH_HEADER
        Public unknown1 As UInt32
        Public ShaderIndex As Short
        Public unknown3 As Short
        Public unknown4a As UInt32
        Public unknown4b() As Single
        Public unknown4c As UInt32
        Public unknown4d() As UInt32
        Public unknown5a() As UInt32
        Public SubObjectCount As UInt32
        Public unknown5b() As UInt32
        Public IndexCount As Integer
        Public IndexOffset As UInt32
        Public IndexOffset2 As UInt32
        Public count2 As Integer
        Public VertexCount As Integer
        Public zero1 As UInt32
        Public RawOffsetBehavior As UInt32
        Public VertexRefOffset As UInt32

        ''' <summary>
        ''' Consumes 104 bytes per header, which lets SaveRaw read the headers back to back after a
        ''' single Seek: 72 bytes of leading fields and arrays, then eight 4-byte values from
        ''' IndexCount to VertexRefOffset.
        ''' </summary>
        Public Sub Read(ByRef br As BinaryReader)
            Me.unknown1 = br.ReadUInt32()
            Me.ShaderIndex = br.ReadInt16()
            Me.unknown3 = br.ReadInt16()
            Me.unknown4a = br.ReadUInt32()
            ReDim Me.unknown4b(2)
            For i As Integer = 1 To 2
                Me.unknown4b(i) = br.ReadSingle()
            Next
            Me.unknown4c = br.ReadUInt32()
            ReDim Me.unknown4d(2)
            For i As Integer = 1 To 2
                Me.unknown4d(i) = br.ReadUInt32()
            Next
            ReDim Me.unknown5a(4)
            For i As Integer = 1 To 4
                Me.unknown5a(i) = br.ReadUInt32()
            Next
            Me.SubObjectCount = br.ReadUInt32()
            ReDim Me.unknown5b(5)
            For i As Integer = 1 To 5
                Me.unknown5b(i) = br.ReadUInt32()
            Next
            Me.IndexCount = br.ReadInt32()
            Me.IndexOffset = br.ReadUInt32()          '06 00 00 00 or other  01 00 01 00 for Independence
            Me.IndexOffset2 = br.ReadUInt32()
            Me.count2 = br.ReadInt32()
            Me.VertexCount = br.ReadInt32()
            Me.zero1 = br.ReadUInt32()
            Me.RawOffsetBehavior = br.ReadUInt32()
            Me.VertexRefOffset = br.ReadUInt32()
        End Sub

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_CHUNK2
        Public unknown1 As UInt32
        Public unknown2 As UInt32
        Public unknown3() As UInt32
        Public chunk1 As CHUNK
        Public name As String
        Public unknown4() As UInt32
        Public chunk2 As CHUNK
        Public name2 As String

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_COMPRESSED_VERT
        Public coord() As Single
        Public unknown1() As Short

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_UV
        Public u As Single
        Public v As Single
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_VERT_REFERENCE
        Public unknown() As UInt32

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_XBOX_MODEL_VERTEX

        Public unknown() As UInt32

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_PC_MODEL_BONE
        Public name() As Char
        Public unknown1() As Short
        Public unknown2() As Single
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_SHADER_DESCRIPTION

        Public tag As UInt32

        Public namePtr As UInt32
        Public zero As UInt32
        Public Shader_TagID As UInt32
        Public unknown() As UInt32

    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure STRUCT_MODEL_SUBMESH_INFO
        Public header As STRUCT_MODEL_GEOMETRY_HEADER
        Public Submeshes() As STRUCT_MODEL_SUBMESH_HEADER
        Public CmpVert() As STRUCT_MODEL_COMPRESSED_VERT
        Public TexVert() As STRUCT_MODEL_UV
        Public Index() As UShort

    End Structure

    ''' <summary>
    ''' The XML file beside strFilename must exist, because Load runs first and throws before the
    ''' map is opened. intID comes in as a tag ID, and map.LocateByID turns it into an index into
    ''' map.Tags.
    ''' </summary>
    Public Function SaveRaw(ByRef map As HaloMapStruct, ByVal intID As Integer, ByVal strFilename As String) As Object
        Dim br As BinaryReader
        Dim strModelPath As String
        Dim Submesh() As STRUCT_MODEL_SUBMESH_INFO
        Dim xmlDoc As New XmlDocument

        ' Drops the last five characters and appends .xml, so "boat.mesh" (length 9, first 4 kept)
        ' becomes "boat.xml".
        strModelPath = Mid(strFilename, 1, strFilename.Length - 5) & ".xml"

        xmlDoc.Load(strModelPath)

        ' The stream is opened before the Try, so a failed open leaves nothing to close; once it
        ' is open, the Finally closes it even if a Read throws partway.
        br = New BinaryReader(New FileStream(map.MapFile, FileMode.Open))
        Try

            ' ---------- Load Tag Header
            intID = CInt(map.LocateByID(intID))

            ' Origin 0 is SeekOrigin.Begin, so MetaOffset is an absolute position in the map file.
            br.BaseStream.Seek(map.Tags(intID).MetaOffset, 0)

            modelHeader.Read(br)

            ' A count of 3 gives elements 0 to 3, of which 1 to 3 are used; a count of 0 leaves
            ' only slot 0 and the loop is skipped.
            ReDim Submesh(modelHeader.Submeshes.count)

            For i As Integer = 1 To modelHeader.Submeshes.count
                ' Entries sit 84 bytes apart, and entry i is read at (i - 1) * 84 past the chunk
                ' offset: with offset 4096 and i = 2 the seek lands at 4180. Widening to Int64
                ' makes the sum a Long. Unlike the offset at the next Magic step, this offset is
                ' used as read.
                br.BaseStream.Seek((CType(modelHeader.Submeshes.offset, Int64) + (i - 1) * 84), 0)
                Submesh(i).header.Read(br)

                If Submesh(i).header.SubmeshHeaders.count > 0 Then
                    ' Sized from the submesh header count, not from vertex or index counts, with a
                    ' spare slot at 0 like the other arrays.
                    ReDim Submesh(i).CmpVert(Submesh(i).header.SubmeshHeaders.count)
                    ReDim Submesh(i).Index(Submesh(i).header.SubmeshHeaders.count)
                    ' The result replaces the stored offset, so from here on it is a file
                    ' position, and the Seek below uses it.
                    Submesh(i).header.SubmeshHeaders.offset = UMath(OperandEnum.Subtract, Submesh(i).header.SubmeshHeaders.offset, map.Magic)
                    ReDim Submesh(i).Submeshes(Submesh(i).header.SubmeshHeaders.count)
                    br.BaseStream.Seek(Submesh(i).header.SubmeshHeaders.offset, 0)
                    ' There is no Seek between headers; each Read leaves the stream at the start
                    ' of the next 104-byte header.
                    For j As Integer = 1 To Submesh(i).header.SubmeshHeaders.count
                        Submesh(i).Submeshes(j).Read(br)
                    Next
                    ' ByRef passes the array element itself, so the offset changes made in
                    ' LoadSubMeshes land in Submesh(i).
                    LoadSubMeshes(Submesh(i))
                End If

            Next
        Finally
            br.Close()
        End Try

    End Function


    ''' <summary>
    ''' Each call adds the shifts again, so running it twice on one mesh applies them twice:
    ''' IndexOffset 200 with m_IndexOffset 1000 becomes 1200 after one call and 2200 after two. It
    ''' expects Submeshes to be sized to at least SubmeshHeaders.count + 1, as SaveRaw makes it.
    ''' </summary>
    Public Sub LoadSubMeshes(ByRef pMesh As STRUCT_MODEL_SUBMESH_INFO)
        For i As Integer = 1 To pMesh.header.SubmeshHeaders.count
            pMesh.Submeshes(i).IndexOffset = UMath(OperandEnum.Add, pMesh.Submeshes(i).IndexOffset, m_IndexOffset)
            pMesh.Submeshes(i).VertexRefOffset = UMath(OperandEnum.Add, pMesh.Submeshes(i).VertexRefOffset, m_VertexOffset)

            If pMesh.Submeshes(i).VertexCount > 0 Then
            End If
        Next
    End Sub

End Class
