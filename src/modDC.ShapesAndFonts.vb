' Wraps Win32 GDI calls for drawing and for building bitmaps, all working on raw device context
' handles. Elliptical arcs given by start and end points, radii, rotation and SVG-style flags
' become cubic Bézier pieces. The code finds the arc's center and angles, splits the sweep into
' quarter-turn pieces and maps unit-circle cubics onto the ellipse. Shape routines select a brush
' and pen into the DC, draw, and select the old objects back before any temporary ones are
' deleted. Win32 structures are held as byte arrays: an Init routine sizes the buffer, a Set
' routine writes little-endian fields at fixed offsets, and the bytes go to the _NoUDT API
' wrappers, while the bit helpers share the DIB_TwoPowers table that DIB_InitConstants fills.
Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic

Partial Module modDC

    ' ***************************************************************************************************************************************
    ' CALLED BY:  hDC_Path_ArcToMultipleBezier3

    Private Sub hDC_Path_ArcToMultipleBezier3_GetArcCenter(px As Double, py As Double, cx As Double, cy As Double, rx As Double, ry As Double, _
                                                    largeArcFlag As Integer, sweepFlag As Integer, sinphi As Double, cosphi As Double, _
                                                    pxp As Double, pyp As Double, _
                                                    ByRef retCenterX As Double, ByRef retCenterY As Double, _
                                                    ByRef retAng1 As Double, ByRef retAng2 As Double)

        Dim rxSq As Double
        Dim rySq As Double
        Dim pxpSq As Double
        Dim pypSq As Double
        Dim radicant As Double

        ' Converts the endpoint form of an elliptical arc into its center and angles. Here px,py
        ' is the start point and cx,cy the end point, not a center. pxp,pyp is half the
        ' start-minus-end vector rotated by -phi, as the caller computes it. The caller has
        ' already enlarged rx and ry so the ellipse can reach both points. It never calls with pxp
        ' and pyp both zero, so the divisor two lines below is not zero.
        rxSq = rx ^ 2
        rySq = ry ^ 2
        pxpSq = pxp ^ 2
        pypSq = pyp ^ 2

        ' Rounding can push this numerator slightly below zero when the radii were just scaled to
        ' fit exactly; clamping to zero puts the center at the chord midpoint instead of feeding a
        ' negative number to Sqrt.
        radicant = (rxSq * rySq) - (rxSq * pypSq) - (rySq * pxpSq)
        If (radicant < 0) Then radicant = 0


        radicant /= (rxSq * pypSq) + (rySq * pxpSq)
        ' Two centers fit the points and radii, and the sign picks one: equal large-arc and sweep
        ' flags take the negative root, unequal flags the positive one.
        If (largeArcFlag = sweepFlag) Then
            radicant = Sqrt(radicant) * -1
        Else
            radicant = Sqrt(radicant)
        End If

        Dim centerxp As Double
        Dim centeryp As Double
        Dim centerx As Double
        Dim centery As Double
        Dim ux As Double
        Dim uy As Double
        Dim vx As Double
        Dim vy As Double

        ' The center in the rotated frame whose origin is the chord midpoint, built from the
        ' primed start point turned a quarter and scaled by the radius ratio.
        centerxp = radicant * rx / ry * pyp
        centeryp = radicant * -ry / rx * pxp

        ' Rotating the primed center back by phi and adding the midpoint of start and end gives
        ' the center in drawing coordinates.
        centerx = cosphi * centerxp - sinphi * centeryp + (px + cx) / 2
        centery = sinphi * centerxp + cosphi * centeryp + (py + cy) / 2

        ' u is the start point and v the end point (which is -pxp,-pyp in the primed frame), both
        ' taken from the center and divided by the radii, so both lie on the unit circle.
        ux = (pxp - centerxp) / rx
        uy = (pyp - centeryp) / ry
        vx = (-pxp - centerxp) / rx
        vy = (-pyp - centeryp) / ry

        Dim ang1 As Double
        Dim ang2 As Double

        ' Compute the angle start
        ang1 = hDC_Path_ArcToMultipleBezier3_VectorAngle(1, 0, ux, uy)

        ' Compute the angle extent
        ang2 = hDC_Path_ArcToMultipleBezier3_VectorAngle(ux, uy, vx, vy)

        ' The sweep flag fixes the direction: flag 0 forces a non-positive extent, flag 1 a
        ' non-negative one. Example: an extent of +Tau/4 with sweepFlag 0 becomes Tau/4 - Tau,
        ' three quarters of Tau going the other way round.
        If ((sweepFlag = 0) And (ang2 > 0)) Then ang2 -= Tau
        If ((sweepFlag = 1) And (ang2 < 0)) Then ang2 += Tau

        retCenterX = centerx
        retCenterY = centery
        retAng1 = ang1
        retAng2 = ang2
    End Sub

    ''' <summary>
    ''' Gets an arc as a list of straight-line points by letting GDI do the work. A scratch DC gets
    ''' a path that starts at 0,0, AngleArc is added and the path is flattened into points. The DC
    ''' is destroyed before returning.
    ''' </summary>
    Public Function hDC_Path_AngleArcToMultiplePoints(centerX1 As Integer, centerY1 As Integer, _
                                                      arcRadius As Integer, startAngle As Single, sweepAngle As Single) As Point()

        Dim retHdc As IntPtr
        retHdc = hDC_Create(centerX1 + (arcRadius * 3), centerY1 + (arcRadius * 3), 1, RGB(255, 255, 255), True)

        hDC_Path_MoveTo(retHdc, 0, 0)

        hDC_Path_AngleArcTo(retHdc, centerX1, centerY1, arcRadius, startAngle, sweepAngle)

        Dim arraySize As Int32
        Dim pointsArray(0) As Point

        hDC_Path_FlattenAndGetPoints(retHdc, pointsArray, arraySize)

        ' Index 0 of the flattened points is the 0,0 move, so it is dropped. Example: six
        ' flattened points give newPoints(0 To 4), filled from pointsArray(1 To 5), each moved
        ' down one slot.
        Dim newPoints((arraySize - 1) - 1) As Point
        Dim i As Int32
        For i = 1 To arraySize - 1
            newPoints(i - 1) = pointsArray(i)
        Next i

        hDC_Destroy(retHdc)
        Return newPoints
    End Function

    ''' <summary>
    ''' Splits an elliptical arc from px,py to cx,cy into cubic Bézier pieces of at most Tau/4 of
    ''' angle each. xAxisRotation is in degrees, and the two flags choose which of the possible arcs
    ''' is taken.
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3(ByVal px As Double, ByVal py As Double, _
                                                   ByVal cx As Double, ByVal cy As Double, _
                                                   ByVal rx As Double, ByVal ry As Double, _
                                                   Optional ByVal xAxisRotation As Double = 0, _
                                                   Optional ByVal largeArcFlag As Int32 = 0, _
                                                   Optional ByVal sweepFlag As Int32 = 0) As Curve3pts()

        ' Both early exits return this array as it stands: one element holding a default
        ' Curve3pts, not an empty array.
        Dim cubics(0) As Curve3pts  ' FI:W003 - ReDim in a Loop
        Dim cubicCount As Int32 = 0

        If (rx = 0) Or (ry = 0) Then
            Return cubics
        End If

        Dim x1p As Double
        Dim y1p As Double
        Dim sinphi As Double
        Dim cosphi As Double

        ' Multiplying by Tau / 360 turns the rotation, given in degrees, into the angle Sin and
        ' Cos take.
        sinphi = Sin(xAxisRotation * Tau / 360)
        cosphi = Cos(xAxisRotation * Tau / 360)

        ' Half the start-minus-end vector, rotated by -phi into the ellipse's own axes. Both parts
        ' being zero means start and end coincide, and no arc is built.
        x1p = (cosphi * (px - cx) / 2) + (sinphi * (py - cy) / 2)
        y1p = ((-sinphi) * (px - cx) / 2) + (cosphi * (py - cy) / 2)

        If (x1p = 0) And (y1p = 0) Then
            Return cubics
        End If

        rx = Abs(rx)
        ry = Abs(ry)

        ' Compute the radii
        Dim lambda As Double
        ' A lambda above 1 means the radii are too small for the ellipse to pass through both
        ' points; scaling both by Sqrt(lambda) makes it just fit. Example: from (0,0) to (20,0)
        ' with no rotation and rx = ry = 5, x1p is -10 and lambda is 100/25 = 4, so both radii
        ' become 10.
        lambda = ((x1p ^ 2) / (rx ^ 2)) + ((y1p ^ 2) / (ry ^ 2))

        If (lambda > 1) Then
            rx = (rx * Sqrt(lambda))
            ry = (ry * Sqrt(lambda))
        End If

        Dim centerx As Double
        Dim centery As Double
        Dim ang1 As Double
        Dim ang2 As Double

        hDC_Path_ArcToMultipleBezier3_GetArcCenter(px, py, cx, cy, rx, ry, largeArcFlag, sweepFlag, _
                                                   sinphi, cosphi, x1p, y1p, centerx, centery, ang1, ang2)

        Dim segments As Double
        ' Counts quarter-turn pieces. Snapping values near 1 stops floating error such as
        ' 1.00000001 from rounding up to two pieces, and Max(...,1) keeps at least one piece.
        ' Example: an extent of three quarters of Tau gives 3 pieces, and ang2 becomes Tau/4 each,
        ' keeping its sign.
        segments = Abs(ang2) / (Tau / 4)

        If (Abs(1 - segments) < (0.0000001)) Then segments = 1

        segments = Max(Ceiling(segments), 1)
        ang2 /= segments

        Dim a As Int32
        Dim cubic As Curve3pts
        Dim c1 As PointF
        Dim c2 As PointF
        Dim cp As PointF
        ' Each pass builds one unit-circle cubic that starts at ang1 and spans ang2. It then
        ' advances ang1 so the next piece starts where this one ends.
        For a = 0 To CInt(segments) - 1
            ReDim Preserve cubics(cubicCount)
            cubics(cubicCount) = hDC_Path_ArcToMultipleBezier3_ApproxUnitArc(ang1, ang2)
            cubicCount += 1
            ang1 += ang2
        Next a

        cubic = New Curve3pts
        c1 = New PointF
        c2 = New PointF
        cp = New PointF
        ' The three stored points of each cubic are scaled by the final radii, rotated by phi and
        ' moved to the computed center.
        For a = 0 To cubicCount - 1
            ' Map the points.
            c1 = hDC_Path_ArcToMultipleBezier3_MapToEllipse(cubics(a).pt1, rx, ry, cosphi, sinphi, centerx, centery)
            c2 = hDC_Path_ArcToMultipleBezier3_MapToEllipse(cubics(a).pt2, rx, ry, cosphi, sinphi, centerx, centery)
            cp = hDC_Path_ArcToMultipleBezier3_MapToEllipse(cubics(a).pt3, rx, ry, cosphi, sinphi, centerx, centery)

            cubics(a).pt1 = c1
            cubics(a).pt2 = c2
            cubics(a).pt3 = cp
        Next

        Return cubics
    End Function

    ''' <summary>
    ''' Fills the inclusive rectangle X1,Y1 to X2,Y2 with a brush the caller owns; the brush is
    ''' neither selected nor deleted here. FillRect leaves out the right and bottom edges, hence the
    ''' +1: X1 = 2 and X2 = 5 fill columns 2 to 5.
    ''' </summary>
    Public Sub hDC_DrawRect_WithBrush(ByVal imageDC As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32, ByVal hBrush As IntPtr)
        Dim tempVal As Int32

        ' Ordering the corners makes reversed input fill the same area.
        If (X2 < X1) Then
            tempVal = X1
            X1 = X2
            X2 = tempVal
        End If

        If (Y2 < Y1) Then
            tempVal = Y1
            Y1 = Y2
            Y2 = tempVal
        End If

        ' UDT_InitRECT must run before UDT_SetRECT, because this array starts with one byte and
        ' the RECT needs 16.
        Dim r1(0) As Byte

        UDT_InitRECT(r1)
        UDT_SetRECT(r1, X1, Y1, X2 + 1, Y2 + 1)
        FillRect_NoUDT(imageDC, r1, hBrush)
    End Sub

    ''' <summary>
    ''' Fills the inclusive rectangle with rectColor. The default path makes and deletes its own
    ''' solid brush. With DrawTransparent set, a tiny DC filled with rectColor is made instead, and
    ''' its single pixel at 0,0 is stretched over the rectangle.
    ''' </summary>
    Public Sub hDC_DrawRect(ByVal imageDC As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32, ByVal rectColor As Int32, Optional ByVal DrawTransparent As Boolean = False)
        Dim tempVal As Int32

        If (X2 < X1) Then
            tempVal = X1
            X1 = X2
            X2 = tempVal
        End If

        If (Y2 < Y1) Then
            tempVal = Y1
            Y1 = Y2
            Y2 = tempVal
        End If

        Dim r1(0) As Byte

        If (DrawTransparent = False) Then
            UDT_InitRECT(r1)
            UDT_SetRECT(r1, X1, Y1, X2 + 1, Y2 + 1)

            Dim hBrush As IntPtr
            hBrush = CreateSolidBrush(rectColor)
            FillRect_NoUDT(imageDC, r1, hBrush)
            ' The brush is never selected into the DC, so it can be deleted right after FillRect.
            DeleteObject(hBrush)
        Else
            Dim hDIB As IntPtr

            Dim dotWidth As Int32
            Dim dotHeight As Int32

            dotWidth = (X2 - X1 + 1) * 100
            dotHeight = (Y2 - Y1 + 1) * 100

            ' A small solid DC is stretched over the rectangle.
            hDIB = hDC_Create(2, 2, 24, rectColor, True)

            ' Destination width and height are inclusive: X1 = 2 and X2 = 5 give width 4.
            StretchBlt(imageDC, X1, Y1, X2 - X1 + 1, Y2 - Y1 + 1, hDIB, 0, 0, 1, 1, SRCCOPY)

            hDC_Destroy(hDIB)

        End If
    End Sub

    ''' <summary>
    ''' Draws a filled, outlined circle with a brush and pen the caller owns; both are selected out
    ''' again but not deleted. The center moves one pixel right and down before the bounding box is
    ''' built: X1 = 10 with radius 3 gives a box from 8 to 14 on x.
    ''' </summary>
    Public Sub hDC_DrawCircle_WithBrushAndPen(ByVal imageDC As IntPtr, ByVal hBrush As IntPtr, ByVal hPen As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal circleRadius As Int32)
        Dim oldBrush As IntPtr
        Dim oldPen As IntPtr
        Dim a As Int32

        ' Select them both into the DC.
        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)
        X1 += 1
        Y1 += 1

        a = Ellipse(imageDC, X1 - circleRadius, Y1 - circleRadius, X1 + circleRadius, Y1 + circleRadius)

        ' Select back the original brush and pen.
        SelectObject(imageDC, oldBrush)
        SelectObject(imageDC, oldPen)
    End Sub

    ''' <summary>
    ''' Works like hDC_DrawCircle_WithBrushAndPen, but the brush and the one-unit-wide pen are both
    ''' made from circleColor, so fill and outline match.
    ''' </summary>
    Public Sub hDC_DrawCircle(ByVal imageDC As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal circleRadius As Int32, ByVal circleColor As Int32, Optional ByVal DrawTransparent As Boolean = False)
        Dim oldBrush As IntPtr
        Dim oldPen As IntPtr
        Dim a As Int32

        ' Create a brush and pen in the circle color.
        Dim hBrush As IntPtr
        Dim hPen As IntPtr
        hBrush = hBrush_CreateSolidBrush(circleColor)
        hPen = hPen_CreateSolidPen(1, circleColor)

        ' Select them both into the DC.
        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)
        X1 += 1
        Y1 += 1

        a = Ellipse(imageDC, X1 - circleRadius, Y1 - circleRadius, X1 + circleRadius, Y1 + circleRadius)

        ' Select back the original brush and pen.
        SelectObject(imageDC, oldBrush)
        SelectObject(imageDC, oldPen)

        ' ... and destroy them both.
        hBrush_Destroy(hBrush)
        hPen_Destroy(hPen)
    End Sub

    ''' <summary>
    ''' AngleArc strokes with the selected pen and also draws a line from the DC's current position
    ''' to the arc start, leaving the current position at the arc end. startAngle and sweepAngle are
    ''' in degrees, and the caller owns both handles.
    ''' </summary>
    Public Sub hDC_DrawArc(ByVal imageDC As IntPtr, X1 As Int32, Y1 As Int32, arcRadius As Int32, startAngle As Single, sweepAngle As Single, ByVal hPen As IntPtr, ByVal hBrush As IntPtr)
        Dim oldBrush As IntPtr
        Dim oldPen As IntPtr

        ' Select them both into the DC.
        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)
        AngleArc(imageDC, X1, Y1, arcRadius, startAngle, sweepAngle)

        ' Select back the original brush and pen.
        SelectObject(imageDC, oldBrush)
        SelectObject(imageDC, oldPen)
    End Sub

    ''' <summary>
    ''' Draws the ellipse inside the box X1,Y1 to X2,Y2 with the caller's pen and brush, then
    ''' restores the DC's previous ones.
    ''' </summary>
    Public Sub hDC_DrawEllipseEX(ByVal imageDC As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32, ByVal hPen As IntPtr, ByVal hBrush As IntPtr)
        Dim oldBrush As IntPtr
        Dim oldPen As IntPtr

        ' Select them both into the DC.
        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)
        Ellipse(imageDC, X1, Y1, X2, Y2)

        ' Select back the original brush and pen.
        SelectObject(imageDC, oldBrush)
        SelectObject(imageDC, oldPen)
    End Sub

    ''' <summary>
    ''' Fills with a temporary solid brush. Only the brush is swapped, so the outline comes from
    ''' whichever pen the DC already holds.
    ''' </summary>
    Public Sub hDC_DrawEllipse(ByVal imageDC As IntPtr, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32, ByVal ellipseColor As Int32, Optional ByVal DrawTransparent As Boolean = False)
        Dim oldBrush As IntPtr
        Dim hBrush As IntPtr

        hBrush = hBrush_CreateSolidBrush(ellipseColor)

        ' Select the brush into the DC.
        oldBrush = SelectObject(imageDC, hBrush)
        Ellipse(imageDC, X1, Y1, X2, Y2)

        ' Select back the original brush.
        SelectObject(imageDC, oldBrush)
        hBrush_Destroy(hBrush)
    End Sub

    ''' <summary>
    ''' Writes BITMAPINFOHEADER fields as little-endian values at fixed offsets: width 4, height 8,
    ''' planes 12, bit count 14, compression 16, image size 20, resolutions 24 and 28, and 0 for
    ''' colors used at 32. The height is written with the sign it came in with.
    ''' </summary>
    Private Sub UDT_SetBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Int32, ByVal biHeight As Int32, ByVal biPlanes As Int16, ByVal biBitCount As Int16, ByVal biCompression As Int32, ByRef biSizeImage As Int32, ByVal biPelsPerMeterX As Int32, ByVal biPelsPerMeterY As Int32)
        Dim byteArray4() As Byte
        Dim byteArray2() As Byte

        UDT_InitBITMAPINFO_NoColorTable(udtBytes)
        ReDim byteArray4(3)

        byteArray4 = BitConverter.GetBytes(biWidth)
        Array.Copy(byteArray4, 0, udtBytes, 4, 4)

        byteArray4 = BitConverter.GetBytes(biHeight)
        Array.Copy(byteArray4, 0, udtBytes, 8, 4)

        ReDim byteArray2(1)
        byteArray2 = BitConverter.GetBytes(biPlanes)
        Array.Copy(byteArray2, 0, udtBytes, 12, 2)

        byteArray2 = BitConverter.GetBytes(biBitCount)
        Array.Copy(byteArray2, 0, udtBytes, 14, 2)

        byteArray4 = BitConverter.GetBytes(biCompression)
        Array.Copy(byteArray4, 0, udtBytes, 16, 4)

        byteArray4 = BitConverter.GetBytes(biSizeImage)
        Array.Copy(byteArray4, 0, udtBytes, 20, 4)

        byteArray4 = BitConverter.GetBytes(biPelsPerMeterX)
        Array.Copy(byteArray4, 0, udtBytes, 24, 4)

        byteArray4 = BitConverter.GetBytes(biPelsPerMeterY)
        Array.Copy(byteArray4, 0, udtBytes, 28, 4)

        byteArray4 = BitConverter.GetBytes(0)
        Array.Copy(byteArray4, 0, udtBytes, 32, 4)

    End Sub

    ''' <summary>
    ''' Uses the same header layout and writes the header size 40 at offset 0. A color table of
    ''' numColors four-byte entries follows from byte 40, so imgColorTable must hold at least
    ''' numColors values.
    ''' </summary>
    Private Sub UDT_SetBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Int32, ByVal biHeight As Int32, ByVal biPlanes As Int16, ByVal biBitCount As Int16, ByVal biCompression As Int32, ByRef biSizeImage As Int32, ByVal biPelsPerMeterX As Int32, ByVal biPelsPerMeterY As Int32, ByVal numColors As Int32, ByRef imgColorTable() As Int32)
        Dim byteArray4() As Byte
        Dim byteArray2() As Byte

        Dim i As Int32

        ReDim byteArray4(3)
        ReDim byteArray2(1)

        UDT_InitBITMAPINFO_WithColorTable(udtBytes, numColors)

        ' Bitmaps other than 24 bpp are stored top-down.
        If (biBitCount <> 24) Then
            biHeight = Abs(biHeight) * -1
        End If

        byteArray4 = BitConverter.GetBytes(40)
        Array.Copy(byteArray4, 0, udtBytes, 0, 4)

        byteArray4 = BitConverter.GetBytes(biWidth)
        Array.Copy(byteArray4, 0, udtBytes, 4, 4)

        byteArray4 = BitConverter.GetBytes(biHeight)
        Array.Copy(byteArray4, 0, udtBytes, 8, 4)

        byteArray2 = BitConverter.GetBytes(biPlanes)
        Array.Copy(byteArray2, 0, udtBytes, 12, 2)

        byteArray2 = BitConverter.GetBytes(biBitCount)
        Array.Copy(byteArray2, 0, udtBytes, 14, 2)

        byteArray4 = BitConverter.GetBytes(biCompression)
        Array.Copy(byteArray4, 0, udtBytes, 16, 4)

        byteArray4 = BitConverter.GetBytes(biSizeImage)
        Array.Copy(byteArray4, 0, udtBytes, 20, 4)

        byteArray4 = BitConverter.GetBytes(biPelsPerMeterX)
        Array.Copy(byteArray4, 0, udtBytes, 24, 4)

        byteArray4 = BitConverter.GetBytes(biPelsPerMeterY)
        Array.Copy(byteArray4, 0, udtBytes, 28, 4)

        ' biClrUsed and biClrImportant.
        byteArray4 = BitConverter.GetBytes(numColors)
        Array.Copy(byteArray4, 0, udtBytes, 32, 4)

        byteArray4 = BitConverter.GetBytes(numColors)
        Array.Copy(byteArray4, 0, udtBytes, 36, 4)

        Dim RvalOut As Int32
        Dim GvalOut As Int32
        Dim BvalOut As Int32
        ' Each entry is stored as blue, green, red, and the fourth byte stays as the init left it.
        ' Entry i starts at 40 + 4i, so entry 2 occupies bytes 48 to 51.
        For i = 0 To numColors - 1
            Color_Long_2_RGB(imgColorTable(i), RvalOut, GvalOut, BvalOut)

            udtBytes(40 + (i * 4) + 0) = BvalOut
            udtBytes(40 + (i * 4) + 1) = GvalOut
            udtBytes(40 + (i * 4) + 2) = RvalOut
        Next i
    End Sub

    ' LOGFONT:       NEVER REALLY USED OUTSIDE OF OTHER UDTS.
    '                NEVER USED AS A DIRECT ARGUMENT.

    Private Sub UDT_SetLOGPALETTE(ByRef udtBytes() As Byte, ByVal colortableEntryCount As Int16, ByVal palVersion As Int16, ByRef imgColorTable() As Int32)
        ' Builds a LOGPALETTE: version at byte 0, entry count at byte 2, then one four-byte entry
        ' per color from byte 4. Entries are in red, green, blue order, the reverse of the bitmap
        ' color table, and the flags byte is left as initialized. Entry 3 sits at bytes 16 to 19.
        UDT_InitLOGPALETTE(udtBytes, colortableEntryCount)
        Dim byteArray2(1) As Byte

        byteArray2 = BitConverter.GetBytes(palVersion)
        Array.Copy(byteArray2, 0, udtBytes, 0, 2)

        byteArray2 = BitConverter.GetBytes(colortableEntryCount)
        Array.Copy(byteArray2, 0, udtBytes, 2, 2)

        Dim RvalOut As Int32
        Dim GvalOut As Int32
        Dim BvalOut As Int32

        Dim i As Int32
        ' Each PALETTEENTRY takes 4 bytes.
        For i = 0 To colortableEntryCount - 1
            Color_Long_2_RGB(imgColorTable(i), RvalOut, GvalOut, BvalOut)

            udtBytes(4 + (i * 4) + 0) = RvalOut
            udtBytes(4 + (i * 4) + 1) = GvalOut
            udtBytes(4 + (i * 4) + 2) = BvalOut
        Next i
    End Sub

    ' RECT
    ' LONG LEFT BYTES 0-3
    ' LONG TOP BYTES 4-7
    ' LONG RIGHT BYTES 8-11
    ' LONG BOTTOM BYTES 12-15
    Private Sub UDT_SetRECT(ByRef udtBytes As Byte(), ByVal udtLeft As Int32, ByVal udtTop As Int32, _
                            ByVal udtRight As Int32, ByVal udtBottom As Int32)
        ' The buffer must already be 16 bytes long, as UDT_InitRECT makes it; each side is a
        ' little-endian Int32.
        Dim byteArray4() As Byte
        ReDim byteArray4(3)

        byteArray4 = BitConverter.GetBytes(udtLeft)
        Array.Copy(byteArray4, 0, udtBytes, 0, 4)

        byteArray4 = BitConverter.GetBytes(udtTop)
        Array.Copy(byteArray4, 0, udtBytes, 4, 4)

        byteArray4 = BitConverter.GetBytes(udtRight)
        Array.Copy(byteArray4, 0, udtBytes, 8, 4)

        byteArray4 = BitConverter.GetBytes(udtBottom)
        Array.Copy(byteArray4, 0, udtBytes, 12, 4)
    End Sub

    '  POINTAPI
    '  LONG X BYTES 0-3
    '  LONG Y BYTES 4-7
    Private Sub UDT_SetPOINTAPI(ByRef udtBytes() As Byte, ByVal udtX As Int32, ByVal udtY As Int32)
        ' Needs the 8-byte buffer that UDT_InitPOINTAPI makes.
        Dim byteArray4() As Byte

        ReDim byteArray4(3)
        byteArray4 = BitConverter.GetBytes(udtX)
        Array.Copy(byteArray4, 0, udtBytes, 0, 4)

        byteArray4 = BitConverter.GetBytes(udtY)
        Array.Copy(byteArray4, 0, udtBytes, 4, 4)
    End Sub

    ''' <summary>
    ''' Writes the bits-per-pixel value as four bytes at offset NUMRESERVED, so the buffer must be
    ''' at least NUMRESERVED + 4 bytes long, as UDT_InitDEVMODE sizes it.
    ''' </summary>
    Private Sub UDT_SetDEVMODE(ByRef udtBytes As Byte(), ByVal udtBitsPerPixel As Int32)
        Dim byteArray4 As Byte()
        ReDim byteArray4(3)
        byteArray4 = BitConverter.GetBytes(udtBitsPerPixel)
        Array.Copy(byteArray4, 0, udtBytes, NUMRESERVED, 4)

    End Sub

    ''' <summary>
    ''' Creates a font with fontName, reads its LOGFONT back through GetObject and compares the face
    ''' name read back with fontName as a whole string. The handle can be destroyed before parsing
    ''' because the LOGFONT bytes have already been copied into udtbytes. hFont_Create keeps at most
    ''' 31 characters, so a longer fontName never matches.
    ''' </summary>
    Public Function hDC_FontExists(ByVal hDC As IntPtr, ByVal fontName As String) As Boolean
        Dim retBool As Boolean
        Dim retError As Int32
        Dim hFont As IntPtr

        retBool = False

        hFont = hFont_Create(fontName, 8, False, False, False, False, 0)

        Dim udtbytes(0) As Byte      '   LOGFONT
        UDT_InitLOGFONT(udtbytes)

        retError = 0
        retError = GetObject_NoUDT(hFont, LOGFONT_UDTsize, udtbytes)

        hFont_Destroy(hFont)

        Dim returnedFontname As String
        returnedFontname = ""
        UDT_GetLOGFONT_Info(udtbytes, returnedFontname)
        If (returnedFontname = fontName) Then retBool = True

        hDC_FontExists = retBool
    End Function

    ''' <summary>
    ''' ttfSize goes to CreateFont unchanged as the height. The rotation in whole degrees becomes
    ''' escapement and orientation in tenths of a degree, so 45 is passed as 450. Bold selects
    ''' FW_BOLD, otherwise FW_NORMAL.
    ''' </summary>
    Private Function hFont_Create(ByVal ttfName As String, ByVal ttfSize As Int32, ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean, ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean, ByVal ttfRotationDegrees As Int32) As IntPtr
        ' The LOGFONT face name holds 32 characters including the terminator, so at most 31 are
        ' kept before Chr(0) is added.
        If Len(ttfName) > 31 Then ttfName = VB.Left(ttfName, 31)
        Dim hFont As IntPtr

        Dim realttfSize As Int32
        Dim realttfBold As Int32
        realttfSize = ttfSize


        If (ttfBold = True) Then
            realttfBold = FW_BOLD
        Else
            realttfBold = FW_NORMAL
        End If

        ' Charset 1 = DEFAULT_CHARSET; then OUT_DEFAULT_PRECIS, CLIP_DEFAULT_PRECIS, DEFAULT_QUALITY, DEFAULT_PITCH (all 0).
        hFont = CreateFont(realttfSize, 0, ttfRotationDegrees * 10, ttfRotationDegrees * 10, realttfBold, _
                           ttfItalic, ttfULine, ttfStrike, 1, 0, _
                           0, 0, 0, ttfName & Chr(0))

        hFont_Create = hFont
    End Function

    ''' <summary>
    ''' Deletes the font and zeroes the caller's variable through ByRef, so a repeated call, or a
    ''' call with a zero handle, does nothing.
    ''' </summary>
    Private Sub hFont_Destroy(ByRef hfont As IntPtr)
        Dim retError As Int32
        If (hfont = IntPtr.Zero) Then Return

        retError = DeleteObject(hfont)
        hfont = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Same pattern for pens: a zero handle returns at once, and a deleted handle is zeroed through
    ''' ByRef.
    ''' </summary>
    Public Sub hPen_Destroy(ByRef hPen As IntPtr)
        If (hPen = IntPtr.Zero) Then Return
        Dim retError As Int32
        retError = DeleteObject(hPen)
        hPen = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Unpacks a 15-bit color split across two bytes. Blue is bits 0-4 of loByte, green is bits 5-7
    ''' of loByte plus bits 0-1 of hiByte, and red is hiByte shifted right by two. Each channel is
    ''' then multiplied by 8, so 31 becomes 248. Example: loByte 229 and hiByte 3 give B = 5, G =
    ''' 3*8 + 7 = 31 and R = 0, which become 40, 248 and 0.
    ''' </summary>
    Public Sub Color_RGB15_2_RGB(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Int32, ByRef Gvalue As Int32, ByRef Bvalue As Int32)
        ' Blue is the low five bits of the low byte.
        Bvalue = loByte And 31

        ' Red comes from the upper bits of the high byte.
        Rvalue = (hiByte And 252) \ 4

        ' Green is split between the top of the low byte and the bottom of the high byte.
        Dim test As Int32
        ' Subtracting blue clears the low five bits, so dividing by 32 leaves only the top three
        ' bits of loByte.
        test = (loByte - (Bvalue)) \ 32

        Gvalue = (hiByte And 3) * 8 + test

        ' Scale up to 8 bits per channel.
        Bvalue *= 8
        Gvalue *= 8
        Rvalue *= 8
    End Sub

    ''' <summary>
    ''' Unpacks the same way but into bytes, and the scale is 255/31, so 31 maps to 255. Each
    ''' product is a Double narrowed back to Byte by rounding, so 5 becomes 41.
    ''' </summary>
    Public Sub Color_RGB15_2_RGB_Byte(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Byte, ByRef Gvalue As Byte, ByRef Bvalue As Byte)
        ' Blue is the low five bits of the low byte.
        Bvalue = loByte And 31

        ' Red comes from the upper bits of the high byte.
        Rvalue = (hiByte And 252) \ 4

        ' Green is split between the top of the low byte and the bottom of the high byte.
        Dim test As Int32
        test = (loByte - (Bvalue)) \ 32

        Gvalue = (hiByte And 3) * 8 + test

        ' Scale 0-31 up to 0-255.
        Bvalue *= 8.2258064516129
        Gvalue *= 8.2258064516129
        Rvalue *= 8.2258064516129
    End Sub

    ' ColorToHSV
    ' Converts an RGB colour to HSV format. Implemented from Foley & Van-Dam.
    ' RGB values on entry are in the range [0, 255]; HSV values are in
    ' [0, 360] (H) and [0, 1] (S,V).
    Public Sub Color_RGB_2_HSV(ByVal Rvalue As Int32, ByVal Gvalue As Int32, ByVal Bvalue As Int32, ByRef Hvalue As Double, ByRef sValue As Double, ByRef vValue As Double)
        Dim RGBMin As Double, RGBMax As Double, RGBDelta As Double
        Dim r As Double, g As Double, b As Double

        ' Example: 255, 128, 0 scales to r = 1, g ≈ 0.502 and b = 0, giving V = 1 and S = 1. Red
        ' is largest, so H = (0.502 - 0) / 1 * 60 ≈ 30.1 degrees.
        r = Rvalue / 255
        g = Gvalue / 255
        b = Bvalue / 255

        ' For inputs from 0 to 255, every scaled channel is below the starting RGBMin of 255 and
        ' at or above the starting RGBMax of 0.
        RGBMin = 255
        RGBMax = 0
        RGBDelta = 0

        If (r < RGBMin) Then RGBMin = r
        If (r > RGBMax) Then RGBMax = r
        If (g < RGBMin) Then RGBMin = g
        If (g > RGBMax) Then RGBMax = g
        If (b < RGBMin) Then RGBMin = b
        If (b > RGBMax) Then RGBMax = b

        ' The value is just the maximum value from above.
        vValue = RGBMax

        ' Then the delta, which uses the min & the max.
        RGBDelta = RGBMax - RGBMin

        ' If the maximum is 0 the colour is black; hue is undefined.
        If (RGBMax = 0) Then
            ' -1 lies outside the 0-360 hue range, so it marks the hue as undefined for black.
            Hvalue = -1
            sValue = 0
        Else
            ' Calculate the saturation.
            sValue = RGBDelta / RGBMax

            ' Calculate the hue based on which color is the greatest.
            ' Between cyan & magenta
            If (r = RGBMax) Then
                Hvalue = CDbl((g - b) / RGBDelta)
                ' Between yellow & cyan
            ElseIf (g = RGBMax) Then
                Hvalue = CDbl(2 + (b - r) / RGBDelta)
                ' Between magenta & yellow
            Else
                Hvalue = CDbl(4 + (r - g) / RGBDelta)
            End If
            ' Convert the hue from above into degrees.
            Hvalue *= 60

            ' If it's less than 0, correct so that it's in the range [0-360]
            If (Hvalue < 0) Then
                ' Only the red-largest branch can go negative, when b exceeds g; adding 360 folds
                ' the result into range, so -30 becomes 330.
                Hvalue = Hvalue + 360
            End If

        End If
    End Sub

    ''' <summary>
    ''' Tests one bit against a power-of-two mask. DIB_InitConstants runs first so that
    ''' DIB_TwoPowers is filled before it is indexed. Example: theNumber 10 and bit 1 give 10 And 2
    ''' = 2, so True.
    ''' </summary>
    Private Function INT32_GetBitAsBOOL(ByVal theNumber As Int32, ByRef theBitNumber As Int32) As Boolean
        ' Return the theBitNumber-th bit of theNumber.
        DIB_InitConstants()

        INT32_GetBitAsBOOL = ((theNumber And CInt(DIB_TwoPowers(theBitNumber))) <> 0)
    End Function

    ''' <summary>
    ''' Reads the face name from the LOGFONT bytes starting at offset CURVECAPS, one byte per
    ''' character. It stops at the first zero byte or after 32 bytes, so "Arial" followed by a zero
    ''' byte yields five characters.
    ''' </summary>
    Private Sub UDT_GetLOGFONT_Info(ByRef udtBytes() As Byte, ByRef lfName As String)
        ' The face name is a zero-terminated string of at most 32 characters.

        lfName = ""
        Dim i As Int32 = 0
        Do
            If (udtBytes(CURVECAPS + i) = 0) Then
                Exit Sub
            End If
            lfName = lfName & Chr(udtBytes(CURVECAPS + i))
            i += 1
        Loop While (i <= 31)
    End Sub

    ''' <summary>
    ''' Byte version of INT32_GetBitAsBOOL, with the same table fill before the lookup.
    ''' </summary>
    Private Function BYTE_GetBitAsBOOL(ByVal theNumber As Byte, ByRef theBitNumber As Int32) As Boolean
        ' Return the theBitNumber-th bit of theNumber.
        DIB_InitConstants()

        BYTE_GetBitAsBOOL = ((theNumber And CByte(DIB_TwoPowers(theBitNumber))) <> 0)
    End Function

    ''' <summary>
    ''' Sets or clears one bit. Unlike the BOOL Get helpers it does not call DIB_InitConstants, so
    ''' DIB_TwoPowers must already be filled. Clearing ANDs with -1 Xor mask, which has every bit
    ''' set except the target bit.
    ''' </summary>
    Private Sub INT32_SetBitAsBOOL(ByRef theNumber As Int32, ByRef theBitNumber As Int32, ByVal theBitValue As Boolean)
        If (theBitValue) Then
            theNumber = (theNumber Or CInt(DIB_TwoPowers(theBitNumber)))
        Else
            theNumber = (theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber))))
        End If
    End Sub

    ''' <summary>
    ''' For a byte, 255 Xor mask gives the all-but-one mask used for clearing.
    ''' </summary>
    Private Sub BYTE_SetBitAsBOOL(ByRef theNumber As Byte, ByRef theBitNumber As Int32, ByVal theBitValue As Boolean)
        If (theBitValue) Then
            theNumber = (theNumber Or CByte(DIB_TwoPowers(theBitNumber)))
        Else
            theNumber = (theNumber And (CByte(255) Xor CByte(DIB_TwoPowers(theBitNumber))))
        End If
    End Sub

    ''' <summary>
    ''' Any nonzero theBitValue sets the bit; only 0 clears it.
    ''' </summary>
    Private Sub INT32_SetBitAsINT32(ByRef theNumber As Int32, ByRef theBitNumber As Int32, ByVal theBitValue As Int32)
        If (theBitValue <> 0) Then
            theNumber = (theNumber Or CInt(DIB_TwoPowers(theBitNumber)))
        Else
            theNumber = (theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber))))
        End If
    End Sub

    ''' <summary>
    ''' Gives 1 or 0 instead of a Boolean. It also relies on DIB_TwoPowers being filled already,
    ''' since it makes no init call.
    ''' </summary>
    Private Function INT32_GetBitAsINT32(ByVal theNumber As Int32, ByRef theBitNumber As Int32) As Int32
        ' Return the theBitNumber-th bit of theNumber as 1 or 0.
        If ((theNumber And CInt(DIB_TwoPowers(theBitNumber))) <> 0) Then
            INT32_GetBitAsINT32 = 1
        Else
            INT32_GetBitAsINT32 = 0
        End If
    End Function

    ''' <summary>
    ''' Doubles the value while keeping it inside Int32. Values below 2^30 are simply doubled.
    ''' Otherwise bits 0-29 are kept and doubled, and bit 31 is set in place of the old bit 30: 2^30
    ''' + 5 keeps 5, doubles it to 10, then gets bit 31 set.
    ''' </summary>
    Private Sub INT32_ShiftBitsLeft(ByRef theNumber As Int32)
        If (theNumber < DIB_TwoPowers(30)) Then
            ' There's no overflow/no problem, just double it.
            theNumber = (theNumber * 2)
        Else
            ' Take bit 30 away, then shift it into the sign bit.
            theNumber = (theNumber And CInt(DIB_TwoPowers(30) - 1))
            theNumber = ((theNumber * 2) Or CInt(DIB_TwoPowers(31)))
        End If
    End Sub

    ''' <summary>
    ''' Drops the low bit, then halves the rest: 13 becomes 12, then 6.
    ''' </summary>
    Private Sub INT32_ShiftBitsRight(ByRef theNumber As Int32)
        theNumber = (theNumber - (theNumber Mod 2)) \ 2
    End Sub

    ''' <summary>
    ''' Returns a start point and step sizes for walking pixels into a rotated layout. XdotInc and
    ''' YdotInc move one dot along a line; XlineInc and YlineInc move from the end of one line to
    ''' the start of the next. A negative angle gets one +360 before Mod 360, so -90 acts as 270.
    ''' Only 0, 90, 180 and 270 set the outputs; any other angle leaves them as they were passed in.
    ''' </summary>
    Private Sub Rotation_GetDrawingSpecs(ByVal imgRotation As Int32, ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByRef Xstart As Int32, ByRef Ystart As Int32, ByRef XdotInc As Int32, ByRef YdotInc As Int32, ByRef XlineInc As Int32, ByRef YlineInc As Int32)
        ' Works for both positive and negative (counterclockwise) values for imgRotation.
        If (imgRotation < 0) Then
            imgRotation = imgRotation + 360
        End If
        imgRotation = imgRotation Mod 360    ' 0-359

        Select Case imgRotation
            Case 0
                Xstart = 0
                Ystart = 0
                XdotInc = 1
                YdotInc = 0
                ' At 0 degrees with width 4, four dot steps add 4 to x; XlineInc of -4 cancels
                ' that while YlineInc moves one line on.
                XlineInc = -imgWidth
                YlineInc = 1
            Case 90
                Xstart = imgHeight - 1
                Ystart = 0
                XdotInc = 0
                YdotInc = 1
                XlineInc = -1
                YlineInc = -imgWidth
            Case 180
                Xstart = imgWidth - 1
                Ystart = imgHeight - 1
                XdotInc = -1
                YdotInc = 0
                XlineInc = +imgWidth
                YlineInc = -1
            Case 270
                Xstart = 0
                Ystart = imgWidth - 1
                XdotInc = 0
                YdotInc = -1
                XlineInc = +1
                YlineInc = +imgWidth
        End Select
    End Sub

    ''' <summary>
    ''' Gives the same tables as Rotation_GetDrawingSpecs with the 90 and 270 cases swapped, so a
    ''' given angle turns the other way.
    ''' </summary>
    Private Sub Rotation_GetDrawingSpecs_CCW(ByVal imgRotation As Int32, ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByRef Xstart As Int32, ByRef Ystart As Int32, ByRef XdotInc As Int32, ByRef YdotInc As Int32, ByRef XlineInc As Int32, ByRef YlineInc As Int32)
        ' Works for both positive and negative (counterclockwise) values for imgRotation.
        If (imgRotation < 0) Then
            imgRotation = imgRotation + 360
        End If
        imgRotation = imgRotation Mod 360    ' 0-359

        Select Case imgRotation
            Case 0
                Xstart = 0
                Ystart = 0
                XdotInc = 1
                YdotInc = 0
                XlineInc = -imgWidth
                YlineInc = 1
            Case 90
                Xstart = 0
                Ystart = imgWidth - 1
                XdotInc = 0
                YdotInc = -1
                XlineInc = +1
                YlineInc = +imgWidth
            Case 180
                Xstart = imgWidth - 1
                Ystart = imgHeight - 1
                XdotInc = -1
                YdotInc = 0
                XlineInc = +imgWidth
                YlineInc = -1
            Case 270
                Xstart = imgHeight - 1
                Ystart = 0
                XdotInc = 0
                YdotInc = +1
                XlineInc = -1
                YlineInc = -imgWidth
        End Select
    End Sub

    ''' <summary>
    ''' HALFTONE is followed by resetting the brush origin, as Win32 requires after choosing that
    ''' mode; the previous origin is written into the 8-byte buffer. With StretchToGray set to
    ''' False, the DC gets COLORONCOLOR instead.
    ''' </summary>
    Public Sub hDC_SetStretchToGray(ByVal imageDC As IntPtr, Optional ByVal StretchToGray As Boolean = True)
        Dim udtBrushOrigin(0) As Byte
        UDT_InitPOINTAPI(udtBrushOrigin)

        If (StretchToGray = True) Then
            SetStretchBltMode(imageDC, 4)       ' HALFTONE
            SetBrushOrgEx_NoUDT(imageDC, 0, 0, udtBrushOrigin)
        Else
            SetStretchBltMode(imageDC, 3)       ' COLORONCOLOR
        End If
    End Sub

    ''' <summary>
    ''' ReDim gives a zero-filled 8-byte buffer, room for two Int32 values.
    ''' </summary>
    Private Sub UDT_InitPOINTAPI(ByRef udtBytes() As Byte)
        ReDim udtBytes(7)
    End Sub

    Private Sub UDT_InitSIZE(ByRef udtBytes() As Byte)
        ReDim udtBytes(7)
    End Sub

    ''' <summary>
    ''' 16 zero-filled bytes, one Int32 for each side.
    ''' </summary>
    Private Sub UDT_InitRECT(ByRef udtBytes() As Byte)
        ReDim udtBytes(15)
    End Sub

    ''' <summary>
    ''' Sized to DEVMODE_UDTsize, which UDT_SetDEVMODE's offset must stay within.
    ''' </summary>
    Private Sub UDT_InitDEVMODE(ByRef udtBytes() As Byte)
        ReDim udtBytes(DEVMODE_UDTsize - 1)
    End Sub

    ''' <summary>
    ''' Builds a brush from a 1-bit pattern. A DC with a two-entry color table is created, with
    ''' index 0 white and index 1 patForeColor. patternStr is drawn into it as bits, and its bitmap
    ''' becomes a pattern brush. The brush is returned and the DC is handed back through retDC;
    ''' nothing is freed here, so the caller must destroy both.
    ''' </summary>
    Public Function hBrush_CreatePatternBrush_1bit(ByVal patternStr As String, ByVal patWidth As Int32, ByVal patHeight As Int32, ByVal patForeColor As Int32, ByRef retDC As IntPtr) As IntPtr
        Dim retBrush As IntPtr

        Dim patColorTable(1) As Int32
        patColorTable(0) = RGB(255, 255, 255)   ' background is white
        patColorTable(1) = patForeColor
        Dim hDCPat As IntPtr
        hDCPat = hDC_Create_WithColorTable(patWidth, patHeight, 1, patColorTable, RGB(255, 255, 255))

        hDC_DrawImageDataS_Raster_BitString(hDCPat, patternStr, patWidth, patHeight, 1, 0, 0, 0, patColorTable, 0, RGB(255, 255, 255), False, True)

        Dim hDIB As IntPtr
        hDIB = hDC_GetHBitMap(hDCPat)

        Dim hBrush As IntPtr
        hBrush = CreatePatternBrush(hDIB)
        retBrush = hBrush
        retDC = hDCPat

        hBrush_CreatePatternBrush_1bit = retBrush
    End Function

    ''' <summary>
    ''' Reads a DIB section's header with GetObject into a 256-byte buffer and returns its pixel
    ''' pointer, with sizes through the optional ByRef outputs. The BITMAP part holds width at 4,
    ''' height at 8, stride at 12, planes at 16 and bits per pixel at 18. The bmBits pointer follows
    ''' at 20 in a 32-bit process, and at 24 in a 64-bit one, where it is padded to 8-byte
    ''' alignment.
    ''' </summary>
    Public Function hDIB_GetInfo(ByVal hDIB As IntPtr, Optional ByRef retDIBwidth As Int32 = 0, Optional ByRef retDIBheight As Int32 = 0, Optional ByRef retDIBstride As Int32 = 0, Optional ByRef retDIBplanes As Int32 = 0, Optional ByRef retDIBbpp As Int32 = 0) As IntPtr
        Dim udtDIBsection(255) As Byte
        Dim udtIsDIB() As Byte
        GetObject_NoUDT(hDIB, udtDIBsection.Length, udtDIBsection)
        udtIsDIB = udtDIBsection    '   DIBSECTION

        ' Get the buffer pointer (bmBits), which is 4 or 8 bytes wide.
        Dim pByteShell As Int64
        Dim machineOS As Int32
        machineOS = IntPtr.Size
        If (machineOS = 4) Then
            pByteShell = BitConverter.ToInt32(udtDIBsection, 20)
        ElseIf (machineOS = 8) Then
            pByteShell = BitConverter.ToInt64(udtDIBsection, 24)
        End If

        ' For any other pointer size pByteShell stays 0, and IntPtr.Zero is returned.
        Dim retPointer As IntPtr
        retPointer = New IntPtr(pByteShell)
        retDIBwidth = BitConverter.ToInt32(udtDIBsection, 4)
        retDIBheight = BitConverter.ToInt32(udtDIBsection, 8)
        retDIBstride = BitConverter.ToInt32(udtDIBsection, 12)
        retDIBplanes = BitConverter.ToInt16(udtDIBsection, 16)
        retDIBbpp = BitConverter.ToInt16(udtDIBsection, 18)

        Dim testInt As Int32
        testInt = BitConverter.ToInt32(udtDIBsection, 24 + machineOS + machineOS)
        If (testInt < 1) Then
            testInt = testInt
        End If

        Return retPointer
    End Function

    ''' <summary>
    ''' Makes a DIB section for hDC from the BITMAPINFO that DIB_CreateBITMAPINFO builds. Any bit
    ''' depth other than 16, 24 or 32 falls back to 16. The bitmap handle is returned and the pixel
    ''' pointer is written to dibPointer, and the caller owns the bitmap.
    ''' </summary>
    Private Function hDIB_CreateForDC(ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByVal imgBitsPerPixel As Int32, ByRef dibPointer As IntPtr, ByVal hDC As IntPtr) As IntPtr
        ' Creates the DIB section for the given DC.
        If (imgBitsPerPixel <> 16) And (imgBitsPerPixel <> 24) And (imgBitsPerPixel <> 32) Then imgBitsPerPixel = 16

        Dim lineLength As Int32
        lineLength = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)

        Dim udtbytes() As Byte
        ReDim udtbytes(0)
        Dim pIsDIB As Int32
        pIsDIB = 0
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, imgBitsPerPixel, udtbytes, 0, 0)

        Dim pBitmapHandle As IntPtr
        Dim pByteShell As IntPtr

        ' Usage 0 is DIB_RGB_COLORS, and with no section handle GDI allocates the pixel memory
        ' itself.
        pBitmapHandle = CreateDIBSection_NoUDT(hDC, udtbytes, pIsDIB, pByteShell, IntPtr.Zero, 0)
        dibPointer = pByteShell

        hDIB_CreateForDC = pBitmapHandle
    End Function

    ''' <summary>
    ''' Works like hDIB_CreateForDC but builds against a memory DC compatible with the screen,
    ''' created just for this call.
    ''' </summary>
    Private Function hDIB_Create(ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByVal imgBitsPerPixel As Int32, ByRef dibPointer As IntPtr) As IntPtr
        ' Creates the DIB section on a temporary memory DC.
        If (imgBitsPerPixel <> 16) And (imgBitsPerPixel <> 24) And (imgBitsPerPixel <> 32) Then imgBitsPerPixel = 16

        Dim lineLength As Int32
        lineLength = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)

        Dim udtbytes() As Byte
        ReDim udtbytes(0)
        Dim pIsDIB As Int32
        pIsDIB = 0
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, imgBitsPerPixel, udtbytes, 0, 0)

        Dim hdc As IntPtr
        Dim pBitmapHandle As IntPtr
        Dim pByteShell As IntPtr

        hdc = CreateCompatibleDC(IntPtr.Zero)
        pBitmapHandle = CreateDIBSection_NoUDT(hdc, udtbytes, pIsDIB, pByteShell, IntPtr.Zero, 0)
        ' The DC can go at once because a DIB section's pixels do not depend on the DC used to
        ' create it; the bitmap handle and dibPointer stay valid.
        DeleteDC(hdc)

        ' Pointer to the first byte of the pixel data.
        dibPointer = pByteShell
        hDIB_Create = pBitmapHandle
    End Function

End Module
