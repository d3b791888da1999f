Imports System.IO
Imports System.Xml
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports BitmLib

''' <summary>
''' A user control that reads one model tag from a map file into the fields below, lists its model
''' data entries in ListBox1, previews the selected entry with Direct3D in PictureBox1, exports
''' entries to OBJ text, and writes OBJ geometry back into the map in place. ReadModel fills the
''' shared arrays that LoadModel, Render, ExportModel, ImportModel, MakeTriangleStrip and SaveModel
''' then read, so a model must first be selected through the constructor or SelectModel.
''' </summary>
Public Class ModeGUI
    Inherits System.Windows.Forms.UserControl

#Region "Declarations"
    ''' <summary>
    ''' Twelve-byte header slot: the number of records in one section and a pointer to them.
    ''' ReadModel turns the pointer into a file position by subtracting map.Magic.
    ''' </summary>
    Public Structure MODEL_ENTRY_T
        Dim count As Integer
        Dim offset As Integer
        Dim zero As Integer
        ''' <summary>
        ''' Reads the three Int32 values in field order; writestruct writes them back in the same
        ''' order, so a read followed by a write keeps the 12 bytes unchanged.
        ''' </summary>
        Sub readstruct(ByRef br As BinaryReader)
            count = br.ReadInt32
            offset = br.ReadInt32
            zero = br.ReadInt32
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            bw.Write(count)
            bw.Write(offset)
            bw.Write(zero)
        End Sub
    End Structure
    ''' <summary>
    ''' Header found at the tag's meta offset. Its fixed layout is 4 + 4 + 32 + 8 + 4 + 4 + 116 + 60
    ''' = 232 bytes, ending with five section slots indexed by eEntryType.
    ''' </summary>
    Public Structure MODEL_HEADER_T
        Dim zero As Integer
        Dim something As Integer
        Dim unused() As Integer
        Dim coupleazeros() As Integer
        Dim uScale As Single
        Dim vScale As Single
        Dim zeros() As Integer
        Dim entries() As MODEL_ENTRY_T
        Sub readstruct(ByRef br As BinaryReader)
            ' ReDim takes an upper bound, so each array gets one slot more than the loops fill;
            ' coupleazeros is filled at indices 1 and 2, and index 0 stays 0.
            ReDim unused(8)
            ReDim coupleazeros(2)
            ReDim zeros(29)
            ReDim entries(5)
            zero = br.ReadInt32
            something = br.ReadInt32
            Dim i As Integer
            For i = 0 To 7
                unused(i) = br.ReadInt32
            Next i
            coupleazeros(1) = br.ReadInt32
            coupleazeros(2) = br.ReadInt32
            ' uScale and vScale turn the 16-bit u and v of each vertex into texture coordinates as
            ' value / 32767 * scale; for example, u = 16383 with uScale = 2 gives about 1.0.
            uScale = br.ReadSingle
            vScale = br.ReadSingle

            For i = 0 To 28
                zeros(i) = br.ReadInt32
            Next i
            ' Entry order follows eEntryType: attachment points, bones, model info, model data,
            ' render data.
            For i = 0 To 4
                entries(i).readstruct(br)
            Next i
        End Sub
        ''' <summary>
        ''' Writes the same 232 bytes in the same order. The arrays must already exist, and only
        ''' readstruct creates them, so calling this on a header that was never read fails on a
        ''' Nothing array.
        ''' </summary>
        Sub writestruct(ByRef bw As BinaryWriter)
            bw.Write(zero)
            bw.Write(something)
            Dim i As Integer
            For i = 0 To 7
                bw.Write(unused(i))
            Next i
            bw.Write(coupleazeros(1))
            bw.Write(coupleazeros(2))
            bw.Write(uScale)
            bw.Write(vScale)
            For i = 0 To 28
                bw.Write(zeros(i))
            Next i
            For i = 0 To 4
                entries(i).writestruct(bw)
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Values 0 to 4 are used directly as indices into header.entries, so this order must match the
    ''' order of the slots in the file.
    ''' </summary>
    Public Enum eEntryType
        Entry_AttachmentPoints
        Entry_Bones
        Entry_ModelInfo
        Entry_ModelData
        Entry_ModelRenderData
    End Enum
    Dim mytex As Texture
    Dim preview As Boolean
    ''' <summary>
    ''' Counts of the v, #ts and vn lines read by the last ImportModel. iCount first holds the
    ''' number of face corners parsed and is then replaced by the strip length that
    ''' MakeTriangleStrip returns.
    ''' </summary>
    Dim vCount, iCount, vnCount, vtCount As Integer
    ''' <summary>
    ''' Number of strips MakeTriangleStrip built; SaveModel uses it as the number of subobjects to
    ''' write.
    ''' </summary>
    Dim subobjs As Integer
    ''' <summary>
    ''' Strip k (1-based) occupies tristrip from objstart(k) up to objstart(k + 1) - 1.
    ''' objstart(subobjs + 1) holds the total length, and objstart(0) is not used.
    ''' </summary>
    Dim objstart() As Short
    Dim tristrip() As Short
    ''' <summary>
    ''' Set by the export buttons; when False, ExportModel drops faces that repeat an index.
    ''' </summary>
    Dim exportZeroSA As Boolean = True
    ''' <summary>
    ''' Face corners parsed from an OBJ file, three per face, kept as the 1-based numbers written in
    ''' the file.
    ''' </summary>
    Dim tempIndex() As Short
    Dim oldX As Single
    Dim oldY As Single
    Dim newX As Single
    Dim newY As Single
    ''' <summary>
    ''' Look-at target of the camera, moved by left-button drags and reset by the right button.
    ''' </summary>
    Dim camX As Single
    Dim camY As Single
    Dim panning As Boolean = False
    Dim indCount As Integer
    ''' <summary>
    ''' Zoom factor ZoomBar.Value / 50. LoadModel bakes it into the vertex positions, so a zoom
    ''' change needs the buffers rebuilt.
    ''' </summary>
    Dim scaleConst As Single
    ''' <summary>
    ''' The ListBox1 row, and so the model data entry, that LoadModel and Render draw.
    ''' </summary>
    Dim renderModel As Integer

    Dim header As MODEL_HEADER_T
    Dim attachments() As MODEL_ATTACHMENT_T
    Dim attachment_data() As MODEL_ATTACHMENT_DATA_T
    Dim bones() As MODEL_BONE_T
    Dim infos() As MODEL_INFO_T
    ''' <summary>
    ''' info_data(i, j) is record j of model info i. The second dimension is sized by the largest
    ''' count, so rows with fewer records leave slots empty.
    ''' </summary>
    Dim info_data(,) As MODEL_INFO_DATA_T
    Dim data As MODEL_DATA_T
    Dim data_entries() As MODEL_DATA_ENTRY_T
    ''' <summary>
    ''' data_entry_data(i, j) describes subobject j of model data entry i: its index and vertex
    ''' counts and where those blocks lie.
    ''' </summary>
    Dim data_entry_data(,) As MODEL_DATA_ENTRY_DATA_T
    ''' <summary>
    ''' For maps whose MapVersion is not 7, this is the small record that each subobject's
    ''' vertex_offset points at; its own offset leads to the vertices.
    ''' </summary>
    Dim vertex_offset_data(,) As MODEL_VERTEX_OFFSET_DATA_T
    Dim render_data() As MODEL_RENDER_DATA_T

    ''' <summary>
    ''' Vertices of all subobjects of entry i, stored back to back in subobject order, so subobject
    ''' j starts after the vertex counts of subobjects 0 to j - 1. index_data is laid out the same
    ''' way for strip indices.
    ''' </summary>
    Dim vertex_data(,) As MODEL_VERTEX_DATA_T
    Dim index_data(,) As Short
    Dim num_verts() As Integer
    Dim num_indices() As Integer
    ''' <summary>
    ''' index_start(i, j) is the position in index_data row i where subobject j's indices begin;
    ''' Render passes it as the start index.
    ''' </summary>
    Dim index_start(,) As Integer

#End Region
#Region "Initialize - Load Model"
    Dim device As Device = Nothing
    Dim rendering As Boolean = False
    Dim vertexBuffer As VertexBuffer = Nothing
    Dim indexBuffer As IndexBuffer = Nothing
    Dim map As Functions.Functions.HaloMapStruct
    ''' <summary>
    ''' File position of the selected tag's meta data, taken from map.Tags(i).MetaOffset.
    ''' </summary>
    Dim offset As Long
    ''' <summary>
    ''' Lowest and highest vertex and index block positions seen while reading MapVersion 7 maps;
    ''' they are only printed to the console. The minimums start high so that the first position
    ''' read replaces them.
    ''' </summary>
    Dim VminOffset As Integer = &HFFFFFFF
    Dim VmaxOffset As Integer = 0
    Dim IminOffset As Integer = &HFFFFFFF
    Dim ImaxOffset As Integer = 0
    Dim mapIndex As Integer
    Dim texture As Texture = Nothing
    ''' <summary>
    ''' preview is set before SelectModel so that SelectModel goes on to create the Direct3D device
    ''' once the model has been read.
    ''' </summary>
    Public Sub New(ByRef map As Functions.Functions.HaloMapStruct, ByVal i As Integer)
        InitializeComponent()
        preview = True
        SelectModel(map, i)
    End Sub
    Public Sub Unload()
    End Sub
    ''' <summary>
    ''' Stores the map and tag index, reads the whole model into the fields, and then builds the
    ''' device if previewing. SetupDX keeps an existing device, so selecting another model reuses
    ''' it.
    ''' </summary>
    Public Sub SelectModel(ByRef map As Functions.Functions.HaloMapStruct, ByVal i As Integer)
        Me.map = map
        offset = map.Tags(i).MetaOffset
        mapIndex = i
        ReadModel()
        If preview Then SetupDX()
    End Sub
    ''' <summary>
    ''' Reads the model tag section by section: header, attachment points, bones, model info, model
    ''' data (subobjects, vertices, indices) and render data. Each section is found by seeking to
    ''' its header slot's pointer minus map.Magic, and each section seeks on its own, so the order
    ''' of the sections in the file does not matter. It also fills infoLabel and adds one ListBox1
    ''' row per model data entry.
    ''' </summary>
    Public Sub ReadModel(Optional ByVal strFilename As String = "")
        ' FileMode.Open opens the existing map file; the reader is closed at the end of the
        ' method.
        Dim BR As New BinaryReader(New FileStream(map.MapFile, FileMode.Open))

        ListBox1.Items.Clear()
        BR.BaseStream.Seek(offset, SeekOrigin.Begin)
        Console.WriteLine("Model Meta Offset: 0x" & Hex(offset))
        header.readstruct(BR)
        '=====================================================
        '== Attachment Points Entry =
        '=====================================================
        Dim amount As Integer
        ' A zero count skips the section and leaves its arrays as they were.
        amount = header.entries(eEntryType.Entry_AttachmentPoints).count
        infoLabel.Text = "Attachment points: " & amount

        If amount <> 0 Then
            ReDim attachments(amount)
            ' Pointers in the tag hold addresses that are map.Magic larger than the file position;
            ' for example, pointer 0x40440100 with Magic 0x40440000 is read from file offset
            ' 0x100.
            BR.BaseStream.Seek(header.entries(eEntryType.Entry_AttachmentPoints).offset - map.Magic, SeekOrigin.Begin)
            Console.WriteLine("Attachment Entries: 0x" & Hex(header.entries(eEntryType.Entry_AttachmentPoints).offset - map.Magic))
            Dim i As Integer
            For i = 0 To amount - 1
                ' Each attachment record is 64 bytes and the records lie back to back, so one seek
                ' covers them all.
                attachments(i).readstruct(BR)
                Console.WriteLine("    " & i & " : " & Hex(attachments(i).dataptr - map.Magic))
            Next i
            '=====================================================
            '== Attachment Points Data Entry =
            '=====================================================
            ReDim attachment_data(amount)
            ' A second pass is needed because each attachment's 32-byte data lies at its own
            ' pointer; seeking from inside the first loop would lose the position in the record
            ' array.
            For i = 0 To amount - 1
                BR.BaseStream.Seek(attachments(i).dataptr - map.Magic, SeekOrigin.Begin)
                Console.WriteLine("Attachment Data: 0x" & Hex(BR.BaseStream.Position))
                attachment_data(i).readstruct(BR)
            Next i
        End If


        '=====================================================
        '== Bones Entry =
        '=====================================================
        amount = header.entries(eEntryType.Entry_Bones).count

        infoLabel.Text = infoLabel.Text & vbCrLf & "Bones: " & amount
        If amount <> 0 Then
            Dim i As Integer
            ' Bone records are 156 bytes each and are read back to back after a single seek.
            ReDim bones(amount)
            BR.BaseStream.Seek(header.entries(eEntryType.Entry_Bones).offset - map.Magic, SeekOrigin.Begin)
            Console.WriteLine("Bone Entries: 0x" & Hex(BR.BaseStream.Position))
            For i = 0 To amount - 1
                bones(i).readstruct(BR)
            Next i
        End If
        '=====================================================
        '== Model Info Entry =
        '=====================================================
        amount = header.entries(eEntryType.Entry_ModelInfo).count

        infoLabel.Text = infoLabel.Text & vbCrLf & "Models: " & amount & "  ( "
        ' s(i) collects the readable part of model info i's name, which is used for the ListBox1
        ' labels.
        Dim s(amount) As String
        If amount <> 0 Then
            ReDim infos(amount)
            Dim i As Integer
            Dim k As Integer = 0
            Dim j As Integer
            BR.BaseStream.Seek(header.entries(eEntryType.Entry_ModelInfo).offset - map.Magic, SeekOrigin.Begin)
            For i = 0 To amount - 1
                infos(i).readstruct(BR)
                ' k ends as the largest record count of any model info and sizes the second
                ' dimension of info_data.
                If infos(i).count > k Then k = infos(i).count
                ' Copies characters until the first null char, trimming the fixed 32-byte name
                ' field down to its text.
                For j = 0 To infos(i).name.Length
                    If infos(i).name(j) = Nothing Then Exit For
                    s(i) = s(i) & infos(i).name(j)
                Next j
                If i <> 0 Then
                    infoLabel.Text = infoLabel.Text & " -- " & Trim(infos(i).name)
                Else
                    infoLabel.Text = infoLabel.Text & Trim(infos(i).name)
                End If
            Next i
            ' The records of each model info lie at that info's own pointer. They are read after
            ' all the 76-byte info records so that the positions of those records are not lost.
            ReDim info_data(amount, k)
            For i = 0 To amount - 1
                BR.BaseStream.Seek(infos(i).offset - map.Magic, SeekOrigin.Begin)
                For j = 0 To infos(i).count - 1
                    info_data(i, j).readstruct(BR)
                Next j
            Next i
        End If
        infoLabel.Text = infoLabel.Text & " )"
        '=====================================================
        '== Model Data Entry =
        '=====================================================
        amount = header.entries(eEntryType.Entry_ModelData).count

        If amount <> 0 Then
            ' A 36-byte MODEL_DATA_T precedes the 48-byte data entries, so the entries are read
            ' straight after it without a new seek.
            BR.BaseStream.Seek(header.entries(eEntryType.Entry_ModelData).offset - map.Magic, SeekOrigin.Begin)
            data.readstruct(BR)

            ReDim data_entries(amount)
            Dim max_sub_objs As Integer = 0
            Dim i As Integer
            For i = 0 To amount - 1
                data_entries(i).readstruct(BR)
                ' max_sub_objs becomes the largest subobject count and sizes the per-subobject
                ' arrays.
                If data_entries(i).subobj_count > max_sub_objs Then max_sub_objs = data_entries(i).subobj_count
            Next i
            ReDim data_entry_data(amount, max_sub_objs)
            ReDim vertex_offset_data(amount, max_sub_objs)
            ReDim num_verts(amount)
            ReDim num_indices(amount)
            ReDim index_start(amount, max_sub_objs)
            Dim max_indices As Integer = 0
            Dim j As Integer
            ' From here, max_sub_objs is reused to hold the largest total vertex count of any
            ' entry, which sizes vertex_data.
            max_sub_objs = 0
            For i = 0 To amount - 1
                Dim temp_verts As Integer = 0
                Dim temp_index_count As Integer
                BR.BaseStream.Seek(data_entries(i).offset - map.Magic, SeekOrigin.Begin)
                For j = 0 To data_entries(i).subobj_count - 1
                    ' MapVersion 7 maps use the pc record layout, which is 132 bytes instead of
                    ' 104 and has seven more Int32 values at the end.
                    If map.MapVersion = 7 Then
                        data_entry_data(i, j).readstructpc(BR)
                    Else
                        data_entry_data(i, j).readstruct(BR)
                    End If
                    temp_verts += data_entry_data(i, j).vertex_count
                    temp_index_count += data_entry_data(i, j).index_count
                Next j
                ' Maps other than MapVersion 7 reach their vertices through a second pointer:
                ' vertex_offset leads to an 8-byte record whose offset field points at the vertex
                ' block. This runs as a separate pass so that all the back-to-back subobject
                ' records are read before any seek.
                For j = 0 To data_entries(i).subobj_count - 1
                    If Not map.MapVersion = 7 Then
                        BR.BaseStream.Seek(data_entry_data(i, j).vertex_offset - map.Magic, SeekOrigin.Begin)
                        vertex_offset_data(i, j).readstruct(BR)
                    End If
                Next j
                ' The totals of each entry decide the array sizes for the next pass; vertex and
                ' index data are only read once every entry has been sized.
                If temp_verts > max_sub_objs Then max_sub_objs = temp_verts
                If temp_index_count > max_indices Then max_indices = temp_index_count
            Next i
            ReDim vertex_data(amount, max_sub_objs)
            ReDim index_data(amount, max_indices)
            Dim temp_vertices As Integer = 0
            Dim temp_indices As Integer = 0
            For i = 0 To amount - 1
                temp_vertices = 0

                ' The vertices of all subobjects go into one row of vertex_data in subobject
                ' order, 68 bytes each in the pc layout and 32 bytes otherwise.
                For j = 0 To data_entries(i).subobj_count - 1
                    If map.MapVersion = 7 Then
                        ' For MapVersion 7, vertex_offset is relative to map.VerticesStart.Offset
                        ' rather than being a Magic-based address.
                        BR.BaseStream.Seek(data_entry_data(i, j).vertex_offset + map.VerticesStart.Offset, SeekOrigin.Begin)
                        If BR.BaseStream.Position < VminOffset Then VminOffset = BR.BaseStream.Position
                        If BR.BaseStream.Position > VmaxOffset Then VmaxOffset = BR.BaseStream.Position
                        Dim l As Integer
                        For l = 0 To data_entry_data(i, j).vertex_count - 1
                            vertex_data(i, temp_vertices).readstructpc(BR)

                            temp_vertices += 1
                        Next l
                    Else
                        BR.BaseStream.Seek(vertex_offset_data(i, j).offset - map.Magic, SeekOrigin.Begin)
                        Dim l As Integer
                        For l = 0 To data_entry_data(i, j).vertex_count - 1
                            vertex_data(i, temp_vertices).readstruct(BR)

                            temp_vertices += 1
                        Next l
                    End If
                Next j
                ' Number of vertices in the row, used later to size the vertex buffer and the OBJ
                ' output.
                num_verts(i) = temp_vertices
                temp_indices = 0
                For j = 0 To data_entries(i).subobj_count - 1
                    ' Start of subobject j in the flat index row, so Render can draw each strip
                    ' from its own start.
                    index_start(i, j) = temp_indices
                    If map.MapVersion = 7 Then
                        ' For MapVersion 7, index offsets are relative to the index block, which
                        ' itself lies map.IndicesStart.Offset past the start of the vertex block.
                        BR.BaseStream.Seek(data_entry_data(i, j).index_offset + map.IndicesStart.Offset + map.VerticesStart.Offset, SeekOrigin.Begin)
                        If BR.BaseStream.Position < IminOffset Then IminOffset = BR.BaseStream.Position
                        If BR.BaseStream.Position > ImaxOffset Then ImaxOffset = BR.BaseStream.Position
                    Else
                        BR.BaseStream.Seek(data_entry_data(i, j).index_offset - map.Magic, SeekOrigin.Begin)
                    End If
                    Dim l As Integer
                    ' index_count already holds the stored field plus 2, which is the number of
                    ' 16-bit indices in the strip.
                    For l = 0 To data_entry_data(i, j).index_count - 1

                        index_data(i, temp_indices) = BR.ReadInt16

                        temp_indices += 1
                    Next l
                Next j
                num_indices(i) = temp_indices
                ' The label pairs data entry i with model info i Mod (info count) and shows i \
                ' (info count) in brackets; with 3 infos, entry 4 is labelled with s(1) and (1).
                ' This needs a nonzero model info count, since both operators divide by it.
                ListBox1.Items.Add(s(i Mod header.entries(eEntryType.Entry_ModelInfo).count) & " (" & i \ header.entries(eEntryType.Entry_ModelInfo).count & ") - " & temp_vertices & " vertices  --  " & temp_indices & " indices")

            Next i
        End If
        '=====================================================
        '== Model Polygon Entry =
        '=====================================================
        amount = header.entries(eEntryType.Entry_ModelRenderData).count

        ' ReDim with amount - 1 gives exactly amount slots, and an empty array when amount is 0;
        ' each render record is 32 bytes.
        BR.BaseStream.Seek(header.entries(eEntryType.Entry_ModelRenderData).offset - map.Magic, SeekOrigin.Begin)
        ReDim render_data(amount - 1)
        If amount <> 0 Then
            Dim i As Integer
            For i = 0 To amount - 1
                render_data(i).readstruct(BR)
            Next i
        End If
        '=====================================================
        '== End of Model Reading
        '=====================================================
        Console.WriteLine("Vertices : " & Hex(VminOffset) & ", " & Hex(VmaxOffset))
        Console.WriteLine("Indices  : " & Hex(IminOffset) & ", " & Hex(ImaxOffset))
        BR.BaseStream.Close()
        BR.Close()
        ' Setting these selections raises the change handlers: ComboBox1 redraws, and ListBox1
        ' rebuilds the buffers for row 0 and redraws. Selecting row 0 needs at least one listed
        ' model.
        ComboBox1.SelectedIndex = 3
        ListBox1.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Turns the four bytes of s into four characters, most significant byte first. For s =
    ''' &amp;H61626364, Hex gives "61626364", the first loop reverses the pairs to "64636261", the
    ''' second loop turns them into "dcba", and StrReverse yields "abcd". The pairing assumes Hex
    ''' returns eight digits, which holds when the top byte is at least &amp;H10.
    ''' </summary>
    Private Function IntToString(ByVal s As Integer) As String
        Dim b1 As String
        Dim b2 As String
        Dim temp As String
        temp = Hex(s)
        Dim i As Integer
        For i = 1 To 8 Step 2
            b2 = Mid(temp, i, 2) & b2
        Next i
        For i = 1 To 8 Step 2
            b1 = b1 & Chr(Val("&H" & Mid(b2, i, 2)))
        Next i
        b1 = StrReverse(b1)
        Return b1
    End Function
    ''' <summary>
    ''' Writes XML Correction elements that list, for each model data entry, where a subobject's
    ''' block pointer lies in the file and how far that pointer lies past the lowest pointer of its
    ''' kind in the entry. txtWriter must be passed in, because it is used without a check.
    ''' StartingOffset is only set by readstruct, so the locations rely on data read with the
    ''' standard layout.
    ''' </summary>
    Public Sub ExportRawModel(ByRef br As BinaryReader, ByVal strFilename As String, Optional ByRef txtWriter As XmlTextWriter = Nothing)
        Dim vblock_start As Integer = map.VerticesStart.Offset
        Dim iblock_start As Integer = map.IndicesStart.Offset + map.VerticesStart.Offset
        txtWriter.WriteComment("Halo Map Tools: Raw Pointer Translation File")
        Dim amount As Integer
        ' FileMode.Append creates each file if it is missing and positions the stream at its end.
        Dim bw_vertex As New BinaryWriter(New FileStream(strFilename & ".vertices.bin", FileMode.Append))
        Dim bw_index As New BinaryWriter(New FileStream(strFilename & ".indices.bin", FileMode.Append))


        amount = header.entries(eEntryType.Entry_ModelData).count

        txtWriter.WriteStartElement("Asset")
        txtWriter.WriteElementString("Type", "VertexBlock")
        txtWriter.WriteElementString("Filename", strFilename & ".vertices")
        ' v ends as the smallest vertex pointer of the entry; for pointers 0x2000, 0x2400 and
        ' 0x2100, the translations written are 0x0, 0x400 and 0x100.
        Dim v As Long = Long.MaxValue
        Dim i, j, k, l, m, n As Integer
        For i = 0 To header.entries(eEntryType.Entry_ModelData).count - 1
            For k = amount - 1 To 0 Step -1
                If data_entry_data(i, k).vertex_offset < v Then
                    v = data_entry_data(i, k).vertex_offset
                End If
            Next k
            For j = 0 To amount - 1

                Dim offset As Integer = data_entry_data(i, j).StartingOffset
                Console.WriteLine("Vertex Block Pointer found at " & offset + 76)

                txtWriter.WriteStartElement("Correction")
                txtWriter.WriteElementString("Location", "0x" & Hex(offset + 76))
                txtWriter.WriteElementString("Translation", "0x" & Hex(data_entry_data(i, j).vertex_offset - v))
                txtWriter.WriteEndElement()

            Next j
            txtWriter.WriteStartElement("Asset")
            txtWriter.WriteElementString("Type", "IndexBlock")
            txtWriter.WriteElementString("Filename", strFilename & ".indices")
            ' Reset before searching for the smallest index pointer, so the vertex minimum does
            ' not carry over.
            v = Long.MaxValue
            For k = amount - 1 To 0 Step -1
                If data_entry_data(i, k).index_offset < v Then
                    v = data_entry_data(i, k).index_offset
                End If
            Next k
            For l = 0 To amount - 1
                ' 76 bytes past the record start is where readstruct reads index_offset: 8 bytes
                ' of id fields, 24 unknown bytes, 36 zero bytes, then one and index_count as two
                ' Int32 values.
                Dim offset As Integer = data_entry_data(i, l).StartingOffset
                Console.WriteLine("Index Block Pointer found at " & offset + 76)

                txtWriter.WriteStartElement("Correction")
                txtWriter.WriteElementString("Location", "0x" & Hex(offset + 76))
                txtWriter.WriteElementString("Translation", "0x" & Hex(data_entry_data(i, l).index_offset - v))
                txtWriter.WriteEndElement()

            Next l


        Next i
        bw_vertex.Close()
        bw_index.Close()
    End Sub
    ''' <summary>
    ''' Writes injected geometry over the selected model in the map file. It needs subobjs, objstart
    ''' and tristrip from MakeTriangleStrip, and vertex_data must already hold the new positions.
    ''' Each strip's vertices go into the matching subobject's existing vertex block. If the user
    ''' agrees, the strip indices, rebased to that subobject, then go into its index block, and
    ''' finally the updated counts, the data entries and the subobject records are rewritten at
    ''' their existing positions.
    ''' </summary>
    Public Sub SaveModel(ByVal model As Integer)
        Dim BW As New BinaryWriter(New FileStream(map.MapFile, FileMode.Open))

        Dim vert_offset(subobjs) As Long
        Dim index_offset(subobjs) As Long
        Dim index_count(subobjs) As Short
        Dim vert_count(subobjs) As Short
        Dim temps As Short
        Dim temps1 As Short
        ' Marks which vertex numbers the current strip uses; with 5001 slots, indices above 5000
        ' are out of range.
        Dim foundVertex(5000) As Boolean
        Dim i, j, k, l, m, n, o, p, q, r, s, t As Integer
        ' For strip i, vert_count(i) counts the distinct indices from objstart(i) to objstart(i +
        ' 1) inclusive, then subtracts one. With strip 1 holding 1, 2, 3, 4 and the next strip
        ' starting with 5, the range sees five distinct values and vert_count(1) becomes 4.
        ' vert_count(0) stays 0.
        For i = 1 To subobjs
            For j = 0 To 5000
                foundVertex(j) = False
            Next j
            For j = objstart(i) To objstart(i + 1)
                If Not foundVertex(tristrip(j)) Then
                    vert_count(i) += 1
                    foundVertex(tristrip(j)) = True
                End If
            Next j
            vert_count(i) -= 1
        Next i
        For j = 0 To subobjs - 1
            If map.MapVersion = 7 Then
                BW.BaseStream.Seek(data_entry_data(model, j).vertex_offset + map.VerticesStart.Offset, SeekOrigin.Begin)
            Else
                BW.BaseStream.Seek(vertex_offset_data(model, j).offset - map.Magic, SeekOrigin.Begin)
            End If
            vert_offset(j) = BW.BaseStream.Position
            ' temps sums vert_count(0) to vert_count(j), the vertices used by the strips before
            ' strip j + 1, which is where that strip's vertices start in vertex_data; with counts
            ' 0, 4, 6 and j = 1, temps is 4.
            temps = 0
            For k = 0 To j
                temps += vert_count(k)
            Next k
            ' Strip j + 1 is written over subobject j, using the pc layout for MapVersion 7.
            For i = 0 To vert_count(j + 1) - 1
                If map.MapVersion = 7 Then
                    vertex_data(model, i + temps).writestructpc(BW)
                Else
                    vertex_data(model, i + temps).writestruct(BW)
                End If
            Next i
            BW.Flush()
        Next j
        ' Answering No keeps the vertices just written and leaves the old indices and all counts
        ' untouched.
        If MsgBox("Import indices also?", MsgBoxStyle.YesNo, "HHT") = MsgBoxResult.No Then
            BW.Close()
            Exit Sub
        End If
        For j = 0 To subobjs - 1
            If map.MapVersion = 7 Then
                BW.BaseStream.Seek(data_entry_data(model, j).index_offset + map.IndicesStart.Offset + map.VerticesStart.Offset, SeekOrigin.Begin)
            Else
                BW.BaseStream.Seek(data_entry_data(model, j).index_offset - map.Magic, SeekOrigin.Begin)
            End If
            ' Starting at 1 removes the 1-based OBJ numbering along with the vertices of earlier
            ' strips, which makes the indices local to the subobject: with strip 1 using 4
            ' vertices, OBJ index 6 in strip 2 becomes 6 - (1 + 0 + 4) = 1.
            temps = 1
            index_offset(j) = BW.BaseStream.Position
            For k = 0 To j
                temps += vert_count(k)
            Next k
            ' Writes strip j + 1, from objstart(j + 1) up to the position before the next strip,
            ' as 16-bit values, counting each one written.
            For i = objstart(j + 1) To objstart(j + 2) - 1
                temps1 = CShort(tristrip(i) - temps)

                BW.Write(temps1)
                index_count(j) += 1
            Next i
        Next j

        ' The counts are updated in memory first and written below; writestruct subtracts 2 from
        ' index_count, matching the 2 added when reading.
        data_entries(model).subobj_count = subobjs
        For i = 0 To subobjs - 1
            data_entry_data(model, i).index_count = index_count(i)
            data_entry_data(model, i).vertex_count = vert_count(i + 1)
        Next i

        ' Rewrites the 36-byte data block and every data entry so that this model's new subobject
        ' count is stored.
        BW.BaseStream.Seek(header.entries(eEntryType.Entry_ModelData).offset - map.Magic, SeekOrigin.Begin)
        data.writestruct(BW)
        For i = 0 To header.entries(eEntryType.Entry_ModelData).count - 1
            data_entries(i).writestruct(BW)
        Next i

        ' The subobject records lie back to back at the entry's pointer and are rewritten in the
        ' layout they were read with.
        BW.BaseStream.Seek(data_entries(model).offset - map.Magic, SeekOrigin.Begin)
        For i = 0 To subobjs - 1
            If map.MapVersion = 7 Then
                data_entry_data(model, i).writestructpc(BW)
            Else
                data_entry_data(model, i).writestruct(BW)
            End If
        Next i
        ' For maps other than MapVersion 7, the 8-byte vertex pointer records are written back at
        ' the positions their subobject records point to.
        For i = 0 To subobjs - 1
            If Not map.MapVersion = 7 Then
                BW.BaseStream.Seek(data_entry_data(model, i).vertex_offset - map.Magic, SeekOrigin.Begin)
                vertex_offset_data(model, i).writestruct(BW)
            End If
        Next i

        BW.BaseStream.Close()
        BW.Close()
    End Sub
#End Region
#Region "Menu Routines"

    ''' <summary>
    ''' Writes model as OBJ text in this order: every vertex position; a vt line and a #ts line with
    ''' the raw u and v for each vertex; a normal decoded from packed bits for each vertex; and one
    ''' face group per subobject. Face vertex numbers are global across the model, so each
    ''' subobject's strip indices are shifted by the vertices of the subobjects before it, plus 1
    ''' for OBJ numbering.
    ''' </summary>
    Public Sub ExportModel(ByVal strFileName As String, ByVal model As Integer)
        Dim amount As Integer
        amount = header.entries(eEntryType.Entry_ModelData).count
        Dim subobjs As Integer
        subobjs = data_entries(model).subobj_count
        Dim sw As New StreamWriter(New FileStream(strFileName, FileMode.Create))
        sw.NewLine = vbCrLf
        Dim vn1, vn2, vn3 As Single
        Dim index As Integer
        sw.WriteLine("#HME OBJ exporter.")
        Dim i As Integer
        Dim j As Integer
        For i = 0 To num_verts(model) - 1
            sw.WriteLine("v " & vertex_data(model, i).x & " " & vertex_data(model, i).y & " " & vertex_data(model, i).z)
        Next i
        Dim uTemp, vTemp As Single
        For i = 0 To num_verts(model) - 1
            ' The packed u and v become texture coordinates; u = 32767 with uScale = 1 gives 1.0.
            uTemp = vertex_data(model, i).u / 32767 * header.uScale
            vTemp = vertex_data(model, i).v / 32767 * header.vScale

            sw.WriteLine("vt " & uTemp & " " & vTemp)
            ' The #ts lines keep the exact 16-bit values so that ImportModel can restore them
            ' without rounding.
            sw.WriteLine("#ts " & CInt(vertex_data(model, i).u) & " " & CInt(vertex_data(model, i).v))
        Next i

        Dim temp1 As Long
        Dim temp2 As Long
        Dim temp3 As Long
        For i = 0 To num_verts(model) - 1
            ' unknown(1) packs the normal: x in bits 0 to 10, y in bits 11 to 21 and z in bits 22
            ' to 31, each field with its top bit as the sign.
            temp1 = (vertex_data(model, i).unknown(1) And eMasks.Mask11)
            temp2 = (vertex_data(model, i).unknown(1) >> eMasks.YRShift And eMasks.Mask11)
            temp3 = (vertex_data(model, i).unknown(1) >> eMasks.ZRShift And eMasks.Mask10)
            ' A negative field maps to -((inverted field) * 2 + 1) and a positive one to field * 2
            ' + 1, and the result is then divided by the field maximum, giving odd steps between
            ' -1 and 1. For example, an x field of &H3FF gives 2047 / 2047 = 1.0, &H400 gives
            ' -1.0, and 0 gives 1 / 2047.
            If (temp1 And eMasks.SignMask11) Then
                temp1 = -((Not temp1 And eMasks.Mask11) * 2 + 1)
            Else
                temp1 = (temp1 * 2 + 1)
            End If
            If (temp2 And eMasks.SignMask11) Then
                temp2 = -((Not temp2 And eMasks.Mask11) * 2 + 1)
            Else
                temp2 = (temp2 * 2 + 1)
            End If
            If (temp3 And eMasks.SignMask10) Then
                temp3 = -((Not temp3 And eMasks.Mask10) * 2 + 1)
            Else
                temp3 = (temp3 * 2 + 1)
            End If
            vn1 = temp1 / eMasks.Max11
            vn2 = temp2 / eMasks.Max11
            vn3 = temp3 / eMasks.Max10
            sw.WriteLine("vn " & vn1 & " " & vn2 & " " & vn3)
        Next i
        Dim num_index As Integer = 1
        For i = 0 To data_entries(model).subobj_count - 1
            sw.WriteLine("g object_" & i)
            index = index_start(model, i)
            ' Turns the strip into triangles. Triangle j uses strip positions j - 2, j - 1 and j,
            ' with the last two swapped when j is odd so that all triangles keep the same winding.
            ' For strip a b c d, j = 2 gives (a, b, c) and j = 3 gives (b, d, c).
            For j = 2 To data_entry_data(model, i).index_count - 1
                Dim t1, t2, t3 As Integer
                t1 = index_data(model, j + index - 2)
                ' j / 2 - j \ 2 is zero only for even j, since / keeps the fraction and \ drops
                ' it.
                If j / 2 - j \ 2 = 0 Then
                    t2 = index_data(model, j + index - 1)
                    t3 = index_data(model, j + index - 0)
                Else
                    t2 = index_data(model, j + index - 0)
                    t3 = index_data(model, j + index - 1)
                End If
                t1 += num_index
                t2 += num_index
                t3 += num_index
                ' A triangle with a repeated index has no area. Strips use such triangles to join
                ' pieces, and writing them keeps the alternation of faces that ImportModel relies
                ' on when it undoes the odd-triangle swap.
                If Not (t1 = t2 Or t2 = t3 Or t3 = t1) Then
                    sw.WriteLine("f " & t1 & "/" & t1 & "/" & t1 & " " & t2 & "/" & t2 & "/" & t2 & " " & t3 & "/" & t3 & "/" & t3)
                Else
                    If exportZeroSA = True Then
                        sw.WriteLine("f " & t1 & "/" & t1 & "/" & t1 & " " & t2 & "/" & t2 & "/" & t2 & " " & t3 & "/" & t3 & "/" & t3)
                    End If
                End If

            Next j
            ' Moves the OBJ numbering past this subobject's vertices, matching the order in which
            ' the v lines were written.
            num_index += data_entry_data(model, i).vertex_count
        Next i
        sw.Flush()
        sw.Close()
    End Sub
#End Region
#Region "Render Routines"
    ''' <summary>
    ''' Reads an OBJ file in the form ExportModel writes and injects it into model. Lines are split
    ''' by hand into v, vn, #ts and f records. MakeTriangleStrip then turns the faces back into
    ''' strips, positions and texture values are copied into vertex_data, and SaveModel writes them
    ''' into the map before the preview is rebuilt. If any limit check fails, the method returns
    ''' before the map is touched.
    ''' </summary>
    Public Sub ImportModel(ByVal strFileName As String, ByVal model As Integer)
        Dim firstChar As Char
        Dim secondChar As Char
        Dim fileString As String
        Dim splitString As String
        Dim X0 As String
        Dim Y0 As String
        Dim formatA As Boolean = False
        ' Holds up to 5001 vertices; a file with more v lines runs past the end of the array.
        Dim newVert(5000) As MODEL_VERTEX_DATA_T
        Dim newVertCount As Integer = 0
        ' Room for 100001 face corners, or 33333 faces. It is kept in a field so that
        ' MakeTriangleStrip can read it.
        ReDim tempIndex(100000)
        Dim vx As Short
        Dim vu As Short
        Dim I As Integer
        Dim amount As Integer
        Dim subobjs As Integer
        ' init allocates the unknown arrays that the write methods need, since these vertices
        ' never pass through readstruct.
        For I = 0 To 5000
            newVert(I).init()
        Next I
        amount = header.entries(eEntryType.Entry_ModelData).count
        subobjs = data_entries(model).subobj_count
        Dim fR As BinaryReader
        fR = New BinaryReader(New FileStream(strFileName, FileMode.Open))
        vCount = 0
        vtCount = 0
        vnCount = 0
        iCount = 0
        ' Each line is read one char at a time, so CR, LF and CR LF endings all end a line; a
        ' final line without an ending stops at the end of the stream.
        Do While fR.BaseStream.Position < fR.BaseStream().Length
            'Read and split each line individually.
            fileString = ""
            firstChar = fR.ReadChar
            Do While firstChar <> vbCr And firstChar <> vbLf
                fileString = fileString & firstChar
                If fR.BaseStream.Position = fR.BaseStream.Length Then Exit Do
                firstChar = fR.ReadChar
            Loop
            ' Consumes the LF of a CR LF pair so that it does not start an empty line.
            If firstChar = vbCr AndAlso fR.PeekChar = 10 Then secondChar = fR.ReadChar
            ' Lines without a space, including empty ones, are skipped.
            If fileString.Length > 0 And fileString.IndexOf(" ") > -1 Then
                ' Mid is 1-based while IndexOf is 0-based, so this takes the text before the first
                ' space, and Mid(s, IndexOf + 2) takes the text after it. For "v 1 2 3", the
                ' keyword is "v" and the rest is "1 2 3".
                splitString = Mid(fileString, 1, fileString.IndexOf(" "))
                With splitString
                    Select Case splitString
                        ' Expects exactly three values separated by single spaces; Val reads the
                        ' leading number of each piece and gives 0 for text it cannot read.
                        Case "v"
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            X0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            Y0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            newVert(vCount).x = Val(X0)
                            newVert(vCount).y = Val(Y0)
                            newVert(vCount).z = Val(fileString)
                            vCount += 1
                        ' Normals have their own counter and are stored into the same newVert
                        ' slots in order, so the n-th vn line pairs with the n-th v line, the
                        ' order in which ExportModel writes them.
                        Case "vn"
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            X0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            Y0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            newVert(vnCount).nx = Val(X0)
                            newVert(vnCount).ny = Val(Y0)
                            newVert(vnCount).nz = Val(fileString)
                            vnCount += 1
                        ' Restores the raw u and v values written by ExportModel's #ts lines.
                        Case "#ts"

                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            X0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            Y0 = Mid(fileString, fileString.IndexOf(" ") + 2)
                            newVert(vtCount).u = Val(X0)
                            newVert(vtCount).v = Val(Y0)
                            vtCount += 1
                        ' A new group or smoothing line resets the alternation, so the group's
                        ' first face is stored as read.
                        Case "g"
                            formatA = False
                        Case "s"
                            formatA = False
                        ' Keeps only the vertex number before the first slash of each corner, so
                        ' corners must contain slashes, as in the v/vt/vn form ExportModel writes.
                        Case "f"
                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            X0 = Mid(fileString, 1, fileString.IndexOf(" "))
                            X0 = Mid(X0, 1, X0.IndexOf("/"))

                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            Y0 = Mid(fileString, 1, fileString.IndexOf(" "))

                            Y0 = Mid(Y0, 1, Y0.IndexOf("/"))


                            fileString = Mid(fileString, fileString.IndexOf(" ") + 2)
                            fileString = Mid(fileString, 1, fileString.IndexOf("/"))

                            ' Every second face has its last two corners swapped back, undoing
                            ' ExportModel's odd-triangle swap. Faces (a, b, c) and (b, d, c) are
                            ' stored as a, b, c and b, c, d, so the second face starts with the
                            ' last edge of the first.
                            If formatA = True Then
                                tempIndex(iCount) = CShort(Val(X0))
                                tempIndex(iCount + 2) = CShort(Val(Y0))
                                tempIndex(iCount + 1) = CShort(Val(fileString))
                                iCount += 3
                                formatA = False
                            Else
                                tempIndex(iCount) = CShort(Val(X0))
                                tempIndex(iCount + 1) = CShort(Val(Y0))
                                tempIndex(iCount + 2) = CShort(Val(fileString))
                                iCount += 3
                                formatA = True
                            End If
                    End Select
                End With
            End If
        Loop
        fR.Close()


        ' Fewer vertices than the current model has leads to a request for confirmation, and more
        ' is refused, because the new vertices are written into the existing blocks.
        If vCount > 0 Then
            If vCount < num_verts(model) Then
                If MsgBox("The number of vertices in the old and new model do not match, continuing may cause unpredictable results. Continue anyway?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Sub
                End If
            ElseIf vCount > num_verts(model) Then
                MsgBox("Can't inject model. Too many more vertices or indices than old model.", MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            ' MakeTriangleStrip returns 0 when the strips exceed this model's index or subobject
            ' limits, which stops the import before anything is written.
            iCount = MakeTriangleStrip(model)
            If iCount = 0 Then Exit Sub
            num_verts(model) = vCount

            ' Only the position and a nonzero u or v are copied; a u or v of 0 keeps the model's
            ' existing value.
            For I = 0 To vCount
                vertex_data(model, I).x = newVert(I).x
                vertex_data(model, I).y = newVert(I).y
                vertex_data(model, I).z = newVert(I).z
                If newVert(I).u <> 0 Then vertex_data(model, I).u = newVert(I).u
                If newVert(I).v <> 0 Then vertex_data(model, I).v = newVert(I).v
            Next I
            SaveModel(model)
            ' reCalc False makes LoadModel use u, v and the nx, ny, nz fields as stored rather
            ' than decoding them.
            LoadModel(model, False)
            MsgBox("Successfully imported " & strFileName & vbCrLf & "New model has " & vCount & " vertices and " & iCount & " indices.")
            Render()
        Else
            MsgBox("Error importing " & strFileName & vbCrLf & "Couldn't read vertex and index data")
        End If
        Return
    End Sub
    ''' <summary>
    ''' Rebuilds the Direct3D vertex and index buffers for model and loads its texture. With reCalc
    ''' True, u and v are scaled by the header scales and the normals are decoded from packed bits;
    ''' with False, the stored values are used as they are. The texture comes from the render data
    ''' entry named by the first subobject's number field: GetBitmap finds the bitmap that entry's
    ''' tag refers to, and BitmMeta extracts it to a DDS file under the startup path.
    ''' </summary>
    Public Sub LoadModel(ByVal model As Integer, ByVal reCalc As Boolean)
        ' Without preview or a device, nothing is built, and Render likewise returns early.
        If preview = False Or device Is Nothing Then Return
        ' Buffers in Pool.Default are released before new ones replace them, so each reload holds
        ' only one pair.
        If vertexBuffer IsNot Nothing Then vertexBuffer.Dispose()
        If indexBuffer IsNot Nothing Then indexBuffer.Dispose()
        vertexBuffer = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), num_verts(model), device, 0, CustomVertex.PositionNormalTextured.Format, Pool.Default)
        indexBuffer = New IndexBuffer(GetType(Short), num_indices(model), device, 0, Pool.Default)

        Dim v As CustomVertex.PositionNormalTextured()
        v = CType(vertexBuffer.Lock(0, 0), CustomVertex.PositionNormalTextured())
        Dim i As Integer
        Dim nx As Single
        Dim ny As Single
        Dim nz As Single
        For i = 0 To num_verts(model) - 1
            ' Positions are multiplied by the zoom factor here, which is why zooming reloads the
            ' model.
            v(i).X = vertex_data(model, i).x * scaleConst
            v(i).Y = vertex_data(model, i).y * scaleConst
            v(i).Z = vertex_data(model, i).z * scaleConst
            Dim tu As Single
            Dim tv As Single
            tu = vertex_data(model, i).u
            tv = vertex_data(model, i).v
            If reCalc = True Then
                tu = vertex_data(model, i).u / 32767 * header.uScale
                tv = vertex_data(model, i).v / 32767 * header.vScale
            End If
            v(i).Tu = tu
            v(i).Tv = tv
            If reCalc = True Then
                Dim temp1 As Long
                Dim temp2 As Long
                Dim temp3 As Long
                temp1 = (vertex_data(model, i).unknown(1) And eMasks.Mask11)
                temp2 = (vertex_data(model, i).unknown(1) >> eMasks.YRShift And eMasks.Mask11)
                temp3 = (vertex_data(model, i).unknown(1) >> eMasks.ZRShift And eMasks.Mask10)
                If (temp1 And eMasks.SignMask11) Then
                    temp1 = -((Not temp1 And eMasks.Mask11) * 2 + 1)
                Else
                    temp1 = (temp1 * 2 + 1)
                End If
                If (temp2 And eMasks.SignMask11) Then
                    temp2 = -((Not temp2 And eMasks.Mask11) * 2 + 1)
                Else
                    temp2 = (temp2 * 2 + 1)
                End If
                If (temp3 And eMasks.SignMask10) Then
                    temp3 = -((Not temp3 And eMasks.Mask10) * 2 + 1)
                Else
                    temp3 = (temp3 * 2 + 1)
                End If
                nx = temp1 / eMasks.Max11
                ny = temp2 / eMasks.Max11
                nz = temp3 / eMasks.Max10
                v(i).Nx = nx * scaleConst
                v(i).Ny = ny * scaleConst
                v(i).Nz = nz * scaleConst
            Else
                v(i).Nx = vertex_data(model, i).nx
                v(i).Ny = vertex_data(model, i).ny
                v(i).Nz = vertex_data(model, i).nz
            End If
        Next i
        vertexBuffer.Unlock()
        Dim t() As Short
        ' The array allocated here is replaced by the one that Lock returns.
        ReDim t(num_indices(model))
        t = indexBuffer.Lock(0, 0)
        For i = 0 To num_indices(model) - 1
            t(i) = index_data(model, i)
        Next i
        indexBuffer.Unlock()
        Dim br As New BinaryReader(New FileStream(map.MapFile, FileMode.Open))
        ' render_data is indexed by the first subobject's number field, and map.LocateByID turns
        ' its id into a tag index. GetBitmap then returns the first bitmap tag that the tag's meta
        ' refers to, or 0 when none is found.
        Dim bitmMap As Integer = GetBitmap(map.LocateByID(render_data(data_entry_data(model, 0).number).id), br)
        br.BaseStream.Close()
        br.Close()
        br = Nothing

        Dim bitmExtr As BitmMeta

        ' MapVersion 7 maps pass "bitmaps.map" to BitmMeta; other maps pass an empty string.
        bitmExtr = New BitmMeta(map, bitmMap, IIf(map.MapVersion = 7, "bitmaps.map", ""))
        bitmExtr.ExtractDDS(map, 1, Application.StartupPath & "\temp")
        bitmExtr = Nothing
        ' The previous texture is released before the new file is loaded; the file name read here
        ' must match what ExtractDDS writes for index 1 under the "temp" base name.
        If texture IsNot Nothing Then texture.Dispose()
        texture = TextureLoader.FromFile(device, Application.StartupPath & "\temp.1.dds")

        Return
    End Sub

    ''' <summary>
    ''' Creates the Direct3D device on PictureBox1 once; later calls keep the existing device. On
    ''' failure, a message is shown and device stays Nothing, so LoadModel and Render do nothing.
    ''' </summary>
    Public Sub SetupDX()
        If device Is Nothing Then
            Try

                Dim dxPresentInfo As New PresentParameters()
                dxPresentInfo.Windowed = True
                dxPresentInfo.SwapEffect = SwapEffect.Discard
                dxPresentInfo.EnableAutoDepthStencil = True

                ' A 16-bit depth buffer is created with the back buffer so that ZBufferEnable
                ' below has a buffer to test against.
                dxPresentInfo.AutoDepthStencilFormat = DepthFormat.D16
                device = New Device(0, DeviceType.Hardware, PictureBox1, CreateFlags.SoftwareVertexProcessing, dxPresentInfo)
                ' Culling is off, so every triangle is drawn whatever its winding.
                device.RenderState.CullMode = Cull.None
                device.RenderState.ZBufferEnable = True
                device.RenderState.Lighting = False
            Catch ex As DirectXException

                MsgBox("error")
                Exit Sub
            End Try
        End If
    End Sub
#End Region
#Region "Import and Export"
#Region "Exporting Single Model"
    ''' <summary>
    ''' Asks whether to keep zero-area faces, finds the first selected row, and asks for a file name
    ''' before exporting that row.
    ''' </summary>
    Private Sub btnExportSingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportSingle.Click
        If MessageBox.Show("Export triangles with zero surface area?" & vbCrLf & "(This allows better importing back into" & vbCrLf & "program, but makes some editing difficult.)" & vbCrLf & "This should always be done if you plan on ever importing this model," & vbCrLf & "the only reason not to do this would be if model was only for show," & vbCrLf & "and even then, the zero surface triangles make no difference" & vbCrLf & "in the textured or solid renderings of this model.", "HMT", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            exportZeroSA = True
        Else
            exportZeroSA = False
        End If
        Dim i As Integer
        Dim model As Integer
        For i = 0 To ListBox1.Items.Count - 1
            If ListBox1.GetSelected(i) = True Then
                model = i
                Exit For
            End If
        Next i
        ' When no row is selected, the loop ends with i equal to the row count.
        If i = ListBox1.Items.Count Then
            MsgBox("Select a model to export from the list.")
            Exit Sub
        End If
        Dim strFileName As String
        SaveFileDialog.AddExtension = True
        SaveFileDialog.DefaultExt = "*.obj"
        SaveFileDialog.Filter = "Wavefront Model .obj (*.obj)|*.obj"
        ' The row label, with its name, bracketed number and counts, is offered as the file name.
        SaveFileDialog.FileName = ListBox1.Items(i)
        If Not SaveFileDialog.ShowDialog() = DialogResult.Cancel Then
            strFileName = SaveFileDialog.FileName
            ExportModel(strFileName, model)
            MsgBox("Saved to " & strFileName)
        End If
    End Sub
#End Region
    Private Sub XBar_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles XBar.Scroll
        If modelSelected() = True Then Render()
    End Sub
#Region "Importing Single Model"
    ''' <summary>
    ''' True when any ListBox1 row is selected; the scroll handlers use it to avoid drawing before a
    ''' model has been chosen.
    ''' </summary>
    Public Function modelSelected() As Boolean
        Dim i As Integer
        For i = 0 To ListBox1.Items.Count - 1
            If ListBox1.GetSelected(i) = True Then
                Return True
            End If
        Next i
        Return False
    End Function
    ''' <summary>
    ''' Records the first selected row as renderModel, refreshes the zoom factor, and rebuilds the
    ''' buffers with decoded values before drawing.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim i As Integer
        For i = 0 To ListBox1.Items.Count - 1
            If ListBox1.GetSelected(i) = True Then
                renderModel = i
                Exit For
            End If
        Next i
        If i = ListBox1.Items.Count Then
            Exit Sub
        End If
        scaleConst = ZoomBar.Value / 50
        LoadModel(renderModel, True)
        Render()
    End Sub
    Private Sub PictureBox1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown

    End Sub

#End Region
#Region "Make Triangle Strip"
    ''' <summary>
    ''' Rebuilds triangle strips from the face list in tempIndex and checks them against model's
    ''' limits. Starting from the first face, it repeatedly appends an unused face that continues
    ''' the last edge; failing that, it joins a face that starts at the last point by repeating an
    ''' index; failing that, it starts a new strip and records its start in objstart. It returns the
    ''' total strip length, or shows a message and returns 0 when the strips need more indices than
    ''' the model holds, more subobjects, or more indices in one subobject than that subobject had.
    ''' </summary>
    Public Function MakeTriangleStrip(ByVal model As Integer) As Integer

        Dim lastX As Integer
        Dim lastY As Integer

        Dim ii As Integer
        Dim i As Integer
        ' Index of the last face; 9 corners give faces 0 to 2.
        Dim lastTri As Object = iCount \ 3 - 1
        Dim indices(lastTri, 2) As Integer
        Dim used(lastTri) As Boolean
        ' Each face adds at most three indices, so (faces) * 3 slots always suffice.
        ReDim tristrip((lastTri + 1) * 3)
        ReDim objstart(lastTri + 2)
        Dim totIndi As Integer
        Dim MaxIndex As Integer


        For ii = 0 To iCount - 3 Step 3
            For i = 0 To 2
                indices(ii \ 3, i) = tempIndex(ii + i)
            Next i
        Next ii
        For ii = 0 To lastTri
            used(ii) = False
        Next ii
        ' The first face always opens strip 1 at position 0; lastY and lastX hold the last two
        ' indices of the strip.
        subobjs = 1
        tristrip(0) = CType(indices(0, 0), Short)
        tristrip(1) = CType(indices(0, 1), Short)
        tristrip(2) = CType(indices(0, 2), Short)
        lastY = tristrip(1)
        lastX = tristrip(2)
        totIndi = 3
        objstart(1) = 0
        used(0) = True
        Do

            'Look for a triangle that shares last edge
            For ii = 0 To lastTri
                If used(ii) = False Then
                    ' A face continues the strip when its first two corners are the strip's last
                    ' two indices, and only its third corner is appended. After a, b, c, the face
                    ' (b, c, d) appends d.
                    If indices(ii, 0) = lastY AndAlso indices(ii, 1) = lastX Then
                        tristrip(totIndi) = CType(indices(ii, 2), Short)
                        lastX = tristrip(totIndi)
                        lastY = tristrip(totIndi - 1)
                        totIndi += 1
                        used(ii) = True
                    End If
                End If
            Next ii

            'Look for a triangle that shares last point
            For ii = 0 To lastTri
                If used(ii) = False Then

                    ' A face that starts at the strip's last index is joined by repeating that
                    ' index. Strip ..., c, d followed by face (d, e, f) becomes ..., c, d, d, e,
                    ' f, where (c, d, d) and (d, d, e) have zero area and (d, e, f) is the face
                    ' itself.
                    If indices(ii, 0) = lastX Then
                        tristrip(totIndi + 0) = CType(lastX, Short)
                        tristrip(totIndi + 1) = CType(indices(ii, 1), Short)
                        tristrip(totIndi + 2) = CType(indices(ii, 2), Short)
                        lastX = indices(ii, 2)
                        lastY = indices(ii, 1)
                        totIndi += 3
                        used(ii) = True
                        ' After any append, the search restarts from the edge rule, so continuing
                        ' the strip always takes priority over opening a new one.
                        GoTo ContinueWhile
                    End If
                End If
            Next ii

            'If code reaches this point, then a new Triangle Strip needs to be created
            For ii = 0 To lastTri
                ' No face continues the current strip, so the next unused face opens a new one.
                If used(ii) = False Then
                    tristrip(totIndi + 0) = CType(indices(ii, 0), Short)
                    tristrip(totIndi + 1) = CType(indices(ii, 1), Short)
                    tristrip(totIndi + 2) = CType(indices(ii, 2), Short)
                    lastX = tristrip(totIndi + 2)
                    lastY = tristrip(totIndi + 1)
                    subobjs += 1
                    objstart(subobjs) = totIndi
                    totIndi += 3
                    used(ii) = True
                    GoTo ContinueWhile
                End If
            Next ii
            ' Reached only when every face is used.
            Exit Do
ContinueWhile:
        Loop
        ' MaxIndex totals the index capacity of the model's existing subobjects.
        For i = 0 To data_entries(model).subobj_count
            MaxIndex += data_entry_data(model, i).index_count
        Next i
        ' A closing sentinel, so the last strip's length can be found the same way as the others.
        objstart(subobjs + 1) = totIndi
        If totIndi > MaxIndex Then
            MessageBox.Show("Error: Can't inject. Indice problem." & vbCrLf & "Maximum indices allowed for this model: " & MaxIndex & "." & vbCrLf & "Your model has: " & totIndi, "HMT", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        ElseIf subobjs > data_entries(model).subobj_count Then
            MessageBox.Show("Error: Can't inject. Subobject problem." & vbCrLf & "Maximum subobjects allowed for this model: " & data_entries(model).subobj_count & "." & vbCrLf & "Your model broke into: " & subobjs, "HMT", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If
        ' Strip i + 1 must fit in subobject i. With objstart values 0, 10, 16, strip 1 has 10
        ' indices and strip 2 has 6.
        For i = 0 To subobjs - 1
            If objstart(i + 2) - objstart(i + 1) > data_entry_data(model, i).index_count Then
                MessageBox.Show("Error: Can't inject. Indice and subobject problem." & vbCrLf & "Maximum indices allowed for subobject " & i & ": " & data_entry_data(model, i).index_count & "." & vbCrLf & "Your model's subobject " & i & " contains: " & objstart(i + 2) - objstart(i + 1), "HMT", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return 0
            End If
        Next i
        Return totIndi
    End Function
#End Region
    ''' <summary>
    ''' Finds the first selected row, asks for an OBJ file, and imports it over that model.
    ''' </summary>
    Private Sub btnInject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInject.Click
        Dim i As Integer
        Dim model As Integer
        For i = 0 To ListBox1.Items.Count - 1
            If ListBox1.GetSelected(i) = True Then
                model = i
                Exit For
            End If
        Next i
        If i = ListBox1.Items.Count Then
            MsgBox("Select a model to overwrite.")
            Exit Sub
        End If
        Dim strFileName As String

        OpenFileDialog.AddExtension = True
        OpenFileDialog.DefaultExt = "*.obj"
        OpenFileDialog.Filter = "Wavefront Model .obj (*.obj)|*.obj"
        OpenFileDialog.FileName = ListBox1.Items(i)
        If Not OpenFileDialog.ShowDialog = DialogResult.Cancel Then
            strFileName = OpenFileDialog.FileName
            ImportModel(strFileName, model)
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Counts the distinct vertices of each strip as SaveModel does, but stores strip s + 1 at
    ''' vert_count(s). It sets index_count(h) to objstart(h + 2) - 1 before copying the counts into
    ''' a data entry.
    ''' </summary>
    Sub OverWriteIndices()
        Dim s, h, k As Object
        Dim foundVertex(5000) As Boolean
        Dim vert_offset(subobjs) As Long
        Dim index_offset(subobjs) As Long
        Dim index_count(subobjs) As Short
        Dim vert_count(subobjs) As Short
        Dim e As Object

        For s = 0 To subobjs - 1
            For h = 0 To 5000
                foundVertex(h) = False
            Next h
            For h = objstart(s + 1) To objstart(s + 2)
                If Not foundVertex(tristrip(h)) Then
                    vert_count(s) += 1
                    foundVertex(tristrip(h)) = True
                End If
            Next h
            vert_count(s) -= 1
        Next s
        For s = 0 To vCount
            For h = 0 To subobjs - 1
                If s = vert_count(h) Then
                End If
            Next h
        Next s
        For h = 0 To subobjs - 1
            index_count(h) = objstart(h + 2) - 1
        Next h
        Dim index_ptr As Object = 1
        For s = 0 To iCount
            For h = 0 To subobjs - 1
                If s = index_count(h) And Not s = 0 Then

                    index_ptr = 1
                    For k = 0 To h
                        index_ptr += vert_count(k)
                    Next k

                End If
            Next h
        Next s
        data_entries(e).subobj_count = subobjs
        For h = 0 To subobjs
            data_entry_data(e, h).index_offset = index_offset(h)
            data_entry_data(e, h).vertex_offset = vert_offset(h)
            data_entry_data(e, h).index_count = index_count(h)
            data_entry_data(e, h).vertex_count = vert_count(h)
        Next h

    End Sub

#Region "Other Controls"

    ''' <summary>
    ''' Asks whether to keep zero-area faces, then exports every row to the chosen folder, using the
    ''' row label as the file name.
    ''' </summary>
    Private Sub btnExportAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportAll.Click
        If MessageBox.Show("Export triangles with zero surface area?" & vbCrLf & "(This allows better importing back into" & vbCrLf & "program, but makes some editing difficult.)" & vbCrLf & "This should always be done if you plan on ever importing this model," & vbCrLf & "the only reason not to do this would be if model was only for show," & vbCrLf & "and even then, the zero surface triangles make no difference" & vbCrLf & "in the textured or solid renderings of this model.", "HMT", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            exportZeroSA = True
        Else
            exportZeroSA = False
        End If
        Dim i As Integer
        Dim foldName As String
        Dim exported As String
        If FolderBrowserDialog1.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If
        foldName = FolderBrowserDialog1.SelectedPath
        ' Makes sure a separator sits between the folder and the file name.
        If Not foldName.EndsWith("\") Then foldName &= "\"
        For i = 0 To ListBox1.Items.Count - 1
            ExportModel(foldName & ListBox1.Items(i), i)
            exported &= vbCrLf & foldName & ListBox1.Items(i)
        Next i
        MessageBox.Show("Successfully exported the following files:" & vbCrLf & exported, "HMT", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' The rotation bars only need a redraw, since Render reads their values directly.
    ''' </summary>
    Private Sub YBar_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles YBar.Scroll
        If modelSelected() = True Then Render()
    End Sub

    Private Sub ZBar_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles ZBar.Scroll
        If modelSelected() = True Then Render()
    End Sub

    ''' <summary>
    ''' Zoom is baked into the vertex positions, so the buffers are rebuilt before drawing.
    ''' </summary>
    Private Sub ZoomBar_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles ZoomBar.Scroll
        If modelSelected() = True Then
            If sender Is ZoomBar Then
                scaleConst = ZoomBar.Value / 50
                LoadModel(renderModel, True)
            End If
            Render()
        End If
    End Sub

#End Region
#Region "Mouse Controlled Camera"
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub
    ''' <summary>
    ''' The right button recentres the camera target. The left button moves the target by 0.01 on
    ''' each mouse move, in a direction set by the quadrant around the picture centre that the
    ''' cursor is in; for the upper left, camX rises and camY falls. A steady drag therefore keeps
    ''' moving the target, while a cursor exactly on a centre line leaves it unchanged.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        If e.Button = MouseButtons.Right Then
            camX = 0
            camY = 0
            Render()
        End If
        oldX = PictureBox1.Width / 2
        oldY = PictureBox1.Height / 2
        newX = e.X
        newY = e.Y
        If e.Button = MouseButtons.Left Then
            If newX < oldX And newY < oldY Then
                camX += 0.01
                camY -= 0.01
            ElseIf newX > oldX And newY > oldY Then
                camY += 0.01
                camX -= 0.01
            ElseIf newX < oldX And newY > oldY Then
                camY += 0.01
                camX += 0.01
            ElseIf newX > oldX And newY < oldY Then
                camY -= 0.01
                camX -= 0.01
            End If
            Render()
        End If
    End Sub
    ''' <summary>
    ''' Maps the cursor to a rotation as on a virtual trackball of radius fTrackBallRadius. The
    ''' point is placed on a sphere near the centre and on a hyperbola further out, and the rotation
    ''' turns the reference point (0, 0, r) toward it. With r = 1 and the cursor halfway from the
    ''' centre to the right edge, x = 0.5, z = 0.866 and t = 0.259, so the angle is 2 * asin(t),
    ''' about 30 degrees.
    ''' </summary>
    Public Function GetRotationFromCursor(ByVal control As Object, ByVal fTrackBallRadius As Single) As Microsoft.DirectX.Quaternion
        Dim mouse As System.Drawing.Point = System.Windows.Forms.Cursor.Position
        Dim client As System.Drawing.Rectangle = control.ClientRectangle
        Dim angle As Single

        mouse = control.PointToClient(mouse)
        '   Turn the point into between -1 and 1 (unit length) with
        '   (0,0) being the center of the sphere.
        Dim x As Single = 2.0F * mouse.X / (client.Right - client.Left) - 1.0F
        ' Screen y grows downward and is not flipped, so a cursor above the centre gives a
        ' negative y.
        Dim y As Single = 2.0F * mouse.Y / (client.Bottom - client.Top) - 1.0F

        ' Initialize to identity
        If x = 0 And y = 0 Then
            Return New Quaternion(0, 0, 0, 1)
        Else
            'Compute the length of the vector to the point from the center
            Dim dist As Single = CType(System.Math.Sqrt(x * x + y * y), Single)
            Dim z As Single

            ' Below r / √2 the point lies on the sphere, and beyond it on the hyperbola r² / (2 ·
            ' dist). Both give z = r / √2 at that distance, so z changes smoothly across the
            ' switch.
            If dist < fTrackBallRadius * 0.7071067811865475 Then
                z = CType(System.Math.Sqrt(fTrackBallRadius * fTrackBallRadius - dist * dist), Single)
            Else

                z = fTrackBallRadius * fTrackBallRadius / (2 * dist)
            End If
            Dim vecCursor As New Vector3(x, y, z)
            Dim VecReference As New Vector3(0.0F, 0.0F, fTrackBallRadius)


            ' The rotation axis is perpendicular to both points, and their order sets the
            ' direction of the turn.
            Dim dir As Vector3 = Vector3.Cross(vecCursor, VecReference)
            'Compute the angle


            Dim t As Single = Vector3.Length(Vector3.Subtract(VecReference, vecCursor)) / (2.0F * fTrackBallRadius)

            ' Restrain t value to the domain [-1,1]
            If t > 1.0 Then t = 1.0
            If t < -1.0 Then t = -1.0
            angle = 2.0F * CType(System.Math.Asin(t), Single)
            Return Quaternion.RotationAxis(dir, angle)
        End If
    End Function
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Render()
    End Sub
    Private Sub PictureBox1_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseWheel
        System.Diagnostics.Debug.WriteLine(e.Delta)
        GetRotationFromCursor(PictureBox1, 1)
    End Sub
#End Region

#Region "Main Form"

    ''' <summary>
    ''' Attachment point record of 64 bytes: a 32-char name, five unknown Int32 values, one more
    ''' Int32, a pointer to its 32-byte data, and a final Int32.
    ''' </summary>
    Public Structure MODEL_ATTACHMENT_T
        Dim name As String
        Dim unknown() As Integer
        Dim unknown1 As Integer
        Dim dataptr As Integer
        Dim unknown2 As Integer

        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(5)
            Dim i As Integer

            ' ReadChars decodes with the reader's encoding, so the 32 characters take exactly 32
            ' bytes only when each one is single-byte.
            name = New String(br.ReadChars(32))
            For i = 0 To 4
                unknown(i) = br.ReadInt32
            Next i
            unknown1 = br.ReadInt32
            dataptr = br.ReadInt32
            unknown2 = br.ReadInt32
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            Dim blank As Byte = 0
            For i = 0 To 31
                ' Null characters are written as zero bytes and all others through the writer's
                ' encoding; name must have at least 32 characters, as readstruct produces.
                If name(i) = Nothing Then
                    bw.Write(blank)
                Else
                    bw.Write(name(i))
                End If
            Next i
            For i = 0 To 4
                bw.Write(unknown(i))
            Next i
            bw.Write(unknown1)
            bw.Write(dataptr)
            bw.Write(unknown2)
        End Sub
    End Structure
    ''' <summary>
    ''' Eight singles (32 bytes), reached through an attachment's dataptr.
    ''' </summary>
    Public Structure MODEL_ATTACHMENT_DATA_T
        Dim unknown() As Single
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(8)
            Dim i As Integer
            For i = 0 To 7
                unknown(i) = br.ReadSingle
            Next i
        End Sub

        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer

            For i = 0 To 7
                bw.Write(unknown(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Bone record of 156 bytes: a 32-byte name, an Int32, the parent as an Int16, another Int16,
    ''' 26 singles, and a final x, y, z.
    ''' </summary>
    Public Structure MODEL_BONE_T
        Dim name As String
        Dim unknown1 As Integer
        Dim parent As Short
        Dim unknown2 As Short
        Dim unknown() As Single
        Dim x As Single
        Dim y As Single
        Dim z As Single
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(26)
            Dim b(33) As Char
            Dim i As Integer
            For i = 0 To 31
                ' Each byte becomes one char, nulls included, so name always holds exactly 32
                ' characters.
                name = name & Chr(br.ReadByte)
            Next i
            unknown1 = br.ReadInt32
            parent = br.ReadInt16
            unknown2 = br.ReadInt16
            For i = 0 To 25
                unknown(i) = br.ReadSingle
            Next i
            x = br.ReadSingle
            y = br.ReadSingle
            z = br.ReadSingle
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            Dim blank As Byte = 0
            For i = 0 To 31
                ' Positions past the end of the name are padded with zero bytes, so names shorter
                ' than 32 characters still fill the 32-byte field.
                If i >= name.Length Then
                    bw.Write(blank)
                Else
                    bw.Write(name(i))
                End If
            Next i
            bw.Write(unknown1)
            bw.Write(parent)
            bw.Write(unknown2)
            For i = 0 To 25
                bw.Write(unknown(i))
            Next i
            bw.Write(x)
            bw.Write(y)
            bw.Write(z)
        End Sub
    End Structure
    ''' <summary>
    ''' Model info record of 76 bytes: a 32-byte name, eight Int32 values, then the count of and
    ''' pointer to its 88-byte MODEL_INFO_DATA_T records, and one more Int32.
    ''' </summary>
    Public Structure MODEL_INFO_T
        Dim name As String
        Dim unknown() As Integer
        Dim count As Integer
        Dim offset As Integer
        Dim unknown1 As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(8)
            Dim i As Integer
            For i = 0 To 31
                name = name & Chr(br.ReadByte)
            Next i
            For i = 0 To 7
                unknown(i) = br.ReadInt32
            Next i
            count = br.ReadInt32
            offset = br.ReadInt32
            unknown1 = br.ReadInt32
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            Dim zero As Byte = 0
            For i = 0 To 31
                If i >= name.Length Then
                    bw.Write(zero)
                Else
                    bw.Write(name(i))
                End If
            Next i
            For i = 0 To 7
                bw.Write(unknown(i))
            Next i
            bw.Write(count)
            bw.Write(offset)
            bw.Write(unknown1)
        End Sub
    End Structure
    ''' <summary>
    ''' An 88-byte record: a 32-char name and fourteen Int32 values.
    ''' </summary>
    Public Structure MODEL_INFO_DATA_T
        Dim name As String
        Dim unknown() As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(14)
            Dim i As Integer
            name = New String(br.ReadChars(32))
            For i = 0 To 13
                unknown(i) = br.ReadInt32
            Next i
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            Dim zero As Byte = 0
            For i = 0 To 31
                If i >= name.Length Then
                    bw.Write(zero)
                Else
                    bw.Write(name(i))
                End If
            Next i
            For i = 0 To 13
                bw.Write(unknown(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Nine Int32 values (36 bytes) that lie just before the model data entries.
    ''' </summary>
    Public Structure MODEL_DATA_T
        Dim zeros() As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim zeros(9)
            Dim i As Integer
            For i = 0 To 8
                zeros(i) = br.ReadInt32
            Next i
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer

            For i = 0 To 8
                bw.Write(zeros(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Model data entry of 48 bytes: how many subobject records it has and a pointer to them, then
    ''' ten more Int32 values.
    ''' </summary>
    Public Structure MODEL_DATA_ENTRY_T
        Dim subobj_count As Integer
        Dim offset As Integer
        Dim zeros() As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim zeros(10)
            Dim i As Integer
            subobj_count = br.ReadInt32
            offset = br.ReadInt32
            For i = 0 To 9

                zeros(i) = br.ReadInt32

            Next i
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer

            bw.Write(subobj_count)
            bw.Write(offset)
            For i = 0 To 9
                bw.Write(zeros(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Subobject record, 104 bytes in the standard layout and 132 in the pc layout, which adds
    ''' seven Int32 values at the end. It locates the subobject's strip indices and vertices.
    ''' </summary>
    Public Structure MODEL_DATA_ENTRY_DATA_T
        Dim StartingOffset As Integer
        Dim zero As Integer
        Dim number As Short
        Dim oheckseffeffeffeff As Short
        Dim unknown() As Integer
        Dim zeros() As Integer
        Dim one As Integer
        Dim index_count As Integer
        Dim index_offset As Long
        Dim unknown1_offset As Integer
        Dim unknown1_count As Integer
        Dim vertex_count As Integer
        Dim unknown2() As Integer
        Dim vertex_offset As Long
        Dim zeros2() As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(6)
            ReDim zeros(9)
            ReDim unknown2(2)
            ' File position of the record, kept for ExportRawModel; readstructpc does not set it.
            StartingOffset = br.BaseStream.Position
            zero = br.ReadInt32
            number = br.ReadInt16
            oheckseffeffeffeff = br.ReadInt16
            Dim i As Integer
            For i = 0 To 5
                unknown(i) = br.ReadInt32
            Next i
            For i = 0 To 8
                zeros(i) = br.ReadInt32
            Next i
            one = br.ReadInt32
            ' The stored value is the strip's triangle count, and adding 2 gives the number of
            ' indices, since a strip of n indices draws n - 2 triangles. A stored 10 means 12
            ' indices are read, and Render passes 10 back as the primitive count.
            index_count = br.ReadInt32 + 2
            index_offset = br.ReadInt32
            unknown1_offset = br.ReadInt32
            unknown1_count = br.ReadInt32
            vertex_count = br.ReadInt32
            ' unknown2(0) is never filled; the two values go to indices 1 and 2.
            unknown2(1) = br.ReadInt32
            unknown2(2) = br.ReadInt32
            vertex_offset = br.ReadInt32
        End Sub
        Sub readstructpc(ByRef br As BinaryReader)
            ReDim unknown(6)
            ReDim zeros(9)
            ReDim unknown2(2)
            ReDim zeros2(7)
            zero = br.ReadInt32
            number = br.ReadInt16
            oheckseffeffeffeff = br.ReadInt16
            Dim i As Integer
            For i = 0 To 5
                unknown(i) = br.ReadInt32
            Next i
            For i = 0 To 8
                zeros(i) = br.ReadInt32
            Next i
            one = br.ReadInt32
            index_count = br.ReadInt32 + 2
            index_offset = br.ReadInt32
            unknown1_offset = br.ReadInt32
            unknown1_count = br.ReadInt32
            vertex_count = br.ReadInt32
            unknown2(1) = br.ReadInt32
            unknown2(2) = br.ReadInt32
            vertex_offset = br.ReadInt32
            For i = 0 To 6
                zeros2(i) = br.ReadInt32
            Next i
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            bw.Write(zero)
            bw.Write(number)
            bw.Write(oheckseffeffeffeff)
            Dim i As Integer
            For i = 0 To 5
                bw.Write(unknown(i))
            Next i
            For i = 0 To 8
                bw.Write(zeros(i))
            Next i
            bw.Write(one)
            bw.Write(index_count - 2)
            ' index_offset is a Long, so it passes through Hex and Val into the Integer i and is
            ' written as 4 bytes, keeping the record at 104 bytes.
            i = Val("&H" & Hex(index_offset))
            bw.Write(i)
            bw.Write(unknown1_offset)
            bw.Write(unknown1_count)
            bw.Write(vertex_count)
            bw.Write(unknown2(1))
            bw.Write(unknown2(2))
            i = Val("&H" & Hex(vertex_offset))
            bw.Write(i)
        End Sub
        Sub writestructpc(ByRef bw As BinaryWriter)
            bw.Write(zero)
            bw.Write(number)
            bw.Write(oheckseffeffeffeff)
            Dim i As Integer
            For i = 0 To 5
                bw.Write(unknown(i))
            Next i
            For i = 0 To 8
                bw.Write(zeros(i))
            Next i
            bw.Write(one)
            bw.Write(index_count - 2)
            i = Val("&H" & Hex(index_offset))
            bw.Write(i)
            bw.Write(unknown1_offset)
            bw.Write(unknown1_count)
            bw.Write(vertex_count)
            bw.Write(unknown2(1))
            bw.Write(unknown2(2))
            i = Val("&H" & Hex(vertex_offset))
            bw.Write(i)
            ' The seven trailing values bring the pc record to 132 bytes.
            For i = 0 To 6
                bw.Write(zeros2(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Eight-byte record reached through a subobject's vertex_offset on maps other than MapVersion
    ''' 7; its offset points at the vertex block.
    ''' </summary>
    Public Structure MODEL_VERTEX_OFFSET_DATA_T
        Dim unknown As Integer
        Dim offset As Long
        Sub readstruct(ByRef br As BinaryReader)
            unknown = br.ReadInt32
            offset = br.ReadInt32
        End Sub

        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            bw.Write(unknown)
            ' Converted to a 4-byte Integer so that the record stays 8 bytes long.
            i = Val("&H" & Hex(offset))
            bw.Write(i)
        End Sub
    End Structure
    ''' <summary>
    ''' Vertex record, 32 bytes in the standard layout and 68 in the pc layout. unknown(1) holds the
    ''' packed normal that is decoded with eMasks, and u and v are 16-bit texture values scaled by
    ''' 32767. nx, ny and nz are not part of either layout; only ImportModel fills them.
    ''' </summary>
    Public Structure MODEL_VERTEX_DATA_T
        Dim x As Single
        Dim y As Single
        Dim z As Single
        Dim unknown() As Integer
        Dim u As Short
        Dim v As Short
        Dim unknown1() As Integer
        Dim nx As Single
        Dim ny As Single
        Dim nz As Single
        ''' <summary>
        ''' Sizes the arrays for vertices that are built in memory rather than read, so that the
        ''' write methods can use them.
        ''' </summary>
        Public Sub init()
            ReDim unknown(3), unknown1(10)
        End Sub
        Sub readstruct(ByRef br As BinaryReader)
            ReDim unknown(3), unknown1(10)
            x = br.ReadSingle
            y = br.ReadSingle
            z = br.ReadSingle
            Dim i As Integer
            For i = 0 To 2
                unknown(i) = br.ReadInt32
            Next i
            u = br.ReadInt16
            v = br.ReadInt16
            ' The standard layout ends with one Int32, kept in unknown1(1); the pc layout keeps
            ' ten, in unknown1(0) to unknown1(9).
            unknown1(1) = br.ReadInt32
        End Sub

        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer
            bw.Write(x)
            bw.Write(y)
            bw.Write(z)
            For i = 0 To 2
                bw.Write(unknown(i))
            Next i
            bw.Write(u)
            bw.Write(v)
            bw.Write(unknown1(1))
        End Sub
        Sub readstructpc(ByRef br As BinaryReader)
            ReDim unknown(3), unknown1(10)
            Dim i As Integer
            x = br.ReadSingle
            y = br.ReadSingle
            z = br.ReadSingle
            For i = 0 To 2
                unknown(i) = br.ReadInt32
            Next i
            u = br.ReadInt16
            v = br.ReadInt16
            For i = 0 To 9
                unknown1(i) = br.ReadInt32
            Next i
        End Sub

        Sub writestructpc(ByRef bw As BinaryWriter)
            Dim i As Integer
            bw.Write(x)
            bw.Write(y)
            bw.Write(z)
            For i = 0 To 2
                bw.Write(unknown(i))
            Next i
            bw.Write(u)
            bw.Write(v)
            For i = 0 To 9
                bw.Write(unknown1(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Render data record of 32 bytes; id is the tag identifier that LoadModel passes to
    ''' map.LocateByID to find the texture source.
    ''' </summary>
    Public Structure MODEL_RENDER_DATA_T
        Dim tag As Integer
        Dim offset As Integer
        Dim zero As Integer
        Dim id As Integer
        Dim morezeros() As Integer
        Sub readstruct(ByRef br As BinaryReader)
            ReDim morezeros(4)
            tag = br.ReadInt32 'this should be "hsm "
            offset = br.ReadInt32
            zero = br.ReadInt32
            id = br.ReadInt32
            Dim i As Integer
            For i = 0 To 3
                morezeros(i) = br.ReadInt32
            Next i
        End Sub
        Sub writestruct(ByRef bw As BinaryWriter)
            Dim i As Integer

            bw.Write(tag)
            bw.Write(offset)
            bw.Write(zero)
            bw.Write(id)
            For i = 0 To 3
                bw.Write(morezeros(i))
            Next i
        End Sub
    End Structure
    ''' <summary>
    ''' Bit layout of the packed normal: 11-bit x and y fields with sign bit &amp;H400, and a 10-bit
    ''' z field at bit 22 with sign bit &amp;H200. The Max values equal the field masks and scale
    ''' the decoded odd integers into the range -1 to 1.
    ''' </summary>
    Enum eMasks
        Mask11 = &H7FF
        Mask10 = &H3FF
        YRShift = 11
        ZRShift = 22
        SignMask11 = &H400
        SignMask10 = &H200
        Max11 = &H7FF
        Max10 = &H3FF
    End Enum
#End Region
#Region "Get Bitmap Reference"
    ''' <summary>
    ''' Scans the meta of tag intID as Int32 values and returns the tag index of the first value
    ''' that meets all of these tests: it is not 0, -1 or &amp;HCACACACA; it is not an address
    ''' inside the map; it is a known tag identifier; and it belongs to a "bitm" tag. Returns 0 when
    ''' no value qualifies or when MetaSize is negative.
    ''' </summary>
    Function GetBitmap(ByVal intID As Integer, ByVal BR As BinaryReader) As Integer
        '### modified from bitmapmeta
        Dim Ints() As String
        Dim tempInt As String
        Dim i As Integer
        Dim BitmapID As Integer
        If map.Tags(intID).MetaSize < 0 Then Exit Function
        ' The meta size in bytes divided by 4 gives the number of Int32 values read.
        GetInts(map.Tags(intID).MetaOffset, map.Tags(intID).MetaSize / 4, Ints, BR)
        For Each tempInt In Ints
            ' GetInts stores the values as strings, so each one is converted back before testing.
            i = CInt(tempInt)
            If Not i = 0 And Not i = -1 And Not i = &HCACACACA Then
                If Not IsOffset(i) Then
                    If IsID(i) Then
                        Dim s As Long
                        s = CLng(tempInt)
                        If map.Tags(map.LocateByID(s)).TagType1 = "bitm" Then
                            BitmapID = map.LocateByID(s)
                            Exit For
                        End If
                    End If
                End If
            End If
            ' Keeps the window responsive during a long scan, which means other events can run at
            ' this point.
            Application.DoEvents()
        Next
        Erase Ints
        Return BitmapID
    End Function
    ''' <summary>
    ''' True when Tag equals one of the listed four-character tag classes; every comparison still
    ''' runs after a match.
    ''' </summary>
    Function IsTag(ByVal Tag As Object) As Boolean
        Dim tempBool As Boolean = False
        Application.DoEvents()
        If Tag = "bitm" Then tempBool = True
        If Tag = "snd!" Then tempBool = True
        If Tag = "lsnd" Then tempBool = True
        If Tag = "weap" Then tempBool = True
        If Tag = "vehi" Then tempBool = True
        If Tag = "mode" Then tempBool = True
        If Tag = "mod2" Then tempBool = True
        If Tag = "proj" Then tempBool = True
        If Tag = "lens" Then tempBool = True
        If Tag = "scnr" Then tempBool = True
        If Tag = "ssce" Then tempBool = True
        If Tag = "snde" Then tempBool = True


        If Tag = "obje" Then tempBool = True
        If Tag = "unit" Then tempBool = True
        If Tag = "bipd" Then tempBool = True
        If Tag = "item" Then tempBool = True
        If Tag = "eqip" Then tempBool = True
        If Tag = "garb" Then tempBool = True


        If Tag = "scen" Then tempBool = True
        If Tag = "devi" Then tempBool = True
        If Tag = "mach" Then tempBool = True
        If Tag = "ctrl" Then tempBool = True
        If Tag = "lifi" Then tempBool = True
        If Tag = "plac" Then tempBool = True
        If Tag = "shdr" Then tempBool = True
        If Tag = "ustr" Then tempBool = True
        If Tag = "sbsp" Then tempBool = True
        If Tag = "mply" Then tempBool = True
        If Tag = "itmc" Then tempBool = True
        If Tag = "hmt " Then tempBool = True
        If Tag = "trak" Then tempBool = True
        If Tag = "actr" Then tempBool = True
        If Tag = "actv" Then tempBool = True
        If Tag = "antr" Then tempBool = True
        If Tag = "sky " Then tempBool = True


        If Tag = "grhi" Then tempBool = True
        If Tag = "unhi" Then tempBool = True
        If Tag = "wphi" Then tempBool = True
        If Tag = "coll" Then tempBool = True
        If Tag = "cont" Then tempBool = True
        If Tag = "deca" Then tempBool = True


        If Tag = "effe" Then tempBool = True
        If Tag = "part" Then tempBool = True
        If Tag = "pctl" Then tempBool = True
        If Tag = "rain" Then tempBool = True
        If Tag = "matg" Then tempBool = True


        If Tag = "hud#" Then tempBool = True
        If Tag = "hudg" Then tempBool = True


        If Tag = "jpt!" Then tempBool = True
        If Tag = "ligh" Then tempBool = True
        If Tag = "glw!" Then tempBool = True


        If Tag = "mgs2" Then tempBool = True
        If Tag = "phys" Then tempBool = True
        If Tag = "pphy" Then tempBool = True
        If Tag = "fog " Then tempBool = True
        If Tag = "wind" Then tempBool = True
        If Tag = "senv" Then tempBool = True
        If Tag = "dobc" Then tempBool = True

        If Tag = "font" Then tempBool = True
        If Tag = "udlg" Then tempBool = True
        If Tag = "soso" Then tempBool = True
        If Tag = "sotr" Then tempBool = True
        If Tag = "swat" Then tempBool = True


        'ALPHA - UNTESTED TAGS
        If Tag = "sgla" Then tempBool = True
        If Tag = "smet" Then tempBool = True
        If Tag = "spla" Then tempBool = True
        If Tag = "schi" Then tempBool = True
        If Tag = "scex" Then tempBool = True
        If Tag = "tagc" Then tempBool = True
        If Tag = "foot" Then tempBool = True
        If Tag = "ant!" Then tempBool = True
        If Tag = "str#" Then tempBool = True
        If Tag = "colo" Then tempBool = True
        If Tag = "flag" Then tempBool = True
        If Tag = "metr" Then tempBool = True
        If Tag = "devc" Then tempBool = True


        If Tag = "DeLa" Then tempBool = True
        If Tag = "Soul" Then tempBool = True
        If Tag = "elec" Then tempBool = True

        Return tempBool
    End Function
    ''' <summary>
    ''' Quick rejections come first, then a linear search of tags 1 to map.NOTS for a matching
    ''' identifier, so each call costs up to one comparison per tag.
    ''' </summary>
    Function IsID(ByVal ID As Integer) As Boolean
        '### from tagtool
        If ID > 0 Or ID = -65535 Then Return False
        If (ID And &H7FFFFFFF) < &H61740000 Then Return False
        Dim i As Integer
        For i = 1 To map.NOTS
            If CDbl(map.Tags(i).Identifier) = ID Then Return True
        Next i
        Return False
    End Function
    ''' <summary>
    ''' True for values above map.Magic and up to map.Magic + map.MapLength, the address range that
    ''' ReadModel turns back into file positions by subtracting Magic.
    ''' </summary>
    Function IsOffset(ByVal intOffset As Long) As Boolean
        '### from tagtool
        If intOffset > map.Magic And intOffset <= map.Magic + map.MapLength Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reads number Int32 values from offset into intChunk as strings, resizing it to exactly
    ''' number slots.
    ''' </summary>
    Function GetInts(ByVal offset As Long, ByVal number As Long, ByRef intChunk() As String, ByVal BR1 As BinaryReader) As Boolean
        '### from tagtool
        Dim i As Integer

        ReDim intChunk(number - 1)
        BR1.BaseStream.Seek(offset, SeekOrigin.Begin)
        For i = 0 To number - 1
            intChunk(i) = BR1.ReadInt32
        Next
    End Function
#End Region
#Region "Render and Main Control"
    ''' <summary>
    ''' Draws renderModel with the fill mode named by ComboBox1.Text, then presents the frame.
    ''' Point, Wireframe and Solid light a steel-blue material and remove the texture; Textured
    ''' turns lighting off and modulates the loaded texture. Text that matches none of these keeps
    ''' whatever state the device already had. Each subobject is drawn as its own strip from the
    ''' shared buffers.
    ''' </summary>
    Public Sub Render()

        Dim platformCount As Integer
        Dim platformStart As Integer
        Dim tempVertexCount As Integer
        Dim yawMatrix As Matrix
        If device Is Nothing Or preview = False Then Return
        device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, SystemColors.ControlDarkDark, 1, 0)
        device.BeginScene()
        ' The ambient light takes effect in the lit modes.
        device.RenderState.Ambient = System.Drawing.Color.FromArgb(&HB0B0B0B0)
        Select Case ComboBox1.Text
            Case "Point"
                device.RenderState.FillMode = FillMode.Point
                device.RenderState.Lighting = True
                Dim mymat As Microsoft.DirectX.Direct3D.Material
                Dim newColor As Color = Color.SteelBlue
                mymat.Ambient = newColor
                mymat.Diffuse = newColor
                device.Material = mymat
                device.Lights(0).Type = LightType.Point
                device.Lights(0).Diffuse = Color.White
                device.Lights(0).Direction = New Vector3(0.5F, 0.5F, 0.5F)
                device.Lights(0).Enabled = True
                ' Removing the texture makes the lit modes draw the plain material colour.
                device.SetTexture(0, Nothing)
            Case "Wireframe"
                device.RenderState.FillMode = FillMode.WireFrame
                device.RenderState.Lighting = True
                Dim mymat As Microsoft.DirectX.Direct3D.Material
                Dim newColor As Color = Color.SteelBlue
                mymat.Ambient = newColor
                mymat.Diffuse = newColor
                device.Material = mymat
                device.Lights(0).Type = LightType.Point
                device.Lights(0).Diffuse = Color.White
                device.Lights(0).Direction = New Vector3(0.5F, 0.5F, 0.5F)
                device.Lights(0).Enabled = True
                device.SetTexture(0, Nothing)
            Case "Solid"
                device.RenderState.FillMode = FillMode.Solid
                device.RenderState.Lighting = True
                Dim mymat As Microsoft.DirectX.Direct3D.Material
                Dim newColor As Color = Color.SteelBlue
                mymat.Ambient = newColor
                mymat.Diffuse = newColor
                device.Material = mymat
                device.Lights(0).Type = LightType.Point
                device.Lights(0).Diffuse = Color.White
                device.Lights(0).Direction = New Vector3(0.5F, 0.5F, 0.5F)
                device.Lights(0).Enabled = True
                device.SetTexture(0, Nothing)
            Case "Textured"
                device.RenderState.FillMode = FillMode.Solid
                device.RenderState.Lighting = False
                device.SetTexture(0, texture)
                ' Modulate multiplies the texture colour by the current colour, while alpha comes
                ' from the texture alone.
                device.TextureState(0).ColorOperation = TextureOperation.Modulate
                device.TextureState(0).ColorArgument1 = TextureArgument.TextureColor
                device.TextureState(0).ColorArgument2 = TextureArgument.Current
                device.TextureState(0).AlphaOperation = TextureOperation.SelectArg1
        End Select

        ' The bar values divided by 20 are radians; a value of 63 turns the model by 3.15 radians,
        ' close to half a turn.
        device.Transform.World = Matrix.RotationYawPitchRoll(XBar.Value / 20, YBar.Value / 20, ZBar.Value / 20)
        ' The camera sits at (0, 3, -5) and looks at (camX, camY, 0) with y up.
        device.Transform.View = Matrix.LookAtLH(New Vector3(0, 3, -5), New Vector3(camX, camY, 0), New Vector3(0, 1, 0))
        ' A 45-degree field of view, square aspect, and depth from 1 to 100.
        device.Transform.Projection = Matrix.PerspectiveFovLH(CSng(System.Math.PI / 4), 1, 1, 100)

        device.Indices = indexBuffer
        device.SetStreamSource(0, vertexBuffer, 0)
        device.VertexFormat = CustomVertex.PositionNormalTextured.Format

        Dim i As Integer
        Dim tempstart As Integer = 0
        Dim tempindices As Integer
        Dim tempverts As Integer
        Try
            For i = 0 To data_entries(renderModel).subobj_count - 1
                tempindices = data_entry_data(renderModel, i).index_count - 2
                tempverts = data_entry_data(renderModel, i).vertex_count
                ' tempstart is the base vertex and is added to every index, so subobject-local
                ' indices reach that subobject's vertices in the shared buffer: if subobject 0 has
                ' 40 vertices, index 0 of subobject 1 reads vertex 40. The primitive count is
                ' index_count - 2, the stored triangle count.
                device.DrawIndexedPrimitives(PrimitiveType.TriangleStrip, tempstart, 0, tempverts, index_start(renderModel, i), tempindices)
                tempstart += data_entry_data(renderModel, i).vertex_count
            Next i
        Catch ex As Exception
            ' A draw failure shows a message and stops drawing any further subobjects, but
            ' EndScene still runs, so the scene is closed.
            MsgBox("Error rendering.")
        End Try

        device.EndScene()

        Try

            ' Present can fail separately from drawing and is reported the same way.
            device.Present()
        Catch ex As Exception
            MsgBox("Error rendering.")
        End Try

    End Sub
#End Region


End Class
