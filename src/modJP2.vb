Imports System.Drawing



Module modJP2


#Region "Const"

    '' JP2 chunk types are 4 character strings
    Private Const JP2_ChunkType_JP2Signature As String = "jP  "
    Private Const JP2_ChunkType_FileType As String = "ftyp"
    Private Const JP2_ChunkType_CompoundHeader As String = "mhdr"
    Private Const JP2_ChunkType_DataReference As String = "dtbl"
    Private Const JP2_ChunkType_PageCollection As String = "pcol"
    Private Const JP2_ChunkType_Label As String = "lbl "
    Private Const JP2_ChunkType_PageLabel As String = "pagl"
    Private Const JP2_ChunkType_PageTable As String = "pagt"
    Private Const JP2_ChunkType_Page As String = "page"
    Private Const JP2_ChunkType_PageHeader As String = "phdr"
    Private Const JP2_ChunkType_Resolution As String = "res "
    Private Const JP2_ChunkType_BaseColor As String = "bcol"
    Private Const JP2_ChunkType_LayoutObj As String = "lobj"
    Private Const JP2_ChunkType_LayoutObjHeader As String = "lhdr"
    Private Const JP2_ChunkType_Object As String = "objc"
    Private Const JP2_ChunkType_ObjectHeader As String = "ohdr"
    Private Const JP2_ChunkType_JP2Header As String = "jp2h"
    Private Const JP2_ChunkType_CodeStream As String = "jp2c"

    '' Remaining chunk-types exist under JP2_ChunkType_JP2Header
    Private Const JP2_ChunkType_ImageHeader As String = "ihdr"
    Private Const JP2_ChunkType_BitsPerComponent As String = "bpcc"
    Private Const JP2_ChunkType_ColorSpec As String = "colr"
    Private Const JP2_ChunkType_PaletteBox As String = "pbox"
    Private Const JP2_ChunkType_CaptureResolution As String = "resc"
    Private Const JP2_ChunkType_DefaultResolution As String = "resd"
    Private Const JP2_ChunkType_FragmentTable As String = "ftbl"
    Private Const JP2_ChunkType_FragmentList As String = "flst"
    Private Const JP2_ChunkType_Fragment As String = "frag"
    Private Const JP2_ChunkType_CrossReference As String = "cref"
    Private Const JP2_ChunkType_MediaData As String = "mdat"
    Private Const JP2_ChunkType_Free As String = "free"
    Private Const JP2_ChunkType_StreamIdentifier As String = "stid"

#End Region


    Private Function JP2file_ReadChunk(ByVal jp2FileName As String, ByVal jp2ChunkOffset As System.Int64, _
        ByRef jp2ChunkLength As Int32, ByRef jp2ChunkType As String, _
            Optional ByVal openFileNumber As System.Int64 = -1) As Boolean

        Dim fileNumCurr As Long
        Dim everythingOK As Boolean

        '' Get the chunk info - 8 bytes
        '
        'bytes 0-1-2-3 is 4 byte int containing chunk length
        'bytes 4-5-6-7 is 4 character string chunk type

        Dim chunkBytes(7) As System.Byte

        If openFileNumber = -1 Then
            On Error GoTo ErrHandler
            FileNum_OpenBINARY(jp2FileName, fileNumCurr)
            On Error GoTo 0
        Else
            fileNumCurr = openFileNumber
        End If


        FileNum_Binary_GetBytes(fileNumCurr, jp2ChunkOffset, -1, chunkBytes)

        '' start with the chunk length
        jp2ChunkLength = JP2_4BytesToLONG(chunkBytes(0), chunkBytes(1), chunkBytes(2), chunkBytes(3))

        '' next, get the chunk type string
        jp2ChunkType = ""
        Dim i As Int32
        For i = 4 To 7
            jp2ChunkType &= Chr(chunkBytes(i))
        Next i

        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        Return True

ErrHandler:

        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        everythingOK = False
        jp2ChunkType = 0
        jp2ChunkLength = -1
        Return everythingOK

    End Function

    Private Sub JP2read_GetImageInfo_RESC(ByVal jp2FileNum As System.Int64, ByRef jp2DPIx As Int32, ByRef jp2DPIy As Int32, ByVal rescOffset As System.Int64)

        'Capture Resolution (resc) Box
        '   -this Chunk IMMEDIATELY follows the Resolution (res ) Chunk

        'BYTE		TYPE		DESCRIPTION
        '8-9		2-byte int	VRcN
        '10-11		2-byte int	VRcD
        '12-13		2-byte int	HRcN
        '14-15		2-byte int	HRcD
        '16		1-byte int	VRcE
        '17		1-byte int	HRcE
        '   resolution = RcN / RcD x 10^RcE

        'the resolution is stored per meter, thus we /39.3700787 to get DPI

        Dim vrcN As Int32
        Dim vrcD As Int32
        Dim hrcN As Int32
        Dim hrcD As Int32
        Dim vrcE As Int32
        Dim hrcE As Int32

        Dim resBytes(20) As System.Byte

        FileNum_Binary_GetBytes(jp2FileNum, rescOffset, 20, resBytes)

        vrcN = JP2_4BytesToLONG(0, 0, resBytes(8), resBytes(9))
        vrcD = JP2_4BytesToLONG(0, 0, resBytes(10), resBytes(11))
        hrcN = JP2_4BytesToLONG(0, 0, resBytes(12), resBytes(13))
        hrcD = JP2_4BytesToLONG(0, 0, resBytes(14), resBytes(15))
        vrcE = resBytes(16)
        If vrcE > 127 Then vrcE = vrcE - 256
        hrcE = resBytes(17)
        If hrcE > 127 Then hrcE = hrcE - 256

        jp2DPIy = CInt((CDbl(vrcN) / CDbl(vrcD)) * 10 ^ vrcE / 39.3700787)
        jp2DPIx = CInt((CDbl(hrcN) / CDbl(hrcD)) * 10 ^ hrcE / 39.3700787)


    End Sub


    Public Function JP2read_GetImageInfo(ByVal jp2FileName As System.String, ByRef jp2Width As Int32, _
        ByRef jp2Height As Int32, ByRef jp2DPIx As Int32, ByRef jp2DPIy As Int32, _
            ByRef jp2BitsPerPixel As Int32, ByRef jp2BitsPerComponent As Int32, _
                Optional ByVal jp2Offset As System.Int64 = 1) As Boolean

        Dim chunkLen As Int32, chunkType As String

        jp2DPIx = 0
        jp2DPIy = 0

        Dim posCurr As Long = jp2Offset
        If posCurr < 1 Then posCurr = 1

        Dim fileNum As Long
        On Error GoTo ErrHandler
        FileNum_OpenBINARY_ReadOnly(jp2FileName, fileNum)

        chunkType = ""

        Dim j2kBytes() As Byte
        ReDim j2kBytes(1)

        Const J2K_CODE_SOC As Int32 = &HFF4F
        Dim j2kSOC As Int32

        FileNum_Binary_GetBytes(fileNum, posCurr, -1, j2kBytes)
        j2kSOC = JP2_4BytesToLONG(0, 0, j2kBytes(0), j2kBytes(1))


        'Consider the following:  The jp2 file can have the resolution specified in more than 1 location

        ''     JP2_ChunkType_JP2Header: [Length 4-bytes][jp2h 4-bytes][Length 4-bytes][res 4-bytes][Resolution content]
        ''              JP2_ChunkType_CaptureResolution:[Length 4-bytes][resc 4-bytes][Resolution Capture content]

        'If we find a JP2_ChunkType_CaptureResolution in the JP2_Header, we use it.
        '  Otherwise, we fall back to the resolution read from the codestream.

        Dim jp2ResDefaultX As Integer = 0
        Dim jp2ResDefaultY As Integer = 0

        Do
            JP2file_ReadChunk(jp2FileName, posCurr, chunkLen, chunkType, fileNum)
            If chunkType = JP2_ChunkType_JP2Header Or chunkType = JP2_ChunkType_Resolution Then
                'step into the header boxes instead of skipping them
                chunkType = chunkType
                chunkLen = 8
            End If

            'resolution
            If chunkType = JP2_ChunkType_CaptureResolution Then
                JP2read_GetImageInfo_RESC(fileNum, jp2DPIx, jp2DPIy, posCurr)
            End If

            If chunkType = JP2_ChunkType_CodeStream Then

                J2Kread_GetImageInfo(jp2FileName, jp2Width, jp2Height, jp2ResDefaultX, jp2ResDefaultY, jp2BitsPerPixel, jp2BitsPerComponent, posCurr + 8)

                If jp2DPIx = 0 Then
                    jp2DPIx = jp2ResDefaultX
                End If
                If jp2DPIy = 0 Then
                    jp2DPIy = jp2ResDefaultY
                End If
                Exit Do
            End If

            If chunkLen < 8 Then GoTo ErrHandler
            posCurr = posCurr + chunkLen

        Loop

        FileNum_Close(fileNum)

        Return True

ErrHandler:

        FileNum_Close(fileNum)

        jp2Width = 0
        jp2Height = 0
        jp2DPIx = 0
        jp2DPIy = 0
        jp2BitsPerPixel = 0
        jp2BitsPerComponent = 0
        Return False
    End Function

    Private Function JP2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, _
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
