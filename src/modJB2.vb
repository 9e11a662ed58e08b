Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections
Imports System.Collections.BitArray

Module modJB2

    '----------Generic Segment header -----------------------
    'All segment Types - Begin as follows:
    '
    'Bytes 0-3   Segment number.
    'Byte  4     Segment header flags.
    'Byte  5     Referred-to segment flags.
    'Byte  6     Page association.
    'Bytes 7-10  Segment data length.

    '######################################################
    ' SEGMENT TYPES
    ' ~~~~~~~~~~~~~
    Public Const JB2_SEGTYPE_SYDIC As Byte = 0   'Symbol dictionary
    Public Const JB2_SEGTYPE_INTR As Byte = 4     'Intermediate text region
    Public Const JB2_SEGTYPE_IMTR As Byte = 6     'Immediate text region
    Public Const JB2_SEGTYPE_IMLTR As Byte = 7    'Immediate lossless text region
    Public Const JB2_SEGTYPE_PADIC As Byte = 16   'Pattern dictionary
    Public Const JB2_SEGTYPE_INHR As Byte = 20    'Intermediate halftone region
    Public Const JB2_SEGTYPE_IMHR As Byte = 22    'Immediate halftone region
    Public Const JB2_SEGTYPE_IMLHR As Byte = 23   'Immediate lossless halftone region
    Public Const JB2_SEGTYPE_INGR As Byte = 36    'Intermediate generic region
    Public Const JB2_SEGTYPE_IMGR As Byte = 38    'Immediate generic region
    Public Const JB2_SEGTYPE_IMLGR As Byte = 39   'Immediate lossless generic region
    Public Const JB2_SEGTYPE_INGRR As Byte = 40   'Intermediate generic refinement
    Public Const JB2_SEGTYPE_IMGRR As Byte = 42   'Immediate generic refinement
    Public Const JB2_SEGTYPE_IMLGRR As Byte = 43  'Immediate lossless generic refinement
    Public Const JB2_SEGTYPE_PGINF As Byte = 48   'Page information
    Public Const JB2_SEGTYPE_ENDPG As Byte = 49   'End of page
    Public Const JB2_SEGTYPE_ENDST As Byte = 50   'End of strip
    Public Const JB2_SEGTYPE_ENDFL As Byte = 51   'End of file
    Public Const JB2_SEGTYPE_PROFS As Byte = 52   'Profiles
    Public Const JB2_SEGTYPE_TABLS As Byte = 53   'Tables
    Public Const JB2_SEGTYPE_XTNSN As Byte = 62 'extension

    Public Function JB2read_GetImageInfo(ByVal jb2FileName As System.String, ByRef jb2Width As Int32, _
        ByRef jb2Height As Int32, ByRef jb2DPIx As Int32, ByRef jb2DPIy As Int32, _
            Optional ByVal jb2Offset As System.Int64 = 1) As Boolean

        Dim chunkLen As Int32, chunkType As Byte

        jb2DPIx = 0
        jb2DPIy = 0

        Dim posCurr As Long = jb2Offset
        If posCurr < 1 Then posCurr = 1

        Dim fileNum As Long
        On Error GoTo ErrHandler
        FileNum_OpenBINARY(jb2FileName, fileNum)
        On Error GoTo 0


        Dim jb2str As String
        Dim jb2HeaderStr As String


        '    ' This is the first 8 bytes of a JB2 Header block.
        '    ' 151   J   B   2   \r  \n  ^z  \n 
        '    ' -------------------------------------
        '    ' [151 74 66 50 13 10 26 10]  

        ' Get 8 Bytes from the start position
        ' and compare to what should be the first
        ' 8 bytes of a JB2 block.


        jb2str = Chr(CByte(151)) & "JB2" & vbNewLine & Chr(26) & vbLf
        jb2HeaderStr = Space(8)
        FileNum_Binary_GetString(fileNum, jb2Offset, -1, jb2HeaderStr)
        If Not jb2HeaderStr = jb2str Then
            'If the header is not the same as
            'JB2 should have, then it is NOT a JB2 image format.
            GoTo ErrHandler
        End If

        Dim jb2Flags(0) As Byte

        '' ========================================
        ' Note:  FILE HEADER FLAGS ARE AT INDEX 8
        '' ========================================
        FileNum_Binary_GetBytes(fileNum, posCurr + 8, -1, jb2Flags)   ' get one byte (#8)


        Dim FileHeaderFlag_0 As Boolean         ' bit 0

        ' Number of pages flag                  ' bit 1
        Dim FileNumberOfPages_1 As Boolean

        FileHeaderFlag_0 = jb2Flags(0) Mod 2 = 1

        Dim flagBit0 As Int32 = jb2Flags(0) Mod 2

        ' Remove flag bit
        jb2Flags(0) = jb2Flags(0) - flagBit0

        ' Right shift bits to get Number of pages Bit.
        jb2Flags(0) = jb2Flags(0) \ 2
        FileNumberOfPages_1 = jb2Flags(0) = 1

        ' The first segment follows the 8 ID bytes, the flags byte and, when the page count is
        ' known (bit 1 clear), its 4 bytes.
        posCurr = posCurr + 9
        If FileNumberOfPages_1 = False Then posCurr = posCurr + 4
        Dim jb2FileSize As Long = FileNum_GetFileSize(fileNum)
        Do
            If posCurr > jb2FileSize Then GoTo ErrHandler
            JB2file_ReadSegment(jb2FileName, posCurr, chunkLen, chunkType, fileNum)
            If chunkLen < 1 Then GoTo ErrHandler
            If chunkType = JB2_SEGTYPE_PGINF Then
                ' The page information data follows the 11 header bytes: width, height, then the
                ' resolutions in pixels a metre, 4 bytes each.
                Dim pageInfo(15) As Byte
                FileNum_Binary_GetBytes(fileNum, posCurr + 11, -1, pageInfo)
                jb2Width = JB2_4BytesToLONG(pageInfo(0), pageInfo(1), pageInfo(2), pageInfo(3))
                jb2Height = JB2_4BytesToLONG(pageInfo(4), pageInfo(5), pageInfo(6), pageInfo(7))
                jb2DPIx = CInt(JB2_4BytesToLONG(pageInfo(8), pageInfo(9), pageInfo(10), pageInfo(11)) / 39.3700787)
                jb2DPIy = CInt(JB2_4BytesToLONG(pageInfo(12), pageInfo(13), pageInfo(14), pageInfo(15)) / 39.3700787)
                FileNum_Close(fileNum)
                Return True
            End If
            posCurr = posCurr + chunkLen
        Loop

ErrHandler:


        FileNum_Close(fileNum)

        jb2Width = 0
        jb2Height = 0
        jb2DPIx = 0
        jb2DPIy = 0
        Return False
    End Function


    Private Function JB2file_ReadSegment(ByVal jb2FileName As String, ByVal jb2SegmentOffset As System.Int64, _
        ByRef jb2SegmentLength As System.Int32, ByRef jb2SegmentType As System.Byte, _
            Optional ByVal openFileNumber As System.Int64 = -1) As Boolean


        Dim fileNumCurr As Long
        Dim everythingOK As Boolean

        If openFileNumber = -1 Then
            On Error GoTo ErrHandler
            FileNum_OpenBINARY(jb2FileName, fileNumCurr)
            On Error GoTo 0
        Else
            fileNumCurr = openFileNumber
        End If

        Dim intSegmentNumber As Int32
        Dim intSegmentFlags As Int32
        Dim intSegmentReferanceFlags As Int32
        Dim intSegmentPageAssociation As Int32


        Dim jb2Types() As Byte
        ReDim jb2Types(20)

        'segment Header.
        FileNum_Binary_GetBytes(fileNumCurr, jb2SegmentOffset, -1, jb2Types)


        'bytes 0-3  ( Segment Number )
        intSegmentNumber = JB2_4BytesToLONG(jb2Types(0), jb2Types(1), _
                                 jb2Types(2), jb2Types(3))

        'jb2Types(4)  ( Segment Flag )
        intSegmentFlags = jb2Types(4)
        ' The low 6 bits of the flags are the segment type.
        jb2SegmentType = intSegmentFlags And 63
        'jb2Types(5)  ( Segment Referance Flags)
        intSegmentReferanceFlags = jb2Types(5)
        'jb2Types(6)  ( Segment Page Association)
        intSegmentPageAssociation = jb2Types(6)

        'jb2Types(7 to 10)  ( Segment data length )
        jb2SegmentLength = JB2_4BytesToLONG(jb2Types(7), jb2Types(8), _
                                 jb2Types(9), jb2Types(10))

        'add the header bytes up to and including the length field
        jb2SegmentLength = jb2SegmentLength + 11


        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        Return True

ErrHandler:

        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        everythingOK = False
        jb2SegmentType = Nothing
        jb2SegmentLength = -1
        Return everythingOK

    End Function

    Private Function JB2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, _
        ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Int32
        'WORKS!
        Dim rtn As System.Int32
        Dim bh As Int32 = ByteHigh
        Dim bmh As Int32 = ByteMidH
        Dim bml As Int32 = ByteMidL
        Dim bl As Int32 = ByteLow

        If bh > 127 Then
            'clear the sign bit of the MSB byte, then subtract it back to get a negative value
            'negative values for lower 3 bytes do not need adjustment
            bh = bh Xor &H80
            rtn = bh * 16777216 + bmh * 65536 + bml * 256 + bl
            rtn = CInt(rtn - &H80000000L)
        Else
            rtn = bh * 16777216 + bmh * 65536 + bml * 256 + bl
        End If

        Return rtn


    End Function

End Module
