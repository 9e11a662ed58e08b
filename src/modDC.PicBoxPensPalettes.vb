' Draws GDI device contexts and raw DIB pixel buffers into Windows Forms PictureBox controls with
' zoom, scroll, rotation and an optional inch grid, and supplies GDI helpers for lines, polygons,
' Bezier curves, pens, palettes and color replacement. The two PictureBox renderers follow one
' path: read the display's resolution and DPI, turn the scroll percentages and zoom into a source
' rectangle and a destination size clamped to the screen, paint into a temporary Bitmap through
' its HDC, then swap that bitmap into the control and restore the control's size. Drawing helpers
' that take pen or brush handles select them only for the call and reselect the previous objects
' afterwards. Pens a drawing routine makes for its own use are deleted before it returns, while
' handles passed in stay owned by the caller. The arc helpers at the end map unit-circle Bezier
' control points onto a scaled, rotated ellipse and measure signed angles between vectors.
Partial Module modDC


    ''' <summary>
    ''' Renders imageDC into pBox and always returns True. The scale from image pixels to screen
    ''' pixels is displayDPI / imageDPI * zoomPct / 100 on each axis, so an image scanned at twice
    ''' the screen DPI shows at half size at zoom 100. The result is a new Bitmap in pBox.Image; the
    ''' control's own size is the same after the call as before it.
    ''' </summary>
    Public Function hDC_2_PicBox(ByVal imageDC As IntPtr, _
                                ByRef pBox As System.Windows.Forms.PictureBox, _
                                Optional ByVal zoomPct As Double = 100, _
                                Optional ByVal imageDPIx As Integer = 0, _
                                Optional ByVal imageDPIy As Integer = 0, _
                                Optional ByVal ScrollPctH As Double = 0, _
                                Optional ByVal ScrollPctV As Double = 0, _
                                Optional ByVal gridLinesPerInch As Integer = 0, _
                                Optional ByVal imgRotate As Integer = 0) As Boolean

        Dim imgW As Integer
        Dim imgH As Integer
        ' Image size in pixels; every scroll and copy range below is measured against these two
        ' values.
        hDC_GetDimensions(imageDC, imgW, imgH)
        Dim picboxWidth As Integer = pBox.Width
        Dim picboxHeight As Integer = pBox.Height

        Dim displayAdapterResH As Integer
        Dim displayAdapterResV As Integer
        Dim displayDPIx As Integer
        Dim displayDPIy As Integer
        Dim displayBitsPerPixel As Integer
        Dim displayColorProfile As Integer
        ' Fills the screen resolution and DPI through ByRef arguments; the resolution caps the
        ' destination size further down.
        Display_GetInfo(displayAdapterResH, displayAdapterResV, displayDPIx, displayDPIy, displayColorProfile)

        ' If either image DPI is missing, both take the display DPI, which makes the scale factor
        ' exactly zoomPct / 100.
        If imageDPIx = 0 Or imageDPIy = 0 Then
            imageDPIx = displayDPIx
            imageDPIy = displayDPIy
        End If

        Dim dcWidth As Integer
        Dim dcHeight As Integer
        hDC_GetDimensions(imageDC, dcWidth, dcHeight)

        ' A zoom below 1 percent means fit to the control's width. Example: control 800 wide,
        ' image 1600 wide, display 96 DPI, image 300 DPI: 800 / 1600 * 100 = 50, divided by 0.32
        ' gives 156.25, so the scale is 0.32 * 1.5625 = 0.5 and the 1600 pixels fill the 800.
        If zoomPct < 1 Then
            zoomPct = (picboxWidth / imgW * 100) / (displayDPIx / imageDPIx)
        End If
        ' The scroll offset is a percentage of the scrollable range, which is the image width less
        ' the image pixels that fit in the control. Example at scale 1: image 2000, control 800,
        ' range 2000 - 1 - 800 = 1199; at 50 percent 599.5 rounds to 600.
        Dim scrollX As Integer = (ScrollPctH * (imgW - 1 - (picboxWidth / (displayDPIx / imageDPIx * (zoomPct / 100))))) / 100
        Dim scrollY As Integer = (ScrollPctV * (imgH - 1 - (picboxHeight / (displayDPIy / imageDPIy * (zoomPct / 100))))) / 100
        Dim copyTox As Integer = imgW - 1
        Dim copyToy As Integer = imgH - 1

        ' An image smaller than the control gives a negative range, so the offset is pinned to the
        ' left or top edge.
        If scrollX < 0 Then
            scrollX = 0
            ScrollPctH = 0
        End If
        If scrollY < 0 Then
            scrollY = 0
            ScrollPctV = 0
        End If

        Dim tmpClearToX1 As Integer = 0
        Dim tmpClearToY1 As Integer = 0
        Dim tmpClearToX2 As Integer = 0
        Dim tmpClearToY2 As Integer = 0

        Dim imgRotateWhich As System.Drawing.RotateFlipType = RotateFlipType.RotateNoneFlipNone
        ' The four temporaries are filled first and written back together afterwards, because each
        ' case reads scrollX, scrollY, copyTox and copyToy while building the new values. For 90
        ' and 270 the horizontal and vertical ranges swap; for 180 each range is measured back
        ' from the far edge. Example for 180 with imgW 1000 and scrollX 100: the x range becomes
        ' 1000 - 999 = 1 to 1000 - 100 = 900. Any other angle keeps the range and no rotation is
        ' applied.
        Select Case imgRotate
            Case 90
                tmpClearToY1 = imgW - copyTox
                tmpClearToY2 = imgW - scrollX
                tmpClearToX1 = scrollY
                tmpClearToX2 = copyToy
                imgRotateWhich = RotateFlipType.Rotate90FlipNone
            Case 180
                tmpClearToY1 = imgH - copyToy
                tmpClearToY2 = imgH - scrollY
                tmpClearToX1 = imgW - copyTox
                tmpClearToX2 = imgW - scrollX
                imgRotateWhich = RotateFlipType.Rotate180FlipNone
            Case 270
                tmpClearToY1 = scrollX
                tmpClearToY2 = copyTox
                tmpClearToX1 = imgH - copyToy
                tmpClearToX2 = imgH - scrollY
                imgRotateWhich = RotateFlipType.Rotate270FlipNone
            Case Else
                tmpClearToX1 = scrollX
                tmpClearToX2 = copyTox
                tmpClearToY1 = scrollY
                tmpClearToY2 = copyToy
        End Select
        ' From here on scrollX..copyTox and scrollY..copyToy are the inclusive source rectangle in
        ' image pixels.
        scrollX = tmpClearToX1
        copyTox = tmpClearToX2
        scrollY = tmpClearToY1
        copyToy = tmpClearToY2

        Dim copyFromx As Integer = 0
        Dim copyFromy As Integer = 0
        ' Destination size is the source span times the scale; the Double result is rounded on the
        ' Integer assignment. Example: span 799 at scale 0.5 gives 399.5, stored as 400.
        Dim copyToWidth As Integer = (copyTox - scrollX) * (displayDPIx / imageDPIx * (zoomPct / 100))
        Dim copyToHeight As Integer = (copyToy - scrollY) * (displayDPIy / imageDPIy * (zoomPct / 100))

        ' A destination wider than the screen is cut to the screen width: the control is widened
        ' for the temporary bitmap, and the source end moves back by the excess converted to image
        ' pixels. Example at scale 1 on a 1920 screen: width 2000 exceeds 1919 by 81, so copyTox
        ' drops by 81.
        If copyToWidth > displayAdapterResH - 1 Then
            pBox.Width = displayAdapterResH
            copyTox = copyTox - ((copyToWidth - (displayAdapterResH - 1)) / (displayDPIx / imageDPIx * (zoomPct / 100)))
            copyToWidth = displayAdapterResH - 1
        End If
        If copyToHeight > displayAdapterResV - 1 Then
            pBox.Height = displayAdapterResV
            copyToy = copyToy - ((copyToHeight - (displayAdapterResV - 1)) / (displayDPIy / imageDPIy * (zoomPct / 100)))
            copyToHeight = displayAdapterResV - 1
        End If
        ' Same trimming against the control itself, so only the part that fits in the control is
        ' copied. Example at scale 1 in an 800 wide control: the width becomes 799 and copyTox
        ' drops by the excess.
        If copyToWidth > picboxWidth - 1 Then
            copyTox = copyTox - ((copyToWidth - (picboxWidth - 1)) / (displayDPIx / imageDPIx * (zoomPct / 100)))
            copyToWidth = picboxWidth - 1
        End If
        If copyToHeight > picboxHeight - 1 Then
            copyToy = copyToy - ((copyToHeight - (picboxHeight - 1)) / (displayDPIy / imageDPIy * (zoomPct / 100)))
            copyToHeight = picboxHeight - 1
        End If
        If copyToWidth > picboxWidth - 1 Then
            pBox.Width = copyToWidth
        End If
        If copyToHeight > picboxHeight - 1 Then
            pBox.Height = copyToHeight
        End If

        ' The temporary bitmap takes the control's current size, which steps above may have
        ' enlarged. When an image is already present it is scaled in first, but the clear below
        ' paints over it.
        Dim tmpBitmap As System.Drawing.Bitmap
        If pBox.Image Is Nothing Then
            tmpBitmap = New System.Drawing.Bitmap(pBox.Width, pBox.Height)
        Else
            tmpBitmap = New System.Drawing.Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        Dim tmpg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmpBitmap)
        ' While the HDC is out, the Graphics object and the bitmap must not be used through GDI+;
        ' ReleaseHdc further down ends this.
        Dim tmphdcMem As IntPtr = tmpg.GetHdc()
        ' Fills the whole bitmap with the control's BackColor, so any area the copied image does
        ' not cover shows the control's background.
        hDC_Clear(tmphdcMem, Color_SystemColor_2_Long(System.Drawing.ColorTranslator.ToOle(pBox.BackColor)))
        ' Set before the copy so the stretch mode applies to the scaled copy that follows.
        hDC_SetStretchToGray(tmphdcMem, True)
        ' Copies the inclusive source rectangle to the top left of the bitmap; adding 1 turns the
        ' inclusive end coordinates into pixel counts for the destination.
        hDC_CopySection_InTiles(imageDC, tmphdcMem, scrollX, scrollY, copyTox, copyToy, copyFromx, copyFromy, (copyToWidth - copyFromx) + 1, (copyToHeight - copyFromy) + 1, False, True, SRCCOPY, -1)

        ' The grid is drawn in four passes: light gray vertical and horizontal lines for fractions
        ' of an inch, then blue lines for whole inches, drawn last so they lie over the gray. The
        ' step between lines is displayDPI * zoomPct / 100 / gridLinesPerInch screen pixels; 96
        ' DPI, 100 percent and 4 lines per inch give 24.
        If gridLinesPerInch <> 0 Then
            Dim screenPixelOffset As Double
            Dim lineCount As Integer
            Dim xy As Double

            ' Starting at minus the scroll offset in screen pixels keeps the lines fixed to the
            ' image's inches while it scrolls. Example at 96/96 and 100 percent: scrollX 48 starts
            ' at -48, so with a step of 24 the first line drawn is at x = 24 with lineCount 3.
            screenPixelOffset = -((scrollX * displayDPIx) / imageDPIx) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                ' Skips the line that falls on the image's own edge and any line at or left of the
                ' bitmap's edge.
                If (lineCount > 0 And xy > 0) Then
                    ' Only lines whose count is not a multiple of gridLinesPerInch are drawn in
                    ' gray here; with 4 per inch, counts 1, 2 and 3 are gray and 4 is left for the
                    ' blue pass.
                    If (lineCount Mod gridLinesPerInch <> 0) Then
                        ' Both x coordinates are the same, so the line runs straight down the
                        ' copied height.
                        hDC_DrawRect(tmphdcMem, xy, 0, xy, copyToHeight - 1, RGB(220, 220, 220), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToWidth

            screenPixelOffset = -((scrollY * displayDPIy) / imageDPIy) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch <> 0) Then
                        hDC_DrawRect(tmphdcMem, 0, xy, copyToWidth - 1, xy, RGB(220, 220, 220), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToHeight

            ' Whole-inch pass: the same positions, but only the lines whose count is a multiple of
            ' gridLinesPerInch, in blue.
            screenPixelOffset = -((scrollX * displayDPIx) / imageDPIx) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch = 0) Then
                        hDC_DrawRect(tmphdcMem, xy, 0, xy, copyToHeight - 1, RGB(100, 100, 255), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToWidth

            screenPixelOffset = -((scrollY * displayDPIy) / imageDPIy) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch = 0) Then
                        hDC_DrawRect(tmphdcMem, 0, xy, copyToWidth - 1, xy, RGB(100, 100, 255), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToHeight

        End If

        ' The HDC must go back before the Graphics is disposed and before RotateFlip or the Bitmap
        ' copy touch the pixels.
        tmpg.ReleaseHdc(tmphdcMem)
        tmpg.Dispose()

        ' Rotating after the grid is drawn turns the grid together with the image; 90 and 270 swap
        ' the bitmap's width and height.
        tmpBitmap.RotateFlip(imgRotateWhich)

        ' The old image was already copied into the temporary bitmap, so it can be disposed before
        ' the control gets the new one.
        If Not (IsNothing(pBox.Image)) Then pBox.Image.Dispose()

        ' The control gets its own copy, which lets the temporary bitmap be disposed right after.
        pBox.Image = New System.Drawing.Bitmap(tmpBitmap)

        tmpBitmap.Dispose()
        ' Puts back the size captured on entry, undoing any enlargement made to size the temporary
        ' bitmap.
        pBox.Width = picboxWidth
        pBox.Height = picboxHeight
        pBox.Visible = True
        pBox.Refresh()
        tmpg = Nothing
        tmpBitmap = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Like hDC_2_PicBox, but the source is DIB pixel memory at dibPointer, drawn with
    ''' StretchDIBits, with no rotation. When the scaled image is larger than the control, the
    ''' control is enlarged for the temporary bitmap instead of having the source trimmed; only the
    ''' screen size limits the copy. Always returns True.
    ''' </summary>
    Public Function hDIB_2_PicBox(ByVal dibPointer As IntPtr, _
                                  ByVal dibWidth As Integer, _
                                  ByVal dibHeight As Integer, _
                                  ByRef dibBitsPerPixel As Integer, _
                                  ByVal dibBytesPerScanline As Integer, _
                                  ByRef pBox As System.Windows.Forms.PictureBox, _
                                  Optional ByVal zoomPct As Double = 100, _
                                  Optional ByVal imageDPIx As Integer = 0, _
                                  Optional ByVal imageDPIy As Integer = 0, _
                                  Optional ByVal ScrollPctH As Double = 0, _
                                  Optional ByVal ScrollPctV As Double = 0, _
                                  Optional ByVal gridLinesPerInch As Integer = 0) As Boolean

        Dim imgW As Integer = dibWidth
        ' A negative DIB height marks rows stored top down, so the row count is its absolute
        ' value.
        Dim imgH As Integer = System.Math.Abs(dibHeight)
        Dim picboxWidth As Integer = pBox.Width
        Dim picboxHeight As Integer = pBox.Height

        Dim displayAdapterResH As Integer
        Dim displayAdapterResV As Integer
        Dim displayDPIx As Integer
        Dim displayDPIy As Integer
        Dim displayBitsPerPixel As Integer
        Dim displayColorProfile As Integer
        Display_GetInfo(displayAdapterResH, displayAdapterResV, displayDPIx, displayDPIy, displayColorProfile)

        If imageDPIx = 0 Or imageDPIy = 0 Then
            imageDPIx = displayDPIx
            imageDPIy = displayDPIy
        End If

        Dim dcWidth As Integer = dibWidth
        Dim dcHeight As Integer = System.Math.Abs(dibHeight)

        ' Same fit-to-width zoom and percentage scroll as in hDC_2_PicBox.
        If zoomPct < 1 Then
            zoomPct = (picboxWidth / imgW * 100) / (displayDPIx / imageDPIx)
        End If
        Dim scrollX As Integer = (ScrollPctH * (imgW - 1 - (picboxWidth / (displayDPIx / imageDPIx * (zoomPct / 100))))) / 100
        Dim scrollY As Integer = (ScrollPctV * (imgH - 1 - (picboxHeight / (displayDPIy / imageDPIy * (zoomPct / 100))))) / 100
        Dim copyTox As Integer = imgW - 1
        Dim copyToy As Integer = imgH - 1

        If scrollX < 0 Then
            scrollX = 0
            ScrollPctH = 0
        End If
        If scrollY < 0 Then
            scrollY = 0
            ScrollPctV = 0
        End If

        Dim copyFromx As Integer = 0
        Dim copyFromy As Integer = 0
        Dim copyToWidth As Integer = (copyTox - scrollX) * (displayDPIx / imageDPIx * (zoomPct / 100))
        Dim copyToHeight As Integer = (copyToy - scrollY) * (displayDPIy / imageDPIy * (zoomPct / 100))

        ' Cut to the screen size exactly as in hDC_2_PicBox, with the source end pulled back by
        ' the excess in image pixels.
        If copyToWidth > displayAdapterResH - 1 Then
            pBox.Width = displayAdapterResH
            copyTox = copyTox - ((copyToWidth - (displayAdapterResH - 1)) / (displayDPIx / imageDPIx * (zoomPct / 100)))
            copyToWidth = displayAdapterResH - 1
        End If
        If copyToHeight > displayAdapterResV - 1 Then
            pBox.Height = displayAdapterResV
            copyToy = copyToy - ((copyToHeight - (displayAdapterResV - 1)) / (displayDPIy / imageDPIy * (zoomPct / 100)))
            copyToHeight = displayAdapterResV - 1
        End If
        ' No source trimming here: the control grows to the full destination size so the temporary
        ' bitmap can hold the whole scaled image.
        If copyToWidth > picboxWidth - 1 Then
            pBox.Width = copyToWidth
        End If
        If copyToHeight > picboxHeight - 1 Then
            pBox.Height = copyToHeight
        End If

        Dim tmpBitmap As System.Drawing.Bitmap
        If pBox.Image Is Nothing Then
            tmpBitmap = New System.Drawing.Bitmap(pBox.Width, pBox.Height)
        Else
            tmpBitmap = New System.Drawing.Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        Dim tmpg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmpBitmap)
        Dim tmphdcMem As IntPtr = tmpg.GetHdc()
        hDC_Clear(tmphdcMem, Color_SystemColor_2_Long(System.Drawing.ColorTranslator.ToOle(pBox.BackColor)))
        hDC_SetStretchToGray(tmphdcMem, True)

        ' The one-byte array is resized and filled by DIB_CreateBITMAPINFO with a header that has
        ' no color table; the DPI arguments of 0 leave its pixels per meter at 0.
        Dim colorTable(0) As Byte
        DIB_CreateBITMAPINFO(dibWidth, dibHeight, dibBitsPerPixel, colorTable, 0, 0)
        ' Stretches the source rectangle scrollX..copyTox by scrollY..copyToy, as counts, from the
        ' DIB bits to the top left of the bitmap at the destination size. The header built above
        ' tells GDI the width, height and bit depth of the memory at dibPointer.
        Dim res As Integer = StretchDIBits_NoUDT_ByVal(tmphdcMem, copyFromx, copyFromy, (copyToWidth - copyFromx) + 1, (copyToHeight - copyFromy) + 1, scrollX, scrollY, (copyTox - scrollX) + 1, (copyToy - scrollY) + 1, dibPointer, colorTable, DIB_RGB_COLORS, SRCCOPY)

        If gridLinesPerInch <> 0 Then
            ' Here the grid positions are Doubles, so a fractional step such as 19.2 px at 96
            ' DPI, 100 percent and 5 lines per inch does not accumulate rounding. The step must
            ' be positive, or xy never advances.
            Dim screenPixelOffset As Double
            Dim lineCount As Integer
            Dim xy As Double

            ' Same four grid passes and offsets as in hDC_2_PicBox: gray fractions first, blue
            ' whole inches last.
            screenPixelOffset = -((scrollX * displayDPIx) / imageDPIx) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch <> 0) Then
                        hDC_DrawRect(tmphdcMem, xy, 0, xy, copyToHeight - 1, RGB(220, 220, 220), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToWidth

            screenPixelOffset = -((scrollY * displayDPIy) / imageDPIy) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch <> 0) Then
                        hDC_DrawRect(tmphdcMem, 0, xy, copyToWidth - 1, xy, RGB(220, 220, 220), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToHeight

            screenPixelOffset = -((scrollX * displayDPIx) / imageDPIx) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch = 0) Then
                        hDC_DrawRect(tmphdcMem, xy, 0, xy, copyToHeight - 1, RGB(100, 100, 255), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIx * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToWidth

            screenPixelOffset = -((scrollY * displayDPIy) / imageDPIy) * zoomPct / 100
            lineCount = 0
            xy = screenPixelOffset
            Do
                If (lineCount > 0 And xy > 0) Then
                    If (lineCount Mod gridLinesPerInch = 0) Then
                        hDC_DrawRect(tmphdcMem, 0, xy, copyToWidth - 1, xy, RGB(100, 100, 255), False)
                    End If
                End If
                lineCount = lineCount + 1
                xy = xy + displayDPIy * zoomPct / 100 / gridLinesPerInch
            Loop Until xy >= copyToHeight

        End If

        ' Released before the bitmap is copied into the control.
        tmpg.ReleaseHdc(tmphdcMem)
        tmpg.Dispose()

        If Not (IsNothing(pBox.Image)) Then pBox.Image.Dispose()
        pBox.Image = New System.Drawing.Bitmap(tmpBitmap)
        tmpBitmap.Dispose()
        pBox.Width = picboxWidth
        pBox.Height = picboxHeight
        pBox.Visible = True
        pBox.Refresh()
        Return True
    End Function


    ''' <summary>
    ''' Draws one line with a caller-owned pen, or with whatever pen is selected when hPen is zero.
    ''' GDI's LineTo leaves out the end pixel, so a horizontal or vertical line is lengthened by one
    ''' pixel. Example: (10,5) to (20,5) is drawn to x = 21, which puts pixels 10 through 20 on
    ''' screen. Diagonal lines are not adjusted here.
    ''' </summary>
    Public Sub hDC_DrawLine_WithPen(ByVal imageDC As IntPtr, _
                           ByVal lineX1 As Integer, _
                           ByVal lineY1 As Integer, _
                           ByVal lineX2 As Integer, _
                           ByVal lineY2 As Integer, _
                           ByVal hPen As IntPtr)

        Dim retPtr As IntPtr
        ' The pen is selected only for this call; the previous object goes back at the end, and
        ' the pen is not deleted.
        If Not hPen = IntPtr.Zero Then retPtr = SelectObject(imageDC, hPen)
        If lineY2 = lineY1 Then
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            ElseIf lineX2 < lineX1 Then
                lineX1 = lineX1 + 1
            End If
        ElseIf lineX2 = lineX1 Then
            If lineY2 >= lineY1 Then
                lineY2 = lineY2 + 1
            ElseIf lineY2 < lineY1 Then
                lineY1 = lineY1 + 1
            End If
        Else
        End If
        ' MoveToEx writes the previous current position into this POINT-sized buffer, which is
        ' then ignored.
        Dim tmp1(0) As Byte
        UDT_InitPOINTAPI(tmp1)
        MoveToEx_NoUDT(imageDC, lineX1, lineY1, tmp1)
        LineTo(imageDC, lineX2, lineY2)
        If Not hPen = IntPtr.Zero Then SelectObject(imageDC, retPtr)

    End Sub


    ''' <summary>
    ''' Draws a solid line of the given width and color with a pen made and destroyed inside the
    ''' call. Horizontal and vertical lines get the same one-pixel extension as
    ''' hDC_DrawLine_WithPen.
    ''' </summary>
    Public Sub hDC_DrawLine(ByVal imageDC As IntPtr, _
                            ByVal lineX1 As Integer, _
                            ByVal lineY1 As Integer, _
                            ByVal lineX2 As Integer, _
                            ByVal lineY2 As Integer, _
                            ByVal lineWidth As Integer, _
                            ByVal lineColor As Integer)

        Dim newPen As IntPtr = CreatePen(PS_SOLID, lineWidth, lineColor)
        Dim oldPen As IntPtr = SelectObject(imageDC, newPen)

        If lineY2 = lineY1 Then
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            ElseIf lineX2 < lineX1 Then
                lineX1 = lineX1 + 1
            End If
        ElseIf lineX2 = lineX1 Then
            If lineY2 >= lineY1 Then
                lineY2 = lineY2 + 1
            ElseIf lineY2 < lineY1 Then
                lineY1 = lineY1 + 1
            End If
        Else
            ' For diagonal lines the end pixel is set directly, because LineTo stops one pixel
            ' short of it.
            SetPixelV(imageDC, lineX2, lineY2, lineColor)
        End If
        Dim tmp1(0) As Byte
        UDT_InitPOINTAPI(tmp1)
        MoveToEx_NoUDT(imageDC, lineX1, lineY1, tmp1)
        LineTo(imageDC, lineX2, lineY2)

        ' The old pen is reselected before DeleteObject, because a pen still selected into a DC
        ' must not be deleted.
        SelectObject(imageDC, oldPen)
        DeleteObject(newPen)
    End Sub



    ''' <summary>
    ''' Returns the handles currently selected into the DC, not copies, so they remain in use by
    ''' that DC. The DIB pointer comes from hDC_GetDIBpointer.
    ''' </summary>
    Public Sub hDC_GetObjectHandles(ByVal imageDC As IntPtr, _
                                    ByRef hBitmap As IntPtr, _
                                    ByRef hPen As IntPtr, _
                                    ByRef hBrush As IntPtr, _
                                    ByRef hFont As IntPtr, _
                                    ByRef hDIBptr As IntPtr, _
                                    ByRef hPal As IntPtr)

        hBitmap = GetCurrentObject(imageDC, OBJ_BITMAP)
        hPen = GetCurrentObject(imageDC, OBJ_PEN)
        hBrush = GetCurrentObject(imageDC, OBJ_BRUSH)
        hFont = GetCurrentObject(imageDC, OBJ_FONT)
        hPal = GetCurrentObject(imageDC, OBJ_PAL)
        hDIBptr = hDC_GetDIBpointer(imageDC)

    End Sub


    ''' <summary>
    ''' Replaces every pixel whose color exactly matches findClr, using one GetPixel call per pixel
    ''' and SetPixelV only on matches. The cost grows with the area: an 800 by 600 image takes
    ''' 480,000 GetPixel calls.
    ''' </summary>
    Public Sub hDC_ReplaceColor(ByVal imgDC As IntPtr, _
                                ByVal findClr As Integer, _
                                ByVal newClr As Integer)

        Dim imgW As Integer
        Dim imgH As Integer
        hDC_GetDimensions(imgDC, imgW, imgH)
        Dim xx As Integer
        Dim yy As Integer
        Dim pxClr As Integer
        For yy = 0 To imgH - 1
            For xx = 0 To imgW - 1
                pxClr = GetPixel(imgDC, xx, yy)
                If pxClr = findClr Then
                    SetPixelV(imgDC, xx, yy, newClr)
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Returns GetPixel's COLORREF; a point outside the DC's clipping region gives CLR_INVALID,
    ''' which reads as -1 in an Integer.
    ''' </summary>
    Public Function hDC_GetPixel(ByVal imgDC As IntPtr, _
                                 ByVal pxX As Integer, _
                                 ByVal pxY As Integer) As Integer

        Dim pxClr As Integer = GetPixel(imgDC, pxX, pxY)

        Return pxClr
    End Function


    ''' <summary>
    ''' Runs hDC_ReplaceColor on a copy of the control's image scaled to the control's size, then
    ''' puts that copy in place of the old image. With no image, the search runs over a new blank
    ''' bitmap of the control's size.
    ''' </summary>
    Public Sub PicBox_ReplaceColor(ByRef pBox As System.Windows.Forms.PictureBox, _
                                   ByVal findClr As Integer, _
                                   ByVal newClr As Integer)

        Dim tmpbits As System.Drawing.Bitmap
        If pBox.Image Is Nothing Then
            tmpbits = New System.Drawing.Bitmap(pBox.Width, pBox.Height)
        Else
            tmpbits = New System.Drawing.Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        Dim tmpg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmpbits)
        Dim tmpMemhdc As IntPtr = tmpg.GetHdc

        hDC_ReplaceColor(tmpMemhdc, findClr, newClr)

        tmpg.ReleaseHdc(tmpMemhdc)
        tmpg.Dispose()

        If Not (IsNothing(pBox.Image)) Then pBox.Image.Dispose()
        pBox.Image = New System.Drawing.Bitmap(tmpbits)
        tmpbits.Dispose()

    End Sub


    ''' <summary>
    ''' Creates a DIB section with a color table and returns its handle, passing the pixel memory
    ''' address back through dibPointer. Bit depths other than 1, 4, 8 and 16 become 1. The handle
    ''' is returned to the caller, who must free it with DeleteObject.
    ''' </summary>
    Private Function hDIB_Create_WithColorTable(ByVal configDC As IntPtr, _
                                               ByVal imgWidth As Integer, _
                                               ByVal imgHeight As Integer, _
                                               ByVal imgBitsPerPixel As Integer, _
                                               ByRef imgColorTable() As Integer, _
                                               ByRef dibPointer As IntPtr) As IntPtr

        If imgBitsPerPixel <> 1 And imgBitsPerPixel <> 4 And imgBitsPerPixel <> 8 And imgBitsPerPixel <> 16 Then
            imgBitsPerPixel = 1
        End If

        Dim dibBytesPerScanLine As Integer = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)

        Dim bmp_info_tbyte(0) As Byte
        Dim dibColorUsage As Integer = DIB_RGB_COLORS
        ' The table size is 2 to the power of the bit depth, so 16 bits asks for 65536 entries.
        Dim colorTableEntryCount As Integer = CInt(System.Math.Pow(2, imgBitsPerPixel)) '256 for 8 bit, 16 for 4bit, 2 for 1 bit
        'take care of color table entry removal/addition for non-8-bit colorTableEntryCount
        DIB_CreateBITMAPINFO_WithColorTable(imgWidth, imgHeight, imgBitsPerPixel, colorTableEntryCount, imgColorTable, bmp_info_tbyte)
        Dim dibPointerOut As IntPtr
        ' A zero section handle lets GDI allocate the pixel memory itself.
        Dim res As IntPtr = CreateDIBSection_NoUDT(configDC, bmp_info_tbyte, dibColorUsage, dibPointerOut, IntPtr.Zero, 0)
        dibPointer = dibPointerOut
        'updated with colortable already set. Grayscale included.
        Return res
    End Function


    ''' <summary>
    ''' Builds a GDI palette from colorTableEntryCount .NET colors; the array must hold at least
    ''' that many. Each entry's bytes are packed as red, green, blue, 0 in PALETTEENTRY order.
    ''' Example: R 255, G 128, B 0 gives bytes FF 80 00 00, read as the Integer &amp;H000080FF.
    ''' &amp;H300 is the LOGPALETTE version number.
    ''' </summary>
    Private Function hPal_CreateFromColors(ByRef imgColorTable() As System.Drawing.Color, _
                                          ByVal colortableEntryCount As Integer) As IntPtr

        Dim tmp1(0) As Byte
        UDT_InitLOGPALETTE(tmp1, colortableEntryCount)

        Dim entry As Integer
        Dim lColor(colortableEntryCount - 1) As Integer
        Dim tmp4(3) As Byte
        For entry = 0 To colortableEntryCount - 1
            tmp4(0) = imgColorTable(entry).R
            tmp4(1) = imgColorTable(entry).G
            tmp4(2) = imgColorTable(entry).B
            tmp4(3) = 0
            lColor(entry) = BitConverter.ToInt32(tmp4, 0)
        Next
        UDT_SetLOGPALETTE(tmp1, colortableEntryCount, &H300, lColor)
        Return CreatePalette_NoUDT(tmp1)
    End Function


    ''' <summary>
    ''' Same as hPal_CreateFromColors, but the colors are already Integers packed in PALETTEENTRY
    ''' byte order.
    ''' </summary>
    Private Function hPal_Create(ByRef imgColorTable() As Integer, _
                                 ByVal colortableEntryCount As Integer) As IntPtr

        Dim tmp1(0) As Byte
        UDT_InitLOGPALETTE(tmp1, colortableEntryCount)
        UDT_SetLOGPALETTE(tmp1, colortableEntryCount, &H300, imgColorTable)
        Return CreatePalette_NoUDT(tmp1)

    End Function


    ''' <summary>
    ''' A zero handle is skipped, and the handle is zeroed after deletion, so a second call on the
    ''' same variable does nothing.
    ''' </summary>
    Private Sub hPal_Destroy(ByRef hPal As IntPtr)
        If hPal = IntPtr.Zero Then Exit Sub

        Dim res As Integer = DeleteObject(hPal)
        hPal = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' The caller owns the returned pen and must delete it once it is no longer selected into any
    ''' DC.
    ''' </summary>
    Public Function hPen_CreateSolidPen(ByVal penWidth As Integer, _
                                        ByVal penColor As Integer) As IntPtr

        Return CreatePen(PS_SOLID, penWidth, penColor)
    End Function

    Public Function hPen_CreateCustom(ByVal penWidth As Integer, _
                                      ByVal penColor As Integer, _
                                      ByVal penStyleDashArray() As Integer, _
                                      ByVal penStyleDashCount As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Returns a pen made from the given style, width and COLORREF color; the caller owns it.
    ''' </summary>
    Public Function hPen_Create(ByVal penWidth As Integer, _
                               ByVal penColor As Integer, _
                               ByVal penStyle As Integer) As IntPtr
        If penStyle <> PS_SOLID Then
            If penWidth > 0 Then
                penStyle = penStyle
            End If
        End If
        Return CreatePen(penStyle, penWidth, penColor)
    End Function


    ''' <summary>
    ''' Converts HSV to RGB by splitting the hue into six 60-degree sectors: i_ is the sector and f_
    ''' the position within it. Example: H 90, S 1, V 1 gives 1.5, so sector 1 and f_ 0.5; q_ =
    ''' 127.5, stored as 128 in red, with green 255 and blue 0. A hue of 360 or more matches no case
    ''' and leaves the outputs as they were.
    ''' </summary>
    Public Sub Color_HSV_2_RGB(ByVal Hvalue As Double, _
                               ByVal sValue As Double, _
                               ByVal vValue As Double, _
                               ByRef Rvalue As Integer, _
                               ByRef Gvalue As Integer, _
                               ByRef Bvalue As Integer)

        ' 0 <= H < 360, 0 <= S <= 1, 0 <= V <= 1
        ' Returns R, G, B in the range 0 to 255.
        Dim f_ As Double
        Dim i_ As Integer
        Dim p_ As Double
        Dim q_ As Double
        Dim t_ As Double

        ' Zero saturation is a gray of brightness V; V = 0.5 gives 127.5, which CInt rounds to the
        ' even value 128.
        If sValue = 0 Then
            Rvalue = CInt(vValue * 255)
            Gvalue = CInt(vValue * 255)
            Bvalue = CInt(vValue * 255)
            Exit Sub
        End If

        Hvalue = Hvalue / 60
        i_ = CInt(Fix(Hvalue))
        f_ = Hvalue - i_

        ' p_ is the channel at its lowest level, q_ falls and t_ rises across the sector; all
        ' three are already scaled to 0 through 255.
        p_ = vValue * (1 - sValue) * 255
        q_ = vValue * (1 - (sValue * f_)) * 255
        t_ = vValue * (1 - (sValue * (1 - f_))) * 255

        Select Case i_
            Case 0
                Rvalue = vValue * 255
                Gvalue = t_
                Bvalue = p_
            Case 1
                Rvalue = q_
                Gvalue = vValue * 255
                Bvalue = p_
            Case 2
                Rvalue = p_
                Gvalue = vValue * 255
                Bvalue = t_
            Case 3
                Rvalue = p_
                Gvalue = q_
                Bvalue = vValue * 255
            Case 4
                Rvalue = t_
                Gvalue = p_
                Bvalue = vValue * 255
            Case 5
                Rvalue = vValue * 255
                Gvalue = p_
                Bvalue = q_
        End Select

    End Sub


    ''' <summary>
    ''' Builds a BITMAPINFO header with no color table into retBitmapInfoBytes. Bit depths other
    ''' than 16, 24 and 32 become 16. The image size is the padded row length times the absolute
    ''' height, so a top-down negative height still gives a positive size.
    ''' </summary>
    Private Sub DIB_CreateBITMAPINFO(ByVal imgW As Integer, _
                                    ByVal imgH As Integer, _
                                    ByVal imgBPP As Integer, _
                                    ByRef retBitmapInfoBytes() As Byte, _
                                    ByVal dibDPIx As Integer, _
                                    ByVal dibDPIy As Integer)

        If imgBPP <> 16 And imgBPP <> 24 And imgBPP <> 32 Then
            imgBPP = 16
        End If
        Dim dibSizeImage As Integer = DIB_GetBytesPerScanLine(imgW, imgBPP) * (System.Math.Abs(imgH))

        ' 39.37 converts per inch to per meter: 96 DPI gives 3779.52, stored as 3780.
        Dim dibPelsPerMeterX As Integer = CInt(dibDPIx * 39.37)
        Dim dibPelsPerMeterY As Integer = CInt(dibDPIy * 39.37)

        'CreateDIBSection (Blank Bitmap) usually asks for 24 or 16 bit without colortable present.
        UDT_InitBITMAPINFO_NoColorTable(retBitmapInfoBytes)
        Dim dibNumberOfColorsUsed As Integer = 0

        UDT_SetBITMAPINFO_NoColorTable(retBitmapInfoBytes, imgW, imgH, 1, imgBPP, dibNumberOfColorsUsed, dibSizeImage, dibPelsPerMeterX, dibPelsPerMeterY)
    End Sub


    ''' <summary>
    ''' Draws the path from the start point through arrayPosCount points. A single point draws one
    ''' line. Without fill, consecutive points are joined with hDC_DrawLine_WithPen and the last
    ''' point is not joined back to the start. With fill, the start point and the array points
    ''' become one POINT list and Polygon closes and fills it.
    ''' </summary>
    Public Sub hDC_DrawPolygon(ByVal imageDC As IntPtr, _
                               ByVal startPosX As Integer, _
                               ByVal startPosY As Integer, _
                               ByRef arrayPosX() As Integer, _
                               ByRef arrayPosY() As Integer, _
                               ByVal arrayPosCount As Integer, _
                               ByVal hPen As IntPtr, _
                               ByVal hBrush As IntPtr, _
                               ByVal drawBorder As Boolean, _
                               ByVal fillInside As Boolean)

        If arrayPosCount = 1 Then
            hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
            Exit Sub
        End If

        If fillInside = False Then
            hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
            Dim xy As Integer
            For xy = 0 To arrayPosCount - 1 - 1
                hDC_DrawLine_WithPen(imageDC, arrayPosX(xy), arrayPosY(xy), arrayPosX(xy + 1), arrayPosY(xy + 1), hPen)
            Next

        Else

            Dim tmp_pointapi(0) As Byte
            UDT_InitPOINTAPI(tmp_pointapi)
            Dim useCount As Integer = arrayPosCount + 1
            ' Each row holds one POINT as 8 bytes, two 32-bit coordinates; row 0 is the start
            ' point and rows 1 to arrayPosCount are the array points.
            Dim tmp_pointhex(useCount - 1, 7) As Byte
            UDT_SetPOINTAPI(tmp_pointapi, startPosX, startPosY)
            CopyBytes_FromPointAPItoBytes(tmp_pointhex, 0, tmp_pointapi)
            Dim xy As Integer
            For xy = 1 To useCount - 1
                UDT_SetPOINTAPI(tmp_pointapi, arrayPosX(xy - 1), arrayPosY(xy - 1))
                CopyBytes_FromPointAPItoBytes(tmp_pointhex, xy, tmp_pointapi)
            Next
            Dim numberofPoints As Integer = 1
            Dim retval0 As IntPtr
            Dim retval1 As IntPtr
            Dim res As Integer

            retval0 = IntPtr.Zero
            retval1 = IntPtr.Zero
            ' With no border the polygon is drawn with a null pen, made here and deleted below.
            If drawBorder = False Then hPen = CreatePen(PS_NULL, 0, 0)
            ' In the filled path with no border, the null pen made above is what gets selected, so
            ' Polygon fills with no outline.
            If Not hPen = IntPtr.Zero Or drawBorder = False Then retval0 = SelectObject(imageDC, hPen)
            If Not hBrush = IntPtr.Zero Or fillInside = False Then retval1 = SelectObject(imageDC, hBrush)
            If fillInside = True Then
                res = Polygon_NoUDT(imageDC, tmp_pointhex, useCount)
            Else
                res = PolylineTo_NoUDT(imageDC, tmp_pointhex, useCount)
            End If
            ' The previous pen and brush go back before the null pen is deleted, since a selected
            ' pen must not be deleted.
            If Not hPen = IntPtr.Zero Then SelectObject(imageDC, retval0)
            If Not hBrush = IntPtr.Zero Then SelectObject(imageDC, retval1)
            If drawBorder = False Then DeleteObject(hPen)
        End If


    End Sub


    ''' <summary>
    ''' Copies the 8 bytes of one POINT into row dim1idx of the two-dimensional point array.
    ''' </summary>
    Private Sub CopyBytes_FromPointAPItoBytes(ByRef destArray(,) As Byte, ByRef dim1idx As Integer, ByRef bytesPOINTAPI() As Byte)
        Dim xx As Integer
        For xx = 0 To 7
            destArray(dim1idx, xx) = bytesPOINTAPI(xx)
        Next
    End Sub


    ''' <summary>
    ''' Draws cubic Bezier curves through the start point plus the array points. PolyBezier needs 3n
    ''' + 1 points, so arrayPosCount should be a multiple of 3. Example: three array points give
    ''' four points, which is one curve from the start point to the third array point. A single
    ''' point draws a straight line instead.
    ''' </summary>
    Public Sub hDC_DrawPolyBezier(ByVal imageDC As IntPtr, _
                                  ByVal startPosX As Integer, _
                                  ByVal startPosY As Integer, _
                                  ByRef arrayPosX() As Integer, _
                                  ByRef arrayPosY() As Integer, _
                                  ByVal arrayPosCount As Integer, _
                                  ByVal hPen As IntPtr, _
                                  ByVal hBrush As IntPtr, _
                                  ByVal drawBorder As Boolean, _
                                  ByVal fillInside As Boolean)


        If arrayPosCount = 1 Then
            hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
            Exit Sub
        End If

        Dim tmp_pointapi(0) As Byte
        UDT_InitPOINTAPI(tmp_pointapi)
        Dim useCount As Integer = arrayPosCount
        ' The upper bound arrayPosCount gives arrayPosCount + 1 rows: row 0 for the start point
        ' and one row for each array point.
        Dim tmp_pointhex(useCount, 7) As Byte
        UDT_SetPOINTAPI(tmp_pointapi, startPosX, startPosY)
        CopyBytes_FromPointAPItoBytes(tmp_pointhex, 0, tmp_pointapi)
        Dim xy As Integer
        For xy = 1 To useCount
            UDT_SetPOINTAPI(tmp_pointapi, arrayPosX(xy - 1), arrayPosY(xy - 1))
            CopyBytes_FromPointAPItoBytes(tmp_pointhex, xy, tmp_pointapi)
        Next
        Dim numberofPoints As Integer = 1
        Dim retval0 As IntPtr
        Dim retval1 As IntPtr
        Dim res As Integer

        retval0 = IntPtr.Zero
        retval1 = IntPtr.Zero
        If Not hPen = IntPtr.Zero Or drawBorder = False Then retval0 = SelectObject(imageDC, hPen)
        If Not hBrush = IntPtr.Zero Or fillInside = False Then retval1 = SelectObject(imageDC, hBrush)
        ' The count passed to PolyBezier matches the rows filled: the start point plus every array
        ' point.
        useCount = arrayPosCount + 1
        res = PolyBezier_NoUDT(imageDC, tmp_pointhex, useCount)

        If Not hPen = IntPtr.Zero Then SelectObject(imageDC, retval0)
        If Not hBrush = IntPtr.Zero Then SelectObject(imageDC, retval1)

    End Sub


    ''' <summary>
    ''' Adds cubic Bezier curves that start at the DC's current position, usually inside a path.
    ''' PolyBezierTo takes 3 points per curve: two control points and an end point, so arrayPosCount
    ''' should be a multiple of 3. Afterwards the current position is the last point.
    ''' </summary>
    Public Sub hDC_Path_PolyBezierTo(ByVal imageDC As IntPtr, _
                                     ByRef arrayPosX() As Integer, _
                                     ByRef arrayPosY() As Integer, _
                                     ByVal arrayPosCount As Integer)

        Dim tmp_pointapi(0) As Byte
        UDT_InitPOINTAPI(tmp_pointapi)
        Dim useCount As Integer = arrayPosCount
        Dim tmp_pointhex(useCount - 1, 7) As Byte
        Dim xy As Integer
        For xy = 0 To useCount - 1
            UDT_SetPOINTAPI(tmp_pointapi, arrayPosX(xy), arrayPosY(xy))
            CopyBytes_FromPointAPItoBytes(tmp_pointhex, xy, tmp_pointapi)
        Next
        Dim numberofPoints As Integer = 1
        useCount = arrayPosCount
        Dim res As Integer = PolyBezierTo_NoUDT(imageDC, tmp_pointhex, useCount)

    End Sub


    ''' <summary>
    ''' Maps a point from the unit circle onto an ellipse: scale by the radii, rotate by the angle
    ''' given as cosine and sine, then move to the center. Example: (1,0), rx 10, ry 5, a 90-degree
    ''' rotation (cos 0, sin 1), center (100,50): scaling gives (10,0), rotation gives (0,10), and
    ''' the result is (100,60).
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3_MapToEllipse(ByRef curvePt As System.Drawing.PointF, _
                                                                ByVal rx As Double, _
                                                                ByVal ry As Double, _
                                                                ByVal cosphi As Double, _
                                                                ByVal sinphi As Double, _
                                                                ByVal centerX As Double, _
                                                                ByVal centerY As Double) As System.Drawing.PointF

        Dim tmpPtX As Double = curvePt.X
        Dim tmpPtY As Double = curvePt.Y
        tmpPtX = tmpPtX * rx
        tmpPtY = tmpPtY * ry
        Dim vTmpPointX As Double = cosphi * tmpPtX - sinphi * tmpPtY
        Dim vTmpPointY As Double = sinphi * tmpPtX + cosphi * tmpPtY
        Return New System.Drawing.PointF(CSng(vTmpPointX + centerX), CSng(vTmpPointY + centerY))
    End Function


    ''' <summary>
    ''' Returns the two control points and the end point of one cubic segment on the unit circle,
    ''' from angle ang1 sweeping ang2 radians. The start point is not returned. Each handle lies
    ''' along the circle's tangent at its end, at length a; the fixed length suits a quarter-turn
    ''' sweep. Example: ang1 0 and ang2 pi/2 give (1, a), (a, 1) and (0, 1).
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3_ApproxUnitArc(ByVal ang1 As Double, _
                                                                 ByVal ang2 As Double) As Curve3pts

        'modified from the SVGAlpha.pdf reference guide page 74. 4 point nurb approximation of an elliptical arc segment
        Dim a As Double = 0.551915024494
        ' For a clockwise sweep the handles are reversed so they point along the direction of
        ' travel.
        If ang2 < 0 Then a = a * -1
        Dim x1 As Double = System.Math.Cos(ang1)
        Dim y1 As Double = System.Math.Sin(ang1)
        Dim x2 As Double = System.Math.Cos(ang1 + ang2)
        Dim y2 As Double = System.Math.Sin(ang1 + ang2)

        Dim retVal As New modDC.Curve3pts

        retVal.pt1 = New System.Drawing.PointF(CSng(x1 - y1 * a), CSng(y1 + x1 * a))
        retVal.pt2 = New System.Drawing.PointF(CSng(x2 + y2 * a), CSng(y2 - x2 * a))
        retVal.pt3 = New System.Drawing.PointF(CSng(x2), CSng(y2))

        Return retVal
    End Function


    ''' <summary>
    ''' Returns the signed angle from vector u to vector v, from -pi to pi. The 2D cross product
    ''' gives the sign and the arccosine of the normalized dot product gives the size. Example: u
    ''' (1,0) to v (0,1) is pi/2, and to (0,-1) is -pi/2. A zero-length vector makes the division
    ''' 0/0, which gives NaN; the clamps do not catch NaN, so the result is NaN.
    ''' </summary>
    Private Function hDC_Path_ArcToMultipleBezier3_VectorAngle(ByVal ux As Double, _
                                                               ByVal uy As Double, _
                                                               ByVal vx As Double, _
                                                               ByVal vy As Double) As Double

        Dim Sign As Double = 1.0
        If ux * vy - uy * vx < 0 Then Sign = -1.0

        Dim u As Double = System.Math.Sqrt(ux * ux + uy * uy)
        Dim v As Double = System.Math.Sqrt(vx * vx + vy * vy)
        Dim dotprod As Double = ux * vx + uy * vy
        Dim cosv As Double = dotprod / (u * v)
        ' Rounding can push the cosine just above 1 or below -1, where Acos returns NaN.
        If cosv > 1.0 Then cosv = 1.0
        If cosv < -1.0 Then cosv = -1.0

        Return Sign * System.Math.Acos(cosv)
    End Function


End Module
