Partial Module modTIF

    ''' <summary>
    ''' Tag numbers from the TIFF standard. The readers match them against the 2-byte tag at the
    ''' start of each directory entry.
    ''' </summary>
    Private Const TIF_FieldType_Orientation As Integer = 274

    'We will support the most widely used image writer/compression combinations
    '   uncompressed (1 bit per pixel and color images)
    '   Group3 CCITT (1 bit per pixel)
    '   Group4 CCITT (1 bit per pixel)
    '   LZW (1 bit per pixel and color images)
    'For a discussion about the LZW patent issue, see:
    '   http://www.prepressure.com/library/compression_algorithms/lzw-unisys

    'We will support the following Tags/Fields: we mostly support the required tags for an image:
    '   ImageWidth, ImageHeight, BitsPerSample, Compression, PhotometricInterp, StripOffsets, SamplesPerPixel, RowsPerStrip, StripByteCounts
    '   Additional tags are FillOrder, ImageDescription, XResolution, YResolution and ResolutionUnit
    'The FillOrder tag defines the bit order: Value of 1 means higher-order bit on the left. TIFF reader must support both values.
    'The ImageDescription tag has unlimited character count and can contain human-readable info.

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFwrite_AddHeader_LZW_1Layer
    ' DateTime  : 2/17/2010
    ' Purpose   : This adds the image header for a 1-layer color LZW TIFF image.
    '             We can use this is we want to copy an existing LZW image into a new TIFF. It should also be used for any new TIFF files we create using LZW compression.
    '             The .tifImageNumBytes and .tifImageNumBytes are both assumed to equal zero for the calling function (the compressed size will not be known until we are done).
    '             After we are finished adding the image data, we should add the proper values for tifImageNumBytes using the TIFwrite_ModImageValue function.
    '---------------------------------------------------------------------------------------
    Public Function TIFwrite_AddHeader_LZW_1Layer(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
            ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer, _
            Optional ByVal imgCOMMENT As String = "") As Boolean
        Dim tif As Long
        Dim imgCOMMENTlen As Integer

        On Error GoTo ErrorHandler
        ' Fields are appended at the current end of the file, so this sequence relies on the file
        ' being empty after the open for output.
        FileNum_OpenOUTPUT(tifFileName, tif)
        FileNum_Close(tif)
        FileNum_OpenBINARY(tifFileName, tif)
        ' After the open, errors raised while writing the fields close the file and reach the
        ' caller as exceptions, not as a False result.
        On Error GoTo bailWrite_TIFwrite_AddHeader_LZW_1Layer

        Dim tifFieldCount As Integer
        ' A comment adds one ImageDescription entry to the directory count.
        If imgCOMMENT <> "" Then tifFieldCount = 14 Else tifFieldCount = 13
        Dim tifReverseBytes As Boolean = False

        ' 1-based position just after the 8-byte file header, where the reserved bytes begin.
        ' XResolution goes at 9, YResolution at 17 and the comment text at 25.
        Dim tifImageDirOffset As Integer = 9

        '8 bytes for this array. Actually the comment has an additional 8 bytes for the field,count,pointer values
        Dim tifValueArray(0) As Integer
        Dim tifValueNumeratorArray(0) As Integer
        Dim tifValueDenominatorArray(0) As Integer
        ' A denominator of 1 makes each resolution rational equal to the whole DPI value.
        tifValueDenominatorArray(0) = 1
        'This is a new file, so the data immediately follows the header
        Dim tifFirstImageOffset As Integer = 198
        If Len(imgCOMMENT) > 0 Then
            imgCOMMENTlen = Len(imgCOMMENT) + 1
            ' The comment takes one extra byte for its terminating null and is padded to a
            ' multiple of 4, the same way TIF_BuildStringFieldStr pads it. For example, "Scan" is
            ' 5 bytes with the null and pads to 8.
            If imgCOMMENTlen Mod 4 <> 0 Then imgCOMMENTlen = imgCOMMENTlen + (4 - imgCOMMENTlen Mod 4)
            ' Room for the extra 12-byte ImageDescription entry.
            tifFirstImageOffset = tifFirstImageOffset + 12
            ' A padded comment of 4 bytes or less is stored inside its entry and takes no extra
            ' room. For "Scan": 198 + 12 + 8 = 218, which is rounded up to 220 below.
            If imgCOMMENTlen > 4 Then tifFirstImageOffset = tifFirstImageOffset + imgCOMMENTlen Else imgCOMMENTlen = 0
            ' Keeps the image data on a 4-byte boundary.
            If tifFirstImageOffset Mod 4 <> 0 Then tifFirstImageOffset = tifFirstImageOffset + (4 - tifFirstImageOffset Mod 4)
        End If

        ' The reserve of 16 + imgCOMMENTlen bytes holds the two 8-byte rationals and the padded
        ' comment ahead of the directory.
        TIFwrite_AddFileHeader(tifFileName, tifReverseBytes, 16 + imgCOMMENTlen, tif)
        TIFwrite_BeginImageDir(tifFileName, tifFieldCount, tifReverseBytes, tif)

        ' Each field call appends its 12-byte entry at the end of the file, so these calls must
        ' stay in ascending tag order (256 up to 296), as TIFF requires of directory entries.
        tifValueArray(0) = imgWidth
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        tifValueArray(0) = imgHeight
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        tifValueArray(0) = imgBitDepth
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        ' Compression 5 is LZW in the TIFF standard. Data type 3 is SHORT and 4 is LONG.
        tifValueArray(0) = TIF_Compression_LZW
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        ' PhotometricInterpretation 0 is WhiteIsZero.
        tifValueArray(0) = 0
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        tifValueArray(0) = 1
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        If Len(imgCOMMENT) > 0 Then
            TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, tifImageDirOffset + 16, tifReverseBytes, tif)
        End If

        tifValueArray(0) = tifFirstImageOffset
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, TIF_DataType_Long, tifValueArray, 0, 1, tifReverseBytes, tif)
        tifValueArray(0) = 1
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        ' RowsPerStrip equal to the height puts the whole image in one strip, so StripOffsets and
        ' StripByteCounts each carry a single value.
        tifValueArray(0) = imgHeight
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)
        tifValueArray(0) = imgNumBytes
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, TIF_DataType_Long, tifValueArray, 0, 1, tifReverseBytes, tif)

        tifValueNumeratorArray(0) = imgDPIx
        ' Rationals are 8 bytes and never inline, so their values go into the reserved header
        ' bytes at 9 and 17.
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, TIF_DataType_Rational, tifValueNumeratorArray, tifValueDenominatorArray, tifImageDirOffset, 1, tifReverseBytes, tif)
        tifValueNumeratorArray(0) = imgDPIy
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, TIF_DataType_Rational, tifValueNumeratorArray, tifValueDenominatorArray, tifImageDirOffset + 8, 1, tifReverseBytes, tif)

        ' ResolutionUnit 2 means inches, which makes the rationals DPI.
        tifValueArray(0) = 2
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, tifValueArray, 0, 1, tifReverseBytes, tif)

        ' A next-directory offset of 0 ends the chain, so the new file has one page.
        TIFwrite_EndImageDir(tifFileName, 0, tifReverseBytes, tif)

        FileNum_Close(tif)
        Return True

bailWrite_TIFwrite_AddHeader_LZW_1Layer:
        Dim exWrite As Exception = Err.GetException()
        FileNum_Close(tif)
        Throw exWrite
ErrorHandler:
        FileNum_Close(tif)
        Return False
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFread_GetImageValueByType
    ' DateTime  : 2/17/2010
    ' Purpose   : This returns a string representation of a TAG value at the specified offset.
    '             The passed value is the TYPE of the field, which may be read using TIFread_GetFieldNumberingArray
    '             The returned value is made to exclude any type tags or other extra spaces.
    '             Returns "-1" in the event of an error
    '---------------------------------------------------------------------------------------
    Private Function TIFread_GetImageValueByType(ByVal tifFileName As String, ByVal imgOffset As Long, _
                                                 ByVal tifValueType As Integer, _
                                                 Optional ByVal tifOpenFileNumber As Long = -1) As String
        Dim tif As Long
        Dim tifReverseBytes As Boolean
        Dim tifFieldCount As Integer
        Dim tifFieldType As Integer
        Dim tifFieldDataType As Byte
        Dim tifFieldDataCount As Integer
        Dim tifFieldDataOffset As Long

        ' When no handle is passed, the function opens and closes its own. A handle supplied by
        ' the caller is never closed here.
        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, tif)
            On Error GoTo 0
        Else
            tif = tifOpenFileNumber
        End If

        Dim tifFileLen As Long
        TIFfile_GetFileInfo(tifFileName, tifReverseBytes, 0, tifFileLen, tif)
        ' Positions are 1-based, so an offset below 1 or past the end of the file is rejected with
        ' "-1".
        If imgOffset < 1 Or imgOffset > tifFileLen Then
            If tifOpenFileNumber < 1 Then FileNum_Close(tif)
            Return "-1"
        End If

        TIFfile_ReadImageDir(tifFileName, imgOffset, tifFieldCount, 0, tifReverseBytes, tif)
        ' An empty directory returns "" rather than "-1", and so does a tag that is not present.
        If tifFieldCount < 1 Then
            If tifOpenFileNumber < 1 Then FileNum_Close(tif)
            Return ""
        End If

        'To save time, we will only read the fields for the initial image (the underlying values also apply to subsequent images)
        Dim fieldCount As Long
        Dim x As Integer
        Dim imgFieldValue As String

        ' Entries begin after the 2-byte entry count and are 12 bytes each. The first entry with a
        ' matching tag wins.
        fieldCount = imgOffset + 2
        imgFieldValue = ""
        For x = 0 To tifFieldCount - 1
            Call TIFfile_ReadField(tifFileName, fieldCount, tifFieldType, tifFieldDataType, tifFieldDataCount, tifFieldDataOffset, tifReverseBytes, tif)
            If tifFieldType = tifValueType Then
                imgFieldValue = TIFfile_ReadValue(tifFileName, tifFieldDataOffset, tifFieldDataType, tifFieldDataCount, tifReverseBytes, tif)
                Exit For
            End If
            fieldCount = fieldCount + 12
        Next x

        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return imgFieldValue

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return "-1"
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFstream_GetImageValueByType
    ' DateTime  : 2/17/2010
    ' Purpose   : This returns a string representation of a TAG value at the specified offset.
    '             The passed value is the TYPE of the field, which may be read using TIFread_GetFieldNumberingArray
    '             The returned value is made to exclude any type tags or other extra spaces.
    '---------------------------------------------------------------------------------------
    Private Function TIFstream_GetImageValueByType(ByVal tifStream As IO.Stream, ByVal imgOffset As Long, _
                                                   ByVal tifValueType As Integer) As String
        Dim tifReverseBytes As Boolean
        Dim tifFieldCount As Integer
        Dim tifFieldType As Integer
        Dim tifFieldDataType As Byte
        Dim tifFieldDataCount As Integer
        Dim tifFieldDataOffset As Long

        Call TIFstream_GetFileInfo(tifStream, 0, tifReverseBytes, 0)
        If imgOffset < 1 Or imgOffset > tifStream.Length Then
            Return "-1"
        End If

        Call TIFstream_ReadImageDir(tifStream, imgOffset, tifFieldCount, 0, tifReverseBytes)
        If tifFieldCount < 1 Then
            Return ""
        End If

        'To save time, we will only read the fields for the initial image (the underlying values also apply to subsequent images)
        Dim fieldCount As Long
        Dim x As Integer
        Dim imgFieldValue As String
        fieldCount = imgOffset + 2
        imgFieldValue = ""
        For x = 0 To tifFieldCount - 1
            Call TIFstream_ReadField(tifStream, fieldCount, tifFieldType, tifFieldDataType, tifFieldDataCount, tifFieldDataOffset, tifReverseBytes)
            If tifFieldType = tifValueType Then
                imgFieldValue = TIFstream_ReadValue(tifStream, tifFieldDataOffset, tifFieldDataType, tifFieldDataCount, tifReverseBytes)
                Exit For
            End If
            fieldCount = fieldCount + 12
        Next x

        Return imgFieldValue

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFread_GetImageValueByIndex
    ' DateTime  : 2/17/2010
    ' Purpose   : This returns a string representation of a TAG value at the specified offset.
    '             The passed value is the INDEX of the field, which may be read using TIFread_GetFieldNumberingArray
    '             The returned value is made to exclude any type tags or other extra spaces.
    '---------------------------------------------------------------------------------------
    Public Function TIFread_GetImageValueByIndex(ByVal tifFileName As String, _
                                                 ByVal imgOffset As Long, ByVal tifValueIndex As Integer, _
                                                 ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, ByRef tifFieldDataCount As Integer, _
                                                 ByRef tifFieldDataOffset As Long, _
                                                 Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim tif As Long
        Dim tifReverseBytes As Boolean

        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, tif)
            On Error GoTo 0
        Else
            tif = tifOpenFileNumber
        End If

        Dim tifFileLen As Long
        TIFfile_GetFileInfo(tifFileName, tifReverseBytes, 0, tifFileLen, tif)
        If imgOffset = 0 Or imgOffset > tifFileLen Then
            If tifOpenFileNumber < 1 Then FileNum_Close(tif)
            Return False
        End If

        Dim tifFieldCount As Integer
        Call TIFfile_ReadImageDir(tifFileName, imgOffset, tifFieldCount, 0, tifReverseBytes, tif)
        If tifFieldCount < 1 Then
            If tifOpenFileNumber < 1 Then FileNum_Close(tif)
            Return False
        End If

        'To save time, we will only read the fields for the initial image (the underlying values also apply to subsequent images)
        Dim fieldCount As Long
        Dim x As Integer
        Dim getFieldOK As Boolean

        fieldCount = imgOffset + 2
        getFieldOK = False
        For x = 0 To tifFieldCount - 1
            ' tifValueIndex is zero-based. An index outside 0 to tifFieldCount - 1 returns False
            ' and leaves the ByRef outputs unchanged.
            If x = tifValueIndex Then
                getFieldOK = TIFfile_ReadField(tifFileName, fieldCount, tifFieldType, tifFieldDataType, tifFieldDataCount, tifFieldDataOffset, tifReverseBytes, tif)
                Exit For
            End If
            fieldCount = fieldCount + 12
        Next x

        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return getFieldOK

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return False
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFread_GetImageOffsetArray
    ' DateTime  : 2/17/2010
    ' Purpose   : This populates the passed array with this offsets of each image in the file (for multi-page TIFF files)
    '---------------------------------------------------------------------------------------
    Public Function TIFread_GetImageOffsetArray(ByVal tifFileName As String, ByRef imageOffsetArray() As Long, ByRef imageOffsetCount As Integer, _
            Optional ByVal StopAtImage As Integer = 0, Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim tif As Long
        Dim tifReverseBytes As Boolean
        Dim tifImageDirOffset As Long
        Dim tifNextImageDirOffset As Long
        Dim tifImageDirFieldCount As Integer
        Dim imgLimit As Integer

        imgLimit = 4999
        ReDim imageOffsetArray(imgLimit)
        imgLimit = imageOffsetArray.Length - 1
        imageOffsetCount = 0

        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, tif)
            On Error GoTo 0
        Else
            tif = tifOpenFileNumber
        End If

        Dim tifFileLen As Long
        TIFfile_GetFileInfo(tifFileName, tifReverseBytes, tifImageDirOffset, tifFileLen, tif)

        Dim visitedDirOffsets As New System.Collections.Generic.HashSet(Of Long)
        Do Until tifImageDirOffset > tifFileLen
            ' HashSet.Add returns False for an offset already seen, so a directory chain that
            ' points back on itself ends the walk instead of looping forever.
            If Not visitedDirOffsets.Add(tifImageDirOffset) Then Exit Do
            Call TIFfile_ReadImageDir(tifFileName, tifImageDirOffset, tifImageDirFieldCount, tifNextImageDirOffset, tifReverseBytes, tif)
            If tifImageDirFieldCount > 0 Then
                ' Capacity starts at 5000 entries and grows by 500 at a time. The array is trimmed
                ' to the real page count after the loop.
                If imageOffsetCount > imgLimit Then
                    imgLimit = imgLimit + 500
                    ReDim Preserve imageOffsetArray(imgLimit)
                End If
                imageOffsetArray(imageOffsetCount) = tifImageDirOffset
                imageOffsetCount = imageOffsetCount + 1
                ' Pumps the Windows Forms message loop every 50 pages so the UI stays responsive
                ' on long files. Other event handlers can run during this call.
                If imageOffsetCount Mod 50 = 0 Then Application.DoEvents()
            End If
            ' StopAtImage of 0 or less means no limit. Otherwise the walk ends once that many
            ' pages have been found.
            If imageOffsetCount >= StopAtImage And StopAtImage > 0 Then Exit Do
            tifImageDirOffset = tifNextImageDirOffset
            ' A stored next offset of 0 arrives here as 1 (see TIFfile_ReadImageDir), so any value
            ' below 3 marks the last page.
            If tifImageDirOffset < 3 Then Exit Do
        Loop

        ' On success the array holds exactly imageOffsetCount items. With no pages it keeps a
        ' single 0 element and the count is 0. A failed open returns a count of -1 instead.
        If imageOffsetCount > 0 Then
            ReDim Preserve imageOffsetArray(imageOffsetCount - 1)
        Else
            ReDim imageOffsetArray(0)
        End If

        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return True

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Dim ret As Boolean = False
        imageOffsetCount = -1
        ReDim imageOffsetArray(0)
        Return ret
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFstream_GetImageOffsetArray
    ' DateTime  : 2/17/2010
    ' Purpose   : This populates the passed array with this offsets of each image in the file (for multi-page TIFF files)
    '---------------------------------------------------------------------------------------
    Public Function TIFstream_GetImageOffsetArray(ByVal tifStream As IO.Stream, ByRef imageOffsetArray() As Long, ByVal tifFileLen As Long, ByRef imageOffsetCount As Integer, _
            Optional ByVal tifDataOffset As Long = 0, Optional ByVal StopAtImage As Integer = 0) As Boolean
        Dim tifReverseBytes As Boolean
        Dim tifImageDirOffset As Long
        Dim tifNextImageDirOffset As Long
        Dim tifImageDirFieldCount As Integer
        Dim imgLimit As Integer

        imgLimit = 4999
        ReDim imageOffsetArray(imgLimit)
        imgLimit = imageOffsetArray.Length - 1
        imageOffsetCount = 0

        ' tifFileLen comes from the caller and is not read from the stream.
        Call TIFstream_GetFileInfo(tifStream, tifDataOffset, tifReverseBytes, tifImageDirOffset)
        Dim visitedDirOffsets As New System.Collections.Generic.HashSet(Of Long)
        Do Until tifImageDirOffset > tifFileLen
            If Not visitedDirOffsets.Add(tifImageDirOffset) Then Exit Do
            Call TIFstream_ReadImageDir(tifStream, tifImageDirOffset, tifImageDirFieldCount, tifNextImageDirOffset, tifReverseBytes)
            If tifImageDirFieldCount > 0 Then
                If imageOffsetCount > imgLimit Then
                    imgLimit = imgLimit + 500
                    ReDim Preserve imageOffsetArray(imgLimit)
                End If
                imageOffsetArray(imageOffsetCount) = tifImageDirOffset
                imageOffsetCount = imageOffsetCount + 1
                If imageOffsetCount Mod 50 = 0 Then Application.DoEvents()
            End If
            If imageOffsetCount >= StopAtImage And StopAtImage > 0 Then Exit Do
            tifImageDirOffset = tifNextImageDirOffset
            If tifImageDirOffset < 3 Then Exit Do
        Loop

        If imageOffsetCount > 0 Then
            ReDim Preserve imageOffsetArray(imageOffsetCount - 1)
        Else
            ReDim imageOffsetArray(0)
        End If

        ' There is no error handler here, so stream exceptions reach the caller. On return the
        ' result is always True.
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFread_GetImageInfo
    ' DateTime  : 1/29/2014
    ' Purpose   : This gets key parameters for the image at the specified offset. This code was originally
    '             placed in TIFread_ReadImageIntoDIB
    '---------------------------------------------------------------------------------------
    Public Function TIFread_GetImageInfo(ByVal tifFileName As String, ByVal tifImageOffset As Long, _
            ByRef tifW As Integer, ByRef tifH As Integer, ByRef tifDPIx As Integer, ByRef tifDPIy As Integer, _
                                         ByRef tifBPP As Integer, ByRef tifCompression As String, _
                                         Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim tifCompressionFlag As String
        Dim tifValue As String

        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_ImageWidth, tifOpenFileNumber)
        tifW = Val(tifCompressionFlag)
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_ImageHeight, tifOpenFileNumber)
        tifH = Val(tifCompressionFlag)
        ' A missing tag comes back as "" and Val gives 0. In that case every size output is
        ' cleared and tifCompression is left as passed in.
        If tifW = 0 Or tifH = 0 Then
            tifW = 0
            tifH = 0
            tifDPIx = 0
            tifDPIy = 0
            tifBPP = 0
            Return False
        End If
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_XResolution, tifOpenFileNumber)
        tifDPIx = Val(tifCompressionFlag)
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_YResolution, tifOpenFileNumber)
        tifDPIy = Val(tifCompressionFlag)
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_Compression, tifOpenFileNumber)
        tifCompression = TIF_GetCompressionString(CInt(Val(tifCompressionFlag)))
        ' Compression 3 is CCITT Group 3, and bit 0 of T4Options marks 2D coding. For example,
        ' T4Options 5 gives 5 Mod 2 = 1, which adds " 2D".
        If tifCompressionFlag = "3" Then
            tifValue = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_T4Options, tifOpenFileNumber)
            If CInt(Val(tifValue)) Mod 2 = 1 Then tifCompression = tifCompression & " 2D"
        End If
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_BitsPerSample, tifOpenFileNumber)
        Dim imgBitsPerSample As Integer
        imgBitsPerSample = Val(tifCompressionFlag)
        tifCompressionFlag = TIFread_GetImageValueByType(tifFileName, tifImageOffset, TIF_FieldType_SamplesPerPixel, tifOpenFileNumber)
        Dim imgSamplesPerPixel As Integer
        imgSamplesPerPixel = Val(tifCompressionFlag)
        ' For example, 8 bits per sample times 3 samples gives 24. A missing tag makes its factor
        ' 0, and a product of 0 is reported as 1.
        tifBPP = imgBitsPerSample * imgSamplesPerPixel
        If tifBPP = 0 Then tifBPP = 1
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFstream_GetImageInfo
    ' DateTime  : 1/29/2014
    ' Purpose   : This gets key parameters for the image at the specified offset. This code was originally
    '             placed in TIFstream_ReadImageIntoDIB
    '---------------------------------------------------------------------------------------
    Public Function TIFstream_GetImageInfo(ByVal tifStream As IO.Stream, ByVal tifImageOffset As Long, _
            ByRef tifW As Integer, ByRef tifH As Integer, ByRef tifDPIx As Integer, ByRef tifDPIy As Integer, _
                                         ByRef tifBPP As Integer, ByRef tifCompression As String, ByRef tifOrientationFlag As Integer) As Boolean
        Dim tifCompressionFlag As String
        Dim tifValue As String


        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_ImageWidth)
        tifW = Val(tifCompressionFlag)
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_ImageHeight)
        tifH = Val(tifCompressionFlag)
        ' Orientation is read before the size check, so tifOrientationFlag is set even when the
        ' function returns False.
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_Orientation)
        tifOrientationFlag = Val(tifCompressionFlag)
        If tifW = 0 Or tifH = 0 Then
            tifW = 0
            tifH = 0
            tifDPIx = 0
            tifDPIy = 0
            tifBPP = 0
            Return False
        End If
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_XResolution)
        tifDPIx = Val(tifCompressionFlag)
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_YResolution)
        tifDPIy = Val(tifCompressionFlag)
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_Compression)
        tifCompression = TIF_GetCompressionString(CInt(Val(tifCompressionFlag)))
        If tifCompressionFlag = "3" Then
            tifValue = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_T4Options)
            If CInt(Val(tifValue)) Mod 2 = 1 Then tifCompression = tifCompression & " 2D"
        End If
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_BitsPerSample)
        Dim imgBitsPerSample As Integer
        imgBitsPerSample = Val(tifCompressionFlag)
        tifCompressionFlag = TIFstream_GetImageValueByType(tifStream, tifImageOffset, TIF_FieldType_SamplesPerPixel)
        Dim imgSamplesPerPixel As Integer
        imgSamplesPerPixel = Val(tifCompressionFlag)
        tifBPP = imgBitsPerSample * imgSamplesPerPixel
        If tifBPP = 0 Then tifBPP = 1
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFfile_ReadField
    ' DateTime  : 2/17/2010
    ' Purpose   : This reads a field from an already open TIFF file. TIFfile_ReadImageDir should be
    '             called prior to calling this procedure.
    '---------------------------------------------------------------------------------------
    Public Function TIFfile_ReadField(ByVal tifFileName As String, ByVal tifFieldOffset As Long, _
                                      ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, _
                                      ByRef tifFieldDataCount As Integer, ByRef tifFieldDataOffset As Long, _
                                      ByVal tifReverseBytes As Boolean, _
                                      Optional ByVal tifOpenFileNumber As Long = 0) As Boolean
        Dim fieldBuffer(11) As Byte
        Dim tif As Long

        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, tif)
            ' From here on errors are not caught. Only a failed open reaches ErrorHandler and its
            ' -1 outputs.
            On Error GoTo 0
        Else
            tif = tifOpenFileNumber
        End If

        'Read all the fields in 1 call
        FileNum_Binary_GetBytes(tif, tifFieldOffset, -1, fieldBuffer)

        tifFieldType = TIF_2BytesToINT(fieldBuffer(0), fieldBuffer(1), 0, tifReverseBytes)
        tifFieldDataType = TIF_2BytesToINT(fieldBuffer(2), fieldBuffer(3), 0, tifReverseBytes)
        tifFieldDataCount = TIF_4BytesToINT(fieldBuffer(4), fieldBuffer(5), fieldBuffer(6), fieldBuffer(7), 0, tifReverseBytes)

        'By specification, the data is assumed to be aligned at even numbers in the file
        If tifFieldDataCount * TIF_GetDataTypeSize(tifFieldDataType) <= 4 Then
            'This data fits inside the offset vs. being pointed to by the offset
            tifFieldDataOffset = tifFieldOffset + 8
        Else
            ' TIFF offsets count from 0, but file positions here count from 1, so one is added to
            ' every pointer read; the writers subtract one again. One entry is tag (2 bytes), data
            ' type (2), count (4), then the value or a pointer (4). For example, one SHORT of 2
            ' bytes sits inline at entry + 8, while one RATIONAL of 8 bytes is reached through the
            ' pointer.
            tifFieldDataOffset = TIF_4BytesToINT(fieldBuffer(8), fieldBuffer(9), fieldBuffer(10), fieldBuffer(11), 0, tifReverseBytes) + 1
        End If

        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Return True

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Dim ret As Boolean = False
        tifFieldType = -1
        tifFieldDataType = 0
        tifFieldDataCount = -1
        tifFieldDataOffset = -1
        Return ret

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFstream_ReadField
    ' DateTime  : 2/17/2010
    ' Purpose   : This reads a field from an already open TIFF file. TIFstream_ReadImageDir should be
    '             called prior to calling this procedure.
    '---------------------------------------------------------------------------------------
    Public Function TIFstream_ReadField(ByVal tifStream As IO.Stream, ByVal tifFieldOffset As Long, _
                                        ByRef tifFieldType As Integer, ByRef tifFieldDataType As Byte, _
                                        ByRef tifFieldDataCount As Integer, ByRef tifFieldDataOffset As Long, _
                                        ByVal tifReverseBytes As Boolean) As Boolean
        Dim fieldBuffer(11) As Byte

        'Read all the fields in 1 call
        tifStream.Position = tifFieldOffset
        ' The count returned by Read is not used. Bytes that are not filled stay 0.
        tifStream.Read(fieldBuffer, 0, fieldBuffer.Length)

        tifFieldType = TIF_2BytesToINT(fieldBuffer(0), fieldBuffer(1), 0, tifReverseBytes)
        tifFieldDataType = TIF_2BytesToINT(fieldBuffer(2), fieldBuffer(3), 0, tifReverseBytes)
        tifFieldDataCount = TIF_4BytesToINT(fieldBuffer(4), fieldBuffer(5), fieldBuffer(6), fieldBuffer(7), 0, tifReverseBytes)

        'By specification, the data is assumed to be aligned at even numbers in the file
        If tifFieldDataCount * TIF_GetDataTypeSize(tifFieldDataType) <= 4 Then
            'This data fits inside the offset vs. being pointed to by the offset
            tifFieldDataOffset = tifFieldOffset + 8
        Else
            tifFieldDataOffset = TIF_4BytesToINT(fieldBuffer(8), fieldBuffer(9), fieldBuffer(10), fieldBuffer(11), 0, tifReverseBytes) + 1
        End If

        Return True

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFfile_ReadImageDir
    ' DateTime  : 2/17/2010
    ' Purpose   : This reads an image directory from an already open TIFF file
    '---------------------------------------------------------------------------------------
    Private Function TIFfile_ReadImageDir(ByVal tifFileName As String, ByVal tifImageDirOffset As Long, _
                                          ByRef tifImageDirFieldCount As Integer, ByRef tifNextImageDirOffset As Long, _
                                          ByVal tifReverseBytes As Boolean, _
                                          Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        Dim tif As Long

        If tifOpenFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY_ReadOnly(tifFileName, tif)
            On Error GoTo 0
        Else
            tif = tifOpenFileNumber
        End If

        Dim dirCountBuffer(1) As Byte
        FileNum_Binary_GetBytes(tif, tifImageDirOffset, -1, dirCountBuffer)
        tifImageDirFieldCount = TIF_2BytesToINT(dirCountBuffer(0), dirCountBuffer(1), 0, tifReverseBytes)

        Dim nextDirBuffer(3) As Byte
        ' The next-directory pointer follows the entries directly. For 15 entries at position 9 it
        ' is read at 9 + 2 + 180 = 191.
        FileNum_Binary_GetBytes(tif, tifImageDirOffset + 2 + (12 * tifImageDirFieldCount), -1, nextDirBuffer)
        ' The next-directory pointer is shifted to a 1-based position too, so the end-of-chain
        ' value 0 comes back as 1.
        tifNextImageDirOffset = TIF_4BytesToINT(nextDirBuffer(0), nextDirBuffer(1), nextDirBuffer(2), nextDirBuffer(3), 0, tifReverseBytes) + 1

        If tifOpenFileNumber < 1 Then FileNum_Close(tif)

        Return True

ErrorHandler:
        If tifOpenFileNumber < 1 Then FileNum_Close(tif)
        Dim ret As Boolean = False
        tifImageDirFieldCount = -1
        tifNextImageDirOffset = -1

        Return ret

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFstream_ReadImageDir
    ' DateTime  : 2/17/2010
    ' Purpose   : This reads an image directory from an already open TIFF file
    '---------------------------------------------------------------------------------------
    Private Function TIFstream_ReadImageDir(ByVal tifStream As IO.Stream, ByVal tifImageDirOffset As Long, _
                                            ByRef tifImageDirFieldCount As Integer, ByRef tifNextImageDirOffset As Long, _
                                            ByVal tifReverseBytes As Boolean) As Boolean

        Dim dirCountBuffer(1) As Byte
        tifStream.Position = tifImageDirOffset
        tifStream.Read(dirCountBuffer, 0, dirCountBuffer.Length)
        tifImageDirFieldCount = TIF_2BytesToINT(dirCountBuffer(0), dirCountBuffer(1), 0, tifReverseBytes)
        Dim nextDirBuffer(3) As Byte
        tifStream.Position = tifImageDirOffset + 2 + (12 * tifImageDirFieldCount)
        tifStream.Read(nextDirBuffer, 0, nextDirBuffer.Length)
        tifNextImageDirOffset = TIF_4BytesToINT(nextDirBuffer(0), nextDirBuffer(1), nextDirBuffer(2), nextDirBuffer(3), 0, tifReverseBytes) + 1

        Return True

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TIFwrite_AddField_Integer
    ' DateTime  : 2/17/2010
    ' Purpose   : This Writes a field from an already open TIFF file. TIFfile_ReadImageDir should be
    '             called prior to calling this procedure.
    '---------------------------------------------------------------------------------------
    Private Function TIFwrite_AddField_Integer(ByVal tifFileName As String, _
             ByVal tifFieldType As Integer, ByVal tifFieldDataType As Integer, ByRef tifFieldDataArray() As Integer, _
             ByVal tifOffsetForLargeData As Integer, ByVal tifFieldDataCount As Integer, ByVal tifReverseBytes As Boolean, _
             Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim tif As Long
        Dim tifDataOffset As Long
        Dim tifFileSize As Long

        If openFileNumber < 1 Then
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY(tifFileName, tif)
            On Error GoTo 0
        Else
            tif = openFileNumber
        End If

        tifFileSize = FileNum_GetFileSize(tif)
        ' The entry goes at the 1-based position just past the current end of the file, so entries
        ' land in call order.
        tifDataOffset = tifFileSize + 1

        'Build the new TIFF field
        Dim n As Integer
        Dim tifNewFieldOffset As String
        Dim tifDataStr As String
        Dim tifNewFieldData As String
        Dim dataTypeSize As Integer

        dataTypeSize = TIF_GetDataTypeSize(tifFieldDataType)
        tifDataStr = ""

        For n = 0 To tifFieldDataCount - 1
            If dataTypeSize = 1 Then
                tifDataStr = tifDataStr & Chr(tifFieldDataArray(n))
            ElseIf dataTypeSize = 2 Then
                tifDataStr = tifDataStr & TIF_2CharsFromLONG(tifFieldDataArray(n), tifReverseBytes)
            ElseIf dataTypeSize = 4 Then
                tifDataStr = tifDataStr & TIF_4CharsFromLONG(tifFieldDataArray(n), tifReverseBytes)
            Else
                ' Only 1-, 2- and 4-byte types are handled. Any other size, such as RATIONAL,
                ' returns False with nothing written.
                GoTo ErrorHandler
            End If
        Next n

        ' Pads to 4 bytes so an inline value fills the entry's value slot. For example, one SHORT
        ' is 2 bytes plus 2 nulls, which keeps the entry at 12 bytes.
        If Len(tifDataStr) Mod 4 <> 0 Then
            tifDataStr = tifDataStr & New String(vbNullChar, 4 - (Len(tifDataStr) Mod 4))
        End If

        If dataTypeSize * tifFieldDataCount > 4 Then
            ' tifOffsetForLargeData is a 1-based position, and the stored pointer is that value
            ' minus one. The caller must reserve room there.
            tifNewFieldOffset = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            tifNewFieldOffset = tifDataStr
            tifDataStr = ""
        End If

        tifNewFieldData = ""
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & tifNewFieldOffset

        Call FileNum_Binary_PutString(tif, tifDataOffset, tifNewFieldData)
        ' Only data over 4 bytes is written separately; inline data was cleared above.
        If Len(tifDataStr) Then Call FileNum_Binary_PutString(tif, tifOffsetForLargeData, tifDataStr)

        If openFileNumber < 1 Then FileNum_Close(tif)
        Return True

ErrorHandler:
        If openFileNumber < 1 Then FileNum_Close(tif)
        Return False
    End Function

    Private Sub TIF_BuildRationalFieldStr(ByRef outStr As String, _
                                       ByVal tifFieldType As Integer, ByVal tifFieldDataType As Integer, _
                                       ByRef tifFieldDataNumeratorArray() As Integer, ByRef tifFieldDataDenominatorArray() As Integer, _
                                       ByVal tifOffsetForLargeData As Integer, ByVal tifFieldDataCount As Integer, _
                                       ByVal tifReverseBytes As Boolean)

        'Build the new TIFF field
        Dim dataTypeSize As Integer = 8
        Dim n As Integer
        Dim tifNewFieldOffset As String
        Dim tifDataStr As String

        tifDataStr = ""

        For n = 0 To tifFieldDataCount - 1
            tifDataStr = tifDataStr & TIF_4CharsFromLONG(tifFieldDataNumeratorArray(n), tifReverseBytes)
            tifDataStr = tifDataStr & TIF_4CharsFromLONG(tifFieldDataDenominatorArray(n), tifReverseBytes)
        Next n

        If Len(tifDataStr) Mod 4 <> 0 Then
            tifDataStr = tifDataStr & New String(vbNullChar, 4 - (Len(tifDataStr) Mod 4))
        End If

        ' A RATIONAL is 8 bytes, so its value is never inline and the entry always carries a
        ' pointer.
        tifNewFieldOffset = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)

        outStr = outStr & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        outStr = outStr & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        outStr = outStr & TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        outStr = outStr & tifNewFieldOffset

        ' The Mid statement overwrites in place and never grows outStr. outStr must already reach
        ' tifOffsetForLargeData + 8 * count - 1, or the data is cut off.
        Mid(outStr, tifOffsetForLargeData) = tifDataStr
    End Sub

    Private Sub TIF_BuildIntegerFieldStr(ByRef outStr As String, _
                                     ByVal tifFieldType As Integer, ByVal tifFieldDataType As Integer, _
                                     ByRef tifFieldDataArray() As Integer, _
                                     ByVal tifOffsetForLargeData As Integer, _
                                     ByVal tifFieldDataCount As Integer, _
                                     ByVal tifReverseBytes As Boolean, _
                                     Optional ByRef retJustData As String = "")

        'Build the new TIFF field
        Dim n As Integer
        Dim tifNewFieldOffset As String
        Dim tifDataStr As String
        Dim tifNewFieldData As String
        Dim dataTypeSize As Integer
        ' Copy data
        dataTypeSize = TIF_GetDataTypeSize(tifFieldDataType)
        tifDataStr = ""

        For n = 0 To tifFieldDataCount - 1
            If dataTypeSize = 1 Then
                tifDataStr = tifDataStr & Chr(tifFieldDataArray(n))
            ElseIf dataTypeSize = 2 Then
                tifDataStr = tifDataStr & TIF_2CharsFromLONG(tifFieldDataArray(n), tifReverseBytes)
            ElseIf dataTypeSize = 4 Then
                tifDataStr = tifDataStr & TIF_4CharsFromLONG(tifFieldDataArray(n), tifReverseBytes)
            Else
                tifDataStr = ""
            End If
        Next n

        If Len(tifDataStr) Mod 4 <> 0 Then
            tifDataStr = tifDataStr & New String(vbNullChar, 4 - (Len(tifDataStr) Mod 4))
        End If

        ' retJustData receives the padded data even when it ends up stored inline.
        retJustData = tifDataStr

        ' Data over 4 bytes is not placed into outStr here. The caller must write retJustData at
        ' tifOffsetForLargeData.
        If dataTypeSize * tifFieldDataCount > 4 Then
            tifNewFieldOffset = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            tifNewFieldOffset = tifDataStr
            tifDataStr = ""
        End If

        tifNewFieldData = ""
        ' Ok create field and copy data set
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & tifNewFieldOffset

        outStr = outStr & tifNewFieldData
    End Sub

    Private Sub TIF_BuildStringFieldStr(ByRef outStr As String, _
                                           ByVal tifFieldType As Integer, ByRef tifFieldData As String, _
                                           ByVal tifOffsetForLargeData As Integer, ByVal tifReverseBytes As Boolean)


        Dim tifNewFieldOffset As String
        Dim tifDataStr As String
        Dim tifNewFieldData As String

        ' Adds the terminating null. For example, "Hi" becomes 3 bytes, pads to 4 and is stored
        ' inline, while "Scan" becomes 5, pads to 8 and is stored at tifOffsetForLargeData.
        tifDataStr = tifFieldData & vbNullChar

        If Len(tifDataStr) Mod 4 <> 0 Then
            tifDataStr = tifDataStr & New String(vbNullChar, 4 - (Len(tifDataStr) Mod 4))
        End If

        If Len(tifDataStr) > 4 Then
            tifNewFieldOffset = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        Else
            tifNewFieldOffset = tifDataStr
            tifDataStr = ""
        End If

        tifNewFieldData = ""
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        ' Data type 2 is ASCII.
        tifNewFieldData = tifNewFieldData & TIF_2CharsFromLONG(TIF_DataType_ASCII, tifReverseBytes)
        ' The count stored is the text length plus the terminating null, without the padding.
        tifNewFieldData = tifNewFieldData & TIF_4CharsFromLONG(Len(tifFieldData) + 1, tifReverseBytes)
        tifNewFieldData = tifNewFieldData & tifNewFieldOffset

        outStr = outStr & tifNewFieldData
        If Len(tifDataStr) Then
            ' Mid overwrites without extending, so outStr must already cover the padded text at
            ' that position.
            Mid(outStr, tifOffsetForLargeData) = tifDataStr
        End If
    End Sub

    Private Function TIF_BuildFileHeaderStr(ByRef outStr As String, _
                             ByVal tifReverseBytes As Boolean, _
                             Optional ByVal tifFileHeaderReservedBytes As Integer = 0) As String

        ' "II" marks little-endian and "MM" big-endian, so tifReverseBytes True means
        ' little-endian output.
        If tifReverseBytes Then
            outStr = outStr & "II"
        Else
            outStr = outStr & "MM"
        End If

        ' 42 identifies the file as TIFF.
        outStr = outStr & TIF_2CharsFromLONG(42, tifReverseBytes)
        ' The first directory follows the 8-byte header and the reserved bytes. For example, 16
        ' reserved bytes put it at byte 24.
        outStr = outStr & TIF_4CharsFromLONG(8 + tifFileHeaderReservedBytes, tifReverseBytes)

        ' Null placeholder space that large field data can later be written into.
        outStr = outStr & New String(vbNullChar, tifFileHeaderReservedBytes)
        ' Returns the same text that was appended to outStr.
        Return outStr
    End Function

End Module
