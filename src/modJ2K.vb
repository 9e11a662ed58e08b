''' <summary>
''' Reads the image size and bit depths from a JPEG 2000 codestream by walking its marker segments
''' from a 1-based file offset. J2Kread_GetImageInfo first checks for the two-byte SOC marker. It
''' then calls J2Kfile_ReadChunk with the file number it already has open to get each segment's type
''' and total length, and moves the position forward by that length. Only the SIZ segment is read in
''' full and passed to J2K_GetSIZinfo, and the walk stops at the first SOD or EOC marker, so tile
''' data is never scanned. Multi-byte fields are big-endian and are put together by
''' J2K_4BytesToLONG, and any failure zeroes every output and returns False.
''' </summary>
Module modJ2K

#Region "Declarations"

    '' J2K chunk types have only 1 byte (vs. JP2 which have 4 bytes)
    Private Const J2K_ChunkType_SOC As Byte = &H4F
    Private Const J2K_ChunkType_SIZ As Byte = &H51
    Private Const J2K_ChunkType_COD As Byte = &H52
    Private Const J2K_ChunkType_COC As Byte = &H53
    Private Const J2K_ChunkType_TLM As Byte = &H55
    Private Const J2K_ChunkType_PLM As Byte = &H57
    Private Const J2K_ChunkType_PLT As Byte = &H58
    Private Const J2K_ChunkType_PPM As Byte = &H60
    Private Const J2K_ChunkType_PPT As Byte = &H61
    Private Const J2K_ChunkType_QCD As Byte = &H5C
    Private Const J2K_ChunkType_QCC As Byte = &H5D
    Private Const J2K_ChunkType_RGN As Byte = &H5E
    Private Const J2K_ChunkType_POD As Byte = &H5F
    Private Const J2K_ChunkType_CME As Byte = &H64
    Private Const J2K_ChunkType_SOT As Byte = &H90
    Private Const J2K_ChunkType_SOP As Byte = &H91
    Private Const J2K_ChunkType_EPH As Byte = &H92
    Private Const J2K_ChunkType_SOD As Byte = &H93
    Private Const J2K_ChunkType_EOC As Byte = &HD9

#End Region

    Public Function J2Kread_GetImageInfo(ByVal j2kFileName As System.String, ByRef j2kWidth As Int32, _
        ByRef j2kHeight As Int32, ByRef j2kDPIx As Int32, ByRef j2kDPIy As Int32, ByRef j2kBitsPerPixel As Int32, _
            ByRef j2kBitsPerComponent As Int32, Optional ByVal j2kOffset As System.Int64 = 1) As Boolean

        Dim chunkLen As Int32, chunkType As Byte, j2kDPIxtemp As Int32, j2kDPIytemp As Int32

        j2kDPIx = 0
        j2kDPIy = 0

        ' File offsets are 1-based, so any value below 1 is raised to 1.
        Dim posCurr As Long = j2kOffset
        If posCurr < 1 Then posCurr = 1

        Dim fileNum As Long
        On Error GoTo ErrHandler
        FileNum_OpenBINARY(j2kFileName, fileNum)

        Dim j2kBytes() As Byte
        ' The buffer is sized for the two marker bytes only.
        ReDim j2kBytes(1)

        Const J2K_CODE_SOC As Int32 = &HFF4F
        Dim j2kSOC As Int32

        'verify that SOC code is present
        FileNum_Binary_GetBytes(fileNum, posCurr, -1, j2kBytes)
        ' The two upper bytes are zero, so FF 4F gives &HFF4F (65359) with no sign handling.
        j2kSOC = J2K_4BytesToLONG(0, 0, j2kBytes(0), j2kBytes(1))
        If Not j2kSOC = J2K_CODE_SOC Then GoTo ErrHandler

        Dim j2kFileSize As Long = FileNum_GetFileSize(fileNum)
        Do
            ' Reaching the end of the file without an SOD or EOC marker counts as failure.
            If posCurr > j2kFileSize Then GoTo ErrHandler
            J2Kfile_ReadChunk(j2kFileName, posCurr, chunkLen, chunkType, fileNum)
            If chunkType = J2K_ChunkType_EOC Or chunkType = J2K_ChunkType_SOD Then
                Exit Do
            ElseIf chunkType = J2K_ChunkType_SIZ Then

                ' Forty bytes reach just past the component count at bytes 38-39, so that count
                ' can be read safely before the 3-bytes-per-component check. For example, one
                ' component needs a chunkLen of at least 43, which is a length field of 41.
                If chunkLen < 40 Then GoTo ErrHandler
                ReDim j2kBytes(chunkLen - 1)
                FileNum_Binary_GetBytes(fileNum, posCurr, -1, j2kBytes)
                If chunkLen < 40 + 3 * J2K_4BytesToLONG(0, 0, j2kBytes(38), j2kBytes(39)) Then GoTo ErrHandler
                J2K_GetSIZinfo(j2kBytes, j2kWidth, j2kHeight, j2kDPIxtemp, j2kBitsPerComponent, j2kBitsPerPixel)

            End If

            ' chunkLen includes the two marker bytes, so the position lands on the next marker;
            ' the first pass over SOC advances by 2.
            posCurr = posCurr + chunkLen

        Loop

        FileNum_Close(fileNum)

        Return True

' Reached on any runtime error, including errors raised inside the called file helpers.
ErrHandler:
        FileNum_Close(fileNum)

        j2kWidth = 0
        j2kHeight = 0
        j2kDPIx = 0
        j2kDPIy = 0
        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0
        Return False
    End Function

    Private Function J2K_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, _
        ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Int32
        'WORKS!
        Dim rtn As System.Int32
        Dim bh As Int32 = ByteHigh
        Dim bmh As Int32 = ByteMidH
        Dim bml As Int32 = ByteMidL
        Dim bl As Int32 = ByteLow

        ' A high byte above 127 would overflow Int32 when multiplied. Bit 7 is cleared and 2^31 is
        ' then subtracted in Long arithmetic, so FF FF FF FF becomes 2147483647 minus 2147483648,
        ' which is -1.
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

    Private Function J2Kfile_ReadChunk(ByVal j2kFileName As String, ByVal j2kChunkOffset As System.Int64, _
        ByRef j2kChunkLength As System.Int32, ByRef j2kChunkType As System.Byte, _
            Optional ByVal openFileNumber As System.Int64 = -1) As Boolean

        Dim fileNumCurr As Long
        Dim everythingOK As Boolean

        ' Bytes 0-1 hold the marker and bytes 2-3 hold the length; the &HFF in byte 0 is not
        ' checked.
        Dim j2kBytes(3) As System.Byte
        '' Get the chunk info - 4 bytes
        '
        'byte  1   is 1 byte chunk type
        'bytes 2-3 is 2 byte int containing chunk length (without the 2 byte marker)


        If openFileNumber = -1 Then
            On Error GoTo ErrHandler
            FileNum_OpenBINARY(j2kFileName, fileNumCurr)
            ' Once the file is open the handler is switched off, so read errors pass to the
            ' caller.
            On Error GoTo 0
        Else
            fileNumCurr = openFileNumber
        End If

        FileNum_Binary_GetBytes(fileNumCurr, j2kChunkOffset, -1, j2kBytes)
        j2kChunkType = j2kBytes(1)

        If j2kChunkType = J2K_ChunkType_SOC Then
            'SOC is the only 2 byte chunk type.  There is no length segment
            j2kChunkLength = 2
        Else
            ' The length field does not count the marker, so a stored 41 gives 43.
            j2kChunkLength = J2K_4BytesToLONG(0, 0, j2kBytes(2), j2kBytes(3)) + 2
        End If

        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        Return True

ErrHandler:

        If openFileNumber = -1 Then FileNum_Close(fileNumCurr)

        everythingOK = False
        j2kChunkType = 0
        ' A length of -1 together with type 0 marks a failed read.
        j2kChunkLength = -1
        Return everythingOK


    End Function

    Private Sub J2K_GetSIZinfo(ByRef j2kChunkBytes() As System.Byte, ByRef j2kWidth As System.Int32, _
        ByRef j2kHeight As System.Int32, ByRef j2kNumComponents As System.Int32, _
            ByRef j2kBitsPerComponent As System.Int32, ByRef j2kBitsPerPixel As System.Int32)

        Dim i As System.Int32

        'SIZ starting bytes = {255, 81, length(2 bytes), Rsiz(2 bytes), width(4 bytes), height(4 bytes)}
        j2kWidth = J2K_4BytesToLONG(j2kChunkBytes(6), j2kChunkBytes(7), j2kChunkBytes(8), j2kChunkBytes(9))
        j2kHeight = J2K_4BytesToLONG(j2kChunkBytes(10), j2kChunkBytes(11), j2kChunkBytes(12), j2kChunkBytes(13))

        'bytes 38-39 = number of components, followed by 3 bytes per component
        j2kNumComponents = J2K_4BytesToLONG(0, 0, j2kChunkBytes(38), j2kChunkBytes(39))
        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0


        ' In each component's Ssiz byte, the low 7 bits hold depth minus one, and the sign bit is
        ' dropped by the mask. For example, three components stored as &H07 give 24 bits per
        ' pixel, and &H8F gives a depth of 16.
        For i = 0 To j2kNumComponents - 1
            j2kBitsPerPixel = j2kBitsPerPixel + (j2kChunkBytes(40 + i * 3) And &H7F) + 1
            ' After the loop this holds the depth of the last component.
            j2kBitsPerComponent = (j2kChunkBytes(40 + i * 3) And &H7F) + 1
        Next i

        'with a single component, BitsPerComponent equals BitsPerPixel
        If j2kNumComponents = 1 Then
            j2kBitsPerComponent = j2kBitsPerPixel
        End If


    End Sub

End Module
