Imports System
Imports System.IO
Module modJPG

#Region "Constants"
    Private Const JPG_StartOfCodeStream As Byte = &H4F       'This is a byte stream
    'These constants identify the start of variable length chunks
    Private Const JPG_StartOfFrame As Byte = &HC0            'indicates that this is a baseline DCT-based JPG;
    Private Const JPG_StartOfFrameES As Byte = &HC1          'indicates that this is not a baseline DCT-based JPG; BITMAP PARAMETERS
    Private Const JPG_StartOfFrameP As Byte = &HC2           'indicates that this is a progressive DCT-based JPG
    Private Const JPG_StartOfFrameL As Byte = &HC3           'indicates that this is a lossless DCT
    Private Const JPG_DefHuffmanTable As Byte = &HC4         'defines the Huffman table for this image
    Private Const JPG_StartOfFrameDS As Byte = &HC5          'start of frame (differential sequential)
    Private Const JPG_StartOfFrameDP As Byte = &HC6          'start of frame (differential progressive)
    Private Const JPG_StartOfFrameDL As Byte = &HC7          'start of frame (differential lossless)
    Private Const JPG_Reserved As Byte = &HC8
    Private Const JPG_StartOfFrameESA As Byte = &HC9         'start of frame (extended, arithmetic)
    Private Const JPG_StartOfFramePA As Byte = &HCA          'start of frame (progressive, arithmetic)
    Private Const JPG_StartOfFrameLA As Byte = &HCB          'start of frame (lossless, arithmetic)
    Private Const JPG_DefArithmetic As Byte = &HCC           'define arithmetic coding conditions
    Private Const JPG_StartOfFrameDSA As Byte = &HCD         'start of frame (differential sequential, arithmetic)
    Private Const JPG_StartOfFrameDPA As Byte = &HCE         'start of frame (differential progressive, arithmetic)
    Private Const JPG_StartOfFrameDLA As Byte = &HCF         'start of frame (differential lossless, arithmetic)
    'Specific tags such as images, scans, end of images, etc. 
    Private Const JPG_StartOfImage As Byte = &HD8           'beginning of this image
    Private Const JPG_EndOfImage As Byte = &HD9             'end of this image
    Private Const JPG_StartOfScan As Byte = &HDA            'start of scan
    Private Const JPG_DefQuantTable As Byte = &HDB          'defines the quantization table for this image
    Private Const JPG_DefNumLines As Byte = &HDC            'defines the number of lines in this image
    Private Const JPG_DefRestartInterval As Byte = &HDD     'defines the Restart Interval
    Private Const JPG_DefHierarchialProg As Byte = &HDE     'defines the Hierarchial Progression
    Private Const JPG_ExpandRefComps As Byte = &HDF         'expand reference components
    Private Const JPG_APP0 As Byte = &HE0                   'application data for JFIF or Thumbnail Images
    Private Const JPG_APP1 As Byte = &HE1                   'application data for EXIF
    Private Const JPG_APP2 As Byte = &HE2                   'application data for ICC
    Private Const JPG_APP3 As Byte = &HE3                   'application data (not spec. defined)
    Private Const JPG_APP4 As Byte = &HE4                   'application data (not spec. defined)
    Private Const JPG_APP5 As Byte = &HE5                   'application data (not spec. defined)
    Private Const JPG_APP6 As Byte = &HE6                   'application data (not spec. defined)
    Private Const JPG_APP7 As Byte = &HE7                   'application data (not spec. defined)
    Private Const JPG_APP8 As Byte = &HE8                   'application data (not spec. defined)
    Private Const JPG_APP9 As Byte = &HE9                   'application data (not spec. defined)
    Private Const JPG_APPA As Byte = &HEA                   'application data (not spec. defined)
    Private Const JPG_APPB As Byte = &HEB                   'application data (not spec. defined)
    Private Const JPG_APPC As Byte = &HEC                   'application data (not spec. defined)
    Private Const JPG_APPD As Byte = &HED                   'application data (not spec. defined)
    Private Const JPG_APPE As Byte = &HEE                   'application data (not spec. defined)
    Private Const JPG_APPF As Byte = &HEF                   'application data (not spec. defined)
    Private Const JPG_Comment As Byte = &HFE                'comment
#End Region


#Region "GetJPGinfo"

    ''' <summary>
    ''' Reads a start-of-frame chunk, laid out from its marker: bytes 0-1 marker, 2-3 length, 4
    ''' sample precision, 5-6 height, 7-8 width, 9 component count. The array must reach index 9 or
    ''' an index error is raised.
    ''' </summary>
    Private Sub JPG_GetStartOfFrameInfo(ByRef jpgChunkBytes() As Byte, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgBitsPerSample As Integer, ByRef jpgSamplesPerPixel As Integer)
        jpgBitsPerSample = jpgChunkBytes(4)
        ' Height comes before width in this chunk; each is a big-endian 16-bit value, so bytes 01
        ' 2C give 300.
        jpgHeight = JPG_4BytesToLONG(0, 0, jpgChunkBytes(5), jpgChunkBytes(6))
        jpgWidth = JPG_4BytesToLONG(0, 0, jpgChunkBytes(7), jpgChunkBytes(8))
        jpgSamplesPerPixel = jpgChunkBytes(9)
    End Sub

    ''' <summary>
    ''' Tests whether an APP2 chunk carries an ICC profile tag and, if so, returns this chunk's
    ''' sequence number and the total chunk count; the profile bytes themselves are not copied.
    ''' </summary>
    Private Sub JPG_GetAPP2Info(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer)
        iccProfilePresent = False
        Dim sICCtest As String = ""
        Dim lngTEMP2 As Integer
        Dim lngEndLoop As Integer
        lngEndLoop = 14
        ' Bytes 4 to 14 hold the 11 characters of the tag; a chunk shorter than 15 bytes cuts the
        ' loop to its last index, so the loop stays in bounds and the text simply fails to match.
        If (jpgChunkBytes.Length - 4) < 11 Then lngEndLoop = jpgChunkBytes.Length - 1
        For lngTEMP2 = 4 To lngEndLoop
            sICCtest = sICCtest & Chr(jpgChunkBytes(lngTEMP2))
        Next
        If sICCtest = "ICC_PROFILE" Then
            iccProfilePresent = True
            ' Byte 15 is the null after the tag, so byte 16 is this chunk's number and byte 17 the
            ' count of chunks making up the profile.
            iccChunkNum = jpgChunkBytes(16)
            iccTotalChunks = jpgChunkBytes(17)
        End If
    End Sub
    ''' <summary>
    ''' Same tag test as JPG_GetAPP2Info, but it also copies the profile payload that follows the
    ''' two counters into iccBytes, resizing it to fit.
    ''' </summary>
    Private Sub JPG_GetAPP2Info_ICCdata(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer, ByRef iccBytes() As Byte, ByRef iccByteCount As Integer)
        'if there is an ICC profile, this retrieves the data
        iccProfilePresent = False
        Dim sICCtest As String = ""
        Dim lngTEMP2 As Integer
        Dim lngEndLoop As Integer
        lngEndLoop = 14
        If (jpgChunkBytes.Length - 4) < 11 Then lngEndLoop = jpgChunkBytes.Length - 1
        For lngTEMP2 = 4 To lngEndLoop
            sICCtest = sICCtest & Chr(jpgChunkBytes(lngTEMP2))
        Next
        If sICCtest = "ICC_PROFILE" Then
            iccProfilePresent = True
            iccChunkNum = jpgChunkBytes(16)
            iccTotalChunks = jpgChunkBytes(17)
            ' The payload starts at index 18, after marker (2), length (2), tag with null (12) and
            ' the two counters; a 100-byte chunk gives 82 profile bytes.
            iccByteCount = jpgChunkBytes.Length - 18
            ReDim iccBytes(iccByteCount - 1)
            Array.Copy(jpgChunkBytes, 18, iccBytes, 0, iccByteCount)
        End If
    End Sub

    ''' <summary>
    ''' Takes the pixel density from a JFIF APP0 chunk; any APP0 without the five bytes "JFIF" plus
    ''' null yields 0 for both axes.
    ''' </summary>
    Private Sub JPG_GetAPP0Info(ByRef jpgChunkBytes() As Byte, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer)
        If Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8)) <> "JFIF" & vbNullChar Then
            jpgDPIx = 0
            jpgDPIy = 0
            Exit Sub
        End If
        ' Byte 11 is the density unit, bytes 12-13 and 14-15 the horizontal and vertical
        ' densities, each big-endian.
        Dim jpgDPIType As Integer = jpgChunkBytes(11)
        Dim jpgTEMPx As Integer = JPG_4BytesToLONG(0, 0, jpgChunkBytes(12), jpgChunkBytes(13))
        Dim jpgTEMPy As Integer = JPG_4BytesToLONG(0, 0, jpgChunkBytes(14), jpgChunkBytes(15))
        ' Unit 2 means dots per centimetre and is scaled to inches: 118 per cm times 2.54 rounds
        ' to 300. Units 0 and 1 are returned unchanged.
        If jpgDPIType = 2 Then
            jpgDPIx = CInt(jpgTEMPx * 2.53999998)
            jpgDPIy = CInt(jpgTEMPy * 2.53999998)
        Else
            jpgDPIx = jpgTEMPx
            jpgDPIy = jpgTEMPy
        End If
    End Sub

    ''' <summary>
    ''' Reads the orientation from an Exif APP1 chunk; when the header is not "Exif" plus null, the
    ''' flag is left as the caller passed it.
    ''' </summary>
    Private Sub JPG_GetAPP1Info(ByRef jpgChunkBytes() As Byte, ByRef jpgOrientationFlag As Integer)
        If Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8)) <> "Exif" & vbNullChar Then Exit Sub
        ' The TIFF data begins at index 10, after the Exif header and its padding byte; the stream
        ' is opened there so that offset 0 in it is the start of the TIFF header.
        Dim tempStream As New MemoryStream(jpgChunkBytes, 10, jpgChunkBytes.Length - 10)
        tempStream.Position = 0
        Dim tempIFDoffsets(0) As Long
        Dim tempIFDcount As Integer = 0
        ' Only the first image directory is requested; when none is found, the flag is left
        ' untouched.
        TIFstream_GetImageOffsetArray(tempStream, tempIFDoffsets, tempStream.Length, tempIFDcount, 0, 1)
        If tempIFDcount > 0 Then
            TIFstream_GetImageInfo(tempStream, tempIFDoffsets(0), 0, 0, 0, 0, 0, "", jpgOrientationFlag)
            jpgOrientationFlag = jpgOrientationFlag
        End If
    End Sub

    ''' <summary>
    ''' Walks the chunk chain of a JPEG held in a stream, starting at a zero-based jpgOffset, and
    ''' gathers size, density, bit depth and whether an ICC profile is present. It returns False,
    ''' with the numeric outputs zeroed, when the start marker is missing, the chain runs past the
    ''' stream's end, or any runtime error occurs.
    ''' </summary>
    Public Function JPGstream_GetImageInfo(jpgStream As IO.Stream, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer, ByRef jpgBitsPerPixel As Integer, ByRef jpgBitsPerComponent As Integer, ByRef jpgContainsICCprofile As Boolean, Optional jpgOffset As Long = 0) As Boolean
        jpgWidth = 0 : jpgHeight = 0 : jpgDPIx = 0 : jpgDPIy = 0 : jpgContainsICCprofile = False
        Dim jpgChunkOffset As Long = jpgOffset : If jpgChunkOffset < 0 Then jpgChunkOffset = 0
        
        On Error GoTo JPGstream_GetImageInfo_Error
        
        Const SOI_MARKER As Integer = &HFFD8
        Dim bytes(1) As Byte
        jpgStream.Position = jpgChunkOffset
        jpgStream.Read(bytes, 0, bytes.Length)
        ' The first two bytes must be the start-of-image marker FF D8, read as a 16-bit value.
        Dim firstChunk As Integer = JPG_4BytesToLONG(0, 0, bytes(0), bytes(1))
        If firstChunk <> SOI_MARKER Then
            GoTo JPGstream_GetImageInfo_Error
        End If
        Dim jpgChunkLength As Integer
        Dim jpgChunkType As Byte
        Dim iccProfilePresent As Boolean
        Do
            ' Running past the end without meeting end-of-image or start-of-scan counts as a
            ' failure, not as a short file.
            If jpgChunkOffset >= jpgStream.Length Then GoTo JPGstream_GetImageInfo_Error
            JPGstream_ReadChunk(jpgStream, jpgChunkOffset, jpgChunkLength, jpgChunkType)
            ' Chunk scanning stops at start-of-scan because the entropy-coded data that follows
            ' carries no chunk lengths.
            If jpgChunkType = JPG_EndOfImage Or jpgChunkType = JPG_StartOfScan Then Exit Do
            If jpgChunkType = JPG_APP0 Then
                ' Only an APP0 met while both densities are still 0 is parsed, so the first JFIF
                ' chunk with a nonzero density wins.
                If jpgDPIx = 0 And jpgDPIy = 0 Then
                    ReDim bytes(jpgChunkLength - 1)
                    jpgStream.Position = jpgChunkOffset
                    jpgStream.Read(bytes, 0, bytes.Length)
                    JPG_GetAPP0Info(bytes, jpgDPIx, jpgDPIy)
                End If
            End If
            If jpgChunkType = JPG_APP2 Then
                ReDim bytes(jpgChunkLength - 1)
                jpgStream.Position = jpgChunkOffset
                jpgStream.Read(bytes, 0, bytes.Length)
                Dim exImage1 As Integer = 0
                Dim exImage2 As Integer = 0
                JPG_GetAPP2Info(bytes, iccProfilePresent, exImage1, exImage2)
                If iccProfilePresent = True Then jpgContainsICCprofile = True
            End If
            ' Any of the 13 start-of-frame variants is accepted; if more than one appears, the
            ' last overwrites the size.
            If jpgChunkType = JPG_StartOfFrame Or jpgChunkType = JPG_StartOfFrameES _
            Or jpgChunkType = JPG_StartOfFrameP Or jpgChunkType = JPG_StartOfFrameL Or jpgChunkType = JPG_StartOfFrameDS _
            Or jpgChunkType = JPG_StartOfFrameDP Or jpgChunkType = JPG_StartOfFrameDL Or jpgChunkType = JPG_StartOfFrameESA _
            Or jpgChunkType = JPG_StartOfFramePA Or jpgChunkType = JPG_StartOfFrameLA Or jpgChunkType = JPG_StartOfFrameDSA _
            Or jpgChunkType = JPG_StartOfFrameDPA Or jpgChunkType = JPG_StartOfFrameDLA Then
                ReDim bytes(jpgChunkLength - 1)
                jpgStream.Position = jpgChunkOffset
                jpgStream.Read(bytes, 0, bytes.Length)
                Dim bitsPerSample As Integer
                Dim samplesPerPixel As Integer
                JPG_GetStartOfFrameInfo(bytes, jpgWidth, jpgHeight, bitsPerSample, samplesPerPixel)
                ' Bits per pixel is precision times components: 8 times 3 gives 24, and 8 times 1
                ' gives 8.
                jpgBitsPerPixel = bitsPerSample * samplesPerPixel
                jpgBitsPerComponent = bitsPerSample
            End If
            ' The chunk length includes the two marker bytes, so adding it lands on the next
            ' marker.
            jpgChunkOffset += jpgChunkLength
        Loop
        Return True
' Reached both by GoTo and by any runtime error under the On Error handler.
JPGstream_GetImageInfo_Error:
        jpgWidth = 0 : jpgHeight = 0 : jpgDPIx = 0 : jpgDPIy = 0 : jpgBitsPerPixel = 0 : jpgBitsPerComponent = 0 : Return False
    End Function

    ''' <summary>
    ''' Same scan as JPGstream_GetImageInfo, but over a file handle with one-based positions, and it
    ''' also reads the Exif orientation. A caller may pass a handle it already opened; that handle
    ''' is then neither opened nor closed here.
    ''' </summary>
    Public Function JPGread_GetImageInfo(jpgFileName As String, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer, ByRef jpgBitsPerPixel As Integer, ByRef jpgBitsPerComponent As Integer, ByRef jpegOrientationFlag As Integer, ByRef jpgContainsICCprofile As Boolean, Optional jpgOffset As Long = 1, Optional jpgOpenFileNum As Long = -1) As Boolean
        jpgWidth = 0 : jpgHeight = 0 : jpgDPIx = 0 : jpgDPIy = 0 : jpgContainsICCprofile = False
        Dim jpgChunkOffset As Long = jpgOffset : If jpgChunkOffset < 1 Then jpgChunkOffset = 1

        Dim tempFileNum As Long
        If jpgOpenFileNum < 1 Then
            ' The error handler is installed only when this function opens the file, so with a
            ' caller's handle, runtime errors reach the caller instead.
            On Error GoTo JPGreadGetImageInfo_Error 'FILE NOT FOUND, or a read error while scanning
            FileNum_OpenBINARY_ReadOnly(jpgFileName, tempFileNum)
        Else
            tempFileNum = jpgOpenFileNum
        End If

        Const SOI_MARKER As Integer = &HFFD8
        Dim bytes() As Byte
        ReDim bytes(1)
        FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
        Dim firstChunk As Integer = JPG_4BytesToLONG(0, 0, bytes(0), bytes(1))
        If firstChunk <> SOI_MARKER Then
            GoTo JPGreadGetImageInfo_Error
        End If
        Dim jpgChunkLength As Integer
        Dim jpgChunkType As Byte
        Dim iccProfilePresent As Boolean
        ' The size is read once and bounds the walk, since positions start at 1 and a position
        ' beyond the size has nothing left to read.
        Dim jpgFileSize As Long = FileNum_GetFileSize(tempFileNum)
        Do
            If jpgChunkOffset > jpgFileSize Then GoTo JPGreadGetImageInfo_Error
            JPGfile_ReadChunk(jpgFileName, jpgChunkOffset, jpgChunkLength, jpgChunkType, tempFileNum)
            If jpgChunkType = JPG_EndOfImage Or jpgChunkType = JPG_StartOfScan Then Exit Do
            If jpgChunkType = JPG_APP0 Then
                If jpgDPIx = 0 And jpgDPIy = 0 Then
                    ReDim bytes(jpgChunkLength - 1)
                    FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
                    JPG_GetAPP0Info(bytes, jpgDPIx, jpgDPIy)
                End If
            End If
            'orientation flag for EXIF
            If jpgChunkType = JPG_APP1 Then
                ReDim bytes(jpgChunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
                ' Each Exif APP1 chunk may set the flag again, so a later one replaces an earlier
                ' value.
                JPG_GetAPP1Info(bytes, jpegOrientationFlag)
            End If

            If jpgChunkType = JPG_APP2 Then
                ReDim bytes(jpgChunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
                Dim exImage1 As Integer = 0
                Dim exImage2 As Integer = 0
                JPG_GetAPP2Info(bytes, iccProfilePresent, exImage1, exImage2)
                If iccProfilePresent = True Then jpgContainsICCprofile = True
            End If
            If jpgChunkType = JPG_StartOfFrame Or jpgChunkType = JPG_StartOfFrameES _
            Or jpgChunkType = JPG_StartOfFrameP Or jpgChunkType = JPG_StartOfFrameL Or jpgChunkType = JPG_StartOfFrameDS _
            Or jpgChunkType = JPG_StartOfFrameDP Or jpgChunkType = JPG_StartOfFrameDL Or jpgChunkType = JPG_StartOfFrameESA _
            Or jpgChunkType = JPG_StartOfFramePA Or jpgChunkType = JPG_StartOfFrameLA Or jpgChunkType = JPG_StartOfFrameDSA _
            Or jpgChunkType = JPG_StartOfFrameDPA Or jpgChunkType = JPG_StartOfFrameDLA Then
                ReDim bytes(jpgChunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
                Dim bitsPerSample As Integer
                Dim samplesPerPixel As Integer
                JPG_GetStartOfFrameInfo(bytes, jpgWidth, jpgHeight, bitsPerSample, samplesPerPixel)
                jpgBitsPerPixel = bitsPerSample * samplesPerPixel
                jpgBitsPerComponent = bitsPerSample
            End If
            jpgChunkOffset += jpgChunkLength
        Loop
        ' Only a handle this function opened is closed; a caller's handle stays open.
        If jpgOpenFileNum < 1 Then FileNum_Close(tempFileNum)
        Return True
JPGreadGetImageInfo_Error:
        If jpgOpenFileNum < 1 Then FileNum_Close(tempFileNum)
        jpgWidth = 0 : jpgHeight = 0 : jpgDPIx = 0 : jpgDPIy = 0 : jpgBitsPerPixel = 0 : jpgBitsPerComponent = 0 : Return False
    End Function
    ''' <summary>
    ''' Reads the four-byte header of the chunk at a one-based file position and returns its marker
    ''' type and its total length, marker bytes included. It opens and closes the file itself when
    ''' no handle is given.
    ''' </summary>
    Private Function JPGfile_ReadChunk(jpgFileName As String, jpgChunkOffset As Long, ByRef jpgChunkLength As Integer, ByRef jpgChunkType As Byte, Optional openFileNumber As Long = -1) As Boolean
        Dim tempFileNum As Long
        If openFileNumber = -1 Then
            On Error GoTo JPGfileReadChunk_Error 'or, rather, FILE NOT FOUND
            FileNum_OpenBINARY_ReadOnly(jpgFileName, tempFileNum)
            On Error GoTo 0
        Else
            tempFileNum = openFileNumber
        End If
        Dim bytes(3) As Byte
        FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
        ' Byte 0 is the FF prefix, so byte 1 identifies the chunk.
        jpgChunkType = bytes(1)
        ' Start-of-image has no length field, so it is sized as just its two marker bytes.
        If jpgChunkType = JPG_StartOfImage Then
            jpgChunkLength = 2
        Else
            Dim payLoadLength As Integer = JPG_4BytesToLONG(0, 0, bytes(2), bytes(3))
            ' The stored length counts its own two bytes but not the marker, so 2 is added: a
            ' length field of 16 gives an 18-byte chunk.
            jpgChunkLength = payLoadLength + 2
        End If
        If openFileNumber < 1 Then FileNum_Close(tempFileNum)
        Return True
JPGfileReadChunk_Error:
        If openFileNumber < 1 Then FileNum_Close(tempFileNum)
        Dim returnValue As Boolean = False
        jpgChunkType = 0 : jpgChunkLength = -1
        Return returnValue
    End Function
    ''' <summary>
    ''' Stream counterpart of JPGfile_ReadChunk, using zero-based positions and the same length
    ''' rule. It reports success in every case, so a short read leaves whatever is in the buffer to
    ''' be parsed.
    ''' </summary>
    Private Function JPGstream_ReadChunk(jpgStream As IO.Stream, jpgChunkOffset As Long, ByRef jpgChunkLength As Integer, ByRef jpgChunkType As Byte) As Boolean
        Dim bytes(3) As Byte
        jpgStream.Position = jpgChunkOffset
        jpgStream.Read(bytes, 0, bytes.Length)
        jpgChunkType = bytes(1)
        If jpgChunkType = JPG_StartOfImage Then
            jpgChunkLength = 2
        Else
            Dim payLoadLength As Integer = JPG_4BytesToLONG(0, 0, bytes(2), bytes(3))
            jpgChunkLength = payLoadLength + 2
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the ICC profile from every APP2 chunk before start-of-scan, appending each payload
    ''' to iccByteArray at position iccByteCount; a caller starting fresh passes 0 there.
    ''' </summary>
    Public Function JPGread_GetICCprofileInfo(jpgFileName As String, ByRef iccByteArray() As Byte, ByRef iccByteCount As Integer, Optional jpgOffset As Long = 1) As Boolean
        ' File positions here start at 1, so lower values are clamped to 1.
        Dim jpgChunkOffset As Long = jpgOffset : If jpgChunkOffset < 1 Then jpgChunkOffset = 1
        Dim tempFileNum As Long
        On Error GoTo JPGgetICCprofileInfo_Error 'FILE NOT FOUND, or a read error while scanning
        FileNum_OpenBINARY_ReadOnly(jpgFileName, tempFileNum)
        ' A placeholder that JPG_GetAPP2Info_ICCdata resizes for each ICC chunk.
        Dim tempICCbytes(0) As Byte
        Const SOI_MARKER As Integer = &HFFD8
        Dim bytes() As Byte
        ReDim bytes(1)
        FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
        Dim firstChunk As Integer = JPG_4BytesToLONG(0, 0, bytes(0), bytes(1))
        If firstChunk <> SOI_MARKER Then
            GoTo JPGgetICCprofileInfo_Error
        End If
        Dim jpgChunkLength As Integer
        Dim jpgChunkType As Byte
        Dim iccProfilePresent As Boolean
        Dim jpgFileSize As Long = FileNum_GetFileSize(tempFileNum)
        Do
            If jpgChunkOffset > jpgFileSize Then GoTo JPGgetICCprofileInfo_Error
            ' The open handle is passed on, so the chunk reader neither reopens nor closes the
            ' file.
            JPGfile_ReadChunk(jpgFileName, jpgChunkOffset, jpgChunkLength, jpgChunkType, tempFileNum)
            If jpgChunkType = JPG_EndOfImage Or jpgChunkType = JPG_StartOfScan Then Exit Do
            If jpgChunkType = JPG_APP2 Then
                ReDim bytes(jpgChunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, jpgChunkOffset, -1, bytes)
                Dim iccChunkNumber As Integer
                Dim iccTotalChunks As Integer
                Dim tempICCbyteCount As Integer
                JPG_GetAPP2Info_ICCdata(bytes, iccProfilePresent, iccChunkNumber, iccTotalChunks, tempICCbytes, tempICCbyteCount)
                'instead of storing the ICC profile in chunk sequence, just add all consecutively as encountered, drop the markers
                If iccProfilePresent Then
                    ' Grows the array while keeping the bytes already gathered: with 100 stored
                    ' and 50 new, it becomes indices 0 to 149.
                    ReDim Preserve iccByteArray(iccByteCount + tempICCbyteCount - 1)
                    Array.Copy(tempICCbytes, 0, iccByteArray, iccByteCount, tempICCbyteCount)
                    iccByteCount += tempICCbyteCount
                End If
            End If
            jpgChunkOffset += jpgChunkLength
        Loop
        FileNum_Close(tempFileNum)
        Return True
JPGgetICCprofileInfo_Error:
        FileNum_Close(tempFileNum)
        ' The function's own return value is never assigned, so this yields False.
        Return JPGread_GetICCprofileInfo
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Combines four bytes, most significant first, into a signed 32-bit value. The JPEG readers
    ''' pass zeros for the top two bytes to read 16-bit fields.
    ''' </summary>
    Private Function JPG_4BytesToLONG(ByteHigh As Byte, ByteMidH As Byte, ByteMidL As Byte, ByteLow As Byte) As Integer
        Dim lngTEMP As Integer : lngTEMP = ByteHigh
        Dim lngTEMPh As Integer : lngTEMPh = ByteMidH
        Dim lngTEMPl As Integer : lngTEMPl = ByteMidL
        Dim lngTEMP2 As Integer : lngTEMP2 = ByteLow
        Dim JPG_4BytesToLONGReturn As Integer
        ' With the top bit set, that bit is cleared and 2^31 is subtracted, giving the
        ' two's-complement value without overflowing Integer: FF FF FF FF becomes 2147483647 minus
        ' 2147483648, which is -1.
        If lngTEMP > 127 Then
            lngTEMP = lngTEMP Xor 128
            JPG_4BytesToLONGReturn = lngTEMP * 16777216 + lngTEMPh * 65536 + lngTEMPl * 256 + lngTEMP2
            JPG_4BytesToLONGReturn -= 2147483648
        Else
            JPG_4BytesToLONGReturn = lngTEMP * 16777216 + lngTEMPh * 65536 + lngTEMPl * 256 + lngTEMP2
        End If
        Return JPG_4BytesToLONGReturn
    End Function

#End Region

End Module
