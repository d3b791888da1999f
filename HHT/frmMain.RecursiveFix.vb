Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Win32

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds Value to each 4-byte field in the meta of non-sbsp tags that IsOffset accepts as an
    ''' address and that points into the tag's own meta or at some tag's FileOffset. It opens its
    ''' own read-write stream on HaloMap.MapFile, so both StartRecursive overloads call it before
    ''' opening theirs.
    ''' </summary>
    Public Function DoReflexives(ByVal Value As Integer)
        Dim BinReader As BinaryReader
        Dim BinWriter As BinaryWriter
        Dim FS As FileStream

        Dim Ints() As String
        Dim Address As Integer
        Dim RefOffset As Integer
        Dim WriteOffset As Integer
        Dim FileOffset As Long

        Dim tl As Integer
        Dim t As Integer
        Dim l As Integer

        FS = New FileStream(HaloMap.MapFile, FileMode.Open)
        BinReader = New BinaryReader(FS)
        BinWriter = New BinaryWriter(FS)

        For t = 1 To HaloMap.NOTS
            If HaloMap.Tags(t).TagType1 <> "sbsp" Then
                ' The division is not integer division, so this only skips tags whose MetaSize is
                ' zero.
                If HaloMap.Tags(t).MetaSize / 4 > 0 Then
                    'In order for writing to be properly performed, a tag must have read the information inside of. Sadly, as of this
                    'time there is no function to do so. Just going to reexamine the tag (just the meta) for offsets, instead of creating
                    'a permanant function.
                    Debug.WriteLine(t)
                    ' Entry l of Ints is treated as the field at MetaOffset + l * 4. The tests
                    ' below use these copies, while each patch rereads the field from the file.
                    HHT_Functions.GetInts(HaloMap.Tags(t).MetaOffset, HaloMap.Tags(t).MetaSize / 4, Ints, BinReader)

                    For l = 0 To UBound(Ints)
                        Address = Ints(l)
                        ' Zero, -1 and &HCACACACA are never treated as addresses.
                        If Address <> 0 And Address <> -1 And Address <> &HCACACACA Then
                            ' Addresses become file offsets by subtracting Magic. With Magic 1000,
                            ' address 5000 is file offset 4000.
                            FileOffset = Address - HaloMap.Magic
                            If IsOffset(Address) Then
                                ' The range includes its end, so an address at exactly MetaOffset
                                ' + MetaSize still counts as inside the tag's own meta.
                                If FileOffset >= HaloMap.Tags(t).MetaOffset And FileOffset <= HaloMap.Tags(t).MetaOffset + HaloMap.Tags(t).MetaSize Then
                                    'Reflexive is within the meta
                                    WriteOffset = HaloMap.Tags(t).MetaOffset + (l * 4)
                                    BinReader.BaseStream.Seek(WriteOffset, SeekOrigin.Begin)
                                    RefOffset = BinReader.ReadInt32
                                    BinWriter.BaseStream.Seek(WriteOffset, SeekOrigin.Begin)
                                    ' The field gets its current value plus Value, so 5000 with
                                    ' Value 70 becomes 5070.
                                    BinWriter.Write(Value + RefOffset)
                                Else
                                    ' An address outside the meta is patched once for every tag
                                    ' whose FileOffset equals it. With no match, the field is left
                                    ' alone.
                                    For tl = 1 To HaloMap.NOTS
                                        If FileOffset = HaloMap.Tags(tl).FileOffset Then
                                            WriteOffset = HaloMap.Tags(t).MetaOffset + (l * 4)
                                            BinReader.BaseStream.Seek(WriteOffset, SeekOrigin.Begin)
                                            RefOffset = BinReader.ReadInt32
                                            BinWriter.BaseStream.Seek(WriteOffset, SeekOrigin.Begin)
                                            BinWriter.Write(Value + RefOffset)
                                        End If
                                    Next tl
                                End If
                            End If
                        End If 'Address if
                    Next l
                End If 'Tag Meta > 0 if
            End If ' sbsp if
        Next t

        BinWriter.Close()
        BinWriter = Nothing
        BinReader.Close()
        BinReader = Nothing
        FS.Close()
        FS = Nothing
    End Function

    ''' <summary>
    ''' Returns "filename|class1|class2|class3" from the Filename line and the 12-character Tags
    ''' line of a .data file, with later lines overriding earlier ones. A missing file gives
    ''' "None|Null|Null|Null", which GetFiles treats as the end of a branch.
    ''' </summary>
    Public Function GetInfo(ByVal Filename) As String
        Dim tempData As String
        Dim Lines() As String
        Dim line() As String
        Dim lasti As Integer
        Dim p As String
        Dim i As String
        Dim j As String
        Dim k As String

        If File.Exists(Filename) Then
            tempData = ReadFile(Filename)
            Lines = Split(tempData, vbNewLine)
            ' The last split element is never examined, so a final line counts only when the file
            ' ends with a line break.
            For lasti = LBound(Lines) To UBound(Lines) - 1
                line = Split(Lines(lasti), "|")
                If line(0) = "Tags" Then
                    ' A class written as "null" becomes four Chr(255) characters, so
                    ' "bitmnullnull" yields "bitm" and two such strings.
                    i = IIf(line(1).Substring(0, 4) = "null", Chr(255) & Chr(255) & Chr(255) & Chr(255), line(1).Substring(0, 4))
                    j = IIf(line(1).Substring(4, 4) = "null", Chr(255) & Chr(255) & Chr(255) & Chr(255), line(1).Substring(4, 4))
                    k = IIf(line(1).Substring(8, 4) = "null", Chr(255) & Chr(255) & Chr(255) & Chr(255), line(1).Substring(8, 4))
                ElseIf line(0) = "Filename" Then
                    p = line(1)
                End If
            Next lasti
            Return p & "|" & i & "|" & j & "|" & k
        Else
            Return "None|Null|Null|Null"
        End If
    End Function

    ''' <summary>
    ''' Rewrites pointers in an injected tag's meta from its .data file through its own stream on
    ''' the map file. Every position is a field offset plus the tag's MetaOffset, so HaloMap must
    ''' already list the tag.
    ''' </summary>
    Public Function RecursiveFix(ByVal Filename) As String
        Dim line() As String
        Dim Lines() As String
        Dim tempData As String
        Dim BinWriter As BinaryWriter
        Dim i As String
        Dim j As String
        Dim k As String
        Dim lasti As Integer
        Dim Address As Integer
        Dim FS As FileStream
        Dim metaStart As Object
        Dim TempInfo As String

        FS = New FileStream(HaloMap.MapFile, FileMode.Open)
        BinWriter = New BinaryWriter(FS)

        TempInfo = GetInfo(Filename)
        metaStart = HaloMap.Tags(LocateByTagClassAndFilename(Split(TempInfo, "|")(1), Split(TempInfo, "|")(0))).MetaOffset

        tempData = ReadFile(Filename)
        Lines = Split(tempData, vbNewLine)
        For lasti = LBound(Lines) To UBound(Lines) - 1
            line = Split(Lines(lasti), "|")
            If line(0) = "Tags" Then
                i = line(1).Substring(0, 4)
                j = line(1).Substring(4, 4)
                k = line(1).Substring(8, 4)
            ElseIf line(0) = "Reflexive" Then
                'reflexive|Offset|Unknown1|Count|Address
                BinWriter.BaseStream.Seek(Val(line(1)) + metaStart, SeekOrigin.Begin)
                ' With metaStart 2000, "Reflexive|16|128" writes 2128 + Magic at 2016.
                Address = Val(line(2)) + metaStart + HaloMap.Magic
                BinWriter.Write(Address)
            ElseIf line(0) = "Dependency" Then
                'dependency|offset|classname|filename
                If LocateByTagClassAndFilename(line(3), line(2)) > 0 Then
                    ' Field 3 is passed as the class and field 2 as the filename. A found target
                    ' gets its FileOffset + Magic written 8 bytes before the field and its
                    ' Identifier in the field.
                    BinWriter.BaseStream.Seek((Val(line(1)) + metaStart) - 8, SeekOrigin.Begin)
                    Address = HaloMap.Tags(LocateByTagClassAndFilename(line(3), line(2))).FileOffset + HaloMap.Magic
                    BinWriter.Write(Address)
                    BinWriter.BaseStream.Seek(Val(line(1)) + metaStart, SeekOrigin.Begin)
                    Address = CType(HaloMap.Tags(LocateByTagClassAndFilename(line(3), line(2))).Identifier, Integer)
                    BinWriter.Write(Address)
                End If
            ElseIf line(0) = "LoneID" Then
                ' A LoneID line gets only the Identifier. Lines whose target is not in the map
                ' leave the meta unchanged.
                If LocateByTagClassAndFilename(line(3), line(2)) > 0 Then
                    BinWriter.BaseStream.Seek(Val(line(1)) + metaStart, SeekOrigin.Begin)
                    Address = CType(HaloMap.Tags(LocateByTagClassAndFilename(line(3), line(2))).Identifier, Integer)
                    BinWriter.Write(Address)
                End If
            End If
        Next lasti

        BinWriter.Close()
        FS.Close()
        BinWriter = Nothing
        FS = Nothing
    End Function

    ''' <summary>
    ''' Fills the last slot of RTags with this .meta file, then follows its dependencies depth
    ''' first. The caller must make room first: StartRecursive does ReDim RTags(0), and each
    ''' recursive step adds one slot before calling. MetaLen is 0 when the .meta file is missing.
    ''' </summary>
    Public Sub GetFiles(ByVal Path As String, ByVal Filename As String)
        Dim recInfo As String

        recInfo = GetInfo(Filename & ".data")

        RTags(UBound(RTags)).Filename = Split(recInfo, "|")(0)
        RTags(UBound(RTags)).Tags = Split(recInfo, "|")(1) & Split(recInfo, "|")(2) & Split(recInfo, "|")(3)
        RTags(UBound(RTags)).FilePath = Filename
        RTags(UBound(RTags)).MetaLen = If(File.Exists(Filename), FileLen(Filename), 0)
        If RTags(UBound(RTags)).Filename <> "None" Then
            Dim data As String
            Dim Lines() As String
            Dim line() As String
            Dim lasti As Integer

            data = ReadFile(Filename & ".data")
            Lines = Split(data, vbNewLine)
            For lasti = LBound(Lines) To UBound(Lines) - 1
                line = Split(Lines(lasti), "|")
                If line(0) = "Dependency" Then
                    ' Only dependencies with a negative map lookup that are not already queued are
                    ' followed, so a tag reached twice, or through a cycle, is collected once.
                    If LocateByTagClassAndFilename(line(3), line(2)) < 0 Then
                        If SearchArray(line(3), line(2)) = False Then
                            ' Doubled backslashes are collapsed, so Path "C:\t\" with "a\b" and
                            ' "bitm" gives "C:\t\a\b[bitm].meta".
                            Dim depFile As String = Replace(Path & "\" & line(2) & "[" & line(3) & "].meta", "\\", "\")
                            If IsWithinFolder(Path, depFile) Then
                                ReDim Preserve RTags(UBound(RTags) + 1)
                                GetFiles(Path, depFile)
                                Application.DoEvents()
                            End If
                        End If
                    End If
                End If
            Next lasti
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when Candidate, after GetFullPath resolves "." and ".." parts, lies
    ''' strictly inside Folder, ignoring case. For Folder "C:\t", "C:\t\..\x[bitm].meta" resolves
    ''' outside and gives False. Any exception also gives False.
    ''' </summary>
    Private Function IsWithinFolder(ByVal Folder As String, ByVal Candidate As String) As Boolean
        Try
            Dim baseFull As String = System.IO.Path.GetFullPath(Replace(Folder & "\", "\\", "\").Replace("\", IO.Path.DirectorySeparatorChar))
            If Not baseFull.EndsWith(IO.Path.DirectorySeparatorChar) Then baseFull = baseFull & IO.Path.DirectorySeparatorChar
            Dim candFull As String = System.IO.Path.GetFullPath(Candidate.Replace("\", IO.Path.DirectorySeparatorChar))
            Return candFull.Length > baseFull.Length AndAlso String.Compare(candFull, 0, baseFull, 0, baseFull.Length, True) = 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches Filename and only the first of the three classes held in Tags.
    ''' </summary>
    Public Function SearchArray(ByVal TagClass As String, ByVal Filename As String) As Boolean
        Dim lasti As Integer

        SearchArray = False
        For lasti = 0 To UBound(RTags)
            If RTags(lasti).Filename = Filename And RTags(lasti).Tags.Substring(0, 4) = TagClass Then SearchArray = True : Exit For
        Next lasti
    End Function
End Class
