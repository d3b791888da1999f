''' <summary>
''' Reads one sound tag's nested tables from a map file into SoundTag, then either dumps each raw
''' chunk to its own snd![c-o].raw file or writes such files back into the map. One of the
''' ReadHeader methods must run first, because every extract, inject and rebuild method walks the
''' counts and offsets it leaves in SoundTag. InjectData points each 124-byte entry at its new raw
''' position, saves the data from IndexHeader up to UncompLength, writes the raw files there padded
''' to 2048 bytes, then puts the saved data after them. RebuildFix and RebuildInject do the same
''' pointer and write steps against a RawLocation held by the caller.
''' </summary>
Public Class Sound

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Supplies the file path, tag table and Magic; ReadHeader and the inject methods also change
    ''' its IndexHeader and UncompLength as they go.
    ''' </summary>
    Dim Map As Functions.Functions.HaloMapStruct


    ''' <summary>
    ''' Count and file offset of an array of fixed-size entries; ReadHeader and ReadHeader2 store
    ''' the offset with Map.Magic already subtracted.
    ''' </summary>
    Structure Reflexive
        Dim Count As Integer
        Dim Offset As Integer
    End Structure

    ''' <summary>
    ''' Size comes from byte 64 of a 124-byte entry and RawOffset from byte 72, the field that
    ''' FixReflexive and FixReflexive2 rewrite.
    ''' </summary>
    Structure Packet
        Dim RawOffset As Integer
        Dim Size As Integer
    End Structure

    ''' <summary>
    ''' First locates the 124-byte entries under one 72-byte entry, and Pitch holds one Packet per
    ''' entry, sized to First.Count.
    ''' </summary>
    Structure SubStruct
        Dim First As Reflexive

        Dim Pitch() As Packet

    End Structure

    Structure Encapsulator
        Dim Header As Reflexive
        Dim Permutation() As SubStruct
    End Structure


    Dim TagNumber As Integer
    Dim MetaOffset As Integer

    ''' <summary>
    ''' Its counts drive every loop below and the [c-o] file names, where c indexes Permutation and
    ''' o indexes Pitch.
    ''' </summary>
    Dim SoundTag As Encapsulator

    Sub New(ByVal Halomap As Functions.Functions.HaloMapStruct, ByVal Tag As Integer)
        InitializeComponent()
        Map = Halomap

        Me.Visible = True
        TagNumber = Tag
        ReadHeader()
    End Sub


    Public Sub SelectSound(ByRef Halomap As Functions.Functions.HaloMapStruct, ByVal Tag As Integer)
        Map = Halomap

        Me.Visible = True
        TagNumber = Tag

        ReadHeader()
    End Sub

    Public Sub SelectSound2(ByRef Halomap As Functions.Functions.HaloMapStruct, ByVal Tag As Integer, ByVal BR As System.IO.BinaryReader)
        Map = Halomap

        Me.Visible = True
        TagNumber = Tag

        ReadHeader2(BR)
    End Sub


    Public Sub Unload()

    End Sub

    ''' <summary>
    ''' Opens and closes its own stream on Map.MapFile, so nothing else may hold the file open.
    ''' </summary>
    Function ReadHeader()
        MetaOffset = Map.Tags(TagNumber).MetaOffset

        Dim FS As New IO.FileStream(Map.MapFile, IO.FileMode.Open)
        Dim BR As New IO.BinaryReader(FS)
        ' Offset 8 holds the length that InjectData later uses to bound the data it moves.
        BR.BaseStream.Seek(8, 0)
        Map.UncompLength = BR.ReadInt32
        ' At +152 the tag holds a count and then a pointer; subtracting Magic turns the pointer
        ' into a file offset.
        BR.BaseStream.Seek(MetaOffset + 152, 0)
        SoundTag.Header.Count = EntryCount(BR.ReadInt32, 72, BR)
        SoundTag.Header.Offset = BR.ReadInt32 - Map.Magic

        ReDim SoundTag.Permutation(SoundTag.Header.Count - 1)
        Dim i, f As Integer
        For i = 0 To SoundTag.Header.Count - 1
            ' Each 72-byte record keeps its own count and pointer at byte 60.
            BR.BaseStream.Seek(SoundTag.Header.Offset + i * (72) + 60, 0)
            SoundTag.Permutation(i).First.Count = EntryCount(BR.ReadInt32, 124, BR)
            SoundTag.Permutation(i).First.Offset = BR.ReadInt32 - Map.Magic
            ' A count of 0 gives an empty Pitch array, so the inner loop below skips that entry.
            ReDim SoundTag.Permutation(i).Pitch(SoundTag.Permutation(i).First.Count - 1)
        Next
        For i = 0 To SoundTag.Header.Count - 1
            For f = 0 To (SoundTag.Permutation(i).First.Count - 1)
                BR.BaseStream.Seek(SoundTag.Permutation(i).First.Offset + 124 * f + 64, 0)
                SoundTag.Permutation(i).Pitch(f).Size = BR.ReadInt32
                ' Skips the 4 bytes between Size at +64 and RawOffset at +72.
                BR.BaseStream.Position += 4
                SoundTag.Permutation(i).Pitch(f).RawOffset = BR.ReadInt32
            Next
        Next

        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing

    End Function

    ''' <summary>
    ''' Same reads as ReadHeader, but through the caller's reader, which it leaves open.
    ''' </summary>
    Function ReadHeader2(ByVal BR As IO.BinaryReader)
        MetaOffset = Map.Tags(TagNumber).MetaOffset

        BR.BaseStream.Seek(8, 0)
        Map.UncompLength = BR.ReadInt32
        BR.BaseStream.Seek(MetaOffset + 152, 0)
        SoundTag.Header.Count = EntryCount(BR.ReadInt32, 72, BR)
        SoundTag.Header.Offset = BR.ReadInt32 - Map.Magic

        ReDim SoundTag.Permutation(SoundTag.Header.Count - 1)
        Dim i, f As Integer
        For i = 0 To SoundTag.Header.Count - 1
            BR.BaseStream.Seek(SoundTag.Header.Offset + i * (72) + 60, 0)
            SoundTag.Permutation(i).First.Count = EntryCount(BR.ReadInt32, 124, BR)
            SoundTag.Permutation(i).First.Offset = BR.ReadInt32 - Map.Magic
            ReDim SoundTag.Permutation(i).Pitch(SoundTag.Permutation(i).First.Count - 1)
        Next
        For i = 0 To SoundTag.Header.Count - 1
            For f = 0 To (SoundTag.Permutation(i).First.Count - 1)
                BR.BaseStream.Seek(SoundTag.Permutation(i).First.Offset + 124 * f + 64, 0)
                SoundTag.Permutation(i).Pitch(f).Size = BR.ReadInt32
                BR.BaseStream.Position += 4
                SoundTag.Permutation(i).Pitch(f).RawOffset = BR.ReadInt32
            Next
        Next

    End Function


    ''' <summary>
    ''' Uses offsets relative to MetaOffset instead of Magic: the table sits 164 bytes past
    ''' MetaOffset, stored pointers get 164 added, and MetaOffset is added at each seek.
    ''' Map.UncompLength is not read here.
    ''' </summary>
    Function ReadHeader3(ByVal BR As IO.BinaryReader, ByVal MetaOffset As Integer)

        BR.BaseStream.Seek(MetaOffset + 152, 0)
        SoundTag.Header.Count = EntryCount(BR.ReadInt32, 72, BR)
        SoundTag.Header.Offset = 164

        ReDim SoundTag.Permutation(SoundTag.Header.Count - 1)
        Dim i, f As Integer
        For i = 0 To SoundTag.Header.Count - 1
            BR.BaseStream.Seek(SoundTag.Header.Offset + i * (72) + 60 + MetaOffset, 0)
            SoundTag.Permutation(i).First.Count = EntryCount(BR.ReadInt32, 124, BR)
            SoundTag.Permutation(i).First.Offset = BR.ReadInt32 + 164
            ReDim SoundTag.Permutation(i).Pitch(SoundTag.Permutation(i).First.Count - 1)
        Next
        For i = 0 To SoundTag.Header.Count - 1
            For f = 0 To (SoundTag.Permutation(i).First.Count - 1)
                BR.BaseStream.Seek(SoundTag.Permutation(i).First.Offset + 124 * f + 64 + MetaOffset, 0)
                SoundTag.Permutation(i).Pitch(f).Size = BR.ReadInt32
                BR.BaseStream.Position += 4
                SoundTag.Permutation(i).Pitch(f).RawOffset = BR.ReadInt32
            Next
        Next


    End Function

    Function ExtractData(ByVal Path)

        Dim FS As New IO.FileStream(Map.MapFile, IO.FileMode.Open)
        Dim BR As New IO.BinaryReader(FS)

        Dim c, o As Integer

        For c = 0 To SoundTag.Header.Count - 1
            For o = 0 To SoundTag.Permutation(c).First.Count - 1
                ' Replace collapses the doubled backslash when Path already ends in one;
                ' FileMode.Create overwrites an existing file.
                Dim FS2 As New IO.FileStream(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\"), IO.FileMode.Create)
                Dim BW As New IO.BinaryWriter(FS2)


                BR.BaseStream.Seek(SoundTag.Permutation(c).Pitch(o).RawOffset, 0)
                ' RawLength trims the read so a chunk that runs past the end of the map yields
                ' only the bytes that exist.
                BW.Write(BR.ReadBytes(RawLength(SoundTag.Permutation(c).Pitch(o), BR)))


                BW.Close()
                BW = Nothing

                FS2.Close()
                FS2 = Nothing
            Next
        Next

        BR.Close()
        BR = Nothing
        FS.Close()
        FS = Nothing

    End Function

    Function ExtractData2(ByVal Path As String, ByVal BR As IO.BinaryReader)

        Dim c, o As Integer

        For c = 0 To SoundTag.Header.Count - 1
            For o = 0 To SoundTag.Permutation(c).First.Count - 1
                Dim FS2 As New IO.FileStream(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\"), IO.FileMode.Create)
                Dim BW As New IO.BinaryWriter(FS2)


                BR.BaseStream.Seek(SoundTag.Permutation(c).Pitch(o).RawOffset, 0)
                BW.Write(BR.ReadBytes(RawLength(SoundTag.Permutation(c).Pitch(o), BR)))


                BW.Close()
                BW = Nothing

                FS2.Close()
                FS2 = Nothing
            Next
        Next


    End Function

    Function InjectData(ByVal Path)
        ' All files are checked before the map is opened, so a missing file means nothing is
        ' written.
        If FilesExist(Path) = True Then
            Dim FS As New IO.FileStream(Map.MapFile, IO.FileMode.Open)
            Dim BW As New IO.BinaryWriter(FS)
            Dim BR As New IO.BinaryReader(FS)

            Dim rawtagstart As Long = Map.IndexHeader
            Dim c, o As Integer

            For c = 0 To SoundTag.Header.Count - 1
                For o = 0 To SoundTag.Permutation(c).First.Count - 1
                    ' Each call writes the current IndexHeader into the entry's +72 field and
                    ' advances IndexHeader by the file length rounded up to 2048. For example,
                    ' files of 5000 and 2048 bytes starting at 100000 get pointers 100000 and
                    ' 106144.
                    FixReflexive(o, c, FileLen(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\")), BW)
                Next
            Next

            ' Resets IndexHeader so the writes below start where the first pointer points.
            Map.IndexHeader = rawtagstart
            BR.BaseStream.Seek(Map.IndexHeader, 0)
            ' Read only after the pointers are rewritten, so any updated entries lying in this
            ' range move with the saved data. Math.Max keeps the length at 0 if IndexHeader is
            ' past the end of the stream.
            Dim TempData() As Byte = BR.ReadBytes(CInt(Math.Min(CLng(Map.UncompLength - Map.IndexHeader), Math.Max(0L, BR.BaseStream.Length - Map.IndexHeader))))
            For c = 0 To SoundTag.Header.Count - 1
                For o = 0 To SoundTag.Permutation(c).First.Count - 1


                    Inject(Replace(Path & "\snd![" & c & "-" & o & "].raw", "\\", "\"), Map.IndexHeader, BW)

                    ' Advances IndexHeader past the chunk and its padding, which keeps it in step
                    ' with the pointers set above.
                    AddBytes(FileLen(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\")), BW)

                Next
            Next


            ' The saved data lands right after the last padded chunk.
            BW.BaseStream.Seek(Map.IndexHeader, 0)
            BW.Write(TempData)

            BR.Close()
            BR = Nothing
            FS.Close()
            FS = Nothing


        Else
            MsgBox("Some raw files are missing.", MsgBoxStyle.OkOnly)
        End If
    End Function


    ''' <summary>
    ''' Sets pointers only; RawLocation ends past all rounded chunk sizes, so the caller must pass
    ''' RebuildInject the same starting value for the data to land where the pointers say.
    ''' </summary>
    Function RebuildFix(ByVal Path As String, ByVal BW As IO.BinaryWriter, ByRef RawLocation As Long)
        If FilesExist(Path) = True Then

            Dim c, o As Integer
            For c = 0 To SoundTag.Header.Count - 1
                For o = 0 To SoundTag.Permutation(c).First.Count - 1
                    FixReflexive2(o, c, FileLen(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\")), BW, RawLocation)
                Next
            Next


        Else
            MsgBox("Some raw files are missing.", MsgBoxStyle.OkOnly)
        End If
    End Function


    ''' <summary>
    ''' Writes each file at RawLocation and pads it to 2048, advancing RawLocation by the same
    ''' rounded amount that RebuildFix used.
    ''' </summary>
    Function RebuildInject(ByVal Path As String, ByVal BW As IO.BinaryWriter, ByRef RawLocation As Long)
        If FilesExist(Path) = True Then

            Dim c, o As Integer
            For c = 0 To SoundTag.Header.Count - 1
                For o = 0 To SoundTag.Permutation(c).First.Count - 1
                    Inject(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\"), RawLocation, BW)
                    AddBytes2(FileLen(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\")), BW, RawLocation)
                Next
            Next
        Else
            MsgBox("Some raw files are missing.", MsgBoxStyle.OkOnly)
        End If
    End Function


    Private Function EntryCount(ByVal Count As Integer, ByVal EntrySize As Integer, ByVal BR As IO.BinaryReader) As Integer
        ' The CLng product avoids Integer overflow, so a count such as 30,000,000 entries of 124
        ' bytes throws EndOfStreamException instead of wrapping.
        If CLng(Count) * EntrySize > BR.BaseStream.Length Then Throw New IO.EndOfStreamException()
        Return Count
    End Function

    Private Function RawLength(ByVal Chunk As Packet, ByVal BR As IO.BinaryReader) As Integer
        ' For a 10,000-byte stream, RawOffset 9000 and Size 4096 give 1000 bytes; a RawOffset past
        ' the end gives 0.
        Return CInt(Math.Min(CLng(Chunk.Size), Math.Max(0L, BR.BaseStream.Length - Chunk.RawOffset)))
    End Function

    ''' <summary>
    ''' Acts as a ceiling for positive values (2.44 becomes 3); a negative fraction is returned
    ''' unchanged.
    ''' </summary>
    Function RoundUp(ByVal X As Double)
        If X > Fix(X) Then
            X = Fix(X) + 1
        End If
        Return X
    End Function

    ''' <summary>
    ''' Len 5000 moves IndexHeader 5000 past the chunk, writes 1144 zero bytes (6144 - 5000), then
    ''' adds 1144 more; a Len that is a multiple of 2048 writes no padding.
    ''' </summary>
    Function AddBytes(ByVal Len As Integer, ByVal BW As IO.BinaryWriter)
        'Add bytes as padding for the end of the raw.
        Map.IndexHeader += Len
        Map.UncompLength += Len
        BW.BaseStream.Seek(Map.IndexHeader, 0)
        Dim qq As Integer
        For qq = 1 To ((RoundUp(Len / 2048) * 2048) - Len)
            BW.Write(CByte(0))
        Next
        'end padding
        Map.IndexHeader += ((RoundUp(Len / 2048) * 2048) - Len)

        Map.UncompLength += ((RoundUp(Len / 2048) * 2048) - Len)
        ' The header keeps IndexHeader at offset 16 and UncompLength at offset 8.
        WriteValue(16, Map.IndexHeader, BW)

        WriteValue(8, Map.UncompLength, BW)
    End Function

    ''' <summary>
    ''' Same padding as AddBytes, but it advances the caller's Rawlocation and updates only the
    ''' length at offset 8.
    ''' </summary>
    Function AddBytes2(ByVal Len As Integer, ByVal BW As IO.BinaryWriter, ByRef Rawlocation As Long)
        'Add bytes as padding for the end of the raw.
        Rawlocation += Len
        Map.UncompLength += Len
        BW.BaseStream.Seek(Rawlocation, 0)
        Dim qq As Integer
        For qq = 1 To ((RoundUp(Len / 2048) * 2048) - Len)
            BW.Write(CByte(0))
        Next
        'end padding
        Rawlocation += ((RoundUp(Len / 2048) * 2048) - Len)

        Map.UncompLength += ((RoundUp(Len / 2048) * 2048) - Len)
        WriteValue(8, Map.UncompLength, BW)
    End Function

    Function FixReflexive2(ByVal Number As Integer, ByVal x As Integer, ByVal Length As Integer, ByVal BW As IO.BinaryWriter, ByRef Rawlocation As Long)

        ' Byte 72 of entry Number under record x is the RawOffset field read by ReadHeader.
        WriteValue(SoundTag.Permutation(x).First.Offset + (124 * Number) + 72, Rawlocation, BW)

        Rawlocation += RoundUp(Length / 2048) * 2048


    End Function

    Function FixReflexive(ByVal Number As Integer, ByVal x As Integer, ByVal Length As Integer, ByVal BW As IO.BinaryWriter)

        WriteValue(SoundTag.Permutation(x).First.Offset + (124 * Number) + 72, Map.IndexHeader, BW)

        Map.IndexHeader += (RoundUp(Length / 2048) * 2048)


    End Function

    ''' <summary>
    ''' BinaryWriter writes the Integer as 4 little-endian bytes, matching how the ReadInt32 calls
    ''' read it back.
    ''' </summary>
    Function WriteValue(ByVal Offset As Integer, ByVal Value As Integer, ByVal BW As IO.BinaryWriter)
        BW.BaseStream.Seek(Offset, 0)
        BW.Write(Value)

    End Function

    Function FilesExist(ByVal Path) As Boolean
        Dim c, o As Integer
        For c = 0 To SoundTag.Header.Count - 1
            For o = 0 To SoundTag.Permutation(c).First.Count - 1
                ' Exit Function returns the default False when any file is missing; with no
                ' entries at all, the result is True.
                If IO.File.Exists(Replace(Path & "\snd!" & "[" & c & "-" & o & "].raw", "\\", "\")) = False Then Exit Function
            Next
        Next
        Return True

    End Function

    ''' <summary>
    ''' Copies the whole file into BW starting at Offset, byte by byte, and moves BW's position to
    ''' the end of what it wrote.
    ''' </summary>
    Function Inject(ByVal Filename As String, ByVal Offset As Integer, ByVal BW As IO.BinaryWriter) As String
        ' FileMode.Open throws if the file is missing, which FilesExist guards against in the
        ' callers.
        Dim FS2 As New IO.FileStream(Filename, IO.FileMode.Open)
        Dim BR As New IO.BinaryReader(FS2)

        BW.BaseStream.Seek(Offset, 0)

        Dim QQ As Integer
        For QQ = 1 To BR.BaseStream.Length
            BW.Write(BR.ReadByte)
        Next


        BR.Close()
        FS2.Close()
        BR = Nothing
        FS2 = Nothing
    End Function

End Class
