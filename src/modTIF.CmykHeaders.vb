' Builds the fixed-size TIFF header strings that come before CMYK image data: one layout for a
' single interleaved LZW strip, two for four separate LZW planes, and one for four uncompressed
' planes. Each function writes the file header, opens a directory with a preset entry count,
' appends each field in turn, and closes the directory. It then pads with NUL characters and
' writes the multi-value strip tables into that padding. Two counters are checked at the end: the
' number of fields added against the declared count, and the final string length against the
' offset where image data is expected to begin.
Option Strict On
Option Explicit On
Option Infer On


Partial Module modTIF
    ''' <summary>
    ''' TIFF tag numbers. Entries are written in ascending order of these numbers, so a new tag must
    ''' go in its numeric place.
    ''' </summary>
    ''' <summary>
    ''' Builds the header for a CMYK image stored as one LZW-compressed strip, with the four samples
    ''' of each pixel interleaved. The image data must follow at offset 338 (210 + 128).
    ''' </summary>
    Function TIF_BuildFileHeaderStr_LZW_CMYK_1Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                                        ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                                        ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer) As String
        ' The entry count is written into the directory before any field exists. curStripOffset,
        ' despite its name, counts the fields actually appended so the two can be compared once
        ' the directory is closed; adding or removing a field means changing both.
        Dim fieldCount As Integer = 15
        Dim bytesPerImgPage As Integer = 128
        Dim curStripOffset As Integer = 0
        ' Every field is written little-endian; the same flag goes to every builder call so the
        ' byte order stays consistent within the file.
        Dim bIsBigEndian As Boolean = False
        ' The two resolution rationals are pointed at totalValueOffset and totalValueOffset + 8,
        ' that is 9 and 17, one 8-byte slot each.
        Dim totalValueOffset As Integer = 9
        Dim allInts(0) As Integer
        Dim denoms(0) As Integer
        Dim nums(0) As Integer
        Dim allData As String = ""
        Dim totalStripData As String = ""

        ' A denominator of 1 makes each resolution rational equal to the DPI value itself, e.g.
        ' 300/1.
        denoms(0) = 1
        Dim bytesPerDirectory As Integer = 210
        ' Image data begins after the directory bytes plus the 128 reserved bytes: 210 + 128 =
        ' 338, the value written as the strip offset.
        Dim bytesPerImgLoc As Integer = bytesPerDirectory + bytesPerImgPage
        Dim valueOffset As Integer = bytesPerDirectory
        ' Rounds up to a multiple of 4. 210 Mod 4 is 2, so valueOffset becomes 212.
        If valueOffset Mod 4 <> 0 Then valueOffset += 4 - valueOffset Mod 4
        ' Captured before valueOffset is advanced, so the strip tables are later written at 212
        ' and 212 + 32.
        Dim largeDataOffset As Integer = valueOffset
        Dim hdrStr As String = ""
        Dim hdrValueStr As String = ""

        ' totalStripData is never filled, so the value passed here is always 16.
        TIF_BuildFileHeaderStr(allData, bIsBigEndian, 16 + CInt(totalStripData.Length))
        TIF_BuildBeginImageDirStr(allData, fieldCount, bIsBigEndian)
        allInts(0) = imgWidth
        ' Width and height go in as Short values, so each must fit in 16 bits.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageWidth, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageHeight, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' A single value of 8 bits is given for BitsPerSample; imgBitDepth is not consulted.
        allInts(0) = 8
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_BitsPerSample, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = TIF_Compression_LZW
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_Compression, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' PhotometricInterpretation 5 is the TIFF "separated" model, which with four samples per
        ' pixel means CMYK.
        allInts(0) = 5
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 1
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_FillOrder, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' With one strip, its offset fits directly in the entry, so the offset argument is 0 and
        ' no side string is used.
        allInts(0) = bytesPerImgLoc
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripOffsets, TIF_DataType_Long, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 4
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' RowsPerStrip equal to the image height puts every row into one strip, matching the
        ' single offset and byte count.
        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' imgNumBytes must be the byte length of the compressed strip, because readers take
        ' exactly that many bytes from offset 338.
        allInts(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripByteCounts, TIF_DataType_Long, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        nums(0) = imgDPIx
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_XResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset, 1, bIsBigEndian)
        curStripOffset += 1

        nums(0) = imgDPIy
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_YResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset + 8, 1, bIsBigEndian)
        curStripOffset += 1

        allInts(0) = 1
        ' PlanarConfiguration 1 means chunky order: the C, M, Y and K samples of each pixel sit
        ' next to each other in the one strip.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PlanarConfig, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 2
        ' ResolutionUnit 2 means inches, so the rationals above read as dots per inch.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' ReDim without Preserve clears the array and makes room for two Shorts: page 0 of a total
        ' of 1.
        ReDim allInts(1)
        allInts(0) = 0
        allInts(1) = 1            ' make sure the page number is set
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PageNumber, TIF_DataType_Short, allInts, 0, 2, bIsBigEndian, "")
        curStripOffset += 1

        ' A next-directory offset of 0 marks this as the only directory in the file.
        TIF_BuildEndImageDirStr(allData, 0, bIsBigEndian)

        If fieldCount <> curStripOffset Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZW, FieldCount does not match.")
        End If

        ' The 128 NUL characters reserve the gap between the directory and the image data. The
        ' large-data writes below land inside this gap, so the padding has to be appended first.
        allData += New String(ChrW(0), bytesPerImgPage)
        ' No field builder receives hdrStr or hdrValueStr in this function, so both writes pass
        ' empty strings.
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrStr, largeDataOffset)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrValueStr, largeDataOffset + 32)

        ' The expected total is 210 + 128 = 338; a different length means the strip offset written
        ' above no longer points at the image data.
        Dim totalSize As Integer = Len(allData)
        If totalSize <> 210 + bytesPerImgPage Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZW, Length/StripOffset does not match.")
        End If

        Return allData
    End Function

    ''' <summary>
    ''' Builds the header for a CMYK image stored as four separate LZW-compressed planes, one strip
    ''' per plane in C, M, Y, K order. The planes must follow each other directly, starting at
    ''' offset 338.
    ''' </summary>
    Function TIF_BuildFileHeaderStr_LZW_CMYK_4Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                                        ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                                        ByVal imgBitDepth As Integer, ByVal imgNumBytesC As Integer, _
                                        ByVal imgNumBytesM As Integer, ByVal imgNumBytesY As Integer, _
                                        ByVal imgNumBytesK As Integer) As String
        Dim fieldCount As Integer = 15
        Dim bytesPerImgPage As Integer = 128
        Dim curStripOffset As Integer = 0
        Dim bIsBigEndian As Boolean = False
        Dim totalValueOffset As Integer = 9
        Dim allInts(0) As Integer
        Dim denoms(0) As Integer
        Dim nums(0) As Integer
        Dim allData As String = ""
        Dim totalStripData As String = ""


        denoms(0) = 1
        Dim bytesPerDirectory As Integer = 210

        Dim bytesPerImgLoc As Integer = bytesPerDirectory + bytesPerImgPage
        Dim valueOffset As Integer = bytesPerDirectory
        If valueOffset Mod 4 <> 0 Then valueOffset += 4 - valueOffset Mod 4
        Dim largeDataOffset As Integer = valueOffset
        Dim hdrStr As String = ""
        Dim hdrValueStr As String = ""

        TIF_BuildFileHeaderStr(allData, bIsBigEndian, 16 + CInt(totalStripData.Length))
        TIF_BuildBeginImageDirStr(allData, fieldCount, bIsBigEndian)
        allInts(0) = imgWidth
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageWidth, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageHeight, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 8
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_BitsPerSample, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = TIF_Compression_LZW
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_Compression, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 5
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 1
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_FillOrder, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' Each plane's offset is the start of image data plus the sizes of all earlier planes.
        ' With C=1000, M=1200 and Y=900 bytes this gives 338, 1338, 2538 and 3438; the K size is
        ' not needed for offsets.
        ReDim allInts(3)	  ' This sets the StripOffset for Different Layers of a Single Page
        allInts(0) = bytesPerImgLoc
        allInts(1) = bytesPerImgLoc + imgNumBytesC
        allInts(2) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM
        allInts(3) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' it will take each image one by one
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripOffsets, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrStr)
        ' Four offsets do not fit inside a 12-byte entry, so they are pointed at valueOffset (212)
        ' and carried in hdrStr. Moving on by 32 places the byte-count table at 244, matching
        ' largeDataOffset + 32 used when the tables are written.
        valueOffset += 32
        curStripOffset += 1

        ' ReDim is not used here, so only element 0 changes. Only one value is passed, so the
        ' leftover offsets in elements 1 to 3 are not written.
        allInts(0) = 4			 ' total layers used. only for cmyk
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' here also we need to put different size of each of the layers of a single page
        ReDim allInts(3)	  ' Sets the ByteLength of a different layers of a Single Page
        ' The counts must be listed in the same plane order as the offsets above, or readers would
        ' pair a plane's offset with another plane's length.
        allInts(0) = imgNumBytesC
        allInts(1) = imgNumBytesM
        allInts(2) = imgNumBytesY
        allInts(3) = imgNumBytesK

        ' This table is given offset 244 and carried in hdrValueStr, which is written at
        ' largeDataOffset + 32.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripByteCounts, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrValueStr)
        valueOffset += 32
        curStripOffset += 1

        nums(0) = imgDPIx
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_XResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset, 1, bIsBigEndian)
        curStripOffset += 1

        nums(0) = imgDPIy
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_YResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset + 8, 1, bIsBigEndian)
        curStripOffset += 1

        allInts(0) = 2
        ' PlanarConfiguration 2 means planar order: each colour component is kept in its own
        ' strip, matching the four offsets and counts.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PlanarConfig, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 2
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ReDim allInts(1)
        allInts(0) = 0
        allInts(1) = 1            ' make sure the page number is set
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PageNumber, TIF_DataType_Short, allInts, 0, 2, bIsBigEndian, "")
        curStripOffset += 1

        TIF_BuildEndImageDirStr(allData, 0, bIsBigEndian)

        If fieldCount <> curStripOffset Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, FieldCount does not match.")
        End If

        allData += New String(ChrW(0), bytesPerImgPage)
        ' Both tables go into the reserved padding, at 212 and 244. Each table is given 32 bytes,
        ' and both end well before the image data at 338.
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrStr, largeDataOffset)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrValueStr, largeDataOffset + 32)

        Dim totalSize As Integer = Len(allData)
        If totalSize <> 210 + bytesPerImgPage Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, Length/StripOffset does not match.")
        End If

        Return allData
    End Function

    ''' <summary>
    ''' Same four-plane LZW layout with a sixteenth field, Predictor. Set dataIsPredicted when the
    ''' planes were differenced before compression, so readers undo it after decompression.
    ''' </summary>
    Function TIF_BuildFileHeaderStr_LZW_CMYK_4Layer2(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                                    ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                                    ByVal imgBitDepth As Integer, _
                                    ByVal imgNumBytesC As Integer, ByVal imgNumBytesM As Integer, _
                                    ByVal imgNumBytesY As Integer, ByVal imgNumBytesK As Integer, _
                                    Optional ByVal dataIsPredicted As Boolean = False) As String
        ' Sixteen fields instead of fifteen; the count is written into the directory up front, so
        ' it must match the Predictor field added at the end.
        Dim fieldCount As Integer = 16
        Dim bytesPerImgPage As Integer = 128
        Dim curStripOffset As Integer = 0
        Dim bIsBigEndian As Boolean = False
        Dim totalValueOffset As Integer = 9
        Dim allInts(0) As Integer
        Dim denoms(0) As Integer
        Dim nums(0) As Integer
        Dim allData As String = ""
        Dim totalStripData As String = ""


        denoms(0) = 1
        Dim bytesPerDirectory As Integer = 210
        ' The extra directory entry takes 12 more bytes, giving 222. valueOffset then rounds to
        ' 224 and image data starts at 222 + 128 = 350, so every offset below moves with it.
        bytesPerDirectory += 12

        Dim bytesPerImgLoc As Integer = bytesPerDirectory + bytesPerImgPage
        Dim valueOffset As Integer = bytesPerDirectory
        If valueOffset Mod 4 <> 0 Then valueOffset += 4 - valueOffset Mod 4
        Dim largeDataOffset As Integer = valueOffset
        Dim hdrStr As String = ""
        Dim hdrValueStr As String = ""

        TIF_BuildFileHeaderStr(allData, bIsBigEndian, 16 + CInt(totalStripData.Length))
        TIF_BuildBeginImageDirStr(allData, fieldCount, bIsBigEndian)
        allInts(0) = imgWidth
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageWidth, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageHeight, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 8
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_BitsPerSample, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = TIF_Compression_LZW
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_Compression, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 5
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 1
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_FillOrder, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ReDim allInts(3)	  ' This sets the StripOffset for Different Layers of a Single Page
        allInts(0) = bytesPerImgLoc
        allInts(1) = bytesPerImgLoc + imgNumBytesC
        allInts(2) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM
        ' With the larger directory, the plane offsets start at 350. With C=1000, M=1200 and Y=900
        ' they become 350, 1350, 2550 and 3450.
        allInts(3) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' it will take each image one by one
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripOffsets, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrStr)
        ' The offset table sits at 224 and the byte-count table at 256, still inside the padding
        ' that runs from 222 to 350.
        valueOffset += 32
        curStripOffset += 1

        allInts(0) = 4			 ' total layers used. only for cmyk
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' here also we need to put different size of each of the layers of a single page
        ReDim allInts(3)	  ' Sets the ByteLength of a different layers of a Single Page
        allInts(0) = imgNumBytesC
        allInts(1) = imgNumBytesM
        allInts(2) = imgNumBytesY
        allInts(3) = imgNumBytesK

        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripByteCounts, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrValueStr)
        valueOffset += 32
        curStripOffset += 1

        nums(0) = imgDPIx
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_XResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset, 1, bIsBigEndian)
        curStripOffset += 1

        nums(0) = imgDPIy
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_YResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset + 8, 1, bIsBigEndian)
        curStripOffset += 1

        allInts(0) = 2
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PlanarConfig, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 2
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ReDim allInts(1)
        allInts(0) = 0
        allInts(1) = 1            ' make sure the page number is set
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PageNumber, TIF_DataType_Short, allInts, 0, 2, bIsBigEndian, "")
        curStripOffset += 1
        ' Predictor 2 is TIFF horizontal differencing and 1 means none. The field is written in
        ' both cases, so the count of 16 holds either way.
        If dataIsPredicted Then
            allInts(0) = 2
        Else
            allInts(0) = 1
        End If
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_Predictor, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        TIF_BuildEndImageDirStr(allData, 0, bIsBigEndian)

        If fieldCount <> curStripOffset Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, FieldCount does not match.")
        End If

        allData += New String(ChrW(0), bytesPerImgPage)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrStr, largeDataOffset)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrValueStr, largeDataOffset + 32)

        Dim totalSize As Integer = Len(allData)
        ' The check uses bytesPerDirectory rather than the literal 210, so the expected length
        ' here is 350.
        If totalSize <> bytesPerDirectory + bytesPerImgPage Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWcmyk4, Length/StripOffset does not match.")
        End If

        Return allData
    End Function


    ''' <summary>
    ''' Builds the header for four separate uncompressed CMYK planes. The layout matches the
    ''' four-plane LZW header, with image data expected at offset 338.
    ''' </summary>
    Function TIF_BuildFileHeaderStr_BMP_CMYK_4Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
                                        ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                                        ByVal imgBitDepth As Integer, ByVal imgNumBytesC As Integer, _
                                        ByVal imgNumBytesM As Integer, ByVal imgNumBytesY As Integer, _
                                        ByVal imgNumBytesK As Integer) As String
        Dim fieldCount As Integer = 15
        Dim bytesPerImgPage As Integer = 128
        Dim curStripOffset As Integer = 0
        Dim bIsBigEndian As Boolean = False
        Dim totalValueOffset As Integer = 9
        Dim allInts(0) As Integer
        Dim denoms(0) As Integer
        Dim nums(0) As Integer
        Dim allData As String = ""
        Dim totalStripData As String = ""


        denoms(0) = 1
        Dim bytesPerDirectory As Integer = 210

        Dim bytesPerImgLoc As Integer = bytesPerDirectory + bytesPerImgPage
        Dim valueOffset As Integer = bytesPerDirectory
        If valueOffset Mod 4 <> 0 Then valueOffset += 4 - valueOffset Mod 4
        Dim largeDataOffset As Integer = valueOffset
        Dim hdrStr As String = ""
        Dim hdrValueStr As String = ""

        TIF_BuildFileHeaderStr(allData, bIsBigEndian, 16 + CInt(totalStripData.Length))
        TIF_BuildBeginImageDirStr(allData, fieldCount, bIsBigEndian)
        allInts(0) = imgWidth
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageWidth, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ImageHeight, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 8
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_BitsPerSample, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' With no compression, each plane's byte count should equal its raw size. At 8 bits per
        ' sample that is width × height, e.g. 100 × 50 gives 5000 bytes per plane.
        allInts(0) = TIF_Compression_None
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_Compression, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 5
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 1
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_FillOrder, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ReDim allInts(3)	  ' This sets the StripOffset for Different Layers of a Single Page
        allInts(0) = bytesPerImgLoc
        allInts(1) = bytesPerImgLoc + imgNumBytesC
        allInts(2) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM
        ' The offsets are the start of image data plus the sizes of the earlier planes, so the
        ' planes must be written contiguously in C, M, Y, K order.
        allInts(3) = bytesPerImgLoc + imgNumBytesC + imgNumBytesM + imgNumBytesY
        ' it will take each image one by one
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripOffsets, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrStr)
        ' The offset table goes to 212 via hdrStr; moving on by 32 puts the byte-count table at
        ' 244.
        valueOffset += 32
        curStripOffset += 1

        allInts(0) = 4			 ' total layers used. only for cmyk
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = imgHeight
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ' here also we need to put different size of each of the layers of a single page
        ReDim allInts(3)	  ' Sets the ByteLength of a different layers of a Single Page
        allInts(0) = imgNumBytesC
        allInts(1) = imgNumBytesM
        allInts(2) = imgNumBytesY
        allInts(3) = imgNumBytesK

        ' The byte-count table goes into hdrValueStr and is written at largeDataOffset + 32, the
        ' same 244 reached by valueOffset.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_StripByteCounts, TIF_DataType_Long, allInts, valueOffset, 4, bIsBigEndian, hdrValueStr)
        valueOffset += 32
        curStripOffset += 1

        nums(0) = imgDPIx
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_XResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset, 1, bIsBigEndian)
        curStripOffset += 1

        nums(0) = imgDPIy
        TIF_BuildRationalFieldStr(allData, TIF_FieldType_YResolution, TIF_DataType_Rational, nums, denoms, totalValueOffset + 8, 1, bIsBigEndian)
        curStripOffset += 1

        allInts(0) = 2
        ' PlanarConfiguration 2 keeps each component in its own uncompressed strip.
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PlanarConfig, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        allInts(0) = 2
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, allInts, 0, 1, bIsBigEndian, "")
        curStripOffset += 1

        ReDim allInts(1)
        allInts(0) = 0
        allInts(1) = 1            ' make sure the page number is set
        TIF_BuildIntegerFieldStr(allData, TIF_FieldType_PageNumber, TIF_DataType_Short, allInts, 0, 2, bIsBigEndian, "")
        curStripOffset += 1

        TIF_BuildEndImageDirStr(allData, 0, bIsBigEndian)

        ' A mismatch between the declared and appended field counts would leave readers parsing
        ' past or short of the directory.
        If fieldCount <> curStripOffset Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWbmp4, FieldCount does not match.")
        End If

        ' The padding must exist before the two tables are written into it at 212 and 244.
        allData += New String(ChrW(0), bytesPerImgPage)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrStr, largeDataOffset)
        TIF_BuildFileHeaderStr_WriteLargeData(allData, hdrValueStr, largeDataOffset + 32)

        Dim totalSize As Integer = Len(allData)
        ' The total must equal 338 so the first plane offset lines up with the first byte the
        ' caller appends after this header.
        If totalSize <> 210 + bytesPerImgPage Then
            MsgBox("Fix your programming in TIF_BuildHeader_LZWbmp4, Length/StripOffset does not match.")
        End If

        Return allData
    End Function

End Module
