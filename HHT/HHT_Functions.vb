''' <summary>
''' Holds the shared helpers for a form-driven program. Start-up shows one form instance. String
''' helpers reorder or space eight-digit hex strings and turn hex text into a number, and a lookup
''' turns four-character codes into readable names. Binary helpers overwrite characters, fixed
''' 32-byte padded fields and added-to Int32 values at given file offsets. The file-name overloads
''' open and close the file on each call, while the BinaryReader/BinaryWriter overloads let a caller
''' keep one stream open across many edits. A config.inf file in the startup folder stores one
''' "bitmap path=" entry, and GetPath accepts it only when the named file begins with the Int32
''' value 1.
''' </summary>
Module HHT_Functions
''' <summary>
''' Created when the module is first used. Main shows this same instance, so other code that reaches
''' fmain works with the visible form.
''' </summary>
Public fmain As New frmMain
    Sub Main()
        fmain.Show()
    End Sub
    ''' <summary>
    ''' Builds the result by appending characters from last to first, so "abc" grows as "c", "cb",
    ''' "cba". The result starts as Nothing, so an empty input returns Nothing rather than an empty
    ''' string.
    ''' </summary>
    Public Function ReverseString(ByVal StringHere) As String
        Dim i As Integer
        For i = Len(StringHere) To 1 Step -1
            ReverseString = ReverseString + Mid(StringHere, i, 1)
        Next i
        'this function reverses a string
    End Function
    ''' <summary>
    ''' Reverses the order of four two-character byte groups. Unspaced "01234567" becomes
    ''' "67452301". Spaced "01 23 45 67" takes groups at positions 1, 4, 7 and 10 and becomes "67 45
    ''' 23 01". On shorter input, Mid returns "" past the end, so the missing groups are empty.
    ''' </summary>
    Public Function SwapEndian(ByVal HexIntAsStringHere, ByVal IsSpacedTrueOrFalse) As String
        'these must be strings of the form "01234567" of "01 23 45 67".
        'false is assumed by default
        Dim value1, value2, value3, value4 As String
        If IsSpacedTrueOrFalse = False Then
            value1 = Mid(HexIntAsStringHere, 1, 2)
            value2 = Mid(HexIntAsStringHere, 3, 2)
            value3 = Mid(HexIntAsStringHere, 5, 2)
            value4 = Mid(HexIntAsStringHere, 7, 2)
            SwapEndian = value4 + value3 + value2 + value1
        End If
        If IsSpacedTrueOrFalse = True Then
            value1 = Mid(HexIntAsStringHere, 1, 2)
            value2 = Mid(HexIntAsStringHere, 4, 2)
            value3 = Mid(HexIntAsStringHere, 7, 2)
            value4 = Mid(HexIntAsStringHere, 10, 2)
            SwapEndian = value4 + " " + value3 + " " + value2 + " " + value1
        End If
        'swaps an endian
    End Function
    ''' <summary>
    ''' Puts a space between the four byte pairs of an unspaced eight-digit string, so "01234567"
    ''' becomes "01 23 45 67". That is the spaced form SwapEndian expects when given True.
    ''' Characters past the eighth are dropped.
    ''' </summary>
    Public Function SpaceInt(ByVal HexIntAsStringHere) As String
        Dim value1, value2, value3, value4 As String
        value1 = Mid(HexIntAsStringHere, 1, 2)
        value2 = Mid(HexIntAsStringHere, 3, 2)
        value3 = Mid(HexIntAsStringHere, 5, 2)
        value4 = Mid(HexIntAsStringHere, 7, 2)
        SpaceInt = value1 + " " + value2 + " " + value3 + " " + value4
        'spaces an int
    End Function
    ''' <summary>
    ''' Maps a code to a display name by exact string match. Codes with fewer than four letters
    ''' carry a trailing space, as in "sky " and "fog ", so callers must pass the padded form.
    ''' </summary>
    Public Function DefineTagType(ByVal TagType As String) As String
        Select Case TagType
            Case "bitm"
                Return "Bitmap"
            Case "snd!"
                Return "Sound"
            Case "lsnd"
                Return "Looping Sound"
            Case "weap"
                Return "Weapon"
            Case "vehi"
                Return "Vehicle"
            Case "mode"
                Return "Model (Xbox)"
            Case "mod2"
                Return "Model (PC)"
            Case "proj"
                Return "Projectile"
            Case "lens"
                Return "Lens Flare"
            Case "scnr"
                Return "Scenario"
            Case "ssce"
                Return "Sound Scenery"
            Case "snde"
                Return "Sound Environment"
            Case "obje"
                Return "Object"
            Case "unit"
                Return "Unit"
            Case "bipd"
                Return "Biped"
            Case "item"
                Return "Item"
            Case "eqip"
                Return "Equipment"
            Case "garb"
                Return "Garbage"
            Case "scen"
                Return "Scenery"
            Case "devi"
                Return "Device"
            Case "mach"
                Return "Machine"
            Case "ctrl"
                Return "Control"
            Case "lifi"
                Return "Light Fixture"
            Case "plac"
                Return "Placeholder"
            Case "shdr"
                Return "Shader"
            Case "ustr"
                Return "Unicode String List"
            Case "sbsp"
                Return "Structure BSP"
            Case "mply"
                Return "Multiplayer Scenario"
            Case "itmc"
                Return "Item Collection"
            Case "hmt "
                Return "HUD Message Text"
            Case "trak"
                Return "Track"
            Case "actr"
                Return "Actor"
            Case "actv"
                Return "Actor Variant"
            Case "antr"
                Return "Animation Trigger"
            Case "sky "
                Return "Sky"
            Case "grhi"
                Return "Grenade HUD Interface"
            Case "unhi"
                Return "Unit HUD Interface"
            Case "wphi"
                Return "Weapon HUD Interface"
            Case "coll"
                Return "Collision Model"
            Case "cont"
                Return "Contrail"
            Case "deca"
                Return "Decal"
            Case "effe"
                Return "Effect"
            Case "part"
                Return "Particle"
            Case "pctl"
                Return "Particle System"
            Case "rain"
                Return "Weather Particle"
            Case "matg"
                Return "Game Globals"
            Case "hud#"
                Return "HUD Number"
            Case "hudg"
                Return "HUD Globals"
            Case "jpt!"
                Return "Damage"
            Case "ligh"
                Return "Light"
            Case "glw!"
                Return "Glow"
            Case "mgs2"
                Return "Light Volume"
            Case "phys"
                Return "Physics"
            Case "pphy"
                Return "Point Physics"
            Case "fog "
                Return "Fog"
            Case "wind"
                Return "Wind"
            Case "senv"
                Return "Shader Environment"
            Case "dobc"
                Return "Detail Object Collection"
            Case "font"
                Return "Font"
            Case "udlg"
                Return "Dialog"
            Case "soso"
                Return "Shader Model"
            Case "sotr"
                Return "Shader Transparent Generic"
            Case "swat"
                Return "Shader Transparent Water"
            Case "spla"
                Return "Shader Transparent Plasma"
            Case "smet"
                Return "Shader Meter"
            Case "sgla"
                Return "Shader Transparent Glass"
            Case "schi"
                Return "Shader Transparent Chicago"
            Case "scex"
                Return "Shader Transparent Chicago Extended"
            Case "tagc"
                Return "Tag Collection"
            Case "foot"
                Return "Material Effect"
            Case "ant!"
                Return "Antenna"
            Case "str#"
                Return "String List"
            Case "colo"
                Return "Color Table"
            Case "flag"
                Return "Flag"
            Case "metr"
                Return "Meter"
            Case "devc"
                Return "PC Device Default"

            Case "DeLa"
                Return "UI Widget Definition"
            Case "Soul"
                Return "UI Widget Collection"
            Case "elec"
                Return "Lightning"
            Case "vcky"
                Return "Virtual Keyboard"

            ' Codes not in the first list are looked up in a second list. Anything that matches
            ' neither list comes back as "Unknown: " plus the code, so every path returns a
            ' non-empty name.
            Case Else
                Select Case TagType
                    Case "matg"
                        Return "Globals"
                    Case "sncl"
                        Return "Sound Class Definitions"
                    Case "spk!"
                        Return "Dialogue Constants"
                    Case "scnr"
                        Return "Scenario"
                    Case "sky "
                        Return "Sky"
                    Case "mode"
                        Return "Model"
                    Case "shad"
                        Return "Shader"
                    Case "stem"
                        Return "Shader Template"
                    Case "spas"
                        Return "Shader Pass"
                    Case "bitm"
                        Return "Bitmap Texture"
                    Case "vrtx"
                        Return "Vertex Shader"
                    Case "lens"
                        Return "Lens Flare"
                    Case "weap"
                        Return "Weapon"
                    Case "coll"
                        Return "Collision Geometry"
                    Case "foot"
                        Return "Material Effect List"
                    Case "snd!"
                        Return "Sound"
                    Case "effe"
                        Return "Effect"
                    Case "deca"
                        Return "Decal"
                    Case "prt3"
                        Return "Particle"
                    Case "pmov"
                        Return "Particle Physics"
                    Case "ligh"
                        Return "Light"
                    Case "jpt!"
                        Return "Damage Effect"
                    Case "nhdt"
                        Return "Weird HUD Shit"
                    Case "eqip"
                        Return "Equipment"
                    Case "lsnd"
                        Return "Looping Sound"
                    Case "proj"
                        Return "Projectile"
                    Case "cont"
                        Return "Contrail"
                    Case "pphy"
                        Return "Point Physics"
                    Case "PRTM"
                        Return "Particle Model"
                    Case "MGS2"
                        Return "Light Volume"
                    Case "unic"
                        Return "Unicode String List"
                    Case "mulg"
                        Return "Multiplayer Globals"
                    Case "scen"
                        Return "Scenery"
                    Case "vehi"
                        Return "Vehicle"
                    Case "bloc"
                        Return "Obstacle"
                    Case "char"
                        Return "Character"
                    Case "styl"
                        Return "Situation-Specific AI Style"
                    Case "mach"
                        Return "Machine"
                    Case "bipd"
                        Return "Biped"
                    Case "udlg"
                        Return "Unit Dialogue"
                    Case "adlg"
                        Return "AI Dialogue"
                    Case "trak"
                        Return "Camera Track"
                    Case "garb"
                        Return "Garbage"
                    Case "ant!"
                        Return "Antenna"
                    Case "ssce"
                        Return "Sound Scenery"
                    Case "snde"
                        Return "Sound Environment"
                    Case "crea"
                        Return "Creature"
                    Case "DECR"
                        Return "Decorator"
                    Case "fog "
                        Return "Cluster Fog"
                    Case "mdlg"
                        Return "Level Specific Dialogue"
                    Case "sfx+"
                        Return "Global Sound Effects"
                    Case "<fx>"
                        Return "DSP Effects"
                    Case "snmx"
                        Return "Sound Mixture"
                    Case "colo"
                        Return "Color Table"
                    Case "hudg"
                        Return "HUD Globals"
                    Case "wgtz"
                        Return "Widget Collection"
                    Case "wigl"
                        Return "Widget Globals"
                    Case "skin"
                        Return "UI Skin"
                    Case "wgit"
                        Return "Widget"
                    Case "bsdt"
                        Return "Breakable Surfaces"
                    Case "gldf"
                        Return "Global Lighting"
                    Case "ltmp"
                        Return "Lightmap"
                    Case "sbsp"
                        Return "Structure BSP"
                    Case "ugh!"
                        Return "Joke"
                    Case "ctrl"
                        Return "Control"
                    Case "phmo"
                        Return "Physics Model"
                    Case "egor"
                        Return "Screen Effect"
                    Case "weat"
                        Return "Weather"
                    Case "vehc"
                        Return "Vehicle Collection"
                    Case "hlmt"
                        Return "Object Properties"
                    Case "fpch"
                        Return "Fog Patch"
                    Case "jmad"
                        Return "JMS Animation Graph"
                    Case "itmc"
                        Return "Item Collection"
                    Case "clwd"
                        Return "Cloth Wind"
                    Case "tdtl"
                        Return "Beam Trail"
                    Case Else
                        Return "Unknown: " + TagType
                End Select

        End Select
    End Function
    ''' <summary>
    ''' Overwrites bytes in place from Offset in a file that must already exist, because
    ''' FileMode.Open does not create one. No terminator or length is written. A shorter string
    ''' therefore leaves the tail bytes of an earlier, longer value where they were.
    ''' </summary>
    Public Function WriteString(ByVal Offset As Integer, ByVal Value As String, ByVal filename As String)
        Dim m_FileStream As New System.IO.FileStream(filename, IO.FileMode.Open)
        Dim XBF As New System.IO.BinaryWriter(m_FileStream)
        XBF.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        Dim i As Integer
        For i = 1 To Len(Value)
            ' One byte per character, the byte Asc gives, so a null class Chr(255) stays FF.
            XBF.Write(CByte(Asc(Mid(Value, i, 1))))
        Next i
        XBF.Close()
        m_FileStream.Close()
        XBF = Nothing
        m_FileStream = Nothing
    End Function
    Public Function WriteString(ByVal Offset As Integer, ByVal Value As String, ByVal BW As System.IO.BinaryWriter)
        ' The caller owns BW. It is left positioned just after the last character written.
        BW.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        Dim i As Integer
        For i = 1 To Len(Value)
            BW.Write(CByte(Asc(Mid(Value, i, 1))))
        Next i
    End Function
    ''' <summary>
    ''' Writes a fixed 32-byte field at Offset: the characters of Value first, then zero bytes to
    ''' fill. For example, "abc" gives 3 character bytes and 29 zeros. A Value longer than 32 is cut
    ''' at 32, so data after the field is not overwritten.
    ''' </summary>
    Public Function Writepad(ByVal Offset As Integer, ByVal Value As String, ByVal filename As String)
        Dim m_FileStream As New System.IO.FileStream(filename, IO.FileMode.Open)
        Dim XBF As New System.IO.BinaryWriter(m_FileStream)
        Dim pad As Byte = 0
        XBF.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        For i As Integer = 1 To 32
            If i <= Value.Length Then
                XBF.Write(CByte(Asc(Mid(Value, i, 1))))
            Else
                XBF.Write(pad)
            End If
        Next
        XBF.Close()
        m_FileStream.Close()
        XBF = Nothing
        m_FileStream = Nothing
    End Function
    ''' <summary>
    ''' Accumulates digits left to right, multiplying by 16 after every digit except the last. For
    ''' "1A", the "1" gives (0+1)*16 = 16; then "A" maps to 10 and, being last, is added to give 26.
    ''' Returning Double keeps long strings from overflowing an Integer.
    ''' </summary>
    Function HexToDec(ByVal strdata) As Double
        Dim n As Integer
        Dim strlast As String
        Dim lonNumber As Double
        ' The end bound is evaluated only once. The loop therefore runs for the original length
        ' even though strdata loses one leading character each pass.
        For n = 1 To Len(strdata)
            strlast = Left$(strdata, 1)
            ' Letters, upper or lower case, become their value stored as text, and decimal digits
            ' stay as text; Val then turns either one into a number. A character that is not a hex
            ' digit gives Val 0.
            Select Case UCase$(strlast)
                Case "F"
                    strlast = 15
                Case "E"
                    strlast = 14
                Case "D"
                    strlast = 13
                Case "C"
                    strlast = 12
                Case "B"
                    strlast = 11
                Case "A"
                    strlast = 10
            End Select
            strdata = Right$(strdata, Len(strdata) - 1)
            If Len(strdata) = 0 Then
                lonNumber = lonNumber + Val(strlast)
            Else
                lonNumber = (lonNumber + Val(strlast)) * 16
            End If
        Next n
        HexToDec = lonNumber
    End Function
    ''' <summary>
    ''' Returns the stored path only when config.inf names it under the key "bitmap path" and
    ''' ValidateMap returns 1. A path that fails that check gives "WRONG MAP FILE", and a file
    ''' holding any other key gives Nothing.
    ''' </summary>
    Function GetPath() As String
        ' Replace collapses the doubled backslash that appears when StartupPath already ends in
        ' one, as at a drive root. On first run the file is created holding the "WRONG MAP FILE"
        ' placeholder, so the read below always finds a file.
        If Not System.IO.File.Exists((System.Windows.Forms.Application.StartupPath & "\config.inf").Replace("\\", "\")) Then
            SetPath("WRONG MAP FILE")
        End If
        Dim temp As String = ReadFile((System.Windows.Forms.Application.StartupPath & "\config.inf").Replace("\\", "\"))
        ' The split happens at every "=", so temparray(1) only holds the text up to any second "="
        ' in the stored line.
        Dim temparray() As String = Split(temp, "=")
        If temparray(0) = "bitmap path" Then
            If ValidateMap(temparray(1)) = 1 Then GetPath = temparray(1) Else GetPath = "WRONG MAP FILE"
        End If
    End Function
    ''' <summary>
    ''' Replaces config.inf with a single line, "bitmap path=" followed by Path and no newline. This
    ''' is the exact form GetPath splits on "=" and compares against its key.
    ''' </summary>
    Function SetPath(ByVal Path)
        If System.IO.File.Exists((System.Windows.Forms.Application.StartupPath & "\config.inf").Replace("\\", "\")) Then
            Kill((System.Windows.Forms.Application.StartupPath & "\config.inf").Replace("\\", "\"))
        End If
        Dim outputstream As IO.StreamWriter = IO.File.CreateText((System.Windows.Forms.Application.StartupPath & "\config.inf").Replace("\\", "\"))
        outputstream.Write("bitmap path=" & Path)
        outputstream.Close()
    End Function
    ''' <summary>
    ''' Returns the whole file as one string. The file must exist, or OpenText throws.
    ''' </summary>
    Function ReadFile(ByVal Filename) As String     'read a stream
        Dim readstream As System.IO.StreamReader
        readstream = System.IO.File.OpenText(Filename)
        ReadFile = readstream.ReadToEnd()
        readstream.Close()
    End Function
    ''' <summary>
    ''' Returns 0 when the file does not exist; otherwise it returns the first four bytes read as a
    ''' little-endian Int32. GetPath treats only 1 as a valid map. A file shorter than four bytes
    ''' raises an end-of-stream error.
    ''' </summary>
    Function ValidateMap(ByVal Filename As String) As Integer
        ValidateMap = 0
        If System.IO.File.Exists(Filename) = True Then
            Dim m_FileStream As New System.IO.FileStream(Filename, IO.FileMode.Open)
            Dim XBF As New System.IO.BinaryReader(m_FileStream)

            XBF.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            ValidateMap = XBF.ReadInt32()
            XBF.Close()
            m_FileStream.Close()
            XBF = Nothing
            m_FileStream = Nothing
        End If
    End Function
    ''' <summary>
    ''' Resizes intChunk to hold number entries, then fills it with consecutive Int32 values read
    ''' from offset, each stored as its decimal text. A number of 0 gives an empty array and reads
    ''' nothing. The reader's stream is left just past the last value read.
    ''' </summary>
    Function GetInts(ByVal offset As Long, ByVal number As Long, ByRef intChunk() As String, ByVal BR1 As System.IO.BinaryReader) As Boolean
        ReDim intChunk(number - 1)
        BR1.BaseStream.Seek(offset, IO.SeekOrigin.Begin)
        For i As Integer = 0 To number - 1
            intChunk(i) = BR1.ReadInt32()
        Next

    End Function
    Function AddTo(ByVal Offset As Integer, ByVal Value As Integer, ByVal filename As String)
        ' If the file is missing, the offset is past the end, or the sum overflows Integer,
        ' control jumps to errorhandler before the write, which closes the file. The file keeps
        ' its old value and the caller gets no signal.
        On Error GoTo errorhandler
        Dim m_FileStream As New System.IO.FileStream(filename, IO.FileMode.Open)
        Dim bw As New System.IO.BinaryWriter(m_FileStream)
        Dim br As New System.IO.BinaryReader(m_FileStream)

        ' The reader and writer share one stream, and ReadInt32 moves it four bytes forward, so
        ' the writer must seek back to Offset before writing. For example, an existing 5 plus a
        ' Value of 3 writes 8 over the same four bytes.
        br.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        Dim existing As Integer = br.ReadInt32()
        bw.BaseStream.Seek(Offset, IO.SeekOrigin.Begin)
        bw.Write(Value + existing)
        bw.Close()
        m_FileStream.Close()
        bw = Nothing
        ' Clearing the reference matters because the normal path falls straight through into
        ' errorhandler; with m_FileStream set to Nothing, the close there is skipped.
        m_FileStream = Nothing
errorhandler:
        If Not m_FileStream Is Nothing Then m_FileStream.Close()
    End Function
    ''' <summary>
    ''' Reads an Int32 at Offset through Br and writes the sum at the same Offset through BW, so the
    ''' value is changed in place only when both wrap the same stream. Nothing is closed here, and
    ''' any error goes to the caller. Afterwards BW sits four bytes past Offset.
    ''' </summary>
    Function AddTo(ByVal Offset As Integer, ByVal Value As Integer, ByVal Br As System.IO.BinaryReader, ByVal BW As System.IO.BinaryWriter)
        Br.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        Dim existing As Integer = Br.ReadInt32()
        BW.BaseStream.Seek(Offset, System.IO.SeekOrigin.Begin)
        BW.Write(Value + existing)
    End Function
End Module
