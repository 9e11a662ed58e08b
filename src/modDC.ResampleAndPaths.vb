Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging

Partial Module modDC

    ''' <summary>
    ''' Each pixel's luminance is thresholded: at or above minimumWhiteLuminance it becomes white,
    ''' below it black, and the output is always 24bpp. The input is read as B, G, R in the first
    ''' three bytes of each pixel, so it needs at least 3 bytes per pixel.
    ''' </summary>
    Public Sub Image_24bit_ToBlackAndWhite24bit(ByVal inpImage As Drawing.Image, ByRef outImage As Drawing.Image, Optional ByVal minimumWhiteLuminance As Double = 128)
        ' Any image passed in outImage is disposed and replaced, so the input image must not be
        ' passed here, and the old object must not be used afterwards.
        If Not IsNothing(outImage) Then outImage.Dispose()
        outImage = New Bitmap(inpImage.Width, inpImage.Height, Imaging.PixelFormat.Format24bppRgb)
        Dim currBytes() As Byte = {0}
        Dim currStride As Int32
        Dim currStrideABS As Int32
        Image_GetBytes(inpImage, currBytes, inpImage.PixelFormat, currStride)
        currStrideABS = Math.Abs(currStride)
        Dim currPixelDepthBytes As Integer
        currPixelDepthBytes = Drawing.Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8

        Dim retBytes() As Byte = {0}
        Dim retStride As Int32
        Dim retStrideABS As Int32
        Image_GetBytes(outImage, retBytes, outImage.PixelFormat, retStride)
        retStrideABS = Math.Abs(retStride)
        Dim retPixelDepthBytes As Integer
        retPixelDepthBytes = Drawing.Image.GetPixelFormatSize(outImage.PixelFormat) \ 8

        Dim line_ArrayStartCol As Int32 = 0
        Dim line_ArrayStartRet As Int32 = 0
        Dim x As Integer
        Dim y As Integer
        Dim retX As Integer
        Dim retY As Integer
        Dim currR As Integer
        Dim currG As Integer
        Dim currB As Integer
        Dim currGray As Double

        For y = 0 To inpImage.Height - 1
            retX = line_ArrayStartCol
            retY = line_ArrayStartRet
            For x = 0 To inpImage.Width - 1
                currR = currBytes(retX + 2)
                currG = currBytes(retX + 1)
                currB = currBytes(retX + 0)
                ' These are the Rec. 709 luma weights. They sum to 1, so the result stays within
                ' 0..255. Example: (R,G,B) = (200,100,50) gives 42.52+71.52+3.61 = 117.65, which
                ' is black at the default threshold of 128.
                currGray = (0.2126 * currR) + (0.7152 * currG) + (0.0722 * currB)
                If currGray > 255 Then currGray = 255
                retBytes(retY) = CByte(currGray)

                If currGray >= minimumWhiteLuminance Then
                    retBytes(retY + 0) = 255
                    retBytes(retY + 1) = 255
                    retBytes(retY + 2) = 255
                Else
                    retBytes(retY + 0) = 0
                    retBytes(retY + 1) = 0
                    retBytes(retY + 2) = 0
                End If
                retX = retX + currPixelDepthBytes
                retY = retY + retPixelDepthBytes
            Next
            ' Rows advance by the absolute stride, which includes row padding. A 10-pixel 24bpp
            ' row has 30 data bytes and a stride of 32.
            line_ArrayStartCol = line_ArrayStartCol + currStrideABS
            line_ArrayStartRet = line_ArrayStartRet + retStrideABS
        Next

        Image_PutBytes(outImage, retBytes)
    End Sub

    ''' <summary>
    ''' Each pixel gets one palette index equal to its gray level, and the palette maps index n to
    ''' (n,n,n). Any earlier outImage is not disposed here.
    ''' </summary>
    Public Sub Image_24bit_To8bitGrayscale(ByVal inpImage As Drawing.Image, ByRef outImage As Drawing.Image)
        outImage = New Bitmap(inpImage.Width, inpImage.Height, Imaging.PixelFormat.Format8bppIndexed)

        Dim x As Integer
        Dim y As Integer
        Dim pal As Drawing.Imaging.ColorPalette
        ' Palette returns a copy, so the entries must be edited and assigned back. Without the
        ' assignment the default palette stays in place.
        pal = outImage.Palette
        For y = 0 To 255
            pal.Entries(y) = Color.FromArgb(255, y, y, y)
        Next
        outImage.Palette = pal

        Dim currBytes() As Byte = {0}
        Dim currStride As Int32
        Dim currStrideABS As Int32
        Image_GetBytes(inpImage, currBytes, inpImage.PixelFormat, currStride)
        currStrideABS = Math.Abs(currStride)
        Dim currPixelDepthBytes As Integer
        currPixelDepthBytes = Drawing.Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8

        Dim retBytes() As Byte = {0}
        Dim retStride As Int32
        Dim retStrideABS As Int32
        Image_GetBytes(outImage, retBytes, outImage.PixelFormat, retStride)
        retStrideABS = Math.Abs(retStride)
        Dim retPixelDepthBytes As Integer
        retPixelDepthBytes = Drawing.Image.GetPixelFormatSize(outImage.PixelFormat) \ 8

        Dim line_ArrayStartCol As Int32 = 0
        Dim line_ArrayStartRet As Int32 = 0
        Dim retX As Integer
        Dim retY As Integer
        Dim currR As Integer
        Dim currG As Integer
        Dim currB As Integer
        Dim currGray As Double

        For y = 0 To inpImage.Height - 1
            retX = line_ArrayStartCol
            retY = line_ArrayStartRet
            For x = 0 To inpImage.Width - 1
                currR = currBytes(retX + 2)
                currG = currBytes(retX + 1)
                currB = currBytes(retX + 0)
                currGray = (0.2126 * currR) + (0.7152 * currG) + (0.0722 * currB)
                If currGray > 255 Then currGray = 255
                ' CByte rounds to the nearest whole value, with halves going to even.
                retBytes(retY) = CByte(currGray)

                retX = retX + currPixelDepthBytes
                retY = retY + retPixelDepthBytes
            Next
            line_ArrayStartCol = line_ArrayStartCol + currStrideABS
            ' 8bpp rows are also padded to a multiple of 4 bytes, so each image's row start uses
            ' its own stride.
            line_ArrayStartRet = line_ArrayStartRet + retStrideABS
        Next

        Image_PutBytes(outImage, retBytes)
    End Sub

    ''' <summary>
    ''' This returns a new image of newWidth x newHeight. The input is not disposed, and the caller
    ''' owns retOutImage. A DPI of 0 keeps the input's resolution.
    ''' </summary>
    Public Sub Image_Resample(ByVal inpImage As Drawing.Image, ByRef retOutImage As Drawing.Image, ByVal newWidth As Integer, ByVal newHeight As Integer, _
                               ByVal newDPIx As Integer, ByVal newDPIy As Integer)


        If newDPIx = 0 Then newDPIx = CInt(inpImage.HorizontalResolution)
        If newDPIy = 0 Then newDPIy = CInt(inpImage.VerticalResolution)

        ' 8bpp indexed input is resized through a 24bpp bitmap and converted back to 8bpp gray, so
        ' its palette becomes a plain gray ramp.
        If inpImage.PixelFormat = Drawing.Imaging.PixelFormat.Format8bppIndexed Then
            'must convert grayscale to 24 bit to avoid this error: "A Graphics object cannot be created from an image that has 
            '                                                       an indexed pixel format."
            'use true color 24bit to avoid 'jagged' resize
            'both 'getthumbnailimage' and 'Drawimage(Image,x0,y0,w,h)' reliably produce jagged resize for 8bit
            Dim tmpImage2 As System.Drawing.Image

            tmpImage2 = New Bitmap(newWidth, newHeight, Imaging.PixelFormat.Format24bppRgb)
            Dim tmpImgGr8 As Drawing.Graphics
            tmpImgGr8 = Drawing.Graphics.FromImage(tmpImage2)
            tmpImgGr8.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            tmpImgGr8.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            ' SourceCopy replaces destination pixels instead of blending them onto the new
            ' bitmap's initial contents.
            tmpImgGr8.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            tmpImgGr8.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            tmpImgGr8.DrawImage(inpImage, 0, 0, newWidth, newHeight)
            tmpImgGr8.Dispose()

            'now convert to grayscale
            Dim tmpImage3 As System.Drawing.Image = Nothing
            Image_24bit_To8bitGrayscale(tmpImage2, tmpImage3)
            'now set DPI
            CType(tmpImage3, Bitmap).SetResolution(newDPIx, newDPIy)
            retOutImage = tmpImage3
            tmpImage2.Dispose()
        Else
            'not 8 bit grayscale/indexed, no support needed yet
            Dim outBitmap As Bitmap
            ' Other formats keep the input's pixel format. Graphics.FromImage fails for indexed
            ' formats, so 1bpp or 4bpp indexed input cannot take this path.
            outBitmap = New Bitmap(newWidth, newHeight, inpImage.PixelFormat)
            'set the resolution (DPI) of the output Bitmap to the desired value.
            outBitmap.SetResolution(newDPIx, newDPIy)

            Dim tempPic As Bitmap
            tempPic = New Bitmap(inpImage)
            tempPic.SetResolution(newDPIx, newDPIy)
            tempPic.Dispose()

            Dim backGr As Drawing.Graphics = Drawing.Graphics.FromImage(outBitmap)

            backGr.DrawImage(inpImage, 0, 0, newWidth, newHeight)
            backGr.Dispose()
            retOutImage = outBitmap

        End If

    End Sub

    Public Function hDC_SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
        hDC_SelectObject = SelectObject(hDC, hObject)
    End Function

    ''' <summary>
    ''' This returns the same rectangle as hDC_FigureRectCoordinates for the same corners.
    ''' </summary>
    Public Function hDC_FigureRectCoordinates_ForArc(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, _
                                                     ByVal centerX As Integer, ByVal centerY As Integer) As Rectangle
        Dim retRect2 As Rectangle
        retRect2 = New Rectangle

        If x1 < x2 Then
            retRect2.X = x1
        Else
            retRect2.X = x2
        End If
        ' Width and height are inclusive pixel counts. Example: corners (10,5) and (3,8) give X=3,
        ' Y=5, Width=8, Height=4.
        retRect2.Width = Math.Abs(x2 - x1) + 1
        If y1 < y2 Then
            retRect2.Y = y1
        Else
            retRect2.Y = y2
        End If
        retRect2.Height = Math.Abs(y2 - y1) + 1
        Return retRect2
    End Function

    Public Function hDC_FigureRectCoordinates(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Rectangle
        Dim retRect2 As Rectangle
        retRect2 = New Rectangle

        If x1 < x2 Then
            retRect2.X = x1
        Else
            retRect2.X = x2
        End If
        retRect2.Width = Math.Abs(x2 - x1) + 1
        If y1 < y2 Then
            retRect2.Y = y1
        Else
            retRect2.Y = y2
        End If
        retRect2.Height = Math.Abs(y2 - y1) + 1
        Return retRect2
    End Function


    ''' <summary>
    ''' The rotation is counterclockwise as seen on screen unless PositiveIsClockWise is set.
    ''' Example: screen point (10,0) rotated about (0,0) by 90 gives (0,-10), which is above the
    ''' origin on screen.
    ''' </summary>
    Public Sub Rotation_RotatePointAroundPoint(ByVal aPoint_X As Single, ByVal aPoint_Y As Single, _
                                               ByVal RotateAngle As Single, ByRef newPoint_X As Double, ByRef newPoint_Y As Double, _
                                         Optional ByVal originPoint_X As Single = 0, _
                                         Optional ByVal originPoint_Y As Single = 0, _
                                         Optional ByVal PositiveIsClockWise As Boolean = False)


        'modified to rotate a single point, not image


        aPoint_X = aPoint_X - originPoint_X
        aPoint_Y = aPoint_Y - originPoint_Y

        'make rotation clockwise
        If PositiveIsClockWise Then RotateAngle = 360.0! - RotateAngle

        '=====================================================================================================
        ' clslayer1 This is a graphic modify procedure. Before calling in, the aPoint_X
        ' and aPoint_Y values are the original position, and will abide by:NewPoint_X = X * Cos + Y * Sin,
        ' and   NewPoint_Y = Y * Cos + X * Sin.
        '       The RotateAngle is the specified angle by the operator.It should be a positive value.
        '=====================================================================================================

        Dim RotRadian As Double
        RotRadian = Convert_Deg2Rad(RotateAngle)

        'Graphic coordinate system and cartesian coordinate system are different in direction,
        ' so Y = -Y
        aPoint_Y = -aPoint_Y

        ' CInt rounds to whole pixels even though the outputs are Double. Tiny values such as the
        ' cosine of 90 degrees become 0.
        newPoint_X = CInt(aPoint_X * Math.Cos(RotRadian) - aPoint_Y * Math.Sin(RotRadian))
        newPoint_Y = CInt(aPoint_Y * Math.Cos(RotRadian) + aPoint_X * Math.Sin(RotRadian))

        ' Because of the system problem,the rotated y position needs to be recalibrated.
        newPoint_Y = -newPoint_Y

        newPoint_X = newPoint_X + originPoint_X
        newPoint_Y = newPoint_Y + originPoint_Y

    End Sub


    Public Sub ArrayB_AdjustImageBitsToByteBoundary(ByRef inpByteArray() As Byte, ByVal bitsPerRow As Integer, ByVal numBitsInArray As Integer)
        '***************************************************************
        'Purpose: When converting a large 2D bitmap to a 1D Array (From image GDI bitmap data),
        '         often we need the bits to align to 'byte boundaries' (I.E. a muliple of 8 bits)
        'Inputs:
        '   inpByteArray() as a array of byte values that represent a bitmap
        '   bitsPerRow - the number of bits in the bitmap for every row
        '   numbitsInArray - usually, the number of bits in the array to consider. This should allow for
        '       bitmap row-padding, which makes the width a multiple of 4 bytes (32 bits) in GDI lib
        'Outputs: the inputted byteArray will be REDIMED to the new size that follows byte boundaries
        '       for every row
        '***************************************************************

        Dim bitsToAdd As Integer 'the number of bits to add
        ' This is the padding per row needed to reach the next multiple of 8. Example: 13 bits per
        ' row gives 13 Mod 8 = 5, so 3 bits are added. With 26 bits in the array that is 2 rows, 6
        ' added bits, and a 32-bit (4-byte) result.
        bitsToAdd = 8 - (bitsPerRow Mod 8)

        ' A row width already on a byte boundary leaves the array unchanged.
        If bitsToAdd = 0 Or bitsToAdd = 8 Then Exit Sub

        Dim numRows_BitArr As Integer
        numRows_BitArr = CInt(Math.Ceiling(numBitsInArray / bitsPerRow))
        Dim totalBitsToAdd As Integer 'total number of bits to add
        totalBitsToAdd = bitsToAdd * numRows_BitArr

        Dim bitArr As New System.Collections.BitArray(inpByteArray)
        ' Setting Length drops any bits beyond numBitsInArray and makes room for the padding. The
        ' added positions start as False.
        bitArr.Length = numBitsInArray + totalBitsToAdd

        Dim currBit As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        'reverse the bit order inside every byte
        For i = 0 To numBitsInArray - 1 Step 8
            For j = 0 To ((7 - 1) \ 2)
                currBit = bitArr(i + j)
                bitArr(i + j) = bitArr(i + 7 - j)
                bitArr(i + 7 - j) = currBit
            Next
        Next

        If numBitsInArray > 1 Then

            '****************************************************************************************************
            'because the least offset is 1, no bits to be replaced, and also above step might bring problem to 
            'the last element when numBitsInArray =1,so only add bits to the bitmap with multi-rows.
            '****************************************************************************************************
            For i = numBitsInArray - 1 To bitsPerRow - 1 Step -bitsPerRow
                For j = 0 To bitsToAdd - 1
                    For k = bitArr.Length - 1 To i + 1 Step -1
                        bitArr.Set(k, bitArr.Get(k - 1))
                    Next
                    bitArr.Set(i + 1, False)
                Next
            Next
        End If

        '*****************************************************************************************************
        'fix byte order again.
        '*****************************************************************************************************
        For i = 0 To (bitArr.Length - 8) Step 8
            For j = 0 To ((7 - 1) \ 2)
                currBit = bitArr(i + j)
                bitArr(i + j) = bitArr(i + 7 - j)
                bitArr(i + 7 - j) = currBit
            Next
        Next

        '*****************************************************************************************************
        'transfer the result to byte array.
        '*****************************************************************************************************
        ReDim inpByteArray(0 To (bitArr.Length \ 8) - 1)
        bitArr.CopyTo(inpByteArray, 0)
    End Sub

    Public Function hDC_Path_MoveTo(ByVal hDC As IntPtr, ByVal posX As Integer, ByVal posY As Integer) As Integer
        Dim prevPoint(0) As Byte
        UDT_InitPOINTAPI(prevPoint)
        Return MoveToEx_NoUDT(hDC, posX, posY, prevPoint)
    End Function

    Public Function hDC_Path_LineTo(ByVal hDC As IntPtr, ByVal posX As Integer, ByVal posY As Integer) As Integer
        Return LineTo(hDC, posX, posY)
    End Function

    Public Function hDC_Path_GetCurrentXY(ByVal hDC As IntPtr, ByRef retX As Integer, ByRef retY As Integer) As Boolean
        Dim retPoint As Point
        Dim ret As Boolean
        ret = GetCurrentPositionEx(hDC, retPoint)
        retX = retPoint.X
        retY = retPoint.Y
        hDC_Path_GetCurrentXY = ret
    End Function

    ''' <summary>
    ''' FlattenPath first turns curves into line segments, so the points returned describe lines
    ''' only.
    ''' </summary>
    Public Function hDC_Path_FlattenAndGetPoints(ByVal hDC As IntPtr, ByRef retLinePoints() As Point, _
                            ByRef retLineCount As Integer) As Integer
        Dim ret As Integer
        ret = FlattenPath(hDC)
        Dim retTypes() As Byte
        'array of path types, which are byte constants like PT_CLOSEFIGURE

        ReDim retTypes(0 To 100)
        retLineCount = 100

        'get the number of points in the path
        ret = GetPath(hDC, retLinePoints, retTypes, 0)
        ' GetPath with a size of 0 returns the number of points without copying them. -1 means
        ' failure, and retLinePoints is left as it was.
        If ret = -1 Then
            retLineCount = -1
            hDC_Path_FlattenAndGetPoints = -1 ' too small array
            Exit Function
        End If

        '**************************************************************************************************
        'BUG found!! need to dim the types() array bigger than the points() array, otherwise it 
        'returns a random number of points.
        'because the number of path vertex types can be different with the point number.
        'BUG 20101008
        '**************************************************************************************************
        retLineCount = ret
        ' Both arrays hold one element more than the point count, and ArrayB_to_ArrayPOINT then
        ' resizes retLinePoints to exactly retLineCount. With a count of 0 the conversion exits
        ' early, and retLinePoints keeps one default (0,0) entry.
        ReDim retLinePoints(0 To retLineCount)
        ReDim retTypes(0 To retLineCount)

        'a 32-bit integer is needed by enhmetarecord for each point location
        Dim tmpPointB(0 To (retLineCount * 8)) As Byte '8 bytes per point
        ' Each POINT is two 32-bit values, 8 bytes. The buffer has one byte more than count*8, and
        ' the conversion below never reads it.
        ret = GetPath_BYTES(hDC, tmpPointB, retTypes, retLineCount)

        ArrayB_to_ArrayPOINT(tmpPointB, retLineCount, retLinePoints)
        hDC_Path_FlattenAndGetPoints = ret
    End Function

    Private Sub ArrayB_to_ArrayPOINT(ByRef byteArray() As Byte, ByVal numPoints As Integer, ByRef ptArray() As Point)
        If byteArray.Length < 8 Then
            Exit Sub
        End If
        ReDim ptArray(0 To numPoints - 1)
        Dim idx As Integer
        idx = 0

        Dim currPt As Integer 'current point
        Dim ptX As Integer
        Dim ptY As Integer
        ' Stepping 8 bytes up to Length-7 reads exactly numPoints values when the array is
        ' 8*numPoints+1 bytes long, X before Y. byteArray must not hold more points than
        ' numPoints.
        For currPt = 0 To byteArray.Length - 7 Step 8
            ptX = BitConverter.ToInt32(byteArray, currPt)
            ptY = BitConverter.ToInt32(byteArray, currPt + 4)
            ptArray(idx) = New Point(ptX, ptY)
            idx = idx + 1

        Next currPt

    End Sub

    ''' <summary>
    ''' This matches hDC_Path_FlattenAndGetPoints but returns X and Y in separate arrays sized
    ''' exactly retLineCount.
    ''' </summary>
    Public Function hDC_Path_FlattenAndGetPoints_SepXandY(ByVal hDC As IntPtr, ByRef retLinePointsX() As Integer, _
                                           ByRef retLinePointsY() As Integer, ByRef retLineCount As Integer) As Integer
        Dim ret As Integer
        ret = FlattenPath(hDC)
        Dim tmpPoints(0 To 100) As Point
        Dim tmpTypes(0 To 100) As Byte
        Dim idx As Integer

        'get the number of points in the path
        retLineCount = 100
        ret = GetPath(hDC, tmpPoints, tmpTypes, 0)
        If ret = -1 Then
            retLineCount = -1
            hDC_Path_FlattenAndGetPoints_SepXandY = -1
            Exit Function
        End If
        ' number(s) of points and types returned by GetPath
        retLineCount = ret
        ReDim tmpPoints(0 To retLineCount)
        ReDim tmpTypes(0 To retLineCount)
        ' The second call copies the points into buffers one element larger than needed.
        ret = GetPath(hDC, tmpPoints, tmpTypes, retLineCount)

        ReDim retLinePointsX(0 To retLineCount - 1)
        ReDim retLinePointsY(0 To retLineCount - 1)
        For idx = 0 To retLineCount - 1
            retLinePointsX(idx) = tmpPoints(idx).X
            retLinePointsY(idx) = tmpPoints(idx).Y
        Next idx

        hDC_Path_FlattenAndGetPoints_SepXandY = ret
    End Function

    Public Function hDC_Path_Flatten(ByVal hDC As IntPtr) As Integer
        Dim ret As Integer
        ret = FlattenPath(hDC)
        hDC_Path_Flatten = ret
    End Function

    Public Function hDC_Path_Begin(ByVal hDC As IntPtr) As Integer
        Dim ret As Integer
        ret = BeginPath(hDC)
        hDC_Path_Begin = ret
    End Function

    Public Sub hDC_Path_ArcTo(ByVal imageDC As IntPtr, _
                             ByVal rectLeft As Integer, ByVal rectTop As Integer, ByVal rectRight As Integer, ByVal rectBottom As Integer, _
                             ByVal startX As Integer, ByVal startY As Integer, _
                             ByVal endX As Integer, ByVal endY As Integer)
        ArcTo(imageDC, rectLeft, rectTop, rectRight, rectBottom, startX, startY, endX, endY)
    End Sub

    Public Sub hDC_Path_AngleArcTo(ByVal imageDC As IntPtr, _
                                        ByVal centerX1 As Integer, _
                                         ByVal centerY1 As Integer, _
                                        ByVal arcRadius As Integer, _
                                        ByVal startAngle As Single, _
                                        ByVal sweepAngle As Single)
        AngleArc(imageDC, centerX1, centerY1, arcRadius, startAngle, sweepAngle)

    End Sub

    Public Sub hDC_Path_Ellipse(ByVal imageDC As IntPtr, _
                            ByVal rectLeft As Integer, ByVal rectTop As Integer, ByVal rectRight As Integer, ByVal rectBottom As Integer)
        Dim currPosX As Integer
        Dim currPosY As Integer
        hDC_Path_GetCurrentXY(imageDC, currPosX, currPosY)
        ' With identical start and end points ArcTo draws a full ellipse, preceded by a line from
        ' the current position to where the ellipse begins.
        ArcTo(imageDC, rectLeft, rectTop, rectRight, rectBottom, currPosX, currPosY, currPosX, currPosY)
    End Sub

    Public Sub hDC_Path_AngleArcTo_AsPolyBezier(ByVal imageDC As IntPtr, _
                                        ByVal startX As Integer, ByVal startY As Integer, _
                                        ByVal endX As Integer, ByVal endY As Integer, _
                                        ByVal centerX As Integer, _
                                        ByVal centerY As Integer, _
                                        ByVal arcRadius As Integer, _
                                        ByVal startAngle As Single, _
                                        ByVal sweepAngle As Single)

        'just draws an arc as if start and end are on the circumfrence of a circle with radius
        Dim arcPts() As Curve3pts
        ' The center is passed as an offset from the start point.
        arcPts = hDC_Path_ArcToMultipleBezier3(startX, startY, endX, endY, centerX - startX, centerY - startY, 0.0#, 0, 0)

        ' Three points per Bezier segment keeps the count a multiple of 3, as PolyBezierTo
        ' requires, and the current position serves as the first anchor.
        Dim xArr(0 To (arcPts.Length * 3) - 1) As Integer
        Dim yArr(0 To (arcPts.Length * 3) - 1) As Integer
        Dim i As Integer
        Dim j As Integer

        Dim zz As String
        zz = ""


        j = 0
        For i = 0 To arcPts.Length - 1
            xArr(j) = CInt(arcPts(i).pt1.X)
            yArr(j) = CInt(arcPts(i).pt1.Y)
            j = j + 1

            xArr(j) = CInt(arcPts(i).pt2.X)
            yArr(j) = CInt(arcPts(i).pt2.Y)
            j = j + 1

            xArr(j) = CInt(arcPts(i).pt3.X)
            yArr(j) = CInt(arcPts(i).pt3.Y)
            j = j + 1

        Next

        ' j equals arcPts.Length*3 here.
        hDC_Path_PolyBezierTo(imageDC, xArr, yArr, j)
    End Sub

    Public Function hDC_Path_CloseFigure(ByVal hDC As IntPtr) As Integer
        Dim ret As Integer
        ret = CloseFigure(hDC)
        hDC_Path_CloseFigure = ret
    End Function

    Public Function hDC_Path_End(ByVal hDC As IntPtr) As Integer
        Dim ret As Integer
        ret = EndPath(hDC)
        hDC_Path_End = ret
    End Function

    Public Function hDC_Path_StrokeAndFill(ByVal hDC As IntPtr) As Integer
        'equivalent of SolidBrush
        Dim ret As Integer
        ret = StrokeAndFillPath(hDC)
        hDC_Path_StrokeAndFill = ret
    End Function

    Public Function hDC_Path_Fill(ByVal hDC As IntPtr) As Integer
        'equivalent of SolidBrush
        Dim ret As Integer
        ret = FillPath(hDC)
        hDC_Path_Fill = ret

    End Function

    Public Function hDC_Path_Stroke(ByVal hDC As IntPtr) As Integer
        Dim ret As Integer
        ret = StrokePath(hDC)
        hDC_Path_Stroke = ret
    End Function

    Public Sub hDC_Path_Box(ByVal hDC As IntPtr, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal roundingX As Integer = 0, Optional ByVal roundingY As Integer = 0)
        Dim x As Integer
        Dim y As Integer
        hDC_Path_GetCurrentXY(hDC, x, y)

    End Sub

    Public Sub hDC_Path_PolyLineTo(ByVal imageDC As IntPtr, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer)
        Dim i As Integer
        ' Both branches draw the same lines. A count of 0 draws nothing, and the arrays need at
        ' least arrayPosCount entries.
        If arrayPosCount = 1 Then
            hDC_Path_LineTo(imageDC, arrayPosX(0), arrayPosY(0))
        Else
            For i = 0 To arrayPosCount - 1
                hDC_Path_LineTo(imageDC, arrayPosX(i), arrayPosY(i))
            Next
        End If
    End Sub


    Public Sub hDC_Combine4CMYK(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, _
                                ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retDC As IntPtr, _
                                ByVal bwInvert As Boolean)

        hDC_Combine4CMYK_v2(hDC_c, hDC_m, hDC_y, hDC_k, dcWidth, dcHeight, retDC, bwInvert)
    End Sub


    ''' <summary>
    ''' Each layer is read and then its DC is destroyed, so the four handles are invalid after this
    ''' call. retDC is a new DC owned by the caller. All four layers must share dcWidth, dcHeight
    ''' and stride, because only the last stride read is used for padding removal.
    ''' </summary>
    Public Sub hDC_Combine4CMYK_v2(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, _
                                ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retDC As IntPtr, _
                                ByVal bwInvert As Boolean)

        Dim arr_c() As Byte = {0}
        Dim arr_m() As Byte = {0}
        Dim arr_y() As Byte = {0}
        Dim arr_k() As Byte = {0}
        Dim tmpStride As Integer
        Dim tmpStrideABS As Integer '(unsigned stride version of this)
        hDC_GetImageBytes(hDC_c, arr_c, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_c)
        '****************************************************
        'in RGB mode, it doesn't matter if B W or G sourced because all 3 WILL be the same
        '****************************************************
        hDC_GetImageBytes(hDC_m, arr_m, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_m)
        hDC_GetImageBytes(hDC_y, arr_y, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_y)
        hDC_GetImageBytes(hDC_k, arr_k, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_k)
        tmpStrideABS = Math.Abs(tmpStride)
        ImageBytes_RemoveRowPadding(arr_c, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_m, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_y, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_k, 24, dcWidth, tmpStrideABS)
        ArrayB_BGRtoG(arr_c)
        ArrayB_BGRtoG(arr_m)
        ArrayB_BGRtoG(arr_y)
        ArrayB_BGRtoG(arr_k)

        'at this point, all layers have 0 be black and 255 be white 
        'in RGB mode, it doesn't matter if B W or G sourced because all 3 WILL be the same (tests okay)

        Dim iLeftRes As Integer = 0
        Dim iTopRes As Integer = 0
        Dim retiFFLen As Integer
        'direct writes using arrays
        'TIFFlib is required to encode them
        'C and M and Y and K layers are ''FALSE'' (shows a negative looking image) color values to make black
        'on the PDF side, we must display this so when selected it appears to change to TRUE BLACK
        'but reversing the arrays does NOT have the same effect
        Dim iPDFresX As Integer
        Dim iPDFresY As Integer
        Dim iPDFDepth As Integer
        '***********************************************
        'this TIFF for Container below is the primary bottleneck for all of CMYK speed
        '***********************************************
        Display_GetInfo(iPDFresX, iPDFresY, iLeftRes, iTopRes, iPDFDepth)

        'that will return a byte array that contains a TIFF file.  We'll encode that
        Dim byteArrTIFF() As Byte = {0}
        ' iLeftRes and iTopRes come from Display_GetInfo and go in the argument positions where
        ' the JPEG variant passes a fixed 96, 96.
        modTIF.TIFwrite_WriteImage_CMYK_BMP_4Layer(byteArrTIFF, retiFFLen, _
                                  dcWidth, dcHeight, iLeftRes, iTopRes, _
                                  arr_c, arr_c.Length, _
                                  arr_m, arr_m.Length, _
                                  arr_y, arr_y.Length, _
                                  arr_k, arr_k.Length)
        'cleanup original RGB byte arrays
        arr_c = New Byte() {0}
        arr_m = New Byte() {0}
        arr_y = New Byte() {0}
        arr_k = New Byte() {0}

        ' The layer arrays and then the TIFF bytes are swapped for one-byte arrays so the large
        ' buffers can be collected before the next large allocation.
        retDC = hDC_Create(dcWidth, dcHeight, 24, RGB(255, 255, 255), False)
        Dim newImg As Bitmap = Nothing
        ArrayB_to_Image(byteArrTIFF, newImg, 0)
        byteArrTIFF = New Byte() {0}

        ' The decoded TIFF is drawn scaled to fill the new white DC, and newImg is disposed right
        ' after.
        hDC_DrawImageObjectScaled(retDC, newImg, 0, 0, dcWidth, dcHeight, False)
        newImg.Dispose()
        'now using *retDC* as a regular DC, return results with the , encoded as CMYK tiff -  that is eventually written to the PDF file

    End Sub

    ''' <summary>
    ''' The preparation matches hDC_Combine4CMYK_v2, but the four-layer TIFF is re-encoded as JPEG
    ''' at jpgQualityPct and returned as bytes. The source DCs are destroyed here too.
    ''' </summary>
    Public Sub hDC_Combine4CMYK_ToJPGbytes(ByVal hDC_c As IntPtr, ByVal hDC_m As IntPtr, ByVal hDC_y As IntPtr, _
                                ByVal hDC_k As IntPtr, ByVal dcWidth As Integer, ByVal dcHeight As Integer, ByRef retJPGbytes() As Byte, _
                                ByVal bwInvert As Boolean, ByVal jpgQualityPct As Integer)
        'creates a single 'bitmap JPG' which will be stored in Flatedecode as CMYK channels stored in RGB of the jpg file
        'also with GhostScript
        'also with Acrobat Reader


        'each of these is a '24bpp' image and really each contains a  1bpp bitmap in each channel
        Dim arr_c() As Byte = {0}
        Dim arr_m() As Byte = {0}
        Dim arr_y() As Byte = {0}
        Dim arr_k() As Byte = {0}
        Dim tmpStride As Integer
        Dim tmpStrideABS As Integer '(unsigned stride version of this)
        hDC_GetImageBytes(hDC_c, arr_c, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_c)
        '****************************************************
        'in RGB mode, it doesn't matter if B W or G sourced because all 3 WILL be the same
        '****************************************************
        hDC_GetImageBytes(hDC_m, arr_m, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_m)
        hDC_GetImageBytes(hDC_y, arr_y, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_y)
        hDC_GetImageBytes(hDC_k, arr_k, PixelFormat.Format24bppRgb, tmpStride)
        hDC_Destroy(hDC_k)
        tmpStrideABS = Math.Abs(tmpStride)
        ImageBytes_RemoveRowPadding(arr_c, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_m, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_y, 24, dcWidth, tmpStrideABS)
        ImageBytes_RemoveRowPadding(arr_k, 24, dcWidth, tmpStrideABS)
        ArrayB_BGRtoG(arr_c)
        ArrayB_BGRtoG(arr_m)
        ArrayB_BGRtoG(arr_y)
        ArrayB_BGRtoG(arr_k)

        'at this point, all layers have 0 be black and 255 be white 
        'in RGB mode, it doesn't matter if B W or G sourced because all 3 WILL be the same (tests okay)
        Dim retTIFF() As Byte = {0}
        Dim retTiffLen As Integer
        modTIF.TIFwrite_WriteImage_CMYK_BMP_4Layer(retTIFF, retTiffLen, _
                                  dcWidth, dcHeight, 96, 96, _
                                  arr_c, arr_c.Length, _
                                  arr_m, arr_m.Length, _
                                  arr_y, arr_y.Length, _
                                  arr_k, arr_k.Length)
        'cleanup original RGB byte arrays
        arr_c = New Byte() {0}
        arr_m = New Byte() {0}
        arr_y = New Byte() {0}
        arr_k = New Byte() {0}

        ArrayB_to_JpegBytes(retTIFF, retJPGbytes, 0, jpgQualityPct) 'this appears to 'lose' pdf encoding support for CMYK JPGs
        retTIFF = New Byte() {0}


    End Sub

    ''' <summary>
    ''' Formats not listed, such as 16bpp or 4bpp indexed, are reported as 24.
    ''' </summary>
    Public Function hDC_GetBitsPerPixel_FromPixelFormat(ByVal inpPixelFormat As Drawing.Imaging.PixelFormat) As Integer
        Dim ret As Integer
        ret = 0
        Select Case inpPixelFormat
            Case Drawing.Imaging.PixelFormat.Format1bppIndexed
                ret = 1
            Case Drawing.Imaging.PixelFormat.Format8bppIndexed
                ret = 8
            Case Drawing.Imaging.PixelFormat.Format24bppRgb
                ret = 24
            Case Drawing.Imaging.PixelFormat.Format32bppArgb
                ret = 32
            Case Drawing.Imaging.PixelFormat.Format32bppRgb
                ret = 32
            Case Drawing.Imaging.PixelFormat.Format32bppPArgb
                ret = 32
            Case Else
                ret = 24
        End Select
        hDC_GetBitsPerPixel_FromPixelFormat = ret
    End Function
    Public Function hdc_Compare_GetMatchedPct(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, _
                                              ByRef retNonMatchingPixelXY As Point, _
                                              ByRef rectsIgnoreAreas() As Rectangle, ByVal rectIgnoreCount As Integer) As Double
        'default tolerance = 0 (exact match)
        '
        'set retNonMatchingPixelXY to -1, -1 IMMEDIATELY
        retNonMatchingPixelXY = New Point(-1, -1)
        'check to make sure both DCs are the same dimensions
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then Return -1
        Dim img1w As Integer
        Dim img1h As Integer
        Dim img2w As Integer
        Dim img2h As Integer
        hDC_GetDimensions(img1DC, img1w, img1h)
        hDC_GetDimensions(img2DC, img2w, img2h)
        If img1w <> img2w OrElse img1h <> img2h Then
            Return -1
        End If
        Dim img1Bytes() As Byte = {0}
        Dim img1Stride As Integer
        hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1Stride)
        Dim img1StrideABS As Integer = Math.Abs(img1Stride)
        Dim img2Bytes() As Byte = {0}
        Dim img2Stride As Integer
        hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2Stride)
        Dim img2StrideABS As Integer = Math.Abs(img2Stride)
        'do the compare
        Dim img1currLineStartOffset As Integer = 0
        Dim img1currRetOffset As Integer = 0
        Dim img2currLineStartOffset As Integer = 0
        Dim img2currRetOffset As Integer = 0
        ' Offsets advance 3 bytes per pixel whatever imgPixelFormat is, so the bytes compared line
        ' up with pixels only for 24bpp formats.
        Dim bytesSetPerPixel As Integer = 3
        Dim bitsPerPixel As Integer = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim currPxlByteOffset As Integer = 0
        Dim currX As Integer
        Dim currY As Integer
        Dim matchPxlCNT As Integer = 0
        Dim currRectsIdx As Integer = 0
        Dim isPointInInIgnoreRects As Boolean = False
        For currY = 0 To img1h - 1
            img1currRetOffset = img1currLineStartOffset
            img2currRetOffset = img2currLineStartOffset
            For currX = 0 To img1w - 1
                For currPxlByteOffset = 0 To bytesSetPerPixel - 1
                    ' Ignore rectangles are tested only for pixels that differ, in row-major
                    ' order. The first difference outside them is the one reported in
                    ' retNonMatchingPixelXY.
                    If img1Bytes(img1currRetOffset + currPxlByteOffset) = img2Bytes(img2currRetOffset + currPxlByteOffset) Then
                        'matches
                    Else
                        isPointInInIgnoreRects = False
                        For currRectsIdx = 0 To rectIgnoreCount - 1
                            If rectsIgnoreAreas(currRectsIdx).Contains(currX, currY) Then
                                isPointInInIgnoreRects = True
                                Exit For
                            End If
                        Next
                        If isPointInInIgnoreRects = False Then
                            If matchPxlCNT = 0 Then retNonMatchingPixelXY = New Point(currX, currY)
                            ' This counter counts differing pixels. Exit For makes sure a pixel is
                            ' counted once even if all three bytes differ.
                            matchPxlCNT = matchPxlCNT + 1
                            Exit For 'exit the current byte loop entirely, one stop is enough
                        End If
                    End If
                Next currPxlByteOffset
                img1currRetOffset = img1currRetOffset + bytesSetPerPixel
                img2currRetOffset = img2currRetOffset + bytesSetPerPixel
            Next currX
            img1currLineStartOffset = img1currLineStartOffset + img1StrideABS
            img2currLineStartOffset = img2currLineStartOffset + img2StrideABS
        Next currY
        Dim fullPixelCount As Integer = img1w * img1h
        Dim mPxCNT As Integer = fullPixelCount - matchPxlCNT
        ' This is the percentage of pixels that match. Example: 100x100 with 250 differing pixels
        ' gives (10000-250)/10000*100 = 97.5. With zero width or height this is 0/0 and returns
        ' NaN.
        Dim retPct As Double = ((mPxCNT / fullPixelCount) * 100.0)
        Return retPct 'pct match
    End Function

    Public Function hdc_Compare_GetComparedImage_ComparePixelWithTolerance(ByRef img1Bytes() As Byte, _
                                                                   ByRef img2Bytes() As Byte, _
                                                                   ByVal img1StrideABS As Integer, _
                                                                   ByVal img2StrideABS As Integer, _
                                                                   ByVal currX As Integer, _
                                                                   ByVal currY As Integer, _
                                                                   ByVal imgWidth As Integer, _
                                                                   ByVal imgHeight As Integer, _
                                                                   ByVal toleranceColorInt As Integer, _
                                                                   ByVal toleranceXYint As Integer) As Integer
        'return 0 if the pixel within tolerance was AND color match, 1 in all other cases

        Dim opxX As Integer
        Dim opxY As Integer

        ' The search window is clamped to the image. Example: tolerance 2 at (0,5) in a
        ' 100-pixel-wide image searches x 0..2 and y 3..7. A tolerance of 0 compares only the
        ' pixel itself.
        Dim opxX1 As Integer = currX - toleranceXYint
        If opxX1 < 0 Then opxX1 = 0
        Dim opxY1 As Integer = currY - toleranceXYint
        If opxY1 < 0 Then opxY1 = 0

        Dim opxx2 As Integer = currX + toleranceXYint
        If opxx2 > imgWidth - 1 Then opxx2 = imgWidth - 1
        Dim opxY2 As Integer = currY + toleranceXYint
        If opxY2 > imgHeight - 1 Then opxY2 = imgHeight - 1

        'search all pixels and compare them to the given one based on 'tolerance
        'as soon as we find a pixel that matches EXACTLY OR passes the 'toleraceColor' test
        'go onto next point
        'so this is 'searching a bit' but not too much

        Dim retEquality As Integer = 1
        ' The first pass compares image 1's pixel at (currX, currY) against every image 2 pixel in
        ' the window.
        For opxY = opxY1 To opxY2
            For opxX = opxX1 To opxx2
                'search the neighborhood
                retEquality = hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare(img1Bytes, img2Bytes, _
                                                                                                  img1StrideABS, img2StrideABS, _
                                                                                                  currX, currY, opxX, opxY, _
                                                                                                  toleranceColorInt)
                ' Exit For leaves only the inner loop, so the outer check is needed to stop the
                ' row loop too.
                If retEquality = 0 Then Exit For 'we've found a pixel match
            Next
            If retEquality = 0 Then Exit For
        Next
        'if no match, search the FIRST pixel's neighborhood
        If retEquality <> 0 Then
            ' The second pass swaps roles: image 1's window pixels are compared against image 2's
            ' pixel at (currX, currY), so a shift in either direction can match. The result is 0
            ' on the first hit, 1 otherwise.
            For opxY = opxY1 To opxY2
                For opxX = opxX1 To opxx2
                    'search the neighborhood
                    retEquality = hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare(img1Bytes, img2Bytes, _
                                                                                                      img1StrideABS, img2StrideABS, _
                                                                                                      opxX, opxY, currX, currY, _
                                                                                                      toleranceColorInt)
                    If retEquality = 0 Then Exit For 'we've found a pixel match
                Next
                If retEquality = 0 Then Exit For
            Next
        End If


        Return retEquality
    End Function

    Public Function hdc_Compare_GetComparedImage_ComparePixelWithTolerance_ColorCompare( _
                         ByRef img1Bytes() As Byte, _
                         ByRef img2Bytes() As Byte, _
                         ByVal img1StrideABS As Integer, _
                         ByVal img2StrideABS As Integer, _
                         ByVal img1currX As Integer, _
                         ByVal img1currY As Integer, _
                         ByVal img2currX As Integer, _
                         ByVal img2currY As Integer, _
                         ByVal toleranceColorInt As Integer) As Integer
        'return 0 if the pixel within tolerance was AND color match, 1 in all other cases
        Dim pixLen As Integer = 3

        ' Offsets assume 3 bytes per pixel, with rows spaced by the given absolute strides.
        Dim img1offset As Integer = img1StrideABS * img1currY + img1currX * pixLen
        Dim img2offset As Integer = img2StrideABS * img2currY + img2currX * pixLen
        'FAST version - convert bytes array to 32 bit array and simplt compare numbers
        Dim byteArray(0 To 3) As Byte
        Array.Copy(img1Bytes, img1offset, byteArray, 0, pixLen)
        Dim pix1Val As UInt32 = BitConverter.ToUInt32(byteArray, 0)
        Dim pix1B As Integer = img1Bytes(img1offset + 0)
        Dim pix1G As Integer = img1Bytes(img1offset + 1)
        Dim pix1R As Integer = img1Bytes(img1offset + 2)
        Array.Copy(img2Bytes, img2offset, byteArray, 0, pixLen)
        Dim pix2Val As UInt32 = BitConverter.ToUInt32(byteArray, 0)
        Dim pix2B As Integer = img2Bytes(img2offset + 0)
        Dim pix2G As Integer = img2Bytes(img2offset + 1)
        Dim pix2R As Integer = img2Bytes(img2offset + 2)
        ' byteArray has four bytes but only three are copied, and its fourth byte is never
        ' written. The UInt32 values therefore differ exactly when any of B, G or R differ.
        If pix1Val = pix2Val Then
            Return 0
        Else
            'check with our color tolerance 0-255
            If Math.Abs(pix1R - pix2R) <= toleranceColorInt AndAlso Math.Abs(pix1G - pix2G) <= toleranceColorInt AndAlso Math.Abs(pix1B - pix2B) <= toleranceColorInt Then
                Return 0
            End If
            'last test is to convert to grayscale, take the difference and compare that
            If toleranceColorInt > 0 Then
                Dim p1gray As Double = Color.FromArgb(pix1R, pix1G, pix1B).GetBrightness * 255
                Dim p2gray As Double = Color.FromArgb(pix2R, pix2G, pix2B).GetBrightness * 255
                If Math.Abs(p1gray - p2gray) <= toleranceColorInt Then
                    Return 0
                End If
            End If
            Return 1
        End If
    End Function

End Module
