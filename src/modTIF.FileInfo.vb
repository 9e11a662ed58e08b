Partial Module modTIF
    ''' <summary>
    ''' Tag numbers passed to the value lookups below. The ImageWidth constant's value, 256, is also
    ''' used as the byte multiplier in TIF_2BytesToINT and TIFfile_IsTIF, so changing it would break
    ''' those conversions.
    ''' </summary>
    Private Const TIF_FieldType_ImageWidth As Integer = 256
    Private Const TIF_FieldType_Compression As Integer = 259
    Private Const TIF_FieldType_StripOffsets As Integer = 273
    Private Const TIF_FieldType_RowsPerStrip As Integer = 278
    Private Const TIF_FieldType_StripByteCounts As Integer = 279
    Private Const TIF_FieldType_T4Options As Integer = 292
    Private Const TIF_FieldType_T6Options As Integer = 293

    ''' <summary>
    ''' Maps a TIFF tag number to a display name. Numbers not listed fall through to "Unknown (n)",
    ''' so 999 gives "Unknown (999)". The name is for display only and is never parsed back into a
    ''' number.
    ''' </summary>
    Public Function TIF_GetValueTypeString(ByVal tifDataTypeCode As Integer) As String
        Select Case tifDataTypeCode
            Case 254
                TIF_GetValueTypeString = "NewSubFileType"
            Case 255
                TIF_GetValueTypeString = "SubFileType"
            Case 256
                TIF_GetValueTypeString = "ImageWidth"
            Case 257
                TIF_GetValueTypeString = "ImageHeight"
            Case 258
                TIF_GetValueTypeString = "BitsPerSample"
            Case 259
                TIF_GetValueTypeString = "CompressionCode"
            Case 262
                TIF_GetValueTypeString = "Photometric Interpretation"
            Case 263
                TIF_GetValueTypeString = "Threshholding"
            Case 264
                TIF_GetValueTypeString = "CellWidth"
            Case 265
                TIF_GetValueTypeString = "CellHeight"
            Case 266
                TIF_GetValueTypeString = "FillOrder"
            Case 269
                TIF_GetValueTypeString = "Document Name"
            Case 270
                TIF_GetValueTypeString = "Image Description"
            Case 271
                TIF_GetValueTypeString = "Make"
            Case 272
                TIF_GetValueTypeString = "Model"
            Case 273
                TIF_GetValueTypeString = "StripOffsets"
            Case 274
                TIF_GetValueTypeString = "Orientation"
            Case 277
                TIF_GetValueTypeString = "SamplesPerPixel"
            Case 278
                TIF_GetValueTypeString = "RowsPerStrip"
            Case 279
                TIF_GetValueTypeString = "StripByteCounts"
            Case 280
                TIF_GetValueTypeString = "MinSampleValue"
            Case 281
                TIF_GetValueTypeString = "MaxSampleValue"
            Case 282
                TIF_GetValueTypeString = "XResolution"
            Case 283
                TIF_GetValueTypeString = "YResolution"
            Case 284
                TIF_GetValueTypeString = "PlanarConfiguration"
            Case 285
                TIF_GetValueTypeString = "PageName"
            Case 286
                TIF_GetValueTypeString = "XPosition"
            Case 287
                TIF_GetValueTypeString = "YPosition"
            Case 288
                TIF_GetValueTypeString = "FreeOffsets"
            Case 289
                TIF_GetValueTypeString = "FreeByteCounts"
            Case 290
                TIF_GetValueTypeString = "GrayResponseUnit"
            Case 291
                TIF_GetValueTypeString = "GrayResponseCurve"
            Case 292
                TIF_GetValueTypeString = "T4Options"
            Case 293
                TIF_GetValueTypeString = "T6Options"
            Case 296
                TIF_GetValueTypeString = "ResolutionUnit"
            Case 297
                TIF_GetValueTypeString = "PageNumber"
            Case 301
                TIF_GetValueTypeString = "TransferFunction"
            Case 305
                TIF_GetValueTypeString = "Software"
            Case 306
                TIF_GetValueTypeString = "DateTime"
            Case 315
                TIF_GetValueTypeString = "Artist"
            Case 316
                TIF_GetValueTypeString = "HostComputer"
            Case 317
                TIF_GetValueTypeString = "Predictor"
            Case 318
                TIF_GetValueTypeString = "WhitePoint"
            Case 319
                TIF_GetValueTypeString = "PrimaryChromaticities"
            Case 320
                TIF_GetValueTypeString = "ColorMap"
            Case 321
                TIF_GetValueTypeString = "HalfToneHints"
            Case 322
                TIF_GetValueTypeString = "TileWidth"
            Case 323
                TIF_GetValueTypeString = "TileHeight"
            Case 324
                TIF_GetValueTypeString = "TileOffsets"
            Case 325
                TIF_GetValueTypeString = "TileByteCounts"
            Case 332
                TIF_GetValueTypeString = "InkSet"
            Case 333
                TIF_GetValueTypeString = "InkNames"
            Case 334
                TIF_GetValueTypeString = "NumberOfInks"
            Case 336
                TIF_GetValueTypeString = "DotRange"
            Case 337
                TIF_GetValueTypeString = "TargetPrinter"
            Case 338
                TIF_GetValueTypeString = "ExtraSamples"
            Case 339
                TIF_GetValueTypeString = "SampleFormat"
            Case 340
                TIF_GetValueTypeString = "SMinSampleValue"
            Case 341
                TIF_GetValueTypeString = "SMaxSampleValue"
            Case 342
                TIF_GetValueTypeString = "TransferRange"
            Case 512
                TIF_GetValueTypeString = "JPEGProc"
            Case 513
                TIF_GetValueTypeString = "JPEGInterchangeFormat"
            Case 514
                TIF_GetValueTypeString = "JPEGInterchangeFormatLength"
            Case 515
                TIF_GetValueTypeString = "JPEGRestartInterval"
            Case 517
                TIF_GetValueTypeString = "JPEGLosslessPredictors"
            Case 518
                TIF_GetValueTypeString = "JPEGPointTransforms"
            Case 519
                TIF_GetValueTypeString = "JPEGQTables"
            Case 520
                TIF_GetValueTypeString = "JPEGDCTables"
            Case 521
                TIF_GetValueTypeString = "JPEGACTables"
            Case 529
                TIF_GetValueTypeString = "YCbCrCoefficients"
            Case 530
                TIF_GetValueTypeString = "YCbCrSubSampling"
            Case 531
                TIF_GetValueTypeString = "YCbCrPositioning"
            Case 532
                TIF_GetValueTypeString = "ReferenceBlackWhite"
            Case 33432
                TIF_GetValueTypeString = "Copyright"

            Case Else
                TIF_GetValueTypeString = "Unknown (" & CStr(tifDataTypeCode) & ")"
        End Select
    End Function


    ''' <summary>
    ''' Maps a Compression tag value to a label. Unlisted codes give plain "Unknown", without the
    ''' number. The "Group4" substring checks in the single-strip G4 functions can only match
    ''' "Group4 Fax" (code 4) among these labels.
    ''' </summary>
    Public Function TIF_GetCompressionString(ByVal tifCompressionCode As Integer) As String
        Select Case tifCompressionCode
            Case 32946
                TIF_GetCompressionString = "ZIP"
            Case 5
                TIF_GetCompressionString = "LZW"
            Case 34677
                TIF_GetCompressionString = "SGILog24"
            Case 34676
                TIF_GetCompressionString = "SGILog32"
            Case 2
                TIF_GetCompressionString = "Huffman RLE"
            Case 3
                TIF_GetCompressionString = "Group3 Fax"
            Case 4
                TIF_GetCompressionString = "Group4 Fax"
            Case 32773
                TIF_GetCompressionString = "PackBits"
            Case 6
                TIF_GetCompressionString = "JPEG (old format)"
            Case 7
                TIF_GetCompressionString = "JPEG"
            Case 32766
                TIF_GetCompressionString = "NeXT"
            Case 32809
                TIF_GetCompressionString = "ThunderScan"
            Case 1
                TIF_GetCompressionString = "None"
            Case Else
                TIF_GetCompressionString = "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Returns the byte size of one value of a TIFF field data type. Types 5 and 10 are rationals,
    ''' two 4-byte integers, hence 8. Unrecognised type codes return 0, which callers can use to
    ''' detect an unsupported type.
    ''' </summary>
    Private Function TIF_GetDataTypeSize(ByVal tifDataType As Integer) As Integer
        Select Case tifDataType
            Case 1
                TIF_GetDataTypeSize = 1
            Case 2
                TIF_GetDataTypeSize = 1
            Case 3
                TIF_GetDataTypeSize = 2
            Case 4
                TIF_GetDataTypeSize = 4
            Case 5
                TIF_GetDataTypeSize = 8
            Case 6
                TIF_GetDataTypeSize = 1
            Case 7
                TIF_GetDataTypeSize = 1
            Case 8
                TIF_GetDataTypeSize = 2
            Case 9
                TIF_GetDataTypeSize = 4
            Case 10
                TIF_GetDataTypeSize = 8
            Case 11
                TIF_GetDataTypeSize = 4
            Case 12
                TIF_GetDataTypeSize = 8
            Case Else
                TIF_GetDataTypeSize = 0
        End Select
    End Function

    ''' <summary>
    ''' Reads and checks the 12-byte header and reports its byte order, the first directory position
    ''' and the file length. The file is opened and closed here only when no open file number is
    ''' passed. A caller's handle stays open and is only read from. On any failure the outputs
    ''' become False, -1 and -1.
    ''' </summary>
    Public Function TIFfile_GetFileInfo(ByVal tifFileName As String, ByRef tifReverseBytes As Boolean, ByRef tifFirstImageDirOffset As Long, ByRef tifFileLength As Long, Optional ByVal openFileNumber As Long = 0) As Boolean
        Dim fNum As Long
        Dim fileHeaderBytes(11) As Byte
        If openFileNumber < 1 Then
            On Error GoTo ErrExit
            FileNum_OpenBINARY_ReadOnly(tifFileName, fNum)
            On Error GoTo 0
        Else
            fNum = openFileNumber
        End If
        ' Reads the header starting at file position 1. Positions used with the FileNum helpers in
        ' this module are 1-based.
        FileNum_Binary_GetBytes(fNum, 1, -1, fileHeaderBytes)
        ' Both byte-order bytes must be the same character ("II" or "MM"). Any other pair is
        ' rejected before the character itself is checked.
        If fileHeaderBytes(0) <> fileHeaderBytes(1) Then
            GoTo ErrExit
        End If
        tifFileLength = FileNum_GetFileSize(fNum)
        If openFileNumber < 1 Then
            FileNum_Close(fNum)
        End If

        Dim tReverse As Boolean
        ' "I" means the file is little-endian. Reverse is set so that TIF_2BytesToINT and
        ' TIF_4BytesToINT treat the first byte as the low byte.
        If Chr(fileHeaderBytes(0)) = "I" Then
            tReverse = True
        Else
            If Chr(fileHeaderBytes(0)) = "M" Then
                tReverse = False
            Else
                GoTo ErrExit
            End If
        End If

        ' The 16-bit value after the byte-order mark must be 42 in the file's own byte order. For
        ' example, "II" followed by bytes 42,0 gives 0*256+42 = 42.
        If TIF_2BytesToINT(fileHeaderBytes(2), fileHeaderBytes(3), 0, tReverse) <> 42 Then
            GoTo ErrExit
        End If

        ' The header stores a 0-based offset, and 1 is added to turn it into a 1-based file
        ' position. A header value of 8 becomes position 9. The stream variant returns the value
        ' without this adjustment.
        tifFirstImageDirOffset = TIF_4BytesToINT(fileHeaderBytes(4), fileHeaderBytes(5), fileHeaderBytes(6), fileHeaderBytes(7), 0, tReverse) + 1
        tifReverseBytes = tReverse
        Return True

ErrExit:
        If openFileNumber < 1 Then
            FileNum_Close(fNum)
        End If
        TIFfile_GetFileInfo = False
        tifReverseBytes = False
        tifFirstImageDirOffset = -1
        tifFileLength = -1
    End Function

    ''' <summary>
    ''' Stream counterpart of TIFfile_GetFileInfo, reading the header at tifOffset. It returns the
    ''' first directory offset exactly as stored, which is 0-based and not adjusted by tifOffset. It
    ''' does not report a length and sets no outputs on failure.
    ''' </summary>
    Public Function TIFstream_GetFileInfo(ByVal tifStream As System.IO.Stream, ByVal tifOffset As Long, ByRef tifReverseBytes As Boolean, ByRef tifFirstImageDirOffset As Long) As Boolean
        Dim fileHeaderBytes(11) As Byte
        tifStream.Position = tifOffset
        ' The count returned by Read is not checked. A short read leaves zero bytes in the buffer,
        ' and the "I"/"M" test then rejects the header.
        Call tifStream.Read(fileHeaderBytes, 0, fileHeaderBytes.Length)
        If fileHeaderBytes(0) <> fileHeaderBytes(1) Then
            Return False
        End If

        Dim tReverse As Boolean
        If Chr(fileHeaderBytes(0)) = "I" Then
            tReverse = True
        Else
            If Chr(fileHeaderBytes(0)) = "M" Then
                tReverse = False
            Else
                Return False
            End If
        End If

        If TIF_2BytesToINT(fileHeaderBytes(2), fileHeaderBytes(3), 0, tReverse) <> 42 Then
            Return False
        End If

        tifFirstImageDirOffset = TIF_4BytesToINT(fileHeaderBytes(4), fileHeaderBytes(5), fileHeaderBytes(6), fileHeaderBytes(7), 0, tReverse)
        tifReverseBytes = tReverse
        Return True

    End Function

    ''' <summary>
    ''' Combines two bytes into a 16-bit value. Without reverse, the first byte is the high byte
    ''' (big-endian); with reverse, the second byte is the high byte.
    ''' </summary>
    Private Function TIF_2BytesToINT(ByRef ByteHigh As Byte, ByRef ByteLow As Byte, ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        Dim Result As Integer

        If Not reverseBytes Then
            Result = ByteHigh * TIF_FieldType_ImageWidth + ByteLow
        Else
            Result = ByteLow * TIF_FieldType_ImageWidth + ByteHigh
        End If

        ' NumBitsForSIGN above 0 gives a two's-complement reading of that width. With 16 bits,
        ' 65535 exceeds 32767, so 65536 is subtracted and the result is -1. Zero leaves the value
        ' unsigned.
        If NumBitsForSIGN > 0 Then
            If Result > Math.Pow(2, NumBitsForSIGN - 1) - 1 Then
                Result = CInt(Result - Math.Pow(2, NumBitsForSIGN))
            End If
        End If
        TIF_2BytesToINT = Result

    End Function

    ''' <summary>
    ''' Reports whether the first image holds exactly one strip of Group 4 fax data and, if so,
    ''' returns that strip's 1-based file position and byte size. The outputs are zeroed first, so
    ''' they stay 0 when the answer is False.
    ''' </summary>
    Public Function TIFfile_IsSingleStripG4(ByVal tifFileName As String, ByRef yesOffset As Long, ByRef yesSize As Integer) As Boolean
        Dim tifImageOffsets(0) As Long
        Dim tifImageCount As Integer
        yesOffset = 0 : yesSize = 0
        ' Only the first entry of the offset array is used afterwards. Each helper here is given
        ' the file name rather than a file number, so the helpers open the file by name.
        TIFread_GetImageOffsetArray(tifFileName, tifImageOffsets, tifImageCount, 1, -1)

        Dim tifDataOffsets(0) As Long
        Dim tifDataSizes(0) As Integer
        Dim tifDataCount As Integer
        Dim tifRowsPerChunk As Integer
        TIFread_GetImageDataPositions(tifFileName, tifImageOffsets(0), tifDataOffsets, tifDataSizes, tifDataCount, tifRowsPerChunk)

        Dim tifImageWidth As Integer, tifImageHeight As Integer, tifBitsPerSample As Integer, tifSamplesPerPixel As Integer, tifCompressionCode As Integer, tifCompressionString As String = ""
        Call TIFread_GetImageInfo(tifFileName, tifImageOffsets(0), tifImageWidth, tifImageHeight, tifBitsPerSample, tifSamplesPerPixel, tifCompressionCode, tifCompressionString, -1)

        ' "And" does not short-circuit, but both sides are plain reads, so evaluating both has no
        ' side effect. The text comparison makes the "Group4" match case-insensitive.
        If tifDataCount = 1 And InStr(1, tifCompressionString, "Group4", vbTextCompare) <> 0 Then
            yesOffset = tifDataOffsets(0)
            yesSize = tifDataSizes(0)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same single-strip Group 4 test as TIFfile_IsSingleStripG4, but it also reads the strip bytes
    ''' into retImgBytes. It returns False without touching the outputs when the image does not
    ''' qualify or the strip lies outside the file.
    ''' </summary>
    Public Function TIFfile_SingleStripG4_GetImageData(ByVal tifFileName As String, ByRef retImgBytes() As Byte, ByRef retImgByteCount As Integer) As Boolean
        Dim tifImageOffsets(0) As Long
        Dim tifImageCount As Integer
        TIFread_GetImageOffsetArray(tifFileName, tifImageOffsets, tifImageCount, 1, -1)

        Dim tifDataOffsets(0) As Long
        Dim tifDataSizes(0) As Integer
        Dim tifDataCount As Integer
        Dim tifRowsPerChunk As Integer
        TIFread_GetImageDataPositions(tifFileName, tifImageOffsets(0), tifDataOffsets, tifDataSizes, tifDataCount, tifRowsPerChunk)

        Dim tifImageWidth As Integer, tifImageHeight As Integer, tifBitsPerSample As Integer, tifSamplesPerPixel As Integer, tifCompressionCode As Integer, tifCompressionString As String = ""
        Call TIFread_GetImageInfo(tifFileName, tifImageOffsets(0), tifImageWidth, tifImageHeight, tifBitsPerSample, tifSamplesPerPixel, tifCompressionCode, tifCompressionString, -1)

        If tifDataCount = 1 And InStr(1, tifCompressionString, "Group4", vbTextCompare) <> 0 Then
            Dim fNum As Long = 0
            Dim bRet As Boolean = FileNum_OpenBINARY_ReadOnly(tifFileName, fNum)
            Dim fileLength As Long = FileNum_GetFileSize(fNum)
            ' The strip offset is 1-based, so its last byte sits at offset-1+size. Example: offset
            ' 9, size 100 and length 108 give 8+100 = 108, which is accepted; length 107 is
            ' rejected. A negative size or an offset below 1 is also rejected.
            If tifDataSizes(0) < 0 OrElse tifDataOffsets(0) < 1 OrElse tifDataOffsets(0) - 1 + tifDataSizes(0) > fileLength Then
                Call FileNum_Close(fNum)
                Return False
            End If
            ' A size of 0 passes the bounds check and gives an empty array, so retImgByteCount
            ' becomes 0.
            ReDim retImgBytes(tifDataSizes(0) - 1)
            Call FileNum_Binary_GetBytes(fNum, tifDataOffsets(0), tifDataSizes(0), retImgBytes)
            retImgByteCount = retImgBytes.Length
            Call FileNum_Close(fNum)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Quick TIFF test that reads only the byte-order mark and the version field. It returns True
    ''' only for "II" or "MM" followed by 42 in the matching byte order. The CantOpen label is
    ''' reached only through the error handler.
    ''' </summary>
    Public Function TIFfile_IsTIF(ByVal tifFileName As String) As Boolean
        Dim fNum As Long
        Dim result As Boolean = False
        Dim tifByteOrder As String = New String(Chr(0), 2)
        Dim tifVersion_bytes(1) As Byte
        On Error GoTo CantOpen
        Call FileNum_OpenBINARY_ReadOnly(tifFileName, fNum)
        On Error GoTo 0
        Call FileNum_Binary_GetString(fNum, 1, -1, tifByteOrder)
        Call FileNum_Binary_GetBytes(fNum, 3, -1, tifVersion_bytes)
        Call FileNum_Close(fNum)
        Dim tifVersionLow As Integer = tifVersion_bytes(0)
        Dim tifVersionHigh As Integer = tifVersion_bytes(1)
        If tifByteOrder = "II" Then
            ' Little-endian: the second byte is high. Bytes 42,0 give 0*256+42 = 42.
            If ((tifVersionHigh * TIF_FieldType_ImageWidth) + tifVersionLow = 42) Then
                result = True
            End If
        Else
            If tifByteOrder = "MM" Then
                ' Big-endian: the first byte is high. Bytes 0,42 give 0*256+42 = 42. The same
                ' bytes read as "II" would give 10752.
                If ((tifVersionLow * TIF_FieldType_ImageWidth) + tifVersionHigh = 42) Then
                    result = True
                End If
            End If
        End If
        Return result
CantOpen:
        Call FileNum_Close(fNum)
        Return False
    End Function

    ''' <summary>
    ''' Reads the CCITT group and option flags of one image. Compression "3" reads T4Options and "4"
    ''' reads T6Options. Any other value zeroes both outputs.
    ''' </summary>
    Public Function TIFread_GetImageCCITTflags(ByVal tifFileName As String, ByVal tifImageOffset As Long, ByRef tifCCITTgroupNumber As Integer, ByRef tifCCITTflags As Integer, Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim tifCompressionCode As String
        tifCompressionCode = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_Compression, tifOpenFileNumber)
        Select Case tifCompressionCode
            Case "3"
                Dim optionsStr As String = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_T4Options, tifOpenFileNumber)
                ' Val of an empty or non-numeric string is 0, so a missing options field yields
                ' flags 0 instead of an error.
                tifCCITTflags = CInt(Val(optionsStr))
                tifCCITTgroupNumber = 3
            Case "4"
                Dim optionsStr As String = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_T6Options, tifOpenFileNumber)
                tifCCITTflags = CInt(Val(optionsStr))
                tifCCITTgroupNumber = 4
            Case Else
                tifCCITTflags = 0
                tifCCITTgroupNumber = 0
        End Select
        ' "-1" is the only compression result treated as a failed read. It has already fallen into
        ' Case Else, so both outputs are 0 when False is returned.
        If tifCompressionCode = "-1" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Gathers the strip positions and sizes of one image from the comma-separated StripOffsets and
    ''' StripByteCounts values, plus RowsPerStrip. The returned offsets are 1-based file positions,
    ''' ready for FileNum_Binary_GetBytes. It returns False if either list is empty.
    ''' </summary>
    Public Function TIFread_GetImageDataPositions(ByVal tifFileName As String, ByVal tifImageOffset As Long, ByRef tifChunkOffsetArray() As Long, ByRef tifChunkSizeArray() As Integer, ByRef tifChunkCount As Integer, ByRef tifRowsPerChunk As Integer, Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim numStr As String
        numStr = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_RowsPerStrip, tifOpenFileNumber)
        ' A missing RowsPerStrip field gives Val("") = 0, so the caller sees 0 rows per chunk.
        tifRowsPerChunk = CInt(Val(numStr))
        Dim offsetsStr As String = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_StripOffsets, tifOpenFileNumber)
        Dim sizesStr As String = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_StripByteCounts, tifOpenFileNumber)
        If offsetsStr = "" Or sizesStr = "" Then Return False
        Dim offsetsArray() As String = Split(offsetsStr, ",")
        Dim sizesArray() As String = Split(sizesStr, ",")
        Dim indx As Integer
        Dim maxIndx As Integer = ArrayS_GetUBound(offsetsArray)
        ' The arrays are sized to the number of offset entries. tifChunkCount can end up smaller
        ' because empty entries are skipped, so callers must use tifChunkCount rather than the
        ' array length.
        ReDim tifChunkOffsetArray(maxIndx)
        ReDim tifChunkSizeArray(maxIndx) : tifChunkCount = 0
        For indx = 0 To maxIndx
            If offsetsArray(indx) <> "" Then
                ' The stored 0-based offset gets 1 added. Example: offsets "8,1032" with sizes
                ' "1024,512" give positions 9 and 1033, sizes 1024 and 512, and count 2. The size
                ' list is indexed by the same position, so it needs at least as many entries as
                ' the offset list.
                tifChunkOffsetArray(tifChunkCount) = CInt(Val(offsetsArray(indx))) + 1
                tifChunkSizeArray(tifChunkCount) = CInt(Val(sizesArray(indx)))
                tifChunkCount = tifChunkCount + 1
            End If
        Next indx
        Return True
    End Function

    ''' <summary>
    ''' Stream version of TIFread_GetImageDataPositions. The offsets are kept 0-based as stored,
    ''' which suits Stream.Position. Otherwise the parsing, skipping of empty entries and counting
    ''' are the same.
    ''' </summary>
    Public Function TIFstream_GetImageDataPositions(ByVal tifStream As System.IO.Stream, ByVal tifImageOffset As Long, ByRef tifChunkOffsetArray() As Long, ByRef tifChunkSizeArray() As Integer, ByRef tifChunkCount As Integer, ByRef tifRowsPerChunk As Integer) As Boolean
        Dim numStr As String
        numStr = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_RowsPerStrip)
        tifRowsPerChunk = CInt(Val(numStr))

        Dim offsetsStr As String = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_StripOffsets)
        Dim sizesStr As String = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_StripByteCounts)
        If offsetsStr = "" Or sizesStr = "" Then Return False
        Dim offsetsArray() As String = Split(offsetsStr, ",")
        Dim sizesArray() As String = Split(sizesStr, ",")

        Dim indx As Integer
        Dim maxIndx As Integer = ArrayS_GetUBound(offsetsArray)
        ReDim tifChunkOffsetArray(maxIndx)
        ReDim tifChunkSizeArray(maxIndx) : tifChunkCount = 0
        For indx = 0 To maxIndx
            If offsetsArray(indx) <> "" Then
                tifChunkOffsetArray(tifChunkCount) = CInt(Val(offsetsArray(indx)))
                tifChunkSizeArray(tifChunkCount) = CInt(Val(sizesArray(indx)))
                tifChunkCount = tifChunkCount + 1
            End If
        Next indx
        Return True
    End Function

    ''' <summary>
    ''' Returns the upper bound of a string array, or -1 if UBound raises an error, such as for an
    ''' array that was never allocated. That lets callers loop from 0 to the result and do nothing.
    ''' </summary>
    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Integer
        Dim endI As Integer = -1
        On Error Resume Next
        endI = UBound(stringArray)
        On Error GoTo 0
        Return endI
    End Function

    ''' <summary>
    ''' Integer-array form of ArrayS_GetUBound, with the same -1 result when UBound fails.
    ''' </summary>
    Private Function ArrayL_GetUBound(ByRef longArray() As Integer) As Integer
        Dim endI As Integer = -1
        On Error Resume Next
        endI = UBound(longArray)
        On Error GoTo 0
        Return endI
    End Function

    ''' <summary>
    ''' Concatenates every ASCII-typed field of one image directory, each followed by CRLF. It
    ''' returns "" when the directory position is 0 or past the end of the file, or when the
    ''' directory has no entries. The file is closed here only if it was opened here.
    ''' </summary>
    Public Function TIFread_GetImageComments(ByVal tifFileName As String, ByVal imgOffset As Long, Optional ByVal tifOpenFileNumber As Integer = -1) As String
        Dim fNum As Long, fileLength As Long
        Dim fReverse As Boolean

        If tifOpenFileNumber < 1 Then
            On Error GoTo CantOpen
            Call FileNum_OpenBINARY_ReadOnly(tifFileName, fNum)
            On Error GoTo 0
        Else
            fNum = tifOpenFileNumber
        End If

        ' Called only for the byte order and file length. The literal 0 passed for the ByRef
        ' directory offset receives a value that is discarded.
        Call TIFfile_GetFileInfo(tifFileName, fReverse, 0, fileLength, fNum)

        If imgOffset = 0 Or imgOffset > fileLength Then
            GoTo CantOpen
        End If

        Dim fdCount As Integer
        Call TIFfile_ReadImageDir(tifFileName, imgOffset, fdCount, 0, fReverse, fNum)
        If fdCount < 1 Then
            If tifOpenFileNumber < 1 Then Call FileNum_Close(fNum)
            Return ""
        End If

        Dim i As Integer
        Dim byPos As Long, idType As Integer, dFlag As Byte, dCount As Integer, dOffset As Long
        Dim dValue As String
        ' The first 12-byte entry starts just after the 2-byte entry count. A directory at
        ' position 9 has its entries at 11, 23, 35 and so on.
        byPos = imgOffset + 2
        dValue = ""
        For i = 0 To fdCount - 1
            Call TIFfile_ReadField(tifFileName, byPos, idType, dFlag, dCount, dOffset, fReverse, fNum)
            ' Type 2 is the TIFF ASCII type, so only text fields contribute to the result.
            If dFlag = 2 Then
                dValue = dValue & TIFfile_ReadValue(tifFileName, dOffset, dFlag, dCount, fReverse, fNum) & vbCrLf
            End If
            byPos = byPos + 12
        Next i

        If tifOpenFileNumber < 1 Then Call FileNum_Close(fNum)
        Return dValue

CantOpen:
        If tifOpenFileNumber < 1 Then Call FileNum_Close(fNum)
        Return ""
    End Function

    ''' <summary>
    ''' Returns the entry count stored in the first two bytes of the directory at tifImageOffset,
    ''' read in the file's byte order, or -1 if the file cannot be opened. The offset is a 1-based
    ''' position, as TIFfile_GetFileInfo produces.
    ''' </summary>
    Public Function TIFread_GetImageValueCount(ByVal tifFileName As String, ByVal tifImageOffset As Long, Optional ByVal tifOpenFileNumber As Integer = -1) As Integer
        Dim fNum As Long, reverseBytes As Boolean = False, fLen As Long
        If tifOpenFileNumber < 1 Then
            On Error GoTo CantOpen
            Call FileNum_OpenBINARY_ReadOnly(tifFileName, fNum)
            On Error GoTo 0
        Else
            fNum = tifOpenFileNumber
        End If

        ' Called only to learn the byte order of the open file. The length it returns is not used.
        Call TIFfile_GetFileInfo(tifFileName, reverseBytes, 0, fLen, fNum)
        Dim byPosArray(1) As Byte, byPos As Integer
        Call FileNum_Binary_GetBytes(fNum, tifImageOffset, -1, byPosArray)
        byPos = TIF_2BytesToINT(byPosArray(0), byPosArray(1), 0, reverseBytes)

        If tifOpenFileNumber < 1 Then Call FileNum_Close(fNum)
        Return byPos
CantOpen:
        If tifOpenFileNumber < 1 Then Call FileNum_Close(fNum)
        Return -1
    End Function

    ''' <summary>
    ''' Appends one 12-byte ASCII field entry (tag, type, count, value or pointer) at the end of the
    ''' file. The text gets a terminating zero and is padded to a multiple of 4 bytes.
    ''' </summary>
    Private Function TIFwrite_AddField_String(ByVal tifFileName As String, ByVal tifFieldType As Integer, ByRef tifFieldData As String, ByVal tifOffsetForLargeData As Integer, ByVal tifReverseBytes As Boolean, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        If openFileNumber < 1 Then
            On Error GoTo CantOpen
            Call FileNum_OpenBINARY(tifFileName, fNum)
            On Error GoTo 0
        Else
            fNum = openFileNumber
        End If
        Dim fSize As Long, fsizePlus1 As Long
        fSize = FileNum_GetFileSize(fNum)
        fsizePlus1 = fSize + 1

        Dim dataStr As String
        dataStr = tifFieldData & Chr(0)
        ' Example: "AB" plus the terminator is 3 bytes and is padded to 4. "Hello" plus the
        ' terminator is 6 bytes and is padded to 8.
        If Len(dataStr) Mod 4 <> 0 Then
            dataStr = dataStr & New String(Chr(0), 4 - Len(dataStr) Mod 4)
        End If

        Dim dataPtr As String
        ' Data of 4 bytes or less is placed directly in the entry's value field. Longer data is
        ' written at tifOffsetForLargeData, which is a 1-based position, and the entry points to
        ' it with the 0-based value tifOffsetForLargeData-1.
        If Len(dataStr) > 4 Then
            dataPtr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            dataPtr = dataStr
            dataStr = ""
        End If

        Dim headerStr As String
        headerStr = ""
        headerStr = headerStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        headerStr = headerStr & TIF_2CharsFromLONG(TIF_DataType_ASCII, tifReverseBytes)
        ' The count covers the text plus its terminator and excludes the padding. "Hello" is
        ' recorded with count 6 even though 8 bytes are written.
        headerStr = headerStr & TIF_4CharsFromLONG(Len(tifFieldData) + 1, tifReverseBytes)
        headerStr = headerStr & dataPtr

        ' The entry goes at file size + 1, the first byte past the current end in 1-based
        ' positions.
        Call FileNum_Binary_PutString(fNum, fsizePlus1, headerStr)
        If Len(dataStr) <> 0 Then
            Call FileNum_Binary_PutString(fNum, tifOffsetForLargeData, dataStr)
        End If

        If openFileNumber < 1 Then
            Call FileNum_Close(fNum)
        End If
        Return True
CantOpen:
        If openFileNumber < 1 Then
            Call FileNum_Close(fNum)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Splits the value into 8 little-endian bytes by repeated Mod 256 and integer division, then
    ''' emits the lowest two as characters. Reverse (little-endian, "II") puts the low byte first.
    ''' Example: 42 gives Chr(42)&amp;Chr(0) with reverse and Chr(0)&amp;Chr(42) without.
    ''' </summary>
    Private Function TIF_2CharsFromLONG(ByVal longVar As Long, ByVal reverseBytes As Boolean) As String
        Dim byte_array(7) As Byte
        Dim outStr As String = ""
        Dim tmpLng As Long = longVar, tmpByte As Integer
        ' A negative remainder cannot be stored in a Byte, so the value must be non-negative.
        tmpByte = tmpLng Mod 256 : byte_array(0) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(1) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(2) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(3) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(4) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(5) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(6) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(7) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        If reverseBytes Then
            outStr = Chr(byte_array(0)) & Chr(byte_array(1))
        Else
            outStr = Chr(byte_array(1)) & Chr(byte_array(0))
        End If
        TIF_2CharsFromLONG = outStr
    End Function

    ''' <summary>
    ''' Four-byte version of TIF_2CharsFromLONG. Example: 8 without reverse gives the characters
    ''' 0,0,0,8; with reverse it gives 8,0,0,0. Bytes above the fourth are computed but dropped.
    ''' </summary>
    Private Function TIF_4CharsFromLONG(ByVal longVar As Long, ByVal reverseBytes As Boolean) As String
        Dim byte_array(7) As Byte
        Dim outStr As String = ""
        Dim tmpLng As Long = longVar, tmpByte As Integer
        tmpByte = tmpLng Mod 256 : byte_array(0) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(1) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(2) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(3) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(4) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(5) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(6) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        tmpByte = tmpLng Mod 256 : byte_array(7) = tmpByte : tmpLng = tmpLng - tmpByte : tmpLng = tmpLng \ 256
        If reverseBytes Then
            outStr = Chr(byte_array(0)) & Chr(byte_array(1)) & Chr(byte_array(2)) & Chr(byte_array(3))
        Else
            outStr = Chr(byte_array(3)) & Chr(byte_array(2)) & Chr(byte_array(1)) & Chr(byte_array(0))
        End If
        TIF_4CharsFromLONG = outStr
    End Function

    ''' <summary>
    ''' Appends the 2-byte entry count that starts a directory at the current end of the file. The
    ''' entries and the closing pointer from TIFwrite_EndImageDir must be appended after it in that
    ''' order.
    ''' </summary>
    Private Function TIFwrite_BeginImageDir(ByVal tifFileName As String, ByVal tifImageDirFieldCount As Integer, ByVal tifReverseBytes As Boolean, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY(tifFileName, fNum)
        Else
            fNum = openFileNumber
        End If
        Dim fSize As Long
        fSize = FileNum_GetFileSize(fNum) + 1

        Dim newValue As String
        newValue = TIF_2CharsFromLONG(tifImageDirFieldCount, tifReverseBytes)
        Call FileNum_Binary_PutString(fNum, fSize, newValue)

        If openFileNumber < 1 Then
            Call FileNum_Close(fNum)
        End If
        Return True
    End Function

    ''' <summary>
    ''' In-memory version of TIFwrite_BeginImageDir. It appends the count to the ByRef outStr and
    ''' also returns the extended string.
    ''' </summary>
    Private Function TIF_BuildBeginImageDirStr(ByRef outStr As String, ByVal tifImageDirFieldCount As Integer, ByVal tifReverseBytes As Boolean) As String
        outStr = outStr & TIF_2CharsFromLONG(tifImageDirFieldCount, tifReverseBytes)
        Return outStr
    End Function

    ''' <summary>
    ''' Builds an output file by writing a big-endian header and then, for each image of each input
    ''' file in order, a directory built from that input directory's entry count. Each directory
    ''' ends with a pointer to the next one, and the last pointer is 0. Any open or read failure
    ''' jumps to L1, which closes both files and returns False.
    ''' </summary>
    Public Function TIFwrite_CombineTIFfiles(ByVal outTIFfileName As String, ByRef inpTIFfileNames() As String, ByVal inpTIFfileCount As Integer) As Boolean

        Dim inpTIFfileName As String
        Dim inpTIFfileNum As Long
        Dim inpTIFimageOffsetArray(0) As Long
        Dim inpTIFimageCount As Integer
        Dim inpCurrentOffset As Long
        Dim inpTIFreverseBytes As Boolean
        Dim inpTIFfileLength As Long
        Dim inpFieldCount As Integer
        Dim inpFieldIndx As Integer
        Dim inpFileIndx As Integer
        Dim inpImageIndx As Integer

        Dim outTIFfileNum As Long
        Dim outCurrBytePos As Long = 1

        Dim fieldIDType As Integer
        Dim fieldDataFlag As Byte
        Dim fieldDataCount As Integer
        Dim fieldDataOffset As Long

        On Error GoTo L1
        ' Opening for output and closing at once creates or empties the file, so the binary writes
        ' that follow start from zero length.
        Call FileNum_OpenOUTPUT(outTIFfileName, outTIFfileNum)
        Call FileNum_Close(outTIFfileNum)

        Call FileNum_OpenBINARY(outTIFfileName, outTIFfileNum)
        On Error GoTo 0

        Dim successFlag As Boolean
        ' The output is always big-endian (False), whatever the input byte order. Every value
        ' written later passes False for the same reason.
        successFlag = TIFwrite_AddFileHeader(outTIFfileName, False, 0, outTIFfileNum)

        For inpFileIndx = 0 To inpTIFfileCount - 1
            inpTIFfileName = inpTIFfileNames(inpFileIndx)
            successFlag = TIFread_GetImageOffsetArray(inpTIFfileName, inpTIFimageOffsetArray, inpTIFimageCount, 0, -1)
            If Not successFlag Then
                GoTo L1
            End If

            On Error GoTo L1
            Call FileNum_OpenBINARY(inpTIFfileName, inpTIFfileNum)
            inpTIFfileLength = FileNum_GetFileSize(inpTIFfileNum)
            On Error GoTo 0

            inpCurrentOffset = 1
            ' Only the input's byte order is needed here. The input stays open because its file
            ' number is passed in.
            successFlag = TIFfile_GetFileInfo(inpTIFfileName, inpTIFreverseBytes, 0, 0, inpTIFfileNum)
            If Not successFlag Then
                GoTo L1
            End If
            For inpImageIndx = 0 To inpTIFimageCount - 1

                inpCurrentOffset = inpTIFimageOffsetArray(inpImageIndx)

                successFlag = TIFfile_ReadImageDir(inpTIFfileName, inpCurrentOffset, inpFieldCount, 0, inpTIFreverseBytes, inpTIFfileNum)
                ' Skips the 2-byte count so the field loop starts at the first 12-byte entry.
                inpCurrentOffset = inpCurrentOffset + 2

                successFlag = TIFwrite_BeginImageDir(outTIFfileName, inpFieldCount, False, outTIFfileNum)
                ' Reads each input entry in the input file's own byte order, moving 12 bytes per
                ' entry.
                For inpFieldIndx = 0 To inpFieldCount - 1
                    successFlag = TIFfile_ReadField(inpTIFfileName, inpCurrentOffset, fieldIDType, fieldDataFlag, fieldDataCount, fieldDataOffset, inpTIFreverseBytes, inpTIFfileNum)
                    inpCurrentOffset = inpCurrentOffset + 12
                Next inpFieldIndx
                ' If another image or file follows, the pointer is the current size + 4: the
                ' 0-based position just past the 4-byte pointer being appended, where the next
                ' count will be written. With size 100 the pointer is 104. Otherwise 0 ends the
                ' directory chain.
                successFlag = TIFwrite_EndImageDir(outTIFfileName, If(inpImageIndx < inpTIFimageCount - 1 OrElse inpFileIndx < inpTIFfileCount - 1, FileNum_GetFileSize(outTIFfileNum) + 4, 0), False, outTIFfileNum)
            Next inpImageIndx

            Call FileNum_Close(inpTIFfileNum)

        Next inpFileIndx

        Call FileNum_Close(outTIFfileNum)
        Return True

L1:
        Call FileNum_Close(outTIFfileNum)
        Call FileNum_Close(inpTIFfileNum)
        Return False

    End Function

    ''' <summary>
    ''' Appends the 4-byte next-directory offset that closes a directory at the current end of the
    ''' file. The file is opened and closed here only when no file number is passed.
    ''' </summary>
    Private Function TIFwrite_EndImageDir(ByVal tifFileName As String, ByVal tifNextImageDirOffset As Long, ByVal tifReverseBytes As Boolean, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY(tifFileName, fNum)
        Else
            fNum = openFileNumber
        End If
        Dim fSize As Long
        fSize = FileNum_GetFileSize(fNum) + 1

        Dim newValue As String
        newValue = TIF_4CharsFromLONG(tifNextImageDirOffset, tifReverseBytes)
        Call FileNum_Binary_PutString(fNum, fSize, newValue)

        If openFileNumber < 1 Then
            Call FileNum_Close(fNum)
        End If

        Return True

    End Function

    ''' <summary>
    ''' In-memory version of TIFwrite_EndImageDir. It appends the 4-byte offset to outStr and
    ''' returns the result.
    ''' </summary>
    Private Function TIF_BuildEndImageDirStr(ByRef outStr As String, ByVal tifNextImageDirOffset As Long, ByVal tifReverseBytes As Boolean) As String
        outStr = outStr & TIF_4CharsFromLONG(tifNextImageDirOffset, tifReverseBytes)
        Return outStr
    End Function

End Module
