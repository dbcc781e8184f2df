Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Deflate compression and decompression of whole byte arrays held in memory.
''' </summary>
Public Class CompressionFilter

    Public Shared Function Compress(ByVal source() As Byte) As Byte()
        Dim compressedData As Byte()

        Dim outFile As System.IO.MemoryStream = New System.IO.MemoryStream()

        ' leaveOpen is True so outFile can still be read after Close. Close must run first to
        ' write the final deflate block.
        Dim compressor As DeflateStream = New DeflateStream(outFile,
           CompressionMode.Compress, True)

        compressor.Write(source, 0, source.Length)
        compressor.Flush()
        compressor.Close()

        compressedData = outFile.ToArray

        Return compressedData

    End Function

    Public Shared Function Decompress(ByVal source() As Byte, ByVal length As Int64) As Byte()

        Try
            Dim outFile As System.IO.MemoryStream = New System.IO.MemoryStream(source)

            Dim compressor As DeflateStream = New DeflateStream(outFile,
                CompressionMode.Decompress, True)
            ' The buffer has length + 101 elements, and the result is trimmed to the bytes
            ' actually read. For example, length 10 with 10 bytes read returns a 10-byte array.
            ' Any failure is traced and returns Nothing.
            Dim dataBuffer(length + 100) As Byte
            Dim actualBytes As Integer = Packet.ReadAllBytesFromStream(compressor, dataBuffer)
            compressor.Close()

            If actualBytes = dataBuffer.Length Then
                Return dataBuffer
            Else
                Dim decompressedData(0 To (actualBytes - 1)) As Byte
                Array.Copy(dataBuffer, decompressedData, actualBytes)
                Return decompressedData
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("Decompress failed: " & ex.ToString())
        End Try

        Return Nothing
    End Function
End Class
