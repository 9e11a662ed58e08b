' Builds complete single-page TIFF files in memory. The JPEG, G4 and G3 header builders pass msb =
' False to the shared field helpers, which write the file header and one image directory into a
' string with one character per byte. After writing the entries they compare the entry count and
' the final length with hardcoded values and show a MsgBox on a mismatch. Each
' TIFwrite_WriteImage_* function turns such a header string into bytes and appends the caller's
' compressed image data right behind it, so header offsets hold only if nothing else is inserted
' in between.
Partial Module modTIF

    'TIFF FieldTypes
    Private Const TIF_FieldType_JPGProc As Integer = 512

    ''' <summary>
    ''' Builds the header for a four-plane CMYK image whose planes are JPEG-compressed strips stored
    ''' one after another in the order C, M, Y, K. The result is always dataLen + soffMore = 350
    ''' characters when the length check passes. imgBitDepth is accepted but not used, because
    ''' BitsPerSample is fixed at 8.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_JPG_CMYK_4Layer(imgWidth As Integer, imgHeight As Integer, _
                                                      imgDPIx As Integer, imgDPIy As Integer, _
                                                      imgBitDepth As Integer, _
                                                      imgNumBytesC As Integer, imgNumBytesM As Integer, _
                                                      imgNumBytesY As Integer, imgNumBytesK As Integer) As String
        ' Sixteen entries, one per TIF_Build*FieldStr call below; change this together with any
        ' entry added or removed.
        Dim FieldCount As Integer = 16
        Dim fieldsAdded As Integer = 0
        Dim msb As Boolean = False
        ' Character position handed to the rational helper for XResolution; YResolution uses the
        ' position 8 further on.
        Dim DPIx_StripOffset As Integer = 9
        Dim FieldData(), OtherData(), DPIxy_Numerator() As Integer
        ReDim FieldData(0)
        ReDim OtherData(0)
        ReDim DPIxy_Numerator(0)
        ' Second value paired with each DPI in the X and Y resolution rationals.
        DPIxy_Numerator(0) = 1
        ' Expected length of the header string before the padding is appended.
        Dim dataLen As Integer = 222
        ' Zero bytes appended after the directory; the strip offset and byte count arrays are
        ' spliced into this area later.
        Dim soffMore As Integer = 128
        ' Image data for the C plane begins right after header plus padding: 222 + 128 = 350.
        Dim firstStripOffset As Integer = dataLen + soffMore
        Dim StripOffset_DPIx As Integer = dataLen
        ' Rounds up to a multiple of 4, for example 222 Mod 4 = 2, so 2 is added and the result is
        ' 224.
        If StripOffset_DPIx Mod 4 <> 0 Then StripOffset_DPIx += (4 - (StripOffset_DPIx Mod 4))
        ' Keeps the starting position of the out-of-line arrays, because StripOffset_DPIx is
        ' advanced after each array field.
        Dim stripLocPos As Integer = StripOffset_DPIx
        Dim hdrOffsetExtra As Integer
        Dim stripOffStr, stripByteStr As String
        Dim retHdrStr, writeStr As String
        stripOffStr = ""
        stripByteStr = ""
        retHdrStr = ""
        writeStr = ""
        ' hdrOffsetExtra is never assigned, so it adds 0 and the directory offset passed in is 16.
        TIF_BuildFileHeaderStr(writeStr, msb, 16 + hdrOffsetExtra)
        ' The entry count is written before any entry, so FieldCount must equal the number of
        ' entries added below; the fieldsAdded check reports a mismatch.
        TIF_BuildBeginImageDirStr(writeStr, FieldCount, msb)

        ' Width and height are written as Short values.
        FieldData(0) = imgWidth
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageWidth, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageHeight, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Eight bits per sample; only one value is written even though SamplesPerPixel is 4.
        FieldData(0) = 8
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_BitsPerSample, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Old-style JPEG compression; the pairing JPEGProc entry is added last.
        FieldData(0) = TIF_Compression_Jpeg_Old
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_Compression, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' PhotometricInterpretation 5 marks the samples as separated (CMYK) ink values.
        FieldData(0) = 5
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_FillOrder, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Each plane's offset is the previous offset plus the previous plane's byte count, for
        ' example with C = 1000, M = 1200 and Y = 900 the offsets are 350, 1350, 2550 and 3450.
        ReDim FieldData(3)
        FieldData(0) = firstStripOffset
        FieldData(1) = firstStripOffset + imgNumBytesC
        FieldData(2) = firstStripOffset + imgNumBytesC + imgNumBytesM
        FieldData(3) = firstStripOffset + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' Four Long values do not fit in the entry, so the entry points at StripOffset_DPIx and
        ' the value bytes are returned in stripOffStr for splicing later.
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripOffsets, TIF_DataType_Long, FieldData, StripOffset_DPIx, 4, msb, stripOffStr)
        ' Reserves 32 characters for the offsets array before the byte counts array, which then
        ' goes to 256.
        StripOffset_DPIx += 32
        fieldsAdded += 1

        FieldData(0) = 4
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' RowsPerStrip equals the image height, so each plane is one strip.
        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Byte counts are listed in the same C, M, Y, K order as the offsets above.
        ReDim FieldData(3)
        FieldData(0) = imgNumBytesC
        FieldData(1) = imgNumBytesM
        FieldData(2) = imgNumBytesY
        FieldData(3) = imgNumBytesK
        ' Like StripOffsets, these values go out of line at the advanced position and come back in
        ' stripByteStr.
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripByteCounts, TIF_DataType_Long, FieldData, _
                                 StripOffset_DPIx, 4, msb, stripByteStr)
        StripOffset_DPIx += 32
        fieldsAdded += 1

        ' X and Y resolution are each written as a rational built from the DPI and the value 1 in
        ' DPIxy_Numerator.
        OtherData(0) = imgDPIx
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_XResolution, TIF_DataType_Rational, OtherData, _
                                  DPIxy_Numerator, DPIx_StripOffset, 1, msb)
        fieldsAdded += 1

        OtherData(0) = imgDPIy
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_YResolution, TIF_DataType_Rational, OtherData, _
                               DPIxy_Numerator, DPIx_StripOffset + 8, 1, msb)
        fieldsAdded += 1

        ' PlanarConfiguration 2 stores each colour component in its own plane, which is why there
        ' are four strips.
        FieldData(0) = 2
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PlanarConfig, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' ResolutionUnit 2 gives the resolutions in inches.
        FieldData(0) = 2
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' PageNumber is page 0 of 1 total.
        ReDim FieldData(1)
        FieldData(0) = 0
        FieldData(1) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PageNumber, TIF_DataType_Short, FieldData, 0, 2, msb)
        fieldsAdded += 1

        ' JPEGProc value 1 selects baseline sequential JPEG processing.
        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_JPGProc, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' A next-directory offset of 0 ends the chain after this single image directory.
        TIF_BuildEndImageDirStr(writeStr, 0, msb)

        ' The check only reports a mismatch; the header is still returned.
        If FieldCount <> fieldsAdded Then
            MsgBox("Fix your programming in TIF_BuildHeader_JPG, FieldCount does not match.")
        End If

        ' Appends the 128-character area that the two array strings are written into next.
        writeStr &= New String(Chr(0), soffMore)
        ' The array strings overwrite characters inside the padding rather than being appended, so
        ' the total length stays at 350.
        TIF_BuildFileHeaderStr_WriteLargeData(writeStr, stripOffStr, stripLocPos)
        ' The byte counts go 32 characters after the offsets, matching the position given to the
        ' StripByteCounts entry.
        TIF_BuildFileHeaderStr_WriteLargeData(writeStr, stripByteStr, stripLocPos + 32)
        Dim testLen As Integer = Len(writeStr)
        ' The total must equal firstStripOffset, because the strip offsets assume the C plane starts
        ' right after the header.
        If testLen <> (dataLen + soffMore) Then
            MsgBox("Fix your programming in TIF_BuildHeader_JPG, Length/StripOffset does not match.")
        End If

        ' Callers append plane data directly after this string, starting with C.
        Return writeStr
    End Function

    ''' <summary>
    ''' Overwrites outStr with dataStr starting at the one-based character position posToWrite,
    ''' keeping the text before and after it. The length is unchanged as long as the written range
    ''' lies within outStr.
    ''' </summary>
    Private Sub TIF_BuildFileHeaderStr_WriteLargeData(ByRef outStr As String, dataStr As String, posToWrite As Integer)
        Dim dataLen As Integer = Len(dataStr)
        Dim testLen As Integer = Len(outStr)
        ' Nothing to splice when the helper returned no out-of-line data.
        If dataLen = 0 Then Return

        Dim leftStr, rightStr As String
        ' Left keeps the first posToWrite - 1 characters, so dataStr begins exactly at position
        ' posToWrite.
        leftStr = Left(outStr, posToWrite - 1)
        ' Skips as many characters of outStr as dataStr replaces.
        rightStr = Mid(outStr, posToWrite + dataLen)
        outStr = leftStr & dataStr & rightStr
        If Len(outStr) <> testLen Then
        End If
    End Sub

    ''' <summary>
    ''' Builds the header for a one-strip CCITT Group 4 image. The result is expected to be exactly
    ''' 210 characters, and the image data must follow it immediately. T6allowUncompressed sets
    ''' T6Options to 2. blackIs1 chooses PhotometricInterpretation 0 (True) or 1 (False).
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_G42D(imgWidth As Integer, imgHeight As Integer, _
                                                      imgDPIx As Integer, imgDPIy As Integer, _
                                                      imgBitDepth As Integer, _
                                                      imgNumBytes As Integer, _
                                                      Optional ByVal T6allowUncompressed As Boolean = False, _
                                                      Optional ByVal blackIs1 As Boolean = True _
                                                      ) As String
        ' Fifteen entries: the JPEG header's set without PlanarConfig and JPEGProc, plus
        ' T6Options.
        Dim FieldCount As Integer = 15
        Dim fieldsAdded As Integer = 0
        Dim msb As Boolean = False
        Dim DPIx_StripOffset As Integer = 9
        Dim FieldData(), OtherData(), DPIxy_Numerator() As Integer
        ReDim FieldData(0)
        ReDim OtherData(0)
        ReDim DPIxy_Numerator(0)
        ' T6Options is 0 unless uncompressed mode is allowed, in which case bit value 2 is set.
        Dim T6Options As Integer = 0
        If T6allowUncompressed = True Then T6Options = 2
        ' Expected header length; because soffMore is 0, it is also where the image data starts.
        Dim dataLen As Integer = 210
        DPIxy_Numerator(0) = 1
        Dim soffMore As Integer = 0
        ' With a single strip, the strip offset fits inside the entry, so no out-of-line data or
        ' splicing is needed here.
        Dim StripOffset_DPIx As Integer = dataLen + soffMore

        Dim writeStr As String
        writeStr = ""
        TIF_BuildFileHeaderStr(writeStr, msb, 16)
        TIF_BuildBeginImageDirStr(writeStr, FieldCount, msb)

        FieldData(0) = imgWidth
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageWidth, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageHeight, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgBitDepth
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_BitsPerSample, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = TIF_Compression_Group4
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_Compression, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' 0 means white is stored as 0 and black as 1; passing blackIs1 = False writes 1 instead.
        FieldData(0) = 0
        If blackIs1 = False Then FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_FillOrder, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' The only strip begins at byte 210, right after the header.
        FieldData(0) = StripOffset_DPIx
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripOffsets, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' RowsPerStrip = imgHeight keeps the entire image in one strip.
        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' imgNumBytes must be the exact compressed length, since readers take it from this entry.
        FieldData(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripByteCounts, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        OtherData(0) = imgDPIx
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_XResolution, TIF_DataType_Rational, OtherData, _
                                  DPIxy_Numerator, DPIx_StripOffset, 1, msb)
        fieldsAdded += 1

        OtherData(0) = imgDPIy
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_YResolution, TIF_DataType_Rational, OtherData, _
                               DPIxy_Numerator, DPIx_StripOffset + 8, 1, msb)
        fieldsAdded += 1

        ' T6Options is written as a Long, as the TIFF tag requires.
        FieldData(0) = T6Options
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_T6Options, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 2
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ReDim FieldData(1)
        FieldData(0) = 0
        FieldData(1) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PageNumber, TIF_DataType_Short, FieldData, 0, 2, msb)
        fieldsAdded += 1

        TIF_BuildEndImageDirStr(writeStr, 0, msb)

        If FieldCount <> fieldsAdded Then
            MsgBox("Fix your programming in TIF_BuildHeader_G42D, FieldCount does not match.")
        End If

        ' soffMore is 0, so nothing is appended; the line keeps the same layout as the JPEG
        ' builder.
        writeStr &= New String(Chr(0), soffMore)

        Dim testLen As Integer = Len(writeStr)
        ' The check requires the header to end where the strip offset points; the header is
        ' returned even on mismatch.
        If testLen <> (dataLen + soffMore) Then
            MsgBox("Fix your programming in TIF_BuildHeader_G42D, Length/StripOffset does not match.")
        End If

        Return writeStr
    End Function

    ''' <summary>
    ''' Same layout as the Group 4 builder, but with Group 3 compression and a T4Options entry.
    ''' T4is2D = True sets T4Options to 1 (two-dimensional coding), otherwise 0. The expected length
    ''' is again 210.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_G3(imgWidth As Integer, imgHeight As Integer, _
                                                      imgDPIx As Integer, imgDPIy As Integer, _
                                                      imgBitDepth As Integer, _
                                                      imgNumBytes As Integer, _
                                                      Optional ByVal T4is2D As Boolean = False, _
                                                      Optional ByVal blackIs1 As Boolean = True _
                                                      ) As String
        Dim FieldCount As Integer = 15
        Dim fieldsAdded As Integer = 0
        Dim msb As Boolean = False
        Dim DPIx_StripOffset As Integer = 9
        Dim FieldData(), OtherData(), DPIxy_Numerator() As Integer
        ReDim FieldData(0)
        ReDim OtherData(0)
        ReDim DPIxy_Numerator(0)
        Dim T4Options As Integer = 0
        If T4is2D = True Then T4Options = 1
        Dim dataLen As Integer = 210
        DPIxy_Numerator(0) = 1
        Dim soffMore As Integer = 0
        Dim StripOffset_DPIx As Integer = dataLen + soffMore

        Dim writeStr As String
        writeStr = ""
        TIF_BuildFileHeaderStr(writeStr, msb, 16)
        TIF_BuildBeginImageDirStr(writeStr, FieldCount, msb)

        FieldData(0) = imgWidth
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageWidth, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ImageHeight, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgBitDepth
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_BitsPerSample, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Group 3 compression; the 1D or 2D choice is carried only by T4Options below.
        FieldData(0) = TIF_Compression_Group3
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_Compression, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Same polarity rule as the Group 4 header: 0 unless blackIs1 is False.
        FieldData(0) = 0
        If blackIs1 = False Then FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_FillOrder, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ' Single strip at byte 210; the writer must place the data there.
        FieldData(0) = StripOffset_DPIx
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripOffsets, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgHeight
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_StripByteCounts, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        OtherData(0) = imgDPIx
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_XResolution, TIF_DataType_Rational, OtherData, _
                                  DPIxy_Numerator, DPIx_StripOffset, 1, msb)
        fieldsAdded += 1

        OtherData(0) = imgDPIy
        TIF_BuildRationalFieldStr(writeStr, TIF_FieldType_YResolution, TIF_DataType_Rational, OtherData, _
                               DPIxy_Numerator, DPIx_StripOffset + 8, 1, msb)
        fieldsAdded += 1

        ' T4Options stored as a Long, holding 0 or 1 from the T4is2D flag.
        FieldData(0) = T4Options
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_T4Options, TIF_DataType_Long, FieldData, 0, 1, msb)
        fieldsAdded += 1

        FieldData(0) = 2
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, FieldData, 0, 1, msb)
        fieldsAdded += 1

        ReDim FieldData(1)
        FieldData(0) = 0
        FieldData(1) = 1
        TIF_BuildIntegerFieldStr(writeStr, TIF_FieldType_PageNumber, TIF_DataType_Short, FieldData, 0, 2, msb)
        fieldsAdded += 1

        TIF_BuildEndImageDirStr(writeStr, 0, msb)

        If FieldCount <> fieldsAdded Then
            MsgBox("Fix your programming in TIF_BuildHeader_G3, FieldCount does not match.")
        End If

        ' Appends nothing while soffMore is 0, so the header length stays 210.
        writeStr &= New String(Chr(0), soffMore)

        Dim testLen As Integer = Len(writeStr)
        If testLen <> (dataLen + soffMore) Then
            MsgBox("Fix your programming in TIF_BuildHeader_G3, Length/StripOffset does not match.")
        End If

        Return writeStr
    End Function

    ''' <summary>
    ''' Builds a four-plane CMYK file whose header comes from
    ''' TIF_BuildFileHeaderStr_BMP_CMYK_4Layer. The planes are copied one after another in C, M, Y,
    ''' K order behind the header. Each source array must hold at least its count of bytes, or
    ''' Array.Copy throws. It always returns True.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_BMP_4Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytesC() As Byte, numBytesC As Integer, _
                                        ByRef imgBytesM() As Byte, numBytesM As Integer, _
                                        ByRef imgBytesY() As Byte, numBytesY As Integer, _
                                        ByRef imgBytesK() As Byte, numBytesK As Integer) As Boolean
        Dim bitDepth As Integer = 32
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_BMP_CMYK_4Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                                   numBytesC, numBytesM, _
                                                   numBytesY, numBytesK)
        ' The header length sets where the first plane is copied to.
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        ' The output size is the header plus all four plane counts, for example 350 + 1000 + 1200
        ' + 900 + 800 = 4250.
        retNumBytes = fileHdrLen + numBytesC + numBytesM + numBytesY + numBytesK
        ' The upper bound is one less than the size, because VB arrays are declared by their upper
        ' index.
        ReDim retTIFbytes(retNumBytes - 1)
        Dim cnt As Integer
        ' Mid is one-based, so character cnt + 1 becomes byte cnt; each header character holds one
        ' byte value.
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next

        ' Each plane starts where the previous one ends, matching the cumulative offsets that the
        ' header builders store.
        Array.Copy(imgBytesC, 0, retTIFbytes, fileHdrLen, numBytesC)
        Array.Copy(imgBytesM, 0, retTIFbytes, fileHdrLen + numBytesC, numBytesM)
        Array.Copy(imgBytesY, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM, numBytesY)
        Array.Copy(imgBytesK, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM + numBytesY, numBytesK)

        Return True
    End Function

    ''' <summary>
    ''' Same assembly as the uncompressed four-plane writer, but the header comes from
    ''' TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2. dataIsPredicted is passed straight through to that
    ''' builder.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_LZW_4Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytesC() As Byte, numBytesC As Integer, _
                                        ByRef imgBytesM() As Byte, numBytesM As Integer, _
                                        ByRef imgBytesY() As Byte, numBytesY As Integer, _
                                        ByRef imgBytesK() As Byte, numBytesK As Integer, _
                                        Optional dataIsPredicted As Boolean = False) As Boolean
        Dim bitDepth As Integer = 32
        ' The plane counts passed here must equal the lengths copied below, or the header's
        ' offsets and counts will not match the data.
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                                   numBytesC, numBytesM, _
                                                   numBytesY, numBytesK, _
                                                   dataIsPredicted)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = fileHdrLen + numBytesC + numBytesM + numBytesY + numBytesK
        ReDim retTIFbytes(retNumBytes - 1)
        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next

        Array.Copy(imgBytesC, 0, retTIFbytes, fileHdrLen, numBytesC)
        Array.Copy(imgBytesM, 0, retTIFbytes, fileHdrLen + numBytesC, numBytesM)
        Array.Copy(imgBytesY, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM, numBytesY)
        Array.Copy(imgBytesK, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM + numBytesY, numBytesK)

        Return True
    End Function

    ''' <summary>
    ''' Wraps a single Group 4 strip in a TIFF file: the 210-character header from
    ''' TIF_BuildFileHeaderStr_G42D, followed by numImageBytes of imgBytes. The bit depth is fixed
    ''' at 1.
    ''' </summary>
    Public Function TIFwrite_WriteImage_1bit_G42D(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytes() As Byte, numImageBytes As Integer, _
                                        Optional ByVal T6allowUncompressed As Boolean = False, _
                                        Optional ByVal blackIs1 As Boolean = True) As Boolean
        Dim bitDepth As Integer = 1
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_G42D(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                        numImageBytes, _
                                        T6allowUncompressed, _
                                        blackIs1)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        ' File size is header plus image bytes, for example 210 + 5000 = 5210.
        retNumBytes = numImageBytes + fileHdrLen
        ReDim retTIFbytes(retNumBytes - 1)

        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next
        ' The data starts at fileHdrLen, which equals the strip offset in the header when the
        ' builder's length check passes.
        Array.Copy(imgBytes, 0, retTIFbytes, fileHdrLen, numImageBytes)

        Return True
    End Function

    ''' <summary>
    ''' Group 3 counterpart of the Group 4 writer, with T4is2D and blackIs1 passed through to
    ''' TIF_BuildFileHeaderStr_G3.
    ''' </summary>
    Public Function TIFwrite_WriteImage_1bit_G3(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytes() As Byte, numImageBytes As Integer, _
                                        Optional ByVal T4is2D As Boolean = False, _
                                        Optional ByVal blackIs1 As Boolean = True) As Boolean
        Dim bitDepth As Integer = 1
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_G3(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                        numImageBytes, _
                                        T4is2D, _
                                        blackIs1)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = numImageBytes + fileHdrLen
        ReDim retTIFbytes(retNumBytes - 1)

        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next
        Array.Copy(imgBytes, 0, retTIFbytes, fileHdrLen, numImageBytes)

        Return True
    End Function

    ''' <summary>
    ''' Wraps one LZW-compressed 8-bit grayscale buffer behind the header from
    ''' TIF_BuildFileHeaderStr_LZW_8bitGray, with the bit depth fixed at 8.
    ''' </summary>
    Public Function TIFwrite_WriteImage_8bitGray_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytes() As Byte, numImageBytes As Integer) As Boolean
        Dim bitDepth As Integer = 8
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_LZW_8bitGray(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                        numImageBytes)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = numImageBytes + fileHdrLen
        ReDim retTIFbytes(retNumBytes - 1)

        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next
        Array.Copy(imgBytes, 0, retTIFbytes, fileHdrLen, numImageBytes)

        Return True
    End Function

    ''' <summary>
    ''' Wraps one LZW-compressed 24-bit RGB buffer behind its header. lzwPredictor goes to the
    ''' header builder and defaults to 1.
    ''' </summary>
    Public Function TIFwrite_WriteImage_24bitRGB_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytes() As Byte, numImageBytes As Integer, _
                                            Optional ByVal lzwPredictor As Integer = 1) As Boolean
        Dim bitDepth As Integer = 24
        ' The header describes the data only; imgBytes must already be compressed in a way that
        ' matches lzwPredictor.
        Dim fileHdrStr As String = _
                TIF_BuildFileHeaderStr_LZW_24bitRGB_1Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                        numImageBytes, lzwPredictor)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = numImageBytes + fileHdrLen
        ReDim retTIFbytes(retNumBytes - 1)

        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next
        Array.Copy(imgBytes, 0, retTIFbytes, fileHdrLen, numImageBytes)

        Return True
    End Function

    ''' <summary>
    ''' Wraps one interleaved CMYK buffer, LZW-compressed as a single layer, behind the header from
    ''' TIF_BuildFileHeaderStr_LZW_CMYK_1Layer.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_LZW_1Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytesCMYK() As Byte, numBytesCMYK As Integer) As Boolean
        Dim bitDepth As Integer = 32
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_LZW_CMYK_1Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                        numBytesCMYK)
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = numBytesCMYK + fileHdrLen
        ReDim retTIFbytes(retNumBytes - 1)

        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next
        Array.Copy(imgBytesCMYK, 0, retTIFbytes, fileHdrLen, numBytesCMYK)

        Return True
    End Function

    ''' <summary>
    ''' Assembles the JPEG CMYK file: the 350-character header from
    ''' TIF_BuildFileHeaderStr_JPG_CMYK_4Layer, then the C, M, Y and K JPEG streams back to back.
    ''' The plane offsets inside the header assume exactly this order and start position.
    ''' </summary>
    Public Function TIFwrite_WriteImage_CMYK_JPG_4Layer(ByRef retTIFbytes() As Byte, ByRef retNumBytes As Integer, _
                                        imgWidth As Integer, imgHeight As Integer, _
                                        imgDPIx As Integer, imgDPIy As Integer, _
                                        ByRef imgBytesC() As Byte, numBytesC As Integer, _
                                        ByRef imgBytesM() As Byte, numBytesM As Integer, _
                                        ByRef imgBytesY() As Byte, numBytesY As Integer, _
                                        ByRef imgBytesK() As Byte, numBytesK As Integer) As Boolean
        Dim bitDepth As Integer = 32
        Dim fileHdrStr As String = _
            TIF_BuildFileHeaderStr_JPG_CMYK_4Layer(imgWidth, imgHeight, imgDPIx, imgDPIy, bitDepth, _
                                                   numBytesC, numBytesM, _
                                                   numBytesY, numBytesK)
        ' Normally 350, the fixed firstStripOffset that the header's strip offsets were computed
        ' from.
        Dim fileHdrLen As Integer = Len(fileHdrStr)
        retNumBytes = fileHdrLen + numBytesC + numBytesM + numBytesY + numBytesK
        ReDim retTIFbytes(retNumBytes - 1)
        Dim cnt As Integer
        For cnt = 0 To fileHdrLen - 1
            retTIFbytes(cnt) = CByte(Asc(Mid(fileHdrStr, cnt + 1, 1)))
        Next

        ' The C plane lands at byte 350 and each later plane follows the previous one, matching
        ' the header's cumulative strip offsets.
        Array.Copy(imgBytesC, 0, retTIFbytes, fileHdrLen, numBytesC)
        Array.Copy(imgBytesM, 0, retTIFbytes, fileHdrLen + numBytesC, numBytesM)
        Array.Copy(imgBytesY, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM, numBytesY)
        Array.Copy(imgBytesK, 0, retTIFbytes, fileHdrLen + numBytesC + numBytesM + numBytesY, numBytesK)

        Return True
    End Function

End Module
