Imports Functions.Functions
Imports System.Drawing
Imports System.IO
Imports System.Math
Imports System.Data.SqlClient

Public Class Model

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Map being worked on; every stream-opening helper uses its MapFile, Magic and tag table. Set
    ''' by the tag constructor, SelectModel, SelectModel2 and AddModel.
    ''' </summary>
    Private Map As HaloMapStruct
    ''' <summary>
    ''' Layout of the selected model tag, refilled by ReadHeader, ReadHeader2 or ReadFileStruct;
    ''' ReadFileStruct fills only counts and the part-list pointers, not the part offsets.
    ''' </summary>
    Dim Mode As Encloser
    ''' <summary>
    ''' File offset of the selected tag's meta; the five header reflexives start 172 (&amp;HAC)
    ''' bytes after it. AddModel advances it by the same amount it shifts the tail of the map.
    ''' </summary>
    Dim MetaOffset As Integer
    ''' <summary>
    ''' NumSubObjects is the last index, not a count: Header(3).Count - 1. Every loop runs 0 To
    ''' NumSubObjects, so a count of zero gives -1, an empty SubModel array and loops that never
    ''' run.
    ''' </summary>
    Structure Encloser
        Dim SubModel() As SubStruct                    'Gets all Submodels of the Model
        Dim Header() As Reflexive                    'Gets main headers of the Model
        Dim NumSubObjects As Integer                            'Num of Submodels in Model, like the number of doors or lashes
    End Structure

    ''' <summary>
    ''' First.Offset keeps the pointer as stored; Magic is subtracted only when seeking with it.
    ''' </summary>
    Structure SubStruct
        Dim First As Reflexive                                    'Start of First description of sub submodels
        Dim SubObject() As Packet                        'Descriptor of each submodel possible submodels in collision region
    End Structure

    ''' <summary>
    ''' After ReadHeader, Indice.Offset, NextIndice, Vertice.Offset and NextVertice.Offset are file
    ''' positions with Magic already subtracted, and Indice.Count is a byte length from TestIndex;
    ''' after ReadFileStruct only the two counts are set and Indice.Count is the stored value.
    ''' </summary>
    Structure Packet
        Dim Vertice As Reflexive                            'First Section of the vertex data, mostly for coll though
        Dim NextVertice As Reflexive                        'Reflexive structure hodling main vertex data
        Dim Indice As Reflexive                            'conatins the 6 byte faces which reference three sets of 2 byte vertex indexes for a triangle
        Dim NextIndice As Integer                            'unknwon section, though this is the only one I see in the Face Data, mostly 00 A0
    End Structure
    Structure Reflexive
        Dim Count As Integer                                        'Number of objects in Reflexive
        Dim Offset As Integer                                    'Offset of Reflexive from beginning of Master Meta Data
    End Structure

    ''' <summary>
    ''' Reads the header at once, so the map file must exist and be openable when the form is built.
    ''' </summary>
    Public Sub New(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer)

        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        Call ReadHeader()
    End Sub

    ''' <summary>
    ''' Rebuilds Mode from scratch for another tag.
    ''' </summary>
    Public Sub SelectModel(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer)
        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        Call ReadHeader()
    End Sub
    ''' <summary>
    ''' Same as SelectModel but reads through the caller's reader, which ReadHeader2 leaves open;
    ''' the caller owns and closes it.
    ''' </summary>
    Public Sub SelectModel2(ByVal halomap As HaloMapStruct, ByVal TagNumber As Integer, ByVal BR As BinaryReader)
        Map = halomap
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        Me.Visible = True
        Call ReadHeader2(BR)
    End Sub
    Public Sub Unload()
    End Sub
    ''' <summary>
    ''' Fills Mode in three passes: the five 12-byte header reflexives (count, pointer, 4 skipped
    ''' bytes), then the part-list reflexive at +&amp;H24 of each &amp;H30-byte entry of Header(3),
    ''' then the fields of each 104-byte part entry. Only Header(3) is used afterwards.
    ''' </summary>
    Function ReadHeader()
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        BR.BaseStream.Seek(MetaOffset + 172, 0)
        ReDim Mode.Header(4)
        For i As Integer = 0 To 4
            Mode.Header(i).Count = BR.ReadInt32
            Mode.Header(i).Offset = BR.ReadInt32
            BR.BaseStream.Position += 4
        Next
        Mode.NumSubObjects = Mode.Header(3).Count - 1
        ReDim Mode.SubModel(Mode.NumSubObjects)
        For i As Integer = 0 To Mode.NumSubObjects
            ' Header(3).Offset is a memory-space pointer; subtracting Map.Magic gives a file
            ' position. Example: entry 2 is read at Offset + 96 + 36 - Magic.
            BR.BaseStream.Seek(Mode.Header(3).Offset + i * &H30 + &H24 - Map.Magic, 0)
            Mode.SubModel(i).First.Count = BR.ReadInt32
            Mode.SubModel(i).First.Offset = BR.ReadInt32
            ReDim Mode.SubModel(i).SubObject(Mode.SubModel(i).First.Count - 1)
        Next
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                ' Part fields start at +&H48 of each 104-byte entry: index count, index pointer, a
                ' second pointer kept as NextIndice, 4 skipped bytes, vertex count at +&H58, 8
                ' skipped bytes, and the vertex pointer at +&H64.
                BR.BaseStream.Seek(Mode.SubModel(i).First.Offset + &H48 - Map.Magic + 104 * j, 0)
                Mode.SubModel(i).SubObject(j).Indice.Count = BR.ReadInt32
                Mode.SubModel(i).SubObject(j).Indice.Offset = BR.ReadInt32 - Map.Magic
                Mode.SubModel(i).SubObject(j).NextIndice = BR.ReadInt32 - Map.Magic
                BR.BaseStream.Position += 4
                Mode.SubModel(i).SubObject(j).Vertice.Count = BR.ReadInt32
                BR.BaseStream.Position += 8
                Mode.SubModel(i).SubObject(j).Vertice.Offset = BR.ReadInt32 - Map.Magic
                ' The vertex pointer leads to a 12-byte record whose second word points at the
                ' vertex bytes themselves; ExtractVerts copies from NextVertice.Offset.
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).Vertice.Offset, 0)
                Mode.SubModel(i).SubObject(j).NextVertice.Count = BR.ReadInt32
                Mode.SubModel(i).SubObject(j).NextVertice.Offset = BR.ReadInt32 - Map.Magic
                ' Replaces the stored index count with a byte length, which is what ExtractIndex
                ' copies; TestIndex moves the stream, so it must run after the record above is
                ' read.
                Mode.SubModel(i).SubObject(j).Indice.Count = TestIndex(Mode.SubModel(i).SubObject(j).Indice.Count, Mode.SubModel(i).SubObject(j).Indice.Offset, BR)
            Next
        Next
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function
    ''' <summary>
    ''' Same as ReadHeader except that it reads through the caller's reader and neither opens nor
    ''' closes the file.
    ''' </summary>
    Function ReadHeader2(ByVal BR As BinaryReader)
        ReDim Mode.Header(4)
        BR.BaseStream.Seek(MetaOffset + 172, 0)
        For i As Integer = 0 To 4
            Mode.Header(i).Count = BR.ReadInt32
            Mode.Header(i).Offset = BR.ReadInt32
            BR.BaseStream.Position += 4
        Next
        Mode.NumSubObjects = Mode.Header(3).Count - 1
        ReDim Mode.SubModel(Mode.NumSubObjects)
        For i As Integer = 0 To Mode.NumSubObjects
            BR.BaseStream.Seek(Mode.Header(3).Offset + i * &H30 + &H24 - Map.Magic, 0)
            Mode.SubModel(i).First.Count = BR.ReadInt32
            Mode.SubModel(i).First.Offset = BR.ReadInt32
            ReDim Mode.SubModel(i).SubObject(Mode.SubModel(i).First.Count - 1)
        Next
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                BR.BaseStream.Seek(Mode.SubModel(i).First.Offset + &H48 - Map.Magic + 104 * j, 0)
                Mode.SubModel(i).SubObject(j).Indice.Count = BR.ReadInt32
                Mode.SubModel(i).SubObject(j).Indice.Offset = BR.ReadInt32 - Map.Magic
                Mode.SubModel(i).SubObject(j).NextIndice = BR.ReadInt32 - Map.Magic
                BR.BaseStream.Position += 4
                Mode.SubModel(i).SubObject(j).Vertice.Count = BR.ReadInt32
                BR.BaseStream.Position += 8
                Mode.SubModel(i).SubObject(j).Vertice.Offset = BR.ReadInt32 - Map.Magic
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).Vertice.Offset, 0)
                Mode.SubModel(i).SubObject(j).NextVertice.Count = BR.ReadInt32
                Mode.SubModel(i).SubObject(j).NextVertice.Offset = BR.ReadInt32 - Map.Magic
                Mode.SubModel(i).SubObject(j).Indice.Count = TestIndex(Mode.SubModel(i).SubObject(j).Indice.Count, Mode.SubModel(i).SubObject(j).Indice.Offset, BR)
            Next
        Next
    End Function
    ''' <summary>
    ''' Turns an index count into a byte length. With VB floating division the formula works out to
    ''' 2 × Count + 6: Count 9 gives (3 + 1) × 6 = 24, then the byte at RawOffset + 30 is tested and
    ''' a value of &amp;HFF makes the result 30. The reader is left one byte past the tested byte.
    ''' </summary>
    Function TestIndex(ByVal Count As Integer, ByVal RawOffset As Integer, ByVal BR As BinaryReader) As Integer
        ' this function serves to verify that the index count is correct because
        ' occaisoinally the index count will be wrong by six for some models
        ' it does not occur very often thoug, but since we only add six it is still a worth while solution.


        'first verify that index count is correct by using old equation
        ' this equation should eventaully come up with perfect indexes
        'the next thing to do is to verify whether or not 6 has to be added
        ' to verify 6 should be added, view the byte six bytes further on and if
        ' it is FF add six, else the index should be kept the same.
        Count = ((Count / 3) + 1) * 6
        BR.BaseStream.Seek(RawOffset + Count + 6, 0)
        If BR.ReadByte = 255 Then
            Return Count + 6
        End If
        Return Count
    End Function
    ''' <summary>
    ''' Writes one Verts[i-j].raw per part into Path holding Vertice.Count × 32 (&amp;H20) bytes
    ''' copied from NextVertice.Offset; 100 vertices give a 3200-byte file. Replace collapses the
    ''' doubled backslash produced when Path already ends with one, and existing files are
    ''' overwritten.
    ''' </summary>
    Function ExtractVerts(ByVal Path)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                Dim fs2 As New FileStream(Replace(Path & "\Verts[" & i & "-" & j & "].raw", "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(fs2)
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).NextVertice.Offset, 0)
                For e As Integer = 1 To Mode.SubModel(i).SubObject(j).Vertice.Count * &H20
                    BW.Write(BR.ReadByte)
                Next
                BW.Close()
                BW = Nothing
                fs2.Close()
                fs2 = Nothing
            Next
        Next
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function
    ''' <summary>
    ''' Writes one Index[i-j].raw per part holding Indice.Count bytes from Indice.Offset, so it
    ''' relies on ReadHeader or ReadHeader2 having turned Indice.Count into a byte length.
    ''' </summary>
    Function ExtractIndex(ByVal Path)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                Dim fs2 As New FileStream(Replace(Path & "\Index[" & i & "-" & j & "].raw", "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(fs2)
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).Indice.Offset, 0)
                BW.Write(BR.ReadBytes(Mode.SubModel(i).SubObject(j).Indice.Count))
                BW.Close()
                BW = Nothing
                fs2.Close()
                fs2 = Nothing
            Next
        Next
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function

    ''' <summary>
    ''' Same output as ExtractVerts, reading through the caller's reader, which stays open.
    ''' </summary>
    Function ExtractVerts2(ByVal Path As String, ByVal BR As BinaryReader)
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                Dim fs2 As New FileStream(Replace(Path & "\Verts[" & i & "-" & j & "].raw", "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(fs2)
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).NextVertice.Offset, 0)
                For e As Integer = 1 To Mode.SubModel(i).SubObject(j).Vertice.Count * &H20
                    BW.Write(BR.ReadByte)
                Next
                BW.Close()
                BW = Nothing
                fs2.Close()
                fs2 = Nothing
            Next
        Next
    End Function
    ''' <summary>
    ''' Same output as ExtractIndex, reading through the caller's reader, which stays open.
    ''' </summary>
    Function ExtractIndex2(ByVal Path As String, ByVal BR As BinaryReader)
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                Dim fs2 As New FileStream(Replace(Path & "\Index[" & i & "-" & j & "].raw", "\\", "\"), FileMode.Create)
                Dim BW As New BinaryWriter(fs2)
                BR.BaseStream.Seek(Mode.SubModel(i).SubObject(j).Indice.Offset, 0)
                BW.Write(BR.ReadBytes(Mode.SubModel(i).SubObject(j).Indice.Count))
                BW.Close()
                BW = Nothing
                fs2.Close()
                fs2 = Nothing
            Next
        Next
    End Function

    ''' <summary>
    ''' Counts parts across all submodels; AddModel reserves one 12-byte vertex-table entry and one
    ''' 12-byte index-table entry for each.
    ''' </summary>
    Function GetNumStructs(ByVal Enc As Encloser) As Integer
        Dim Total As Integer = 0
        For i As Integer = 0 To Enc.NumSubObjects
            For j As Integer = 0 To Enc.SubModel(i).First.Count - 1
                Total = Total + 1
            Next
        Next
        Return Total
    End Function
    ''' <summary>
    ''' Total vertex bytes at 32 per vertex, taken from the counts in Enc, not from the Verts files
    ''' on disk.
    ''' </summary>
    Function GetVertSize(ByVal Enc As Encloser) As Integer
        Dim Total As Integer = 0
        For i As Integer = 0 To Enc.NumSubObjects
            For j As Integer = 0 To Enc.SubModel(i).First.Count - 1
                Total = Total + Enc.SubModel(i).SubObject(j).Vertice.Count * &H20
            Next
        Next
        Return Total
    End Function
    ''' <summary>
    ''' Total index bytes taken from the lengths of the Index files in Path, so every file must
    ''' exist; FileLen throws for a missing one, which is why AddModel checks FilesExist first.
    ''' </summary>
    Function GetIndexSize(ByVal Enc As Encloser, ByVal Path As String) As Integer

        Dim Total As Integer = 0
        For i As Integer = 0 To Enc.NumSubObjects
            For j As Integer = 0 To Enc.SubModel(i).First.Count - 1
                Total = Total + FileLen(Replace(Path & "\Index[" & i & "-" & j & "].raw", "\\", "\"))
            Next
        Next
        Return Total
    End Function
    ''' <summary>
    ''' Returns True only if both files exist for every part; Exit Function returns the Boolean
    ''' default, False, at the first missing one. With no parts it returns True.
    ''' </summary>
    Function FilesExist(ByVal Path As String, ByVal Enc As Encloser) As Boolean
        For i As Integer = 0 To Enc.NumSubObjects
            For j As Integer = 0 To Enc.SubModel(i).First.Count - 1
                If File.Exists(Replace(Path & "\Index[" & i & "-" & j & "].raw", "\\", "\")) = False Then
                    Exit Function
                End If
                If File.Exists(Replace(Path & "\Verts[" & i & "-" & j & "].raw", "\\", "\")) = False Then
                    Exit Function
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Asks for a folder, then writes the vertex and index files of every part into it; Mode must
    ''' already be filled by ReadHeader.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If FBD.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        End If
        If FBD.SelectedPath = "" Then
            Exit Sub
        Else
            Call ExtractVerts(FBD.SelectedPath)
            Call ExtractIndex(FBD.SelectedPath)
            MsgBox("Extract Successful")
        End If
    End Sub
    ''' <summary>
    ''' Inside this method Map names the parameter, while the helpers it calls read the Me.Map field
    ''' set on the next line.
    ''' </summary>
    Function AddModel(ByVal Filename As String, ByVal Map As HaloMapStruct, ByVal TagNumber As Integer)
        Me.Map = Map
        MetaOffset = Map.Tags(TagNumber).MetaOffset
        ' Only counts are needed here: for the size sums and for the part loops.
        Call ReadFileStruct()

        'Step 1 check to make sure that all the extracted files exits before
        ' begining to pack them in
        Dim dataPath = Filename.Remove(Len(Filename) - 5, 5) & "\"

        ' dataPath drops the last five characters of Filename and appends a backslash, so
        ' C:\out\abc.xxxx looks in C:\out\abc\. If any part file is missing, the map is not
        ' touched.
        If FilesExist(dataPath, Mode) = False Then
            Exit Function
        End If

        'Step 2 create methods to find out sizes of new Raw's and calculate the files.
        Dim VertSize = GetVertSize(Mode)

        ' Index size comes from the files, vertex size from the map's counts, so each Verts file
        ' must be exactly Vertice.Count × 32 bytes to fill the gap opened for it.
        Dim IndexSize = GetIndexSize(Mode, dataPath)
        ' MovePointers then patches every pointer at its current position before any block moves,
        ' so the blocks copied in step 4 already carry their new values.
        Dim NumStructs = GetNumStructs(Mode)

        'Step 3 takes the vars and fills out the map's pointers.
        MovePointers(VertSize, NumStructs, IndexSize)

        'Step 4 Injects new files and records start points.
        Dim VertContent = GetBytes(Map.VerticesStart.Offset + Map.VerticesStart.Count * &HC, Map.IndicesStart.Offset - (Map.VerticesStart.Offset + Map.VerticesStart.Count * &HC))
        ' All four regions are read into memory before any write, because each is written further
        ' along the file over bytes of later regions. Afterwards the order is: vertex table,
        ' NumStructs × 12 free bytes, VertContent, VertSize free bytes, index table, NumStructs ×
        ' 12 free bytes, IndexTail, IndexSize free bytes, then everything from Tags(1) onward.
        Dim IndexContent = GetBytes(Map.IndicesStart.Offset, Map.IndicesStart.Offset + Map.IndicesStart.Count * &HC - Map.IndicesStart.Offset)
        Dim IndexTail = GetBytes(Map.IndicesStart.Offset + Map.IndicesStart.Count * &HC, Map.Tags(1).MetaOffset - (Map.IndicesStart.Offset + Map.IndicesStart.Count * &HC))
        Dim TailContent = GetBytes(Map.Tags(1).MetaOffset, Map.UncompLength - Map.Tags(1).MetaOffset)
        ' The index table moves by VertSize + NumStructs × 12 and the tail by NumStructs × 24 +
        ' VertSize + IndexSize. Example: 2 parts, 6400 vertex bytes, 300 index bytes give +6424
        ' and +6748.
        Map.IndicesStart.Offset = Map.IndicesStart.Offset + VertSize + NumStructs * 12
        Map.Tags(1).MetaOffset = Map.Tags(1).MetaOffset + NumStructs * 24 + VertSize + IndexSize

        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BW As New BinaryWriter(fs)
        ' GetBytes returns Nothing for an empty region, and such a region is simply not written.
        If VertContent Is Nothing = False Then
            BW.BaseStream.Seek(Map.VerticesStart.Offset + Map.VerticesStart.Count * &HC + NumStructs * 12, 0)
            BW.Write(VertContent)
        End If
        If IndexContent Is Nothing = False Then
            BW.BaseStream.Seek(Map.IndicesStart.Offset, 0)
            BW.Write(IndexContent)
        End If
        If IndexTail Is Nothing = False Then
            BW.BaseStream.Seek(Map.IndicesStart.Offset + Map.IndicesStart.Count * &HC + NumStructs * 12, 0)
            BW.Write(IndexTail)
        End If
        If TailContent Is Nothing = False Then
            BW.BaseStream.Seek(Map.Tags(1).MetaOffset, 0)
            BW.Write(TailContent)
        End If
        BW.Close()
        fs.Close()
        BW = Nothing
        fs = Nothing

        'Step 5 Fix offsets for mode to point to new blocks.
        MetaOffset = MetaOffset + (NumStructs * 24) + VertSize + IndexSize
        ' MetaOffset has just been advanced by the same shift as the tail block, and the re-read
        ' picks up the part-list pointers as already moved by MovePointers.
        Call ReadFileStruct()
        ' The four start points are the free areas opened above: first new index-table entry,
        ' first new vertex-table entry, start of the IndexSize gap just before Tags(1), and start
        ' of the VertSize gap just before the index table.
        Dim newIndexPointer = Map.IndicesStart.Offset + Map.IndicesStart.Count * &HC
        Dim newVertPointer = Map.VerticesStart.Offset + Map.VerticesStart.Count * &HC
        Dim newIndexOffset As Integer = Map.Tags(1).MetaOffset - IndexSize
        Dim newVertOffset As Integer = Map.IndicesStart.Offset - VertSize
        For X As Integer = 0 To Mode.NumSubObjects
            For Y As Integer = 0 To Mode.SubModel(X).First.Count - 1
                ' Each part gets a 12-byte table entry holding its data address plus Magic and has
                ' its bytes copied into the gap, and its entry in the tag is pointed at both.
                Call WriteInt(newIndexPointer, newIndexOffset + Map.Magic)
                Call WriteInt(newVertPointer, newVertOffset + Map.Magic)
                Call InjectMeta2(Replace(dataPath & "\Index[" & X & "-" & Y & "].raw", "\\", "\"), newIndexOffset)
                Call InjectMeta2(Replace(dataPath & "\Verts[" & X & "-" & Y & "].raw", "\\", "\"), newVertOffset)
                Call FixMod(X, Y, newIndexPointer, newVertPointer, newIndexOffset, Mode)
                newIndexPointer = newIndexPointer + 12
                newVertPointer = newVertPointer + 12
                ' Data offsets advance by each file's length and table pointers by 12, so parts
                ' lie back to back in loop order.
                newIndexOffset = newIndexOffset + FileLen(Replace(dataPath & "\Index[" & X & "-" & Y & "].raw", "\\", "\"))
                newVertOffset = newVertOffset + FileLen(Replace(dataPath & "\Verts[" & X & "-" & Y & "].raw", "\\", "\"))
            Next
        Next
    End Function

    ''' <summary>
    ''' Rewrites three pointers of part Y of submodel X, each with Magic added back: +&amp;H4C gets
    ''' the index data start Mi, +&amp;H50 the index-table entry RI, and, after 16 skipped bytes,
    ''' +&amp;H64 the vertex-table entry RV. These are the fields ReadHeader reads as Indice.Offset,
    ''' NextIndice and Vertice.Offset.
    ''' </summary>
    Function FixMod(ByVal X As Integer, ByVal Y As Integer, ByVal RI As Integer, ByVal RV As Integer, ByVal Mi As Integer, ByVal Enc As Encloser)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BW As New BinaryWriter(fs)
        BW.BaseStream.Seek(Enc.SubModel(X).First.Offset + &H4C - Map.Magic + 104 * Y, 0)
        BW.Write(CInt(Mi + Map.Magic))
        BW.Write(CInt(RI + Map.Magic))
        BW.BaseStream.Position = BW.BaseStream.Position + 16
        BW.Write(CInt(RV + Map.Magic))
        BW.Close()
        fs.Close()
        BW = Nothing
        fs = Nothing

    End Function
    ''' <summary>
    ''' Writes a 12-byte table entry at x as zero, Value, zero; ReadHeader reads the first two words
    ''' of a vertex entry as NextVertice.Count and its pointer.
    ''' </summary>
    Function WriteInt(ByVal x As Integer, ByVal Value As Integer)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BW As New BinaryWriter(fs)
        BW.BaseStream.Seek(x, 0)
        BW.Write(0)
        BW.Write(Value)
        BW.Write(0)
        BW.Close()
        fs.Close()
        BW = Nothing
        fs = Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when size is zero or negative; otherwise up to size bytes from offset, fewer
    ''' if the file ends first.
    ''' </summary>
    Function GetBytes(ByVal offset As Integer, ByVal size As Integer) As Byte()
        If size <= 0 Then
            Return Nothing
        End If
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        BR.BaseStream.Seek(offset, IO.SeekOrigin.Begin)
        GetBytes = BR.ReadBytes(size)
        BR.Close()
        fs.Close()
        BR = Nothing
        fs = Nothing
    End Function
    ''' <summary>
    ''' Overwrites the map at offset with Bytes; writing past the end grows the file.
    ''' </summary>
    Function SetBytes(ByVal offset As Integer, ByVal Bytes() As Byte)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BW As New BinaryWriter(fs)
        BW.BaseStream.Seek(offset, 0)
        BW.Write(Bytes)
        BW.Close()
        fs.Close()
        BW = Nothing
        fs = Nothing
    End Function

    ''' <summary>
    ''' Same walk as ReadHeader, but for each part reads only the index count at +&amp;H48 and, 12
    ''' bytes later, the vertex count at +&amp;H58. Part offsets stay zero and the index count does
    ''' not go through TestIndex.
    ''' </summary>
    Function ReadFileStruct()
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        BR.BaseStream.Seek(MetaOffset + 172, 0)
        ReDim Mode.Header(4)
        For i As Integer = 0 To 4
            Mode.Header(i).Count = BR.ReadInt32
            Mode.Header(i).Offset = BR.ReadInt32
            BR.BaseStream.Position += 4
        Next
        Mode.NumSubObjects = Mode.Header(3).Count - 1
        ReDim Mode.SubModel(Mode.NumSubObjects)
        For i As Integer = 0 To Mode.NumSubObjects
            BR.BaseStream.Seek(Mode.Header(3).Offset + i * &H30 + &H24 - Map.Magic, 0)
            Mode.SubModel(i).First.Count = BR.ReadInt32
            Mode.SubModel(i).First.Offset = BR.ReadInt32
            ReDim Mode.SubModel(i).SubObject(Mode.SubModel(i).First.Count - 1)
        Next
        For i As Integer = 0 To Mode.NumSubObjects
            For j As Integer = 0 To Mode.SubModel(i).First.Count - 1
                BR.BaseStream.Seek(Mode.SubModel(i).First.Offset + &H48 - Map.Magic + 104 * j, 0)
                Mode.SubModel(i).SubObject(j).Indice.Count = BR.ReadInt32
                BR.BaseStream.Position = BR.BaseStream.Position + &HC
                Mode.SubModel(i).SubObject(j).Vertice.Count = BR.ReadInt32
            Next
        Next
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function

    ''' <summary>
    ''' Applies edits listed in the text file Filename.data to Filename: each CRLF-separated line
    ''' Reflexive|offset|value writes value as a 4-byte integer at that offset, so Reflexive|100|5
    ''' writes 5 at byte 100. Other lines are skipped, and the loop stops before the last element,
    ''' which is empty when the file ends with CRLF.
    ''' </summary>
    Function FixReflexives(ByVal Filename) As String
        Dim fs2 As New FileStream(Filename, FileMode.Open)
        Dim BW As New BinaryWriter(fs2)
        Dim data() As String = Split(ReadFile(Filename & ".data"), vbCrLf)
        For i As Integer = LBound(data) To UBound(data) - 1
            Dim DataString() As String = Split(data(i), "|")
            If DataString(0) = "Reflexive" Then
                BW.BaseStream.Seek(Val(DataString(1)), 0)
                Dim value As Integer = Val(DataString(2))
                BW.Write(value)
            End If
        Next
        BW.Close()
        fs2.Close()
        BW = Nothing
        fs2 = Nothing
    End Function

    Function ReadFile(ByVal Filename) As String
        Dim sr As StreamReader
        sr = File.OpenText(Filename)
        Dim Content As String = sr.ReadToEnd
        sr.Close()
        Return Content
    End Function

    ''' <summary>
    ''' Adds the map's growth to every stored position that will move. Offset = Verts + Index +
    ''' Structs × 24 is the tail's shift; it goes to the +&amp;H14 field of each 32-byte tag index
    ''' entry, to header words &amp;H8 and &amp;H14, and to self-pointers inside tag metas via
    ''' DoReflexives. Vertex-table entries shift by Structs × 12 and index-table entries by Verts +
    ''' Structs × 24, matching where AddModel moves their data.
    ''' </summary>
    Function MovePointers(ByVal Verts, ByVal Structs, ByVal Index)
        Dim Offset As Integer
        Offset = Verts + Index + 2 * (Structs * 12)
        For i As Integer = 1 To Map.NOTS
            Call AddTo(Map.IndexOffset + ((i - 1) * &H20) + &H14, Offset, Map.MapFile)
            If Map.Tags(i).TagType1 = "mode" Then
                ' Mode tags also get their part pointers moved while their meta still sits at its
                ' old position.
                Call FixModReflexives(i, Verts, Structs)
            End If
        Next
        For i As Integer = 1 To Map.VerticesStart.Count
            Call AddTo(Map.VerticesStart.Offset + (i - 1) * &HC + &H4, Structs * 12, Map.MapFile)
        Next
        For i As Integer = 1 To Map.IndicesStart.Count
            Call AddTo(Map.IndicesStart.Offset + (i - 1) * &HC + &H4, Val(Verts + (Structs * 24)), Map.MapFile)
        Next
        Call DoReflexives(Offset)
        Call AddTo(&H14, Offset, Map.MapFile)
        Call AddTo(&H8, Offset, Map.MapFile)
        ' These three index-header words grow by the part count and by the vertex-table plus
        ' vertex-data growth.
        Call AddTo(Map.IndexHeader + &H10, Structs, Map.MapFile)
        Call AddTo(Map.IndexHeader + &H18, Structs, Map.MapFile)
        Call AddTo(Map.IndexHeader + &H1C, Structs * 12 + Verts, Map.MapFile)
    End Function
    ''' <summary>
    ''' Walks one mode tag's parts as ReadFileStruct does and adds, in place, NewVertOffset (Verts +
    ''' Structs × 24) to the pointer at +&amp;H4C, which moves with IndexTail, and NewIndexOffset
    ''' (Verts + Structs × 12) to the pointer at +&amp;H50, which moves with the index table. The
    ''' pointer at +&amp;H64 is left alone because the vertex table does not move.
    ''' </summary>
    Function FixModReflexives(ByVal TagNumber As Integer, ByVal Verts As Integer, ByVal Structs As Integer)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        Dim BW As New BinaryWriter(fs)
        Dim Mode(4) As Reflexive
        Dim TotalSubs As Integer
        Dim CurrentByte As Long
        Dim TempPointer As Integer
        Dim SubModel() As SubStruct
        Dim NewVertOffset = Verts + (Structs * 24)
        Dim NewIndexOffset = Verts + (Structs * 12)
        BR.BaseStream.Seek(Map.Tags(TagNumber).MetaOffset + &HAC, 0)
        For i As Integer = 0 To 4
            Mode(i).Count = BR.ReadInt32
            Mode(i).Offset = BR.ReadInt32
            BR.BaseStream.Position = BR.BaseStream.Position + 4
        Next
        TotalSubs = Mode(3).Count - 1
        ReDim SubModel(TotalSubs)
        For i As Integer = 0 To TotalSubs
            BR.BaseStream.Seek(Mode(3).Offset + i * &H30 + &H24 - Map.Magic, 0)
            SubModel(i).First.Count = BR.ReadInt32
            SubModel(i).First.Offset = BR.ReadInt32
            ReDim SubModel(i).SubObject(SubModel(i).First.Count - 1)

        Next
        For i As Integer = 0 To TotalSubs
            For j As Integer = 0 To SubModel(i).First.Count - 1
                CurrentByte = SubModel(i).First.Offset + &H4C - Map.Magic + 104 * j
                BR.BaseStream.Seek(CurrentByte, 0)
                TempPointer = BR.ReadInt32
                BW.BaseStream.Seek(CurrentByte, 0)
                BW.Write(NewVertOffset + TempPointer)
                CurrentByte = CurrentByte + 4
                BR.BaseStream.Seek(CurrentByte, 0)
                TempPointer = BR.ReadInt32
                BW.BaseStream.Seek(CurrentByte, 0)
                BW.Write(NewIndexOffset + TempPointer)

            Next
        Next
        BW.Close()
        BW = Nothing
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function
    ''' <summary>
    ''' Adds Value to every word inside a tag's meta that looks like a pointer into that same meta:
    ''' nonzero, not -1 or &amp;HCACACACA, within IsOffset's range, and within MetaOffset to
    ''' MetaOffset + MetaSize after subtracting Magic. Tags of type sbsp, tags whose MetaSize is at
    ''' least the file length, and tags at or before IndexHeader are skipped.
    ''' </summary>
    Function DoReflexives(ByVal Value As Integer)
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        Dim BW As New BinaryWriter(fs)
        Dim Temp() As String
        For j As Integer = 1 To Map.NOTS
            If Map.Tags(j).TagType1 <> "sbsp" And Map.Tags(j).MetaSize < fs.Length And Map.Tags(j).MetaOffset > Map.IndexHeader Then
                ' MetaSize / 4 is a floating division rounded to a whole word count; words come
                ' back as strings and are converted back below.
                Call GetInts(Map.Tags(j).MetaOffset, Map.Tags(j).MetaSize / 4, Temp, BR)
                For i As Integer = 0 To Temp.Length - 1
                    Dim Buffer As Integer = CInt(Temp(i))
                    If Buffer <> 0 And Buffer <> -1 And Buffer <> &HCACACACA Then
                        Dim BufferOffset = Buffer - Map.Magic
                        If (IsOffset(Buffer)) = True Then
                            If BufferOffset >= Map.Tags(j).MetaOffset And BufferOffset <= (Map.Tags(j).MetaOffset + Map.Tags(j).MetaSize) Then
                                ' i × 4 maps the word back to its file position inside the meta.
                                Dim Offset As Integer = Map.Tags(j).MetaOffset + (i * 4)
                                BR.BaseStream.Seek(Offset, 0)
                                Dim Value2 As Integer = BR.ReadInt32
                                BW.BaseStream.Seek(Offset, 0)
                                BW.Write(Value + Value2)
                            End If
                        End If
                    End If
                Next
            End If
        Next
        BW.Close()
        BW = Nothing
        BR.Close()
        BR = Nothing
        fs.Close()
        fs = Nothing
    End Function
    ''' <summary>
    ''' Adds Value to the 32-bit integer at Offset in filename. Any error, such as a missing file or
    ''' an offset past the end, jumps to label 1 and returns without reporting it.
    ''' </summary>
    Function AddTo(ByVal Offset As Integer, ByVal Value As Integer, ByVal filename As String)
        On Error GoTo 1
        Dim BW As BinaryWriter
        Dim BR As BinaryReader
        Dim fs As New FileStream(filename, FileMode.Open)
        BW = New BinaryWriter(fs)
        BR = New BinaryReader(fs)
        BR.BaseStream.Seek(Offset, 0)
        Dim Total As Integer = BR.ReadInt32
        BW.BaseStream.Seek(Offset, 0)
        BW.Write(Value + Total)
        BW.Close()
        fs.Close()
        BW = Nothing
        fs = Nothing
1:
        Exit Function
    End Function
    ''' <summary>
    ''' Reads number consecutive 32-bit integers from offset into intChunk as decimal strings,
    ''' resizing it to exactly number entries; the caller's reader is left just after them.
    ''' </summary>
    Function GetInts(ByVal offset As Long, ByVal number As Long, ByRef intChunk() As String, ByVal BR1 As BinaryReader) As Boolean
        ReDim intChunk(number - 1)
        BR1.BaseStream.Seek(offset, 0)
        For i As Integer = 0 To number - 1
            intChunk(i) = CStr(BR1.ReadInt32)
        Next i

    End Function
    ''' <summary>
    ''' True for values above Magic and up to Magic + MapLength; a value equal to Magic counts as
    ''' not a pointer.
    ''' </summary>
    Function IsOffset(ByVal intOffset As Long) As Boolean
        If intOffset > Map.Magic And intOffset <= (Map.Magic + Map.MapLength) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies Size bytes starting at Offset in the map into a new file at Path, replacing any
    ''' existing file.
    ''' </summary>
    Function SaveMeta(ByVal Path As String, ByVal Offset As Integer, ByVal Size As Integer)

        Dim fs As New FileStream(Path, FileMode.Create)
        Dim BW1 As New BinaryReader(fs)
        Dim fs2 As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR2 As New BinaryReader(fs2)
        BR2.BaseStream.Seek(Offset, 0)
        For i As Integer = 1 To Size
            BW1.BaseStream.WriteByte(BR2.ReadByte)
        Next
        BR2.Close()
        BR2 = Nothing
        BW1.Close()
        BW1 = Nothing

    End Function

    ''' <summary>
    ''' Overwrites the map at Offset with the whole content of Filename, one byte at a time;
    ''' AddModel relies on the gap at Offset being at least that long.
    ''' </summary>
    Function InjectMeta2(ByVal Filename, ByVal Offset) As String
        Dim fs As New FileStream(Filename, FileMode.Open)
        Dim BR1 As New BinaryReader(fs)
        Dim fs2 As New FileStream(Map.MapFile, FileMode.Open)
        Dim Br2 As New BinaryReader(fs2)
        Br2.BaseStream.Seek(Offset, 0)
        For i As Integer = 1 To BR1.BaseStream.Length
            Br2.BaseStream.WriteByte(BR1.ReadByte)
        Next
        BR1.Close()
        fs.Close()
        BR1 = Nothing
        fs = Nothing
        Br2.Close()
        fs2.Close()
        Br2 = Nothing
        fs2 = Nothing
    End Function

    ''' <summary>
    ''' Overwrites every byte from Offset to the end of the map with &amp;H44.
    ''' </summary>
    Function FillIn(ByVal Offset) As String
        Dim fs As New FileStream(Map.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fs)
        BR.BaseStream.Seek(Offset, 0)
        For i As Integer = Offset To BR.BaseStream.Length
            BR.BaseStream.WriteByte(&H44)
        Next
        BR.Close()
        fs.Close()
        BR = Nothing
        fs = Nothing

    End Function
End Class
