Partial Module modTIF

#Region "TIF Enums:  Field Types"
    ' ----------- ----------
    Private Const TIF_FieldType_NewSubFileType As Integer = 254
    ' ------------------------
    Private Const TIF_FieldType_ImageHeight As Integer = 257
    Private Const TIF_FieldType_BitsPerSample As Integer = 258
    Private Const TIF_FieldType_PhotoInterpret As Integer = 262
    ' ----------- ----------
    Private Const TIF_FieldType_FillOrder As Integer = 266
    Private Const TIF_FieldType_ImageDescription As Integer = 270
    Private Const TIF_FieldType_SamplesPerPixel As Integer = 277
    Private Const TIF_FieldType_XResolution As Integer = 282
    Private Const TIF_FieldType_YResolution As Integer = 283
    Private Const TIF_FieldType_PlanarConfig As Integer = 284
    Private Const TIF_FieldType_ResolutionUnit As Integer = 296
    Private Const TIF_FieldType_PageNumber As Integer = 297
    Private Const TIF_FieldType_Predictor As Integer = 317
#End Region

    ''' <summary>
    ''' Creates or overwrites tifFileName with a single-directory Group 3 header and returns True.
    ''' The caller must append the image bytes where StripOffsets points and write their count at
    ''' SBCpos.
    ''' </summary>
    Public Function TIFwrite_AddHeader_Group3(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByRef SBCpos As Long, Optional ByVal imgCOMMENT As String = "", Optional ByVal EncodingIs2D As Boolean = False) As Boolean
        'WARNING: This does NOT create a complete TIF file.
        'This function is designed to be used with other functions to build a complete TIF.
        ' -------------
        Dim intFNum As Long
        Dim imgCommentByteCount As Integer

        On Error GoTo bail_TIFwrite_AddHeader_Group3
        ' -------------------------
        FileNum_OpenOUTPUT(tifFileName, intFNum)
        FileNum_Close(intFNum)
        FileNum_OpenBINARY(tifFileName, intFNum)
        ' From here on, a write error closes the file and then goes to the caller instead of
        ' returning False.
        On Error GoTo bailWrite_TIFwrite_AddHeader_Group3

        Dim imgNumFields As Integer
        ' Must equal the number of AddField calls below: 16 entries, or 17 when the
        ' ImageDescription entry is written.
        If imgCOMMENT <> "" Then imgNumFields = 17 Else imgNumFields = 16

        Const imgForceBigTIFF As Boolean = False

        Const imgDataTypeSize_RESOLUTION As Integer = 9
        ' -----------
        Dim imgT4Options As Integer
        ' T4Options bit 2 asks for fill bits so that each EOL ends on a byte boundary. Adding bit
        ' 0 turns on 2-D coding, which gives 5.
        If EncodingIs2D = False Then imgT4Options = 4
        If EncodingIs2D = True Then imgT4Options = 5
        ' -----------
        Dim ary_x_I() As Integer
        Dim ary_x_dRes() As Integer, ary_x_dResDenom() As Integer

        ReDim ary_x_I(0)
        ReDim ary_x_dRes(0)
        ReDim ary_x_dResDenom(0)

        ' Resolutions are written as DPI/1, so only whole-number DPI can be stored.
        ary_x_dResDenom(0) = 1
        ' -----------
        Dim imgStripOffsets As Integer = 222
        ' 222 = 8-byte file header + two 8-byte rationals + 2-byte entry count + 16 entries of 12
        ' bytes + 4-byte next-directory offset. The comment text is written before the directory,
        ' so its padded length also moves the first directory position passed to the file header.
        If Len(imgCOMMENT) > 0 Then
            ' One extra byte holds the NUL that ends a TIFF ASCII value, then the total is rounded
            ' up to a multiple of 4. For example, "Scan" gives 5, padded to 8.
            imgCommentByteCount = Len(imgCOMMENT) + 1
            If imgCommentByteCount Mod 4 <> 0 Then imgCommentByteCount = imgCommentByteCount + (4 - (imgCommentByteCount Mod 4))
            ' The ImageDescription entry adds 12 bytes, and the padded text length is added because
            ' the directory is moved by that amount.
            imgStripOffsets = imgStripOffsets + 3 * 4
            imgStripOffsets = imgStripOffsets + imgCommentByteCount
            ' Keeps the strip on a 4-byte boundary. With "Scan" the offset is 222 + 12 + 8 = 242,
            ' padded to 244.
            If imgStripOffsets Mod 4 <> 0 Then imgStripOffsets = imgStripOffsets + (4 - (imgStripOffsets Mod 4))
        End If


        ' --- Write TIF File Header ---
        TIFwrite_AddFileHeader(tifFileName, imgForceBigTIFF, 8 + 8 + imgCommentByteCount, intFNum)
        ' -----------------------------

        ' --- Write TIF First Image Directory ---
        TIFwrite_BeginImageDir(tifFileName, imgNumFields, imgForceBigTIFF, intFNum)
        ' ---------------------------------------

        ' --- Write TIF Image Directory ---
        ary_x_I(0) = 2 ' [NewSubFileSize]  New Sub File Size  /  1 Full Size, 2 Reduced Resolution, 4 Multi-page Image
        ' In the TIFF standard, value 2 sets only the bit that marks the image as one page of a
        ' multi-page file. Type 4 is LONG; type 3 below is SHORT.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_NewSubFileType, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ary_x_I(0) = imgWidth ' [ImageWidth]  Image Width
        ' Written as SHORT, so a width or height above 65535 does not fit.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgHeight ' [ImageLength]  Image Height
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgBitDepth ' [BitsPerSample]  Bits Per Sample
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = TIF_Compression_Group3 ' [Compression]  Compression  /  1 None, 2 Huffman, 3 Modified CCITT Group3 Facsimile (Fax), 4 Modified CCITT Group4 Facsimile (Fax), 5 LZW
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 0 ' [PhotometricInterpretation]  Photometric Interpretation  /  0 White Is Zero, 1 Black Is Zero
        ' 0 is WhiteIsZero, so a 0 bit in the fax data is a white pixel.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [FillOrder]_Fill Order  :  1 higher-order bit, 2 lower-order bit  :  Samples are added to data bytes left to right (ie. will be added to the higher-order bits)
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF Image Comment ---
        If Len(imgCOMMENT) > 0 Then
            ' Stored at position 25, right after the X and Y rationals at 9 and 17. This is why
            ' the directory moves by the comment length.
            TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, imgDataTypeSize_RESOLUTION + 16, imgForceBigTIFF, intFNum)
        End If
        ' -------------------------------

        ary_x_I(0) = imgStripOffsets ' [StripOffsets]  Strip Offsets
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [SamplesPerPixel]  Samples Per Pixel  :   8 means Gray, 24 means AdrRGB
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' One strip covers the whole image, so a single StripOffsets value and a single
        ' StripByteCounts value describe all of the data.
        ary_x_I(0) = imgHeight ' [RowsPerStrip]  Rows per Strip   :   of one Strip / How many rows in a stripe
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' Taken just before the StripByteCounts entry is appended. Its 4-byte value sits 8 bytes
        ' into the entry, after tag, type and count, and the +1 makes it a 1-based file position.
        ' If the file is 150 bytes long here, the count goes at position 159.
        SBCpos = FileNum_GetFileSize(intFNum) + 8 + 1
        ary_x_I(0) = 0 ' [StripByteCounts]  Strip Byte Counts /  Total number of bytes in your image
        ' 0 is a placeholder until the caller knows the compressed size and writes it at SBCpos.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ary_x_dRes(0) = imgDPIx ' [XResolution]  X Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION, 1, imgForceBigTIFF, intFNum)
        ary_x_dRes(0) = imgDPIy ' [YResolution]  Y Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION + 8, 1, imgForceBigTIFF, intFNum)

        ary_x_I(0) = imgT4Options ' []_T.4 Options  : 
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_T4Options, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF ResolutionUnit ---
        ary_x_I(0) = 2 ' [ResolutionUnit]  Resolution Unit  /  1 None,  2 inches,  3 centimeters
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' --------------------------------

        ' --- Write TIF Page Number ---
        ReDim ary_x_I(1)
        ary_x_I(0) = 0 : ary_x_I(1) = 1
        ' PageNumber holds two SHORTs: page 0 of a total of 1. The directory is then closed with a
        ' next-directory offset of 0, so the file holds one image.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PageNumber, TIF_DataType_Short, ary_x_I, 0, 2, imgForceBigTIFF, intFNum)
        ' -----------------------------

        ' --- Write TIF End Image Directory ---
        TIFwrite_EndImageDir(tifFileName, 0&, imgForceBigTIFF, intFNum)
        ' -------------------------------------


        FileNum_Close(intFNum)
        Return True
bailWrite_TIFwrite_AddHeader_Group3:
        Dim exWrite As Exception = Err.GetException()
        FileNum_Close(intFNum)
        Throw exWrite
' Reached only from a failure while opening the file.
bail_TIFwrite_AddHeader_Group3:
        'Close file if error
        FileNum_Close(intFNum)
        Return False
    End Function

    ''' <summary>
    ''' Same layout as the Group 3 header, but with Compression 4 and a T6Options entry in place of
    ''' T4Options. The caller fills in the image data and writes the byte count at SBCpos.
    ''' </summary>
    Public Function TIFwrite_AddHeader_Group4(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByRef SBCpos As Long, Optional ByVal imgCOMMENT As String = "") As Boolean
        'WARNING: This does NOT create a complete TIF file.
        'This function is designed to be used with other functions to build a complete TIF.
        ' --------- TIF Header ---------
        Dim intFNum As Long
        Dim imgCommentByteCount As Integer

        ' After the open, a write error closes the file and then reaches the caller rather than
        ' returning False.
        On Error GoTo bail_TIFwrite_AddHeader_Group4
        ' --------------------------------
        FileNum_OpenOUTPUT(tifFileName, intFNum)
        FileNum_Close(intFNum)
        FileNum_OpenBINARY(tifFileName, intFNum)
        On Error GoTo bailWrite_TIFwrite_AddHeader_Group4

        Dim imgNumFields As Integer
        ' 16 entries, or 17 with the ImageDescription entry. This must match the AddField calls
        ' below.
        If imgCOMMENT <> "" Then imgNumFields = 17 Else imgNumFields = 16

        Const imgForceBigTIFF As Boolean = False

        Const imgDataTypeSize_RESOLUTION As Integer = 9
        ' -----------
        Const imgT6Options As Integer = 2
        ' -----------
        Dim ary_x_I() As Integer
        Dim ary_x_dRes() As Integer, ary_x_dResDenom() As Integer

        ReDim ary_x_I(0)
        ReDim ary_x_dRes(0)
        ReDim ary_x_dResDenom(0)

        ary_x_dResDenom(0) = 1
        ' -----------
        Dim imgStripOffsets As Integer = 222
        ' Same 222-byte layout as the Group 3 header, since both write 16 entries without a
        ' comment.
        If Len(imgCOMMENT) > 0 Then
            imgCommentByteCount = Len(imgCOMMENT) + 1
            If imgCommentByteCount Mod 4 <> 0 Then imgCommentByteCount = imgCommentByteCount + (4 - (imgCommentByteCount Mod 4))
            imgStripOffsets = imgStripOffsets + 3 * 4
            imgStripOffsets = imgStripOffsets + imgCommentByteCount
            If imgStripOffsets Mod 4 <> 0 Then imgStripOffsets = imgStripOffsets + (4 - (imgStripOffsets Mod 4))
        End If


        ' --- Write TIF File Header ---
        TIFwrite_AddFileHeader(tifFileName, imgForceBigTIFF, 8 + 8 + imgCommentByteCount, intFNum)
        ' -----------------------------

        ' --- Write TIF First Image Directory ---
        TIFwrite_BeginImageDir(tifFileName, imgNumFields, imgForceBigTIFF, intFNum)
        ' ---------------------------------------

        ' --- Write TIF Image Directory ---
        ary_x_I(0) = 2 ' [NewSubFileSize]  New Sub File Size  /  1 Full Size, 2 Reduced Resolution, 4 Multi-page Image
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_NewSubFileType, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ary_x_I(0) = imgWidth ' [ImageWidth]  Image Width
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgHeight ' [ImageLength]  Image Height
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgBitDepth ' [BitsPerSample]  Bits Per Sample
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = TIF_Compression_Group4 ' [Compression]  Compression  /  1 None, 2 Huffman, 3 Modified CCITT Group3 Facsimile (Fax), 4 Modified CCITT Group4 Facsimile (Fax), 5 LZW
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 0 ' [PhotometricInterpretation]  Photometric Interpretation  /  0 White Is Zero, 1 Black Is Zero
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [FillOrder]_Fill Order  :  1 higher-order bit, 2 lower-order bit  :  Samples are added to data bytes left to right (ie. will be added to the higher-order bits)
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF Image Comment ---
        If Len(imgCOMMENT) > 0 Then
            TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, imgDataTypeSize_RESOLUTION + 16, imgForceBigTIFF, intFNum)
        End If
        ' -------------------------------

        ary_x_I(0) = imgStripOffsets ' [StripOffsets]  Strip Offsets
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [SamplesPerPixel]  Samples Per Pixel  :   8 means Gray, 24 means AdrRGB
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgHeight ' [RowsPerStrip]  Rows per Strip   :   of one Strip / How many rows in a stripe
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' Same derivation as the Group 3 header: entry start + 8 bytes to reach the value, +1 for
        ' a 1-based position.
        SBCpos = FileNum_GetFileSize(intFNum) + 8 + 1
        ary_x_I(0) = 0 ' [StripByteCounts]  Strip Byte Counts /  Total number of bytes in your image
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)


        ary_x_dRes(0) = imgDPIx ' [XResolution]  X Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION, 1, imgForceBigTIFF, intFNum)
        ary_x_dRes(0) = imgDPIy ' [YResolution]  Y Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION + 8, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF T6Options ---
        ary_x_I(0) = imgT6Options ' [T6Options]  T6 Options
        ' T6Options bit 1 marks uncompressed mode as allowed in the Group 4 data.
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_T6Options, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' ---------------------------

        ' --- Write TIF ResolutionUnit ---
        ary_x_I(0) = 2 ' [ResolutionUnit]  Resolution Unit  /  1 None,  2 inches,  3 centimeters
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' --------------------------------

        ' --- Write TIF Page Number ---
        ReDim ary_x_I(1)
        ary_x_I(0) = 0 : ary_x_I(1) = 1
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PageNumber, TIF_DataType_Short, ary_x_I, 0, 2, imgForceBigTIFF, intFNum)
        ' -----------------------------

        ' --- Write TIF End Image Directory ---
        TIFwrite_EndImageDir(tifFileName, 0&, imgForceBigTIFF, intFNum)
        ' -------------------------------------


        FileNum_Close(intFNum)
        Return True
bailWrite_TIFwrite_AddHeader_Group4:
        Dim exWrite As Exception = Err.GetException()
        FileNum_Close(intFNum)
        Throw exWrite
bail_TIFwrite_AddHeader_Group4:
        'Close file if error
        FileNum_Close(intFNum)
        Return False
    End Function

    ''' <summary>
    ''' Header for uncompressed data. There is no T4 or T6 entry, so it has one field fewer than the
    ''' fax headers.
    ''' </summary>
    Public Function TIFwrite_AddHeader_NoCompression(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByRef SBCpos As Long, Optional ByVal imgCOMMENT As String = "") As Boolean
        'WARNING: This does NOT create a complete TIF file.
        'This function is designed to be used with other functions to build a complete TIF.
        ' --------- TIF Header ---------
        Dim intFNum As Long
        Dim imgCommentByteCount As Integer

        On Error GoTo bail_TIFwrite_AddHeader_NoCompression
        ' --------------------------------
        FileNum_OpenOUTPUT(tifFileName, intFNum)
        FileNum_Close(intFNum)
        FileNum_OpenBINARY(tifFileName, intFNum)
        On Error GoTo bailWrite_TIFwrite_AddHeader_NoCompression

        Dim imgNumFields As Integer
        ' 15 entries, or 16 with ImageDescription. This must match the AddField calls below.
        If imgCOMMENT <> "" Then imgNumFields = 16 Else imgNumFields = 15

        Const imgForceBigTIFF As Boolean = False

        Const imgDataTypeSize_RESOLUTION As Integer = 9
        ' -----------
        Dim ary_x_I(0) As Integer
        Dim ary_x_dRes(0) As Integer, ary_x_dResDenom(0) As Integer
        ary_x_dResDenom(0) = 1
        ' -----------
        Dim imgStripOffsets As Integer = 210
        If Len(imgCOMMENT) > 0 Then
            imgCommentByteCount = Len(imgCOMMENT) + 1
            If imgCommentByteCount Mod 4 <> 0 Then imgCommentByteCount = imgCommentByteCount + (4 - (imgCommentByteCount Mod 4))
            imgStripOffsets = imgStripOffsets + 3 * 4
            imgStripOffsets = imgStripOffsets + imgCommentByteCount
            If imgStripOffsets Mod 4 <> 0 Then imgStripOffsets = imgStripOffsets + (4 - (imgStripOffsets Mod 4))
        End If


        ' --- Write TIF File Header ---
        TIFwrite_AddFileHeader(tifFileName, imgForceBigTIFF, 8 + 8 + imgCommentByteCount, intFNum)
        ' -----------------------------

        ' --- Write TIF First Image Directory ---
        TIFwrite_BeginImageDir(tifFileName, imgNumFields, imgForceBigTIFF, intFNum)
        ' ---------------------------------------.

        ' --- Write TIF Image Directory ---
        ary_x_I(0) = 2 ' [NewSubFileSize]  New Sub File Size  /  1 Full Size, 2 Reduced Resolution, 4 Multi-page Image
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_NewSubFileType, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgWidth ' [ImageWidth]  Image Width
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageWidth, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgHeight ' [ImageLength]  Image Height
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ImageHeight, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgBitDepth ' [BitsPerSample]  Bits Per Sample
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_BitsPerSample, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = TIF_Compression_None ' [Compression]  Compression  /  1 None, 2 Huffman, 3 Modified CCITT Group3 Facsimile (Fax), 4 Modified CCITT Group4 Facsimile (Fax), 5 LZW
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_Compression, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' With 0 (WhiteIsZero) a zero sample is white, whatever BitsPerSample is.
        ary_x_I(0) = 0 ' [PhotometricInterpretation]  Photometric Interpretation  /  0 White Is Zero, 1 Black Is Zero
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [FillOrder]_Fill Order  :  1 higher-order bit, 2 lower-order bit  :  Samples are added to data bytes left to right (ie. will be added to the higher-order bits)
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_FillOrder, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF Image Comment ---
        If Len(imgCOMMENT) > 0 Then
            TIFwrite_AddField_String(tifFileName, TIF_FieldType_ImageDescription, imgCOMMENT, imgDataTypeSize_RESOLUTION + 16, imgForceBigTIFF, intFNum)
        End If
        ' -------------------------------

        ary_x_I(0) = imgStripOffsets ' [StripOffsets]  Strip Offsets
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripOffsets, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = 1 ' [SamplesPerPixel]  Samples Per Pixel  :   8 means Gray, 24 means AdrRGB
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ary_x_I(0) = imgHeight ' [RowsPerStrip]  Rows per Strip   :   of one Strip / How many rows in a stripe
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' Position of the StripByteCounts value: entry start + 8, made 1-based by the +1.
        SBCpos = FileNum_GetFileSize(intFNum) + 8 + 1
        ary_x_I(0) = 0 ' [StripByteCounts]  Strip Byte Counts /  Total number of bytes in your image
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_StripByteCounts, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)

        ary_x_dRes(0) = imgDPIx ' [XResolution]  X Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_XResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION, 1, imgForceBigTIFF, intFNum)
        ary_x_dRes(0) = imgDPIy ' [YResolution]  Y Resolution
        TIFwrite_AddField_Rational(tifFileName, TIF_FieldType_YResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION + 8, 1, imgForceBigTIFF, intFNum)

        ' --- Write TIF ResolutionUnit ---
        ary_x_I(0) = 2 ' [ResolutionUnit]  Resolution Unit  /  1 None,  2 inches,  3 centimeters
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF, intFNum)
        ' --------------------------------

        ' --- Write TIF Page Number ---
        ReDim ary_x_I(1)
        ary_x_I(0) = 0 : ary_x_I(1) = 1
        TIFwrite_AddField_Integer(tifFileName, TIF_FieldType_PageNumber, TIF_DataType_Short, ary_x_I, 0, 2, imgForceBigTIFF, intFNum)
        ' -----------------------------

        ' --- Write TIF End Image Directory ---
        TIFwrite_EndImageDir(tifFileName, 0&, imgForceBigTIFF, intFNum)
        ' -------------------------------------


        FileNum_Close(intFNum)
        Return True
bailWrite_TIFwrite_AddHeader_NoCompression:
        Dim exWrite As Exception = Err.GetException()
        FileNum_Close(intFNum)
        Throw exWrite
bail_TIFwrite_AddHeader_NoCompression:
        'Close file if error
        FileNum_Close(intFNum)
        Return False
    End Function

    ''' <summary>
    ''' Builds the whole header as a string for data that is already LZW-compressed. The compressed
    ''' size is known here, so StripByteCounts holds imgNumBytes and nothing is patched later.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_8bitGray(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer) As String
        Dim imgNumFields As Integer = 14
        Dim cntFields As Integer = 0

        Const imgForceBigTIFF As Boolean = False
        Const imgDataTypeSize_RESOLUTION As Integer = 9
        Dim ary_x_I(0) As Integer
        Dim ary_x_dRes(0) As Integer, ary_x_dResDenom(0) As Integer
        ary_x_dResDenom(0) = 1

        ' Must equal the final header length, because the compressed data is meant to follow the
        ' header directly. The check near the end compares the two.
        Const imgStripOffsets As Integer = 198
        Dim imgCommentByteCount As Integer

        'This is a simplified header to store compressed data that has been compressed using LZW for a simple 8-bit/pixel Grayscale Image
        '  The Header created by this function is 198 bytes in length

        Dim strIMG_Header As String = ""    'Build a string that will hold the 8-byte file header and all of the image directory data
        ' imgCommentByteCount is never set in this function, so it stays 0 and the header has no
        ' description.
        TIF_BuildFileHeaderStr(strIMG_Header, imgForceBigTIFF, 8 + 8 + imgCommentByteCount)
        TIF_BuildBeginImageDirStr(strIMG_Header, imgNumFields, imgForceBigTIFF)
        'Stuff into the Header.

        cntFields = cntFields + 1   '1
        ary_x_I(0) = imgWidth ' [ImageWidth]  Image Width
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ImageWidth, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '2
        ary_x_I(0) = imgHeight ' [ImageLength]  Image Height
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ImageHeight, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '3
        ary_x_I(0) = imgBitDepth ' [BitsPerSample]  Bits Per Sample
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_BitsPerSample, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '4
        ary_x_I(0) = TIF_Compression_LZW ' [Compression]  Compression LZW  /  1 None, 2 Huffman, 3 Modified CCITT Group3 Facsimile (Fax), 4 Modified CCITT Group4 Facsimile (Fax), 5 LZW
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_Compression, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '5
        ' 1 is BlackIsZero, so for grayscale 0 is black and the highest value is white.
        ary_x_I(0) = 1 ' [PhotometricInterpretation]  Photometric Interpretation  /  0 White Is Zero, 1 Black Is Zero, 2 = RGB (3 values R,G,B for each pixel)
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '6
        ary_x_I(0) = 1 ' [FillOrder]_Fill Order  :  1 higher-order bit, 2 lower-order bit  :  Samples are added to data bytes left to right (ie. will be added to the higher-order bits)
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_FillOrder, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '7
        ary_x_I(0) = imgStripOffsets ' [StripOffsets]  Strip Offsets
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_StripOffsets, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '8
        ary_x_I(0) = 1 ' [SamplesPerPixel]  Samples Per Pixel  :   8 means Gray, 24 means AdrRGB
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '9
        ary_x_I(0) = imgHeight ' [RowsPerStrip]  Rows per Strip   :   of one Strip / How many rows in a stripe
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '10
        ary_x_I(0) = imgNumBytes ' [StripByteCounts]  Strip Byte Counts, use this function to count your total bytes
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_StripByteCounts, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '11
        ary_x_dRes(0) = imgDPIx ' [XResolution]  X Resolution
        TIF_BuildRationalFieldStr(strIMG_Header, TIF_FieldType_XResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '12
        ary_x_dRes(0) = imgDPIy ' [YResolution]  Y Resolution
        TIF_BuildRationalFieldStr(strIMG_Header, TIF_FieldType_YResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION + 8, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '13
        ary_x_I(0) = 2 ' [ResolutionUnit]  Resolution Unit  /  1 None,  2 inches,  3 centimeters
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '14
        ReDim ary_x_I(1)
        ary_x_I(0) = 0 : ary_x_I(1) = 1 ' [PageNumber]  Page Number
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_PageNumber, TIF_DataType_Short, ary_x_I, 0, 2, imgForceBigTIFF)
        TIF_BuildEndImageDirStr(strIMG_Header, 0&, imgForceBigTIFF)

        ' Both checks only show a message box; the header string is returned either way.
        If imgNumFields <> cntFields Then MsgBox("Fix your programming in TIF_BuildHeader_LZW, FieldCount does not match.")
        Dim chkTOTAL As Integer
        chkTOTAL = Len(strIMG_Header)
        If chkTOTAL <> imgStripOffsets Then MsgBox("Fix your programming in TIF_BuildHeader_LZW, Length/StripOffset does not match.")

        Return strIMG_Header
    End Function

    ''' <summary>
    ''' Header string for LZW-compressed 24-bit RGB stored as one strip of interleaved pixels. The
    ''' directory is followed by 128 padding bytes, so the data starts at 350.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW_24bitRGB_1Layer(ByVal imgWidth As Integer, ByVal imgHeight As Integer,
                                                      ByVal imgDPIx As Integer, ByVal imgDPIy As Integer,
                                                      ByVal imgBitDepth As Integer, ByVal imgNumBytes As Integer,
                                                      Optional ByVal lzwPredictor As Integer = 1) As String
        Dim imgNumFields As Integer = 16    'There is not extra field for each layer
        Dim cntFields As Integer = 0

        Const imgForceBigTIFF As Boolean = False
        Const imgDataTypeSize_RESOLUTION As Integer = 9
        Dim ary_x_I(0) As Integer
        Dim ary_x_dRes(0) As Integer, ary_x_dResDenom(0) As Integer
        ary_x_dResDenom(0) = 1

        ' 222 = 8 + 16 bytes of rationals + 2 + 16 × 12 + 4 for the 16 entries.
        Dim imgHEADERmain As Integer = 222          'This is about 222 bytes in length
        Const imgPaddingRequired As Integer = 128   '128-Byte padding between the IMAGEDESCRIPTIONS and the Data
        ' 222 + 128 = 350, the position where the compressed data must begin.
        Dim imgStripOffsets As Integer = imgHEADERmain + imgPaddingRequired
        Dim strLZWstream As Integer
        Dim strDATAstream As Integer
        strLZWstream = imgHEADERmain
        ' 222 rounds up to 224, the next multiple of 4, so both placeholder positions start on a
        ' 4-byte boundary.
        If strLZWstream Mod 4 <> 0 Then strLZWstream = strLZWstream + (4 - (strLZWstream Mod 4))
        strDATAstream = strLZWstream

        Dim imgCommentByteCount As Integer

        'This is a simplified header to store compressed data that has been compressed using LZW for a simple 24-bit RGB Image
        '  The Header created by this function is about 222 bytes in length

        Dim strIMG_Header As String = ""    'Build a string that will hold the 8-byte file header and all of the image directory data
        ' ------------------------------
        Dim strLzwCMPRESSED As String = ""
        Dim strRawDATA As String = ""
        ' ------------------------------
        TIF_BuildFileHeaderStr(strIMG_Header, imgForceBigTIFF, 8 + 8 + imgCommentByteCount)
        TIF_BuildBeginImageDirStr(strIMG_Header, imgNumFields, imgForceBigTIFF)
        'Stuff into the Header.
        '  This data will make up the 16 tags that will define this simple RGB image.
        '  This simple Header does NOT include the 8-bytes to use for the BitsPerSample (since BitsPerSample = 8 for all 3 layers).
        '  We will copy in the header and simply copy in the compressed data for LZW stream, R stream, G stream and B stream.

        ary_x_I(0) = imgWidth ' [ImageWidth]  Image Width
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ImageWidth, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '1
        ary_x_I(0) = imgHeight ' [ImageLength]  Image Height
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ImageHeight, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '2
        ' Count 1 keeps the value inside the entry. Three SHORT values would need 6 bytes outside
        ' it and would change the 222-byte layout.
        ary_x_I(0) = 8 ' [BitsPerSample]  Bits Per Sample :  The number of color channels of that vary independently will be determined by [SamplesPerPixel]
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_BitsPerSample, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '3
        ary_x_I(0) = TIF_Compression_LZW ' [Compression]  Compression LZW  /  1 None, 2 Huffman, 3 Modified CCITT Group3 Facsimile (Fax), 4 Modified CCITT Group4 Facsimile (Fax), 5 LZW
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_Compression, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '4
        ary_x_I(0) = 2 ' [PhotometricInterpretation]  Photometric Interpretation RGB  /  0 White Is Zero, 1 Black Is Zero, 2 = RGB (3 values R,G,B for each pixel)
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '5
        ary_x_I(0) = 1 ' [FillOrder]_Fill Order  :  1 higher-order bit, 2 lower-order bit  :  Samples are added to data bytes left to right (ie. will be added to the higher-order bits)
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_FillOrder, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '6
        ' Points past the padding, not at the end of the directory.
        ary_x_I(0) = imgStripOffsets ' [StripOffsets]  Strip Offsets
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_StripOffsets, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '7
        ary_x_I(0) = 3 ' [SamplesPerPixel]  Samples Per Pixel  :   8 means Gray, 24 means RGB
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '8
        ary_x_I(0) = imgHeight ' [RowsPerStrip]  Rows per Strip   :   of one Strip / How many rows in a stripe
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '9
        ary_x_I(0) = imgNumBytes ' [StripByteCounts]  Strip Byte Counts, use this function to count your total bytes
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_StripByteCounts, TIF_DataType_Long, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '10
        ary_x_dRes(0) = imgDPIx ' [XResolution]  X Resolution
        TIF_BuildRationalFieldStr(strIMG_Header, TIF_FieldType_XResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '11
        ary_x_dRes(0) = imgDPIy ' [YResolution]  Y Resolution
        TIF_BuildRationalFieldStr(strIMG_Header, TIF_FieldType_YResolution, TIF_DataType_Rational, ary_x_dRes, ary_x_dResDenom, imgDataTypeSize_RESOLUTION + 8, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '12
        ' 1 stores R, G and B together for each pixel, so the single strip holds all three
        ' channels.
        ary_x_I(0) = 1 ' [PlanarConfig]  Planar Configuration  /  The 3 color values can be saved into 1 composite image, or 3 separate images
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_PlanarConfig, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '13
        ary_x_I(0) = 2 ' [ResolutionUnit]  Resolution Unit  /  1 None,  2 inches,  3 centimeters
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '14
        ReDim ary_x_I(1)
        ary_x_I(0) = 0 : ary_x_I(1) = 1 ' [PageNumber]  Page Number
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_PageNumber, TIF_DataType_Short, ary_x_I, 0, 2, imgForceBigTIFF)
        cntFields = cntFields + 1   '15
        ' 1 means no prediction. 2 means horizontal differencing, which the data must already have
        ' had before LZW coding.
        ary_x_I(0) = lzwPredictor ' [Predictor]  Predictor
        TIF_BuildIntegerFieldStr(strIMG_Header, TIF_FieldType_Predictor, TIF_DataType_Short, ary_x_I, 0, 1, imgForceBigTIFF)
        cntFields = cntFields + 1   '16
        TIF_BuildEndImageDirStr(strIMG_Header, 0&, imgForceBigTIFF)

        If imgNumFields <> cntFields Then MsgBox("Fix your programming in TIF_BuildHeader_LZW, FieldCount does not match.")

        ' --- Add Padding Zeros to fill in the HEADER (or the area where the HEADER should go) ---
        strIMG_Header = strIMG_Header & New String(ChrW(0), imgPaddingRequired)
        ' -----------------------------------------------------------------------------------------

        ' --- Write File HEADER, AND also zeros out our placeholder LZW-compressed Stream ---
        TIF_BuildFileHeaderStr_WriteLargeData(strIMG_Header, strLzwCMPRESSED, strLZWstream)
        ' ----------------------------------------------------------------------------------

        ' --- Write File HEADER, AND also zeros out our placeholder RAW DATA stream ---
        TIF_BuildFileHeaderStr_WriteLargeData(strIMG_Header, strRawDATA, strDATAstream + 32)
        ' ----------------------------------------------------------------------------

        Dim chkTOTAL As Integer
        ' The directory plus 128 zero bytes should total 350. The placeholder writes at 224 and
        ' 224 + 32 = 256 fall inside that padding, so they must not make the string longer.
        chkTOTAL = Len(strIMG_Header)

        ' A mismatch means the data at StripOffsets 350 would not follow the header. Only a
        ' message is shown.
        If chkTOTAL <> imgHEADERmain + imgPaddingRequired Then MsgBox("Fix your programming in TIF_BuildHeader_LZW, Length/StripOffset does not match.")

        ' --- At this point we have a File Header for a 3-Comopnent 24-bit Image ---
        'ie. Used as an 8-bit Grayscale Image, an 8-bit PALETTE ImageData with a 24-Bit Palette
        '  This 3-Component 24-bit Image will use BitsPerSample 8,8,8
        ' --- And it utilizes Padding to Separate the Header and the Image Data ---
        Return strIMG_Header
    End Function
End Module
