' Draws into and reads from raw pixel buffers held as byte arrays, each described only by bits per
' pixel and absolute stride, with the row count taken as buffer length \ stride. The line,
' rectangle and bit-pattern routines all end in ImageBytes_SetPixel or ImageBytes_DrawHLine, which
' turn X/Y into a byte offset through ImageBytes_GetOffsetFromXY; at 1 bpp the fractional part of
' that offset picks the bit. On little-endian hosts, colors travel as Integers whose low bytes are
' written most significant first, and ImageBytes_GetPixel reads them back in the same order. The
' other helpers wrap GDI+, WPF and Win32 calls for bitmaps, icons, JPEG encoding, monitor DPI and
' arc direction, and Image_PutBytes writes a buffer back into a locked Bitmap.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Text

Partial Module modDC


#Region "DC Displays"

#End Region

#Region "DC Arc Direction"
    Private Structure Curve3pts
        Public pt1 As PointF
        Public pt2 As PointF
        Public pt3 As PointF
    End Structure

#End Region


#Region "New DC Functions 2013 Jun"

    ''' <summary>
    ''' Draws only axis-aligned lines: a shared X gives a vertical line and a shared Y gives a
    ''' horizontal one, while any other pair leaves the buffer unchanged. A single point, where both
    ''' coordinates match, takes the vertical branch and draws one pixel.
    ''' </summary>
    Public Sub ImageBytes_DrawLine_Mod90(ByRef imageBytes() As Byte,
                                         ByVal posX1 As Integer, ByVal posY1 As Integer, ByVal posX2 As Integer, ByVal posY2 As Integer,
                                          ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer)

        ' A zero stride would make the row count in the callees divide by zero, so nothing is
        ' drawn.
        If imgStrideABS = 0 Then Exit Sub

        hDC_SetLowHigh_Long(posX1, posX2)
        hDC_SetLowHigh_Long(posY1, posY2)

        If posX1 = posX2 Then

            ' Length counts both endpoints, so Y from 3 to 7 gives 7 - 3 + 1 = 5 pixels.
            Dim lineLength As Integer = posY2 - posY1 + 1
            ImageBytes_DrawVLine(imageBytes, posX1, posY1, imgBPP, imgStrideABS, pixelColorINT, lineLength)

        ElseIf posY1 = posY2 Then
            Dim lineLength As Integer = posX2 - posX1 + 1
            ImageBytes_DrawHLine(imageBytes, posX1, posY1, imgBPP, imgStrideABS, pixelColorINT, lineLength)


        End If
    End Sub

    ''' <summary>
    ''' Draws lineLength pixels downward from (posX, posY), one ImageBytes_SetPixel call per row,
    ''' after clipping the span to the buffer. Width is derived from the stride, so it can include
    ''' padding columns; height is the number of whole strides in the buffer.
    ''' </summary>
    Public Sub ImageBytes_DrawVLine(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                               ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer,
                               ByVal lineLength As Integer)


        If imgStrideABS = 0 Then Exit Sub

        ' A negative length draws upward: posY 10 with length -4 becomes rows 6 to 9.
        If lineLength < 0 Then
            posY += lineLength
            lineLength *= -1
        End If


        If posX < 0 Then Exit Sub
        ' Bytes per pixel is fractional for sub-byte depths. For example, stride 12 at 24 bpp
        ' gives 12 / 3 = 4 columns, and the Double-to-Integer assignment rounds.
        Dim imgBytesPerPixel As Double = imgBPP / 8
        Dim imgWidthINT As Integer = imgStrideABS / imgBytesPerPixel
        If posX > imgWidthINT - 1 Then Exit Sub

        ' Clip the top: posY -2 with length 5 keeps 3 pixels starting at row 0.
        If posY < 0 Then
            lineLength += posY
            posY = 0
        End If

        Dim imgHeightINT As Integer = imageBytes.Length \ imgStrideABS
        ' Clip the bottom: in a 100-row buffer, posY 95 with length 10 keeps rows 95 to 99 (length
        ' 5). If clipping leaves a length of zero or less, the loop is skipped.
        If posY + lineLength - 1 > imgHeightINT - 1 Then lineLength = imgHeightINT - posY

        Dim idxLine As Integer
        For idxLine = 0 To lineLength - 1
            ImageBytes_SetPixel(imageBytes, posX, posY + idxLine, imgBPP, imgStrideABS, pixelColorINT)
        Next


    End Sub

    ''' <summary>
    ''' Fills a rectangle (it does not outline it) by drawing one horizontal line per row.
    ''' ImageBytes_DrawHLine clips each row, so rows and columns outside the buffer are simply
    ''' skipped.
    ''' </summary>
    Public Sub ImageBytes_DrawRect(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer, _
                                   ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer, _
                                   ByVal rectWidth As Integer, ByVal rectHeight As Integer)

        If imgStrideABS = 0 Then Exit Sub

        ' Negative sizes grow left or up from the given corner: posX 20 with width -5 fills
        ' columns 15 to 19.
        If rectWidth < 0 Then
            posX += rectWidth
            rectWidth *= -1
        End If
        If rectHeight < 0 Then
            posY += rectHeight
            rectHeight *= -1
        End If

        Dim idxLine As Integer
        For idxLine = 0 To rectHeight - 1
            ImageBytes_DrawHLine(imageBytes, posX, posY + idxLine, imgBPP, imgStrideABS, pixelColorINT, rectWidth)

        Next


    End Sub

    ''' <summary>
    ''' Builds a 24 bpp Bitmap from a tightly packed R,G,B array of imgWidth x imgHeight pixels. The
    ''' bitmap's bytes are fetched with Image_GetBytes, filled row by row, written back with
    ''' Image_PutBytes and returned through NewImage.
    ''' </summary>
    Public Sub ArrayRGB_ToImage(ByRef arrayBytesRGB() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef NewImage As System.Drawing.Bitmap)

        Dim newBMP As New Bitmap(imgWidth, imgHeight, Imaging.PixelFormat.Format24bppRgb)
        Dim NewImgStride As Integer

        Dim NewImageBytes() As Byte = {0}

        Image_GetBytes(newBMP, NewImageBytes, newBMP.PixelFormat, NewImgStride)

        ' For Format24bppRgb this is 24 \ 8 = 3. Source rows are therefore imgWidth * 3 bytes with
        ' no padding, while destination rows advance by the bitmap's padded stride; at width 5
        ' that is 15 source bytes against 16 destination bytes per row.
        Dim NumBytesPerPixel As Integer = Image.GetPixelFormatSize(newBMP.PixelFormat) \ 8

        Dim NewBytesPerPixel As Integer = 3
        Dim src_stride_compact As Integer = Math.Abs(NewImgStride)
        Dim arrayStride As Integer = imgWidth * NumBytesPerPixel

        Dim idxArrayBytes_Start As Integer = 0
        Dim idxNewBytes_Start As Integer = 0
        Dim idxRow As Integer
        Dim idxPixel As Integer
        Dim idxArrayBytes As Integer
        Dim idxNewBytes As Integer = 0

        For idxRow = 0 To imgHeight - 1

            idxArrayBytes = idxArrayBytes_Start
            idxNewBytes = idxNewBytes_Start

            For idxPixel = 0 To imgWidth - 1

                ' Red and blue swap places because 24 bpp GDI+ pixels are stored as blue, green,
                ' red.
                NewImageBytes(idxNewBytes + 0) = arrayBytesRGB(idxArrayBytes + 2)
                NewImageBytes(idxNewBytes + 1) = arrayBytesRGB(idxArrayBytes + 1)
                NewImageBytes(idxNewBytes + 2) = arrayBytesRGB(idxArrayBytes + 0)

                idxArrayBytes += NumBytesPerPixel
                idxNewBytes += NewBytesPerPixel

            Next

            ' Each row restarts from its own base, so the destination's padding bytes are skipped
            ' and never written.
            idxNewBytes_Start += src_stride_compact
            idxArrayBytes_Start += arrayStride
        Next


        Image_PutBytes(newBMP, NewImageBytes)
        NewImage = newBMP


    End Sub

    ''' <summary>
    ''' Copies a block of pixels between two buffers without scaling; buffers of the same depth,
    ''' other than 1 bpp, go to the direct copy.
    ''' </summary>
    Public Sub ImageBytes_CopySectionUnscaled(ByRef srcImageBytes() As Byte, ByVal srcImgBPP As Integer, ByVal srcImgStrideABS As Integer,
                                                  ByVal srcX1 As Integer, ByVal srcY1 As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer,
                                                  ByRef dstImageBytes() As Byte, ByVal dstImgBPP As Integer, ByVal dstImgStrideABS As Integer,
                                                  ByVal dstX1 As Integer, ByVal dstY1 As Integer)

        If srcImgStrideABS = 0 Or dstImgStrideABS = 0 Then Exit Sub

        If srcImgBPP <> dstImgBPP Or srcImgBPP = 1 Then

        Else
            ImageBytes_CopySectionUnscaled_DirectCopy(srcImageBytes, srcImgBPP, srcImgStrideABS, srcX1, srcY1, srcWidth, srcHeight, _
                                                   dstImageBytes, dstImgBPP, dstImgStrideABS, dstX1, dstY1)
        End If


    End Sub

    Private Sub ImageBytes_CopySectionUnscaled_DirectCopy(ByRef srcImageBytes() As Byte, ByVal srcImgBPP As Integer, ByVal srcImgStrideABS As Integer,
                                                  ByVal srcX1 As Integer, ByVal srcY1 As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer,
                                                  ByRef dstImageBytes() As Byte, ByVal dstImgBPP As Integer, ByVal dstImgStrideABS As Integer,
                                                  ByVal dstX1 As Integer, ByVal dstY1 As Integer)

        If srcImgStrideABS = 0 Or dstImgStrideABS = 0 Then Exit Sub

        Dim dstY As Integer
        Dim srcBitPos, dstBitPos As Double

        Dim srcBytesPerPixel As Double = srcImgBPP / 8
        ' Trims the width so the block ends inside the source row, measured in pixels from the
        ' stride: a 100-pixel row with srcX1 90 and width 20 is cut to 10.
        If srcX1 + srcWidth - 1 > srcImgStrideABS / srcBytesPerPixel Then
            srcWidth = CInt(srcImgStrideABS / srcBytesPerPixel) - srcX1
        End If

        ' Applies the same trim against the destination row, using the source bytes per pixel
        ' because the two depths match here.
        If dstX1 + srcWidth - 1 > dstImgStrideABS / srcBytesPerPixel Then
            srcWidth = CInt(dstImgStrideABS / srcBytesPerPixel) - dstX1
        End If

        ' Computes the row's byte count, rounded up when it is fractional: 5 pixels at 4 bpp is
        ' 2.5 bytes, the Integer assignment rounds that to 2, and the check below makes it 3.
        Dim srcBpStroke As Integer = srcBytesPerPixel * srcWidth
        Dim srcBPSwidth As Double = srcBytesPerPixel * srcWidth
        If srcBPSwidth > srcBpStroke Then srcBpStroke += 1


        ' Takes the starting offsets of the first row in each buffer; the loop then steps each one
        ' by its own stride, one row per pass.
        srcBitPos = ImageBytes_GetOffsetFromXY(srcX1, srcY1 + 0, srcImgBPP, srcImgStrideABS)
        dstBitPos = ImageBytes_GetOffsetFromXY(dstX1, dstY1 + 0, dstImgBPP, dstImgStrideABS)
        For dstY = 0 To srcHeight - 1

            srcBitPos += srcImgStrideABS
            dstBitPos += dstImgStrideABS
        Next

    End Sub

    ''' <summary>
    ''' Draws a 1-bit pattern of inpWidth x inpHeight pixels, read most significant bit first, and
    ''' repeats each pattern pixel every inpWidth columns and inpHeight rows across a tileFillWidth
    ''' x tileFillHeight area at (posX, posY). Set bits take pixelColorINT1, and clear bits take
    ''' pixelColorINT0 only when drawZeroBits is set.
    ''' </summary>
    Public Sub ImageBytes_DrawBits_ByteArray_Tiled(ByRef imageBytes() As Byte, ByVal posX As Integer, ByRef posY As Integer,
                                        ByVal imgBPP As Integer, ByVal imgStrideABS As Integer,
                                        ByVal pixelColorINT0 As Integer, ByVal pixelColorINT1 As Integer,
                                        ByVal inpBytes() As Byte, ByVal inpBytesLen As Integer,
                                        ByVal inpWidth As Integer, ByVal inpHeight As Integer,
                                        Optional ByVal drawZeroBits As Boolean = False,
                                        Optional ByVal rowsPaddedTo8bits As Boolean = False,
                                        Optional ByVal tileFillWidth As Integer = 0, Optional ByVal tileFillHeight As Integer = 0)

        ' Builds a table of single-bit masks where BitPos(n) = 2^n, so BitPos(7) = 128 tests the
        ' leftmost pixel of a byte.
        Dim BitPos() As Byte
        ReDim BitPos(7)
        BitPos(0) = 1
        Dim idxBitMult As Integer = 1
        Do Until idxBitMult > 7
            BitPos(idxBitMult) = BitPos(idxBitMult - 1) + BitPos(idxBitMult - 1)
            idxBitMult += 1
        Loop

        ' A fill size below 1 means the pattern is drawn once.
        If tileFillWidth < 1 Then tileFillWidth = inpWidth
        If tileFillHeight < 1 Then tileFillHeight = inpHeight


        Dim imgBytesPerPixel As Double = imgBPP / 8
        Dim imgWidthINT As Integer = imgStrideABS / imgBytesPerPixel
        ' Clips the fill area to the image: posX 90 with width 20 in a 100-column image keeps 10
        ' columns. The next check does the same for rows, using the buffer's whole-stride row
        ' count.
        If posX + tileFillWidth > imgWidthINT Then tileFillWidth = imgWidthINT - posX

        Dim imgHeightINT As Integer = imageBytes.Length \ imgStrideABS
        If posY + tileFillHeight > imgHeightINT Then tileFillHeight = imgHeightINT - posY


        Dim idxTileY, idxBPP, bytePos, idxTileX As Integer
        Dim posStartX As Integer = posX
        Dim posStartY As Integer = posY

        Dim bpVal As Integer
        Dim curByte As Byte
        'n % (2^i) & (2^(i-1)) >> i-1
        'would give you the I-ith bit 
        For idxBPP = 0 To inpBytesLen - 1
            ' Only the first inpBytesLen bytes are read, whatever the array length.
            curByte = inpBytes(idxBPP)
            bytePos = 7
            Do Until bytePos < 0
                bpVal = curByte And BitPos(bytePos)

                ' A set bit is filled with pixelColorINT1. A clear bit is left as is (white) unless
                ' drawZeroBits is set, when it is filled with pixelColorINT0.
                Dim bitIsSet As Boolean = (curByte And (BitPos(bytePos))) = BitPos(bytePos)
                If bitIsSet Or drawZeroBits Then
                    Dim tileColor As Integer = If(bitIsSet, pixelColorINT1, pixelColorINT0)
                    ' Each bit is repeated every inpWidth columns and inpHeight rows across the
                    ' fill area.
                    For idxTileY = 0 To tileFillHeight - 1 Step inpHeight
                        For idxTileX = 0 To tileFillWidth - 1 Step inpWidth

                            ' Tile copies whose pixel would fall past the right or bottom edge of
                            ' the fill area are skipped, so a partial last tile is cut off rather
                            ' than spilling over.
                            If posStartX + idxTileX < posX + tileFillWidth Then
                                If posStartY + idxTileY < posY + tileFillHeight Then

                                    ImageBytes_SetPixel(imageBytes, posStartX + idxTileX, posStartY + idxTileY,
                                                        imgBPP, imgStrideABS, tileColor)


                                End If
                            End If


                        Next
                    Next
                End If

                ' Advances to the next pattern pixel, wrapping to the pattern's next row after
                ' inpWidth bits.
                posStartX += 1
                If posStartX >= inpWidth + posX Then
                    posStartX = posX
                    posStartY += 1
                    ' With padded rows, the unused low bits of the byte are skipped. For example,
                    ' inpWidth 5 uses bits 7 to 3 and ignores bits 2 to 0, so the next row starts
                    ' on the next byte.
                    If rowsPaddedTo8bits = True Then
                        Exit Do 'Skip the rest of the row b/c just passing over byte-padding.
                    End If
                End If

                bytePos -= 1
            Loop


        Next

        ' posY is ByRef and comes back one row per completed pattern row further down, so posY 10
        ' with a 4-row pattern returns 14, where a following block can start.
        posY = posStartY


    End Sub

    ''' <summary>
    ''' Draws a packed 1-bit image at (posX, posY), most significant bit first, handling rotation by
    ''' changing the step direction rather than by rearranging bits. Rows are inpWidth bits long
    ''' with no padding, so the next row starts at the very next bit, even inside a byte.
    ''' </summary>
    Public Sub ImageBytes_DrawBits_ByteArray(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                                        ByVal imgBPP As Integer, ByVal imgStrideABS As Integer,
                                        ByVal pixelColorINT0 As Integer, ByVal pixelColorINT1 As Integer,
                                        ByVal inpBytes() As Byte,
                                        ByVal inpWidth As Integer,
                                        Optional ByVal drawZeroBits As Boolean = False,
                                        Optional ByVal rotateSourceBy As Integer = 0)


        If imgStrideABS = 0 Then Exit Sub
        If inpWidth < 1 Then Exit Sub

        Dim bytePos As Integer
        Dim posStartX As Integer = posX
        Dim posStartY As Integer = posY


        Dim imgWidthINT As Integer = imgStrideABS \ (imgBPP \ 8)
        Dim imgHeightINT As Integer = imageBytes.Length \ imgStrideABS

        Dim xMod, yMod As Integer
        Dim ddXRowEnd, ddYRowEnd As Integer

        Dim ddX, ddY As Integer

        ' Rotation_GetDrawingSpecs_CCW supplies the per-bit step (ddX, ddY) and the extra step
        ' applied at each row end (ddXRowEnd, ddYRowEnd) for the rotateSourceBy angle.
        Rotation_GetDrawingSpecs_CCW(rotateSourceBy, inpWidth, imgHeightINT,
                                     xMod, yMod, ddX, ddY,
                                     ddXRowEnd, ddYRowEnd)


        'n % (2^i) & (2^(i-1)) >> i-1
        'would give you the I-ith bit

        Dim bitExaminedCounter As Integer = 0
        Dim idxBPP As Integer
        For idxBPP = 0 To inpBytes.Length - 1
            bytePos = 7
            Do Until bytePos < 0

                ' Math.Pow(2, bytePos) is the mask of the current bit, running from 128 down to 1.
                If (inpBytes(idxBPP) And CByte(Math.Pow(2, bytePos))) = Math.Pow(2, bytePos) Then  'Bit is 1 (black).
                    'Fill in imageBytes.
                    If posX < imgWidthINT Then
                        ImageBytes_SetPixel(imageBytes, posX, posY,
                                        imgBPP:=imgBPP,
                                        imgStrideABS:=imgStrideABS, pixelColorINT:=pixelColorINT1)

                    End If
                Else 'Bit is 0 (white). 
                    If drawZeroBits = True Then
                        If posX < imgWidthINT Then
                            ImageBytes_SetPixel(imageBytes, posX, posY,
                                            imgBPP:=imgBPP,
                                            imgStrideABS:=imgStrideABS, pixelColorINT:=pixelColorINT0)

                        End If
                    End If


                End If
                posX += ddX
                posY += ddY


                bitExaminedCounter += 1 'Add one to the counter of the bits examined.
                ' After inpWidth bits, the row-end step moves to the start of the next row for the
                ' current rotation. The counter runs across byte boundaries, so inpWidth 10 ends
                ' the first row two bits into the second byte.
                If bitExaminedCounter >= inpWidth Then
                    posX += ddXRowEnd
                    posY += ddYRowEnd
                    bitExaminedCounter = 0
                End If

                bytePos -= 1

            Loop


        Next

    End Sub


    ''' <summary>
    ''' Expands the eight bits of one byte into eight pixels of a one-row buffer, with the leftmost
    ''' pixel taken from the most significant bit.
    ''' </summary>
    Private Sub ImageBytes_DrawBits_ConvertBitsToBytes(ByVal imgBPP As Integer, ByVal pixelColorINT0 As Integer, ByVal pixelColorINT1 As Integer,
                                                       ByVal inpByte8pixels As Byte)
        Dim imgBytesPerPixel As Integer = imgBPP \ 8
        Dim thisRowNumBits As Integer = imgBytesPerPixel * 8
        Dim imgStrideABS As Integer = thisRowNumBits

        ' Rounds the stride up to a multiple of 4 bytes, so 6 becomes 6 + (4 - 2) = 8.
        If imgStrideABS Mod 4 <> 0 Then
            imgStrideABS += 4 - (thisRowNumBits Mod 4)
        End If

        Dim newImageBytes(imgStrideABS) As Byte

        Dim bytePos As Integer = 7
        Do Until bytePos < 0

            If (inpByte8pixels And CByte(Math.Pow(2, bytePos))) = Math.Pow(2, bytePos) Then  'Bit is 1 (black).
                ' Pixel X is 7 - bytePos, so bit 7 lands at X 0 and bit 0 at X 7.
                ImageBytes_SetPixel(newImageBytes, (7 - bytePos), 0,
                                    imgBPP:=imgBPP, imgStrideABS:=(thisRowNumBits * 2), pixelColorINT:=pixelColorINT1)

            Else 'Bit is 0 (white). 
                ImageBytes_SetPixel(newImageBytes, (7 - bytePos), 0,
                                    imgBPP:=imgBPP, imgStrideABS:=(thisRowNumBits * 2), pixelColorINT:=pixelColorINT0)
            End If


            bytePos -= 1

        Loop


    End Sub

    ''' <summary>
    ''' Draws the eight bits of inpByte8pixels numTimesToDraw times in a row as a run of pixels
    ''' walking in one direction, so 3 repeats give a 24-pixel run.
    ''' </summary>
    Public Sub ImageBytes_DrawBits(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                                        ByVal imgBPP As Integer, ByVal imgStrideABS As Integer,
                                        ByVal pixelColorINT0 As Integer, ByVal pixelColorINT1 As Integer,
                                        ByVal inpByte8pixels As Byte,
                                        Optional ByVal numTimesToDraw As Integer = 1,
                                        Optional ByVal drawZeroBits As Boolean = False,
                                        Optional ByVal drawingRotationCCW As Integer = 0)

        If imgStrideABS = 0 Then Exit Sub

        Dim bytePos As Integer
        Dim idxBPP As Integer = 0


        ' Sets the per-bit step for each CCW angle: 0 goes right, 90 goes up (Y decreasing), 180
        ' goes left and 270 goes down. Any other angle keeps these initial values and draws
        ' rightward.
        Dim xMod As Integer = 1
        Dim yMod As Integer = 0
        Select Case drawingRotationCCW
            Case 0
                xMod = 1
                yMod = 0
            Case 90
                xMod = 0
                yMod = -1
            Case 180
                xMod = -1
                yMod = 0
            Case 270
                xMod = 0
                yMod = 1
        End Select

        ' The position is not reset between repeats, so each repeat continues where the previous
        ' byte ended.
        For idxBPP = 1 To numTimesToDraw

            bytePos = 7
            Do Until bytePos < 0

                If (inpByte8pixels And CByte(Math.Pow(2, bytePos))) = Math.Pow(2, bytePos) Then  'Bit is 1 (black).
                    'Fill in imageBytes.

                    ImageBytes_SetPixel(imageBytes, posX, posY,
                                        imgBPP:=imgBPP,
                                        imgStrideABS:=imgStrideABS, pixelColorINT:=pixelColorINT1)


                Else 'Bit is 0 (white). 
                    If drawZeroBits = True Then

                        ImageBytes_SetPixel(imageBytes, posX, posY,
                                            imgBPP:=imgBPP,
                                            imgStrideABS:=imgStrideABS, pixelColorINT:=pixelColorINT0)


                    End If


                End If
                posX += xMod
                posY += yMod


                bytePos -= 1

            Loop

        Next

    End Sub

    ''' <summary>
    ''' Writes lineLength pixels of one color to the right of (posX, posY) in a single row, after
    ''' clipping. Lines longer than 20 pixels at 8 to 32 bpp go through ArrayB_PatternFill with the
    ''' color laid out as a repeating byte pattern, while 1 bpp and short lines are written pixel by
    ''' pixel.
    ''' </summary>
    Public Sub ImageBytes_DrawHLine(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                               ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer,
                               ByVal lineLength As Integer)


        ' Called before DIB_TwoPowers is read in the 1 bpp branch.
        DIB_InitConstants()


        If imgStrideABS = 0 Then Exit Sub

        ' A negative length draws leftward: posX 50 with length -10 covers columns 40 to 49.
        If lineLength < 0 Then
            posX += lineLength
            lineLength *= -1
        End If


        Dim idxPixel As Integer


        Dim imgHeightINT As Integer = imageBytes.Length \ imgStrideABS
        ' Rows outside the buffer draw nothing; columns are clipped below instead.
        If posY < 0 Then Exit Sub
        If posY > imgHeightINT - 1 Then Exit Sub


        ' Clip left: posX -3 with length 10 keeps 7 pixels starting at column 0.
        If posX < 0 Then
            lineLength += posX
            posX = 0
        End If

        Dim imgBytesPerPixel As Double = imgBPP / 8
        Dim imgWidthINT As Integer = imgStrideABS / imgBytesPerPixel
        ' Clip right against the stride-derived width: with width 100, posX 95 and length 10, 5
        ' pixels are kept.
        If posX + lineLength - 1 > imgWidthINT - 1 Then lineLength = imgWidthINT - posX


        Dim imgStartPos As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        ' Gives up if the first pixel would not fit entirely in the buffer.
        If imgStartPos > imageBytes.Length - imgBPP \ 8 Then Exit Sub

        Dim bppOffset As Double = imgBPP / 8


        'Get bytes for pixelColorINT.
        Dim colorBytes(3) As Byte
        ' After the reversal on a little-endian host, the most significant byte is colorBytes(0),
        ' so &H00112233 becomes 00 11 22 33 and each depth takes its bytes from the low end.
        colorBytes = System.BitConverter.GetBytes(pixelColorINT)
        Array.Reverse(colorBytes)

        If imgBPP = 1 Then

            For idxPixel = 0 To lineLength - 1

                ' Integer conversion rounds, so stepping back when it rounded up leaves the floor
                ' of the offset: 2.625 gives byte 2, not 3.
                Dim offset_Byte As Integer = imgStartPos
                If offset_Byte > imgStartPos Then offset_Byte -= 1
                Dim tSrcByte As Byte = imageBytes(offset_Byte)
                ' The fractional part, a multiple of 1/8 at 1 bpp, is turned into the bit index
                ' within that byte.
                Dim bitPos As Integer = ImageBytes_1bit_GetBitPosFromDecimal(imgStartPos - offset_Byte)
                ' At 1 bpp, color 1 sets the bit and every other value clears it.
                If pixelColorINT = 1 Then
                    imageBytes(offset_Byte) = (tSrcByte Or CByte(DIB_TwoPowers(bitPos)))
                Else
                    imageBytes(offset_Byte) = (tSrcByte And (255 Xor CByte(DIB_TwoPowers(bitPos))))

                End If

                imgStartPos += bppOffset

            Next

        Else 'Color bits-per-pixel.
            'Patternfill line.
            If lineLength > 20 Then 'Patternfill boost at 20 pixel length.

                ' Each case first slides the pixel's bytes to the front of colorBytes so that the
                ' pattern is its first bpp/8 bytes; at 24 bpp, 00 11 22 33 becomes 11 22 33 33
                ' with pattern length 3. The fill is given the span's end offset imgStartPos +
                ' bytesPerPixel * lineLength and its start offset.
                Select Case imgBPP
                    Case 8
                        colorBytes(0) = colorBytes(3)
                        ArrayB_PatternFill(imageBytes, imgStartPos + bppOffset * lineLength, imgStartPos, colorBytes, 1)
                    Case 16
                        colorBytes(0) = colorBytes(2)
                        colorBytes(1) = colorBytes(3)
                        ArrayB_PatternFill(imageBytes, imgStartPos + bppOffset * lineLength, imgStartPos, colorBytes, 2)
                    Case 24
                        colorBytes(0) = colorBytes(1)
                        colorBytes(1) = colorBytes(2)
                        colorBytes(2) = colorBytes(3)
                        ArrayB_PatternFill(imageBytes, imgStartPos + bppOffset * lineLength, imgStartPos, colorBytes, 3)
                    Case 32
                        ArrayB_PatternFill(imageBytes, imgStartPos + bppOffset * lineLength, imgStartPos, colorBytes, 4)
                End Select

            Else
                ' Short runs copy, per pixel, the same low-order bytes that ImageBytes_SetPixel
                ' writes.
                Select Case imgBPP
                    Case 8
                        For idxPixel = 0 To lineLength - 1
                            imageBytes(imgStartPos) = colorBytes(3)
                            'Add to draw to next pixel.
                            imgStartPos += bppOffset
                        Next
                    Case 16
                        For idxPixel = 0 To lineLength - 1
                            Array.Copy(colorBytes, 2, imageBytes, CInt(imgStartPos), 2)
                            'Add to draw to next pixel.
                            imgStartPos += bppOffset
                        Next
                    Case 24
                        For idxPixel = 0 To lineLength - 1
                            Array.Copy(colorBytes, 1, imageBytes, CInt(imgStartPos), 3)
                            'Add to draw to next pixel.
                            imgStartPos += bppOffset
                        Next
                    Case 32
                        For idxPixel = 0 To lineLength - 1
                            Array.Copy(colorBytes, 0, imageBytes, CInt(imgStartPos), 4)
                            'Add to draw to next pixel.
                            imgStartPos += bppOffset
                        Next
                End Select
            End If 'line length detection

        End If

    End Sub

    ''' <summary>
    ''' Compacts rows in place by dropping each row's stride padding, then shortens the array to the
    ''' packed size. The packed row length is width times bits, rounded up to whole bytes: 5 pixels
    ''' at 24 bpp is 15 bytes out of a 16-byte stride, and 10 pixels at 1 bpp is 2 bytes.
    ''' </summary>
    Public Sub ImageBytes_RemoveRowPadding(ByRef imageBytes() As Byte, ByVal imageBPP As Integer, ByVal imageWidth As Integer,
                                        ByVal imgStrideABS As Integer)

        If imgStrideABS = 0 Then Exit Sub

        Dim BytesPerPixel As Double = (imageWidth * imageBPP) / 8
        Dim uPaddedStrideWidth As Integer = (imageWidth * imageBPP) \ 8
        If BytesPerPixel > uPaddedStrideWidth Then 'Round up to go to next whole byte. See If Bits Remain.
            uPaddedStrideWidth += 1
        End If

        Dim PaddedStrideString As Integer = imgStrideABS
        Dim scanRowIdx As Integer
        Dim readOffset As Integer = 0
        Dim storeOffset As Integer = 0
        ' Makes one pass per stride in the buffer. Copying forward in place works because the
        ' write offset never passes the read offset.
        For scanRowIdx = 0 To imageBytes.Length - 1 Step imgStrideABS

            Array.Copy(imageBytes, readOffset, imageBytes, storeOffset, uPaddedStrideWidth)

            readOffset += PaddedStrideString
            storeOffset += uPaddedStrideWidth
        Next
        ' storeOffset now equals the row count times the packed row length.
        ReDim Preserve imageBytes(storeOffset - 1)


    End Sub

    ''' <summary>
    ''' Writes one pixel. At 1 bpp only the bit value matters (1 sets, anything else clears); at 8
    ''' to 32 bpp the low bpp/8 bytes of pixelColorINT are written most significant first, so
    ''' &amp;H112233 at 24 bpp stores 11 22 33. Other depths write nothing.
    ''' </summary>
    Public Sub ImageBytes_SetPixel(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                                    ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer)

        DIB_InitConstants()

        If imgStrideABS = 0 Then Exit Sub


        ' Negative coordinates are dropped silently, which is what clips pixels off the top and
        ' left edges for the bit-pattern drawers.
        If posX < 0 OrElse posY < 0 Then Exit Sub

        Dim imgStartPos As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        ' Exits when the pixel's bytes would run past the end of the buffer.
        If imgStartPos > imageBytes.Length - imgBPP \ 8 Then Exit Sub

        If imgBPP = 1 Then
            ' Takes the floor of the fractional offset, the same way as ImageBytes_DrawHLine.
            Dim offset_Byte As Integer = imgStartPos
            If offset_Byte > imgStartPos Then offset_Byte -= 1
            Dim tSrcByte As Byte = imageBytes(offset_Byte)
            Dim bitPos As Integer = ImageBytes_1bit_GetBitPosFromDecimal(imgStartPos - offset_Byte)
            If pixelColorINT = 1 Then
                imageBytes(offset_Byte) = (tSrcByte Or CByte(DIB_TwoPowers(bitPos)))
            Else
                imageBytes(offset_Byte) = (tSrcByte And (255 Xor CByte(DIB_TwoPowers(bitPos))))

            End If

        Else
            Dim bColors(3) As Byte
            bColors = BitConverter.GetBytes(pixelColorINT)
            Array.Reverse(bColors)

            Select Case imgBPP
                Case 8
                    imageBytes(imgStartPos) = bColors(3)
                Case 16
                    Array.Copy(bColors, 2, imageBytes, CInt(imgStartPos), 2)
                Case 24
                    Array.Copy(bColors, 1, imageBytes, CInt(imgStartPos), 3)
                Case 32
                    Array.Copy(bColors, 0, imageBytes, CInt(imgStartPos), 4)
            End Select


        End If


    End Sub

    ''' <summary>
    ''' Multiply blend: each of the four bytes is scaled as a fraction of 255 and multiplied, so 128
    ''' with 255 stays 128, and 128 with 128 gives 64.25, stored as 64. Both inputs are split and
    ''' rejoined with BitConverter, so byte order does not change the result.
    ''' </summary>
    Public Function ImageBytes_BlendColors_Multiply(ByVal color1 As Integer, ByVal color2 As Integer, ByVal imgBPP As Integer) As Integer

        ' At 1 bpp colors are 0 or 1, so the product acts as a logical AND.
        If imgBPP = 1 Then
            Return color1 * color2
        End If

        Dim colorBytes1(3), colorBytes2(3), colorBytesF(3) As Byte
        Dim newArgbInt As Integer

        colorBytes1 = System.BitConverter.GetBytes(color1)
        colorBytes2 = System.BitConverter.GetBytes(color2)

        newArgbInt = (colorBytes1(0) / 255) * (colorBytes2(0) / 255) * 255
        colorBytesF(0) = newArgbInt
        newArgbInt = (colorBytes1(1) / 255) * (colorBytes2(1) / 255) * 255
        colorBytesF(1) = newArgbInt
        newArgbInt = (colorBytes1(2) / 255) * (colorBytes2(2) / 255) * 255
        colorBytesF(2) = newArgbInt
        newArgbInt = (colorBytes1(3) / 255) * (colorBytes2(3) / 255) * 255
        colorBytesF(3) = newArgbInt

        newArgbInt = BitConverter.ToInt32(colorBytesF, 0)


        Return newArgbInt


    End Function

    ''' <summary>
    ''' Reads one pixel into retPixelColorINT, which is left unchanged when the coordinates are
    ''' negative or the pixel lies past the end of the buffer. Multi-byte pixels are read most
    ''' significant byte first, matching ImageBytes_SetPixel, so &amp;H112233 written at 24 bpp
    ''' reads back as &amp;H112233.
    ''' </summary>
    Public Sub ImageBytes_GetPixel(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer,
                                        ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByRef retPixelColorINT As Integer)


        If posX < 0 OrElse posY < 0 Then Exit Sub

        Dim imgStartPos As Double = ImageBytes_GetOffsetFromXY(posX, posY, imgBPP, imgStrideABS)
        If imgStartPos > imageBytes.Length - imgBPP \ 8 Then Exit Sub


        If imgBPP = 1 Then
            Dim offset_Byte As Integer = imgStartPos
            If offset_Byte > imgStartPos Then offset_Byte -= 1
            Dim tSrcByte As Byte = imageBytes(offset_Byte)
            Dim bitPos As Integer = ImageBytes_1bit_GetBitPosFromDecimal(imgStartPos - offset_Byte)
            ' At 1 bpp the result is 1 for a set bit and 0 otherwise.
            Dim bColorPixel As Boolean = INT32_GetBitAsBOOL(tSrcByte, bitPos)
            If bColorPixel = True Then
                retPixelColorINT = 1
            Else
                retPixelColorINT = 0

            End If


        Else

            If imgBPP = 8 Then
                retPixelColorINT = imageBytes(imgStartPos)
            ElseIf imgBPP = 16 Then
                retPixelColorINT = (imageBytes(imgStartPos + 0) * &H100) + (imageBytes(imgStartPos + 1))
            ElseIf imgBPP = 24 Then
                retPixelColorINT = (imageBytes(imgStartPos + 0) * &H100 * &H100) + (imageBytes(imgStartPos + 1) * &H100) + (imageBytes(imgStartPos + 2))
            ElseIf imgBPP = 32 Then
                ' Shifting into bit 24 means a top byte of 128 or more gives a negative Integer:
                ' FF 00 00 00 reads as &HFF000000, which is -16777216.
                retPixelColorINT = (CInt(imageBytes(imgStartPos + 0)) << 24) Or (CInt(imageBytes(imgStartPos + 1)) << 16) Or (CInt(imageBytes(imgStartPos + 2)) << 8) Or CInt(imageBytes(imgStartPos + 3))

            End If


        End If


    End Sub

    ''' <summary>
    ''' Copies newBytes into the bitmap's pixel memory under LockBits in the bitmap's own format, so
    ''' newBytes must already use that format's byte layout and stride.
    ''' </summary>
    Public Sub Image_PutBytes(ByVal objBMP As Bitmap, ByRef newBytes() As Byte)
        Dim bmpStride As Integer

        Dim ImgWorkingPixelFormat As PixelFormat
        ImgWorkingPixelFormat = objBMP.PixelFormat
        If ImgWorkingPixelFormat = PixelFormat.Format32bppRgb Then
            ImgWorkingPixelFormat = PixelFormat.Format24bppRgb
        End If

        Dim BoundsRect As Rectangle
        BoundsRect = New Rectangle(0, 0, objBMP.Width, objBMP.Height)

        Dim bmpData As System.Drawing.Imaging.BitmapData = Nothing

        bmpData = objBMP.LockBits(BoundsRect, Imaging.ImageLockMode.ReadWrite, objBMP.PixelFormat)
        Dim bmpPtr As IntPtr = bmpData.Scan0

        Dim bytesDstWidth As Integer = objBMP.Width
        If bytesDstWidth Mod 32 <> 0 Then
            bytesDstWidth += (32 - bytesDstWidth Mod 32)
        End If
        bmpStride = bmpData.Stride


        Dim dst_stride_compact As Integer = Math.Abs(bmpStride)
        ' For a negative stride, source rows are written starting at Scan0 + |stride| * (height -
        ' 1), stepping back one stride per row; newBytes must hold at least |stride| * height
        ' bytes.
        If bmpStride < 0 Then 'Bottom-up image.
            Dim srcOffset_num As Integer = 0
            Dim idxRow As Integer
            Dim dstPtr As IntPtr = IntPtr_Add(bmpPtr, (dst_stride_compact * (objBMP.Height - 1)))

            For idxRow = 0 To objBMP.Height - 1


                Marshal.Copy(newBytes, srcOffset_num, dstPtr, dst_stride_compact)

                dstPtr = IntPtr_Add(dstPtr, bmpStride)
                srcOffset_num += dst_stride_compact

            Next

        Else
            ' With a positive stride the whole array is copied in one block, so its length must
            ' not exceed stride * height.
            Marshal.Copy(newBytes, 0, bmpPtr, newBytes.Length)

        End If


        ' Unlocking commits the written bytes to the bitmap.
        objBMP.UnlockBits(bmpData)

    End Sub

#Region "DC Icons"

    ''' <summary>
    ''' Declares Win32 DestroyIcon, which frees an icon handle once its Icon wrapper is finished
    ''' with it.
    ''' </summary>
    Private Declare Function Icon_DestroyHandle Lib "user32.dll" Alias "DestroyIcon" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Gets the icon associated with FilePath through ExtractAssociatedIcon and returns it scaled
    ''' to retWidth x retHeight. iconIndex is ByRef and is passed straight to the extraction call.
    ''' </summary>
    Public Function Icon_GetImageFromFile(ByVal aHandle As IntPtr, ByVal FilePath As String, ByVal retWidth As Integer, ByVal retHeight As Integer,
                                    Optional ByRef iconIndex As Short = 0) As Bitmap

        Dim sbTest As New System.Text.StringBuilder(FilePath)

        Dim AppHandle As System.IntPtr
        AppHandle = ExtractAssociatedIcon(aHandle, FilePath, iconIndex)
        ' Icon.FromHandle does not take ownership of the handle, so the handle is destroyed
        ' explicitly after the Icon is disposed.
        Dim IconImage As Icon = System.Drawing.Icon.FromHandle(AppHandle)

        Dim ImgResizeBmp As Bitmap = IconImage.ToBitmap()

        Dim NewImage As Bitmap
        NewImage = New Bitmap(retWidth, retHeight)

        Dim newBMPGraphics As System.Drawing.Graphics
        newBMPGraphics = System.Drawing.Graphics.FromImage(NewImage)
        ' DrawImage with a target size scales the icon bitmap into the new one.
        newBMPGraphics.DrawImage(ImgResizeBmp, 0, 0, retWidth, retHeight)
        newBMPGraphics.Dispose()

        ImgResizeBmp.Dispose()
        IconImage.Dispose()
        Icon_DestroyHandle(AppHandle)

        Return NewImage

    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing or extraction throws; otherwise it returns the
    ''' associated icon, scaled by the Bitmap resize constructor.
    ''' </summary>
    Public Function Icon_GetImageFromFile_OLD(ByVal FilePath As String, ByVal retWidth As Integer, ByVal retHeight As Integer) As Bitmap


        If Not IO.File.Exists(FilePath) Then Return Nothing

        Dim NewIcon As Icon
        Try
            NewIcon = System.Drawing.Icon.ExtractAssociatedIcon(FilePath)
        Catch ex As Exception
            Return Nothing
        End Try

        Dim NewImage As Bitmap
        Dim IconBmp As Bitmap = NewIcon.ToBitmap()
        NewImage = New Bitmap(IconBmp, retWidth, retHeight)
        IconBmp.Dispose()

        ' Assigning to the function name sets the return value; clearing NewImage afterwards only
        ' drops the local reference.
        Icon_GetImageFromFile_OLD = NewImage
        NewIcon.Dispose()
        NewImage = Nothing


    End Function
#End Region

    ''' <summary>
    ''' Fits an image into maxWidth x maxHeight while keeping its aspect ratio. It starts at the
    ''' full maxWidth, so smaller images are enlarged too, then shrinks to maxHeight if the height
    ''' overflows. For example, 800x600 in 400x400 gives 400x300, 600x800 first gives 400x533, which
    ''' is too tall and so becomes 300x400, and 100x50 gives 400x200.
    ''' </summary>
    Public Sub DC_GetImageDisplaySize(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef dispWidth As Integer, ByRef dispHeight As Integer,
                                                 ByVal maxWidth As Integer, ByVal maxHeight As Integer)

        Dim newWidth, newHeight As Integer

        Dim imgRatio As Double = imgWidth / imgHeight

        newWidth = maxWidth
        newHeight = maxHeight

        newWidth = maxWidth
        newHeight = newWidth / imgRatio

        If imgWidth > maxWidth Then
            newWidth = maxWidth
            newHeight = newWidth / imgRatio
        End If

        ' The height limit wins, and the width is recomputed from the clamped height.
        If newHeight > maxHeight Then
            newHeight = maxHeight
            newWidth = newHeight * imgRatio
        End If


        dispWidth = newWidth
        dispHeight = newHeight

    End Sub

    ''' <summary>
    ''' Copies a WPF BitmapSource's pixels into a byte array, one row per CopyPixels call, and
    ''' returns it with its stride. The stride is the row's bits rounded up to whole bytes with no
    ''' 4-byte padding, so 5 pixels at 24 bpp gives 15 and 3 pixels at 1 bpp gives (3 + 7) \ 8 = 1.
    ''' </summary>
    Public Sub BitmapImage2PixelBytes(ByVal bmpI As System.Windows.Media.Imaging.BitmapSource, ByRef retBytes() As Byte, ByRef retStride As Integer)

        Dim bmpWidth As Integer = bmpI.PixelWidth
        Dim bmpHeight As Integer = bmpI.PixelHeight
        Dim bmpStride As Integer = (bmpWidth * bmpI.Format.BitsPerPixel + 7) \ 8
        Dim imgWidthBytes() As Byte
        ReDim imgWidthBytes(bmpHeight * bmpStride - 1)
        Dim idxY As Integer
        Dim bmpOffset As Integer
        For idxY = 0 To bmpHeight - 1
            ' Each call copies a one-row rectangle into the array at bmpOffset, which advances by
            ' one stride per row.
            bmpI.CopyPixels(New System.Windows.Int32Rect(0, idxY, bmpWidth, 1), imgWidthBytes, bmpStride, bmpOffset)
            bmpOffset += bmpStride
        Next

        retBytes = imgWidthBytes
        retStride = bmpStride

    End Sub

#Region "DC Jpeg"


    ''' <summary>
    ''' Finds the first installed encoder with MIME type image/jpeg and builds an EncoderParameters
    ''' holding the quality setting, ready to pass to Image.Save. retCodecInfo stays Nothing when no
    ''' encoder matches, and the return value is True either way.
    ''' </summary>
    Public Function Image_GetJpegCodec(ByVal qualityPct As Integer, ByRef retEncoderParams As System.Drawing.Imaging.EncoderParameters,
                                       ByRef retCodecInfo As System.Drawing.Imaging.ImageCodecInfo) As Boolean

        Dim jgpEncoder As ImageCodecInfo
        jgpEncoder = Nothing

        Dim idxCodecs As Integer
        Dim AllCodecs() As ImageCodecInfo
        AllCodecs = ImageCodecInfo.GetImageEncoders()
        For idxCodecs = 0 To AllCodecs.Length - 1
            If AllCodecs(idxCodecs).MimeType = "image/jpeg" Then
                jgpEncoder = AllCodecs(idxCodecs)
                Exit For
            End If

        Next


        'Create an Encoder object based on the GUID
        'for the Quality parameter category
        Dim myEncoder As System.Drawing.Imaging.Encoder
        myEncoder = Imaging.Encoder.Quality
        'Create an EncoderParameters object
        'An EncoderParameters object has an array of EncoderParameter 
        'objects. In this case, there is only one 
        'EncoderParameter object in the array.
        Dim myEncoderParameters As New EncoderParameters()
        ' qualityPct widens to the Long overload, which the Quality encoder reads on a 0 to 100
        ' scale.
        Dim myEncoderParameter As New EncoderParameter _
        (myEncoder, qualityPct)

        ' The parameterless EncoderParameters has exactly one slot, which is filled here.
        myEncoderParameters.Param(0) = myEncoderParameter

        retEncoderParams = myEncoderParameters
        retCodecInfo = jgpEncoder

        Return True



    End Function

#End Region

    ''' <summary>
    ''' Flag 0 is MONITOR_DEFAULTTONULL, so a point that lies on no monitor yields a zero handle.
    ''' </summary>
    Public Function Display_GetMonitorFromPoint(ByVal pt As Point) As IntPtr


        Return MonitorFromPoint(pt, 0)

    End Function

    ''' <summary>
    ''' Type 2 is MDT_RAW_DPI, the monitor's physical DPI rather than the scaled effective DPI.
    ''' </summary>
    Public Sub Display_GetDPI(ByVal hMonitor As IntPtr, ByRef retDPIx As UInteger, ByRef retDPIy As UInteger)


        GetDpiForMonitor(hMonitor, 2, retDPIx, retDPIy)


    End Sub



    ''' <summary>
    ''' Keeps the first byte of each 3-byte group and shrinks the array to a third, so 9 bytes
    ''' become bytes 0, 3 and 6. Writing in place works because the write index never passes the
    ''' read index.
    ''' </summary>
    Public Sub ArrayB_BGRtoG(ByRef mainArray() As Byte)


        Dim newglen As Integer = mainArray.Length \ 3

        Dim idxNew As Integer = 0
        Dim idxX As Integer
        Dim tByte As Byte = 0

        For idxX = 0 To mainArray.Length - 1 Step 3


            mainArray(idxNew) = mainArray(idxX)
            idxNew += 1

        Next


        ' Resizing to Length \ 3 drops the byte kept from a trailing partial group.
        ReDim Preserve mainArray(newglen - 1)


    End Sub

    ''' <summary>
    ''' Thresholds the first byte of each 3-byte pixel into one bit, where a value above bwCutoff
    ''' gives 1, packed most significant bit first. With startRowsOnByteBoundaries, every image row
    ''' begins a new byte.
    ''' </summary>
    Public Sub ArrayB_24bitTo1bit(ByRef mainArray() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer,
                                      Optional ByVal bwCutoff As Integer = 127, Optional ByVal startRowsOnByteBoundaries As Boolean = True)

        ' The packed size is the pixel count / 8, rounded up, because length / 24 equals (length /
        ' 3 pixels) / 8; 30 bytes (10 pixels) give 2 bytes.
        Dim newglen As Double = mainArray.Length / 24
        Dim newglenInt As Integer = mainArray.Length \ 24
        If newglen > newglenInt Then newglenInt += 1

        Dim bytesPerLine As Double = imgWidth / 8
        Dim bytesPerLineINT As Integer = imgWidth \ 8
        If bytesPerLine > bytesPerLineINT Then bytesPerLineINT += 1

        ' The padded size is bytes per row (width / 8, rounded up) times height.
        If startRowsOnByteBoundaries = True Then
            newglenInt = (bytesPerLineINT * imgHeight)
        End If


        Dim newByteArray() As Byte
        ReDim newByteArray(newglenInt - 1)
        Dim bitPos As Integer = 7
        Dim newIdx As Integer = 0
        Dim scanIdx As Integer

        Dim pix As Integer
        Dim tByte As Byte = 0

        For scanIdx = 0 To mainArray.Length - 1 Step 3
            pix = mainArray(scanIdx)
            If pix > bwCutoff Then
                newByteArray(newIdx) = newByteArray(newIdx) Or CByte(2 ^ bitPos)
            End If

            bitPos -= 1
            If bitPos < 0 Then
                bitPos = 7
                newIdx += 1
            Else
                ' (scanIdx + 3) \ 3 is the 1-based pixel count, since \ binds before Mod. When
                ' that count is a multiple of imgWidth the row is done and the rest of the byte is
                ' skipped, so at width 5 the pixel after pixel 5 starts byte 1. When a row ends
                ' exactly on bit 0, the branch above has already moved on, so no byte is skipped
                ' twice.
                If scanIdx > 0 AndAlso startRowsOnByteBoundaries = True Then
                    If (scanIdx + 3) \ 3 Mod imgWidth = 0 Then
                        bitPos = 7
                        newIdx += 1
                    End If
                End If
            End If

        Next

        ' If the last byte was never started, step back so the ReDim, whose bound is inclusive,
        ' keeps only written bytes: width 5 and height 2 end at index 2, bit 7, and keep 2 bytes.
        If bitPos = 7 Then newIdx -= 1
        ReDim Preserve newByteArray(newIdx)
        mainArray = newByteArray

    End Sub

    ''' <summary>
    ''' Swaps the first and third byte of every full 3-byte group and leaves a trailing partial
    ''' group alone.
    ''' </summary>
    Public Sub ArrayB_BGRtoRGB(ByRef mainArray() As Byte)

        Dim scanIdx As Integer
        Dim tByte As Byte = 0

        For scanIdx = 0 To mainArray.Length - 3 Step 3
            tByte = mainArray(scanIdx)
            mainArray(scanIdx) = mainArray(scanIdx + 2)
            mainArray(scanIdx + 2) = tByte
        Next


    End Sub

    Public Sub ArrayB_InvertBits(ByRef mainArray() As Byte)

        Dim scanIdx As Integer
        For scanIdx = 0 To mainArray.Length - 1
            ' Not on a Byte gives the bitwise complement, so &H0F becomes &HF0.
            mainArray(scanIdx) = Not mainArray(scanIdx)

        Next

    End Sub


#Region "DC Arc Direction"
    ''' <summary>
    ''' SetArcDirection returns the previous direction, or 0 on failure, so True means the change
    ''' succeeded.
    ''' </summary>
    Public Function hDC_SetArcDirection(ByVal hDC As IntPtr, ByVal dirClockwise As Boolean) As Boolean

        Dim iArcReturn As Integer = 0
        If dirClockwise = True Then
            iArcReturn = SetArcDirection(hDC, AD_CLOCKWISE)
        Else
            iArcReturn = SetArcDirection(hDC, AD_COUNTERCLOCKWISE)
        End If
        Return (iArcReturn <> 0)

    End Function

    ''' <summary>
    ''' Returns True only when the device context reports AD_CLOCKWISE.
    ''' </summary>
    Public Function hDC_GetArcDirection_IsClockwiseh(ByVal hDC As IntPtr) As Boolean

        Dim iArcReturn As Integer = 0
        iArcReturn = GetArcDirection(hDC)
        Return (iArcReturn = AD_CLOCKWISE)
    End Function
#End Region

#End Region


End Module
