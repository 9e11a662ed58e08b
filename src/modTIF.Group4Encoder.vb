Option Explicit On
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports System.Security

Partial Module modTIF

#Region "TIF Help"
    'litteral little-endian:
    '   byte ordering starts with the least significant BYTE
    '   as the first byte of the data and ends with the most
    '   significat BYTE of the data

#End Region

#Region "TIF Field Types"
#End Region

#Region "TIF Write File Functions"
    ''' <summary>
    ''' Writes the TIFF header: "II" (little-endian) when tifReverseBytes and "MM" (big-endian)
    ''' otherwise, then the number 42, then the first directory offset. Reserved zero bytes follow
    ''' the header, so the offset is 8 plus their count; 16 reserved bytes give offset 24.
    ''' </summary>
    Private Function TIFwrite_AddFileHeader(
    ByVal tifFileName As String,
    ByVal tifReverseBytes As Boolean,
    Optional ByVal tifFileHeaderReservedBytes As Integer = 0,
    Optional ByVal openFileNumber As Long = -1) As Boolean
        'writes the tiff file header (byte order, version 42 and the offset of the first directory)

        Dim fileNumber As Long

        ' Without an open handle the file is opened for output and closed with errors ignored,
        ' then reopened in binary mode. A passed handle is used as is and left open for its owner.
        If openFileNumber < 1 Then
            On Error Resume Next
            FileNum_OpenOUTPUT(tifFileName, fileNumber)
            FileNum_Close(fileNumber)
            On Error GoTo 0
            FileNum_OpenBINARY(tifFileName, fileNumber)
        Else
            fileNumber = openFileNumber
        End If

        Dim headerStr As String = ""
        If tifReverseBytes Then
            headerStr &= "II"
        Else
            headerStr &= "MM"
        End If
        headerStr &= TIF_2CharsFromLONG(42, tifReverseBytes)
        headerStr &= TIF_4CharsFromLONG(8 + tifFileHeaderReservedBytes, tifReverseBytes)
        headerStr &= New String(ChrW(0), tifFileHeaderReservedBytes)
        FileNum_Binary_PutString(fileNumber, 1, headerStr)
        ' Only a handle opened here is closed.
        If openFileNumber < 1 Then FileNum_Close(fileNumber)

        Return True
    End Function

    ''' <summary>
    ''' Appends a 12-byte directory entry (tag, type, count, offset) at the end of the file. The
    ''' rationals are written at tifOffsetForLargeData, each as a 4-byte numerator followed by a
    ''' 4-byte denominator.
    ''' </summary>
    Private Function TIFwrite_AddField_Rational(
    ByVal tifFileName As String,
    ByVal tifFieldType As Integer,
    ByVal tifFieldDataType As Integer,
    ByRef tifFieldDataNumeratorArray() As Integer,
    ByRef tifFieldDataDenominatorArray() As Integer,
    ByVal tifOffsetForLargeData As Integer,
    ByVal tifFieldDataCount As Integer,
    ByVal tifReverseBytes As Boolean,
    Optional ByVal openFileNumber As Long = -1) As Boolean
        'appends a rational field to the directory and writes its data at the large data offset

        Dim fileNumber As Long
        Dim fileSize, writePos As Long

        If openFileNumber < 1 Then
            ' The handler covers only the open; errors after the reset below go to the caller.
            On Error GoTo ErrorHandler
            FileNum_OpenBINARY(tifFileName, fileNumber)
            On Error GoTo 0
        Else
            fileNumber = openFileNumber
        End If

        fileSize = FileNum_GetFileSize(fileNumber)
        ' Positions are 1-based, so size + 1 is the first byte past the end.
        writePos = fileSize + 1

        Dim i As Integer
        Dim dataStr As String = ""
        Dim offsetStr, fieldStr As String
        For i = 0 To tifFieldDataCount - 1
            dataStr &= TIF_4CharsFromLONG(tifFieldDataNumeratorArray(i), tifReverseBytes)
            dataStr &= TIF_4CharsFromLONG(tifFieldDataDenominatorArray(i), tifReverseBytes)
        Next
        If Len(dataStr) Mod 4 <> 0 Then
            dataStr &= New String(ChrW(0), 4 - Len(dataStr) Mod 4)
        End If

        ' The caller passes a 1-based write position, and the offset stored in the entry is one
        ' less: the 0-based TIFF file offset of the same byte. Data written at position 25 is
        ' recorded as offset 24.
        offsetStr = TIF_4CharsFromLONG(tifOffsetForLargeData - 1, tifReverseBytes)
        fieldStr = ""
        fieldStr &= TIF_2CharsFromLONG(tifFieldType, tifReverseBytes)
        fieldStr &= TIF_2CharsFromLONG(tifFieldDataType, tifReverseBytes)
        fieldStr &= TIF_4CharsFromLONG(tifFieldDataCount, tifReverseBytes)
        fieldStr &= offsetStr

        FileNum_Binary_PutString(fileNumber, writePos, fieldStr)
        FileNum_Binary_PutString(fileNumber, tifOffsetForLargeData, dataStr)
        If openFileNumber < 1 Then FileNum_Close(fileNumber)

        Return True

ErrorHandler:
        If openFileNumber < 1 Then FileNum_Close(fileNumber)
        Return False
    End Function
#End Region

#Region "TIF Load File Functions"
    ''' <summary>
    ''' Reads valCount values of TIFF type valDataType at tifValueOffset. It returns the numbers
    ''' joined by ", ", or plain characters for ASCII and UNDEFINED. A passed handle is not closed.
    ''' </summary>
    Private Function TIFfile_ReadValue(
    ByVal tifFileName As String,
    ByVal tifValueOffset As Long,
    ByVal valDataType As Byte,
    ByVal valCount As Integer,
    ByVal tifReverseBytes As Boolean,
    Optional ByVal openFileNumber As Long = -1) As String
        'reads a tag field's value at the specified location
        'used for: tiff header AND tiff directory values

        Dim rtnString As String = ""
        Dim tempBytes(3) As Byte
        Dim numNum, denomNum As Integer
        Dim resNum As Double
        Dim fileNumber As Long
        Dim fieldBitLength As Integer
        Dim valDataTypeSize As Integer

        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(tifFileName, fileNumber)
        Else
            fileNumber = openFileNumber
        End If
        'test code start
        FileNum_Binary_GetBytes(fileNumber, tifValueOffset, -1, tempBytes)
        'test code end
        valDataTypeSize = TIF_GetDataTypeSize(valDataType)
        ' A negative count, or a value larger than the whole file, gives an empty string.
        If valCount < 0 OrElse CLng(valDataTypeSize) * valCount > FileNum_GetFileSize(fileNumber) Then
            If openFileNumber < 1 Then FileNum_Close(fileNumber)
            Return rtnString
        End If
        ' The total byte count is the type size times the count: a type of size 2 with count 3
        ' reads 6 bytes.
        ReDim tempBytes(valDataTypeSize * valCount - 1) 'NO OFFSET
        FileNum_Binary_GetBytes(fileNumber, tifValueOffset, -1, tempBytes)
        If openFileNumber < 1 Then FileNum_Close(fileNumber)

        For i As Integer = 0 To valCount - 1
            Select Case valDataType
                Case 1, 3, 4, 6, 8, 9
                    ' Types above 5 here are the signed types (SBYTE, SSHORT, SLONG) and pass
                    ' their width in bits. The unsigned BYTE, SHORT and LONG pass 0.
                    If valDataType > 5 Then
                        fieldBitLength = valDataTypeSize * 8
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    ' Big-endian bytes are right-aligned in the 4-byte buffer and little-endian
                    ' bytes left-aligned, with the rest left at zero. A SHORT stored as 01 02
                    ' becomes 00 00 01 02 for "MM" and 01 02 00 00 for "II".
                    For j As Integer = 0 To valDataTypeSize - 1
                        If Not tifReverseBytes Then
                            ValueAsBytes(4 - valDataTypeSize + j) = tempBytes(i * valDataTypeSize + j)
                        Else
                            ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                        End If
                    Next
                    numNum = TIF_4BytesToINT(ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), fieldBitLength, tifReverseBytes)
                    rtnString &= numNum & ", "
                ' ASCII and UNDEFINED bytes become one character each, with no separator.
                Case 2, 7
                    rtnString &= Chr(tempBytes(i * valDataTypeSize))
                ' RATIONAL and SRATIONAL take 8 bytes: the numerator in the first four and the
                ' denominator in the next four. Only SRATIONAL passes a 32-bit width.
                Case 5, 10 'FRACT32 
                    If valDataType > 5 Then
                        fieldBitLength = 32
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                    Next
                    numNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    ReDim ValueAsBytes(3)
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j + 4)
                    Next
                    denomNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    ' A zero denominator yields 0 rather than an infinite or NaN result. 300/1
                    ' gives 300.
                    If denomNum <> 0 Then
                        resNum = numNum / denomNum
                    Else
                        resNum = 0
                    End If
                    ' The Double is turned into text with the current culture, so its decimal
                    ' separator follows that culture.
                    rtnString &= resNum & ", "
                Case 11
                Case 12
            End Select
        Next
        ' Only one trailing NUL is removed, and only for ASCII. Numeric lists lose their trailing
        ' ", ", so a PageNumber of 0 and 1 reads "0, 1".
        If valDataType = 2 Then 'remove the null byte at the end of a string 

            If Right(rtnString, 1) = vbNullChar Then
                rtnString = Left(rtnString, Len(rtnString) - 1)
            End If
        Else
            If Right(rtnString, 2) = ", " Then
                rtnString = Left(rtnString, Len(rtnString) - 2)
            End If
        End If

        Return rtnString
    End Function
    ''' <summary>
    ''' Follows the same rules as TIFfile_ReadValue, but on a stream the caller owns and that is not
    ''' closed here. The stream's Position is moved to the value being read.
    ''' </summary>
    Private Function TIFstream_ReadValue(
    ByVal tifStream As System.IO.Stream,
    ByVal tifValueOffset As Long,
    ByVal valDataType As Byte,
    ByVal valCount As Integer,
    ByVal tifReverseBytes As Boolean) As String
        'reads a tag field's value at the specified location
        'used for: tiff header AND tiff directory values

        Dim rtnString As String = ""
        Dim tempBytes(3) As Byte
        Dim numNum, denomNum As Integer
        Dim resNum As Double
        Dim fieldBitLength As Integer
        Dim valDataTypeSize As Integer

        'test code start
        tifStream.Position = tifValueOffset
        tifStream.Read(tempBytes, 0, tempBytes.Length)
        'test code end
        valDataTypeSize = TIF_GetDataTypeSize(valDataType)
        ' The size is checked against the whole stream length.
        If valCount < 0 OrElse CLng(valDataTypeSize) * valCount > tifStream.Length Then
            Return rtnString
        End If
        ReDim tempBytes(valDataTypeSize * valCount - 1) 'NO OFFSET
        tifStream.Position = tifValueOffset
        tifStream.Read(tempBytes, 0, tempBytes.Length)

        For i As Integer = 0 To valCount - 1
            Select Case valDataType
                Case 1, 3, 4, 6, 8, 9
                    If valDataType > 5 Then
                        fieldBitLength = valDataTypeSize * 8
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    For j As Integer = 0 To valDataTypeSize - 1
                        If Not tifReverseBytes Then
                            ValueAsBytes(4 - valDataTypeSize + j) = tempBytes(i * valDataTypeSize + j)
                        Else
                            ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                        End If
                    Next
                    numNum = TIF_4BytesToINT(ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), fieldBitLength, tifReverseBytes)
                    rtnString &= numNum & ", "
                Case 2, 7
                    rtnString &= Chr(tempBytes(i * valDataTypeSize))
                Case 5, 10 'FRACT32 
                    If valDataType > 5 Then
                        fieldBitLength = 32
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                    Next
                    numNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    ReDim ValueAsBytes(3)
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j + 4)
                    Next
                    denomNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    If denomNum <> 0 Then
                        resNum = numNum / denomNum
                    Else
                        resNum = 0
                    End If
                    rtnString &= resNum & ", "
                Case 11
                Case 12
            End Select
        Next
        If valDataType = 2 Then 'remove the null byte at the end of a string 

            If Right(rtnString, 1) = vbNullChar Then
                rtnString = Left(rtnString, Len(rtnString) - 1)
            End If
        Else
            If Right(rtnString, 2) = ", " Then
                rtnString = Left(rtnString, Len(rtnString) - 2)
            End If
        End If

        Return rtnString
    End Function
    ''' <summary>
    ''' Opens and closes its own file on each call; otherwise it follows TIFfile_ReadValue.
    ''' </summary>
    Public Function TIFfile_ReadValueAsString(
    ByVal tifFileName As String,
    ByVal tifValueOffset As Long,
    ByVal valDataType As Byte,
    ByVal valCount As Integer,
    ByVal tifReverseBytes As Boolean) As String
        'reads a tag field's value at the specified location
        'used for: tiff header AND tiff directory values

        Dim tempBytes(3) As Byte
        Dim numNum, denomNum As Integer
        Dim resNum As Double
        Dim fileNumber As Long
        Dim fieldBitLength As Integer
        Dim valDataTypeSize As Integer

        FileNum_OpenBINARY_ReadOnly(tifFileName, fileNumber)
        'test code start
        FileNum_Binary_GetBytes(fileNumber, tifValueOffset, -1, tempBytes)
        'test code end
        valDataTypeSize = TIF_GetDataTypeSize(valDataType)
        ' A type whose size comes back as 0 returns this fixed text instead of an empty string.
        If valDataTypeSize = 0 Then Return "No Value (0 bytes)"
        If valCount < 0 OrElse CLng(valDataTypeSize) * valCount > FileNum_GetFileSize(fileNumber) Then
            FileNum_Close(fileNumber)
            Return ""
        End If
        ReDim tempBytes(valDataTypeSize * valCount - 1) 'NO OFFSET
        FileNum_Binary_GetBytes(fileNumber, tifValueOffset, -1, tempBytes)
        FileNum_Close(fileNumber)

        Dim sb As New System.Text.StringBuilder
        Dim retStr As String
        For i As Integer = 0 To valCount - 1
            Select Case valDataType
                Case 1, 3, 4, 6, 8, 9
                    If valDataType > 5 Then
                        fieldBitLength = valDataTypeSize * 8
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    For j As Integer = 0 To valDataTypeSize - 1
                        If Not tifReverseBytes Then
                            ValueAsBytes(4 - valDataTypeSize + j) = tempBytes(i * valDataTypeSize + j)
                        Else
                            ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                        End If
                    Next
                    numNum = TIF_4BytesToINT(ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), fieldBitLength, tifReverseBytes)
                    sb.Append(numNum & ", ")
                Case 2, 7
                    sb.Append(Chr(tempBytes(i * valDataTypeSize)))
                Case 5, 10 'FRACT32 
                    If valDataType > 5 Then
                        fieldBitLength = 32
                    Else
                        fieldBitLength = 0
                    End If
                    Dim ValueAsBytes(3) As Byte
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j)
                    Next
                    numNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    ReDim ValueAsBytes(3)
                    For j As Integer = 0 To 3
                        ValueAsBytes(j) = tempBytes(i * valDataTypeSize + j + 4)
                    Next
                    denomNum = TIF_4BytesToINT( _
                    ValueAsBytes(0), ValueAsBytes(1), ValueAsBytes(2), ValueAsBytes(3), _
                    fieldBitLength, _
                    tifReverseBytes)
                    If denomNum <> 0 Then
                        resNum = numNum / denomNum
                    Else
                        resNum = 0
                    End If
                    sb.Append(resNum & ", ")
                Case 11
                Case 12
            End Select
        Next
        retStr = sb.ToString


        If valDataType = 2 Then 'remove the null byte at the end of a string 

            If Right(retStr, 1) = vbNullChar Then
                retStr = Left(retStr, Len(retStr) - 1)
            End If
        Else
            If Right(retStr, 2) = ", " Then
                retStr = Left(retStr, Len(retStr) - 2)
            End If
        End If

        Return retStr
    End Function
    ''' <summary>
    ''' Re-encodes image data as JPEG using Image.Save with its default encoder settings. jpgBytes
    ''' is resized to exactly jpgByteCount bytes.
    ''' </summary>
    Public Function LZWbytes_to_JPEGbytes(
    ByRef lzwBytes() As Byte,
    ByVal lzwByteCount As Integer,
    ByVal lzwWidth As Integer,
    ByVal lzwHeight As Integer,
    ByVal lzwBitDepth As Integer,
    ByRef jpgBytes() As Byte,
    ByRef jpgByteCount As Integer) As Boolean
        'For use with JPG compression

        Dim tmpTifHeader As String = TIF_BuildFileHeaderStr_LZW_8bitGray(lzwWidth, lzwHeight, 0, 0, lzwBitDepth, lzwByteCount)
        Dim tifHeaderLen As Integer = Len(tmpTifHeader)
        Dim tmpTifBytes(lzwByteCount + tifHeaderLen - 1) As Byte
        For i As Integer = 0 To tifHeaderLen - 1
            tmpTifBytes(i) = Asc(Mid(tmpTifHeader, i + 1, 1))
        Next
        Array.Copy(lzwBytes, 0, tmpTifBytes, tifHeaderLen, lzwByteCount)

        Dim memStream As MemoryStream = Nothing
        Dim img As System.Drawing.Image = Nothing
        Try
            If lzwBytes.GetUpperBound(0) > 0 Then
                memStream = New MemoryStream(tmpTifBytes)
                img = System.Drawing.Image.FromStream(memStream)
            Else
                img = Nothing
            End If
        Catch ex As Exception
            img = Nothing
            Return False
        End Try

        Dim msJPEG As New MemoryStream()
        img.Save(msJPEG, System.Drawing.Imaging.ImageFormat.Jpeg)
        msJPEG.Position = 0
        jpgByteCount = msJPEG.Length
        ReDim jpgBytes(msJPEG.Length - 1)
        msJPEG.Read(jpgBytes, 0, jpgBytes.Length)

        msJPEG.Close()
        msJPEG.Dispose()

        memStream.Close()
        memStream.Dispose()
        img.Dispose()

        Return True

    End Function
#End Region

#Region "TIF Build String Functions"
    ''' <summary>
    ''' Builds a big-endian ("MM") single-strip LZW header: Compression 5, BlackIsZero, resolution
    ''' in inches, page 0 of 1.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW(
     ByVal imgWidth As Integer,
     ByVal imgHeight As Integer,
     ByVal imgDPIx As Integer,
     ByVal imgDPIy As Integer,
     ByVal imgBitDepth As Integer,
    ByVal imgNumBytes As Integer,
    Optional ByVal imgCOMMENT As String = "") As String

        Dim numFields As Integer
        If imgCOMMENT <> "" Then
            numFields = 15
        Else
            numFields = 14
        End If

        Dim tifReverseBytes As Boolean = False 'use MM method
        ' Out-of-line values are stacked from fieldIndex. XResolution goes at 9, YResolution 8
        ' bytes later at 17, and the description at 25, since each rational takes 8 bytes.
        Dim fieldIndex As Integer = 9 'used to stack field data (4 bytes each) following image directory structure
        'Constant HEADER INFO:
        Dim intArray(0) As Integer
        Dim lonArray(0) As Integer
        Dim denomArray(0) As Integer
        ' DPI values are written as DPI/1.
        denomArray(0) = 1  'not used but required for ratio functions.

        'Number of Bytes From Beginning of Image to the Start Offset for the Image Data:
        Dim imgByteOffset As Integer = 198 'data starting  - This help determine where to paste the compressed image data

        Dim baseOffset1 As Integer
        Dim tmpStr As String = ""

        'Build File with Header Directory + Field Structures:
        TIF_BuildFileHeaderStr(tmpStr, tifReverseBytes, 16 + baseOffset1)
        TIF_BuildBeginImageDirStr(tmpStr, numFields, tifReverseBytes)


        intArray(0) = imgWidth
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_ImageWidth, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = imgHeight
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_ImageHeight, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = imgBitDepth
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_BitsPerSample, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = TIF_Compression_LZW
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_Compression, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_PhotoInterpret, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_FillOrder, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")


        If Len(imgCOMMENT) > 0 Then
            TIF_BuildStringFieldStr(tmpStr, TIF_FieldType_ImageDescription, imgCOMMENT, fieldIndex + 16, tifReverseBytes)
        End If

        intArray(0) = imgByteOffset
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_StripOffsets, TIF_DataType_Long, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = 1
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_SamplesPerPixel, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = imgHeight
        ' RowsPerStrip equals the height, so the whole image is one strip of imgNumBytes bytes.
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_RowsPerStrip, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        intArray(0) = imgNumBytes
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_StripByteCounts, TIF_DataType_Long, intArray, 0, 1, tifReverseBytes, "")

        'DPI LOCATION
        lonArray(0) = imgDPIx
        TIF_BuildRationalFieldStr(tmpStr, TIF_FieldType_XResolution, TIF_DataType_Rational, lonArray, denomArray, fieldIndex, 1, tifReverseBytes)
        lonArray(0) = imgDPIy
        TIF_BuildRationalFieldStr(tmpStr, TIF_FieldType_YResolution, TIF_DataType_Rational, lonArray, denomArray, fieldIndex + 8, 1, tifReverseBytes)
        intArray(0) = 2
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_ResolutionUnit, TIF_DataType_Short, intArray, 0, 1, tifReverseBytes, "")
        Dim intArray2(1) As Integer
        intArray2(0) = 0
        intArray2(1) = 1
        TIF_BuildIntegerFieldStr(tmpStr, TIF_FieldType_PageNumber, TIF_DataType_Short, intArray2, 0, 2, tifReverseBytes, "")
        TIF_BuildEndImageDirStr(tmpStr, 0, tifReverseBytes)

        Return tmpStr

    End Function

#End Region


#Region "CCITT GROUP4 Compression Functions"
    'Just a few notes on G4 compression per the tiff spec:

    '### Group 4 is based on a 2-dimensional encoding system.
    '### Called “modified READ” (relative element address designate)
    '### Compares the difference between the current row and the reference row.
    '### The current line is encoded according to these differences, instead of running continuously.
    '### Encoding is accomplished by comparing the position of the pixel that starts and ends each run.
    '#####################

    'The reference line of the first row is an imaginary all white line.
    'After that, the reference line is simply the previous row.


    ''' <summary>
    ''' Decodes the data at each test size and takes the first one whose decoded width matches and
    ''' whose decoded height is one less than the second size's height. Otherwise it falls back to a
    ''' size whose width matched, and to testSize2 when neither matched. The result goes in retSize.
    ''' </summary>
    Public Function CCITT_TestForCorrectG4Size(ByRef g42dBytes() As Byte, reverseBits As Boolean, testSize1 As Size, testSize2 As Size, ByRef retSize As Size) As Integer
        'In version 1.1 (brought over from PDFtoImage), a 2002x2580 image was submitted that passed testing for 2400x1980 but had a height of 2576
        'Also some other images with an arbitrary, undetected width of +2 compared to the actual width also passed by the old test procedure.
        'In order to test for regularly sized images (400,150,200,300 DPI letter sized, and 600 DPI for Legal sized paper)
        'And it addition, not needing to worry about non-compliant often non-square image sizes that aren't multiples of 200x200 or 100x100 pixels

        Dim knownWidth1 As Integer = testSize1.Width
        Dim knownHeight1 As Integer = testSize1.Height

        Dim knownWidth2 As Integer = testSize2.Width
        Dim knownHeight2 As Integer = testSize2.Height

        Dim retSize1 As Size = CCITT_GetDecodedImageSize(g42dBytes, knownWidth1, knownHeight2, reverseBits)

        If retSize1.Width = knownWidth1 And retSize1.Height = knownHeight2 - 1 Then
            'Proper conversion! - use it and check for next page 
            retSize = testSize1
        Else
            ' The second size is tried only when the first did not match exactly.
            Dim retSize2 As Size = CCITT_GetDecodedImageSize(g42dBytes, knownWidth2, knownHeight2, reverseBits)
            If retSize2.Width = knownWidth2 And retSize2.Height = knownHeight2 - 1 Then
                'Proper conversion! - use it and check for next page 
                retSize = testSize2
            Else
                'The decoded size matches neither test size,
                'Which will happen if the images are not multiples of 8,
                'Or it can mean that there was a non-standard image size supplied.
                If retSize1.Width = knownWidth1 Then
                    'Wrong height but the width matches the first size
                    retSize = testSize1
                ElseIf retSize2.Width = knownWidth2 Then
                    'Wrong height but the width matches the second size
                    retSize = testSize2
                Else
                    'Let's at least make a guess at what the general image width is
                    retSize = testSize2
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Unpacks one raster row, starting at imgDataStartPos, into arrayBits after resizing it to
    ''' imgWidth and clearing it.
    ''' </summary>
    Public Sub CCITT_RasterBytes1bitToGroup4_GetRasterBitsFromRasterRow(ByRef imgData() As Byte, imgWidth As Integer, imgDataStartPos As Integer, ByRef arrayBits As BitArray)
        Dim inumBytesPerRow As Integer = imgWidth \ 8
        Dim dnumBytesPerRow As Double = imgWidth / 8
        ' Bytes per row are rounded up. A width of 1700 gives 212.5, so 213 bytes, and the 4 spare
        ' bits of the last byte are ignored.
        If dnumBytesPerRow > inumBytesPerRow Then inumBytesPerRow += 1

        Dim numBitsSet As Integer = 0
        arrayBits.Length = imgWidth
        arrayBits.SetAll(False)

        For j As Integer = 0 To inumBytesPerRow - 1
            ' Bits are read most significant first, so bit 7 of the first byte is pixel 0.
            For k As Integer = 7 To 0 Step -1
                If numBitsSet >= arrayBits.Length Then Exit For
                If (imgData(imgDataStartPos + j) And CByte(2 ^ k)) = 2 ^ k Then
                    arrayBits.Set(numBitsSet, True)
                End If
                numBitsSet += 1
            Next
        Next

        Return

    End Sub
    ''' <summary>
    ''' Encodes one row in two-dimensional Group 4 modes against prevRowBits. False bits are white
    ''' and True bits are black.
    ''' </summary>
    Public Sub CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow3(currRowBits As BitArray, prevRowBits As BitArray, imgWidth As Integer, ByRef retRowBitsG4 As BitArray, ByRef retNumG4bits As Integer, isFirstRow As Boolean)
        retRowBitsG4 = New BitArray(currRowBits.Length)
        Dim dNumEncodedBits As Integer = 0
        Dim nextBit As Boolean = False
        Dim lonValue As Long
        Dim intValueLen As Integer
        Dim strValue As String = ""

        ' For the first row the reference line is reset to all white (False).
        If isFirstRow Then
            prevRowBits.Length = imgWidth
            prevRowBits.SetAll(False)
        End If

        If currRowBits.Length <> imgWidth OrElse prevRowBits.Length <> imgWidth Then imgWidth = imgWidth


        ' -1 is the imaginary a0 just before the first pixel. The row starts as white, with
        ' nextBit False.
        Dim rowStartA0 As Integer = -1
        Dim nextColorChangeA1 As Integer = -1
        Dim nextB1 As Integer = -1
        Dim nextColorChangeA2 As Integer = -1
        Dim nextB2 As Integer = -1
        Dim strRunLen As String = ""
        Dim prevA0RunLen As Integer = 0
        Dim nextA1RunLen As Integer = 0
        Dim isCurrentBit0 As Boolean = True

        Do
            'Find A0 - start of the run

            If rowStartA0 = -1 Then
                If prevRowBits(0) Then
                    'If previous reference row starts with a 1 then find first 1 value at x >= 1
                End If
            End If
            'Find A1 - 
            'A1 is the next color change on the current row following A0
            ' If the run at A0 goes to the end of the row 
            ' Then set A1 at the position of the end of the row 
            nextColorChangeA1 = BitArray_Instr(rowStartA0 + 1, currRowBits, Not nextBit, isCurrentBit0)
            ' BitArray_Instr gives -1 when it finds nothing. With no change left on the current
            ' row, a1 sits at the row end so the final run closes there.
            If nextColorChangeA1 = -1 Then
                nextColorChangeA1 = imgWidth
                nextB1 = imgWidth + 1
            End If
            'Find the next color change on the reference row after A0, and the color change following it:
            nextColorChangeA2 = BitArray_Instr(rowStartA0 + 1, prevRowBits, Not nextBit, isCurrentBit0)
            nextB2 = BitArray_Instr(nextColorChangeA2 + 1, prevRowBits, nextBit, isCurrentBit0)
            ' With no change on the reference row, b1 is the row end and b2 is one past it. Pass
            ' mode then cannot be chosen, and a vertical code can close the row.
            If nextColorChangeA2 = -1 Then
                nextColorChangeA2 = imgWidth
                nextB2 = imgWidth + 1
            End If
            ' A missing b2 is placed at the row end.
            If nextB2 = -1 Then nextB2 = imgWidth
            Dim currRowDeterminBitSet As Boolean
            Dim codeAlreadyDetermined As Boolean

            currRowDeterminBitSet = False
            codeAlreadyDetermined = False 'Will set it true if a vertical code is found and used.

            ' nextColorChangeA2 holds b1, the first change on the reference row after a0, and
            ' nextB2 holds b2, the change after that. Pass mode is used when b2 lies left of a1.
            If nextB2 < nextColorChangeA1 Then
                'If b2 is left of a1 then it's pass through
                currRowDeterminBitSet = True
            Else
                'Else If Abs(a1 – b1) <= 3 then vertical code
                If Math.Abs(nextColorChangeA1 - nextColorChangeA2) <= 3 Then
                    codeAlreadyDetermined = True
                    Select Case nextColorChangeA1 - nextColorChangeA2
                        Case -3
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL3, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VL3)
                        Case -2
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL2, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VL2)
                        Case -1
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL1, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VL1)
                        Case 0
                            BitArray_SetBitsByString(retRowBitsG4, "1", dNumEncodedBits)
                            dNumEncodedBits += Len("1")
                        Case 1
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR1, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VR1)
                        Case 2
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR2, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VR2)
                        Case 3
                            BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR3, dNumEncodedBits)
                            dNumEncodedBits += Len(CCITT_Group4code_VR3)
                    End Select
                End If
            End If
            If currRowDeterminBitSet Then
                'Record the pass code to G4 bits:
                BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_Pass, dNumEncodedBits)
                dNumEncodedBits += Len(CCITT_Group4code_Pass)
                ' Pass mode moves a0 to b2 without changing the colour.
                rowStartA0 = nextB2
            ElseIf codeAlreadyDetermined Then
                'Go to next position after the a1 position
                nextBit = Not nextBit
                rowStartA0 = nextColorChangeA1
            Else
                'Record the Horizontal Code's Prefix Code: 001
                'Find the length of this horizontal run and append the length to the runstring
                'Then append the next run's length to the end as well

                prevA0RunLen = nextColorChangeA1 - rowStartA0
                ' a0 starts at the imaginary position -1, so the first run is counted from pixel
                ' 0. With a1 = 5 the run is 5 - (-1) - 1 = 5 pixels.
                If rowStartA0 = -1 Then prevA0RunLen -= 1

                'Find the value of the a2 position: the end of the next bit run after a1
                nextB1 = BitArray_Instr(nextColorChangeA1 + 1, currRowBits, nextBit, isCurrentBit0)
                If nextB1 = -1 Then nextB1 = imgWidth
                'Then find the length of the run from a1 to a2
                nextA1RunLen = nextB1 - nextColorChangeA1

                'Record the Horizontal Code's Prefix Code: 001
                BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_Horz, dNumEncodedBits)
                dNumEncodedBits += Len(CCITT_Group4code_Horz)

                'Record a0 - a1 RunLength Code:
                strRunLen = CCITT_GetHuffmanRunLengthCode(prevA0RunLen, nextBit, "")
                BitArray_SetBitsByString(retRowBitsG4, strRunLen, dNumEncodedBits)
                dNumEncodedBits += Len(strRunLen)

                'Then record the RunLength for a1-a2
                nextBit = Not nextBit
                'Record a1 - a2 RunLength Code:
                strRunLen = CCITT_GetHuffmanRunLengthCode(nextA1RunLen, nextBit, "")
                BitArray_SetBitsByString(retRowBitsG4, strRunLen, dNumEncodedBits)
                dNumEncodedBits += Len(strRunLen)


                'Make a2 the a0 for the next run(s)
                nextBit = Not nextBit
                rowStartA0 = nextB1
            End If

            ' The row is finished once a0 reaches or passes the last column.
            If rowStartA0 >= imgWidth Then Exit Do

        Loop

        ' Only this many bits of retRowBitsG4 are valid. The array is sized to the row width and
        ' the rest of it is unused.
        retNumG4bits = dNumEncodedBits

        Return

    End Sub

    ''' <summary>
    ''' Packs a 1-bit raster into a Group 4 stream, one byte-aligned row after another. The stride
    ''' is width / 8 rounded up, with no extra row padding.
    ''' </summary>
    Public Function CCITT_RasterBytes1bitToGroup4(ByRef imgData() As Byte, imgWidth As Integer, imgHeight As Integer, rowsPaddedToBits As Integer, ByRef retG4bytes() As Byte, Optional includeEOFB As Boolean = True) As Boolean
        'Each row of imgData is expected to start on a byte boundary
        Dim inumBytesPerRow As Integer = imgWidth \ 8
        Dim dnumBytesPerRow As Double = imgWidth / 8
        If dnumBytesPerRow > inumBytesPerRow Then inumBytesPerRow += 1

        'must start with reference line of all white bits
        '(not the first black bit until we reach it)
        Dim referenceLine As New BitArray(imgWidth)
        referenceLine.SetAll(False)
        Dim arrayBits As New BitArray(imgWidth)
        Dim encodedRowBits As BitArray = Nothing
        Dim numEncodedBits As Integer = 0

        ' Capacity starts at one bit per input byte and grows in 1000-bit steps.
        Dim codeBits As New BitArray(imgData.Length) 'start with 1 bit per data byte, can extend later
        Dim numCodeBitsSet As Integer = 0
        Dim numCurrRowBitsSet As Integer = 0
        Dim numBytesSetInAllowedLen As Integer = 0
        Dim rowBitsG4 As String = ""

        'The k (K-Factor) value is 0 for Group4: every row is coded two dimensionally.
        'End-Of-Facsimile Block (EOFB) code at the end of image.

        For i As Integer = 0 To imgHeight - 1
            'Get the next row of bits: These will be the reference row for the subsequent compression run
            CCITT_RasterBytes1bitToGroup4_GetRasterBitsFromRasterRow(imgData, imgWidth, numBytesSetInAllowedLen, arrayBits)
            CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow3(arrayBits, referenceLine, imgWidth, encodedRowBits, numEncodedBits, (i = 0))

            If codeBits.Length < numCodeBitsSet + numEncodedBits - 1 Then codeBits.Length += 1000
            BitArray_SetBits(codeBits, encodedRowBits, numCodeBitsSet, numEncodedBits)
            numCodeBitsSet += numEncodedBits


            ' The row just encoded becomes the reference line for the next row.
            referenceLine.Length = arrayBits.Length
            BitArray_SetBits(referenceLine, arrayBits, 0, -1)

            numBytesSetInAllowedLen += inumBytesPerRow
        Next

        If includeEOFB Then
            ' EOFB is two 12-bit EOL codes, 24 bits in all.
            Dim EOFB As String = "000000000001000000000001"
            BitArray_SetBitsByString(codeBits, EOFB, numCodeBitsSet)
            numCodeBitsSet += Len(EOFB)
        End If
        'convert the codeBits into a byte array for exporting (with necessary byte padding)
        BitArray_ConvertToByteArray(codeBits, numCodeBitsSet, retG4bytes)

        Return True

    End Function
#End Region

End Module
