' Measures a CCITT-compressed image by decoding it without building any pixels, and returns the
' column count of the last row it reached together with the number of rows it counted.
' CCITT_GetDecodedImageSize turns the compressed bytes into a text buffer of '0'/'1' characters
' with Convert_Dec2Bin, reading about 2000 bits at a time. It passes that buffer to
' CCITT_GetGroup4RunLength one code at a time and adds up the run lengths until each row is full.
' At the end of each row, that row's cumulative run positions are copied with ArrayL_CopyTo_ArrayL
' to become the reference line for decoding the next row.
Imports System.Text

Partial Module modTIF

#Region "Image / CCITT Bit manipulation stuff"
    'reverseBits arg had to be added to handle the fact that LZW compression is lsb2msb while other CE compressions are msb2lsb
    Public Function CCITT_GetDecodedImageSize(ByRef imgData() As Byte, imgWidth As Integer, imgHeight As Integer,
                                              Optional reverseBits As Boolean = False) As Size

        Dim i As Integer, groupReturnValue As Boolean
        Dim imgDataPos As Integer = 0
        Dim nRows As Integer = 0 'number of uncompressed lines = image height
        Dim nCols As Integer = 0 'the width of a decompressed row
        Dim compressedRowCounter As Integer = 0
        Dim imgDataLengthInBits As Integer = imgData.Length
        Dim nBitsPerRead As Integer = 2000
        Dim nBitsPerReadTotal As Integer = 2000
        Dim imgDataPosInBits As Integer = 0
        Dim imgDataLenInBitsMaxPos As Integer = 0
        Dim buffer As New StringBuilder
        Dim isBlackRun As Boolean = False
        Dim codeLen As Integer = 0
        Dim blackPixelsInRowCount As Integer = 0
        Dim isVertical As Boolean = False
        Dim runlen As Integer = 0
        Dim whiteRunsInVertical As Integer = 0
        Dim referenceRunLen(0) As Integer
        Dim referenceRunCount As Integer = 1
        Dim currentRunLen(0) As Integer
        Dim currentRunCount As Integer = 0
        ' Before the first row, the reference line is a single run covering the whole width, which
        ' acts as an imaginary all-white line above the image.
        referenceRunLen(0) = imgWidth
        Dim padBitsCount As Integer = 8 - (imgWidth Mod 8)

        Do
            'load bits
            If imgDataLenInBitsMaxPos - imgDataPosInBits < nBitsPerRead Then
                ' Decoding stops only when every input byte has been converted and every buffered
                ' bit has been consumed.
                If imgDataPos >= imgDataLengthInBits And imgDataPosInBits >= imgDataLenInBitsMaxPos Then
                    Exit Do
                End If

LoadBits:
                'rearrange bits
                imgDataLenInBitsMaxPos = imgDataLenInBitsMaxPos - imgDataPosInBits
                ' Consumed bits are dropped from the front of the buffer so the read position can
                ' restart at 0; this keeps the buffer from growing across the whole image.
                buffer.Remove(0, imgDataPosInBits)
                imgDataPosInBits = 0

                ' At most 250 bytes are appended per load; the loop stops early once the input
                ' runs out.
                For i = 0 To nBitsPerReadTotal \ 8 - 1
                    If imgDataPos < imgDataLengthInBits Then
                        buffer.Append(Convert_Dec2Bin(imgData(imgDataPos), reverseBits))
                        imgDataLenInBitsMaxPos += 8
                        imgDataPos += 1
                    Else
                        Exit For
                    End If
                Next
            End If
            'decompress CCITT
            groupReturnValue =
                CCITT_GetGroup4RunLength(buffer.ToString(), imgDataPosInBits + 1, isBlackRun,
                                         nCols, referenceRunLen, referenceRunCount,
                                         runlen, codeLen, isVertical)

            If Not groupReturnValue And runlen <> -1 Then
                If imgDataPos >= imgDataLengthInBits Then Exit Do
                GoTo LoadBits
            End If

            ' Only the bits of the decoded code are consumed, so the next call starts at the
            ' following code.
            imgDataPosInBits += codeLen
            If isVertical Then whiteRunsInVertical += 1

            ' Without a vertical code the counter stays 0 and the flag is cleared at once; after a
            ' vertical code it stays set until a second code has been decoded.
            If whiteRunsInVertical Mod 2 = 0 Then
                isVertical = False
                whiteRunsInVertical = 0
            End If

            If runlen <> -1 Then
                ' Positions are stored cumulatively: runs of 3, 5 and 2 are stored as 3, 8 and 10.
                ' This is the form the next row reads as its reference line.
                ReDim Preserve currentRunLen(currentRunCount)
                If currentRunCount > 0 Then
                    currentRunLen(currentRunCount) = currentRunLen(currentRunCount - 1) + runlen
                Else
                    currentRunLen(currentRunCount) = runlen
                End If
                currentRunCount += 1

                nCols += runlen
                isBlackRun = Not isBlackRun

                ' The row is not finished while fewer than imgWidth columns are filled or a
                ' vertical pair is still open.
                If Not (nCols >= imgWidth And Not isVertical) Then
                    Continue Do
                End If

                'oder lediglich padding bits bis moege row ende
                If buffer.Length - imgDataPosInBits >= 11 AndAlso buffer.ToString(imgDataPosInBits, 11) = "00000000000" Then
                    imgDataPosInBits += 12
                    Continue Do
                End If
            End If

            ' A run length of -1 also reaches this point and ends the current row.
            nRows += 1
            isVertical = False
            whiteRunsInVertical = 0

            compressedRowCounter += 1
            blackPixelsInRowCount = 0

            isBlackRun = False
            ' nCols is not reset before leaving, so the returned width is the column count of the
            ' last row.
            If nRows >= imgHeight Then
                'all rows decoded, complete image
                Exit Do
            End If
            nCols = 0

            'current recent line/row has been decompressed
            'next row/line
            If currentRunCount > 0 Then
                'write last run length values into the reference buffer
                ReDim referenceRunLen(currentRunCount - 1)
                ArrayL_CopyTo_ArrayL(currentRunLen, referenceRunLen, 0, currentRunCount - 1, 0)
                referenceRunCount = currentRunCount
            Else
                ' A row with no runs leaves the next row with the full-width all-white reference
                ' line again.
                ReDim referenceRunLen(0)
                referenceRunLen(0) = imgWidth
                referenceRunCount = 1
            End If
            'reset current
            currentRunCount = 0
            runlen = 0

        Loop

        Return New Size(nCols, nRows)

    End Function

    ''' <summary>
    ''' Returns one input byte as '0'/'1' text, padded to a multiple of 8 characters. Normal order
    ''' puts the most significant bit first, so 5 gives "00000101". ReverseBits puts the least
    ''' significant bit first, so 5 gives "10100000". An input of 0 leaves iCount at 1 and gives
    ''' "00000000".
    ''' </summary>
    Private Function Convert_Dec2Bin(lDec As Integer, Optional ReverseBits As Boolean = False) As String
        Dim sTemp As String = New String("0"c, 32)
        Dim bitsPower2 As Integer
        Dim iCount As Byte
        Dim iLen As Integer

        If ReverseBits = True Then 'lsb2msb

            bitsPower2 = 1
            iCount = 1
            Do
                If (lDec And bitsPower2) = bitsPower2 Then  ' bit nach rechts schieben und 1 UND verknuepfung => wenn Ergebnis 1 dann bit=1
                    lDec -= bitsPower2 ' von Dezimalzahl abziehen
                    Mid(sTemp, iCount, 1) = "1"
                Else
                End If
                If lDec = 0 Then ' Ergebnis = 0? dann fertig!
                    Exit Do
                Else
                End If ' naechstes Bit verarbeiten
                iCount += 1
                bitsPower2 = bitsPower2 * 2
            Loop
            iLen = iCount Mod 8
            If iLen <> 0 Then
                iLen = iCount + (8 - iLen)
                Return Left(sTemp, iLen)
            End If
            Return Left(sTemp, iCount)


        Else

            bitsPower2 = 1
            iCount = 1
            Do
                If (lDec And bitsPower2) = bitsPower2 Then  ' bit nach rechts schieben und 1 UND verknuepfung => wenn Ergebnis 1 dann bit=1
                    lDec -= bitsPower2 ' von Dezimalzahl abziehen
                    ' Bit number iCount is written counting from the right end of the 32-character
                    ' template, so Right() can cut the result.
                    Mid(sTemp, 33 - iCount, 1) = "1"
                Else
                End If
                If lDec = 0 Then ' Ergebnis = 0? dann fertig!
                    Exit Do
                Else
                End If ' naechstes Bit verarbeiten
                iCount += 1
                bitsPower2 = bitsPower2 * 2
            Loop
            iLen = iCount Mod 8
            If iLen <> 0 Then
                iLen = iCount + (8 - iLen)
                Return Right(sTemp, iLen)
            End If
            Return Right(sTemp, iCount)

        End If

    End Function

    ''' <summary>
    ''' Copies srcFirstItem through srcLastItem (-1 means up to the last element) into dstArray
    ''' starting at dstFirstItem. If dstArray is too short, it is enlarged with ReDim Preserve, and
    ''' the caller sees the change because the array is passed ByRef. Returns False without copying
    ''' when ArrayL_GetUBound reports -1 for the source, or when the range is reversed.
    ''' </summary>
    Private Function ArrayL_CopyTo_ArrayL(ByRef srcArray() As Integer, ByRef dstArray() As Integer, Optional srcFirstItem As _
    Integer = 0, Optional srcLastItem As Integer = -1, Optional dstFirstItem As Integer = 0) As Boolean
        Dim amountOfItems As Integer
        Dim srcUBound As Integer = -1
        Dim dstUbound As Integer = -1 ' initialize To -1 (empty array)
        srcUBound = ArrayL_GetUBound(srcArray)
        If srcUBound = -1 Then
            '//no Array-No Copy
            Return False
        End If
        If srcLastItem = -1 Then
            '//do all from index=srcFirstItem
            srcLastItem = srcUBound
        End If
        If srcFirstItem > srcLastItem Then
            '//invalid vars
            Return False
        End If
        amountOfItems = srcLastItem - srcFirstItem + 1
        'redim array if needed (not enough Size)
        dstUbound = ArrayL_GetUBound(dstArray)
        If dstUbound < dstFirstItem + amountOfItems - 1 Then
            ReDim Preserve dstArray(dstFirstItem + amountOfItems - 1)
            dstUbound = dstFirstItem + amountOfItems - 1
        End If
        Array.Copy(srcArray, srcFirstItem, dstArray, dstFirstItem, amountOfItems)
        Return True
    End Function

#End Region
End Module
