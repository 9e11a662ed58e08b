Imports System
Module modPNG

    ''' <summary>
    ''' Reads an IHDR chunk as laid out from its length field: bytes 8-11 width, 12-15 height, 16
    ''' bit depth, 17 colour type.
    ''' </summary>
    Private Sub PNG_GetIHDRinfo(ByRef pngChunkBytes() As Byte, ByRef imgWidth As Integer, ByRef imgHeight As Integer, ByRef imgBitsPerPixel As Integer)
        imgWidth = PNG_4BytesToLONG(pngChunkBytes(8), pngChunkBytes(9), pngChunkBytes(10), pngChunkBytes(11))
        imgHeight = PNG_4BytesToLONG(pngChunkBytes(12), pngChunkBytes(13), pngChunkBytes(14), pngChunkBytes(15))
        imgBitsPerPixel = CInt(pngChunkBytes(16))
        Dim colorType As Integer = 0
        If pngChunkBytes.Length > 17 Then colorType = CInt(pngChunkBytes(17))
        ' Bit depth is multiplied by the channel count, so 8-bit RGBA gives 32. Colour types 0 and
        ' 3, and a chunk too short to hold byte 17, keep the bare bit depth.
        Select Case colorType
            Case 2 : imgBitsPerPixel *= 3 'RGB
            Case 4 : imgBitsPerPixel *= 2 'grayscale + alpha
            Case 6 : imgBitsPerPixel *= 4 'RGBA
        End Select
    End Sub

    ''' <summary>
    ''' Same big-endian signed conversion as JPG_4BytesToLONG; bytes 80 00 00 00 give -2147483648.
    ''' </summary>
    Private Function PNG_4BytesToLONG(ByteHigh As Byte, ByteMidH As Byte, ByteMidL As Byte, ByteLow As Byte) As Integer
        Dim lngTEMP As Integer : lngTEMP = ByteHigh
        Dim lngTEMPh As Integer : lngTEMPh = ByteMidH
        Dim lngTEMPl As Integer : lngTEMPl = ByteMidL
        Dim lngTEMP2 As Integer : lngTEMP2 = ByteLow
        Dim PNG_4BytesToLONGReturn As Integer
        If lngTEMP > 127 Then
            lngTEMP = lngTEMP Xor 128
            PNG_4BytesToLONGReturn = lngTEMP * 16777216 + lngTEMPh * 65536 + lngTEMPl * 256 + lngTEMP2
            PNG_4BytesToLONGReturn -= 2147483648
        Else
            PNG_4BytesToLONGReturn = lngTEMP * 16777216 + lngTEMPh * 65536 + lngTEMPl * 256 + lngTEMP2
        End If
        Return PNG_4BytesToLONGReturn
    End Function

    ''' <summary>
    ''' The pHYs chunk holds pixels per unit for x and y, then a unit byte. Unit 1 is the metre,
    ''' converted to dots per inch: 11811 times 0.0254 rounds to 300. Any other unit gives 0.
    ''' </summary>
    Private Sub PNG_GetpHYsinfo(ByRef pngChunkBytes() As Byte, ByRef imgDPIx As Integer, ByRef imgDPIy As Integer)
        Dim tempX As Integer = PNG_4BytesToLONG(pngChunkBytes(8), pngChunkBytes(9), pngChunkBytes(10), pngChunkBytes(11))
        Dim tempY As Integer = PNG_4BytesToLONG(pngChunkBytes(12), pngChunkBytes(13), pngChunkBytes(14), pngChunkBytes(15))
        Dim tempUnit As Byte = pngChunkBytes(16)
        If tempUnit = 1 Then
            imgDPIx = CInt(tempX * 2.53999998 / 100)
            imgDPIy = CInt(tempY * 2.53999998 / 100)
        Else
            imgDPIx = 0 : imgDPIy = 0
        End If
    End Sub

    ''' <summary>
    ''' Reads the eight-byte header of the chunk at a one-based file position and returns its type
    ''' as four characters and its total size.
    ''' </summary>
    Private Function PNGfile_ReadChunk(pngFileName As String, pngChunkOffset As Long, ByRef pngChunkLength As Integer, ByRef pngChunkType As String, Optional openFileNumber As Long = -1) As Boolean
        Dim tempFileNum As Long
        Dim bytes(7) As Byte
        If openFileNumber < 1 Then
            On Error GoTo PNGfileReadChunk_Error 'or, rather, FILE NOT FOUND
            FileNum_OpenBINARY_ReadOnly(pngFileName, tempFileNum)
            On Error GoTo 0
        Else
            tempFileNum = openFileNumber
        End If
        FileNum_Binary_GetBytes(tempFileNum, pngChunkOffset, bytes.Length, bytes)
        Dim chunkLength As Integer = PNG_4BytesToLONG(bytes(0), bytes(1), bytes(2), bytes(3))
        ' A length with the top bit set converts to a negative number, and one near the maximum
        ' would overflow when 12 is added; both take the failure path.
        If chunkLength < 0 OrElse chunkLength > Integer.MaxValue - 12 Then GoTo PNGfileReadChunk_Error
        ' Adds 12 for the length, type and CRC fields around the data, so a 13-byte IHDR data
        ' block gives 25.
        pngChunkLength = chunkLength + 12
        pngChunkType = Chr(bytes(4)) & Chr(bytes(5)) & Chr(bytes(6)) & Chr(bytes(7))
        If openFileNumber = -1 Then FileNum_Close(tempFileNum)
        Return True
PNGfileReadChunk_Error:
        If openFileNumber < 1 Then FileNum_Close(tempFileNum)
        Dim returnValue As Boolean = False
        pngChunkType = "" : pngChunkLength = -1
        Return returnValue
    End Function

    ''' <summary>
    ''' Checks the eight-byte PNG signature, then walks chunks until IEND, the end of the file, or a
    ''' chunk whose size cannot fit, collecting size, bit depth and density. Only a failed open or a
    ''' wrong signature returns False; an early stop on a bad chunk still returns True.
    ''' </summary>
    Public Function PNGread_GetImageInfo(pngFileName As String, ByRef pngWidth As Integer, ByRef pngHeight As Integer, ByRef pngDPIx As Integer, ByRef pngDPIy As Integer, ByRef pngBitsPerPixel As Integer, Optional pngOffset As Long = 1) As Boolean
        pngDPIx = 0 : pngDPIy = 0
        ' Positions start at 1, so lower values are clamped to 1.
        Dim pngChunkOffset As Long = pngOffset : If pngChunkOffset < 1 Then pngChunkOffset = 1
        Dim tempFileNum As Long
        On Error GoTo PNGreadGetImageInfo_Error 'or, rather, FILE NOT FOUND
        FileNum_OpenBINARY_ReadOnly(pngFileName, tempFileNum)
        Dim fileSize As Long = FileNum_GetFileSize(tempFileNum)
        On Error GoTo 0

        Dim bytes() As Byte
        Dim PNGsignature As String = Chr(137) & "PNG" & vbCrLf & Chr(26) & vbLf
        Dim first8bytes As String : first8bytes = New String(vbNullChar, 8)
        FileNum_Binary_GetString(tempFileNum, pngChunkOffset, 8, first8bytes)
        If first8bytes <> PNGsignature Then
            GoTo PNGreadGetImageInfo_Error
        End If
        ' The chunk walk starts right after the signature.
        pngChunkOffset += 8 'move past PNG signature
        Dim chunkLength As Integer
        Dim chunkType As String = ""
        Do
            If pngChunkOffset > fileSize Then Exit Do
            PNGfile_ReadChunk(pngFileName, pngChunkOffset, chunkLength, chunkType, tempFileNum)
            ' With one-based positions, fileSize - pngChunkOffset + 1 is the number of bytes left,
            ' so a chunk longer than that, or one too small to hold its own header, ends the walk.
            If chunkLength < 12 OrElse chunkLength > fileSize - pngChunkOffset + 1 Then Exit Do
            ' At least 17 bytes are required so that index 16 is inside the array.
            If chunkType = "IHDR" AndAlso chunkLength >= 17 Then
                ReDim bytes(chunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, pngChunkOffset, bytes.Length, bytes)
                PNG_GetIHDRinfo(bytes, pngWidth, pngHeight, pngBitsPerPixel)
            ElseIf chunkType = "pHYs" AndAlso chunkLength >= 17 Then
                ReDim bytes(chunkLength - 1)
                FileNum_Binary_GetBytes(tempFileNum, pngChunkOffset, bytes.Length, bytes)
                PNG_GetpHYsinfo(bytes, pngDPIx, pngDPIy)
            ElseIf chunkType = "IEND" Then
                Exit Do
            End If
            ' The size includes the header and CRC, so adding it lands on the next chunk's length
            ' field.
            pngChunkOffset += chunkLength
        Loop
        FileNum_Close(tempFileNum)
        Return True
PNGreadGetImageInfo_Error:
        ' Reached only through the explicit GoTo, since runtime errors after the open are no
        ' longer trapped.
        FileNum_Close(tempFileNum)
        pngWidth = 0 : pngHeight = 0 : pngDPIx = 0 : pngDPIy = 0 : pngBitsPerPixel = 0 : Return False
    End Function

End Module
