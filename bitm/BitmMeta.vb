Imports Functions.Functions

Namespace Global.BitmLib
    ''' <summary>
    ''' Reads the images of a bitmap tag (a block count and pointer at meta + 96, 48-byte blocks) and
    ''' writes one as a DDS file. A block holds the width at +4, the height at +6, the pixel format
    ''' at +12, the mipmap count at +20, and the raw data's offset at +24 and size at +28. The raw
    ''' data is in the file named by RawFile beside the map, or in the map itself when it is "".
    ''' </summary>
    Public Class BitmMeta
        Private Structure Image
            Dim Width As Short
            Dim Height As Short
            Dim Format As Short
            Dim MipMaps As Short
            Dim RawOffset As Integer
            Dim RawSize As Integer
        End Structure
        Private Images() As Image
        Private RawPath As String

        Public Sub New(ByVal map As HaloMapStruct, ByVal tag As Integer, ByVal RawFile As String)
            RawPath = IIf(RawFile = "", map.MapFile, IO.Path.Combine(IO.Path.GetDirectoryName(map.MapFile), RawFile))
            Dim BR As New IO.BinaryReader(New IO.FileStream(map.MapFile, IO.FileMode.Open, IO.FileAccess.Read))
            BR.BaseStream.Seek(map.Tags(tag).MetaOffset + 96, 0)
            Dim Count As Integer = BR.ReadInt32
            Dim Offset As Long = BR.ReadInt32 - map.Magic
            ReDim Images(Count - 1)
            For i As Integer = 0 To Count - 1
                BR.BaseStream.Seek(Offset + 48 * i + 4, 0)
                Images(i).Width = BR.ReadInt16
                Images(i).Height = BR.ReadInt16
                BR.BaseStream.Seek(Offset + 48 * i + 12, 0)
                Images(i).Format = BR.ReadInt16
                BR.BaseStream.Seek(Offset + 48 * i + 20, 0)
                Images(i).MipMaps = BR.ReadInt16
                BR.BaseStream.Seek(Offset + 48 * i + 24, 0)
                Images(i).RawOffset = BR.ReadInt32
                Images(i).RawSize = BR.ReadInt32
            Next
            BR.Close()
        End Sub

        ''' <summary>Writes image number (1 is the first) to Path & "." & number & ".dds".</summary>
        Public Sub ExtractDDS(ByVal map As HaloMapStruct, ByVal number As Integer, ByVal Path As String)
            Dim img As Image = Images(number - 1)
            Dim Raw(img.RawSize - 1) As Byte
            Dim FS As New IO.FileStream(RawPath, IO.FileMode.Open, IO.FileAccess.Read)
            FS.Seek(img.RawOffset, 0)
            FS.Read(Raw, 0, img.RawSize)
            FS.Close()
            ' Pixel format: flags, four-character code, bits per pixel, then the R, G, B, A masks.
            Dim Flags As Integer, FourCC As String = Nothing, Bits As Integer, Masks() As Integer = {0, 0, 0, 0}
            Select Case img.Format
                Case 14, 15, 16
                    Flags = 4 : FourCC = "DXT" & {1, 3, 5}(img.Format - 14)
                Case 10, 11
                    Flags = IIf(img.Format = 11, &H41, &H40) : Bits = 32 : Masks = {&HFF0000, &HFF00, &HFF, If(img.Format = 11, &HFF000000, 0)}
                Case 6
                    Flags = &H40 : Bits = 16 : Masks = {&HF800, &H7E0, &H1F, 0}
                Case 8
                    Flags = &H41 : Bits = 16 : Masks = {&H7C00, &H3E0, &H1F, &H8000}
                Case 9
                    Flags = &H41 : Bits = 16 : Masks = {&HF00, &HF0, &HF, &HF000}
                Case 0
                    Flags = 2 : Bits = 8 : Masks = {0, 0, 0, &HFF}
                Case 3
                    Flags = &H20001 : Bits = 16 : Masks = {&HFF, 0, 0, &HFF00}
                Case Else
                    Flags = &H20000 : Bits = 8 : Masks = {&HFF, 0, 0, 0}
            End Select
            Dim BW As New IO.BinaryWriter(New IO.FileStream(Path & "." & number & ".dds", IO.FileMode.Create))
            BW.Write(Text.Encoding.ASCII.GetBytes("DDS "))
            BW.Write(124)
            BW.Write(&H1007 Or IIf(FourCC Is Nothing, &H8, &H80000) Or IIf(img.MipMaps > 0, &H20000, 0))
            BW.Write(CInt(img.Height))
            BW.Write(CInt(img.Width))
            BW.Write(IIf(FourCC Is Nothing, img.Width * Bits \ 8, img.RawSize))
            BW.Write(0)
            BW.Write(img.MipMaps + 1)
            BW.Write(New Byte(43) {})
            BW.Write(32)
            BW.Write(Flags)
            BW.Write(If(FourCC Is Nothing, 0, BitConverter.ToInt32(Text.Encoding.ASCII.GetBytes(FourCC), 0)))
            BW.Write(Bits)
            For Each m As Integer In Masks
                BW.Write(m)
            Next
            BW.Write(&H1000 Or IIf(img.MipMaps > 0, &H400008, 0))
            BW.Write(New Byte(15) {})
            BW.Write(Raw)
            BW.Close()
        End Sub
    End Class
End Namespace
