' Reads and patches a map file's tag index, where each tag owns a 32-byte entry at
' HaloMap.IndexOffset + (TagNumber - 1) * 32. The Get and Set helpers seek into an entry by a
' fixed field offset: 0, 4 and 8 for the three four-character types, 12 for the identifier, 16 for
' the filename pointer and 20 for the meta pointer. Pointers become file positions by subtracting
' HaloMap.Magic. GetBSPInfo and GetBSPInfoH2 read a BSP block from an earlier tag's meta and
' redirect matching tags in HaloMap.Tags to that data. Fixid rewrites identifiers listed in a text
' file.
Imports System.IO
Imports Functions.Functions
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.Direct3DX
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Versions other than 5 and 7 leave MapSystem and HeaderLength as they were.
    ''' </summary>
    Public Function GetMapSystem()
        If HaloMap.MapVersion = 5 Then
            HaloMap.MapSystem = "Xbox"
            HaloMap.HeaderLength = 36
        End If
        If HaloMap.MapVersion = 7 Then
            HaloMap.MapSystem = "PC"
            HaloMap.HeaderLength = 40
        End If
    End Function
    Public Function GetMapType()
        ' Only type numbers 0 to 2 set MapType; any other value keeps the previous text.
        If HaloMap.MapTypeNum = 0 Then
            HaloMap.MapType = "Campaign Map"
        End If
        If HaloMap.MapTypeNum = 1 Then
            HaloMap.MapType = "Multiplayer Map"
        End If
        If HaloMap.MapTypeNum = 2 Then
            HaloMap.MapType = "User Interface"
        End If
    End Function

    ''' <summary>
    ''' Tag numbers are 1-based; with IndexOffset 1000 and tag 3 the entry starts at 1064 and the
    ''' meta pointer is read at 1084, then Magic is subtracted.
    ''' </summary>
    Public Function GetMetaOffset(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 20, SeekOrigin.Begin)
        GetMetaOffset = BR.ReadInt32 - HaloMap.Magic
    End Function

    Public Function GetIdent(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 12, SeekOrigin.Begin)
        GetIdent = BR.ReadInt32
    End Function

    ''' <summary>
    ''' Reads the same field as GetMetaOffset but returns the raw pointer without subtracting Magic.
    ''' </summary>
    Public Function GetSwapValue(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 20, SeekOrigin.Begin)
        GetSwapValue = BR.ReadInt32
    End Function

    ''' <summary>
    ''' The four type characters are stored reversed, so bytes "dcba" come back as "abcd".
    ''' </summary>
    Public Function GetTagType1(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32), SeekOrigin.Begin)
        GetTagType1 = ReverseString(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
    End Function
    Public Function GetTagType2(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 4, SeekOrigin.Begin)
        GetTagType2 = ReverseString(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
    End Function
    Public Function GetTagType3(ByVal TagNumber, ByVal BR) As String
        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 8, SeekOrigin.Begin)
        GetTagType3 = ReverseString(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
    End Function

    ''' <summary>
    ''' Follows the pointer at entry offset 16 and collects bytes up to the first zero byte; a zero
    ''' at the target gives an empty name.
    ''' </summary>
    Public Function GetFilename(ByVal TagNumber, ByVal BR)
        Dim i As Byte
        Dim TagFilename As String
        Dim Offset As Double

        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 16, SeekOrigin.Begin)
        Offset = BR.ReadInt32
        Offset = Offset - HaloMap.Magic

        BR.BaseStream.Seek(Offset, SeekOrigin.Begin)

        ' Starting at 1 lets the loop run at least once before the first byte is read.
        i = 1
        While Not (i = 0)
            i = BR.ReadByte
            If Not (i = 0) Then
                TagFilename = TagFilename & Chr(i)
            End If
        End While

        GetFilename = TagFilename
    End Function

    ''' <summary>
    ''' Opens its own stream instead of taking a reader, and returns the raw pointer with Magic not
    ''' subtracted.
    ''' </summary>
    Public Function GetFilenameOffset(ByVal TagNumber)
        Dim fsIn As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fsIn)

        BR.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 16, SeekOrigin.Begin)
        GetFilenameOffset = BR.ReadInt32
        BR.Close()
        fsIn.Close()
        BR = Nothing
        fsIn = Nothing
    End Function

    Public Function GetBSPInfo()
        ' With Resume Next, a failed read or seek moves on to the next statement, so bad data
        ' leaves fields unchanged instead of raising.
        On Error Resume Next
        Dim fsIn As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fsIn)

        ' The BSP count and block pointer sit 1444 bytes into the first tag's meta, so
        ' Tags(1).MetaOffset must already be loaded.
        BR.BaseStream.Position = ((HaloMap.Tags(1).MetaOffset) + 1444)
        BSPCount = BR.ReadInt32
        ReflexiveOffset = BR.ReadInt32 - HaloMap.Magic
        ' A block that would run past the end of the file is treated as empty; ReDim BSPS(-1) then
        ' gives an empty array and both loops below are skipped.
        If Not BSPBlockFits(BSPCount, ReflexiveOffset, BR.BaseStream.Length) Then
            BSPCount = 0
        End If
        ReDim BSPS(BSPCount - 1)

        BR.BaseStream.Seek(ReflexiveOffset, SeekOrigin.Begin)

        For i As Integer = 0 To BSPCount - 1
            ' Each field's file position is kept along with its value.
            BSPS(i).OffsetOffset = BR.BaseStream.Position
            BSPS(i).Offset = BR.ReadInt32
            BSPS(i).SizeOffset = BR.BaseStream.Position
            BSPS(i).Size = BR.ReadInt32
            BSPS(i).MagicOffset = BR.BaseStream.Position
            BSPS(i).Magic = BR.ReadInt32
            ' Skips 16 bytes so that the whole entry spans 32 bytes.
            BR.BaseStream.Seek(BR.BaseStream.Position + 16, SeekOrigin.Begin)
            BSPS(i).TagID = BR.ReadInt32
        Next

        ' Each tag whose Identifier equals a BSP TagID takes that entry's offset, size and magic,
        ' replacing what the index gave it.
        For j As Integer = 0 To UBound(BSPS)
            For k As Integer = 1 To HaloMap.NOTS
                If BSPS(j).TagID = HaloMap.Tags(k).Identifier Then

                    HaloMap.Tags(k).MetaOffset = BSPS(j).Offset
                    HaloMap.Tags(k).MetaSize = BSPS(j).Size
                    HaloMap.Tags(k).Magic = Nothing
                    HaloMap.Tags(k).Magic = BSPS(j).Magic
                End If
            Next
        Next

        BR.Close()
        fsIn.Close()
        BR = Nothing
        fsIn = Nothing
    End Function

    Private Function BSPBlockFits(ByVal Count As Integer, ByVal BlockOffset As Integer, ByVal StreamLength As Long) As Boolean
        ' Each BSP entry spans 32 bytes: offset, size, magic, 16 skipped bytes and tag id.
        If Count < 0 OrElse BlockOffset < 0 Then Return False
        ' Widening to Long keeps Count * 32 from overflowing; offset 1000 with 3 entries needs
        ' 1096 bytes or more.
        Return CLng(BlockOffset) + CLng(Count) * 32L <= StreamLength
    End Function

    Public Function GetBSPInfoH2()
        On Error Resume Next
        Dim fsIn As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BR As New BinaryReader(fsIn)

        ' Same layout as GetBSPInfo, but the block is read at 828 bytes into the third tag's meta.
        BR.BaseStream.Position = ((HaloMap.Tags(3).MetaOffset) + 828)
        BSPCount = BR.ReadInt32
        ReflexiveOffset = BR.ReadInt32 - HaloMap.Magic
        If Not BSPBlockFits(BSPCount, ReflexiveOffset, BR.BaseStream.Length) Then
            BSPCount = 0
        End If
        ReDim BSPS(BSPCount - 1)

        BR.BaseStream.Seek(ReflexiveOffset, SeekOrigin.Begin)

        For i As Integer = 0 To BSPCount - 1
            BSPS(i).OffsetOffset = BR.BaseStream.Position
            BSPS(i).Offset = BR.ReadInt32
            BSPS(i).SizeOffset = BR.BaseStream.Position
            BSPS(i).Size = BR.ReadInt32
            BSPS(i).MagicOffset = BR.BaseStream.Position
            BSPS(i).Magic = BR.ReadInt32
            BR.BaseStream.Seek(BR.BaseStream.Position + 16, SeekOrigin.Begin)
            BSPS(i).TagID = BR.ReadInt32
        Next

        For j As Integer = 0 To UBound(BSPS)
            For k As Integer = 1 To HaloMap.NOTS
                ' Unlike GetBSPInfo, only offset and size are replaced; each tag keeps its own
                ' Magic.
                If BSPS(j).TagID = HaloMap.Tags(k).Identifier Then

                    HaloMap.Tags(k).MetaOffset = BSPS(j).Offset
                    HaloMap.Tags(k).MetaSize = BSPS(j).Size
                End If
            Next
        Next

        BR.Close()
        fsIn.Close()
        BR = Nothing
        fsIn = Nothing
    End Function

    Public Function SetTagType1(ByVal TagNumber, ByVal TagTypeData) As String
        ' Any value that is not exactly four characters is ignored and nothing is written.
        If Len(TagTypeData) <> 4 Then Exit Function

        Dim fsOut As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BW As New BinaryReader(fsOut)

        ' Writing goes straight through BaseStream.WriteByte; the reader only provides the stream.
        BW.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32), SeekOrigin.Begin)
        ' Reversed so that GetTagType1 reads back the same text.
        TagTypeData = ReverseString(TagTypeData)
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 1, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 2, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 3, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 4, 1)))

        BW.Close()
        fsOut.Close()
        BW = Nothing
        fsOut = Nothing
    End Function

    ''' <summary>
    ''' Writes the second type field at entry offset 4, with the same four-character check and
    ''' reversal.
    ''' </summary>
    Public Function SetTagType2(ByVal TagNumber, ByVal TagTypeData) As String
        If Len(TagTypeData) <> 4 Then Exit Function

        Dim fsOut As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BW As New BinaryReader(fsOut)

        BW.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 4, SeekOrigin.Begin)
        TagTypeData = ReverseString(TagTypeData)
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 1, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 2, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 3, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 4, 1)))

        BW.Close()
        fsOut.Close()
        BW = Nothing
        fsOut = Nothing
    End Function
    ''' <summary>
    ''' Writes the third type field at entry offset 8.
    ''' </summary>
    Public Function SetTagType3(ByVal TagNumber, ByVal TagTypeData) As String
        If Len(TagTypeData) <> 4 Then Exit Function

        Dim fsOut As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BW As New BinaryReader(fsOut)

        BW.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 8, SeekOrigin.Begin)
        TagTypeData = ReverseString(TagTypeData)
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 1, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 2, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 3, 1)))
        BW.BaseStream.WriteByte(Asc(Mid(TagTypeData, 4, 1)))

        BW.Close()
        fsOut.Close()
        BW = Nothing
        fsOut = Nothing
    End Function

    Public Function SetFilename(ByVal TagNumber, ByVal Text, ByVal LenOfT, ByVal MaxLen)
        Dim fsOut As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BW As New BinaryReader(fsOut)
        Dim TagOffset As Double

        BW.BaseStream.Seek(HaloMap.IndexOffset + ((TagNumber - 1) * 32) + 16, SeekOrigin.Begin)
        TagOffset = BW.ReadInt32
        ' The name pointer is converted to a file position just as in GetFilename.
        TagOffset = TagOffset - HaloMap.Magic

        BW.BaseStream.Seek(TagOffset, SeekOrigin.Begin)

        ' When LenOfT differs from MaxLen, Text is padded with zero bytes, so "ab" with MaxLen 4
        ' becomes "ab" plus two zeros and the old name's tail is overwritten.
        If LenOfT <> MaxLen Then
            While Len(Text) < MaxLen
                If Len(Text) < MaxLen Then
                    Text = Text & Chr(0)
                End If
            End While
        End If

        ' Exactly MaxLen bytes are written, so a longer Text is cut to its first MaxLen
        ' characters.
        For i As Integer = 1 To MaxLen
            BW.BaseStream.WriteByte(Asc(Mid(Text, i, 1)))
        Next

        BW.Close()
        fsOut.Close()
        BW = Nothing
        fsOut = Nothing
    End Function

    ''' <summary>
    ''' Writes a 4-byte little-endian Integer at Offset. Any error jumps to err, which closes the
    ''' file, and the function returns with nothing raised.
    ''' </summary>
    Public Function WriteValue(ByVal Offset As Integer, ByVal Value As Integer, ByVal filename As String)
        On Error GoTo err
        Dim fsOut As New FileStream(filename, FileMode.Open)
        Dim BW As New BinaryWriter(fsOut)

        BW.BaseStream.Seek(Offset, SeekOrigin.Begin)
        BW.Write(Value)

        BW.Close()
        fsOut.Close()
        BW = Nothing
        fsOut = Nothing
' The normal path falls through to this label as well; fsOut was set to Nothing above, so this
' close runs only after an error.
err:
        If Not fsOut Is Nothing Then fsOut.Close()
    End Function
    ''' <summary>
    ''' Returns the whole text file as one string and closes the reader.
    ''' </summary>
    Public Function ReadFile(ByVal Filename) As String
        Dim Reader As StreamReader = File.OpenText(Filename)
        ReadFile = Reader.ReadToEnd
        Reader.Close()
    End Function
    Public Function Fixid(ByVal Filename) As String
        Dim FSout As New FileStream(HaloMap.MapFile, FileMode.Open)
        Dim BW As New BinaryWriter(FSout)
        Dim lines() As String
        Dim files() As String
        Dim lineID As Integer
        ' Lines are split on vbNewLine and fields on "|"; only lines whose first field is "LoneID"
        ' are acted on.
        lines = Split(ReadFile(Filename), vbNewLine)

        ' Stopping at UBound - 1 skips the last piece, which is empty when the file ends with a
        ' newline.
        For i As Integer = LBound(lines) To UBound(lines) - 1
            files = Split(lines(i), "|")
            If files(0) = "LoneID" Then
                ' The fourth and third fields are passed to the lookup in that order; a result
                ' above 0 is taken as a tag number.
                If LocateByTagClassAndFilename(files(3), files(2)) > 0 Then
                    ' Val turns the second field into a number, 0 if it is not numeric;
                    ' "LoneID|256|x|y" writes at 256 + 2048 = 2304.
                    BW.BaseStream.Seek(Val(files(1)) + &H800, SeekOrigin.Begin)
                    lineID = CInt(HaloMap.Tags(LocateByTagClassAndFilename(files(3), files(2))).Identifier)
                    BW.Write(lineID)
                Else
                    ' When no tag matches, a fixed value is written at the same position instead.
                    BW.BaseStream.Seek(Val(files(1)) + &H800, SeekOrigin.Begin)
                    lineID = -508755911
                    BW.Write(lineID)
                End If
            End If
        Next

        BW.Close()
        FSout.Close()
        BW = Nothing
        FSout = Nothing
    End Function

End Class
