' Encodes and decodes CCITT fax bilevel image data held as strings of "0" and "1" characters, and
' provides small helpers for reading TIFF files: scanline byte counts, integers assembled from
' four bytes, and 32-bit floats turned into Double. Run lengths are read from and written to the
' bit strings through two 104-entry Huffman tables. CCITT_InitConstants fills those tables once,
' and each Huffman routine calls it before touching them. Group 4 decoding first reads a mode code
' with CCITT_GetGroup4VCodeInfo and then locates b1 and b2 on the reference line with
' CCITT_GetGroup4B1andB2. Horizontal mode hands off to CCITT_GetHuffmanRunLength. Bit positions
' are 1-based, as Mid and InStr expect, and callers move forward by the returned numBitsRead.
Partial Module modTIF

#Region "Private CCITT Constants"
    ''' <summary>
    ''' Set only at the end of CCITT_InitConstants, so the tables are built the first time any
    ''' Huffman routine runs and are never built again.
    ''' </summary>
    Private CCITT_InitComplete As Boolean
    ''' <summary>
    ''' Huffman code text for white runs, indexed 0 to 103: indices 0 to 63 are terminating codes
    ''' for a run equal to the index, and 64 to 103 are makeup codes worth (index - 63) * 64.
    ''' </summary>
    Private CCITT_HuffmanCodesW() As String
    ''' <summary>
    ''' Black-run counterpart of CCITT_HuffmanCodesW, with the same index layout.
    ''' </summary>
    Private CCITT_HuffmanCodesB() As String
    ''' <summary>
    ''' Group 4 mode codes as bit text; CCITT_GetGroup4VCodeInfo recognises these by where the 1
    ''' bits fall rather than by comparing against the constants, and the constants appear in the
    ''' run-length tables where the same bit text is a run code.
    ''' </summary>
    Private Const CCITT_Group4code_V0 As String = "1"
    Private Const CCITT_Group4code_VL1 As String = "010"
    Private Const CCITT_Group4code_VL2 As String = "000010"
    Private Const CCITT_Group4code_VL3 As String = "0000010"
    Private Const CCITT_Group4code_VR1 As String = "011"
    Private Const CCITT_Group4code_VR2 As String = "000011"
    Private Const CCITT_Group4code_VR3 As String = "0000011"
    Private Const CCITT_Group4code_Horz As String = "001"
    Private Const CCITT_Group4code_Pass As String = "0001"
#End Region

#Region "TIFF Field Types"
    ''' <summary>
    ''' Numeric TIFF tag identifiers as they appear in image file directory entries.
    ''' </summary>
    Private Const TIF_FieldType_SubFileType As Integer = &HFF
    Private Const TIF_FieldType_ThreshHolding As Integer = &H107
    Private Const TIF_FieldType_CellWidth As Integer = &H108
    Private Const TIF_FieldType_CellHeight As Integer = &H109
    Private Const TIF_FieldType_DocumentName As Integer = &H10D
    Private Const TIF_FieldType_Make As Integer = &H10F
    Private Const TIF_FieldType_Model As Integer = &H110
    Private Const TIF_FieldType_MinSampleValue As Integer = &H118
    Private Const TIF_FieldType_MaxSampleValue As Integer = &H119
    Private Const TIF_FieldType_PageName As Integer = &H11D
    Private Const TIF_FieldType_XPosition As Integer = &H11E
    Private Const TIF_FieldType_YPosition As Integer = &H11F
    Private Const TIF_FieldType_FreeOffsets As Integer = &H120
    Private Const TIF_FieldType_FreeByteCounts As Integer = &H121
    Private Const TIF_FieldType_GrayResponseUnit As Integer = &H122
    Private Const TIF_FieldType_GrayResponseCurve As Integer = &H123
    Private Const TIF_FieldType_TransferFunction As Integer = &H12D
    Private Const TIF_FieldType_Software As Integer = &H131
    Private Const TIF_FieldType_DateTime As Integer = &H132
    Private Const TIF_FieldType_Artist As Integer = &H13B
    Private Const TIF_FieldType_HostComputer As Integer = &H13C
    Private Const TIF_FieldType_WhitePoint As Integer = &H13E
    Private Const TIF_FieldType_PrimaryChroms As Integer = &H13F
    Private Const TIF_FieldType_ColorMap As Integer = &H140
    Private Const TIF_FieldType_HalfToneHints As Integer = &H141
    Private Const TIF_FieldType_TileWidth As Integer = &H142
    Private Const TIF_FieldType_TileHeight As Integer = &H143
    Private Const TIF_FieldType_TileOffsets As Integer = &H144
    Private Const TIF_FieldType_TileByteCounts As Integer = &H145
    Private Const TIF_FieldType_InkSet As Integer = &H14C
    Private Const TIF_FieldType_InkNames As Integer = &H14D
    Private Const TIF_FieldType_NumberOfInks As Integer = &H14E
    Private Const TIF_FieldType_DotRange As Integer = &H150
    Private Const TIF_FieldType_TargetPrinter As Integer = &H151
    Private Const TIF_FieldType_ExtraSamples As Integer = &H152
    Private Const TIF_FieldType_SampleFormat As Integer = &H153
    Private Const TIF_FieldType_SMinSampleValue As Integer = &H154
    Private Const TIF_FieldType_SMaxSampleValue As Integer = &H155
    Private Const TIF_FieldType_TransferRange As Integer = &H156
    Private Const TIF_FieldType_JPGichangeFmt As Integer = &H201
    Private Const TIF_FieldType_JPGichangeFmtLen As Integer = &H202
    Private Const TIF_FieldType_JPGRestartInterval As Integer = &H203
    Private Const TIF_FieldType_JPGLosslessPreds As Integer = &H205
    Private Const TIF_FieldType_JPGPointTransforms As Integer = &H206
    Private Const TIF_FieldType_JPGQTables As Integer = &H207
    Private Const TIF_FieldType_JPGDCTables As Integer = &H208
    Private Const TIF_FieldType_JPGACTables As Integer = &H209
    Private Const TIF_FieldType_YCbCrCoefficients As Integer = &H211
    Private Const TIF_FieldType_YCbCrSubSampling As Integer = &H212
    Private Const TIF_FieldType_YCbCrPositioning As Integer = &H213
    Private Const TIF_FieldType_RefBlackWhite As Integer = &H214
    Private Const TIF_FieldType_Copyright As Integer = &H8298
#End Region

#Region "TIFF Data Types"
    ''' <summary>
    ''' TIFF field data type codes, numbered 1 through 12.
    ''' </summary>
    Private Const TIF_DataType_Byte As Byte = 1
    Private Const TIF_DataType_ASCII As Byte = 2
    Private Const TIF_DataType_Short As Byte = 3
    Private Const TIF_DataType_Long As Byte = 4
    Private Const TIF_DataType_Rational As Byte = 5
    Private Const TIF_DataType_SByte As Byte = 6
    Private Const TIF_DataType_Undefined As Byte = 7
    Private Const TIF_DataType_SShort As Byte = 8
    Private Const TIF_DataType_SLong As Byte = 9
    Private Const TIF_DataType_SRational As Byte = 10
    Private Const TIF_DataType_Float As Byte = 11
    Private Const TIF_DataType_Double As Byte = 12
#End Region

#Region "TIFF Compression IDs"
    ''' <summary>
    ''' Values of the TIFF Compression tag.
    ''' </summary>
    Const TIF_Compression_None As Integer = 1
    Private Const TIF_Compression_Huffman As Integer = 2       '// 1D Huffman group 3 encoding compression method
    Private Const TIF_Compression_Group3 As Integer = 3        '// 1D or 2D GROUP3/ FAX compression method (使用CCITT 3)
    Private Const TIF_Compression_Group4 As Integer = 4        '// 2D GROUP4/FAX compression method  (使用CCITT 4)
    Private Const TIF_Compression_LZW As Integer = 5
    Private Const TIF_Compression_Jpeg_Old As Integer = 6
    Private Const TIF_Compression_Jpeg As Integer = 7
    Private Const TIF_Compression_NeXT As Integer = &H7FFE
    Private Const TIF_Compression_PackBits As Integer = &H8005
    Private Const TIF_Compression_ThunderScan As Integer = &H8029
    Private Const TIF_Compression_ZIP As Integer = &H80B2
    Private Const TIF_Compression_SGILog32 As Integer = &H8774
    Private Const TIF_Compression_SGILog24 As Integer = &H8775
#End Region

    ''' <summary>
    ''' Decodes one complete run of the given colour starting at currPos. Makeup codes are chained
    ''' until a terminating code ends the run, and numBitsRead totals the bits of every code
    ''' consumed. It returns False with theRunLength = -1 at an end-of-line mark, and False when no
    ''' table code matches.
    ''' </summary>
    Public Function CCITT_GetHuffmanRunLength(ByRef bitString As String, currPos As Integer, RunIsBlack As Boolean, ByRef theRunLength As Integer, ByRef numBitsRead As Integer) As Boolean

        ' The tables must be filled before the lookups below, because the arrays are empty until
        ' the first call.
        CCITT_InitConstants()

        numBitsRead = 0
        Dim theRunningLength As Integer = 0
        Dim success As Boolean = True
        ' Eleven zeros cannot begin any run code, so they are taken as the end mark; numBitsRead
        ' counts through the first 1 that follows, for example 12 bits for "000000000001".
        If StrComp("00000000000", Mid(bitString, currPos, 11), vbBinaryCompare) = 0 Then
            '-- special code for "end of page"
            Dim endOfPagePos As Integer = InStr(currPos, bitString, "1", vbBinaryCompare)
            numBitsRead = endOfPagePos - currPos + 1
            theRunLength = -1  ' means end-of-page
            Return False
        End If
        Dim i As Integer, n As Integer
' Jump target that restarts the table search after a makeup code; currPos has already been
' advanced and theRunningLength keeps the total gathered so far.
Begin:

        If RunIsBlack Then
            ' Linear first-match search over all 104 codes. The codes are prefix-free, so at most
            ' one can match. Near the end of the string Mid returns fewer characters, so a code
            ' longer than the remaining text cannot match.
            For i = 0 To 103
                n = Len(CCITT_HuffmanCodesB(i))
                If Mid(bitString, currPos, n) = CCITT_HuffmanCodesB(i) Then
                    ' Terminating codes end the run. For example, a white run of 70 is "11011"
                    ' (index 64, worth 64) followed by "1110" (index 6), giving 70 with
                    ' numBitsRead 9.
                    If i < 64 Then
                        theRunningLength = theRunningLength + i
                        numBitsRead = numBitsRead + n
                        Exit For
                    Else
                        ' Makeup index 64 adds 64, index 65 adds 128, and so on up to index 103,
                        ' which adds 40 * 64 = 2560.
                        theRunningLength = theRunningLength + ((i - 63) * 64)
                        currPos = currPos + n
                        numBitsRead = numBitsRead + n
                        GoTo Begin
                    End If
                End If
            Next
            ' A For loop that finds nothing leaves i at 104, which marks failure; theRunLength
            ' still receives whatever makeup total was gathered before the miss.
            If i > 103 Then success = False
        Else
            For i = 0 To 103
                n = Len(CCITT_HuffmanCodesW(i))
                If Mid(bitString, currPos, n) = CCITT_HuffmanCodesW(i) Then
                    If i < 64 Then
                        theRunningLength = theRunningLength + i
                        numBitsRead = numBitsRead + n
                        Exit For
                    Else
                        theRunningLength = theRunningLength + ((i - 63) * 64)
                        currPos = currPos + n
                        numBitsRead = numBitsRead + n
                        GoTo Begin
                    End If

                End If
            Next
            If i > 103 Then success = False
        End If
        theRunLength = theRunningLength
        Return success
    End Function

    ''' <summary>
    ''' Builds the code text for one run: makeup codes first, then one terminating code, or an
    ''' end-of-line mark when runLength is negative. bitString is only measured, to align that end
    ''' mark to a byte boundary; it is not changed.
    ''' </summary>
    Public Function CCITT_GetHuffmanRunLengthCode(runLength As Integer, RunIsBlack As Boolean, ByRef bitString As String) As String

        CCITT_InitConstants()

        Dim dividedRuns As Integer, remainRuns As Integer
        Dim strReturnRunLengthcode As String = ""
        Do
            If runLength > 63 Then
                ' Runs above 2560 take the largest makeup code repeatedly; smaller runs take the
                ' multiple of 64 below them. For example, 3000 becomes 2560 (index 103), then 384
                ' (index 69), then a terminating 56.
                If runLength > 2560 Then dividedRuns = 2560 Else remainRuns = runLength Mod 64 : dividedRuns = runLength - remainRuns
                ' dividedRuns is always a multiple of 64 here, so the Double division is exact;
                ' for example, 64 / 64 + 63 selects index 64.
                If Not RunIsBlack Then strReturnRunLengthcode = strReturnRunLengthcode & CCITT_HuffmanCodesW(CInt((dividedRuns / 64) + 63))
                If RunIsBlack Then strReturnRunLengthcode = strReturnRunLengthcode & CCITT_HuffmanCodesB(CInt((dividedRuns / 64) + 63))
                runLength = runLength - dividedRuns
            Else : Exit Do
            End If
        Loop

        ' The makeup loop does nothing for a negative length, so the output holds only the zero
        ' padding and the 12-bit end mark. For example, with Len(bitString) = 5, 5 + 12 = 17
        ' leaves remainder 1, so 7 zeros are added and the total becomes 24 bits.
        If runLength < 0 Then
            '-- special code for "end of page"
            dividedRuns = Len(bitString) + 12
            remainRuns = dividedRuns Mod 8
            dividedRuns = 8 - remainRuns
            If dividedRuns <> 8 Then
                strReturnRunLengthcode = strReturnRunLengthcode & New String("0"c, dividedRuns)
            End If
            strReturnRunLengthcode = strReturnRunLengthcode & "000000000001"
        Else
            dividedRuns = runLength
            ' After the loop, runLength is between 0 and 63, a valid terminating index.
            If Not RunIsBlack Then strReturnRunLengthcode = strReturnRunLengthcode & CCITT_HuffmanCodesW(dividedRuns) Else strReturnRunLengthcode = strReturnRunLengthcode & CCITT_HuffmanCodesB(dividedRuns)
        End If
        runLength = runLength - dividedRuns
        Return strReturnRunLengthcode
    End Function

    ''' <summary>
    ''' Finds b1, the first change position on the reference line to the right of currentX whose
    ''' index parity matches B1indexMustBeODD, and b2, the entry after it. prevLinePositions must be
    ''' in ascending order.
    ''' </summary>
    Private Sub CCITT_GetGroup4B1andB2(currentX As Integer, ByRef prevLinePositions() As Integer, prevLinePositionCount As Integer, ByRef B1 As Integer, ByRef B2 As Integer, Optional B1indexMustBeODD As Boolean = False)
        Dim currX As Integer = currentX
        Dim L As Integer = 0
        ' At least one entry is needed; with exactly one, L = R = 0 and the search below exits on
        ' its first pass.
        Dim R As Integer = prevLinePositionCount - 1
        Dim M As Integer
        Dim V As Integer
        Do
            ' Binary search that narrows [L, R] to two or three entries around currX, so the scan
            ' below starts near the answer. For {0, 10, 25, 40} and currX 12, it ends with L = 1
            ' and R = 2.
            M = (L + R) \ 2
            V = prevLinePositions(M)
            If V > currX Then
                R = M
            ElseIf V <= currX Then
                L = M
            End If
            If R - L < 2 Then Exit Do
        Loop
        '-- If we get here, then L = start search point and position of first
        '-- color change at or
        '-- to the right of the reference element.
        B1 = 0
        B2 = 0
        Dim i As Integer
        Dim foundPos As Boolean = False
        ' Scans forward from L; in the example above, index 2 (value 25) is the first value
        ' greater than 12, which gives B1 = 25 and B2 = 40 when an even index is wanted.
        For i = L To prevLinePositionCount - 1
            V = prevLinePositions(i)
            ' A position equal to currX is accepted only when it is 0, so a change at the very
            ' start of a line can serve as b1 there. B1 < 1 always holds inside the loop, because
            ' the loop exits as soon as B1 is set.
            If ((V > currX) Or ((V = currX) And (V < 1))) And (B1 < 1) Then
                ' Odd indices are accepted when B1indexMustBeODD is True, and even indices
                ' otherwise; this picks which kind of colour change on the reference line counts
                ' as b1.
                If ((i Mod 2) = 1) = B1indexMustBeODD Then
                    B1 = V
                    If (i < (prevLinePositionCount - 1)) Then
                        B2 = prevLinePositions(i + 1)
                    End If
                    foundPos = True
                    Exit For
                End If
            End If
        Next i

        ' With no suitable change to the right, b1 becomes the last reference position and b2 the
        ' position just past it.
        If foundPos = False Then
            B1 = prevLinePositions(prevLinePositionCount - 1)
            B2 = B1 + 1
        Else
            ' B2 stays 0 only when b1 was the last entry, so this sets B2 equal to B1.
            If B2 < B1 Then
                B2 = prevLinePositions(prevLinePositionCount - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes one run of a 2D Group 4 line. Pass codes are accumulated until a vertical or
    ''' horizontal code settles the run. On success it returns True with theRunLength and the total
    ''' bits consumed. currX is the current position on the line, and prevLineLengths holds the
    ''' reference line's change positions for CCITT_GetGroup4B1andB2.
    ''' </summary>
    Public Function CCITT_GetGroup4RunLength(ByRef bitString As String, currPos As Integer, RunIsBlack As Boolean, currX As Integer, ByRef prevLineLengths() As Integer, prevLineLengthCount As Integer, ByRef theRunLength As Integer, ByRef numBitsRead As Integer, ByRef isHCode As Boolean) As Boolean
        Dim txtcode As String = Mid(bitString, currPos, 50)
        Dim reference As Integer = currX
        Dim theRunningLength As Integer = 0
        Dim theTotalBitsRead As Integer = 0

        Dim success As Boolean, isPassCode As Boolean, isHorzCode As Boolean, isVertCode As Boolean
        Dim VCodeHoffset As Integer, bitsRead As Integer, numBitsReadW As Integer, runLengthW As Integer
        Dim B1 As Integer, B2 As Integer

        Do

            reference = currX
            B1 = 0 : B2 = 0

            ' When the caller passes isHCode True, no mode code is read and the run is decoded
            ' directly as a Huffman run length.
            If isHCode Then Exit Do

            ' On failure both outputs are zeroed, so a caller that advances by numBitsRead stays
            ' in place.
            success = CCITT_GetGroup4VCodeInfo(bitString, isPassCode, isHorzCode, isVertCode, VCodeHoffset, bitsRead, currPos)

            If Not success Then
                theRunLength = 0
                numBitsRead = 0
                Return False
            End If

            theTotalBitsRead = theTotalBitsRead + bitsRead
            currPos = currPos + bitsRead

            Dim horzRunColor = 0
            ' The run colour doubles as the parity flag, so black runs look for b1 at odd indices
            ' of the reference list.
            CCITT_GetGroup4B1andB2(currX, prevLineLengths, prevLineLengthCount, B1, B2, RunIsBlack)

            ' Vertical mode: the run ends at b1 shifted by the code's offset. For example, with
            ' currX 12, b1 25 and VR1, the run is 25 - 12 + 1 = 14.
            If isVertCode Then
                theRunningLength = theRunningLength + (B1 - currX + VCodeHoffset)
                Exit Do

            ElseIf isPassCode Then
                theRunningLength = theRunningLength + B2 - currX
                currX = B2

            Else
                ' The only remaining mode is horizontal, which is decoded after the loop.
                Exit Do
            End If
        Loop

        If Not isVertCode Then
            If isHCode Or isHorzCode Then
                ' Reads a single Huffman run of the requested colour. An end-of-line mark or an
                ' unknown code makes this return False with zeroed outputs.
                success = CCITT_GetHuffmanRunLength(bitString, currPos, RunIsBlack, runLengthW, numBitsReadW)
                If success = False Then
                    theRunLength = 0 : numBitsRead = 0
                    Return False
                End If

                theRunningLength = theRunningLength + runLengthW
                theTotalBitsRead = theTotalBitsRead + numBitsReadW
                ' Left True on return and never cleared here, so the caller controls when the next
                ' mode code is read.
                isHCode = True

            Else

                '---局部编码EOLC---
                If StrComp("00000000000", Mid(bitString, currPos, 11), vbBinaryCompare) = 0 Then
                    theRunningLength = -1 : theTotalBitsRead = 11 + 1
                End If
                '-- This code "000000000001" represents "end of page".
            End If
        End If

        ' numBitsRead covers the mode code, any pass codes and the Huffman run.
        numBitsRead = theTotalBitsRead
        theRunLength = theRunningLength
        If theRunningLength = -1 Then theRunningLength = theRunningLength 'temp stop.
        Return True
    End Function

    ''' <summary>
    ''' Classifies the Group 4 mode code at currPos by the offset of its first 1 bit. For vertical
    ''' codes, it also uses whether the next bit is 1 to choose between right and left, then reports
    ''' the code length and the offset from b1.
    ''' </summary>
    Private Function CCITT_GetGroup4VCodeInfo(ByRef bitString As String, ByRef isPassCode As Boolean, ByRef isHorzCode As Boolean, ByRef isVertCode As Boolean, ByRef VCodeHoffset As Integer, ByRef numBitsRead As Integer, Optional currPos As Integer = 1) As Boolean

        VCodeHoffset = 0 : isHorzCode = False : isVertCode = False : isPassCode = False

        ' A 1 at currPos is "1" (V0), two places later is "001" (horizontal), and three places
        ' later is "0001" (pass).
        Dim pos1 As Integer = InStr(currPos, bitString, "1", vbBinaryCompare)
        If pos1 = currPos Then
            numBitsRead = 1
            VCodeHoffset = 0
            isVertCode = True
            Return True
        ElseIf pos1 = currPos + 2 Then
            numBitsRead = 3
            VCodeHoffset = 0
            isHorzCode = True
            Return True
        ElseIf pos1 = currPos + 3 Then
            numBitsRead = 4
            VCodeHoffset = 0
            isPassCode = True
            Return True
        End If
        ' The remaining codes need the bit after the first 1, found here as the position of the
        ' next 1 in the string.
        Dim pos2 As Integer = InStr(pos1 + 1, bitString, "1", vbBinaryCompare)
        If pos2 < 1 Then
            ' something is wrong
            Return False
        End If
        ' From here on, positions are relative, with 1 meaning currPos.
        pos1 = pos1 - currPos + 1
        pos2 = pos2 - currPos + 1
        ' "011" gives +1 and "010" gives -1; "000011" gives +2 and "000010" gives -2 below;
        ' "0000011" and "0000010" give +3 and -3. Any other pattern returns False.
        If pos1 = 2 Then
            numBitsRead = 3
            If pos2 = 3 Then
                VCodeHoffset = 1
                isVertCode = True
            Else
                VCodeHoffset = -1
                isVertCode = True
            End If
            Return True
        End If
        If pos1 = 5 Then
            numBitsRead = 6
            If pos2 = 6 Then
                VCodeHoffset = 2
                isVertCode = True
            Else
                VCodeHoffset = -2
                isVertCode = True
            End If
            Return True
        End If
        If pos1 = 6 Then
            numBitsRead = 7
            If pos2 = 7 Then
                VCodeHoffset = 3
                isVertCode = True
            Else
                VCodeHoffset = -3
                isVertCode = True
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills both Huffman tables on the first call and returns at once on every later call.
    ''' </summary>
    Public Sub CCITT_InitConstants()
        If CCITT_InitComplete Then Exit Sub

        ReDim CCITT_HuffmanCodesW(103)
        ReDim CCITT_HuffmanCodesB(103)
        ' The strings are the Huffman codes, represented as text
        ' with "0" and "1"

        '------ RunLength Codes for White ------
        CCITT_HuffmanCodesW(0) = "00110101"
        CCITT_HuffmanCodesW(1) = "000111"
        CCITT_HuffmanCodesW(2) = "0111"
        CCITT_HuffmanCodesW(3) = "1000"
        CCITT_HuffmanCodesW(4) = "1011"
        CCITT_HuffmanCodesW(5) = "1100"
        CCITT_HuffmanCodesW(6) = "1110"
        CCITT_HuffmanCodesW(7) = "1111"
        CCITT_HuffmanCodesW(8) = "10011"
        CCITT_HuffmanCodesW(9) = "10100"
        CCITT_HuffmanCodesW(10) = "00111"
        CCITT_HuffmanCodesW(11) = "01000"
        CCITT_HuffmanCodesW(12) = "001000"
        ' Entries whose bit text equals a Group 4 mode code reuse that constant: "000011" here,
        ' "0000011" at 22, and "010" and "011" in the black table.
        CCITT_HuffmanCodesW(13) = CCITT_Group4code_VR2
        CCITT_HuffmanCodesW(14) = "110100"
        CCITT_HuffmanCodesW(15) = "110101"
        CCITT_HuffmanCodesW(16) = "101010"
        CCITT_HuffmanCodesW(17) = "101011"
        CCITT_HuffmanCodesW(18) = "0100111"
        CCITT_HuffmanCodesW(19) = "0001100"
        CCITT_HuffmanCodesW(20) = "0001000"
        CCITT_HuffmanCodesW(21) = "0010111"
        CCITT_HuffmanCodesW(22) = CCITT_Group4code_VR3
        CCITT_HuffmanCodesW(23) = "0000100"
        CCITT_HuffmanCodesW(24) = "0101000"
        CCITT_HuffmanCodesW(25) = "0101011"
        CCITT_HuffmanCodesW(26) = "0010011"
        CCITT_HuffmanCodesW(27) = "0100100"
        CCITT_HuffmanCodesW(28) = "0011000"
        CCITT_HuffmanCodesW(29) = "00000010"
        CCITT_HuffmanCodesW(30) = "00000011"
        CCITT_HuffmanCodesW(31) = "00011010"
        CCITT_HuffmanCodesW(32) = "00011011"
        CCITT_HuffmanCodesW(33) = "00010010"
        CCITT_HuffmanCodesW(34) = "00010011"
        CCITT_HuffmanCodesW(35) = "00010100"
        CCITT_HuffmanCodesW(36) = "00010101"
        CCITT_HuffmanCodesW(37) = "00010110"
        CCITT_HuffmanCodesW(38) = "00010111"
        CCITT_HuffmanCodesW(39) = "00101000"
        CCITT_HuffmanCodesW(40) = "00101001"
        CCITT_HuffmanCodesW(41) = "00101010"
        CCITT_HuffmanCodesW(42) = "00101011"
        CCITT_HuffmanCodesW(43) = "00101100"
        CCITT_HuffmanCodesW(44) = "00101101"
        CCITT_HuffmanCodesW(45) = "00000100"
        CCITT_HuffmanCodesW(46) = "00000101"
        CCITT_HuffmanCodesW(47) = "00001010"
        CCITT_HuffmanCodesW(48) = "00001011"
        CCITT_HuffmanCodesW(49) = "01010010"
        CCITT_HuffmanCodesW(50) = "01010011"
        CCITT_HuffmanCodesW(51) = "01010100"
        CCITT_HuffmanCodesW(52) = "01010101"
        CCITT_HuffmanCodesW(53) = "00100100"
        CCITT_HuffmanCodesW(54) = "00100101"
        CCITT_HuffmanCodesW(55) = "01011000"
        CCITT_HuffmanCodesW(56) = "01011001"
        CCITT_HuffmanCodesW(57) = "01011010"
        CCITT_HuffmanCodesW(58) = "01011011"
        CCITT_HuffmanCodesW(59) = "01001010"
        CCITT_HuffmanCodesW(60) = "01001011"
        CCITT_HuffmanCodesW(61) = "00110010"
        CCITT_HuffmanCodesW(62) = "00110011"
        CCITT_HuffmanCodesW(63) = "00110100"

        ' Makeup codes follow; index 64 is 64 pixels and index 89 is 26 * 64 = 1664.
        CCITT_HuffmanCodesW(64) = "11011"
        CCITT_HuffmanCodesW(65) = "10010"
        CCITT_HuffmanCodesW(66) = "010111"
        CCITT_HuffmanCodesW(67) = "0110111"
        CCITT_HuffmanCodesW(68) = "00110110"
        CCITT_HuffmanCodesW(69) = "00110111"
        CCITT_HuffmanCodesW(70) = "01100100"
        CCITT_HuffmanCodesW(71) = "01100101"
        CCITT_HuffmanCodesW(72) = "01101000"
        CCITT_HuffmanCodesW(73) = "01100111"
        CCITT_HuffmanCodesW(74) = "011001100"
        CCITT_HuffmanCodesW(75) = "011001101"
        CCITT_HuffmanCodesW(76) = "011010010"
        CCITT_HuffmanCodesW(77) = "011010011"
        CCITT_HuffmanCodesW(78) = "011010100"
        CCITT_HuffmanCodesW(79) = "011010101"
        CCITT_HuffmanCodesW(80) = "011010110"
        CCITT_HuffmanCodesW(81) = "011010111"
        CCITT_HuffmanCodesW(82) = "011011000"
        CCITT_HuffmanCodesW(83) = "011011001"
        CCITT_HuffmanCodesW(84) = "011011010"
        CCITT_HuffmanCodesW(85) = "011011011"
        CCITT_HuffmanCodesW(86) = "010011000"
        CCITT_HuffmanCodesW(87) = "010011001"
        CCITT_HuffmanCodesW(88) = "010011010"
        CCITT_HuffmanCodesW(89) = "011000"
        CCITT_HuffmanCodesW(90) = "010011011"
        ' Indices 91 to 103 (run lengths 1792 to 2560) hold the same text in both tables, so these
        ' makeup codes decode alike for either colour.
        CCITT_HuffmanCodesW(91) = "00000001000"
        CCITT_HuffmanCodesW(92) = "00000001100"
        CCITT_HuffmanCodesW(93) = "00000001101"
        CCITT_HuffmanCodesW(94) = "000000010010"
        CCITT_HuffmanCodesW(95) = "000000010011"
        CCITT_HuffmanCodesW(96) = "000000010100"
        CCITT_HuffmanCodesW(97) = "000000010101"
        CCITT_HuffmanCodesW(98) = "000000010110"
        CCITT_HuffmanCodesW(99) = "000000010111"
        CCITT_HuffmanCodesW(100) = "000000011100"
        CCITT_HuffmanCodesW(101) = "000000011101"
        CCITT_HuffmanCodesW(102) = "000000011110"
        CCITT_HuffmanCodesW(103) = "000000011111"

        '------ RunLength Codes for Black ------
        CCITT_HuffmanCodesB(0) = "0000110111"
        CCITT_HuffmanCodesB(1) = CCITT_Group4code_VL1
        CCITT_HuffmanCodesB(2) = "11"
        CCITT_HuffmanCodesB(3) = "10"
        CCITT_HuffmanCodesB(4) = CCITT_Group4code_VR1
        CCITT_HuffmanCodesB(5) = "0011"
        CCITT_HuffmanCodesB(6) = "0010"
        CCITT_HuffmanCodesB(7) = "00011"
        CCITT_HuffmanCodesB(8) = "000101"
        CCITT_HuffmanCodesB(9) = "000100"
        CCITT_HuffmanCodesB(10) = "0000100"
        CCITT_HuffmanCodesB(11) = "0000101"
        CCITT_HuffmanCodesB(12) = "0000111"
        CCITT_HuffmanCodesB(13) = "00000100"
        CCITT_HuffmanCodesB(14) = "00000111"
        CCITT_HuffmanCodesB(15) = "000011000"
        CCITT_HuffmanCodesB(16) = "0000010111"
        CCITT_HuffmanCodesB(17) = "0000011000"
        CCITT_HuffmanCodesB(18) = "0000001000"
        CCITT_HuffmanCodesB(19) = "00001100111"
        CCITT_HuffmanCodesB(20) = "00001101000"
        CCITT_HuffmanCodesB(21) = "00001101100"
        CCITT_HuffmanCodesB(22) = "00000110111"
        CCITT_HuffmanCodesB(23) = "00000101000"
        CCITT_HuffmanCodesB(24) = "00000010111"
        CCITT_HuffmanCodesB(25) = "00000011000"
        CCITT_HuffmanCodesB(26) = "000011001010"
        CCITT_HuffmanCodesB(27) = "000011001011"
        CCITT_HuffmanCodesB(28) = "000011001100"
        CCITT_HuffmanCodesB(29) = "000011001101"
        CCITT_HuffmanCodesB(30) = "000001101000"
        CCITT_HuffmanCodesB(31) = "000001101001"
        CCITT_HuffmanCodesB(32) = "000001101010"
        CCITT_HuffmanCodesB(33) = "000001101011"
        CCITT_HuffmanCodesB(34) = "000011010010"
        CCITT_HuffmanCodesB(35) = "000011010011"
        CCITT_HuffmanCodesB(36) = "000011010100"
        CCITT_HuffmanCodesB(37) = "000011010101"
        CCITT_HuffmanCodesB(38) = "000011010110"
        CCITT_HuffmanCodesB(39) = "000011010111"
        CCITT_HuffmanCodesB(40) = "000001101100"
        CCITT_HuffmanCodesB(41) = "000001101101"
        CCITT_HuffmanCodesB(42) = "000011011010"
        CCITT_HuffmanCodesB(43) = "000011011011"
        CCITT_HuffmanCodesB(44) = "000001010100"
        CCITT_HuffmanCodesB(45) = "000001010101"
        CCITT_HuffmanCodesB(46) = "000001010110"
        CCITT_HuffmanCodesB(47) = "000001010111"
        CCITT_HuffmanCodesB(48) = "000001100100"
        CCITT_HuffmanCodesB(49) = "000001100101"
        CCITT_HuffmanCodesB(50) = "000001010010"
        CCITT_HuffmanCodesB(51) = "000001010011"
        CCITT_HuffmanCodesB(52) = "000000100100"
        CCITT_HuffmanCodesB(53) = "000000110111"
        CCITT_HuffmanCodesB(54) = "000000111000"
        CCITT_HuffmanCodesB(55) = "000000100111"
        CCITT_HuffmanCodesB(56) = "000000101000"
        CCITT_HuffmanCodesB(57) = "000001011000"
        CCITT_HuffmanCodesB(58) = "000001011001"
        CCITT_HuffmanCodesB(59) = "000000101011"
        CCITT_HuffmanCodesB(60) = "000000101100"
        CCITT_HuffmanCodesB(61) = "000001011010"
        CCITT_HuffmanCodesB(62) = "000001100110"
        CCITT_HuffmanCodesB(63) = "000001100111"

        CCITT_HuffmanCodesB(64) = "0000001111"
        CCITT_HuffmanCodesB(65) = "000011001000"
        CCITT_HuffmanCodesB(66) = "000011001001"
        CCITT_HuffmanCodesB(67) = "000001011011"
        CCITT_HuffmanCodesB(68) = "000000110011"
        CCITT_HuffmanCodesB(69) = "000000110100"
        CCITT_HuffmanCodesB(70) = "000000110101"
        CCITT_HuffmanCodesB(71) = "0000001101100"
        CCITT_HuffmanCodesB(72) = "0000001101101"
        CCITT_HuffmanCodesB(73) = "0000001001010"
        CCITT_HuffmanCodesB(74) = "0000001001011"
        CCITT_HuffmanCodesB(75) = "0000001001100"
        CCITT_HuffmanCodesB(76) = "0000001001101"
        CCITT_HuffmanCodesB(77) = "0000001110010"
        CCITT_HuffmanCodesB(78) = "0000001110011"
        CCITT_HuffmanCodesB(79) = "0000001110100"
        CCITT_HuffmanCodesB(80) = "0000001110101"
        CCITT_HuffmanCodesB(81) = "0000001110110"
        CCITT_HuffmanCodesB(82) = "0000001110111"
        CCITT_HuffmanCodesB(83) = "0000001010010"
        CCITT_HuffmanCodesB(84) = "0000001010011"
        CCITT_HuffmanCodesB(85) = "0000001010100"
        CCITT_HuffmanCodesB(86) = "0000001010101"
        CCITT_HuffmanCodesB(87) = "0000001011010"
        CCITT_HuffmanCodesB(88) = "0000001011011"
        CCITT_HuffmanCodesB(89) = "0000001100100"
        CCITT_HuffmanCodesB(90) = "0000001100101"
        CCITT_HuffmanCodesB(91) = "00000001000"
        CCITT_HuffmanCodesB(92) = "00000001100"
        CCITT_HuffmanCodesB(93) = "00000001101"
        CCITT_HuffmanCodesB(94) = "000000010010"
        CCITT_HuffmanCodesB(95) = "000000010011"
        CCITT_HuffmanCodesB(96) = "000000010100"
        CCITT_HuffmanCodesB(97) = "000000010101"
        CCITT_HuffmanCodesB(98) = "000000010110"
        CCITT_HuffmanCodesB(99) = "000000010111"
        CCITT_HuffmanCodesB(100) = "000000011100"
        CCITT_HuffmanCodesB(101) = "000000011101"
        CCITT_HuffmanCodesB(102) = "000000011110"
        CCITT_HuffmanCodesB(103) = "000000011111"
        ' The flag is set only after both tables are complete.
        CCITT_InitComplete = True
    End Sub

    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    Public Function TIF_GetBytesPerScanLine(imgWidth As Integer, imgBitsPerPixel As Integer) As Integer
        '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+

        '-- Each scanline starts on a byte boundary, so the number of bytes
        '-- used by each scanline may actually be greater than Image_Width * Bits_Per_Pixel
        Dim doubleResult As Double, integer1 As Integer
        ' Rounds width times bits up to whole bytes. For example, 13 pixels at 1 bit is 1.625,
        ' which gives 2 bytes; 16 pixels at 1 bit is exactly 2.
        doubleResult = ((imgWidth * imgBitsPerPixel) / 8)
        integer1 = CInt(Fix(doubleResult))
        If doubleResult > integer1 Then integer1 = integer1 + 1

        Return integer1
    End Function

    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    Private Function TIF_4BytesToINT(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, NumBitsForSIGN As Integer, reverseBytes As Boolean) As Integer
        '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-
        Dim retVal As Integer = 0
        ' Assembles four bytes into a 32-bit value. BitConverter reads in host byte order, so on a
        ' little-endian host reverseBytes False makes ByteHigh the most significant byte, and True
        ' makes ByteLow the most significant.
        Dim ByteArray(3) As Byte
        If Not reverseBytes Then
            ByteArray(0) = ByteLow
            ByteArray(1) = ByteMidL
            ByteArray(2) = ByteMidH
            ByteArray(3) = ByteHigh
        Else
            ByteArray(3) = ByteLow
            ByteArray(2) = ByteMidL
            ByteArray(1) = ByteMidH
            ByteArray(0) = ByteHigh
        End If
        Dim unsignedVal As UInt32 = BitConverter.ToUInt32(ByteArray, 0)
        ' Values are treated as NumBitsForSIGN-bit two's complement. For example, with 16 bits,
        ' 65534 exceeds 32767 and becomes 65534 - 65536 = -2. With 0, the value is taken as
        ' unsigned, and CInt raises OverflowException above Int32.MaxValue.
        If NumBitsForSIGN > 0 Then
            If unsignedVal > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                retVal = CInt(unsignedVal - (2 ^ NumBitsForSIGN))
            Else
                retVal = CInt(unsignedVal)
            End If
        Else
            retVal = CInt(unsignedVal)
        End If
        Return retVal
    End Function

    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-
    Private Function TIF_Float32_2_Double(ByteHigh As Byte, ByteMidH As Byte, ByteMidL As Byte, ByteLow As Byte) As Double
        '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+

        Dim bySign As Boolean
        ' Decodes an IEEE 754 single whose bytes are given most significant first. The top bit of
        ' ByteHigh is the sign, the rest of ByteHigh plus the top bit of ByteMidH form the 8-bit
        ' exponent, and the remaining 23 bits are the mantissa.
        If (ByteHigh And &H80) = &H80 Then
            bySign = True
            ByteHigh = CByte(ByteHigh Xor &H80)
        Else
            bySign = False
        End If

        Dim mantissaHigh7 As Integer
        Dim exponentLowBit As Integer
        If (ByteMidH And &H80) = &H80 Then
            mantissaHigh7 = ByteMidH Xor &H80
            exponentLowBit = 1
        Else
            mantissaHigh7 = ByteMidH
            exponentLowBit = 0
        End If

        ' Builds the 23-bit mantissa with no sign handling; on a little-endian host mantissaHigh7
        ' becomes bits 16 to 22.
        Dim mantissa As Integer = TIF_4BytesToINT(0, CByte(mantissaHigh7), ByteMidL, ByteLow, 0, False)

        Dim exponent As Integer
        exponent = ByteHigh * 2
        exponent = exponent + exponentLowBit
        exponent = exponent - 127
        Dim result As Double
        ' A stored exponent of 0 means no implied leading 1 and a fixed scale of 2^-126. For
        ' example, bytes 3F 80 00 00 give exponent 126 * 2 + 1 - 127 = 0 and mantissa 0, which is
        ' 1.0.
        If exponent = -127 Then
            result = (mantissa / (2 ^ 23)) * (2 ^ -126)
        Else
            result = (1 + mantissa / (2 ^ 23)) * (2 ^ exponent)
        End If
        If bySign Then Return -result
        Return result
    End Function

End Module
