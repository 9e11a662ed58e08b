' Moves raw pixel bytes between GDI+ bitmaps or the DIB behind a device context and managed
' arrays, and builds small 8x8 pixel tiles inside such arrays. The read methods find or lock the
' pixel memory, copy it row by row with Marshal.Copy, and hand back a signed stride whose negative
' sign marks the row-reversed walk. hDC_PutImageBytes derives the same stride and walks rows in
' the same order when writing, and the clear routines build a full frame in memory before writing
' it that way. IntPtr_Add supplies the 64-bit pointer steps for these walks. The tile builders
' size a buffer with ImageBytes_Create, paint a background, then set pixels, while
' ImageBytes_GetOffsetFromXY and the bit-position helper turn coordinates into byte and bit
' positions.
Imports System.Runtime.InteropServices 'Needed for Marshal commands
Imports System.Drawing.Imaging.PixelFormat
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Windows.Forms


Partial Module modDC

    ''' <summary>
    ''' Copies every pixel row of objBMP into retBytes and returns the signed stride. A
    ''' Format32bppRgb request is read as Format24bppRgb, so the caller gets 3 bytes per pixel plus
    ''' row padding, not 4. Example: a 10x5 bitmap at 24bpp has 30 bytes of pixels per row, padded
    ''' by GDI+ to a 32-byte stride, so retBytes holds 160 bytes.
    ''' </summary>
    Public Sub Image_GetBytes(ByVal objBMP As Bitmap, _
                          ByRef retBytes() As Byte, _
                           ByVal currPxlFormat As Imaging.PixelFormat, _
                           ByRef retStrideBytes As Integer)

        'Get the bytes from the objBMP passed in

        If currPxlFormat = Imaging.PixelFormat.Format32bppRgb Then currPxlFormat = Imaging.PixelFormat.Format24bppRgb

        Dim bmpData As Imaging.BitmapData = Nothing
        ' LockBits converts to currPxlFormat when the bitmap holds another format; the lock must
        ' be released by UnlockBits below before the bitmap is drawn or locked again.
        bmpData = objBMP.LockBits(New Rectangle(0, 0, objBMP.Width, objBMP.Height), _
                                  Imaging.ImageLockMode.ReadOnly, currPxlFormat)

        ' Negative when rows run backward in memory from Scan0; the sign picks the copy branch
        ' below and is handed to the caller unchanged.
        Dim SrcStride As Integer = bmpData.Stride 'offset needed to get the next line of pixels (in array of bytes)
        Dim ImgStrideABS As Integer = Math.Abs(SrcStride)

        Dim bmpScan0 As IntPtr = bmpData.Scan0

        ' The total number of bytes in the bitmap is the stride times the pic height.
        Dim totalBytes As Integer = ImgStrideABS * objBMP.Height

        ' These are all the bytes of an image
        ReDim retBytes(totalBytes - 1)

        'Image Format is correct. Now just get the pixels.
        If SrcStride < 0 Then 'image is bottom-up'
            ' Write position in retBytes, advancing one full padded row per pass.
            Dim bkIdx As Integer = 0
            Dim idx As Integer
            Dim p1 As IntPtr = IntPtr_Add(bmpScan0, ImgStrideABS * (objBMP.Height - 1))
            p1 = bmpData.Scan0

            ' p1 starts at Scan0 and each pass adds the negative stride, so rows are read in the
            ' order GDI+ lists them and land in retBytes top row first, the same layout the
            ' top-down branch produces.
            For idx = 0 To objBMP.Height - 1
                Marshal.Copy(p1, retBytes, bkIdx, Math.Abs(SrcStride))

                p1 = New IntPtr(p1.ToInt64() + SrcStride)
                bkIdx += Math.Abs(SrcStride)
            Next
        Else 'image is top-down
            ' With a positive stride the rows are contiguous from Scan0, so one copy of |stride| *
            ' height bytes takes the whole image, padding included.
            Marshal.Copy(bmpScan0, retBytes, 0, totalBytes)
        End If


        ' Must follow the copy: Scan0 stops being valid once the bits are released.
        objBMP.UnlockBits(bmpData)

        ' Returned signed so the caller can tell the source row order; offsets into retBytes
        ' should use its absolute value.
        retStrideBytes = SrcStride

    End Sub

    ''' <summary>
    ''' Same read as Image_GetBytes but into an Integer array, one element per four bytes. Because a
    ''' 32bppRgb request is still read as 24bpp, an element then holds bytes of adjacent pixels
    ''' rather than exactly one pixel. Example: 10x5 at 24bpp gives a 32-byte stride, 160 bytes, 40
    ''' Integers, 8 per row.
    ''' </summary>
    Public Sub Image_GetBytes_AsINTs(ByVal objBMP As Bitmap, _
                          ByRef retINTs() As Integer, _
                           ByVal currPxlFormat As Imaging.PixelFormat, _
                           ByRef retStrideBytes As Integer)

        'Get the bytes from the objBMP passed in

        If currPxlFormat = Imaging.PixelFormat.Format32bppRgb Then currPxlFormat = Imaging.PixelFormat.Format24bppRgb

        Dim bmpData As Imaging.BitmapData = Nothing
        bmpData = objBMP.LockBits(New Rectangle(0, 0, objBMP.Width, objBMP.Height), _
                                  Imaging.ImageLockMode.ReadOnly, currPxlFormat)

        Dim SrcStride As Integer = bmpData.Stride 'offset needed to get the next line of pixels (in array of bytes)
        Dim ImgStrideABS As Integer = Math.Abs(SrcStride)

        Dim bmpScan0 As IntPtr = bmpData.Scan0

        ' The total number of bytes in the bitmap is the stride times the pic height.
        Dim totalBytes As Integer = ImgStrideABS * objBMP.Height

        ' Find the start of the first pixel row -- varies depending on
        ' whether the bitmap is bottom-up or top-down.
        ' These are all the bytes of an image
        ReDim retINTs(totalBytes \ 4 - 1)

        'Image Format is correct. Now just get the pixels.
        If SrcStride < 0 Then 'image is bottom-up'
            Dim bkIdx As Integer = 0
            Dim idx As Integer
            ' This branch starts the walk |stride| * (height - 1) bytes past Scan0 and then moves
            ' by the negative stride for each row.
            Dim p1 As IntPtr = IntPtr_Add(bmpScan0, ImgStrideABS * (objBMP.Height - 1))


            For idx = 0 To objBMP.Height - 1
                ' Counts here are in Integers, so a row of ImgStrideABS bytes is ImgStrideABS \ 4
                ' elements; GDI+ pads rows to four bytes, so the division drops nothing.
                Marshal.Copy(p1, retINTs, bkIdx, ImgStrideABS \ 4)
                p1 = IntPtr_Add(p1, SrcStride)
                bkIdx += ImgStrideABS \ 4
            Next
        Else 'image is top-down

            ' Top-down: the whole buffer in one copy of totalBytes \ 4 Integers.
            Marshal.Copy(bmpScan0, retINTs, 0, totalBytes \ 4)

        End If


        objBMP.UnlockBits(bmpData)

        ' Signed byte stride, not an Integer count; divide its absolute value by 4 to index rows
        ' in retINTs.
        retStrideBytes = SrcStride

    End Sub

    ''' <summary>
    ''' Maps a bits-per-pixel count to a PixelFormat and delegates to the overload below. Only 1, 8,
    ''' 16, 24 and 32 are handled; any other value returns without touching retBytes or
    ''' tempStrideBytes. 32 is sent as Format32bppArgb, so the 32bpp sign rule there depends on
    ''' imgBPP rather than on the format.
    ''' </summary>
    Public Sub hDC_GetImageBytes(ByVal hDC As IntPtr, _
                             ByRef retBytes() As Byte, _
                             ByVal imgBPP As Integer, _
                             ByRef tempStrideBytes As Integer)

        'This is a convenience sub, with a BPP parameter

        Select Case imgBPP
            Case 1 : Call hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format1bppIndexed, tempStrideBytes)
            Case 8 : Call hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format8bppIndexed, tempStrideBytes)
            Case 16 : Call hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format16bppRgb555, tempStrideBytes)
            Case 24 : Call hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format24bppRgb, tempStrideBytes)
            Case 32 : Call hDC_GetImageBytes(hDC, retBytes, Imaging.PixelFormat.Format32bppArgb, tempStrideBytes)
        End Select

    End Sub

    ''' <summary>
    ''' Reads the pixel memory of the DIB selected into hDC into retBytes and returns a stride whose
    ''' sign records the row order used. Width and height come from hDIB_GetInfo on the DC's bitmap,
    ''' the pixels come from hDC_GetDIBpointer, and the stride is recomputed from width and bit
    ''' depth.
    ''' </summary>
    Public Sub hDC_GetImageBytes(ByVal hDC As IntPtr, _
                                ByRef retBytes() As Byte, _
                                ByVal dcCurrPixelFormat As Imaging.PixelFormat, _
                                ByRef tempStrideBytes As Integer)

        Dim dcWidth As Integer
        Dim dcHeight As Integer

        ' Default depth unless the info call changes it; it feeds both the recomputed stride and
        ' the 32bpp sign rule.
        Dim imgBPP As Integer = 24
        Dim hBitMap As IntPtr = hDC_GetHBitMap(hDC)
        Dim tmpPtr As IntPtr = hDIB_GetInfo(hBitMap, dcWidth, dcHeight, _
                                            tempStrideBytes, 0, imgBPP)
        ' The pointer from hDIB_GetInfo is replaced, so copying starts at the DC's own DIB
        ' pointer.
        tmpPtr = hDC_GetDIBpointer(hDC)

        'The helper functions return negative number
        'Need to flip it to match the rest of the API
        tempStrideBytes = Image_GetBytesPerScanLine(dcWidth, imgBPP, 4)


        ' The rules below negate the stride for 24bppRgb requests, for Undefined at 24bpp or more,
        ' for 32bppRgb (which also forces imgBPP to 32) and for any 32bpp depth. Each acts only on
        ' a positive value, so a stride already negative is kept; a stride still positive
        ' afterwards takes the top-down copy.
        If (dcCurrPixelFormat = Imaging.PixelFormat.Format24bppRgb And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (dcCurrPixelFormat = Imaging.PixelFormat.Undefined And imgBPP >= 24 And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (dcCurrPixelFormat = Imaging.PixelFormat.Format32bppRgb And tempStrideBytes > 0) Then
            imgBPP = 32
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (imgBPP = 32 And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (imgBPP = 1 And tempStrideBytes > 0) Then
        End If


        Dim ImgStrideABS As Integer = Math.Abs(tempStrideBytes)

        ' Example: if the helper gives 32 for a 10-pixel 24bpp row, the first rule makes the
        ' stride -32, ImgStrideABS is 32, and a 5-row DC needs 160 bytes.
        Dim DIBPixelBytes As Integer = ImgStrideABS * dcHeight
        ReDim retBytes(DIBPixelBytes - 1)

        'Tell the compiler to chill
        Dim tmpArray(0) As Byte

        'Move Pointer to first pixel
        Dim p2 As IntPtr = tmpPtr

        'Image Format is correct. Now just get the pixels.
        Dim bkIdx As Integer
        Dim idx As Integer
        If tempStrideBytes < 0 Then 'image is bottom-up'
            bkIdx = 0
            ' p1 starts at the last row in memory and each pass subtracts |stride|, so the
            ' highest-addressed row is copied first. For a bottom-up DIB, whose memory begins with
            ' the image's bottom row, this leaves retBytes in top-row-first order, matching
            ' Image_GetBytes.
            Dim p1 As IntPtr = IntPtr_Add(p2, ImgStrideABS * (dcHeight - 1))
            For idx = 0 To dcHeight - 1
                Marshal.Copy(p1, retBytes, bkIdx, ImgStrideABS)
                p1 = IntPtr.Add(p1, tempStrideBytes)
                bkIdx += ImgStrideABS
            Next
        Else 'image is top-down
            ' Positive stride: rows are taken in memory order with a single copy.
            Marshal.Copy(p2, retBytes, 0, DIBPixelBytes)
        End If

    End Sub

    ''' <summary>
    ''' Offsets a pointer by a signed byte count through Int64 arithmetic, so negative strides step
    ''' backward and 64-bit addresses are not truncated. In a 32-bit process a sum outside the
    ''' 32-bit range makes the IntPtr constructor throw OverflowException.
    ''' </summary>
    Public Function IntPtr_Add(ByVal inpPtr As IntPtr, ByVal intToAdd As Long) As IntPtr

        Dim newPointer As IntPtr = _
        New IntPtr(inpPtr.ToInt64() + intToAdd)

        Return newPointer


    End Function

    ''' <summary>
    ''' Fills a 24bpp DC with one color by building a full frame of height * |stride| bytes and
    ''' writing it with hDC_PutImageBytes. Black needs no work because a new Byte array is all
    ''' zeros, white is a single MemSet to &amp;HFF, and any other color fills row 0 and copies it
    ''' down.
    ''' </summary>
    Private Sub hDC_Clear24(ByVal hDC As IntPtr, _
                        ByVal bkColor As Integer, _
                        ByVal dcWidth As Integer, _
                        ByVal dcHeight As Integer)

        Dim pixelBits(0) As Byte
        Dim strideByte As Integer = DIB_GetBytesPerScanLine(dcWidth, 24)

        ReDim pixelBits(dcHeight * Math.Abs(strideByte) - 1)

        'for speed, set the Abs(...) value in a variable outside the loop so it don't get recalculated on every iteration.
        Dim strideAbs As Integer = Math.Abs(strideByte)
        Dim bufferCounter As Integer = 0
        Dim imgWidth As Integer = 0
        Dim bkColorBytes(3) As Byte

        ' BitConverter yields the Integer's bytes low byte first on little-endian Windows, so
        ' &HFF8000 becomes 00 80 FF 00, and only the first three go into each pixel.
        bkColorBytes = BitConverter.GetBytes(bkColor)

        If bkColor = CInt(&HFFFFFF) Then
            MemSet(pixelBits, &HFF, pixelBits.Length)
        ElseIf bkColor = 0 Then
            'Nothing needed
        Else
            ' Row 0 is passed dcWidth * 3 bytes, the pixel part of one row, with the color's first
            ' 3 bytes as the pattern.
            Call ArrayB_PatternFill(pixelBits, dcWidth * 3, 0, bkColorBytes, 3)
            ' Copying whole rows of strideAbs bytes from row 0 avoids refilling each row; with
            ' height 5 this makes 4 copies, to offsets strideAbs through 4 * strideAbs.
            For rowIdx As Integer = 1 To dcHeight - 1
                Array.Copy(pixelBits, 0, pixelBits, rowIdx * strideAbs, strideAbs)
            Next
        End If


        ' hDC_PutImageBytes takes width and height from the DC itself, so the dcWidth and dcHeight
        ' used to size this buffer have to match them.
        Call hDC_PutImageBytes(hDC, pixelBits, Imaging.PixelFormat.Format24bppRgb)

    End Sub

    ''' <summary>
    ''' 32bpp counterpart of hDC_Clear24: each pixel is the four bytes of bkColor low byte first, so
    ''' the top byte lands in the fourth, alpha, position; &amp;HFFFFFF gives FF FF FF 00. There is
    ''' no white shortcut, and black again relies on the zeroed array.
    ''' </summary>
    Private Sub hDC_Clear32(ByVal hDC As IntPtr, _
            ByVal bkColor As Integer, _
            ByVal dcWidth As Integer, _
            ByVal dcHeight As Integer)

        Dim pixelBits(0) As Byte
        Dim strideByte As Integer = DIB_GetBytesPerScanLine(dcWidth, 32)

        ReDim pixelBits(dcHeight * Math.Abs(strideByte) - 1)

        'for speed, set the Abs(...) value in a variable outside the loop so it don't get recalculated on every iteration.
        Dim strideAbs As Integer = Math.Abs(strideByte)
        Dim bufferCounter As Integer = 0
        Dim imgWidth As Integer = 0
        Dim bkColorBytes(3) As Byte

        bkColorBytes = BitConverter.GetBytes(bkColor)

        If bkColor = 0 Then
            'Nothing needed
        Else
            ' With 4-byte pixels the pattern runs over the whole buffer at once instead of row by
            ' row.
            Call ArrayB_PatternFill(pixelBits, pixelBits.Length, 0, bkColorBytes, 4)
        End If

        Call hDC_PutImageBytes(hDC, pixelBits, Imaging.PixelFormat.Format32bppArgb)

    End Sub

    ''' <summary>
    ''' Mirror of the BPP overload of hDC_GetImageBytes; depths other than 1, 8, 16, 24 and 32
    ''' return without writing anything.
    ''' </summary>
    Public Sub hDC_PutImageBytes(ByVal hDC As IntPtr, _
                              ByRef newBytes() As Byte, _
                              ByVal dcBPP As Integer)

        'This is a convenience sub, with a BPP parameter
        Select Case dcBPP
            Case 1 : Call hDC_PutImageBytes(hDC, newBytes, Imaging.PixelFormat.Format1bppIndexed)
            Case 8 : Call hDC_PutImageBytes(hDC, newBytes, Imaging.PixelFormat.Format8bppIndexed)
            Case 16 : Call hDC_PutImageBytes(hDC, newBytes, Imaging.PixelFormat.Format16bppRgb555)
            Case 24 : Call hDC_PutImageBytes(hDC, newBytes, Imaging.PixelFormat.Format24bppRgb)
            Case 32 : Call hDC_PutImageBytes(hDC, newBytes, Imaging.PixelFormat.Format32bppArgb)
        End Select

    End Sub

    ''' <summary>
    ''' Writes newBytes into the DIB selected into hDC, choosing row order by the sign of a stride
    ''' derived from the DC width and the format's bit depth, with the same rules hDC_GetImageBytes
    ''' applies when reading. Width and height come from hDC_GetDimensions here, so a buffer read
    ''' earlier goes back into the same rows only if these agree with the values the read used.
    ''' </summary>
    Public Sub hDC_PutImageBytes(ByVal hDC As IntPtr, _
                              ByRef newBytes() As Byte, _
                              ByVal dcCurrPixelFormat As Imaging.PixelFormat)

        Dim hBitMap As IntPtr = hDC_GetHBitMap(hDC)
        Dim dcWidth As Integer
        Dim dcHeight As Integer
        Call hDC_GetDimensions(hDC, dcWidth, dcHeight)
        Dim DIBPointer As IntPtr = hDC_GetDIBpointer(hDC)

        Dim imgBPP As Integer = 24
        Dim imgAlpha As Integer = 0
        ' Format16bppRgb555, which the BPP overload sends for 16, is not listed and keeps the
        ' default of 24; Indexed maps to 16.
        Select Case dcCurrPixelFormat
            Case Imaging.PixelFormat.Format1bppIndexed : imgAlpha = 1 : imgBPP = 1
            Case Imaging.PixelFormat.Format4bppIndexed : imgAlpha = 1 : imgBPP = 4
            Case Imaging.PixelFormat.Format8bppIndexed : imgAlpha = 1 : imgBPP = 8
            Case Imaging.PixelFormat.Indexed : imgAlpha = 1 : imgBPP = 16
            Case Imaging.PixelFormat.Format24bppRgb : imgAlpha = 0 : imgBPP = 24
            Case Imaging.PixelFormat.Format32bppRgb, Imaging.PixelFormat.Format32bppArgb : imgAlpha = 0 : imgBPP = 32
        End Select

        Dim tempStrideBytes As Integer = 0
        tempStrideBytes = Image_GetBytesPerScanLine(dcWidth, imgBPP, 4)

        ' Same sign rules as the read side; 32bppRgb needs no separate rule here because the
        ' Select above already set imgBPP to 32.
        If (dcCurrPixelFormat = Imaging.PixelFormat.Format24bppRgb And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (dcCurrPixelFormat = Imaging.PixelFormat.Undefined And imgBPP >= 24 And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (imgBPP = 32 And tempStrideBytes > 0) Then
            tempStrideBytes = tempStrideBytes * -1
        End If

        If (imgBPP = 1 And tempStrideBytes > 0) Then
        End If


        Dim ImgStrideABS As Integer = Math.Abs(tempStrideBytes)

        ' Only the top-down path uses the array length, copying all of newBytes; the bottom-up
        ' path copies dcHeight rows of |stride| bytes, so newBytes must hold at least |stride| *
        ' dcHeight bytes.
        Dim DIBPixelBytes As Integer = newBytes.Length

        'Tell the compiler to chill
        Dim tmpArray(0) As Byte

        'Move Pointer to first pixel
        Dim p2 As IntPtr = DIBPointer

        'Image Format is correct. Now just put the pixels.
        Dim bkIdx As Integer
        Dim idx As Integer
        If tempStrideBytes < 0 Then 'image is bottom-up'
            bkIdx = 0
            ' Row 0 of newBytes goes to the highest-addressed row and later rows move backward,
            ' the same walk the read uses, so rows return to the places hDC_GetImageBytes took
            ' them from.
            Dim p1 As IntPtr = IntPtr_Add(p2, ImgStrideABS * (dcHeight - 1))
            For idx = 0 To dcHeight - 1
                Marshal.Copy(newBytes, bkIdx, p1, ImgStrideABS)
                p1 = IntPtr.Add(p1, tempStrideBytes)
                bkIdx += ImgStrideABS
            Next
        Else 'image is top-down
            Marshal.Copy(newBytes, 0, p2, DIBPixelBytes)
        End If

    End Sub


    ''' <summary>
    ''' Byte offset of pixel (posX, posY) in a buffer with rows of imgStrideABS bytes. At 1bpp the
    ''' result is fractional: the whole part is the byte and the fraction, in eighths, is the
    ''' pixel's place in it. Example: x 10, y 2, stride 4 at 1bpp gives 8 + 1.25 = 9.25; at 24bpp
    ''' with stride 32 it gives 64 + 30 = 94. For other depths below 8, imgBPP \ 8 is 0 and posX
    ''' drops out.
    ''' </summary>
    Public Function ImageBytes_GetOffsetFromXY(ByVal posX As Integer, _
                                                   ByVal posY As Integer, _
                                                   ByVal imgBPP As Integer, _
                                                   ByVal imgStrideABS As Integer) As Double

        If (imgBPP = 1) Then
            ' / produces a Double, which keeps the eighth-of-a-byte fraction that integer division
            ' would lose.
            Return (posY * imgStrideABS) + (posX * (imgBPP / 8))
        Else
            Return (posY * imgStrideABS) + (posX * (imgBPP \ 8))
        End If

    End Function

    ''' <summary>
    ''' Builds an 8x8 tile of two crossing diagonals, each two pixels thick, in patternColor1 over
    ''' patternColor0.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_CrossDiagonal(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        ' For 1bpp, ImageBytes_Create pads an 8-pixel row to 4 bytes (32 bytes in all); the tile
        ' is repacked as 8 bytes with a 1-byte stride, one byte per row.
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ' First stroke: the 15 pairs whose two values sum to 7 or 8, a staircase from (7,0) to
        ' (0,7); the two ends are diagonal neighbours once the tile repeats, so the line continues
        ' across tiles.
        ImageBytes_SetPixel(patternBytes, 7, 0, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 7, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 7, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 0, 7, patternBPP, patternStride, patternColor1)

        ' Second stroke: the 15 pairs whose second value exceeds the first by 0 or 1, from (0,0)
        ' to (7,7); (3,4) and (4,4) belong to both strokes and are simply set again.
        ImageBytes_SetPixel(patternBytes, 0, 0, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 0, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 7, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 7, 7, patternBPP, patternStride, patternColor1)

        Return patternBytes

    End Function

    ''' <summary>
    ''' Tile with one full-length line across and one down, both at offset 3, so tiling gives a grid
    ''' with an 8-pixel period.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_CrossHV(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ImageBytes_DrawHLine(patternBytes, 0, 3, patternBPP, patternStride, patternColor1, 8)
        ImageBytes_DrawVLine(patternBytes, 3, 0, patternBPP, patternStride, patternColor1, 8)

        Return patternBytes
    End Function

    ''' <summary>
    ''' Tile with one full-width line at offset 3, giving horizontal stripes 8 pixels apart when
    ''' tiled.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_Horizontal(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ImageBytes_DrawHLine(patternBytes, 0, 3, patternBPP, patternStride, patternColor1, 8)

        Return patternBytes
    End Function

    ''' <summary>
    ''' Tile with one full-height line at offset 3, giving vertical stripes 8 pixels apart when
    ''' tiled.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_Vertical(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ImageBytes_DrawVLine(patternBytes, 3, 0, patternBPP, patternStride, patternColor1, 8)

        Return patternBytes
    End Function

    ''' <summary>
    ''' Tile holding only the sum-7-or-8 staircase used as the first stroke of the cross-diagonal
    ''' tile.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_DiagonalUp(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ImageBytes_SetPixel(patternBytes, 7, 0, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 7, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 7, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 0, 7, patternBPP, patternStride, patternColor1)

        Return patternBytes

    End Function

    ''' <summary>
    ''' Tile holding only the difference-0-or-1 staircase used as the second stroke of the
    ''' cross-diagonal tile.
    ''' </summary>
    Public Function ImageBytes_GetHatchPattern_8x8_DiagonalDown(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        ImageBytes_SetPixel(patternBytes, 0, 0, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 0, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 1, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 1, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 2, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 2, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 3, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 3, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 4, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 4, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 5, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 5, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 6, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 6, 7, patternBPP, patternStride, patternColor1)
        ImageBytes_SetPixel(patternBytes, 7, 7, patternBPP, patternStride, patternColor1)

        Return patternBytes

    End Function

    ''' <summary>
    ''' Picks one of several fixed 8x8 dither tiles by patternPct, each band's color1 coverage at or
    ''' below its upper bound: under 3 sets 1 pixel (1.6%), under 11 sets 6 (9.4%), under 21 sets 10
    ''' (15.6%), under 36 sets 20 (31.3%), under 56 sets 34 (53.1%), under 81 sets 47 (73.4%), under
    ''' 100 sets 62 (96.9%), and 100 or more sets all 64. Zero or negative leaves plain color0.
    ''' </summary>
    Public Function ImageBytes_GetShadingPattern_8x8(ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()

        'Purpose : Fill in a pattern that is to be tiled.

        Dim patternBytes(0) As Byte
        Dim patternStride As Integer

        ImageBytes_Create(patternBytes, 8, 8, patternBPP, patternStride)
        If patternBPP = 1 Then  'image is 1bpp
            patternStride = 1
            ReDim patternBytes(7)
        End If

        'Clear the image to the backcolor                
        ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor0, 8, 8)
        'Draw in the pattern
        If patternPct > 0 Then
            ' The bands are tested in ascending order, so the first bound above patternPct wins;
            ' e.g. 25 fails under 3, under 11 and under 21, and draws the 20-pixel tile.
            If patternPct < 3 Then
                ImageBytes_SetPixel(patternBytes, 2, 2, patternBPP, patternStride, patternColor1)

            ElseIf patternPct < 11 Then
                ImageBytes_SetPixel(patternBytes, 7, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 0, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 2, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 4, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 6, patternBPP, patternStride, patternColor1)

            ElseIf patternPct < 21 Then
                ImageBytes_SetPixel(patternBytes, 2, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 1, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 2, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 2, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 6, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 7, patternBPP, patternStride, patternColor1)

            ElseIf patternPct < 36 Then
                ImageBytes_SetPixel(patternBytes, 5, 0, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 1, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 2, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 3, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 3, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 3, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 1, 4, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 2, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 5, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 2, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 6, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 2, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 7, patternBPP, patternStride, patternColor1)

            ElseIf patternPct < 56 Then
                ImageBytes_SetPixel(patternBytes, 2, 0, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 0, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 0, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 0, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 2, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 1, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 1, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 2, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 2, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 3, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 5, 3, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 3, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 3, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 4, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 1, 4, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 4, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 4, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 1, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 6, 5, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 7, 5, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 1, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 2, 6, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 6, patternBPP, patternStride, patternColor1)

                ImageBytes_SetPixel(patternBytes, 0, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 1, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 2, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 3, 7, patternBPP, patternStride, patternColor1)
                ImageBytes_SetPixel(patternBytes, 4, 7, patternBPP, patternStride, patternColor1)

            ElseIf patternPct < 81 Then
                'filling in white spaces
                'Base color is now the Foreground color
                ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor1, 8, 8)
                'draw the hole1
                ImageBytes_SetPixel(patternBytes, 0, 0, patternBPP, patternStride, patternColor0)
                ' Past half coverage the tile is drawn inverted: solid color1, then color0 holes,
                ' a 3x3 corner block and an 8-pixel blob below and right of centre, leaving 47 of
                ' 64 pixels in color1.
                ImageBytes_SetPixel(patternBytes, 1, 0, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 2, 0, patternBPP, patternStride, patternColor0)

                ImageBytes_SetPixel(patternBytes, 0, 1, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 1, 1, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 2, 1, patternBPP, patternStride, patternColor0)

                ImageBytes_SetPixel(patternBytes, 0, 2, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 1, 2, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 2, 2, patternBPP, patternStride, patternColor0)

                'draw the hole2
                ImageBytes_SetPixel(patternBytes, 5, 4, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 6, 4, patternBPP, patternStride, patternColor0)

                ImageBytes_SetPixel(patternBytes, 4, 5, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 5, 5, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 6, 5, patternBPP, patternStride, patternColor0)

                ImageBytes_SetPixel(patternBytes, 4, 6, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 5, 6, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 6, 6, patternBPP, patternStride, patternColor0)

            ElseIf patternPct < 100 Then
                '6
                ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor1, 8, 8)
                ' Just two holes remain, leaving 62 of 64 pixels in color1.
                ImageBytes_SetPixel(patternBytes, 4, 4, patternBPP, patternStride, patternColor0)
                ImageBytes_SetPixel(patternBytes, 1, 7, patternBPP, patternStride, patternColor0)

            Else
                '7
                ImageBytes_DrawRect(patternBytes, 0, 0, patternBPP, patternStride, patternColor1, 8, 8)
            End If
        End If

        Return patternBytes

    End Function


    ''' <summary>
    ''' Allocates a new zero-filled imgBytes and returns the unsigned stride: bits per row rounded
    ''' up to a multiple of 32, then divided by 8, so every row is a multiple of 4 bytes. Examples:
    ''' 8 pixels at 1bpp is 8 bits, rounded to 32, so 4 bytes; 10 pixels at 24bpp is 240, rounded to
    ''' 256, so 32 bytes. Old contents are discarded, and a zero width or height yields an empty
    ''' array.
    ''' </summary>
    Public Sub ImageBytes_Create(ByRef imgBytes() As Byte, _
                                      ByVal imgWidth As Integer, _
                                      ByVal imgHeight As Integer, _
                                      ByVal imgBPP As Integer, _
                                      ByRef retStrideBytesABS As Integer)

        If imgBPP = 1 Then 'dealing with monochrome image
        End If

        retStrideBytesABS = imgWidth * imgBPP

        ' Widths already on a 32-bit boundary skip the round-up; 32 pixels at 1bpp stays 32 bits,
        ' 4 bytes.
        If retStrideBytesABS Mod 32 <> 0 Then
            retStrideBytesABS = retStrideBytesABS + (32 - (retStrideBytesABS Mod 32))
        End If

        retStrideBytesABS = retStrideBytesABS \ 8

        'get memory for our new bytes
        ReDim imgBytes((retStrideBytesABS * imgHeight) - 1)


    End Sub


    ''' <summary>
    ''' Turns the fraction from ImageBytes_GetOffsetFromXY into a bit index counted from the most
    ''' significant bit: fraction 0 is bit 7 and 0.875 is bit 0, that is 7 minus fraction times 8.
    ''' Values below 1, negatives included, skip the whole-part removal.
    ''' </summary>
    Private Function ImageBytes_1bit_GetBitPosFromDecimal(ByVal decimalVal As Double) As Integer

        Dim idx As Integer 'bit position
        Dim intVal As Integer


        'Helper function to take the fractional part and return a bit position
        'Has no bit-shifting logic (bypass if needed for the given byte in memory).


        If decimalVal >= 1 Then
            ' CInt rounds to nearest and can overshoot, so the check below brings it down to the
            ' floor. Example 9.75: CInt gives 10, corrected to 9, leaving 0.75 and bit 1; 9.25
            ' gives 9, leaving 0.25 and bit 5.
            intVal = CInt(decimalVal)

            If intVal > decimalVal Then
                intVal -= 1
            End If

            decimalVal -= intVal
        End If


        ' Exact Double matches work because eighths are exact binary fractions and subtracting a
        ' whole number keeps them exact. Any other fraction reaches Case Else and idx keeps its
        ' default of 0, the same result as 0.875.
        Select Case decimalVal
            Case 0.0 : idx = 7
            Case 0.125 : idx = 6
            Case 0.25 : idx = 5
            Case 0.375 : idx = 4
            Case 0.5 : idx = 3
            Case 0.625 : idx = 2
            Case 0.75 : idx = 1
            Case 0.875 : idx = 0
            Case Else
                'This means we are not a straight 1bit color.
        End Select


        Return idx

    End Function

End Module
