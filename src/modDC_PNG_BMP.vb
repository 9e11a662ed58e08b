' Turns GDI device contexts that hold offscreen bitmaps into encoded images and draws labelled bar
' graphs onto new device contexts. The save routines fetch the bitmap selected into the DC and
' wrap it in a System.Drawing.Bitmap. They then encode it: JPEG at quality 100, TIFF re-rendered
' to a 1-bit black-and-white copy, and other formats with their default encoder.
' hDC_BuildGraph_BarGraph measures the labels, lays out a plot area inside margins, and paints
' gridlines, bars, borders and labels, in that order. It returns a DC the caller owns. The public
' Build*Stream and Build*File functions pair a graph builder with a save and destroy the DC once
' the save finishes or throws.
Partial Module modDC
    'Get Object
    'Win32 Constants



    Public Function hDC_SaveToFile(ByVal imageDC As IntPtr, ByVal imgFileName As String, Optional ByVal imageDPIx As Integer = 0, Optional ByVal imageDPIy As Integer = 0) As Boolean
        'put drawing canvas (an offscreen bitmap) onto image object
        Dim imageDC_HBitMap As IntPtr = hDC_GetHBitMap(imageDC)
        ' A zero handle means no usable bitmap, and FromHbitmap would throw on it, so this is the
        ' only path that returns False; failures after this point come back as exceptions.
        If imageDC_HBitMap = IntPtr.Zero Then Return False
        Dim tImage As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(imageDC_HBitMap)
        ' Resolution is changed only when both values are nonzero, so 300 and 0 leave the bitmap
        ' at its default DPI.
        If imageDPIx <> 0 And imageDPIy <> 0 Then tImage.SetResolution(imageDPIx, imageDPIy)

        ' The format comes from the last four characters, upper-cased: "Chart.jpg" gives ".JPG".
        ' "chart.jpeg" gives "JPEG" and "scan.tiff" gives "TIFF", which match no Case and are
        ' written as PNG whatever the name says.
        Dim imgFileType As String = UCase(Strings.Right(imgFileName, 4))
        Dim iCodecs() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders
        Dim EncoderInfo As System.Drawing.Imaging.ImageCodecInfo = Nothing
        ' A parameterless EncoderParameters holds one slot, which the JPEG branch fills; the TIF
        ' branch resizes it to two.
        Dim enParams As New System.Drawing.Imaging.EncoderParameters
        Dim i As Int32
        Dim forceCmykColorSpace As Boolean = False
        ' Passed to the JPEG encoder as Encoder.Quality, where 100 is the top of the 0 to 100
        ' scale.
        Dim iCompressionLevel As Int32 = 100
        ' Starts as PNG and is set again in each branch; only the plain Save calls for PNG, GIF,
        ' BMP and the fallback read it.
        Dim iFileType As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png

        Select Case imgFileType
            Case ".JPG"
                If forceCmykColorSpace = True Then
                    Dim iBitmapImage As System.Windows.Media.Imaging.BitmapImage = Bitmap2BitmapImage(tImage)
                    'this gives a better conversion
                    Dim iCmykImage As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeFormat(iBitmapImage, System.Windows.Media.PixelFormats.Cmyk32)
                    Dim jBytes As System.IO.MemoryStream = BitmapImage2JPEGbytes(iCmykImage, iCompressionLevel)
                    Dim outputBytes(CInt(jBytes.Length - 1)) As Byte
                    jBytes.Position = 0
                    jBytes.Read(outputBytes, 0, outputBytes.Length)
                    jBytes.Close()
                    jBytes.Dispose()
                    System.IO.File.WriteAllBytes(imgFileName, outputBytes)
                    iCmykImage = Nothing
                    iBitmapImage = Nothing
                Else
                    iFileType = System.Drawing.Imaging.ImageFormat.Jpeg
                    ' The JPEG encoder is picked by MIME type from the installed GDI+ encoders,
                    ' because Save with parameters needs an ImageCodecInfo rather than an
                    ' ImageFormat.
                    For i = 0 To iCodecs.Length - 1
                        If iCodecs(i).MimeType = "image/jpeg" Then
                            EncoderInfo = iCodecs(i)
                            Exit For
                        End If
                    Next
                    enParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, iCompressionLevel)
                    tImage.Save(imgFileName, EncoderInfo, enParams)
                    enParams.Dispose()
                    iCodecs = Nothing
                    EncoderInfo = Nothing
                End If

            Case ".PNG"
                iFileType = System.Drawing.Imaging.ImageFormat.Png
                ' PNG, GIF and BMP use the format's default encoder with no parameters; only the
                ' DPI set above carries over.
                tImage.Save(imgFileName, iFileType)

            Case ".GIF"
                iFileType = System.Drawing.Imaging.ImageFormat.Gif
                tImage.Save(imgFileName, iFileType)

            Case ".BMP"
                iFileType = System.Drawing.Imaging.ImageFormat.Bmp
                tImage.Save(imgFileName, iFileType)

            Case ".TIF"
                iFileType = System.Drawing.Imaging.ImageFormat.Tiff
                'rebuild the dc as monochrome
                Dim tColor(1) As Int32
                ' Two-entry palette for the 1-bit bitmap: index 0 is black and index 1 is white.
                tColor(1) = RGB(255, 255, 255)
                tColor(0) = &H0
                ' The monochrome DC takes the source bitmap's width and height, a bit count of 1,
                ' the palette above and a white fill.
                Dim imageDC1 As IntPtr = hDC_Create_WithColorTable(tImage.Width, tImage.Height, 1, tColor, RGB(255, 255, 255))
                ' The Try exists only so the temporary DC is destroyed even when the copy or the
                ' save throws.
                Try
                ' The AND raster operation combines the source with the white canvas. White has
                ' every bit set, so the AND leaves the source pixels as they are before they land
                ' in the two-colour bitmap.
                hDC_CopySection_InTiles(imageDC, imageDC1, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)
                Dim imageHBitMap1 As IntPtr = hDC_GetHBitMap(imageDC1)
                ' This is a new Bitmap, so the DPI set on tImage does not carry over and is
                ' applied again.
                Dim tImage1 As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(imageHBitMap1)
                If imageDPIx <> 0 And imageDPIy <> 0 Then tImage1.SetResolution(imageDPIx, imageDPIy)

                For i = 0 To iCodecs.Length - 1
                    If iCodecs(i).MimeType = "image/tiff" Then
                        EncoderInfo = iCodecs(i)
                        Exit For
                    End If
                Next
                ' ReDim without Preserve makes two fresh slots (0 and 1), both filled below.
                ReDim enParams.Param(1)
                enParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 1&)        'colorDepth may be 1,4,8,24,32
                enParams.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 4&)        'compression (0=none, 1=CCITT3, 2=CCITT4, 3=LZW, 4=Lcew (1 bit only))
                ' Depth 1 and compression code 4 together keep the output at one bit per pixel.
                tImage1.Save(imgFileName, EncoderInfo, enParams)

                enParams.Dispose()
                iCodecs = Nothing
                EncoderInfo = Nothing
                tImage1.Dispose()
                tImage1 = Nothing
                Finally
                ' Runs after the save or after an exception, so the monochrome DC never outlives
                ' this call.
                hDC_Destroy(imageDC1)
                End Try

            Case Else
                ' Any extension not listed above, including none at all, is written as PNG.
                iFileType = System.Drawing.Imaging.ImageFormat.Png
                tImage.Save(imgFileName, iFileType)

        End Select
        ' tImage is disposed on every branch, even for TIF where it only supplied the size. True
        ' is returned without checking what the encoder wrote.
        tImage.Dispose()
        tImage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Stream counterpart of hDC_SaveToFile: the ImageFormat argument chooses the branch instead of
    ''' a file extension. Data is written at the stream's current position, and the stream is left
    ''' open for the caller.
    ''' </summary>
    Public Function hDC_SaveToStream2(ByVal imageDC As IntPtr, ByVal imgIOstream As System.IO.Stream, ByVal imgFormat As System.Drawing.Imaging.ImageFormat, Optional ByVal imageDPIx As Integer = 0, Optional ByVal imageDPIy As Integer = 0) As Boolean
        'put drawing canvas (an offscreen bitmap) onto image object
        Dim imageDC_HBitMap As IntPtr = hDC_GetHBitMap(imageDC)
        If imageDC_HBitMap = IntPtr.Zero Then Return False
        Dim tImage As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(imageDC_HBitMap)
        If imageDPIx <> 0 And imageDPIy <> 0 Then tImage.SetResolution(imageDPIx, imageDPIy)

        Dim iCodecs() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders
        Dim EncoderInfo As System.Drawing.Imaging.ImageCodecInfo = Nothing
        Dim enParams As New System.Drawing.Imaging.EncoderParameters
        Dim i As Int32
        Dim forceCmykColorSpace As Boolean = False
        Dim iCompressionLevel As Int32 = 100


        ' Is compares references, so only the shared ImageFormat.Jpeg object selects this branch;
        ' an equal format object created separately goes to the Else branch.
        If imgFormat Is System.Drawing.Imaging.ImageFormat.Jpeg Then
            If forceCmykColorSpace = True Then
                Dim iBitmapImage As System.Windows.Media.Imaging.BitmapImage = Bitmap2BitmapImage(tImage)
                'this gives a better conversion
                Dim iCmykImage As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeFormat(iBitmapImage, System.Windows.Media.PixelFormats.Cmyk32)
                Dim jBytes As System.IO.MemoryStream = BitmapImage2JPEGbytes(iCmykImage, iCompressionLevel)
                Dim outputBytes(CInt(jBytes.Length - 1)) As Byte
                jBytes.Position = 0
                jBytes.Read(outputBytes, 0, outputBytes.Length)
                jBytes.Close()
                jBytes.Dispose()
                imgIOstream.Position = 0
                imgIOstream.Write(outputBytes, 0, outputBytes.Length)
                iCmykImage = Nothing
                iBitmapImage = Nothing
            Else
                imgFormat = System.Drawing.Imaging.ImageFormat.Jpeg
                For i = 0 To iCodecs.Length - 1
                    If iCodecs(i).MimeType = "image/jpeg" Then
                        EncoderInfo = iCodecs(i)
                        Exit For
                    End If
                Next
                enParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, iCompressionLevel)
                ' Encoded at quality 100 through the encoder found by MIME type, starting at the
                ' stream's current position.
                tImage.Save(imgIOstream, EncoderInfo, enParams)
                enParams.Dispose()
                iCodecs = Nothing
                EncoderInfo = Nothing
            End If

        ElseIf imgFormat Is System.Drawing.Imaging.ImageFormat.Tiff Then
            'rebuild the dc as monochrome
            Dim tColor(1) As Int32
            ' Same monochrome rebuild as the file version: black at index 0, white at index 1, on
            ' a canvas sized like tImage.
            tColor(1) = RGB(255, 255, 255)
            tColor(0) = &H0
            Dim imageDC1 As IntPtr = hDC_Create_WithColorTable(tImage.Width, tImage.Height, 1, tColor, RGB(255, 255, 255))
            Try
            hDC_CopySection_InTiles(imageDC, imageDC1, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)
            Dim imageHBitMap1 As IntPtr = hDC_GetHBitMap(imageDC1)
            Dim tImage1 As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(imageHBitMap1)
            If imageDPIx <> 0 And imageDPIy <> 0 Then tImage1.SetResolution(imageDPIx, imageDPIy)

            For i = 0 To iCodecs.Length - 1
                If iCodecs(i).MimeType = "image/tiff" Then
                    EncoderInfo = iCodecs(i)
                    Exit For
                End If
            Next
            ReDim enParams.Param(1)
            enParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 1&)        'colorDepth may be 1,4,8,24,32
            enParams.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 4&)        'compression (0=none, 1=CCITT3, 2=CCITT4, 3=LZW, 4=Lcew (1 bit only))
            ' TIFF is written with depth 1 and compression code 4, matching the file version byte
            ' for byte in settings.
            tImage1.Save(imgIOstream, EncoderInfo, enParams)

            enParams.Dispose()
            iCodecs = Nothing
            EncoderInfo = Nothing
            tImage1.Dispose()
            tImage1 = Nothing
            Finally
            ' The monochrome DC is destroyed whether the TIFF save succeeds or throws.
            hDC_Destroy(imageDC1)
            End Try

        Else
            ' Every other format, including PNG, GIF and BMP, uses its default encoder with no
            ' parameters; the DPI set above still applies.
            tImage.Save(imgIOstream, imgFormat)
        End If

        tImage.Dispose()
        tImage = Nothing
        ' True here only says a bitmap was found and encoding raised no exception.
        Return True
    End Function

    ''' <summary>
    ''' Minimal variant: no DPI and no encoder parameters, so JPEG gets the encoder's default
    ''' quality and TIFF keeps the bitmap's own colours, unlike hDC_SaveToStream2. The graph
    ''' wrappers use this one for streams.
    ''' </summary>
    Public Function hDC_SaveToStream(ByVal imageDC As IntPtr, ByVal imgIOstream As System.IO.Stream, ByVal imgFormat As System.Drawing.Imaging.ImageFormat) As Boolean
        'put drawing canvas (an offscreen bitmap) onto image object
        '--NOTE:Do not use ...hDC_GetHBitMap(imageDC)... unless you check the result.
        'On win2012 the dc may not receive a standard bitMap but, rather, a "custom HBitMap", which returns a zero value (because it is not standard).
        'A zero results in an invalid bitmap and "System.Drawing.Image.FromHbitmap()" throws an error.
        Dim imageDC_HBitMap As IntPtr = GetCurrentObject(imageDC, 7)
        If imageDC_HBitMap = IntPtr.Zero Then Return False
        Dim tImage As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(imageDC_HBitMap)
        ' Written at the stream's current position; the stream is neither rewound nor closed.
        tImage.Save(imgIOstream, imgFormat)
        tImage.Dispose()
        tImage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same lookup as hDC_SaveToStream performs inline. Callers must compare the result with
    ''' IntPtr.Zero before handing it to FromHbitmap, as hDC_SaveToFile and hDC_SaveToStream2 do for
    ''' the source DC.
    ''' </summary>
    Public Function hDC_GetHBitMap(ByVal hDC As IntPtr) As IntPtr
        Return GetCurrentObject(hDC, 7)
    End Function

    ''' <summary>
    ''' Preconditions from the indexing below: horzElementLabels needs numHorzElements entries and
    ''' vertLineLabels needs numVertLines entries, listed bottom to top. valColors needs
    ''' horzNumValsPerElement entries. valValues needs numHorzElements times horzNumValsPerElement
    ''' entries, stored group by group. The returned DC belongs to the caller, who must pass it to
    ''' hDC_Destroy as the wrappers below do.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As IntPtr

        Dim forceCmykColorSpace As Boolean = False
        ' The canvas is requested at the image size with a bit count of 24 and imgBackColor as its
        ' fill.
        Dim newDC As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)

        'define position parameters for the graph
        Dim pX0 As Double, pY0 As Double, pX1 As Int32, pY1 As Int32
        Dim wX0 As Int32, wY0 As Int32, wX1 As Int32, wY1 As Int32

        'save further calculations by saving font character size on drawing surface
        Dim charWidth_Pixels As Int32 = 0
        Dim charHeight_Pixels As Int32
        TTF_GetTextDimensions("W", labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, charWidth_Pixels, charHeight_Pixels)

        'determine maximum width & height to be occupied by vertical axis label
        Dim vertAxisLabelLineWidth_Pixels As Int32 = 0
        Dim vertAxisLabelLineHeight_Pixels As Int32 = 0
        Dim horzAxisLabelLineWidth_Pixels As Int32 = 0
        Dim horzAxisLabelLineHeight_Pixels As Int32 = 0
        Dim k As Int32
        Dim labelLineWidth_Pixels As Int32, labelLineHeight_Pixels As Int32

        ' The tallest horizontal label sets the bottom margin and the title strip height.
        For k = 0 To numHorzElements - 1
            TTF_GetTextDimensions(horzElementLabels(k), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            If labelLineWidth_Pixels > horzAxisLabelLineWidth_Pixels Then horzAxisLabelLineWidth_Pixels = labelLineWidth_Pixels
            If labelLineHeight_Pixels > horzAxisLabelLineHeight_Pixels Then horzAxisLabelLineHeight_Pixels = labelLineHeight_Pixels
        Next
        ' The widest vertical label sets the left margin, which is 1.2 times that width.
        For k = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(k), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            If labelLineWidth_Pixels > vertAxisLabelLineWidth_Pixels Then vertAxisLabelLineWidth_Pixels = labelLineWidth_Pixels
            If labelLineHeight_Pixels > vertAxisLabelLineHeight_Pixels Then vertAxisLabelLineHeight_Pixels = labelLineHeight_Pixels

        Next

        'if no lines and/or labels are requested, then show just the min/max values
        If numVertLines = 0 Then
            ' With no gridline labels, the MIN and MAX text sizes set the left margin instead. The
            ' first call writes straight into the margin variables, which are still 0 here.
            TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertAxisLabelLineWidth_Pixels, vertAxisLabelLineHeight_Pixels)
            TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            If labelLineWidth_Pixels > vertAxisLabelLineWidth_Pixels Then vertAxisLabelLineWidth_Pixels = labelLineWidth_Pixels
            If labelLineHeight_Pixels > vertAxisLabelLineHeight_Pixels Then vertAxisLabelLineHeight_Pixels = labelLineHeight_Pixels
        End If
        ' With no horizontal labels, or only empty ones, the vertical label height is borrowed so
        ' the title strip and bottom margin are not zero-height.
        If horzAxisLabelLineHeight_Pixels = 0 Then horzAxisLabelLineHeight_Pixels = vertAxisLabelLineHeight_Pixels
        'allow for size of title label
        Dim titleHeight_Pixels As Int32 = horzAxisLabelLineHeight_Pixels
        'size of large rectangle containing axes
        pX1 = CInt(imgWidth_Pixels - vertAxisLabelLineWidth_Pixels * 1.2)
        ' Worked layout for a 400x300 image, vertical label width 30, label height 15 and border
        ' 2: pX1 = 400 - 36 = 364 and pY1 = 300 - 30 = 270.
        pY1 = imgHeight_Pixels - horzAxisLabelLineHeight_Pixels * 2
        ' Continuing the example: wX0 = 400 - 364 + 2 = 38, the plot's left edge just inside the
        ' left border.
        wX0 = imgWidth_Pixels - pX1 + graphBorderThickness_Pixels
        ' Continuing: wY0 = 270 - 2 - 1 + 15 = 282, the baseline row. Y grows downward, so the
        ' baseline is the largest y of the plot, and wY1 = 266 is its height.
        wY0 = pY1 - graphBorderThickness_Pixels - 1 + titleHeight_Pixels
        wX1 = pX1 - graphBorderThickness_Pixels * 2         'width of graph
        wY1 = pY1 - graphBorderThickness_Pixels * 2         'height of graph

        'graph positions
        'break the screen up into grid units rather than pixel units
        'each value and empty space between value occupies one unit
        Dim cxGridWidth As Double = wX1 / (numHorzElements * (horzNumValsPerElement + 1))
        ' Each group takes horzNumValsPerElement units plus one gap unit. For 3 groups of 2 on a
        ' 360-pixel plot, a unit is 360 / 9 = 40 pixels, and 6 bars are drawn.
        Dim numGridElements As Int32 = numHorzElements * horzNumValsPerElement

        ' pX0 is the left border's outer edge, where vertical labels end. pY0 starts at the
        ' baseline and climbs one gridline at a time.
        pX0 = wX0 - graphBorderThickness_Pixels
        pY0 = wY0
        ' With 5 lines over 266 pixels the spacing is 66.5, putting lines at y 282, 215.5, 149,
        ' 82.5 and 16. When numVertLines is 0 this value is replaced below.
        Dim cyGridHeight As Double = (wY1 - 0) / (numVertLines - 1)

        'draw axis text and axis lines
        Dim tickHt As Int32 = CInt(graphBorderThickness_Pixels / 2)
        ' CInt rounds halves to even: border 1 gives 0, which is raised to 1; border 2 gives 1;
        ' border 3 gives 2.
        If tickHt < 1 Then tickHt = 1
        For k = 0 To numVertLines - 1
            ' Measuring with an extra "z" places the label's right end about one character left of
            ' the border, leaving a gap.
            TTF_GetTextDimensions(vertLineLabels(k) & "z", labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            ' The label is vertically centred on its gridline by moving up half its height.
            hDC_DrawText(newDC, vertLineLabels(k), CInt(pX0 - labelLineWidth_Pixels), CInt(pY0 - labelLineHeight_Pixels / 2), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' The first and last lines are skipped because they fall on the bottom and top
            ' borders.
            If k <> 0 And k <> numVertLines - 1 Then hDC_DrawLine(newDC, wX0 - 1, CInt(pY0), wX0 + wX1 - 1, CInt(pY0), tickHt, graphBorderColor)
            pY0 -= cyGridHeight
        Next
        If numVertLines = 0 Then
            ' Forcing 2 lines gives one interval of full plot height, so MIN sits on the baseline
            ' and MAX at the top. pY0 is still wY0 because the loop above did not run.
            numVertLines = 2 'the minimum and the maximum
            cyGridHeight = (wY1 - 0) / (numVertLines - 1)
            TTF_GetTextDimensions(CStr(vertValMIN) & "z", labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            hDC_DrawText(newDC, CStr(vertValMIN), CInt(pX0 - labelLineWidth_Pixels), CInt(pY0 - labelLineHeight_Pixels / 2), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            pY0 -= cyGridHeight
            TTF_GetTextDimensions(CStr(vertValMAX) & "z", labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelLineWidth_Pixels, labelLineHeight_Pixels)
            hDC_DrawText(newDC, CStr(vertValMAX), CInt(pX0 - labelLineWidth_Pixels), CInt(pY0 - labelLineHeight_Pixels / 2), labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            pY0 -= cyGridHeight
        End If


        'draw the rectangles (one unit wide)

        Dim wBarTop As Double = wY0 + ((wY1) * ((vertValMIN) / (vertValMAX - vertValMIN)))
        ' wBarTop, set just above, is the y where value 0 falls. With MIN -10, MAX 90 and height
        ' 266 it is 282 - 26.6 = 255.4, so bars grow from the zero line. Bars start half a unit
        ' into the plot.
        Dim cx As Double = wX0 + cxGridWidth / 2
        Dim j As Int32
        Dim tValue As Double
        Dim cy As Double
        Dim barColor As Int32

        For k = 0 To numGridElements - 1
            ' j is the bar's position inside its group and selects the colour, so every group uses
            ' the same colour sequence.
            j = k Mod horzNumValsPerElement
            barColor = valColors(j)

            tValue = valValues(k) - vertValMIN
            ' cy is the bar's height above the baseline. For value 45 with MIN -10 and MAX 90: 55
            ' / 100 * 266 = 146.3, so the top is at y 135.7.
            cy = (tValue) / (vertValMAX - vertValMIN) * (wY1)
            ' Values below MIN, and values of exactly 0, draw nothing. A negative value above MIN
            ' spans from the zero line downward to its own y.
            If (tValue >= 0) And (valValues(k) <> 0) Then hDC_DrawRect(newDC, CInt(cx), CInt(wBarTop), CInt(cx + cxGridWidth - 1), CInt(wY0 - cy), barColor, False)
            cx += cxGridWidth
            ' After the last bar of a group one extra unit is skipped. With unit 40 and left edge
            ' 38, bars start at 58, 98, 178, 218, 298 and 338.
            If j = horzNumValsPerElement - 1 Then cx += cxGridWidth
        Next

        'draw borders

        'ABOVE & BELOW
        hDC_DrawRect(newDC, imgWidth_Pixels - pX1, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + titleHeight_Pixels, imgBackColor, False)
        ' The background strip just above and the one below the plot are painted after the bars,
        ' so they cover any bar that ran past MAX or below the baseline. This line then strokes
        ' the top border, border-thick, beneath the title strip.
        hDC_DrawRect(newDC, imgWidth_Pixels - pX1, 0 + titleHeight_Pixels, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + titleHeight_Pixels, graphBorderColor, False)

        'LEFT & RIGHT
        hDC_DrawRect(newDC, imgWidth_Pixels - pX1, 0 + titleHeight_Pixels, imgWidth_Pixels - pX1 + graphBorderThickness_Pixels - 1, pY1 - 1 + titleHeight_Pixels, graphBorderColor, False)
        ' Fills everything under the plot with the background colour, clearing bar overflow and
        ' the label area. It comes before the bottom border stroke so that stroke is not painted
        ' over.
        hDC_DrawRect(newDC, imgWidth_Pixels - pX1, pY1 - graphBorderThickness_Pixels + titleHeight_Pixels, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)

        hDC_DrawRect(newDC, imgWidth_Pixels - pX1, pY1 - graphBorderThickness_Pixels + titleHeight_Pixels, 0 + imgWidth_Pixels - 1, 0 + pY1 - 1 + titleHeight_Pixels, graphBorderColor, False)
        ' The right border occupies the last graphBorderThickness_Pixels columns of the image.
        hDC_DrawRect(newDC, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + titleHeight_Pixels, 0 + imgWidth_Pixels - 1, 0 + pY1 - 1 + titleHeight_Pixels, graphBorderColor, False)

        'draw the horz axes labels
        cx = wX0 + (cxGridWidth / 2)
        ' Each label starts at its group's first bar. Its y is the plot height plus two borders
        ' plus the title strip, one row below the bottom border: 266 + 4 + 15 = 285 in the
        ' example.
        For k = 0 To numHorzElements - 1
            hDC_DrawText(newDC, horzElementLabels(k), CInt(cx), wY1 + graphBorderThickness_Pixels * 2 + titleHeight_Pixels, labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            cx += cxGridWidth * (horzNumValsPerElement + 1)
        Next

        ' The DC is not destroyed here; the caller owns it.
        Return newDC

    End Function

    ' Saves a graph's DC and destroys it, also when the save throws.
    Private Function hDC_SaveToStream_ThenDestroy(ByVal newDC As IntPtr, ByVal imgIOstream As System.IO.Stream, ByVal imgFormat As System.Drawing.Imaging.ImageFormat) As Boolean
        Try
            ' False comes back when the DC has no bitmap; the DC is destroyed in that case too.
            Return hDC_SaveToStream(newDC, imgIOstream, imgFormat)
        Finally
            hDC_Destroy(newDC)
        End Try
    End Function

    ' As above, into a file; DPI 0, 0 leaves the bitmap at its default resolution.
    Private Function hDC_SaveToFile_ThenDestroy(ByVal newDC As IntPtr, ByVal imgFileName As String) As Boolean
        Try
            ' The file name's extension picks the encoder, so ".tif" yields the monochrome TIFF
            ' and ".jpg" quality 100.
            Return hDC_SaveToFile(newDC, imgFileName, 0, 0)
        Finally
            hDC_Destroy(newDC)
        End Try
    End Function

    ''' <summary>
    ''' The stream and format are passed on, not reassigned. Saving goes through hDC_SaveToStream,
    ''' so there are no DPI or encoder settings and no monochrome TIFF conversion.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByRef imgIOstream As System.IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToStream_ThenDestroy(newDC, imgIOstream, imgFormat)
    End Function

    ''' <summary>
    ''' Same arguments and save path as the plain bar graph stream version; only the builder
    ''' differs.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph_3D(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByRef imgIOstream As System.IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToStream_ThenDestroy(newDC, imgIOstream, imgFormat)
    End Function

    ''' <summary>
    ''' Same arguments and save path as the other stream versions, with
    ''' hDC_BuildGraph_BarGraph_Gradient as the builder.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph_Gradient(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByRef imgIOstream As System.IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToStream_ThenDestroy(newDC, imgIOstream, imgFormat)
    End Function

    ''' <summary>
    ''' Same arguments and save path as the other stream versions, with hDC_BuildGraph_DotGraph as
    ''' the builder.
    ''' </summary>
    Public Function hDC_BuildGraphStream_DotGraph(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByRef imgIOstream As System.IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToStream_ThenDestroy(newDC, imgIOstream, imgFormat)
    End Function

    ''' <summary>
    ''' Unlike the stream versions, the format comes from imgFileName's last four characters through
    ''' hDC_SaveToFile; unknown extensions produce PNG.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToFile_ThenDestroy(newDC, imgFileName)
    End Function

    ''' <summary>
    ''' File counterpart of the 3D stream version, with extension-based format choice.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph_3D(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToFile_ThenDestroy(newDC, imgFileName)
    End Function

    ''' <summary>
    ''' File counterpart of the dot graph stream version.
    ''' </summary>
    Public Function hDC_BuildGraphFile_DotGraph(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToFile_ThenDestroy(newDC, imgFileName)
    End Function

    ''' <summary>
    ''' File counterpart of the gradient stream version.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph_Gradient(ByVal numHorzElements As Int32, ByRef horzElementLabels() As String, ByVal numVertLines As Int32, ByRef vertLineLabels() As String, ByVal vertValMAX As Int32, ByVal vertValMIN As Int32, ByVal horzNumValsPerElement As Int32, ByRef valColors() As Int32, ByRef valValues() As Double, ByVal imgWidth_Pixels As Int32, ByVal imgHeight_Pixels As Int32, ByVal imgBackColor As Int32, ByRef labelFont As Font, ByVal labelFontColor As Int32, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Int32, ByVal graphBorderColor As Int32) As Boolean
        Dim newDC As IntPtr = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        Return hDC_SaveToFile_ThenDestroy(newDC, imgFileName)
    End Function

End Module
