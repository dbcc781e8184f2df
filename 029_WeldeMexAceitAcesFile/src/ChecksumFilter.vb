''' <summary>
''' Computes a table-driven CRC-32 over a byte array or a range of a stream and keeps the last
''' result in Checksum. Each GetChecksum call resets the running value to all ones before
''' UpdateCrc32 runs. Only the ThirtyTwoBitCRC method computes anything; any other method returns 0.
''' </summary>
Public Class ChecksumFilter
    Private Const BUFFER_SIZE As Integer = 1024

    Private mMethod As CheckSumSchemeEnum
    Private CRC32Table(256) As Integer
    Private mTarget As System.IO.Stream
    Private mCurrentCRC As Integer = -1

Public Sub New(Optional ByVal method As CheckSumSchemeEnum = CheckSumSchemeEnum.ThirtyTwoBitCRC)
        mMethod = method
        mTarget = Nothing
        InitCrc32()
    End Sub

    Public ReadOnly Property Checksum() As Integer
        Get
            Return mCurrentCRC
        End Get
    End Property

    ''' <summary>
    ''' Reads the range fully, looping because Read may return fewer bytes, and throws
    ''' EndOfStreamException if the stream ends first. With length 0 the array is empty and the
    ''' result is 0.
    ''' </summary>
    Public Function GetChecksum(ByRef stream As System.IO.Stream, ByVal startIndex As Integer, ByVal length As Long) As Integer

        mCurrentCRC = -1

        If mMethod = CheckSumSchemeEnum.ThirtyTwoBitCRC Then
            Dim data() As Byte
            ReDim data(length - 1)

            stream.Position = startIndex
            Dim total As Integer = 0
            Do While total < data.Length
                Dim n As Integer = stream.Read(data, total, data.Length - total)
                If n <= 0 Then Throw New System.IO.EndOfStreamException()
                total += n
            Loop
            Return UpdateCrc32(data, 0, length)
        End If

        Return 0
    End Function

    Public Function GetChecksum(ByVal data() As Byte) As Integer
        mCurrentCRC = -1

        If mMethod = CheckSumSchemeEnum.ThirtyTwoBitCRC Then
            Return UpdateCrc32(data, 0, data.Length)
        End If

        Return 0
    End Function

    Private Function UpdateCrc32(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Long) As Integer
        Dim curPos As Integer = offset
        Do While curPos <= offset + data.Length - 1
            Dim i As Integer = (mCurrentCRC And 255) Xor data(curPos)
            ' Emulates an unsigned 8-bit right shift on a signed Integer. Masking off the low byte
            ' makes the division exact, and the final mask clears the sign. For -1 this gives
            ' &HFFFFFF.
            mCurrentCRC = (mCurrentCRC And &HFFFFFF00) \ &H100 And &HFFFFFF
            mCurrentCRC = mCurrentCRC Xor CRC32Table(i)
            curPos += 1
        Loop
        ' Final inversion. With no bytes, the start value -1 becomes 0.
        mCurrentCRC = Not mCurrentCRC
        Return mCurrentCRC
    End Function

	Private Sub InitCrc32()
        Const dwPoly As Integer = &HEDB88320

        Dim dwCrc As Integer

        For i As Integer = 0 To 255
            dwCrc = i
            For j As Integer = 8 To 1 Step -1
                If (dwCrc And 1) Then
                    ' The same unsigned-shift trick, by one bit.
                    dwCrc = (dwCrc And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                    dwCrc = dwCrc Xor dwPoly
                Else
                    dwCrc = (dwCrc And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                End If
            Next
            CRC32Table(i) = dwCrc
        Next
	End Sub
End Class
