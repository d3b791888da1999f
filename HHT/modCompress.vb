Imports ICSharpCode.SharpZipLib.Zip.Compression

''' <summary>
''' zlib compression of byte arrays for Compress Map and for opening a compressed map, through
''' SharpZipLib. Each call returns True on success; OutputLength and the two size texts tell the
''' compressed and uncompressed sizes.
''' </summary>
Module modCompress
    Public Enum ZCompressLevels
        Z_NO_COMPRESSION = 0
        Z_BEST_SPEED = 1
        Z_DEFAULT_COMPRESSION = 6
        Z_BEST_COMPRESSION = 9
    End Enum

    ''' <summary>WithHeader True writes a zlib stream; False a raw deflate stream.</summary>
    Public Function ZCompressByteArray(ByVal Input() As Byte, ByRef Output() As Byte, ByVal Level As ZCompressLevels, ByVal WithHeader As Boolean, ByRef OutputLength As Integer, ByRef CompressedSize As String, ByRef UncompressedSize As String) As Boolean
        Try
            Dim Zip As New Deflater(Level, Not WithHeader)
            Dim Result As New IO.MemoryStream
            Dim Buffer(65535) As Byte
            Zip.SetInput(Input)
            Zip.Finish()
            While Not Zip.IsFinished
                Result.Write(Buffer, 0, Zip.Deflate(Buffer))
            End While
            Output = Result.ToArray
            OutputLength = Output.Length
            CompressedSize = CStr(Output.Length)
            UncompressedSize = CStr(Input.Length)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inflates a zlib stream; bytes after its end are ignored. ExpectedLength is the size the
    ''' header promises, a starting size for the buffer.
    ''' </summary>
    Public Function ZDecompressByteArray(ByVal Input() As Byte, ByRef Output() As Byte, ByVal ExpectedLength As Integer, ByRef OutputLength As Integer, ByRef CompressedSize As String, ByRef UncompressedSize As String) As Boolean
        Try
            Dim Unzip As New Inflater
            Dim Result As New IO.MemoryStream(Math.Max(ExpectedLength, 0))
            Dim Buffer(65535) As Byte
            Unzip.SetInput(Input)
            While Not Unzip.IsFinished
                Dim Count As Integer = Unzip.Inflate(Buffer)
                If Count = 0 AndAlso (Unzip.IsNeedingInput OrElse Unzip.IsNeedingDictionary) Then Return False
                Result.Write(Buffer, 0, Count)
            End While
            Output = Result.ToArray
            OutputLength = Output.Length
            CompressedSize = CStr(Unzip.TotalIn)
            UncompressedSize = CStr(Output.Length)
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
