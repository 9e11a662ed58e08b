' Helpers for Win32 device contexts: mapping values between coordinate ranges, drawing raster and
' Group 3 fax data, flipping and inverting a DC, reading sizes, converting colors and bit strings,
' and measuring text. Raster data comes as strings holding one character per byte, or one "0"/"1"
' character per bit. The bit-string drawer packs its bits into bytes and passes them to
' hDC_DrawImageDataS_Raster_IMGBYTES. That function decodes each pixel, turns it with
' Rotation_RotatePoint and sets it on the DC, and it stores where it stopped in the module-level
' hdcDraw_Prev* fields so a later call on the same DC can carry on. The Group 3 drawer expands
' bytes into a window of bit characters with Convert_Dec2Bin, decodes runs with
' modTIF.CCITT_GetHuffmanRunLength and draws the black runs as lines. Dimensions come from the DC
' clip box, read through a RECT byte array; hDC_Flip and hDC_Invert use them to cover that area.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging

Partial Module modDC

    ''' <summary>
    ''' Maps inpVal from the input range onto the output range and rounds the result with CInt. Both
    ''' input bounds are first shifted so that inpMin becomes 0. The far bound then loses one, so
    ''' inpMax - 1 lands on outMax and inpMin lands on outMin. Example: inpVal 9 in the range 0 to
    ''' 10, mapped to 0 to 200: inpMax becomes 9, the ratio is 9 / 9 = 1, and the result is 200;
    ''' inpVal 0 gives 0.
    ''' </summary>
    Public Function Coordinate_Translate(ByVal inpVal As Integer, ByVal inpMin As Integer, ByVal inpMax As Integer, ByVal outMin As Integer, ByVal outMax As Integer, Optional ByVal addOffset As Integer = 0) As Integer
        Dim moreTranslate As Integer = 0
        moreTranslate = inpMin * -1 'Push input into quadrant 1
        inpMin = inpMin + moreTranslate
        inpMax = inpMax + moreTranslate
        inpVal = inpVal + moreTranslate

        Dim translateVal As Double = 0
        Dim percentOf As Double = 0
        ' Reversed input range. After the shift inpMin is 0 and inpMax is negative. inpMin moves
        ' to -1, so inpMin - 1 maps to outMin and inpMax maps to outMax. Example: inpMin 10,
        ' inpMax 0. inpVal 9 shifts to -1 and gives the ratio (-1 - -1) / (-1 - -10) = 0. inpVal 0
        ' shifts to -10 and gives 9 / 9 = 1.
        If inpMin > inpMax Then
            inpMin = inpMin - 1
            percentOf = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            ' The / operator works in Double here. When inpMax is inpMin + 1 the divisor becomes
            ' 0, so the ratio is infinite or NaN, and CInt below then throws OverflowException.
            inpMax = inpMax - 1
            percentOf = inpVal / (inpMax - inpMin)
        End If

        Dim outTranslation As Double = 0
        Dim moreOutTranslate As Double = 0
        ' Both branches compute outMin + ratio * (outMax - outMin), so a reversed output range
        ' simply counts downward. Ratios outside 0 to 1 extrapolate past either end.
        If outMin > outMax Then
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outMin + outTranslation
        Else
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outTranslation + outMin
        End If

        translateVal = moreOutTranslate
        ' addOffset is added after scaling, in output units. CInt rounds halves to the even
        ' integer, so 2.5 gives 2.
        translateVal = translateVal + addOffset
        Coordinate_Translate = CInt(translateVal)
    End Function

    ''' <summary>
    ''' Same mapping as the Integer overload, for Double inputs with an Integer result. The one unit
    ''' subtracted from the far bound still applies, so an input range of 0.0 to 1.0 makes the
    ''' divisor 0.
    ''' </summary>
    Public Function Coordinate_Translate(ByVal inpVal As Double, ByVal inpMin As Double, ByVal inpMax As Double, ByVal outMin As Integer, ByVal outMax As Integer, Optional ByVal addOffset As Integer = 0) As Integer
        Dim moreTranslate As Double = 0
        moreTranslate = inpMin * -1 'Push input into quadrant 1
        inpMin = inpMin + moreTranslate
        inpMax = inpMax + moreTranslate
        inpVal = inpVal + moreTranslate

        Dim translateVal As Double = 0
        Dim percentOf As Double = 0
        If inpMin > inpMax Then
            inpMin = inpMin - 1
            percentOf = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            inpMax = inpMax - 1
            percentOf = inpVal / (inpMax - inpMin)
        End If

        Dim outTranslation As Double = 0
        Dim moreOutTranslate As Double = 0
        If outMin > outMax Then
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outMin + outTranslation
        Else
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outTranslation + outMin
        End If

        translateVal = moreOutTranslate
        translateVal = translateVal + addOffset
        Coordinate_Translate = CInt(translateVal)
    End Function

    ''' <summary>
    ''' Same mapping with a Double result, so nothing is rounded. Example: inpVal 4.5 in the range 0
    ''' to 10, mapped to 0 to 90, gives the ratio 4.5 / 9 = 0.5 and returns 45.
    ''' </summary>
    Public Function Coordinate_Translate(ByVal inpVal As Double, ByVal inpMin As Double, ByVal inpMax As Double, ByVal outMin As Double, ByVal outMax As Double, Optional ByVal addOffset As Integer = 0) As Double
        Dim moreTranslate As Double = 0
        moreTranslate = inpMin * -1 'Push input into quadrant 1
        inpMin = inpMin + moreTranslate
        inpMax = inpMax + moreTranslate
        inpVal = inpVal + moreTranslate

        Dim translateVal As Double = 0
        Dim percentOf As Double = 0
        If inpMin > inpMax Then
            inpMin = inpMin - 1
            percentOf = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            inpMax = inpMax - 1
            percentOf = inpVal / (inpMax - inpMin)
        End If

        Dim outTranslation As Double = 0
        Dim moreOutTranslate As Double = 0
        If outMin > outMax Then
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outMin + outTranslation
        Else
            outTranslation = percentOf * (outMax - outMin)
            moreOutTranslate = outTranslation + outMin
        End If

        translateVal = moreOutTranslate
        translateVal = translateVal + addOffset
        Coordinate_Translate = translateVal
    End Function

    ''' <summary>
    ''' Passes every argument unchanged to hDC_DrawImageDataS_Raster_IMGBYTES and returns its
    ''' result.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Raster(ByVal imageDC As IntPtr, ByRef rasterData As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer,
                                             ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer,
                                             ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        Return hDC_DrawImageDataS_Raster_IMGBYTES(imageDC, rasterData, rasterWidth, rasterHeight, rasterBitDepth,
                                                               dcXoffset, dcYoffset, rasterRotation, ColorTable,
                                                               PadRowTo_Bits, rasterTransparentColor, resumeFromPreviousXY, onlyDraw1bits)
    End Function

    ''' <summary>
    ''' Draws a raster held one character per byte, most significant bit first, into imageDC pixel
    ''' by pixel. Depths up to 16 are indexes into ColorTable; deeper pixels are read as R, G, B
    ''' bytes, and any further byte (the fourth at 32 bits) is skipped. Each row is padded to a
    ''' multiple of PadRowTo_Bits, where 0 means rows follow each other bit by bit. Pixels of
    ''' rasterTransparentColor, and with onlyDraw1bits pixels of value 0, leave the DC as it is.
    ''' The raster is turned by rasterRotation degrees about its top left corner (see
    ''' Rotation_RotatePoint) and placed at dcXoffset, dcYoffset.
    ''' With resumeFromPreviousXY on the DC of the previous call, rasterData goes on from the pixel
    ''' where that call stopped: hdcDraw_PrevImgX/Y hold that raster pixel and hdcDraw_PrevCrX/Y
    ''' the DC offset the raster is drawn at.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Raster_IMGBYTES(ByVal imageDC As IntPtr, ByRef rasterData As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer,
                                             ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer,
                                             ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        Dim imgX As Integer = 0
        Dim imgY As Integer = 0
        ' Resuming needs both the flag and the same DC as the previous call. The saved offsets
        ' then replace dcXoffset and dcYoffset, so the values passed for them are ignored.
        If resumeFromPreviousXY AndAlso imageDC = hdcDraw_PrevDC Then
            imgX = hdcDraw_PrevImgX
            imgY = hdcDraw_PrevImgY
            dcXoffset = hdcDraw_PrevCrX
            dcYoffset = hdcDraw_PrevCrY
        End If

        'Bits per row, padding included
        Dim rowBits As Integer = rasterWidth * rasterBitDepth
        ' The row length rounds up to the next multiple of PadRowTo_Bits. Width 10 at 1 bit with
        ' padding 32 gives 32 bits per row, so bits 10 to 31 of each row are skipped.
        If PadRowTo_Bits > 0 Then
            If rowBits Mod PadRowTo_Bits <> 0 Then rowBits = rowBits + (PadRowTo_Bits - (rowBits Mod PadRowTo_Bits))
        End If

        ' rasterData starts with the pixel at imgX, so the current row began imgX pixels earlier.
        Dim rowStartBit As Integer = 0 - (imgX * rasterBitDepth)
        ' currBit is a bit position inside rasterData, counted from its first character, and
        ' rowStartBit may be negative when resuming. Example: resuming at imgX 3 with 8-bit pixels
        ' and 32-bit rows gives rowStartBit -24. After that one pixel the next row starts at bit
        ' 8.
        Dim currBit As Integer = 0
        Dim totalBits As Integer = Len(rasterData) * 8
        Dim currByteNum As Integer = -1
        Dim currByteVal As Integer = 0

        Dim pxlVal As Long
        Dim pxlColor As Integer
        Dim bitIdx As Integer
        Dim newX As Integer
        Dim newY As Integer

        Do While imgY < rasterHeight
            ' Stops when rasterData holds no further complete pixel. imgX and imgY then name the
            ' next pixel to draw, for a resuming call.
            If currBit + rasterBitDepth > totalBits Then Exit Do

            'Read the pixel value bit by bit, so pixels may straddle bytes
            pxlVal = 0
            ' Bits are read most significant first, and a character is fetched only when the bit
            ' index enters a new byte. Example: bitIdx 10 lies in byte 1, the second character,
            ' and is tested with the mask 2 ^ (7 - 2) = 32.
            For bitIdx = currBit To currBit + rasterBitDepth - 1
                If (bitIdx \ 8) <> currByteNum Then
                    currByteNum = bitIdx \ 8
                    currByteVal = Asc(Mid(rasterData, currByteNum + 1, 1))
                End If
                pxlVal = pxlVal * 2
                If (currByteVal And CInt(2 ^ (7 - (bitIdx Mod 8)))) <> 0 Then pxlVal = pxlVal + 1
            Next bitIdx

            ' At indexed depths ColorTable must cover every pixel value that occurs, or the lookup
            ' throws. Deeper pixels take red from the top byte. At 24 bits, &H102030 gives red
            ' &H10 (divided by 2 ^ 16), green &H20 and blue &H30. At 32 bits the divisors are 2 ^
            ' 24, 2 ^ 16 and 2 ^ 8, so the low byte is dropped.
            If rasterBitDepth <= 16 Then
                pxlColor = ColorTable(CInt(pxlVal))
            Else
                ' The first three bytes of the pixel are red, green and blue.
                pxlColor = RGB(CInt((pxlVal \ CLng(2 ^ (rasterBitDepth - 8))) And 255),
                               CInt((pxlVal \ CLng(2 ^ (rasterBitDepth - 16))) And 255),
                               CInt((pxlVal \ CLng(2 ^ (rasterBitDepth - 24))) And 255))
            End If

            ' Transparency is tested on the resolved color. In an indexed raster, every index
            ' whose table entry equals rasterTransparentColor is skipped. With onlyDraw1bits, a
            ' pixel value of 0 is skipped whatever its color.
            If Not (onlyDraw1bits AndAlso pxlVal = 0) AndAlso pxlColor <> rasterTransparentColor Then
                ' The point is turned about raster pixel (0,0) and then shifted by the DC offset.
                Call Rotation_RotatePoint(imgX, imgY, rasterRotation, newX, newY)
                Call hDC_SetPixel(imageDC, dcXoffset + newX, dcYoffset + newY, pxlColor)
            End If

            imgX = imgX + 1
            currBit = currBit + rasterBitDepth
            ' Jumping currBit to the start of the next row skips any padding bits left in the
            ' current row.
            If imgX >= rasterWidth Then
                'Next row, past the padding
                imgX = 0
                imgY = imgY + 1
                rowStartBit = rowStartBit + rowBits
                currBit = rowStartBit
            End If
        Loop

        ' The stop point is saved on every call. After a complete raster imgY equals rasterHeight,
        ' so a resuming call on the same DC draws nothing.
        hdcDraw_PrevImgX = imgX
        hdcDraw_PrevImgY = imgY
        hdcDraw_PrevCrX = dcXoffset
        hdcDraw_PrevCrY = dcYoffset
        hdcDraw_PrevDC = imageDC

        Return True
    End Function

    ''' <summary>
    ''' rasterBits holds the raster as "0" and "1" characters, one per bit; any other character
    ''' counts as 0. They are packed 8 to a byte, the last byte filled up with 0 bits, and drawn
    ''' by hDC_DrawImageDataS_Raster_IMGBYTES with the same arguments. Example: "1010000011" gives
    ''' the bytes 160 and 192.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Raster_BitString(ByVal imageDC As IntPtr, ByRef rasterBits As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal rasterBitDepth As Integer,
                                             ByVal dcXoffset As Integer, ByVal dcYoffset As Integer, ByVal rasterRotation As Integer, ByRef ColorTable() As Integer,
                                             ByVal PadRowTo_Bits As Integer, ByVal rasterTransparentColor As Integer, ByVal resumeFromPreviousXY As Boolean, Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        ' Packing ignores rows: the bits go straight into bytes. Any row padding must therefore
        ' already be in rasterBits, and PadRowTo_Bits still decides where rows start.
        Dim rasterData As String = ""
        Dim currBitNum As Integer
        For currBitNum = 1 To Len(rasterBits) Step 8
            ' Each slice of up to 8 characters is filled out on the right with zeros before
            ' conversion. Convert_Bin2Dec counts only "1" characters, so any other character reads
            ' as 0.
            rasterData = rasterData & Chr(Convert_Bin2Dec(Left(Mid(rasterBits, currBitNum, 8) & "0000000", 8)))
        Next currBitNum

        Return hDC_DrawImageDataS_Raster_IMGBYTES(imageDC, rasterData, rasterWidth, rasterHeight, rasterBitDepth,
                                                  dcXoffset, dcYoffset, rasterRotation, ColorTable,
                                                  PadRowTo_Bits, rasterTransparentColor, resumeFromPreviousXY, onlyDraw1bits)
    End Function

    ''' <summary>
    ''' Mirrors the DC onto itself with StretchBlt. A negative destination width starting at imgW
    ''' flips left to right, and a negative height starting at imgH flips top to bottom. The size
    ''' comes from the clip box, and the function returns True whatever StretchBlt returns.
    ''' </summary>
    Public Function hDC_Flip(ByVal imageDC As IntPtr, Optional ByVal FlipVertical As Boolean = False) As Boolean
        Dim tmpLng As Integer
        Dim imgW As Integer
        Dim imgH As Integer
        Call hDC_GetDimensions(imageDC, imgW, imgH)
        If FlipVertical = False Then
            tmpLng = StretchBlt(imageDC, imgW, 0, (0 - imgW), imgH, imageDC, 0, 0, imgW, imgH, modDC.SRCCOPY)
        Else
            tmpLng = StretchBlt(imageDC, 0, imgH, imgW, (0 - imgH), imageDC, 0, 0, imgW, imgH, modDC.SRCCOPY)
        End If

        Return True
    End Function

    ''' <summary>
    ''' NOTSRCERASE writes NOT (source OR destination). With the same DC as both, that is NOT pixel,
    ''' so every pixel of the clip box area is inverted. The result is True when BitBlt reports
    ''' success.
    ''' </summary>
    Public Function hDC_Invert(ByVal imgDC As IntPtr) As Boolean
        Dim result As Integer
        Dim imgW As Integer
        Dim imgH As Integer
        Call hDC_GetDimensions(imgDC, imgW, imgH)

        result = BitBlt(imgDC, 0, 0, imgW, imgH, imgDC, 0, 0, modDC.NOTSRCERASE)

        Return CBool(result)
    End Function

    ''' <summary>
    ''' Both values come from VisibleClipBounds. They describe the visible clipping area in the
    ''' Graphics page units, not the size of a bitmap.
    ''' </summary>
    Public Sub Graphics_GetDimensions(ByVal imgDC As System.Drawing.Graphics, ByRef imgWidth As Double, ByRef imgHeight As Double)
        imgWidth = imgDC.VisibleClipBounds.Width
        imgHeight = imgDC.VisibleClipBounds.Height
    End Sub

    Public Sub Image_GetDimensions(ByVal imgDC As System.Drawing.Image, ByRef imgWidth As Integer, ByRef imgHeight As Integer)
        imgWidth = imgDC.Width
        imgHeight = imgDC.Height
    End Sub

    ''' <summary>
    ''' The size is that of the DC clip box, the bounding rectangle of the area that can be drawn,
    ''' which need not be the whole bitmap. Width is right minus left; height is bottom minus top.
    ''' </summary>
    Public Sub hDC_GetDimensions(ByVal imgDC As IntPtr, ByRef imgWidth As Integer, ByRef imgHeight As Integer)
        Dim imgClipBoxBytes() As Byte
        Dim imgLeft As Integer
        Dim imgTop As Integer
        Dim imgRight As Integer
        Dim imgBottom As Integer
        ReDim imgClipBoxBytes(0)
        UDT_InitRECT(imgClipBoxBytes)
        GetClipBox_NoUDT(imgDC, imgClipBoxBytes)
        UDT_GetRECT_Info(imgClipBoxBytes, imgLeft, imgTop, imgRight, imgBottom)
        imgWidth = imgRight - imgLeft
        imgHeight = imgBottom - imgTop
    End Sub

    ''' <summary>
    ''' Reads a RECT laid out as four 32-bit integers: left at byte 0, top at 4, right at 8 and
    ''' bottom at 12. The array must hold at least 16 bytes.
    ''' </summary>
    Private Sub UDT_GetRECT_Info(ByRef udtBytes As Byte(),
                               ByRef udtLeft As Integer, ByRef udtTop As Integer, ByRef udtRight As Integer, ByRef udtBottom As Integer)
        udtLeft = BitConverter.ToInt32(udtBytes, 0)
        udtTop = BitConverter.ToInt32(udtBytes, 4)
        udtRight = BitConverter.ToInt32(udtBytes, 8)
        udtBottom = BitConverter.ToInt32(udtBytes, 12)
    End Sub

    ''' <summary>
    ''' Reads a SIZE laid out as two 32-bit integers: width at byte 0 and height at byte 4.
    ''' </summary>
    Private Sub UDT_GetSIZE_Info(ByRef udtBytes As Byte(),
                                ByRef udtX As Integer, ByRef udtY As Integer)
        udtX = BitConverter.ToInt32(udtBytes, 0)
        udtY = BitConverter.ToInt32(udtBytes, 4)
    End Sub

    ''' <summary>
    ''' Reads a point laid out as two 32-bit integers: x at byte 0 and y at byte 4.
    ''' </summary>
    Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes As Byte(),
                                    ByRef udtX As Integer, ByRef udtY As Integer)
        udtX = BitConverter.ToInt32(udtBytes, 0)
        udtY = BitConverter.ToInt32(udtBytes, 4)
    End Sub

    ''' <summary>
    ''' The bit count of a line is rounded up to whole bytes, then up to a multiple of
    ''' imgPadto_Bytes, which must not be 0 or Mod throws. Example: width 10 at 1 bit with padding
    ''' 4: 10 / 8 = 1.25 becomes 2 bytes, plus 2 bytes of padding, giving 4.
    ''' </summary>
    Private Function Image_GetBytesPerScanLine(ByVal imgWidth As Integer, ByVal imgBitsPerPixel As Integer, ByVal imgPadto_Bytes As Integer) As Integer
        Dim tempDiv As Double = 0
        Dim tmpInt As Integer = 0
        Dim tmpPad As Integer = 0
        Dim bytesPerScanLine As Integer = 0

        'Get the number of bytes per scan line (width)
        tempDiv = (imgWidth * imgBitsPerPixel) / 8
        tmpInt = CInt(Fix(tempDiv))
        If tempDiv > tmpInt Then
            tmpInt = tmpInt + 1
        End If

        'Perform Padding.
        If tmpInt Mod imgPadto_Bytes <> 0 Then
            tmpPad = imgPadto_Bytes - (tmpInt Mod imgPadto_Bytes)
        Else
            tmpPad = 0
        End If

        bytesPerScanLine = tmpPad + tmpInt

        Return bytesPerScanLine
    End Function

    ''' <summary>
    ''' Euclidean distance: the square root of the summed squared differences in x and y.
    ''' </summary>
    Public Function Rotation_GetDistBetweenPoints(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dX As Double
        Dim dY As Double
        Dim total As Double
        dX = (x2 - x1) ^ 2
        dY = (y2 - y1) ^ 2
        total = System.Math.Sqrt(dX + (dY))
        Rotation_GetDistBetweenPoints = total
    End Function

    Public Function Rotation_GetDistBetweenPoints(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Double
        Dim dX As Double
        Dim dY As Double
        Dim total As Double
        dX = (x2 - x1) ^ 2
        dY = (y2 - y1) ^ 2
        total = System.Math.Sqrt(dX + (dY))
        Rotation_GetDistBetweenPoints = total
    End Function

    ''' <summary>
    ''' Y is negated before and after the rotation formula, so the turn is computed with y pointing
    ''' up while the caller's y points down. Example: for an angle whose cosine is 0 and sine is 1,
    ''' (10, 0) becomes (0, 10) and then (0, -10), which is upward on screen. The origin is added
    ''' after the turn. Assigning the Double results to the Integer outputs rounds them.
    ''' </summary>
    Private Sub Rotation_RotatePoint(ByVal aPoint_X As Integer, ByVal aPoint_Y As Integer, ByVal RotateAngle As Double, ByRef newPoint_X As Integer, ByRef newPoint_Y As Integer, Optional ByVal originPoint_X As Integer = 0, Optional ByVal originPoint_Y As Integer = 0, Optional ByVal PositiveIsClockWise As Boolean = False)
        Dim RotationAngleInRadians As Double
        'Rotate the point around (0,0)
        RotationAngleInRadians = Convert_Deg2Rad(RotateAngle)
        aPoint_Y = 0 - aPoint_Y
        newPoint_X = aPoint_X * System.Math.Cos(RotationAngleInRadians) - (aPoint_Y * System.Math.Sin(RotationAngleInRadians))
        newPoint_Y = aPoint_Y * System.Math.Cos(RotationAngleInRadians) + (aPoint_X * System.Math.Sin(RotationAngleInRadians))
        'Move the point to (originPoint_X,originPoint_Y)
        newPoint_X = newPoint_X + originPoint_X
        newPoint_Y = 0 - newPoint_Y
        newPoint_Y = newPoint_Y + originPoint_Y
    End Sub

    ''' <summary>
    ''' Decodes one run-length code from a string of "0" and "1" characters, starting at currPos
    ''' (1-based). It returns False when no prefix matches and then leaves the outputs unchanged.
    ''' "0" plus 3 bits gives 1 to 8 in 4 bits, and "10" plus 6 bits gives 9 to 72. "110" plus 9
    ''' bits gives 73 to 584, "1110" plus 12 gives 585 to 4680, and "11110" plus 15 gives 4681 to
    ''' 37448. Example: "0101" gives 5 + 1 = 6, with length 4.
    ''' </summary>
    Private Function RL4_GetRunLength(ByVal binString As String, ByVal currPos As Integer, ByRef currRunLength As Integer, ByRef currRunLengthLength As Integer) As Boolean
        RL4_GetRunLength = False
        'Positive Run Lengths
        If Mid(binString, currPos, 8) = "11111110" Then
            currRunLength = 0
            currRunLengthLength = 8
            RL4_GetRunLength = True
        End If
        If Mid(binString, currPos, 1) = "0" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 1, 3)) + 1
            currRunLengthLength = 4
            RL4_GetRunLength = True
        End If
        If Mid(binString, currPos, 2) = "10" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 2, 6)) + 9
            currRunLengthLength = 8
            RL4_GetRunLength = True
        End If
        If Mid(binString, currPos, 3) = "110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 3, 9)) + 73
            currRunLengthLength = 12
            RL4_GetRunLength = True
        End If
        If Mid(binString, currPos, 4) = "1110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 4, 12)) + 585
            currRunLengthLength = 16
            RL4_GetRunLength = True
        End If
        If Mid(binString, currPos, 5) = "11110" Then
            currRunLength = Convert_Bin2Dec(Mid(binString, currPos + 5, 15)) + 4681
            currRunLengthLength = 20
            RL4_GetRunLength = True
        End If
        'Negative Run Lengths
        If Mid(binString, currPos, 8) = "11111111" Then
            currRunLength = -1 'Make sure that no pixels get drawn. The length to move on is 8.
            currRunLengthLength = 8
            RL4_GetRunLength = True
        End If
        ' Checked after the 8-bit all-ones code, so twelve ones in a row are taken as one 12-bit
        ' code rather than an 8-bit one.
        If Mid(binString, currPos, 12) = "111111111111" Then
            currRunLength = -1 'Make sure that no pixels get drawn. The length to move on is 12.
            currRunLengthLength = 12
            RL4_GetRunLength = True
        End If
    End Function

    ''' <summary>
    ''' Decodes Group 3 fax data and draws each black run as a 1-pixel line in pxlColor, at the DC
    ''' offset. Each line starts with a white run, and the color alternates after every run. A line
    ''' ends when its runs reach imgWidth or the decoder reports -1. Decoding stops after imgHeight
    ''' lines or when the data runs out.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Group3(ByVal imageDC As IntPtr, ByRef imgData As String,
                                             ByVal imgWidth As Integer, ByVal imgHeight As Integer,
                                             Optional ByVal dcXoffset As Integer = 0, Optional ByVal dcYoffset As Integer = 0,
                                             Optional ByVal rasterRotation As Integer = 0, Optional ByVal BlackIsZERO As Boolean = False,
                                             Optional ByVal pxlColor As Integer = 0, Optional ByVal reverseBits As Boolean = False) As Boolean
        ' DoEvents lets the application handle pending messages during a long decode. It is called
        ' again after every 16 bytes read.
        Application.DoEvents()

        Dim currGroup3ByteNum As Integer = 1
        Dim totalBytesInGroup3Data As Integer
        totalBytesInGroup3Data = Len(imgData)

        Dim currPic_X As Integer = 0
        Dim currPic_Y As Integer = 0

        Dim currGroup3BitNum As Integer = 1

        Dim totalBitsInBitMap As Integer = 0
        Dim imgCCITT_Bin As String = ""

        Dim ccittColor_Black As Boolean = False
        Dim ccittRL_Length As Integer = 0
        Dim ccittRL_Bytes As Integer = 0

        Dim idleCounter As Integer

        'Note - Run-Lengths of 0 are not valid
        Do While (True)

            ' The window of bit characters is refilled whenever fewer than 100 unread bits remain,
            ' so codes near the end of the window still see the bits after them.
            If ((totalBitsInBitMap - currGroup3BitNum) < 100) Then

                'Exit this do loop if there is no more data
                If currGroup3ByteNum > totalBytesInGroup3Data And currGroup3BitNum > totalBitsInBitMap Then Exit Do

                '"Remove" data that we have handled and then add more data
                imgCCITT_Bin = Mid(imgCCITT_Bin, currGroup3BitNum)
                ' Consumed bits are cut off and the position restarts at 1, which keeps the window
                ' string short.
                totalBitsInBitMap = Len(imgCCITT_Bin)
                currGroup3BitNum = 1

                ' Up to 1001 bytes are appended per refill. Each becomes 8 characters through
                ' Convert_Dec2Bin, and reverseBits puts the least significant bit first.
                For readCount As Integer = 0 To 1000
                    If Not (currGroup3ByteNum > totalBytesInGroup3Data) Then

                        imgCCITT_Bin = imgCCITT_Bin & Convert_Dec2Bin(Asc(Mid(imgData, currGroup3ByteNum, 1)), reverseBits)
                        totalBitsInBitMap = totalBitsInBitMap + 8
                        currGroup3ByteNum = currGroup3ByteNum + 1
                        idleCounter = idleCounter + 1
                        If idleCounter > 15 Then
                            Application.DoEvents()
                            idleCounter = 0
                        End If

                    Else
                        Exit For
                    End If
                Next

                ' An empty window after refilling means nothing is left to decode.
                If Len(imgCCITT_Bin) = 0 Then Exit Do
            End If

            ' currGroup3BitNum advances by ccittRL_Bytes, so that value counts the window
            ' characters, that is the bits, the code used.
            Call modTIF.CCITT_GetHuffmanRunLength(imgCCITT_Bin, currGroup3BitNum, ccittColor_Black, ccittRL_Length, ccittRL_Bytes)
            currGroup3BitNum = currGroup3BitNum + ccittRL_Bytes
            ' A length of -1 skips drawing and falls through to the line change below.
            If ccittRL_Length = -1 Then
                'Invalid run length, continue on the next line
            Else
                'Draw the line segment
                If ccittColor_Black Then
                    hDC_DrawLine(imageDC, dcXoffset + currPic_X, dcYoffset + currPic_Y, dcXoffset + currPic_X + ccittRL_Length - 1, dcYoffset + currPic_Y, 1, pxlColor)
                End If

                'Increment the RunLength to resume from and start from there
                currPic_X = currPic_X + ccittRL_Length

                ccittColor_Black = Not ccittColor_Black
                ' The line goes on until its runs reach imgWidth.
                If currPic_X < imgWidth Then Continue Do

                'An EOL code follows, so it is handled next time through
                If Mid(imgCCITT_Bin, currGroup3BitNum, 11) = "00000000000" Then Continue Do
            End If

            'Finished drawing the line, increment to next line
            currPic_X = 0
            ' Each new line restarts at x 0 with a white run.
            currPic_Y = currPic_Y + 1
            If currPic_Y >= imgHeight Then
                Exit Do
            End If
            ccittColor_Black = False
            ccittRL_Length = 0
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Reads the characters right to left and adds 2 ^ position for each "1". Any other character
    ''' counts as 0, and an empty string gives 0. Example: "101" gives 4 + 1 = 5.
    ''' </summary>
    Private Function Convert_Bin2Dec(ByVal inpBin As String) As Integer
        Dim binLen As Integer
        Dim dec As Integer
        Dim power As Integer
        Dim i As Integer

        binLen = Len(inpBin)

        power = 0 : dec = 0
        For i = binLen To 1 Step -1
            If Mid(inpBin, i, 1) = "1" Then
                dec = dec + CInt(System.Math.Pow(2, power))
            End If
            power = power + 1
        Next i
        Convert_Bin2Dec = dec
    End Function

    ''' <summary>
    ''' Writes the bits of lDec into a 32-character string of zeros and returns as many characters
    ''' as there are bits, rounded up to a multiple of 8. Any value from 0 to 255 therefore gives
    ''' exactly 8 characters. Normally the most significant bit comes first; with ReverseBits the
    ''' least significant bit comes first. Example: 5 gives "00000101", or "10100000" reversed, and
    ''' 0 gives "00000000".
    ''' </summary>
    Private Function Convert_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String
        Dim MaxBits As String
        MaxBits = New String("0"c, 32)

        Dim currBit As Byte
        Dim currBitVal As Integer
        Dim MaxCalcBits As Integer

        ' Bit n, counted from 1, goes to character n from the left. The loop stops once every set
        ' bit has been cleared from lDec.
        If ReverseBits Then
            MaxCalcBits = 1
            currBit = 1
            Do While (True)
                If (lDec And MaxCalcBits) = MaxCalcBits Then
                    lDec = lDec - MaxCalcBits
                    Mid(MaxBits, currBit, 1) = "1"
                End If
                If lDec = 0 Then
                    Exit Do
                End If
                currBit = currBit + 1
                MaxCalcBits = MaxCalcBits * 2
            Loop

            'Round the number of bits to pad to 8 bits
            currBitVal = currBit Mod 8
            If currBitVal <> 0 Then
                currBitVal = currBit + (8 - currBitVal)
                Convert_Dec2Bin = Left(MaxBits, currBitVal)
            Else
                Convert_Dec2Bin = Left(MaxBits, currBit) 'No additional bits to add
            End If

            Return Convert_Dec2Bin
        Else

            ' Bit n goes to character 33 - n, so the bits fill from the right end and Right keeps
            ' the low-order characters.
            MaxCalcBits = 1
            currBit = 1
            Do While (True)
                If (lDec And MaxCalcBits) = MaxCalcBits Then
                    lDec = lDec - MaxCalcBits
                    Mid(MaxBits, 33 - currBit, 1) = "1"
                End If
                If lDec = 0 Then
                    Exit Do
                End If
                currBit = currBit + 1
                MaxCalcBits = MaxCalcBits * 2
            Loop

            'Round the number of bits to pad to 8 bits
            currBitVal = currBit Mod 8
            If currBitVal <> 0 Then
                currBitVal = currBit + (8 - currBitVal)
                Convert_Dec2Bin = Right(MaxBits, currBitVal)
            Else
                Convert_Dec2Bin = Right(MaxBits, currBit) 'No additional bits to add
            End If

            Return Convert_Dec2Bin
        End If

    End Function

    ''' <summary>
    ''' The gray level is the clamped Y from Color_RGB_2_YCbCr, rounded by CInt and used for all
    ''' three channels.
    ''' </summary>
    Public Function Color_RGB_2_Long_Gray(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer) As Integer
        Dim y As Double
        Dim Cu As Double
        Dim cV As Double
        Call Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, y, Cu, cV)
        Color_RGB_2_Long_Gray = RGB(CInt(y), CInt(y), CInt(y))
    End Function

    ''' <summary>
    ''' BitConverter.GetBytes returns the bytes in machine order. On a little-endian machine byte 0
    ''' is the low byte, which RGB() fills with red, followed by green and then blue; the fourth
    ''' byte is ignored.
    ''' </summary>
    Public Sub Color_Long_2_RGB(ByVal aColor As Integer, ByRef redValue As Integer, ByRef greenValue As Integer, ByRef blueValue As Integer)
        Dim tempColorBytes() As Byte
        ReDim tempColorBytes(3)
        tempColorBytes = BitConverter.GetBytes(aColor)
        redValue = tempColorBytes(0)
        greenValue = tempColorBytes(1)
        blueValue = tempColorBytes(2)
    End Sub

    ''' <summary>
    ''' Same split as Color_Long_2_RGB, into Byte outputs.
    ''' </summary>
    Public Sub Color_Long_2_RGB_Byte(ByVal aColor As Integer, ByRef redValue As Byte, ByRef greenValue As Byte, ByRef blueValue As Byte)
        Dim tempColorBytes() As Byte
        ReDim tempColorBytes(3)
        tempColorBytes = BitConverter.GetBytes(aColor)
        redValue = tempColorBytes(0)
        greenValue = tempColorBytes(1)
        blueValue = tempColorBytes(2)
    End Sub

    ''' <summary>
    ''' K is the smallest of the inverted channels. C, M and Y keep what is left of each channel,
    ''' scaled to the non-black part and rounded by CInt. Example: R 255, G 0, B 0 gives C 0, M 1, Y
    ''' 1 and K 0, so the result is 0, 100, 100, 0. Black (0, 0, 0) gives K 1, which takes the first
    ''' branch below and returns 0, 0, 0, 100.
    ''' </summary>
    Public Sub Color_RGB_2_CMYK100(ByVal inpR As Integer, ByVal inpG As Integer, ByVal inpB As Integer,
                                ByRef retC As Double, ByRef retM As Double, ByRef retY As Double, ByRef retK As Double)
        'Pass in 3 values 0 to 255
        'Returns 4 values of 0 to 100

        retC = 1 - inpR / 255
        retM = 1 - inpG / 255
        retY = 1 - inpB / 255
        retK = 1

        'Identify the min value, that is the black value
        If retC < retK Then retK = retC
        If retM < retK Then retK = retM
        If retY < retK Then retK = retY

        'Remove the black portion from C/M/Y and scale the rest
        If retK >= 1 Then
            ' K of 1 would make the divisor 1 - K zero, so C, M and Y are set to 0 instead.
            retC = 0
            retM = 0
            retY = 0
        Else
            retC = CInt((retC - retK) / (1 - retK) * 100)
            retM = CInt((retM - retK) / (1 - retK) * 100)
            retY = CInt((retY - retK) / (1 - retK) * 100)
        End If

        ' K is scaled to 0 to 100 without rounding. Mid gray 128, 128, 128 gives K of about 49.8
        ' while C, M and Y are 0.
        retK = retK * 100

        If retC > 100 Then retC = 100
        If retM > 100 Then retM = 100
        If retY > 100 Then retY = 100
        If retK > 100 Then retK = 100

        If retC < 0 Then retC = 0
        If retM < 0 Then retM = 0
        If retY < 0 Then retY = 0
        If retK < 0 Then retK = 0
    End Sub

    ''' <summary>
    ''' Weighted sum with the BT.709 weights, not clamped. The weights add up to 1, so inputs from 0
    ''' to 255 give results from 0 to 255.
    ''' </summary>
    Public Function Color_RGB_2_Luminance(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer) As Double
        Dim tmpLng As Double

        'Standards
        '  BT.709   L' = 0.2126 R' + 0.7152 G' + 0.0722 B'
        '  BT.601-7 L' = 0.299 R' + 0.587 G' + 0.114 B'
        '  BT.601-6 L' = 0.2988390 R' + 0.5868110 G' + 0.1143500 B'

        tmpLng = (0.2126 * Rvalue) + (0.7152 * Gvalue) + (0.0722 * Bvalue)
        Color_RGB_2_Luminance = tmpLng
    End Function

    ''' <summary>
    ''' Each result is clamped to 0 to 255. Example: white (255, 255, 255) gives Y 255, and Cb and
    ''' Cr of 128 because the chroma weights cancel.
    ''' </summary>
    Public Sub Color_RGB_2_YCbCr(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer,
                               ByRef yValue As Double, ByRef CbValue As Double, ByRef CrValue As Double)
        'RGB to YCbCr
        '  Y = 0.2989R + 0.5866G + 0.1145B
        '  Cb = -0.1687R - 0.3313G + 0.5B + 128
        '  Cr = 0.5R - 0.4187G - 0.0813B + 128
        yValue = Rvalue * 0.2989 + Gvalue * 0.5866 + Bvalue * 0.1145
        CbValue = -0.1687 * Rvalue - 0.3313 * Gvalue + 0.5 * Bvalue + 128
        CrValue = 0.5 * Rvalue - 0.4187 * Gvalue - 0.0813 * Bvalue + 128

        If yValue > 255 Then yValue = 255
        If CbValue > 255 Then CbValue = 255
        If CrValue > 255 Then CrValue = 255
        If yValue < 0 Then yValue = 0
        If CbValue < 0 Then CbValue = 0
        If CrValue < 0 Then CrValue = 0

    End Sub

    ''' <summary>
    ''' Inputs are percentages from 0 to 100; they are ByRef but only read. Each channel is (100 -
    ''' ink) times the non-black fraction, rounded to a whole percent by CInt, then scaled to 0 to
    ''' 255 and capped at 255. Example: C 0, M 100, Y 100, K 0 gives 255, 0, 0. K 50 alone gives 50
    ''' percent, which is 127.5 for each channel.
    ''' </summary>
    Public Sub Color_CMYK100_2_RGB(ByRef Cvalue As Integer,
                               ByRef Mvalue As Integer,
                               ByRef yValue As Integer,
                               ByRef Kvalue As Integer,
                               ByRef Rvalue As Double,
                               ByRef Gvalue As Double,
                               ByRef BValue As Double)
        'Get the Black Value
        Dim kPct As Double
        kPct = CDbl(100 - Kvalue) / 100

        Rvalue = CInt((100 - Cvalue) * kPct)
        Gvalue = CInt((100 - Mvalue) * kPct)
        BValue = CInt((100 - yValue) * kPct)

        Rvalue = Rvalue * 255 / 100
        Gvalue = Gvalue * 255 / 100
        BValue = BValue * 255 / 100

        If Rvalue > 255 Then Rvalue = 255
        If Gvalue > 255 Then Gvalue = 255
        If BValue > 255 Then BValue = 255
    End Sub

    ''' <summary>
    ''' Same conversion on a 0 to 255 scale: each channel is (255 - ink) times (255 - K) / 255,
    ''' rounded by CByte. CByte throws OverflowException when a result falls outside 0 to 255.
    ''' Example: C 0, M 255, Y 255, K 128 gives red 255 * 127 / 255 = 127.
    ''' </summary>
    Public Sub Color_CMYK_2_RGB(ByVal Cvalue As Integer,
                               ByVal Mvalue As Integer,
                               ByVal yValue As Integer,
                               ByVal Kvalue As Integer,
                               ByRef Rvalue As Byte,
                               ByRef Gvalue As Byte,
                               ByRef BValue As Byte)
        Dim Cx, Mx, Yx As Double

        'Get the Black Value
        Dim kDec As Double
        kDec = CDbl(255 - Kvalue) / 255
        Cx = ((255 - Cvalue) * kDec)
        Mx = ((255 - Mvalue) * kDec)
        Yx = ((255 - yValue) * kDec)

        Rvalue = CByte(Cx)
        Gvalue = CByte(Mx)
        BValue = CByte(Yx)
    End Sub

    ''' <summary>
    ''' Each RGB channel is 255 minus its ink value.
    ''' </summary>
    Public Sub Color_CMY_2_RGB(ByVal Cvalue As Integer,
                               ByVal Mvalue As Integer,
                               ByVal yValue As Integer,
                               ByRef Rvalue As Integer,
                               ByRef Gvalue As Integer,
                               ByRef BValue As Integer)
        Rvalue = 255 - Cvalue
        Gvalue = 255 - Mvalue
        BValue = 255 - yValue
    End Sub

    ''' <summary>
    ''' Measures ttfText as one line on a memory DC compatible with the screen. The font is created
    ''' with height ttfPtSize in logical units, which are pixels in the default mapping mode of the
    ''' new DC.
    ''' </summary>
    Public Sub TTF_GetTextDimensions(ByVal ttfText As String,
                                    ByVal ttfFontName As String, ByVal ttfPtSize As Integer,
                                    ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean,
                                    ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean,
                                    ByRef ttfTextWidth As Integer, ByRef ttfTextHeight As Integer)
        Dim myBrush As IntPtr
        Dim oldBrush As IntPtr
        Dim tmpDC As IntPtr
        Dim tmpOB As IntPtr
        Dim ttfWeight As Integer
        Dim UDT() As Byte

        If ttfBold Then
            ttfWeight = FW_BOLD
        Else
            ttfWeight = FW_NORMAL
        End If

        ' A CreateFont face name holds at most 31 characters plus the terminating null, so longer
        ' names are cut.
        If Len(ttfFontName) > 31 Then ttfFontName = Left(ttfFontName, 31)

        myBrush = CreateFont(ttfPtSize, 0, 0, 0, ttfWeight, ttfItalic, ttfULine, ttfStrike, 1, 0, 0, 0, 0, ttfFontName & vbNullChar)
        ReDim UDT(0)
        UDT_InitSIZE(UDT)
        tmpDC = CreateCompatibleDC(IntPtr.Zero)
        ' Selecting the font returns the object the DC had before, which is kept in tmpOB so it
        ' can be put back.
        tmpOB = SelectObject(tmpDC, myBrush)
        GetTextExtentPoint32_NoUDT(tmpDC, ttfText, Len(ttfText), UDT)
        ' Putting the previous object back returns the created font. It is deleted only now that
        ' no DC has it selected, and then the temporary DC is deleted.
        oldBrush = SelectObject(tmpDC, tmpOB)
        DeleteObject(oldBrush)
        DeleteDC(tmpDC)
        UDT_GetSIZE_Info(UDT, ttfTextWidth, ttfTextHeight)
    End Sub

    ''' <summary>
    ''' Same measurement as TTF_GetTextDimensions, for text made from the first ttfTextLength bytes
    ''' of ttfTextBytes, one character per byte through ArrayB_GetString.
    ''' </summary>
    Public Sub TTF_GetTextDimensions_Bytes(ByRef ttfTextBytes As Byte(), ByVal ttfTextLength As Integer,
                                    ByVal ttfFontName As String, ByVal ttfPtSize As Integer,
                                    ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean,
                                    ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean,
                                    ByRef ttfTextWidth As Integer, ByRef ttfTextHeight As Integer)
        Dim ttfText As String
        ttfText = ArrayB_GetString(ttfTextBytes, 0, ttfTextLength)
        Dim myBrush As IntPtr
        Dim oldBrush As IntPtr
        Dim tmpDC As IntPtr
        Dim tmpOB As IntPtr
        Dim ttfWeight As Integer
        Dim UDT() As Byte

        If ttfBold Then
            ttfWeight = FW_BOLD
        Else
            ttfWeight = FW_NORMAL
        End If

        If Len(ttfFontName) > 31 Then ttfFontName = Left(ttfFontName, 31)

        myBrush = CreateFont(ttfPtSize, 0, 0, 0, ttfWeight, ttfItalic, ttfULine, ttfStrike, 1, 0, 0, 0, 0, ttfFontName & vbNullChar)
        ReDim UDT(0)
        UDT_InitSIZE(UDT)
        tmpDC = CreateCompatibleDC(IntPtr.Zero)
        tmpOB = SelectObject(tmpDC, myBrush)
        GetTextExtentPoint32_NoUDT(tmpDC, ttfText, Len(ttfText), UDT)
        oldBrush = SelectObject(tmpDC, tmpOB)
        DeleteObject(oldBrush)
        DeleteDC(tmpDC)
        UDT_GetSIZE_Info(UDT, ttfTextWidth, ttfTextHeight)
    End Sub

    ''' <summary>
    ''' Fills byteArray from byteArrayStartPos up to byteArrayLen with repeats of the first
    ''' patternBytesLen bytes of patternBytes. After one copy of the pattern, each pass copies the
    ''' whole filled block into the space right after it. The filled length doubles each time, and
    ''' the source and target ranges never overlap. Example: a 2-byte pattern filling positions 0 to
    ''' 10 copies 2 bytes, then 2, then 4, then the last 2.
    ''' </summary>
    Private Sub ArrayB_PatternFill(ByRef byteArray As Byte(), ByVal byteArrayLen As Integer, ByVal byteArrayStartPos As Integer, ByRef patternBytes As Byte(), ByVal patternBytesLen As Integer)
        Dim patternPos As Integer
        Dim tmpInt As Integer
        Dim dataLen As Integer
        patternPos = byteArrayStartPos
        dataLen = patternBytesLen
        If patternPos >= byteArrayLen Then Exit Sub
        ' When the space left is no longer than one pattern, only the part that fits is copied.
        If (patternPos + dataLen) >= byteArrayLen Then
            dataLen = byteArrayLen - patternPos
            Array.Copy(patternBytes, 0, byteArray, patternPos, dataLen)
        Else
            Array.Copy(patternBytes, 0, byteArray, byteArrayStartPos, patternBytesLen)
            patternPos = patternPos + patternBytesLen
            tmpInt = patternBytesLen
            Do
                dataLen = tmpInt
                If (patternPos + dataLen) >= byteArrayLen Then dataLen = byteArrayLen - patternPos
                Buffer.BlockCopy(byteArray, byteArrayStartPos, byteArray, patternPos, dataLen)
                patternPos = patternPos + dataLen
                If patternPos >= byteArrayLen Then Exit Do
                tmpInt = tmpInt + dataLen
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Builds a string with one character per byte through Chr, starting at strStartPos. If the
    ''' array ends early, the error handler keeps the characters read so far. A length below 1 gives
    ''' an empty string. Example: a 3-byte array with start 1 and length 5 reads indexes 1 and 2,
    ''' fails at index 3, and returns those 2 characters.
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray As Byte(), ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        Dim tmpStr As String
        Dim tmpInt As Integer
        If strLength < 1 Then
            ArrayB_GetString = ""
            Exit Function
        End If
        tmpStr = New String(ChrW(0), strLength)
        On Error GoTo ArrayEnd
        For tmpInt = 1 To strLength
            Mid(tmpStr, tmpInt, 1) = CStr(Chr(byteArray(strStartPos + tmpInt - 1)))
        Next tmpInt
        ArrayB_GetString = tmpStr
        Exit Function
ArrayEnd:
        If tmpInt > 1 Then
            tmpStr = Left(tmpStr, tmpInt - 1)
        Else
            tmpStr = ""
        End If
        ArrayB_GetString = tmpStr
    End Function

    ''' <summary>
    ''' Saves an image of the screen DC to imgFileName. It wraps the object that GetCurrentObject
    ''' returns for the screen DC in a Bitmap through FromHbitmap.
    ''' </summary>
    Public Sub ScreenShot_CaptureToFile(ByVal imgFileName As String)
        Dim hDC As IntPtr
        Dim hBM As IntPtr
        Dim thisBitMap As System.Drawing.Bitmap
        Dim strBitmap As String
        Dim imgFormat As ImageFormat

        hDC = GetDC(System.IntPtr.Zero)
        hBM = GetCurrentObject(hDC, 7)

        thisBitMap = System.Drawing.Bitmap.FromHbitmap(hBM)

        ' The format follows the last four characters of the name, in any case: .JPG, .PNG and
        ' .GIF choose their own formats. Anything else, including a name ending in ".jpeg", is
        ' saved as BMP under the given name.
        strBitmap = UCase(Right(imgFileName, 4))
        imgFormat = ImageFormat.Bmp
        Select Case strBitmap
            Case ".JPG"
                imgFormat = ImageFormat.Jpeg
            Case ".PNG"
                imgFormat = ImageFormat.Png
            Case ".GIF"
                imgFormat = ImageFormat.Gif
            Case ".BMP"
                imgFormat = ImageFormat.Bmp
        End Select
        ' The Finally block disposes the Bitmap and releases the screen DC even when Save throws.
        Try
            thisBitMap.Save(imgFileName, imgFormat)
        Finally
            thisBitMap.Dispose()
            ' The screen DC obtained from GetDC must be released once the save ends.
            ReleaseDC(System.IntPtr.Zero, hDC)
        End Try
        thisBitMap = Nothing
    End Sub

End Module
