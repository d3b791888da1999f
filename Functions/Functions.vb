' Reads a binary map file into in-memory structures and groups its tags into a TreeView. The map
' structure's Load checks a four-byte signature and reads the version, type and name. It then
' finds the tag index and reads one 32-byte entry per tag through GetTagInfo. GetMetaSize then
' derives each tag's metadata size from the gap to the next larger metadata offset, and
' LoadTreeview builds the tree. GetMapSystem must set HeaderLength before Magic is derived, and
' Magic must exist before any index entry is read, because it turns stored pointers into file
' offsets. BitmapMap separately reads a bitmaps file's index of name, length and offset records,
' and the shared helpers at the top handle unsigned conversion, bounded arithmetic and backslash
' paths.
Imports System.Windows.Forms

Public Class Functions
    ''' <summary>
    ''' Hex renders the 32 bits of i as hex digits, so a negative input yields its two's-complement
    ''' pattern (-1 gives "FFFFFFFF"), which CLng then parses back as a Long.
    ''' </summary>
    Public Shared Function Unsigned(ByVal i As Integer) As Long
        Return CLng("&H" & Hex(i))
    End Function
    ''' <summary>
    ''' NumberOne is widened to Long so the add or subtract itself cannot overflow. Convert.ToUInt32
    ''' throws when the result is below 0 or above UInt32.MaxValue, and the Catch turns that into 0,
    ''' e.g. 5 - 7 = -2 gives 0. An operand outside the two cases falls through the Select and
    ''' returns the default 0.
    ''' </summary>
    Public Shared Function UMath(ByVal o As OperandEnum, ByVal NumberOne As UInt32, ByVal NumberTwo As Integer) As UInt32
        Dim NewNumberOne As Long
        Try
            NewNumberOne = Convert.ToInt64(NumberOne)
            Select Case o
                Case OperandEnum.Add
                    Return Convert.ToUInt32(NewNumberOne + NumberTwo)
                Case OperandEnum.Subtract
                    Return Convert.ToUInt32(NewNumberOne - NumberTwo)
            End Select
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Splits a backslash path into pieces: index 1 holds the first segment, 2 the next, and index
    ''' 0 the text after the last backslash. For "a\b\c" numLevels is 2, strArray(1)="a",
    ''' strArray(2)="b", strArray(0)="c". An intChunk of numLevels+1 returns Nothing, and a larger
    ''' one throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function getLevel(ByVal s As String, ByVal intChunk As Integer) As String
        Dim numLevels As Integer = Functions.NumberOfLevels(s)
        Dim strArray(numLevels + 1) As String
        Dim X As Integer
        For X = 1 To numLevels
            ' Mid is 1-based, so IndexOf+1 characters take everything up to and including the
            ' first backslash; the next line drops that backslash.
            strArray(X) = Mid(s, 1, s.IndexOf("\") + 1)
            strArray(X) = Mid(strArray(X), 1, strArray(X).Length - 1)
            ' Restarts s just after the first backslash; the oversized length is harmless because
            ' Mid returns only what remains.
            s = Mid(s, s.IndexOf("\") + 2, s.Length + 2 - s.IndexOf("\"))
        Next
        strArray(0) = s
        getLevel = strArray(intChunk)
    End Function
    ''' <summary>
    ''' Counts backslash characters one by one; an empty string gives 0.
    ''' </summary>
    Public Shared Function NumberOfLevels(ByVal s As String) As Integer
        Dim intLevels As Integer = 0
        Dim intCounter As Integer = 0
        For intCounter = 1 To s.Length
            If Mid(s, intCounter, 1) = "\" Then
                intLevels = intLevels + 1
            End If
        Next
        Return intLevels
    End Function

	''' <summary>
	''' Selects the operation in UMath; any other value makes UMath return 0.
	''' </summary>
	Public Enum OperandEnum
		Add = 1
		Subtract = 2
	End Enum
	Public Structure RecursiveTag
        Dim Filename As String
        Dim Tags As String
        Dim MetaLen As Integer
        Dim FilePath As String
    End Structure
    Public Structure BSPInfoStruct
        Dim Size As Integer
        Dim Offset As Integer
        Dim Magic As Integer
        Dim TagID As Integer
        Dim SizeOffset As Integer
        Dim OffsetOffset As Integer
        Dim MagicOffset As Integer
    End Structure
    Public Structure TagInfoStruct
        Dim MetaOffset As Double
        Dim Filename As String
        Dim Identifier As String
        Dim TagType1 As String
        Dim TagType2 As String
        Dim TagType3 As String
        Dim MetaSize As Double
        Dim Offset As Double
        Dim Value As String
        Dim TagNumber As Integer
    End Structure
    ''' <summary>
    ''' One record per tag, filled by GetTagInfo and indexed 1 to NOTS in HaloMapStruct.Tags.
    ''' </summary>
    Public Structure TagInfoStructMap
        Dim MetaOffset As Double
        Dim Filename As String
        Dim Identifier As String
        Dim TagType1 As String
        Dim TagType2 As String
        Dim TagType3 As String
        ''' <summary>
        ''' File offset of the tag's null-terminated filename, already translated by subtracting
        ''' Magic.
        ''' </summary>
        Dim FileOffset As Integer
        Dim Offset As Double
        ''' <summary>
        ''' GetTagInfo always sets this to 0.
        ''' </summary>
        Dim Magic As Long
        Dim MetaSize As Double
        ''' <summary>
        ''' True when the 32-bit value at byte 24 of the index entry equals 1; it decides how
        ''' MetaOffset is read.
        ''' </summary>
        Dim External As Boolean
    End Structure
    ''' <summary>
    ''' A count paired with an offset, used for the vertex and index blocks read from the index
    ''' header.
    ''' </summary>
    Public Structure Reflexive
        Dim Count As Integer
        Dim Offset As Integer
    End Structure
    Public Structure BitmapTag
        Dim Name As String
        ''' <summary>
        ''' Absolute position after BitmapMap.Load adds FilenameOffset to the stored relative value.
        ''' </summary>
        Dim NameOffset As Long
        Dim Len As Integer
        Dim Offset As Long
    End Structure
    ''' <summary>
    ''' Because this is a structure, Load must be called on the stored variable (such as BitmapCE)
    ''' and not on a copy, or the fields it fills are lost.
    ''' </summary>
    Public Structure BitmapMap
        Dim IndexOffset As Long
        Dim FilenameOffset As Long
        Dim Bitms() As BitmapTag
        Dim Count As Integer
        Dim FilePath As String
        ''' <summary>
        ''' Reads a three-integer header at byte 4 (name table offset, index offset, record count),
        ''' then 12-byte records, then each record's name. An empty FilePath or an out-of-range
        ''' count shows a message and leaves Bitms as it was.
        ''' </summary>
        Public Function Load()
            If FilePath = "" Then
                MsgBox("Bitmaps file doesnt exist")
                Exit Function
            End If
            Dim BR As New System.IO.BinaryReader(New System.IO.FileStream(FilePath, System.IO.FileMode.Open))
            BR.BaseStream.Seek(4, 0)
            FilenameOffset = BR.ReadInt32
            IndexOffset = BR.ReadInt32
            Count = BR.ReadInt32
            ' Each record needs 12 bytes, so a count above file length \ 12 cannot fit; a
            ' 1200-byte file allows at most 100 records.
            If Count < 0 OrElse Count > BR.BaseStream.Length \ &HC Then
                MsgBox("Invalid bitmaps file.")
                BR.Close()
                BR = Nothing
                Exit Function
            End If
            ' A count of 0 gives ReDim Bitms(0 To -1), an empty array, and both loops then do
            ' nothing.
            ReDim Bitms(0 To Count - 1)

            Dim X As Integer
            Dim B As Byte
            Dim S As String
            For X = 0 To Count - 1
                ' Record X starts at IndexOffset + X*12; record 2 with IndexOffset 64 is at 88.
                BR.BaseStream.Seek(IndexOffset + (X * &HC), 0)
                Bitms(X).NameOffset = BR.ReadInt32 + FilenameOffset
                Bitms(X).Len = BR.ReadInt32
                Bitms(X).Offset = BR.ReadInt32
            Next
            ' Names are read in a second pass after all records are known, since each name lives
            ' at its own offset in the name table.
            For X = 0 To Count - 1
                S = ""
                BR.BaseStream.Seek(Bitms(X).NameOffset, 0)
                B = 1
                ' Reads a null-terminated byte string one byte at a time, mapping each byte with
                ' Chr; a name running past the end of the file throws EndOfStreamException.
                While B <> 0
                    B = BR.ReadByte
                    If B <> 0 Then S = S & Chr(B)
                End While
                Bitms(X).Name = S
            Next
            BR.Close()
            BR = Nothing
        End Function
    End Structure
    ''' <summary>
    ''' Holds the parsed header, the tag table and the tree for one map file; Load or Load(br) fills
    ''' it, and the other methods read these fields.
    ''' </summary>
    Public Structure HaloMapStruct
        Dim MapVersion As Byte
        Dim MapSystem As String
        Dim MapType As String
        Dim MapTypeNum As Byte
        Dim MapName As String
        Dim UncompLength As Long
        Dim MapLength As Long
        Dim Compression As Boolean

        ''' <summary>
        ''' File offset of the index header, read from byte 16.
        ''' </summary>
        Dim IndexHeader As Long
        ''' <summary>
        ''' Difference between the pointer values stored in the file and real file offsets;
        ''' subtracting it turns a stored pointer into a position to seek to.
        ''' </summary>
        Dim Magic As Long
        Dim IndexOffset As Long
        Dim HeaderLength As Long
        ''' <summary>
        ''' Number of tags; Tags is sized 0 to NOTS and every loop uses entries 1 to NOTS.
        ''' </summary>
        Dim NOTS As Integer
        Dim IndexPointer As Long
        Dim MapFile As String
        Dim Tags() As TagInfoStructMap

        Dim VerticesStart As Reflexive
        Dim IndicesStart As Reflexive
        Dim Title As String
        Dim Tree As TreeView
        Dim FirstIdent As Long
        Dim BitmapCE As BitmapMap

        ''' <summary>
        ''' Opens MapFile, validates it, reads the header and index header into the fields, and then
        ''' hands off to PopulateTags() and LoadTreeview. Each failure shows a message, clears
        ''' MapFile and closes the file.
        ''' </summary>
        Public Function Load()
            Dim FsR As System.IO.FileStream
            Dim BR As System.IO.BinaryReader
            FsR = New System.IO.FileStream(MapFile, System.IO.FileMode.Open)
            BR = New System.IO.BinaryReader(FsR)
            Title = ""
            Compression = False
            MapName = ""
            ' The real file size; it is compared with the length stored in the header to detect
            ' compression.
            MapLength = BR.BaseStream.Length
            If MapLength = 0 Then
                MsgBox("File is empty.")
                MapFile = ""
                BR.Close()
                FsR.Close()
                Exit Function
            End If
            BR.BaseStream.Seek(0, 0)
            Dim Valid As String
            ' The first four bytes must read "head" once reversed, so the file holds them in
            ' reverse order.
            Valid = Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte)
            If StrReverse(Valid) <> "head" Then
                MsgBox("Invalid map.")
                MapFile = ""
                BR.Close()
                FsR.Close()
                Exit Function
            End If
            BR.BaseStream.Seek(8, 0)
            UncompLength = BR.ReadInt32
            ' A stored length larger than the file size marks the map as compressed, and then
            ' nothing beyond this point is parsed.
            If MapLength < UncompLength Then Compression = True
            If Compression = False Then
                BR.BaseStream.Seek(4, 0)
                MapVersion = BR.ReadByte
                ' Must run before Magic is derived, because it sets the HeaderLength used in that
                ' calculation.
                Call GetMapSystem()
                BR.BaseStream.Seek(96, 0)
                MapTypeNum = BR.ReadByte
                Call GetMapType()
                BR.BaseStream.Seek(32, 0)
                ' The 32-character name keeps its padding nulls; DefineMapName matches on prefixes
                ' and strips the nulls only in its fallback.
                MapName = New String(BR.ReadChars(32))
                Title = "Halo Hacker Tools v5 - " & MapSystem & " " & MapType & " : " & DefineMapName(MapName)
                BR.BaseStream.Seek(16, 0)
                IndexHeader = BR.ReadInt32
                BR.BaseStream.Seek(IndexHeader + 4, 0)
                FirstIdent = BR.ReadInt32
                BR.BaseStream.Seek(IndexHeader + 12, 0)
                NOTS = BR.ReadInt32
                ' Each index entry takes 32 bytes, so a tag count above file length \ 32 cannot
                ' fit; a 3200-byte file allows at most 100.
                If NOTS < 0 OrElse NOTS > MapLength \ &H20 Then
                    MsgBox("Invalid map.")
                    MapFile = ""
                    BR.Close()
                    FsR.Close()
                    Exit Function
                End If
                ReDim Tags(0 To NOTS)
                BR.BaseStream.Seek(IndexHeader, 0)
                IndexPointer = BR.ReadInt32
                ' The index is taken to start HeaderLength bytes after IndexHeader, so Magic =
                ' stored pointer - (IndexHeader + HeaderLength). With IndexHeader &H1000,
                ' HeaderLength 40 (&H28) and a pointer of &H40440000, Magic is &H4043EFD8 and
                ' IndexOffset works out to &H1028.
                Magic = IndexPointer - HeaderLength - IndexHeader
                IndexOffset = IndexPointer - Magic
                ' Version 8 skips the vertex and index block fields entirely, so they keep their
                ' previous values.
                If MapVersion <> 8 Then
                    BR.BaseStream.Seek(IndexHeader + 16, 0)
                    VerticesStart.Count = BR.ReadInt32
                    VerticesStart.Offset = BR.ReadInt32 - Magic
                    IndicesStart.Count = BR.ReadInt32
                    IndicesStart.Offset = BR.ReadInt32 - Magic
                    ' For versions other than 5 the Magic subtraction is undone, leaving the raw
                    ' stored values.
                    If MapVersion <> 5 Then
                        IndicesStart.Offset = IndicesStart.Offset + Magic
                        VerticesStart.Offset = VerticesStart.Offset + Magic
                    End If
                End If
                ' The file must be closed here, because PopulateTags() reopens MapFile with
                ' FileMode.Open. The default share mode of the first stream would make that second
                ' open fail.
                BR.Close()
                FsR.Close()
                Call PopulateTags()
                Call LoadTreeview()
            Else
                MsgBox("Map is compressed.")
            End If
            ' Covers the compressed branch, which skips the close above.
            BR.Close()
            FsR.Close()
        End Function
        ''' <summary>
        ''' Linear search over entries 1 to NOTS; Identifier is a String, so it is converted for
        ''' comparison with intID. It returns the first matching index or -1.
        ''' </summary>
        Public Function LocateByID(ByVal intID As Integer)
            Dim X As Integer
            For X = 1 To NOTS
                If Tags(X).Identifier = intID Then
                    Return X
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Same parse as Load but with a reader the caller owns, which this method never closes (br
        ''' and BR are one name in this case-insensitive language). Unlike Load, it reads the vertex
        ''' and index fields for every version and calls PopulateTags(br), which skips the
        ''' MetaOffset zeroing done in PopulateTags().
        ''' </summary>
        Public Function Load(ByVal br As System.IO.BinaryReader)
            Title = ""
            Compression = False
            MapName = ""
            MapLength = BR.BaseStream.Length
            If MapLength = 0 Then
                MsgBox("File is empty.")
                MapFile = ""
                Exit Function
            End If
            BR.BaseStream.Seek(0, 0)
            Dim Valid As String
            Valid = Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte)
            If StrReverse(Valid) <> "head" Then
                MsgBox("Invalid map.")
                MapFile = ""
                Exit Function
            End If
            BR.BaseStream.Seek(8, 0)
            UncompLength = BR.ReadInt32
            If MapLength < UncompLength Then Compression = True
            If Compression = False Then
                BR.BaseStream.Seek(4, 0)
                MapVersion = BR.ReadByte
                Call GetMapSystem()
                BR.BaseStream.Seek(96, 0)
                MapTypeNum = BR.ReadByte
                Call GetMapType()
                BR.BaseStream.Seek(32, 0)
                MapName = New String(BR.ReadChars(32))
                Title = "Halo Hacker Tools v5 - " & MapSystem & " " & MapType & " : " & DefineMapName(MapName)
                BR.BaseStream.Seek(16, 0)
                IndexHeader = BR.ReadInt32
                BR.BaseStream.Seek(IndexHeader + 4, 0)
                FirstIdent = BR.ReadInt32
                BR.BaseStream.Seek(IndexHeader + 12, 0)
                NOTS = BR.ReadInt32
                If NOTS < 0 OrElse NOTS > MapLength \ &H20 Then
                    MsgBox("Invalid map.")
                    MapFile = ""
                    Exit Function
                End If
                ReDim Tags(0 To NOTS)
                BR.BaseStream.Seek(IndexHeader, 0)
                IndexPointer = BR.ReadInt32
                Magic = IndexPointer - HeaderLength - IndexHeader
                IndexOffset = IndexPointer - Magic
                BR.BaseStream.Seek(IndexHeader + 16, 0)
                VerticesStart.Count = BR.ReadInt32
                VerticesStart.Offset = BR.ReadInt32 - Magic
                IndicesStart.Count = BR.ReadInt32
                IndicesStart.Offset = BR.ReadInt32 - Magic
                If MapVersion <> 5 Then
                    IndicesStart.Offset = IndicesStart.Offset + Magic
                    VerticesStart.Offset = VerticesStart.Offset + Magic
                End If
                Call PopulateTags(BR)
                Call LoadTreeview()
            Else
                MsgBox("Map is compressed.")
            End If
        End Function
        ''' <summary>
        ''' Maps the version byte to a system label and a header length. Any other version leaves
        ''' both fields unchanged, so HeaderLength stays 0 on a fresh structure.
        ''' </summary>
        Public Function GetMapSystem()
            If MapVersion = 5 Then
                MapSystem = "Xbox Halo"
                HeaderLength = 36
            End If
            If MapVersion = 7 Then
                MapSystem = "PC"
                HeaderLength = 40
            End If
            If MapVersion = 97 Then
                MapSystem = "CE"
                HeaderLength = 40
            End If
            If MapVersion = 8 Then
                MapSystem = "Xbox Halo 2"
                HeaderLength = 20
            End If
        End Function
        ''' <summary>
        ''' Only type values 0 to 2 set MapType; any other byte leaves the previous value.
        ''' </summary>
        Public Function GetMapType()
            If MapTypeNum = 0 Then MapType = "Campaign Map"
            If MapTypeNum = 1 Then MapType = "Multiplayer Map"
            If MapTypeNum = 2 Then MapType = "User Interface"
        End Function
        ''' <summary>
        ''' Every prefix is tested in turn, and a later match overwrites an earlier one. Because
        ''' these are prefix tests, a name with extra trailing characters still matches. With no
        ''' match, the label is built from the raw name with Chr(0) padding removed.
        ''' </summary>
        Public Function DefineMapName(ByVal MapName) As String
            DefineMapName = ""
            If Mid(MapName, 1, Len("a10")) = "a10" Then DefineMapName = "Pillar of Autumn"
            If Mid(MapName, 1, Len("a30")) = "a30" Then DefineMapName = "Halo"
            If Mid(MapName, 1, Len("a50")) = "a50" Then DefineMapName = "Truth and Reconciliation"
            If Mid(MapName, 1, Len("b30")) = "b30" Then DefineMapName = "Silent Cartographer"
            If Mid(MapName, 1, Len("b40")) = "b40" Then DefineMapName = "Assault on the Control Room"
            If Mid(MapName, 1, Len("c10")) = "c10" Then DefineMapName = "Guilty Spark"
            If Mid(MapName, 1, Len("c20")) = "c20" Then DefineMapName = "Library"
            If Mid(MapName, 1, Len("c40")) = "c40" Then DefineMapName = "Two Betrayals"
            If Mid(MapName, 1, Len("d20")) = "d20" Then DefineMapName = "Keyes"
            If Mid(MapName, 1, Len("d40")) = "d40" Then DefineMapName = "The Maw"
            If Mid(MapName, 1, Len("beavercreek")) = "beavercreek" Then DefineMapName = "Battle Creek"
            If Mid(MapName, 1, Len("bloodgulch")) = "bloodgulch" Then DefineMapName = "Blood Gulch"
            If Mid(MapName, 1, Len("boardingaction")) = "boardingaction" Then DefineMapName = "Boarding Action"
            If Mid(MapName, 1, Len("carousel")) = "carousel" Then DefineMapName = "Derelict"
            If Mid(MapName, 1, Len("chillout")) = "chillout" Then DefineMapName = "Chill Out"
            If Mid(MapName, 1, Len("damnation")) = "damnation" Then DefineMapName = "Damnation"
            If Mid(MapName, 1, Len("hangemhigh")) = "hangemhigh" Then DefineMapName = "Hang 'em High"
            If Mid(MapName, 1, Len("longest")) = "longest" Then DefineMapName = "Longest"
            If Mid(MapName, 1, Len("prisoner")) = "prisoner" Then DefineMapName = "Prisoner"
            If Mid(MapName, 1, Len("putput")) = "putput" Then DefineMapName = "Chiron TL34"
            If Mid(MapName, 1, Len("ratrace")) = "ratrace" Then DefineMapName = "Rat Race"
            If Mid(MapName, 1, Len("sidewinder")) = "sidewinder" Then DefineMapName = "Sidewinder"
            If Mid(MapName, 1, Len("wizard")) = "wizard" Then DefineMapName = "Wizard"
            If Mid(MapName, 1, Len("deathisland")) = "deathisland" Then DefineMapName = "Death Island"
            If Mid(MapName, 1, Len("dangercanyon")) = "dangercanyon" Then DefineMapName = "Danger Canyon"
            If Mid(MapName, 1, Len("gephyrophobia")) = "gephyrophobia" Then DefineMapName = "Gephyrophobia"
            If Mid(MapName, 1, Len("timberland")) = "timberland" Then DefineMapName = "Timberland"
            If Mid(MapName, 1, Len("icefields")) = "icefields" Then DefineMapName = "Ice Fields"
            If Mid(MapName, 1, Len("infinity")) = "infinity" Then DefineMapName = "Infinity"
            If Mid(MapName, 1, Len("ui")) = "ui" Then DefineMapName = "User Interface"
            If DefineMapName = "" Then DefineMapName = "Custom Map (" & Replace(MapName, Chr(0), "") & ")"
        End Function
        ''' <summary>
        ''' Builds a new TreeView with one root per distinct TagType1, in order of first appearance.
        ''' Each child's Tag holds the index into Tags, and each root's Tag holds the type code. For
        ''' types weap, bitm, weap the roots become "[weap] Weapon (2 Items)" and then "[bitm]
        ''' Bitmap (1 Items)".
        ''' </summary>
        Function LoadTreeview()
            Tree = New TreeView
            Dim RootNode As TreeNode
            Dim ChildNode As TreeNode
            Dim AlreadyThere As Boolean
            Dim X As Integer
            Dim Y As Integer
            Dim Z As Integer
            Dim IB As Integer
            Dim i As Integer
            Tree.Nodes.Clear()
            For X = 1 To NOTS
                RootNode = New TreeNode
                RootNode.Tag = Tags(X).TagType1
                AlreadyThere = False
                ' Skips a type that already has a root, so each type's children are gathered only
                ' once, by the inner scan over all tags.
                For Y = 0 To Tree.GetNodeCount(False) - 1
                    If Tree.Nodes(Y).Tag = RootNode.Tag Then
                        AlreadyThere = True
                        Exit For
                    End If
                Next
                If AlreadyThere = False Then
                    IB = 0
                    For Z = 1 To NOTS
                        If Tags(Z).TagType1 = Tags(X).TagType1 Then
                            ChildNode = New TreeNode
                            ChildNode.Text = Tags(Z).Filename
                            ChildNode.Tag = Z
                            RootNode.Nodes.Add(ChildNode)
                            IB = IB + 1
                        End If
                    Next
                    RootNode.Text = "[" & RootNode.Tag & "] " & Me.DefineTagType(RootNode.Tag)
                    If IB > 0 Then Tree.Nodes.Add(RootNode)
                End If
            Next
            Dim Temp As TreeNode
            ' Runs after every root exists, so each count covers all of that type's children.
            For i = 0 To Tree.GetNodeCount(False) - 1
                Temp = Tree.Nodes(i)
                Temp.Text = Temp.Text & " (" & Tree.Nodes(i).GetNodeCount(False) & " Items)"
            Next
        End Function
        ''' <summary>
        ''' The If chain runs first, so a code that also appears in the Select returns the If
        ''' chain's label. The Select is reached only for codes no If matched, and matching is exact
        ''' string equality; an unlisted code returns "Unknown: " followed by the code.
        ''' </summary>
        Public Function DefineTagType(ByVal tagType As String) As String
            If tagType = "bitm" Then Return "Bitmap"
            If tagType = "snd!" Then Return "Sound"
            If tagType = "lsnd" Then Return "Looping Sound"
            If tagType = "weap" Then Return "Weapon"
            If tagType = "vehi" Then Return "Vehicle"
            If tagType = "mode" Then Return "Model (Xbox)"
            If tagType = "mod2" Then Return "Model (PC)"
            If tagType = "proj" Then Return "Projectile"
            If tagType = "lens" Then Return "Lens Flare"
            If tagType = "scnr" Then Return "Scenario"
            If tagType = "ssce" Then Return "Sound Scenery"
            If tagType = "snde" Then Return "Sound Environment"
            If tagType = "obje" Then Return "Object"
            If tagType = "unit" Then Return "Unit"
            If tagType = "bipd" Then Return "Biped"
            If tagType = "item" Then Return "Item"
            If tagType = "eqip" Then Return "Equipment"
            If tagType = "garb" Then Return "Garbage"
            If tagType = "scen" Then Return "Scenery"
            If tagType = "devi" Then Return "Device"
            If tagType = "mach" Then Return "Machine"
            If tagType = "ctrl" Then Return "Control"
            If tagType = "lifi" Then Return "Light Fixture"
            If tagType = "plac" Then Return "Placeholder"
            If tagType = "shdr" Then Return "Shader"
            If tagType = "ustr" Then Return "Unicode String List"
            If tagType = "sbsp" Then Return "Structure BSP"
            If tagType = "mply" Then Return "Multiplayer Scenario"
            If tagType = "itmc" Then Return "Item Collection"
            If tagType = "hmt " Then Return "HUD Message Text"
            If tagType = "trak" Then Return "Track"
            If tagType = "actr" Then Return "Actor"
            If tagType = "actv" Then Return "Actor Variant"
            If tagType = "antr" Then Return "Animation Trigger"
            If tagType = "sky " Then Return "Sky"
            If tagType = "grhi" Then Return "Grenade HUD Interface"
            If tagType = "unhi" Then Return "Unit HUD Interface"
            If tagType = "wphi" Then Return "Weapon HUD Interface"
            If tagType = "coll" Then Return "Collision Model"
            If tagType = "cont" Then Return "Contrail"
            If tagType = "deca" Then Return "Decal"
            If tagType = "effe" Then Return "Effect"
            If tagType = "part" Then Return "Particle"
            If tagType = "pctl" Then Return "Particle System"
            If tagType = "rain" Then Return "Weather Particle"
            If tagType = "matg" Then Return "Game Globals"
            If tagType = "hud#" Then Return "HUD Number"
            If tagType = "hudg" Then Return "HUD Globals"
            If tagType = "jpt!" Then Return "Damage"
            If tagType = "ligh" Then Return "Light"
            If tagType = "glw!" Then Return "Glow"
            If tagType = "mgs2" Then Return "Light Volume"
            If tagType = "phys" Then Return "Physics"
            If tagType = "pphy" Then Return "Point Physics"
            If tagType = "fog " Then Return "Fog"
            If tagType = "wind" Then Return "Wind"
            If tagType = "senv" Then Return "Shader Environment"
            If tagType = "dobc" Then Return "Detail Object Collection"
            If tagType = "font" Then Return "Font"
            If tagType = "udlg" Then Return "Dialog"
            If tagType = "soso" Then Return "Shader Model"
            If tagType = "sotr" Then Return "Shader Transparent Generic"
            If tagType = "swat" Then Return "Shader Transparent Water"
            If tagType = "spla" Then Return "Shader Transparent Plasma"
            If tagType = "smet" Then Return "Shader Meter"
            If tagType = "sgla" Then Return "Shader Transparent Glass"
            If tagType = "schi" Then Return "Shader Transparent Chicago"
            If tagType = "scex" Then Return "Shader Transparent Chicago Extended"
            If tagType = "tagc" Then Return "Tag Collection"
            If tagType = "foot" Then Return "Material Effect"
            If tagType = "ant!" Then Return "Antenna"
            If tagType = "str#" Then Return "String List"
            If tagType = "colo" Then Return "Color Table"
            If tagType = "flag" Then Return "Flag"
            If tagType = "metr" Then Return "Meter"
            If tagType = "devc" Then Return "PC Device Default"
            If tagType = "DeLa" Then Return "UI Widget Definition"
            If tagType = "Soul" Then Return "UI Widget Collection"
            If tagType = "elec" Then Return "Lightning"
            If tagType = "vcky" Then Return "Virtual Keyboard"
            Select Case tagType
                Case "matg" : Return "Globals"
                Case "sncl" : Return "Sound Class Definitions"
                Case "spk!" : Return "Dialogue Constants"
                Case "scnr" : Return "Scenario"
                Case "sky " : Return "Sky"
                Case "mode" : Return "Model"
                Case "shad" : Return "Shader"
                Case "stem" : Return "Shader Template"
                Case "spas" : Return "Shader Pass"
                Case "bitm" : Return "Bitmap Texture"
                Case "vrtx" : Return "Vertex Shader"
                Case "lens" : Return "Lens Flare"
                Case "weap" : Return "Weapon"
                Case "coll" : Return "Collision Geometry"
                Case "foot" : Return "Material Effect List"
                Case "snd!" : Return "Sound"
                Case "effe" : Return "Effect"
                Case "deca" : Return "Decal"
                Case "prt3" : Return "Particle"
                Case "pmov" : Return "Particle Physics"
                Case "ligh" : Return "Light"
                Case "jpt!" : Return "Damage Effect"
                Case "nhdt" : Return "Weird HUD Shit"
                Case "eqip" : Return "Equipment"
                Case "lsnd" : Return "Looping Sound"
                Case "proj" : Return "Projectile"
                Case "cont" : Return "Contrail"
                Case "pphy" : Return "Point Physics"
                Case "PRTM" : Return "Particle Model"
                Case "MGS2" : Return "Light Volume"
                Case "unic" : Return "Unicode String List"
                Case "mulg" : Return "Multiplayer Globals"
                Case "scen" : Return "Scenery"
                Case "vehi" : Return "Vehicle"
                Case "bloc" : Return "Obstacle"
                Case "char" : Return "Character"
                Case "styl" : Return "Situation-Specific AI Style"
                Case "mach" : Return "Machine"
                Case "bipd" : Return "Biped"
                Case "udlg" : Return "Unit Dialogue"
                Case "adlg" : Return "AI Dialogue"
                Case "trak" : Return "Camera Track"
                Case "garb" : Return "Garbage"
                Case "ant!" : Return "Antenna"
                Case "ssce" : Return "Sound Scenery"
                Case "snde" : Return "Sound Environment"
                Case "crea" : Return "Creature"
                Case "DECR" : Return "Decorator"
                Case "fog " : Return "Cluster Fog"
                Case "mdlg" : Return "Level Specific Dialogue"
                Case "sfx+" : Return "Global Sound Effects"
                Case "<fx>" : Return "DSP Effects"
                Case "snmx" : Return "Sound Mixture"
                Case "colo" : Return "Color Table"
                Case "hudg" : Return "HUD Globals"
                Case "wgtz" : Return "Widget Collection"
                Case "wigl" : Return "Widget Globals"
                Case "skin" : Return "UI Skin"
                Case "wgit" : Return "Widget"
                Case "bsdt" : Return "Breakable Surfaces"
                Case "gldf" : Return "Global Lighting"
                Case "ltmp" : Return "Lightmap"
                Case "sbsp" : Return "Structure BSP"
                Case "ugh!" : Return "Joke"
                Case "ctrl" : Return "Control"
                Case "phmo" : Return "Physics Model"
                Case "egor" : Return "Screen Effect"
                Case "weat" : Return "Weather"
                Case "vehc" : Return "Vehicle Collection"
                Case "hlmt" : Return "Object Properties"
                Case "fpch" : Return "Fog Patch"
                Case "jmad" : Return "JMS Animation Graph"
                Case "itmc" : Return "Item Collection"
                Case "clwd" : Return "Cloth Wind"
                Case "tdtl" : Return "Beam Trail"
                Case Else
                    Return "Unknown: " & tagType
            End Select
        End Function

        ''' <summary>
        ''' Reads every entry through the caller's reader, then computes sizes only after all
        ''' offsets are known, because GetMetaSize looks at later entries.
        ''' </summary>
        Public Function PopulateTags(ByVal br As System.IO.BinaryReader)
            Dim X As Integer
            For X = 1 To NOTS
                Call GetTagInfo(X, BR)
                Tags(X).Offset = GetSwapOffset(X)
            Next
            ' Magic changes only after the entry loop, so GetTagInfo above used the unchanged
            ' value and only later users of Magic see the added amount.
            If MapVersion = 8 Then
                Magic = Magic + &H156000
            End If
            For X = 1 To NOTS
                Tags(X).MetaSize = GetMetaSize(X)
            Next
        End Function

        ''' <summary>
        ''' Opens MapFile itself, so Load must close its own stream first. Unlike the overload
        ''' above, it zeroes some MetaOffsets before sizes are computed.
        ''' </summary>
        Public Function PopulateTags()
            Dim Fs As System.IO.FileStream
            Dim BR As System.IO.BinaryReader
            Fs = New System.IO.FileStream(MapFile, System.IO.FileMode.Open)
            BR = New System.IO.BinaryReader(Fs)
            Dim X As Integer
            For X = 1 To NOTS
                Call GetTagInfo(X, BR)
                Tags(X).Offset = GetSwapOffset(X)
                'Duplicate referenced map tags fix
                If Tags(X).MetaOffset < IndexHeader And Tags(X).External = False Then Tags(X).MetaOffset = 0
                'Multiple Sbsp tags in one map fix
                If Tags(X).TagType1 = "sbsp" Then Tags(X).MetaOffset = 0
            Next
            If MapVersion = 8 Then
                Magic = Magic + &H156000
            End If
            ' A MetaOffset zeroed above is smaller than any later positive offset, so such a tag's
            ' size becomes the next larger offset minus 0.
            For X = 1 To NOTS
                Tags(X).MetaSize = GetMetaSize(X)
            Next
            BR.Close()
            BR = Nothing
            Fs.Close()
            Fs = Nothing
        End Function

        ''' <summary>
        ''' Entry N starts at IndexOffset + (N-1)*32; with IndexOffset &amp;H1028, tag 3 is at
        ''' &amp;H1068. The String result converts back to a number when stored in Offset.
        ''' </summary>
        Function GetSwapOffset(ByVal TagNumber) As String
            GetSwapOffset = IndexOffset + ((TagNumber - 1) * &H20)
        End Function
        ''' <summary>
        ''' Takes the first later tag whose MetaOffset is larger and returns the gap. For offsets
        ''' 100, 100, 250, tag 1 gets 150, because tag 2 is not larger. When the last entry is
        ''' smaller, the size runs to UncompLength. When no later offset is larger and the last one
        ''' is equal, the result stays 0, as it does for a TagNumber above NOTS.
        ''' </summary>
        Public Function GetMetaSize(ByVal TagNumber) As Double
            Dim X As Integer

            If TagNumber < NOTS Then
                For X = TagNumber + 1 To NOTS
                    If Tags(X).MetaOffset > Tags(TagNumber).MetaOffset Then
                        GetMetaSize = Tags(X).MetaOffset - Tags(TagNumber).MetaOffset
                        Exit For
                    Else
                        'EndOfIndex
                        If X = NOTS And Tags(X).MetaOffset < Tags(TagNumber).MetaOffset Then
                            GetMetaSize = UncompLength - Tags(TagNumber).MetaOffset
                            Exit For
                        End If
                    End If
                Next
            ElseIf TagNumber = NOTS Then
                GetMetaSize = UncompLength - Tags(TagNumber).MetaOffset
            End If
        End Function

        ''' <summary>
        ''' Uses the next entry's offset but skips one following "sbsp" entry. When that sbsp entry
        ''' is last, the size runs to UncompLength.
        ''' </summary>
        Function GetMetaSize2(ByVal tagnumber) As Integer
            If tagnumber < NOTS Then
                If Tags(tagnumber + 1).TagType1 <> "sbsp" Then
                    GetMetaSize2 = (Tags(tagnumber + 1).MetaOffset - Tags(CInt(tagnumber)).MetaOffset)
                Else
                    If tagnumber = NOTS - 1 Then
                        GetMetaSize2 = UncompLength - Tags(tagnumber).MetaOffset
                    Else
                        GetMetaSize2 = Tags(tagnumber + 2).MetaOffset - Tags(CInt(tagnumber)).MetaOffset
                    End If
                End If
            ElseIf tagnumber = NOTS Then
                GetMetaSize2 = UncompLength - Tags(tagnumber).MetaOffset
            End If
        End Function

        ''' <summary>
        ''' Decodes the 32-byte entry for tag x. It holds three type codes at bytes 0, 4 and 8, an
        ''' identifier at 12, the filename pointer at 16, the metadata pointer at 20 and the
        ''' external flag at 24. The flag is read first so the reader can seek back and read the
        ''' rest in order.
        ''' </summary>
        Function GetTagInfo(ByVal x As Integer, ByVal BR As System.IO.BinaryReader)
            BR.BaseStream.Seek(IndexOffset + ((x - 1) * &H20) + ((24)), 0)
            Tags(x).External = IIf(BR.ReadInt32 = 1, True, False)
            BR.BaseStream.Seek(IndexOffset + ((x - 1) * &H20), 0)
            ' The codes are stored byte-reversed; reversing the four characters gives the readable
            ' code, so stored "paew" becomes "weap".
            Tags(x).TagType1 = StrReverse(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
            Tags(x).TagType2 = StrReverse(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
            Tags(x).TagType3 = StrReverse(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
            Tags(x).Identifier = BR.ReadInt32
            Tags(x).FileOffset = BR.ReadInt32 - Magic
            Tags(x).Magic = 0
            ' Internal metadata pointers are translated by Magic. An external "bitm" keeps the raw
            ' stored value, and an external "snd!" is translated. Other external types leave
            ' MetaOffset as it was.
            If Tags(x).External = False Then
                Tags(x).MetaOffset = BR.ReadInt32 - Magic
            Else
                If Tags(x).TagType1 = "bitm" Then
                    Tags(x).MetaOffset = BR.ReadInt32
                    Console.WriteLine(Tags(x).MetaOffset)
                ElseIf Tags(x).TagType1 = "snd!" Then
                    Tags(x).MetaOffset = BR.ReadInt32 - Magic
                End If
            End If
            If MapVersion = 8 Then
                Tags(x).MetaOffset = Tags(x).MetaOffset - &H156000
            End If
            ' Reads the null-terminated filename; strFilename starts as Nothing, which
            ' concatenation treats as empty, so an empty name stays Nothing.
            BR.BaseStream.Seek(Tags(x).FileOffset, 0)
            Dim strFilename As String
            Dim B As Byte = 1
            While B <> 0
                B = BR.ReadByte
                If B <> 0 Then
                    strFilename = strFilename & Chr(B)
                End If
            End While
            Tags(x).Filename = strFilename
        End Function
    End Structure
End Class
