Imports System.Windows.Forms
Imports System.IO

Module HaloFunctions
    ''' <summary>
    ''' Module members are shared, so the whole program sees one HaloMap.
    ''' </summary>
    Public HaloMap As HaloMapStruct
    ''' <summary>
    ''' A structure is a value type, so assigning HaloMap to a local makes a copy; changes must go
    ''' through HaloMap itself to be seen elsewhere.
    ''' </summary>
    Structure HaloMapStruct
        Public MapVersion As Byte
        Public MapSystem As String
        Public MapType As String
        Public MapTypeNum As Byte
        Public MapName As String
        Public UncompLength As Long
        Public MapLength As Long
        Public Compression As Boolean 'HALO2 ONLY - UNUSED
        Public IndexHeader As Long 'STARTS OF THE INDICES/STRINGS
        Public Magic As Long 'DON'T CONFUSE WITH MAPTYPE. Verified On British Way, Headers, Bloodgulch, Danger Canyon, Wizard
        Public IndexOffset As Long 'Points to start of Index/StringID Table
        Public HeaderLength As Long 'Verified: [British Way: 8000. Headers: 13967. Bloodgulch Start Location: 5000. Danger Canyon: 35D4. Wizard Start Location: 46C4. Vehicle Builder: A0C4. Noble Series: B2F0]
        Public NOTS As Integer
        Public IndexPointer As Long 'Difference between Offset and HeaderLen (IndexHeader - HeaderLen) if IndexHeader < HeaderLen else [IndexHeader - (HeaderLen \ TotalNumOfCopies(2))]
        Public MapFile As String
    End Structure
    ''' <summary>
    ''' Tags and Idents stay Nothing until sized with ReDim, so readers must check for Nothing
    ''' before using Length or an index.
    ''' </summary>
    Public Tags() As FileNTag 'What we retrieve from the Halo Directory
    Public Idents() As Int32
    Structure FileNTag
        Public Filename As String 'Saves BSP/Model Filename
        Public Tag As String 'Save s\bsp\model 
    End Structure
    Public TagInfo As TagInfoStruct
    Structure TagInfoStruct
        Public MetaOffset As Double
        Public Filename As String
        Public Identifier As String 'TICO, mode, mddata. Etc. Etc.
        Public TagType1 As String 'Icon Tag, Model Tag,… (SCENARIO: If TagType1 = Icon Tag = No Class/Tag No.)
        Public TagType2 As String 'MODE tag, Model Data Tag,… (SCENARIO: If TagType2 = MODE tag = ("Models")skip)
        Public TagType3 As String 'Shader Tag, Bitmap Data Tag,…
        Public MetaSize As Double
        Public Offset As Double
        Public Value As String
        Public TagNumber As Integer 'Identification of Tag Number for Indexing(newtaggui).
    End Structure
    ''' <summary>
    ''' Starts as False, so editing stays off until set.
    ''' </summary>
    Public EditingMode As Boolean
End Module
