' Encodes and decodes byte streams for image predictors and PDF-style stream filters: PNG row
' filters, horizontal byte differencing, run-length, ASCII hex, ASCII85 and deflate with an
' Adler-32 trailer, plus MD5 hex hashing, a byte-string search and a thread-count estimate. For
' PNG encoding, ArrayB_PerformDifferencing_PNG walks the image row by row and hands each row to
' GetBestRowEncoding. That routine runs every filter type's row routine and keeps the cheapest
' result. Decoding reads each row's type byte and dispatches to the matching DeDifference routine.
' Both directions carry the previous unfiltered row from one iteration to the next, so rows must
' be handled top to bottom. None of these routines reads or writes module fields; they pass
' buffers ByRef, and many resize the caller's output array themselves.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging

Partial Module modFileAPI

    Private Const SHGFI_ICON As Integer = &H100

    ''' <summary>
    ''' Computes one PNG Average-filter byte: the current byte minus the floor of the mean of the
    ''' left and upper bytes, wrapped into 0..255. For example, current 100 with left 50 and up 61
    ''' gives floor(111/2) = 55 and a result of 45; current 10 with left 200 and up 100 gives 10 -
    ''' 150 = -140, which wraps to 116.
    ''' </summary>
    Public Function ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(ByVal currByte As Integer, ByVal prevHbyte As Integer, ByVal prevVbyte As Integer) As Byte
        Dim tempByte As Integer

        ' The sum is held in an Integer so that 255 + 255 = 510 does not overflow a Byte.
        tempByte = prevHbyte + prevVbyte

        Dim tempAve As Double = tempByte / 2
        ' For the non-negative sums seen here, integer division is the floor of the mean, so the
        ' mean can never exceed 255.
        Dim tempAveLow As Integer = tempByte \ 2

        If tempAveLow > tempAve Then tempAveLow -= 1

        tempAveLow = tempAveLow Mod 256

        Dim Answer As Integer = currByte - tempAveLow

        ' Adding 256 once is enough, because the difference of two values in 0..255 is never below
        ' -255.
        If Answer < 0 Then Answer = Answer + 256

        Return CType(Answer, Byte)
    End Function

    ''' <summary>
    ''' Builds the Average-filtered (type 3) row from the current row and the row above. Each byte
    ''' is paired with the same channel of the previous pixel (prevHbyte1..4, which start at 0) and
    ''' with the byte directly above. prevRowBytes must be at least as long as currRowBytes, and the
    ''' row length must be a whole number of pixels; otherwise the extra channel reads run past the
    ''' end of the array.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG3_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        Dim prevHbyte1 As Byte = 0
        Dim prevHbyte2 As Byte = 0
        Dim prevHbyte3 As Byte = 0
        Dim prevHbyte4 As Byte = 0
        Dim prevVbyte As Byte = 0

        ' Index 0 holds the filter type, so the output is one element longer than the row: a
        ' 9-byte row yields 10 bytes, with data byte i stored at i + 1.
        ReDim outRowBytes((currRowBytes.Length - 1) + 1)
        outRowBytes(0) = 3

        Dim bytesCalcdCount As Integer

        ' Each iteration consumes one whole pixel. The Case branches advance bytesCalcdCount
        ' themselves for each extra channel, and Next then moves on to the first byte of the
        ' following pixel.
        For bytesCalcdCount = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                ' A 1-bit row, or any depth not listed, writes nothing, so only the type byte is
                ' set and the data bytes stay 0.
                Case 1
                Case 8
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)
                Case 16
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)
                ' With three bytes per pixel, prevHbyte1 tracks byte 0 of the previous pixel. Byte
                ' 3 is therefore averaged with byte 0, not with byte 2, which keeps each colour
                ' channel separate.
                Case 24
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte3, prevVbyte)
                    prevHbyte3 = currRowBytes(bytesCalcdCount)
                Case 32
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte3, prevVbyte)
                    prevHbyte3 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG3_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte4, prevVbyte)
                    prevHbyte4 = currRowBytes(bytesCalcdCount)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Computes one PNG Paeth-filter byte. The left, up and upper-left bytes form the estimate p =
    ''' left + up - upperLeft, and whichever neighbour is closest to p is subtracted, wrapping into
    ''' 0..255. For example, left 10, up 20 and upper-left 15 give p = 15 with distances 5, 5 and 0,
    ''' so 15 is chosen; a current byte of 12 then gives 12 - 15 = -3, which wraps to 253.
    ''' </summary>
    Public Function ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(ByVal currByte As Integer, ByVal prevHbyte As Integer, ByVal prevVbyte As Integer, ByVal prevVbyteLeft As Integer) As Byte
        Dim p As Integer
        Dim pa As Integer
        Dim pb As Integer
        Dim pc As Integer
        Dim Paeth As Integer

        p = prevHbyte + prevVbyte - prevVbyteLeft
        pa = Math.Abs(p - prevHbyte)
        pb = Math.Abs(p - prevVbyte)
        pc = Math.Abs(p - prevVbyteLeft)

        Paeth = 0
        ' Ties go to left first, then up, then upper-left; the decoder must break ties in this
        ' same order to rebuild the same byte.
        If pa <= pb And pa <= pc Then
            Paeth = prevHbyte
        ElseIf pb <= pc Then
            Paeth = prevVbyte
        Else
            Paeth = prevVbyteLeft
        End If

        Dim Answer As Integer = currByte - Paeth
        If Answer < 0 Then Answer = Answer + 256

        Return CType(Answer, Byte)
    End Function

    ''' <summary>
    ''' Builds the Paeth-filtered (type 4) row in the same layout as the Average routine: type byte
    ''' 4 at index 0, and data byte i at i + 1. The upper-left byte is read from prevRowBytes one
    ''' pixel back, so prevRowBytes must cover the whole row.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG4_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        Dim prevHbyte1 As Byte = 0
        Dim prevHbyte2 As Byte = 0
        Dim prevHbyte3 As Byte = 0
        Dim prevHbyte4 As Byte = 0
        Dim prevVbyte As Byte = 0
        Dim prevVbyteLeft As Byte = 0

        ReDim outRowBytes((currRowBytes.Length - 1) + 1)
        outRowBytes(0) = 4

        Dim bytesToProcessCount As Integer = numColumns * (bitsPerPixel \ 8)

        Dim bytesPerPixelCount As Integer = bitsPerPixel \ 8

        Dim bytesCalcdCount As Integer
        For bytesCalcdCount = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 1
                Case 8
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    ' The first pixel has no upper-left neighbour, so 0 is used. With 24 bits per
                    ' pixel, bytes 0 to 2 use 0, and byte 5 uses prevRowBytes(2).
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte, prevVbyteLeft)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)
                Case 16
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte, prevVbyteLeft)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte, prevVbyteLeft)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)
                Case 24
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte, prevVbyteLeft)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte, prevVbyteLeft)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte3, prevVbyte, prevVbyteLeft)
                    prevHbyte3 = currRowBytes(bytesCalcdCount)
                Case 32
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte1, prevVbyte, prevVbyteLeft)
                    prevHbyte1 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte2, prevVbyte, prevVbyteLeft)
                    prevHbyte2 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte3, prevVbyte, prevVbyteLeft)
                    prevHbyte3 = currRowBytes(bytesCalcdCount)

                    bytesCalcdCount += 1
                    prevVbyte = prevRowBytes(bytesCalcdCount)
                    If bytesCalcdCount < bytesPerPixelCount Then
                        prevVbyteLeft = 0
                    Else
                        prevVbyteLeft = prevRowBytes(bytesCalcdCount - bytesPerPixelCount)
                    End If
                    outRowBytes(bytesCalcdCount + 1) = ArrayB_PerformDifferencing_PNG4_GetRowBytes_GetByte(currRowBytes(bytesCalcdCount), prevHbyte4, prevVbyte, prevVbyteLeft)
                    prevHbyte4 = currRowBytes(bytesCalcdCount)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Picks the filter for one row by building all five candidates (types 0 to 4) and keeping the
    ''' one with the smallest sum of byte magnitudes, where each byte is read as a signed value.
    ''' Small signed values tend to compress better, and this is a common heuristic for choosing PNG
    ''' filters.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG_GetBestRowEncoding(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte, ByRef outRowBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        Dim rowBytesLength As Integer = numColumns * (bitsPerPixel \ 8)

        ' These arrays only start the calls: the row routines receive them ByRef and may ReDim
        ' them, as the Average and Paeth routines do to type byte plus row.
        Dim retRowBytes1(rowBytesLength - 1) As Byte
        ArrayB_PerformDifferencing_PNG0_GetRowBytes(currRowBytes, retRowBytes1, numColumns, bitsPerPixel)
        Dim retRowBytes2(rowBytesLength - 1) As Byte
        ArrayB_PerformDifferencing_PNG1_GetRowBytes(currRowBytes, retRowBytes2, numColumns, bitsPerPixel)
        Dim retRowBytes3(rowBytesLength - 1) As Byte
        ArrayB_PerformDifferencing_PNG2_GetRowBytes(currRowBytes, prevRowBytes, retRowBytes3, numColumns, bitsPerPixel)
        Dim retRowBytes4(rowBytesLength - 1) As Byte
        ArrayB_PerformDifferencing_PNG3_GetRowBytes(currRowBytes, prevRowBytes, retRowBytes4, numColumns, bitsPerPixel)
        Dim retRowBytes5(rowBytesLength - 1) As Byte
        ArrayB_PerformDifferencing_PNG4_GetRowBytes(currRowBytes, prevRowBytes, retRowBytes5, numColumns, bitsPerPixel)

        Dim totByteVal1 As Integer = 0
        Dim totByteVal2 As Integer = 0
        Dim totByteVal3 As Integer = 0
        Dim totByteVal4 As Integer = 0
        Dim totByteVal5 As Integer = 0
        Dim tempByteVal As Integer
        Dim tempCount As Integer

        ' The loop runs to rowBytesLength inclusive, which covers the type byte at index 0 plus
        ' one byte per row byte. The type value itself (0 to 4) is therefore also added to each
        ' score.
        For tempCount = 0 To rowBytesLength
            tempByteVal = retRowBytes1(tempCount)
            ' A byte above 127 counts as a negative difference: 200 scores 56 and 255 scores 1,
            ' while 3 scores 3.
            If tempByteVal > 127 Then tempByteVal = Math.Abs(tempByteVal - 256)
            totByteVal1 += tempByteVal

            tempByteVal = retRowBytes2(tempCount)
            If tempByteVal > 127 Then tempByteVal = Math.Abs(tempByteVal - 256)
            totByteVal2 += tempByteVal

            tempByteVal = retRowBytes3(tempCount)
            If tempByteVal > 127 Then tempByteVal = Math.Abs(tempByteVal - 256)
            totByteVal3 += tempByteVal

            tempByteVal = retRowBytes4(tempCount)
            If tempByteVal > 127 Then tempByteVal = Math.Abs(tempByteVal - 256)
            totByteVal4 += tempByteVal

            tempByteVal = retRowBytes5(tempCount)
            If tempByteVal > 127 Then tempByteVal = Math.Abs(tempByteVal - 256)
            totByteVal5 += tempByteVal
        Next

        ' The checks run in filter order, so on a tie the lower filter type wins.
        If totByteVal1 <= totByteVal2 And totByteVal1 <= totByteVal3 And totByteVal1 <= totByteVal4 And totByteVal1 <= totByteVal5 Then
            ' This assigns the array reference, so the caller's outRowBytes becomes the chosen
            ' candidate, including its leading type byte.
            outRowBytes = retRowBytes1
        ElseIf totByteVal2 <= totByteVal1 And totByteVal2 <= totByteVal3 And totByteVal2 <= totByteVal4 And totByteVal2 <= totByteVal5 Then
            outRowBytes = retRowBytes2
        ElseIf totByteVal3 <= totByteVal1 And totByteVal3 <= totByteVal2 And totByteVal3 <= totByteVal4 And totByteVal3 <= totByteVal5 Then
            outRowBytes = retRowBytes3
        ElseIf totByteVal4 <= totByteVal1 And totByteVal4 <= totByteVal2 And totByteVal4 <= totByteVal3 And totByteVal4 <= totByteVal5 Then
            outRowBytes = retRowBytes4
        Else
            outRowBytes = retRowBytes5
        End If
    End Sub

    ''' <summary>
    ''' PNG-filters a whole image held as packed rows. Each output row is the chosen filter type
    ''' byte followed by the filtered row bytes. For example, 3 columns at 24 bits per pixel give 9
    ''' bytes per row, so 18 input bytes become 20 output bytes, and row 1 starts at output offset
    ''' 10.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        Dim currHbyte1 As Byte = 0
        Dim currHbyte2 As Byte = 0
        Dim currHbyte3 As Byte = 0
        Dim currHbyte4 As Byte = 0

        ' bitsPerPixel must be 8, 16, 24 or 32. A smaller value makes bitsPerPixel \ 8 zero, and
        ' the division on the next line then fails.
        Dim rowBytesCount As Integer = numColumns * (bitsPerPixel \ 8)
        ' Integer division drops any trailing partial row from the output.
        Dim numRows As Integer = inpBytes.Length \ rowBytesCount

        ' The output holds one extra byte per row for the type byte.
        ReDim outBytes((inpBytes.Length - 1) + numRows)
        Dim outBytesIdx As Integer = 0

        ' The row above the first row is all zeros, so for row 0 the Up, Average and Paeth filters
        ' see zeros.
        Dim prevRowBytes(rowBytesCount - 1) As Byte
        Dim currRowBytes(rowBytesCount - 1) As Byte

        Dim rowCount As Integer
        Dim byteCount As Integer = 0
        Dim byteCountNext As Integer
        For rowCount = 0 To numRows - 1
            byteCount = rowBytesCount * rowCount
            ' This is the output offset of the row. It steps by rowBytesCount + 1 because each
            ' encoded row carries a type byte.
            byteCountNext = (rowBytesCount + 1) * rowCount

            Dim outRowBytes(rowBytesCount - 1) As Byte

            Array.Copy(inpBytes, byteCount, currRowBytes, 0, currRowBytes.Length)
            ' outRowBytes is replaced by the chosen candidate, which is rowBytesCount + 1 bytes
            ' long, so the copy below writes the type byte as well.
            ArrayB_PerformDifferencing_PNG_GetBestRowEncoding(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)

            Array.Copy(outRowBytes, 0, outBytes, byteCountNext, outRowBytes.Length)
            ' The next row is filtered against this row's raw bytes, not its filtered bytes, which
            ' matches what the decoder rebuilds.
            Array.Copy(currRowBytes, 0, prevRowBytes, 0, prevRowBytes.Length)
        Next
    End Sub

    ''' <summary>
    ''' Reverses ArrayB_PerformDifferencing_PNG. Each input row is a type byte followed by
    ''' rowBytesCount filtered bytes, and the output holds only the rebuilt rows. For example, 20
    ''' input bytes with 9 bytes per row give 2 rows and 18 output bytes.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        Dim currHbyte1 As Byte = 0
        Dim currHbyte2 As Byte = 0
        Dim currHbyte3 As Byte = 0
        Dim currHbyte4 As Byte = 0

        Dim rowBytesCount As Integer = numColumns * (bitsPerPixel \ 8)
        ' Each encoded row occupies rowBytesCount + 1 bytes, and integer division drops any
        ' incomplete tail.
        Dim numRows As Integer = inpBytes.Length \ (rowBytesCount + 1)

        ReDim outBytes((rowBytesCount * numRows) - 1)
        Dim outBytesIdx As Integer = 0

        Dim rowHint As Byte = 0
        Dim currRowBytes(rowBytesCount - 1) As Byte
        Dim prevRowBytes(rowBytesCount - 1) As Byte
        Dim outRowBytes(rowBytesCount - 1) As Byte

        Dim rowCount As Integer
        Dim byteCount As Integer = 0
        Dim byteCountNext As Integer
        For rowCount = 0 To numRows - 1
            rowHint = inpBytes(byteCount)
            Array.Copy(inpBytes, byteCount + 1, currRowBytes, 0, currRowBytes.Length)

            ' Only types 0 to 4 have a branch; any other type byte calls no routine for this row.
            Select Case rowHint
                Case 0
                    ArrayB_DeDifference_PNG0_GetRowBytes(currRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 1
                    ArrayB_DeDifference_PNG1_GetRowBytes(currRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 2
                    ArrayB_DeDifference_PNG2_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 3
                    ArrayB_DeDifference_PNG3_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
                Case 4
                    ArrayB_DeDifference_PNG4_GetRowBytes(currRowBytes, prevRowBytes, outRowBytes, numColumns, bitsPerPixel)
            End Select

            Array.Copy(outRowBytes, 0, outBytes, byteCountNext, outRowBytes.Length)
            ' The decoded row becomes the row above the next one, because the Up, Average and
            ' Paeth filters refer to rebuilt values, not filtered ones.
            Array.Copy(outRowBytes, 0, prevRowBytes, 0, prevRowBytes.Length)
            ' The input advances by one row plus its type byte, while the output advances by the
            ' row alone.
            byteCount = byteCount + rowBytesCount + 1
            byteCountNext = byteCountNext + rowBytesCount
        Next
    End Sub

    ''' <summary>
    ''' Returns the index of the first place at or after startIdx where findStr occurs in the first
    ''' byteArrayLen bytes, or -1 if there is none. Binary mode compares exact character codes;
    ''' otherwise both sides are upper-cased. For example, searching "ab%PDF" (byteArrayLen 6) for
    ''' "%PDF" from 0 tries starts 0 to 2 and returns 2. findStr must have at least one character,
    ''' because findStr(0) is read before anything else.
    ''' </summary>
    Public Function ArrayB_FindStr(ByRef byteArray() As Byte, ByVal startIdx As Integer, ByVal byteArrayLen As Integer, ByVal findStr As String, ByVal compMethod As CompareMethod) As Integer
        Dim findStrLen As Integer = findStr.Length
        Dim byteFound As Boolean = False
        Dim byteStrFoundInc As Integer
        Dim arrayFound As Boolean = False

        ' The last start tried is byteArrayLen - findStrLen, so a match must end within
        ' byteArrayLen and the inner loop never reads past it.
        For byteStrFound = startIdx To byteArrayLen - findStrLen
            If compMethod = CompareMethod.Binary Then
                byteFound = byteArray(byteStrFound) = Asc(findStr(0)) 'should be faster then UCase()
            Else
                ' Each byte is turned into a character with Chr and upper-cased before the
                ' comparison, so "%pdf" matches "%PDF".
                byteFound = UCase(findStr(0)) = UCase(Chr(byteArray(byteStrFound)))
            End If

            If byteFound = True Then
                arrayFound = True
                For byteStrFoundInc = 1 To findStr.Length - 1
                    If compMethod = CompareMethod.Binary Then 'should be faster then UCase()
                        If byteArray(byteStrFound + byteStrFoundInc) <> Asc(findStr(byteStrFoundInc)) Then
                            arrayFound = False
                            Exit For
                        End If
                    Else
                        If Not UCase(Chr(byteArray(byteStrFound + byteStrFoundInc))) = UCase(findStr(byteStrFoundInc)) Then
                            arrayFound = False
                            Exit For
                        End If
                    End If
                Next

                If arrayFound = True Then
                    Return byteStrFound
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Undoes horizontal differencing: each byte is added to the already rebuilt byte of the same
    ''' channel in the previous pixel, modulo 256. For example, 8-bit input 10, 250, 20 gives 10, 4
    ''' (260 - 256), 24. The channel memories return to 0 after every numColumns pixels, so the
    ''' input should consist of whole rows.
    ''' </summary>
    Public Sub ArrayB_DeDifference_Horz(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        ' Integer, not Byte: Byte + Byte stays a Byte and overflows above 255 before the wrap below.
        Dim prevByte1 As Integer = 0
        Dim prevByte2 As Integer = 0
        Dim prevByte3 As Integer = 0
        Dim prevByte4 As Integer = 0
        Dim tempInt As Integer
        Dim pixColCnt As Integer = 0

        ReDim outBytes(inpBytes.Length - 1)

        Dim outByteCnt As Integer
        ' As in the PNG row routines, each iteration handles one pixel, and the Case branches step
        ' through its extra channels.
        For outByteCnt = 0 To inpBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    tempInt = inpBytes(outByteCnt) + prevByte1
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    ' The running value is the decoded output, not the input; that is what makes
                    ' this the inverse of the encoder below.
                    prevByte1 = outBytes(outByteCnt)
                Case 16
                    tempInt = inpBytes(outByteCnt) + prevByte1
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte1 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte2
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte2 = outBytes(outByteCnt)
                Case 24
                    tempInt = inpBytes(outByteCnt) + prevByte1
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte1 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte2
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte2 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte3
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte3 = outBytes(outByteCnt)
                Case 32
                    tempInt = inpBytes(outByteCnt) + prevByte1
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte1 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte2
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte2 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte3
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte3 = outBytes(outByteCnt)
                    outByteCnt += 1
                    tempInt = inpBytes(outByteCnt) + prevByte4
                    If tempInt > 255 Then tempInt = tempInt - 256
                    outBytes(outByteCnt) = tempInt
                    prevByte4 = outBytes(outByteCnt)
            End Select
            ' pixColCnt counts pixels, not bytes. Reaching numColumns marks the end of a row, so
            ' the first pixel of the next row starts again from 0.
            pixColCnt += 1
            If pixColCnt = numColumns Then
                pixColCnt = 0
                prevByte1 = 0
                prevByte2 = 0
                prevByte3 = 0
                prevByte4 = 0
            End If
        Next outByteCnt
    End Sub

    ''' <summary>
    ''' Horizontal differencing: each byte minus the raw byte of the same channel in the previous
    ''' pixel, modulo 256, with the channels reset at each row start. For example, 10, 4, 24 gives
    ''' 10, 250 (4 - 10 + 256), 20, and ArrayB_DeDifference_Horz turns that back into 10, 4, 24.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_Horz(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer)
        ' Integer, not Byte: Byte - Byte stays a Byte and overflows below 0 before the wrap below.
        Dim prevByte1 As Integer = 0
        Dim prevByte2 As Integer = 0
        Dim prevByte3 As Integer = 0
        Dim prevByte4 As Integer = 0
        Dim tempInt As Integer
        Dim pixColCnt As Integer = 0

        ReDim outBytes(inpBytes.Length - 1)

        Dim inpByteCnt As Integer
        For inpByteCnt = 0 To inpBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    tempInt = inpBytes(inpByteCnt) - prevByte1
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    ' The previous value is the raw input byte, so the encoder and decoder both
                    ' work from the same original values.
                    prevByte1 = inpBytes(inpByteCnt)
                Case 16
                    tempInt = inpBytes(inpByteCnt) - prevByte1
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte1 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte2
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte2 = inpBytes(inpByteCnt)
                Case 24
                    tempInt = inpBytes(inpByteCnt) - prevByte1
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte1 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte2
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte2 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte3
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte3 = inpBytes(inpByteCnt)
                Case 32
                    tempInt = inpBytes(inpByteCnt) - prevByte1
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte1 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte2
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte2 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte3
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte3 = inpBytes(inpByteCnt)
                    inpByteCnt += 1
                    tempInt = inpBytes(inpByteCnt) - prevByte4
                    If tempInt < 0 Then tempInt = 256 + tempInt
                    outBytes(inpByteCnt) = tempInt
                    prevByte4 = inpBytes(inpByteCnt)
            End Select
            pixColCnt += 1
            If pixColCnt = numColumns Then
                pixColCnt = 0
                prevByte1 = 0
                prevByte2 = 0
                prevByte3 = 0
                prevByte4 = 0
            End If
        Next inpByteCnt
    End Sub

    ''' <summary>
    ''' Deflate-compresses a string. The string is first turned into bytes with code page 1252, one
    ''' byte per character, and the compressed bytes are turned back into a string through
    ''' ArrayB_GetString. The return value is whatever StreamFilter_Deflate_CompressBytes reports.
    ''' </summary>
    Public Function StreamFilter_Deflate_CompressString(ByVal decompressedStr As String, ByRef retCompressedStr As String) As Boolean
        Dim decompressedBytes(0) As Byte
        Dim decompressedByteCount As Integer = decompressedStr.Length
        Dim retVal As Boolean = False
        ' ArrayB_FromString replaces both the array and the count, so the initial one-element
        ' array and the count taken from the string length do not limit the result.
        ArrayB_FromString(decompressedStr, decompressedBytes, decompressedByteCount)

        Dim compressedBytes(0) As Byte
        Dim compressedByteCount As Integer = 0
        retVal = StreamFilter_Deflate_CompressBytes(decompressedBytes, decompressedByteCount, compressedBytes, compressedByteCount)

        retCompressedStr = ArrayB_GetString(compressedBytes, 0, compressedByteCount)
        Return (retVal)
    End Function

    ''' <summary>
    ''' Estimates how many worker threads to run from the processor count, the available physical
    ''' memory and a usage percentage, optionally capped by maxThreads. For example, with 8
    ''' processors at 75%, 3000 MB free and 500 MB per thread: 8 x 0.75 = 6 threads would need 3000
    ''' MB, which is more than the 2250 MB budget, so the result becomes CInt(2250 / 500) =
    ''' CInt(4.5) = 4.
    ''' </summary>
    Public Function Threading_GetIdealNumThreads(ByVal maxThreads As Integer, ByVal threadAvgRAMinMegabytes As Integer, ByVal maxSystemUsagePct As Double) As Integer
        Dim numProcessors As Integer
        numProcessors = Environment.ProcessorCount

        ' A single-processor machine always gets exactly one thread, whatever the other arguments
        ' are.
        If numProcessors < 2 Then Return 1

        ' AvailablePhysicalMemory is in bytes, so dividing twice by 1024 gives megabytes.
        Dim currAvailMegabytes As Double = My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024

        ' Raising values below 1 to 1 MB keeps the memory division below from dividing by zero.
        If threadAvgRAMinMegabytes < 1 Then threadAvgRAMinMegabytes = 1

        ' maxSystemUsagePct is given as a percentage, such as 75, and is turned into a fraction
        ' here.
        maxSystemUsagePct = maxSystemUsagePct / 100

        ' CInt rounds halves to even, and a small share can round to 0: 2 processors at 20% gives
        ' CInt(0.4) = 0.
        Dim tempRetVal As Integer = CInt(numProcessors * maxSystemUsagePct)
        If (tempRetVal * threadAvgRAMinMegabytes) > (currAvailMegabytes * maxSystemUsagePct) Then
            tempRetVal = CInt((currAvailMegabytes * maxSystemUsagePct) / threadAvgRAMinMegabytes)
        End If

        ' A maxThreads of 0 or less means no upper cap.
        If maxThreads > 0 Then
            If tempRetVal > maxThreads Then tempRetVal = maxThreads
        End If

        Return tempRetVal
    End Function

    ''' <summary>
    ''' Decodes run-length data. A length byte n below 128 is followed by n + 1 literal bytes; a
    ''' byte above 128 repeats the next byte 257 - n times; and 128 ends the data. For example, 2,
    ''' A, B, C, 254, x, 128 gives ABCxxx. The input must contain the 128 marker, because the loop
    ''' has no other exit. The output array is grown to exactly the decoded length.
    ''' </summary>
    Public Function StreamFilter_RunLength_DecompressBytes(ByRef compressedBytes() As Byte, ByRef compressedByteCount As Integer, ByRef decompressedBytes() As Byte, ByRef decompressedByteCount As Integer) As Boolean
        Dim compressedByteIDX As Integer = 0
        Dim compressedByteVal As Integer
        Dim tempByteIDX As Integer
        Dim decompressedByteIDX As Integer
        Do While True
            compressedByteVal = compressedBytes(compressedByteIDX)
            If compressedByteVal < 128 Then
                compressedByteVal += 1
                ' ReDim Preserve keeps the bytes decoded so far and extends the array by this run:
                ' after 3 bytes, a run of 3 makes the last index 5.
                ReDim Preserve decompressedBytes(decompressedByteIDX - 1 + compressedByteVal)
                compressedByteIDX += 1
                For tempByteIDX = 0 To compressedByteVal - 1
                    decompressedBytes(decompressedByteIDX) = compressedBytes(compressedByteIDX)
                    compressedByteIDX += 1
                    decompressedByteIDX += 1
                Next
            ElseIf compressedByteVal = 128 Then
                ' Byte 128 is the end-of-data marker, so anything after it is ignored.
                Exit Do
            Else
                ' A byte of 254 gives 3 copies, and 129 gives the maximum of 128.
                compressedByteVal = 257 - compressedByteVal
                ReDim Preserve decompressedBytes(decompressedByteIDX - 1 + compressedByteVal)
                compressedByteIDX += 1
                For tempByteIDX = 0 To compressedByteVal - 1
                    decompressedBytes(decompressedByteIDX) = compressedBytes(compressedByteIDX)
                    decompressedByteIDX += 1
                Next
                ' The repeated byte is read once at the same position for every copy, so the index
                ' moves past it only after the loop.
                compressedByteIDX += 1
            End If
        Loop

        Return True
    End Function

    ''' <summary>
    ''' PDF ASCIIHexDecode of the first encodedByteCount bytes. Whitespace is skipped, ">" ends the
    ''' data, and an odd final digit counts as followed by 0: "48 65 7>" gives 48 65 70. A byte that
    ''' is not a hex digit stops the decoding and returns False with the bytes decoded so far.
    ''' </summary>
    Public Function StreamFilter_AsciiHex_DecodeBytes(ByRef encodedBytes() As Byte, ByVal encodedByteCount As Integer, ByRef decodedBytes() As Byte, ByRef decodedByteCount As Integer) As Boolean
        ' The input is copied because the whitespace routine works on the whole array, and this
        ' limits it to the first encodedByteCount bytes.
        Dim inpBytes(encodedByteCount - 1) As Byte
        Dim hexBytes() As Byte = Nothing
        Dim retVal As Boolean = True
        Dim hexIdx As Integer
        Dim digitVal As Integer
        Dim highDigit As Integer = -1

        Array.Copy(encodedBytes, inpBytes, encodedByteCount)
        ArrayB_RemovePDFwhiteSpaceBytes(inpBytes, hexBytes)

        ' Two hex digits make one byte, so half the digit count plus one element is enough,
        ' including a final odd digit.
        ReDim decodedBytes(hexBytes.Length \ 2)
        decodedByteCount = 0
        For hexIdx = 0 To hexBytes.Length - 1
            Select Case hexBytes(hexIdx)
                Case 48 To 57 '0-9
                    digitVal = hexBytes(hexIdx) - 48
                Case 65 To 70 'A-F
                    digitVal = hexBytes(hexIdx) - 55
                Case 97 To 102 'a-f
                    digitVal = hexBytes(hexIdx) - 87
                Case 62 '>  (end of data)
                    Exit For
                Case Else
                    retVal = False
                    Exit For
            End Select
            If highDigit < 0 Then
                highDigit = digitVal
            Else
                ' Letters map to 10 to 15 in either case, so "aF" gives 10 x 16 + 15 = 175.
                decodedBytes(decodedByteCount) = highDigit * 16 + digitVal
                decodedByteCount += 1
                highDigit = -1
            End If
        Next
        If highDigit > -1 Then
            decodedBytes(decodedByteCount) = highDigit * 16
            decodedByteCount += 1
        End If

        ' With nothing decoded, ReDim Preserve to -1 leaves an empty array.
        ReDim Preserve decodedBytes(decodedByteCount - 1)
        Return retVal
    End Function

    ''' <summary>
    ''' PDF ASCII85Decode of the first encodedByteCount bytes. Whitespace and a leading "<~" are
    ''' skipped and "~>" ends the data. Each 5 characters "!".."u" are a base-85 number giving 4
    ''' bytes, high byte first, and "z" gives 4 zero bytes. A final group of n characters is padded
    ''' with "u" and gives n - 1 bytes: "9jqo^" gives "Man ". A byte outside that set stops the
    ''' decoding and returns False with the bytes decoded so far.
    ''' </summary>
    Public Function StreamFilter_Ascii85_DecodeBytes(ByRef encodedBytes() As Byte, ByVal encodedByteCount As Integer, ByRef decodedBytes() As Byte, ByRef decodedByteCount As Integer) As Boolean
        Dim inpBytes(encodedByteCount - 1) As Byte
        Dim a85Bytes() As Byte = Nothing
        Dim retVal As Boolean = True
        Dim a85Idx As Integer = 0
        ' A Long is needed because five base-85 digits can reach 85^5 - 1, which is more than a
        ' 32-bit unsigned value can hold.
        Dim groupVal As Long = 0
        Dim groupCount As Integer = 0
        Dim i As Integer

        Array.Copy(encodedBytes, inpBytes, encodedByteCount)
        ArrayB_RemovePDFwhiteSpaceBytes(inpBytes, a85Bytes)

        ' Each input character yields at most four bytes (a "z"), so this upper bound is never
        ' exceeded before the final trim.
        ReDim decodedBytes(a85Bytes.Length * 4 + 3)
        decodedByteCount = 0
        ' The "<~" prefix is recognised only at the very start, after whitespace has been removed.
        If a85Bytes.Length > 1 AndAlso a85Bytes(0) = 60 AndAlso a85Bytes(1) = 126 Then a85Idx = 2 'skip "<~"
        Do While a85Idx < a85Bytes.Length
            Select Case a85Bytes(a85Idx)
                Case 33 To 117 '! - u
                    groupVal = groupVal * 85 + (a85Bytes(a85Idx) - 33)
                    groupCount += 1
                    If groupCount = 5 Then
                        For i = 3 To 0 Step -1
                            ' The low byte is stored at the highest index, so the four bytes come
                            ' out high byte first.
                            decodedBytes(decodedByteCount + i) = groupVal And 255
                            groupVal = groupVal \ 256
                        Next
                        decodedByteCount += 4
                        groupVal = 0
                        groupCount = 0
                    End If
                Case 122 'z  (4 zero bytes, only between groups)
                    If groupCount <> 0 Then
                        retVal = False
                        Exit Do
                    End If
                    ' The buffer was zero-filled by ReDim, so moving the count forward is enough
                    ' to emit four zero bytes.
                    decodedByteCount += 4
                Case 126 '~  (the "~>" end marker)
                    Exit Do
                Case Else
                    retVal = False
                    Exit Do
            End Select
            a85Idx += 1
        Loop
        ' A final partial group of 2-4 characters: pad with "u" (84) and keep groupCount - 1 bytes.
        If groupCount > 1 Then
            ' Padding with the highest digit rounds the partial group up. For example, "!!" padded
            ' to "!!uuu" is 614124, and dividing by 256^3 leaves 0, a single zero byte. A lone
            ' leftover character produces no bytes.
            For i = groupCount To 4
                groupVal = groupVal * 85 + 84
            Next
            groupVal = groupVal \ (256 ^ (5 - groupCount))
            For i = groupCount - 2 To 0 Step -1
                decodedBytes(decodedByteCount + i) = groupVal And 255
                groupVal = groupVal \ 256
            Next
            decodedByteCount += groupCount - 1
        End If

        ' The buffer is trimmed to the decoded length, and an empty result becomes a zero-length
        ' array.
        ReDim Preserve decodedBytes(decodedByteCount - 1)
        Return retVal
    End Function

    ''' <summary>
    ''' Undoes a /Predictor of /DecodeParms: 2 is the TIFF horizontal predictor, 10 to 15 the PNG
    ''' row predictors (each row starts with its type byte). Any other value copies the bytes.
    ''' outBytes is sized exactly to the result.
    ''' </summary>
    Public Sub StreamFilter_DeDifferenceBytes(ByRef inpBytes() As Byte, ByRef outBytes() As Byte, ByVal numColumns As Integer, ByVal bitsPerPixel As Integer, ByVal predictor As Integer)
        Select Case predictor
            Case 2
                ArrayB_DeDifference_Horz(inpBytes, outBytes, numColumns, bitsPerPixel)
            Case 10 To 15
                ' Every value from 10 to 15 is handled the same way, because the filter used for
                ' each row comes from that row's own type byte.
                ArrayB_DeDifference_PNG(inpBytes, outBytes, numColumns, bitsPerPixel)
            Case Else
                ReDim outBytes(inpBytes.Length - 1)
                Array.Copy(inpBytes, outBytes, inpBytes.Length)
        End Select
    End Sub

    ''' <summary>
    ''' Run-length encodes the first decompressedByteCount bytes into the format read by
    ''' StreamFilter_RunLength_DecompressBytes. Runs of 3 to 128 equal bytes become a pair (257 - n,
    ''' byte); other stretches become literal blocks of up to 128 bytes; and a 128 marker ends the
    ''' output. For example, AAAAB encodes as 253, A, 0, B, 128. Empty input gives only the 128
    ''' marker.
    ''' </summary>
    Public Function StreamFilter_RunLength_CompressBytes(ByRef decompressedBytes() As Byte, ByVal decompressedByteCount As Integer, ByRef compressedBytes() As Byte, ByRef compressedByteCount As Integer) As Boolean
        ' Literal blocks add one length byte per block, so twice the input size plus one is a safe
        ' upper bound; the array is trimmed at the end.
        ReDim compressedBytes(decompressedByteCount * 2)
        Dim compressedByteIDX As Integer = 0
        Dim nonRepeatByteIDX As Integer
        Dim tempByteIDX As Integer
        Dim repeatVal As Byte
        Dim byteRepeatAmt As Integer
        For nonRepeatByteIDX = 0 To decompressedByteCount - 1
            repeatVal = decompressedBytes(nonRepeatByteIDX)
            ' The repeat count excludes the starting byte and is capped at 127, so a run holds at
            ' most 128 bytes.
            byteRepeatAmt = ArrayB_GetByteRepeatCount(decompressedBytes, decompressedByteCount, nonRepeatByteIDX, 127)
            byteRepeatAmt += 1
            ' Runs of 1 or 2 bytes do not shrink when run-encoded, so they start a literal block
            ' instead.
            If byteRepeatAmt < 3 Then
                Dim byteNonRepeatCnt As Integer = 1
                Dim repeatCount As Integer = 0
                For tempByteIDX = nonRepeatByteIDX + 1 To decompressedByteCount - 1
                    repeatCount = ArrayB_GetByteRepeatCount(decompressedBytes, decompressedByteCount, tempByteIDX, 126)
                    repeatCount += 1
                    ' The literal block stops only where four or more equal bytes begin, so a
                    ' following run of 3 is absorbed into the literal rather than split out.
                    If repeatCount > 3 Then
                        Exit For
                    Else
                        byteNonRepeatCnt += 1
                        ' The literal count can reach 128 before this exit, which the length byte
                        ' 127 represents.
                        If byteNonRepeatCnt > 127 Then
                            Exit For
                        End If
                    End If
                Next
                ' A length byte of n - 1 announces n literal bytes.
                compressedBytes(compressedByteIDX) = byteNonRepeatCnt - 1
                Array.Copy(decompressedBytes, nonRepeatByteIDX, compressedBytes, compressedByteIDX + 1, byteNonRepeatCnt)
                byteRepeatAmt = byteNonRepeatCnt
                compressedByteIDX = compressedByteIDX + byteNonRepeatCnt + 1
            Else
                ' A run of 4 is written as 253, because the decoder repeats 257 - 253 = 4 times.
                compressedBytes(compressedByteIDX) = 257 - byteRepeatAmt
                compressedBytes(compressedByteIDX + 1) = repeatVal
                compressedByteIDX = compressedByteIDX + 2
            End If
            ' This skips the bytes just encoded; together with Next's own increment, the loop
            ' resumes at the first unencoded byte.
            nonRepeatByteIDX = nonRepeatByteIDX + byteRepeatAmt - 1
        Next
        ' The end-of-data marker is always written, even for empty input.
        compressedBytes(compressedByteIDX) = 128
        compressedByteIDX += 1
        compressedByteCount = compressedByteIDX

        ReDim Preserve compressedBytes(compressedByteCount - 1)
        Return True
    End Function

    ''' <summary>
    ''' Deflate-compresses bytes and wraps the result in the zlib layout: two header bytes, then the
    ''' raw deflate data, then the Adler-32 checksum of the uncompressed input, high byte first. The
    ''' output array is sized exactly, and compressedByteCount equals its length.
    ''' </summary>
    Public Function StreamFilter_Deflate_CompressBytes(ByRef decompressedBytes() As Byte, ByVal decompressedByteCount As Integer, ByRef compressedBytes() As Byte, ByRef compressedByteCount As Integer) As Boolean
        compressedByteCount = 0
        Dim compressedMS As New IO.MemoryStream(decompressedByteCount)
        compressedMS.Position = 0

        ' The True argument leaves the MemoryStream open when the DeflateStream is closed, so the
        ' compressed bytes can still be read afterwards.
        Dim compressedStream As New IO.Compression.DeflateStream(compressedMS, IO.Compression.CompressionMode.Compress, True)
        compressedStream.Write(decompressedBytes, 0, decompressedByteCount)
        compressedStream.Flush()
        ' Closing the DeflateStream writes the final compressed block, so the MemoryStream has to
        ' be read only after this point.
        compressedStream.Close()
        compressedStream.Dispose()

        ' The array holds the compressed length plus 2 header bytes plus 4 checksum bytes.
        ReDim compressedBytes(compressedMS.Length - 1 + 2 + 4)
        compressedBytes(0) = &H58
        compressedBytes(1) = &H85
        compressedMS.Position = 0
        compressedMS.Read(compressedBytes, 2, compressedMS.Length)

        ' The checksum covers the uncompressed bytes, not the compressed ones.
        Dim adler32chkSUM As UInt32 = Adler32_ComputeChecksum(decompressedBytes, 0, decompressedByteCount)
        Dim checkSumBytes() As Byte = BitConverter.GetBytes(adler32chkSUM)
        ' BitConverter uses the machine's byte order. On a little-endian machine, reversing puts
        ' the high byte first, as the trailer needs.
        Array.Reverse(checkSumBytes)
        Array.Copy(checkSumBytes, 0, compressedBytes, compressedBytes.Length - 4, checkSumBytes.Length)

        compressedByteCount = compressedBytes.Length

        compressedMS.Close()
        compressedMS.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Computes the checksum of a fixed sample string into locals, with its hex and byte forms.
    ''' Nothing is returned or stored.
    ''' </summary>
    Public Sub Adler32_Test()
        Dim inputByteStr As String = "Wikipedia"
        Dim inputByteArray(0) As Byte
        Dim inputByteCount As Integer = 0
        ArrayB_FromString(inputByteStr, inputByteArray, inputByteCount)

        Dim retAdler32 As UInt32 = Adler32_ComputeChecksum(inputByteArray, 0, inputByteArray.Length)
        Dim retHexStr As String = Hex(retAdler32)
        Dim checkSumBytes(3) As Byte
        checkSumBytes = BitConverter.GetBytes(retAdler32)
        retAdler32 = retAdler32
    End Sub

    ''' <summary>
    ''' Computes Adler-32 over bytesToRead bytes starting at byteStart. a is 1 plus the sum of the
    ''' bytes, b is the sum of the successive values of a, and both are kept modulo 65521. For
    ''' example, "ab" gives a = 98 then 196, and b = 98 then 294, so the result is 294 x 65536 + 196
    ''' = 19267780.
    ''' </summary>
    Public Function Adler32_ComputeChecksum(ByVal bytesArray() As Byte, ByVal byteStart As Integer, ByVal bytesToRead As Integer) As UInt32
        Const MOD_ADLER As UInt32 = 65521
        Dim a As UInt32 = 1
        Dim b As UInt32 = 0
        Dim tempByteCount As Integer
        Dim tempUInt32 As UInt32
        For tempByteCount = byteStart To byteStart + bytesToRead - 1
            a += bytesArray(tempByteCount)
            b += a
            ' Reducing after each byte keeps a and b below 65521 plus one step's growth, so
            ' neither can overflow the UInt32.
            If a >= MOD_ADLER Then a = a Mod MOD_ADLER
            If b >= MOD_ADLER Then b = b Mod MOD_ADLER
        Next
        ' b fills the high 16 bits and a the low 16 bits; since b is below 65521, the product fits
        ' in 32 bits.
        tempUInt32 = (b * 65536) + a
        Return tempUInt32
    End Function

    ''' <summary>
    ''' Encodes with code page 1252, one byte per character. The caller's array is replaced rather
    ''' than filled, so its starting size does not matter.
    ''' </summary>
    Public Sub ArrayB_FromString(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        retByteArray = Text.Encoding.GetEncoding(1252).GetBytes(inpString)
        retNumBytes = retByteArray.Length
    End Sub

    ''' <summary>
    ''' Copies inpBytes into outBytes without the PDF whitespace bytes (NUL, tab, line feed, form
    ''' feed, carriage return and space) and returns how many bytes were dropped.
    ''' </summary>
    Private Function ArrayB_RemovePDFwhiteSpaceBytes(ByRef inpBytes() As Byte, ByRef outBytes() As Byte) As Integer
        Dim arrayCntr As Integer = 0
        Dim outputCntr As Integer = 0
        Dim numWhiteSpace As Integer = 0

        ReDim outBytes(inpBytes.Length - 1)

        For arrayCntr = 0 To inpBytes.Length - 1
            Select Case inpBytes(arrayCntr)
                Case 0, 9, 10, 12, 13, 32 'if whitespace, do not upder outputCntr
                    numWhiteSpace += 1
                Case Else
                    outBytes(outputCntr) = inpBytes(arrayCntr)
                    outputCntr += 1
            End Select
        Next

        ' The array is trimmed only when something was removed; when nothing was removed it
        ' already has the right length. All-whitespace input trims to -1, which gives an empty
        ' array.
        If numWhiteSpace <> 0 Then ReDim Preserve outBytes(outputCntr - 1)

        Return numWhiteSpace
    End Function

    ''' <summary>
    ''' Counts how many bytes directly after startPos equal the byte at startPos, stopping at
    ''' byteArrayLen or at maxRepeatCount. The start byte is not counted, so AAAB at position 0
    ''' gives 2.
    ''' </summary>
    Private Function ArrayB_GetByteRepeatCount(ByRef byteArray() As Byte, ByVal byteArrayLen As Integer, ByVal startPos As Integer, Optional ByVal maxRepeatCount As Integer = Integer.MaxValue) As Integer
        Dim repeatCnt As Integer = 0

        For tempByteIDX = startPos + 1 To byteArrayLen - 1
            If byteArray(tempByteIDX) <> byteArray(startPos) Then
                Exit For
            ElseIf repeatCnt >= maxRepeatCount Then
                Exit For
            End If
            repeatCnt += 1
        Next
        Return repeatCnt
    End Function

    ''' <summary>
    ''' Returns the MD5 of the string's UTF-8 bytes as 32 uppercase hex characters. For text outside
    ''' ASCII this differs from hashing the code page 1252 bytes made by ArrayB_FromString.
    ''' </summary>
    Public Function Hash_FromString(ByVal theInput As String) As String

        ' Create a new instance of the MD5CryptoServiceProvider object.
        Using md5Hash As MD5 = MD5.Create()

            ' Convert the input string to a byte array and compute the hash.

            Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(theInput))

            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As New StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            Dim i As Integer
            For i = 0 To data.Length - 1
                ' X2 gives two uppercase digits with a leading zero, so byte 10 becomes 0A and the
                ' 16 hash bytes make 32 characters.
                sBuilder.Append(data(i).ToString("X2"))
            Next i

            ' Return the hexadecimal string.
            Return sBuilder.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Returns the MD5 of the given bytes as 32 uppercase hex characters. For any string,
    ''' Hash_FromString gives the same result as this function applied to the string's UTF-8 bytes.
    ''' </summary>
    Public Function Hash_FromBytes(ByVal theInput() As Byte) As String

        ' Create a new instance of the MD5CryptoServiceProvider object.
        Using md5Hash As MD5 = MD5.Create()

            ' Compute the hash.

            Dim data As Byte() = md5Hash.ComputeHash(theInput)

            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As New StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            Dim i As Integer
            For i = 0 To data.Length - 1
                ' The two-digit format keeps every byte at a fixed width, so the hex string always
                ' has exactly twice as many characters as there are hash bytes.
                sBuilder.Append(data(i).ToString("X2"))
            Next i

            ' Return the hexadecimal string.
            Return sBuilder.ToString()
        End Using
    End Function

End Module
