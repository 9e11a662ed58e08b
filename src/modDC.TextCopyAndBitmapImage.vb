' Moves pictures between GDI device contexts, GDI+ images and WPF bitmap sources, and draws text
' onto device contexts. The byte-array decoders are the entry points for encoded picture data:
' they try a WPF decode first and fall back to GDI+, and drawing helpers such as
' hDC_DrawImageBytes feed their result to hDC_DrawImageObjectUnscaled. The conversion helpers
' re-encode through in-memory BMP, JPEG or PNG streams. Several drawers briefly set the source
' image's resolution to the target's DPI so GDI+ maps one image pixel to one device pixel, then
' restore it. GDI handles from GetHbitmap, CreateFont and AllocHGlobal are released in the same
' method that makes them.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Drawing
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Module modDC

	'****************************** 30-September-2013 ************************************************

    Public Sub hDC_RotateOntoNewDC_MOD90(ByVal srcDC As IntPtr, ByVal srcDCwidth As Integer, ByVal srcDCheight As Integer,
                                               ByVal rotateValue As Integer, ByRef retDstDC As IntPtr, ByRef retDstDCwidth As Integer,
                                               ByRef retDstDCheight As Integer, ByVal newDCbpp As Integer)

        ' The translation is applied before the rotation (the rotation is appended), so the
        ' rotated image lands with its corner at the destination's origin. For a 100x40 source at
        ' 90 degrees, the translate gives (0,-40) and the rotation maps it to (40,0). The
        ' destination is 40 wide by 100 tall.
        Dim dcTransX As Integer, dcTransY As Integer
        retDstDCwidth = 0
        retDstDCheight = 0
        Dim retDstGraphicObject As Graphics
        Dim srcDstHbmp As IntPtr, srcDstImage As Image


        ' Only these eight angles are handled. Any other value leaves the size at 0 by 0 and both
        ' offsets at 0.
        Select Case rotateValue
            Case 0, 360
                retDstDCwidth = srcDCwidth
                retDstDCheight = srcDCheight

            Case 90, -270
                Dim dcWidth As Integer = srcDCwidth
                Dim dcHeight As Integer = srcDCheight
                dcTransX = 0
                ' At 90 the picture turns into negative x around the origin, so it is first moved
                ' up by its height. The point (100,40) then ends at (0,100).
                dcTransY = -dcHeight
                retDstDCwidth = dcHeight : retDstDCheight = dcWidth

            Case 180, -180

                Dim dcWidth As Integer = srcDCwidth
                Dim dcHeight As Integer = srcDCheight
                ' At 180 the source is shifted by its full size so that the flip maps (100,40) to
                ' (0,0) and (0,0) to (100,40).
                dcTransX = -dcWidth
                dcTransY = -dcHeight
                retDstDCwidth = dcWidth : retDstDCheight = dcHeight

            Case 270, -90

                Dim dcWidth As Integer = srcDCwidth
                Dim dcHeight As Integer = srcDCheight
                ' At 270 the shift is along x only: (0,0) goes to (-100,0) and rotates to (0,100),
                ' and (100,40) ends at (40,0).
                dcTransX = -dcWidth
                dcTransY = 0
                retDstDCwidth = dcHeight : retDstDCheight = dcWidth


        End Select


        ' The destination is created after the size is chosen, because width and height swap for
        ' the quarter turns.
        retDstDC = hDC_Create(retDstDCwidth, retDstDCheight, newDCbpp, RGB(255, 255, 255), True)
        retDstGraphicObject = Graphics.FromHdc(retDstDC)


        srcDstHbmp = hDC_GetHBitMap(srcDC)
        ' Image.FromHbitmap makes a GDI+ copy of the source DC's bitmap, so the rotated draw reads
        ' from that copy rather than from the DC.
        srcDstImage = Image.FromHbitmap(srcDstHbmp)

        retDstGraphicObject.TranslateTransform(dcTransX, dcTransY)
        retDstGraphicObject.RotateTransform(rotateValue, Drawing2D.MatrixOrder.Append)

        retDstGraphicObject.DrawImageUnscaled(srcDstImage, 0, 0) 'draw whole source image to new dst dc, starting at top left corner

        srcDstImage.Dispose() : retDstGraphicObject.Dispose()

    End Sub


	Private Sub hDIB_Destroy(ByRef imgDIB As IntPtr)
        ' The handle is passed by reference and zeroed after deletion, so calling this twice on
        ' the same variable deletes only once.
        If imgDIB = IntPtr.Zero = True Then Exit Sub 'already destroyed, exit sub
		Dim retLng As Integer = DeleteObject(imgDIB)
		imgDIB = IntPtr.Zero
	End Sub

	' Returns the number of bytes allotted
	' to each bitmap scanline for the specified bit depth and width.
	Private Function DIB_GetBytesPerScanLine(ByVal imgWidth As Integer, ByVal imgBitsPerPixel As Integer) As Integer
		Dim retLng As Integer
		Dim tempBytes As Double
		' Bits are converted to bytes as a Double so that a partial byte can be detected. For
		' example, 5 pixels at 1 bpp give 0.625.
		tempBytes = (imgWidth * imgBitsPerPixel) / 8
		retLng = CInt(Fix(tempBytes))
		'make sure we get the next higher number (3 bits will fit in a
		'4-byte buffer, for example)
		If tempBytes > retLng Then retLng += 1
		' All scan lines are stored on a 4-byte boundary.
		' Calculate the number of extra bytes.
		Dim ExtraBytes As Integer
		' A nonzero remainder is treated as True. With width 3 at 24 bpp, 9 bytes leave a
		' remainder of 1, so 3 padding bytes give 12.
		If retLng Mod 4 Then
			ExtraBytes = 4 - (retLng Mod 4)
		Else
			ExtraBytes = 0
		End If
		' Add the number of extra bytes to fill the structure out
		' to the proper boundary.
		DIB_GetBytesPerScanLine = ExtraBytes + retLng
	End Function

    Public Function hDC_DrawText(ByVal imageDC As IntPtr, ByVal txtText As String,
                                  ByVal txtX As Integer, ByVal txtY As Integer, ByVal txtFontName As String, ByVal fontPointSize As Integer,
                              Optional ByVal fontBold As Boolean = False, Optional ByVal fontItalic As Boolean = False, Optional ByVal fontUnderlined As Boolean = False,
                              Optional ByVal fontStrike As Boolean = False, Optional ByVal txtOrientation As Integer = 0, Optional ByVal txtForeColor As Integer = 0) As Boolean
        Dim fontWeight As Integer
        If fontBold = True Then fontWeight = FW_BOLD Else fontWeight = FW_NORMAL
        ' The GDI face name holds 32 characters including the terminating null, so longer names
        ' are cut to 31 before the null is appended.
        If Len(txtFontName) > 31 Then txtFontName = Left$(txtFontName, 31)

        ' The point size goes directly in as the font height in logical units. The orientation is
        ' multiplied by 10 because GDI takes escapement and orientation in tenths of a degree, so
        ' 90 becomes 900.
        Dim newHFont As IntPtr = CreateFont(fontPointSize, 0, txtOrientation * 10, txtOrientation * 10, fontWeight, fontItalic, fontUnderlined, fontStrike, 1, 0, 0, 0, 0, txtFontName & vbNullChar)
        ' The previous font is kept so it can be reselected. A font cannot be deleted while it is
        ' still selected into the DC.
        Dim oldHFont As IntPtr = SelectObject(imageDC, newHFont)

        SetTextColor(imageDC, txtForeColor)
        ' Mode 1 is the GDI transparent background mode, so only the glyphs are painted and the
        ' pixels behind them stay.
        SetBkMode(imageDC, 1)

        ' The text is drawn with its reference point at txtX,txtY and uses the font, colour and
        ' mode set just above, which stay on the DC after this call returns.
        TextOut(imageDC, txtX, txtY, txtText, Len(txtText))
        ' The restore must come before DeleteObject, otherwise the DC would still hold the deleted
        ' font handle.
        SelectObject(imageDC, oldHFont) : DeleteObject(newHFont)
        Return True

    End Function


    Public Function hDC_CopySection(ByVal srcDC As IntPtr, ByVal destDC As IntPtr, Optional ByVal srcX1 As Integer = 0, Optional ByVal srcY1 As Integer = 0,
    Optional ByVal srcX2 As Integer = -1, Optional ByVal srcY2 As Integer = -1, Optional ByVal destX As Integer = 0,
    Optional ByVal destY As Integer = 0, Optional ByVal HscalePct As Double = 100, Optional ByVal VscalePct As Double = 100,
    Optional ByVal pasteTransparent As Boolean = False) As Boolean


        Dim rasterOp As Integer
        ' SRCAND combines source and destination with a bitwise AND, so white source pixels leave
        ' the destination unchanged and darker ones darken it.
        If pasteTransparent = True Then
            Call hDC_SetStretchToGray(destDC, True) : rasterOp = SRCAND
        Else
            Call hDC_SetStretchToGray(destDC, False) : rasterOp = SRCCOPY
        End If

        Dim srcWidth As Integer, srcHeight As Integer
        ' If either end coordinate is left at -1, both are replaced by the full source size, so
        ' the whole DC is copied.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, srcWidth, srcHeight) : srcX2 = srcWidth - 1 : srcY2 = srcHeight - 1

        End If

        ' Both pairs go through hDC_SetLowHigh_Long by reference before the inclusive width and
        ' height are taken from them.
        Call hDC_SetLowHigh_Long(srcX1, srcX2) : Call hDC_SetLowHigh_Long(srcY1, srcY2)

        ' Coordinates are inclusive, so columns 10 to 19 give a width of 10.
        srcWidth = srcX2 - srcX1 + 1 : srcHeight = srcY2 - srcY1 + 1
        ' The scale percentages are truncated. A width of 7 at 150 percent gives 10.5, which
        ' becomes 10.
        Dim destWidth As Integer = CInt(Fix(srcWidth * HscalePct / 100)) : Dim destHeight As Integer = CInt(Fix(srcHeight * VscalePct / 100))


        Dim retLng As Integer = StretchBlt(destDC, destX, destY, destWidth, destHeight, srcDC, srcX1, srcY1, srcWidth, srcHeight, rasterOp)

        ' StretchBlt returns zero on failure, so the result is True only when GDI reports that the
        ' copy succeeded.
        Return CBool(retLng)

    End Function


    Public Function hDC_AlphaBlend(destDC As IntPtr, destX As Integer, destY As Integer, newWidth As Integer, newHeight As Integer,
                               srcDC As IntPtr, srcX1 As Integer, srcY1 As Integer, srcWidth As Integer, srcHeight As Integer) As Boolean

        Dim retLng As Integer
        ' These four bytes are packed into one Integer by BitConverter, in the machine's byte
        ' order, and passed to the blend call as a single value.
        Dim buf() As Byte = {&H0, &H0, &HFF, &H1}

        Dim blendValue As Integer = 0
        blendValue = BitConverter.ToInt32(buf, 0)


        ' The source rectangle srcX1,srcY1,srcWidth,srcHeight is blended into the destination
        ' rectangle of newWidth by newHeight at destX,destY, so any size difference is stretched.
        retLng = AlphaBlend_INTfunc(destDC, destX, destY, newWidth, newHeight, srcDC, srcX1, srcY1, srcWidth, srcHeight, blendValue)
        Return CBool(retLng)

    End Function


    Public Function hDC_CopySection_InTiles_SUBT(ByVal srcDC As IntPtr, ByVal destDC As IntPtr,
                                             Optional ByVal srcX1 As Integer = 0, Optional ByVal srcY1 As Integer = 0,
                                             Optional ByVal srcX2 As Integer = -1, Optional ByVal srcY2 As Integer = -1,
                                             Optional ByVal destX As Integer = 0, Optional ByVal destY As Integer = 0,
                                             Optional ByVal destWidth As Integer = -1, Optional ByVal destHeight As Integer = -1) As Boolean

        Dim destX2 As Integer, destY2 As Integer
        Dim srcWidth As Integer, srcHeight As Integer
        ' When either end is -1, the size comes from the DC. Otherwise the inclusive size is taken
        ' from the coordinates as given, before they pass through hDC_SetLowHigh_Long.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, srcWidth, srcHeight)
            srcX2 = srcWidth - 1 : srcY2 = srcHeight - 1
        Else
            srcWidth = srcX2 - srcX1 + 1 : srcHeight = srcY2 - srcY1 + 1
        End If

        Call hDC_SetLowHigh_Long(srcX1, srcX2) : Call hDC_SetLowHigh_Long(srcY1, srcY2)

        ' If either destination size is -1, the destination takes the source size. Otherwise the
        ' inclusive end corners are computed from destX and destY.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth : destHeight = srcHeight : destX2 = destWidth - 1 : destY2 = destHeight - 1
        Else
            destX2 = destX + destWidth - 1 : destY2 = destY + destHeight - 1
        End If

    End Function


    Public Sub ArrayB_to_Image(ByRef ByteArr As Byte(), ByRef NewImage As Image)
        Try
            ' GetUpperBound(0) is 0 for a one-byte array, so only arrays of two or more bytes are
            ' decoded. A Nothing array throws and is caught below, giving Nothing.
            If ByteArr.GetUpperBound(0) > 0 Then
                Dim ByteStream As New MemoryStream(ByteArr)

                Dim tmpImg As Image = Image.FromStream(ByteStream)
                ' A GDI+ image read from a stream needs that stream for its lifetime. Copying it
                ' into a new Bitmap lets both the decoded image and the stream be released here.
                NewImage = New Bitmap(tmpImg)
                tmpImg.Dispose() : ByteStream.Close() : ByteStream.Dispose()
            Else
                NewImage = Nothing
            End If
        Catch ex As Exception
            NewImage = Nothing
        End Try
    End Sub


    Public Function Image_SaveAsJPG_BitmapImage(ByVal inpBitmap As Bitmap, ByVal jpgQualityPct As Integer, ByRef outJPGbytes As Byte()) As Boolean
        ' GetHbitmap makes a new GDI bitmap owned by the caller, which is why DeleteObject is
        ' called on it at the end.
        Dim myBitmapHandle As IntPtr = inpBitmap.GetHbitmap()
        Dim myBitmapSource As BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(myBitmapHandle, IntPtr.Zero,
                                                                                           System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())

        Dim myJpegEncoder As New JpegBitmapEncoder
        ' The WPF JPEG encoder accepts QualityLevel from 1 to 100 and throws for values outside
        ' that range.
        myJpegEncoder.QualityLevel = jpgQualityPct

        Dim myMemStream As New MemoryStream()
        myJpegEncoder.Frames.Add(BitmapFrame.Create(myBitmapSource))

        myJpegEncoder.Save(myMemStream)

        ' ReDim takes the upper bound, so Length - 1 gives an array of exactly Length bytes.
        ReDim outJPGbytes(myMemStream.Length - 1)
        ' Save leaves the position at the end of the data, so it is rewound before the bytes are
        ' read back.
        myMemStream.Position = 0
        myMemStream.Read(outJPGbytes, 0, outJPGbytes.Length)
        myMemStream.Close() : myMemStream.Dispose()

        DeleteObject(myBitmapHandle)
        Return True
    End Function



    Public Function BitmapImage_FromBytes(ByRef inpBytes As Byte()) As BitmapImage
        Dim myMemStream As MemoryStream = Nothing
        myMemStream = New MemoryStream(inpBytes)
        myMemStream.Position = 0
        ' The stream wraps the same array, so writing the array over itself at position 0 leaves
        ' the content unchanged. Only the rewind that follows matters to the decoder.
        myMemStream.Write(inpBytes, 0, inpBytes.Length)
        myMemStream.Position = 0

        Dim myBitmapImage As New BitmapImage
        myBitmapImage.BeginInit()
        ' OnLoad makes EndInit decode all pixels at once, which is why the stream can be closed
        ' immediately afterwards and the image still works.
        myBitmapImage.CacheOption = BitmapCacheOption.OnLoad

        myBitmapImage.CreateOptions = BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile
        myBitmapImage.StreamSource = myMemStream
        myBitmapImage.EndInit()

        myMemStream.Close() : myMemStream.Dispose()

        Return myBitmapImage
    End Function

    Public Function Bitmap2BitmapImage(ByVal inpBitmap As Bitmap) As BitmapImage
        Dim newMem As MemoryStream
        Dim myBitmapHandle As IntPtr = inpBitmap.GetHbitmap()

        Dim bitmapImage As New BitmapImage
        Dim bitmapSource As System.Windows.Media.Imaging.BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(myBitmapHandle, IntPtr.Zero,
                                                                                                                       System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        Dim bitmapEncoder As New BmpBitmapEncoder

        bitmapEncoder.Frames.Add(BitmapFrame.Create(bitmapSource))

        newMem = New MemoryStream()
        bitmapEncoder.Save(newMem)

        bitmapImage.BeginInit()
        ' The BitmapImage reads from its own copy of the encoded BMP bytes, so closing newMem
        ' below does not affect it.
        bitmapImage.StreamSource = New MemoryStream(newMem.ToArray())
        bitmapImage.EndInit()

        newMem.Close() : newMem.Dispose() : DeleteObject(myBitmapHandle)

        Return bitmapImage
    End Function


    Public Function BitmapImage2BitmapImage_ReSample(ByVal bitmapImage As System.Windows.Media.Imaging.BitmapSource, ByVal outWidth As Integer, ByVal outHeight As Integer) As BitmapSource
        ' Scale factors are ratios of target to source pixel size. Shrinking 200 pixels to 50
        ' gives 0.25.
        Dim scaleX As Double = outWidth / bitmapImage.PixelWidth
        Dim scaleY As Double = outHeight / bitmapImage.PixelHeight

        Dim myTransformedBitmap As New TransformedBitmap()
        myTransformedBitmap.BeginInit()
        myTransformedBitmap.Source = bitmapImage
        myTransformedBitmap.Transform = New System.Windows.Media.ScaleTransform(scaleX, scaleY)
        myTransformedBitmap.EndInit()
        ' The TransformedBitmap keeps a reference to the source and applies the scale when its
        ' pixels are read.
        Return myTransformedBitmap
    End Function


    Public Function BitmapImage2BitmapImage_ChangeFormat(ByVal bitmapImage As System.Windows.Media.Imaging.BitmapSource, destFormat As System.Windows.Media.PixelFormat) As BitmapSource
        Dim myFormatConvertedBitmap As New FormatConvertedBitmap()
        myFormatConvertedBitmap.BeginInit()
        myFormatConvertedBitmap.Source = bitmapImage
        ' FormatConvertedBitmap converts the pixels to destFormat when they are read. The source
        ' itself is not changed.
        myFormatConvertedBitmap.DestinationFormat = destFormat
        myFormatConvertedBitmap.EndInit()

        Return myFormatConvertedBitmap
    End Function

    Public Function BitmapImage2Bitmap(ByVal bitmapImage As System.Windows.Media.Imaging.BitmapImage) As System.Drawing.Bitmap
        Using outStream As New MemoryStream()
            Dim enc As BitmapEncoder = New BmpBitmapEncoder()
            enc.Frames.Add(BitmapFrame.Create(bitmapImage))
            enc.Save(outStream)
            ' A Bitmap built from a stream needs that stream to stay open, so it is copied into
            ' outBitmap before the Using block disposes the stream.
            Dim bitmap As New System.Drawing.Bitmap(outStream)
            Dim outBitmap As Bitmap = New Bitmap(bitmap)
            bitmap.Dispose()
            Return outBitmap
        End Using
    End Function

    Public Function BitmapImage2JPEGbytes(ByVal bitmapImage As BitmapSource, outQualityPct As Integer) As MemoryStream
        Dim myJpegEncoder As New JpegBitmapEncoder
        myJpegEncoder.QualityLevel = outQualityPct

        Dim outJPGstream As MemoryStream = New MemoryStream()
        myJpegEncoder.Frames.Add(BitmapFrame.Create(bitmapImage))

        ' After Save the returned stream is positioned at its end. Callers must rewind it before
        ' reading, as ArrayB_to_JpegBytes does.
        myJpegEncoder.Save(outJPGstream)

        Return outJPGstream
    End Function

    Public Function BitmapImage2PNGbytes(ByVal bitmapImage As BitmapSource) As MemoryStream
        Dim myPngEncoder As New PngBitmapEncoder
        Dim outPNGstream As MemoryStream = New MemoryStream()
        myPngEncoder.Frames.Add(BitmapFrame.Create(bitmapImage))

        ' As with the JPEG helper, the stream is returned unrewound and the caller owns and
        ' disposes it.
        myPngEncoder.Save(outPNGstream)

        Return outPNGstream
    End Function

    ''' <summary>
    ''' A Bitmap-typed variable passed as NewImage selects this overload instead of the Image one.
    ''' </summary>
    Public Sub ArrayB_to_Image(ByRef ByteArr As Byte(), ByRef NewImage As Bitmap, Optional ByVal multipageIndex As Integer = 0)
        Dim ByteStream As MemoryStream = Nothing
        Dim tmpBitmap As Bitmap = Nothing

        Try
            ' A Nothing array throws here. The exception leads to the GDI+ fallback, which also
            ' fails and leaves NewImage as Nothing.
            If ByteArr.Length > 0 Then

                ByteStream = New MemoryStream(ByteArr)
                ByteStream.Position = 0
                ByteStream.Write(ByteArr, 0, ByteArr.Length)
                ByteStream.Position = 0

                Dim myBitmapImage As New BitmapImage
                myBitmapImage.BeginInit()
                ' With CacheOption None, decoding happens from ByteStream on demand, so the stream
                ' stays open until the conversion to a Bitmap is done.
                myBitmapImage.CacheOption = BitmapCacheOption.None
                myBitmapImage.CreateOptions = BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile
                myBitmapImage.StreamSource = ByteStream
                myBitmapImage.EndInit()

                ' The decoder's DPI is captured before conversion and is applied to the resulting
                ' Bitmap twice, at each SetResolution call.
                Dim dx As Single = CSng(myBitmapImage.DpiX)
                Dim dy As Single = CSng(myBitmapImage.DpiY)

                ' BitmapImage2Bitmap re-encodes through an in-memory BMP and returns an
                ' independent GDI+ Bitmap.
                tmpBitmap = BitmapImage2Bitmap(myBitmapImage)
                tmpBitmap.SetResolution(dx, dy)
                ' Clearing StreamSource and freezing detach the WPF image from ByteStream before
                ' that stream is closed.
                myBitmapImage.StreamSource = Nothing
                myBitmapImage.Freeze()
                myBitmapImage = Nothing

                If multipageIndex > 0 Then
                    With tmpBitmap
                        .SelectActiveFrame(FrameDimension.Page, multipageIndex)
                    End With
                End If

                NewImage = tmpBitmap
                NewImage.SetResolution(dx, dy)
                ByteStream.Close() : ByteStream.Dispose()

            Else
                NewImage = Nothing
            End If

        Catch ex As Exception
            If Not IsNothing(ByteStream) Then
                ByteStream.Close() : ByteStream.Dispose()
            End If

            If Not IsNothing(tmpBitmap) Then tmpBitmap.Dispose()
            NewImage = Nothing

            ' Any failure in the WPF path releases what was made so far, sets NewImage to Nothing
            ' and retries with a plain GDI+ decode below.
            GoTo skip2
        End Try

        ' Only the successful WPF path reaches this point. Exiting here keeps it from running the
        ' fallback as well.
        Exit Sub
skip2:

        Try
            ' The GDI+ fallback decodes the same bytes with Image.FromStream and selects the
            ' requested page before the image is copied.
            ByteStream = New MemoryStream(ByteArr)

            Dim tmpImg2 As Image = Image.FromStream(ByteStream)
            If multipageIndex > 0 Then
                tmpImg2.SelectActiveFrame(FrameDimension.Page, multipageIndex)
            End If

            ' The copy makes NewImage independent of tmpImg2 and ByteStream, which are released
            ' right after. If this fallback fails as well, NewImage remains Nothing from the first
            ' Catch.
            NewImage = New Bitmap(tmpImg2)
            tmpImg2.Dispose()
            ByteStream.Close() : ByteStream.Dispose()
        Catch ex As Exception
            If Not IsNothing(ByteStream) Then ByteStream.Dispose()
            If Not IsNothing(tmpBitmap) Then tmpBitmap.Dispose()

        End Try
    End Sub


    Public Sub ArrayB_to_JpegBytes(ByRef ByteArr As Byte(), ByRef retJPGbytes As Byte(),
                                   Optional ByVal multipageIndex As Integer = 0, Optional ByVal jpgQualityPct As Integer = 100)
        ' The result starts as a single zero byte and stays that way when the input is empty or
        ' cannot be decoded.
        ReDim retJPGbytes(0)
        Dim ByteStream As MemoryStream = Nothing

        Try
            If ByteArr.Length > 0 Then

                ByteStream = New MemoryStream(ByteArr)
                ByteStream.Position = 0
                ByteStream.Write(ByteArr, 0, ByteArr.Length)
                ByteStream.Position = 0

                Dim myBitmapImage As New BitmapImage
                myBitmapImage.BeginInit()
                myBitmapImage.CacheOption = BitmapCacheOption.None
                myBitmapImage.CreateOptions = BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile
                myBitmapImage.StreamSource = ByteStream
                myBitmapImage.EndInit()

                Dim dx As Single = CSng(myBitmapImage.DpiX)
                Dim dy As Single = CSng(myBitmapImage.DpiY)

                Dim outJPGstream As New MemoryStream()
                ' The frame is re-encoded from the decoded pixels at jpgQualityPct, which defaults
                ' to 100.
                outJPGstream = BitmapImage2JPEGbytes(myBitmapImage, jpgQualityPct)
                outJPGstream.Position = 0
                ' The exact encoded length is copied out through an upper bound of Length - 1.
                ReDim retJPGbytes(outJPGstream.Length - 1)
                outJPGstream.Read(retJPGbytes, 0, retJPGbytes.Length)
                outJPGstream.Close() : outJPGstream.Dispose()

                ByteStream.Close() : ByteStream.Dispose()

            Else

            End If
        Catch ex As Exception
            If Not IsNothing(ByteStream) Then
                ByteStream.Close() : ByteStream.Dispose()
            End If

        End Try

    End Sub

    Public Sub hDC_DrawImageFile(ByVal hDC As IntPtr, ByRef imageFile As String)
        ' The Bitmap constructor opens the file and holds it until Dispose. Drawing is at the DC
        ' origin at one device pixel per image pixel.
        Dim tmpBitmap As New Bitmap(imageFile)
        hDC_DrawImageObjectUnscaled(hDC, tmpBitmap)
        tmpBitmap.Dispose()
    End Sub


    Public Sub hDC_DrawImageBytes_JPG(ByVal hDC As IntPtr, ByRef imageFileBytes As Byte(),
                                      ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBPP As Integer,
                                      ByVal outXpos As Integer, ByVal outYpos As Integer, ByVal outWidth As Integer, ByVal outHeight As Integer)


        Dim retLng As Integer
        ' The scanline byte count is computed with an alignment argument of 4 and then passed,
        ' together with the height and bit depth, to build the bitmap header in byAryBuf.
        Dim bytesPerScanLine As Integer = Image_GetBytesPerScanLine(jpgWidth, jpgBPP, 4)

        Dim jpgBytesCount As Integer = imageFileBytes.Length()

        Dim byAryBuf(0) As Byte
        DIB_CreateBITMAPINFO(bytesPerScanLine, jpgHeight, jpgBPP, byAryBuf, 0, 0)


        Dim ptrImage As IntPtr
        ' The pixel bytes are copied to unmanaged memory for the GDI call and freed as soon as it
        ' returns.
        ptrImage = Marshal.AllocHGlobal(imageFileBytes.Length)
        Marshal.Copy(imageFileBytes, 0, ptrImage, imageFileBytes.Length)

        ' The whole jpgWidth by jpgHeight source is stretched into the output rectangle at
        ' outXpos,outYpos.
        retLng = StretchDIBits_NoUDT_ByVal(hDC, outXpos, outYpos, outWidth, outHeight,
                                   0, 0, jpgWidth, jpgHeight, ptrImage, byAryBuf, 0, SRCCOPY)

        Marshal.FreeHGlobal(ptrImage)

    End Sub

    Public Sub hDC_DrawImageBytes(ByVal hDC As IntPtr, ByRef imageFileBytes As Byte())
        Dim tmpBitmap As Bitmap = Nothing
        ' If decoding fails, tmpBitmap stays Nothing and hDC_DrawImageObjectUnscaled returns
        ' without drawing.
        ArrayB_to_Image(imageFileBytes, tmpBitmap)

        hDC_DrawImageObjectUnscaled(hDC, tmpBitmap)
        If Not IsNothing(tmpBitmap) Then tmpBitmap.Dispose()
    End Sub

    Public Sub hDC_DrawImageObjectScaled(ByVal hDC As IntPtr, ByVal imgObj As Bitmap,
                                        Optional ByVal posX As Integer = 0, Optional ByVal posY As Integer = 0,
                                        Optional ByVal outWidth As Integer = 0, Optional ByVal outHeight As Integer = 0,
                                        Optional ByVal convertRGBtoCMYK As Boolean = False)
        Dim imgWidth As Integer = imgObj.Width : Dim imgHeight As Integer = imgObj.Height

        ' Only when both sizes are 0 is the natural image size used. If only one is 0, that
        ' dimension is drawn as 0.
        If outWidth = 0 And outHeight = 0 Then outWidth = imgWidth : outHeight = imgHeight

        Dim drawG As Graphics = Graphics.FromHdc(hDC)

        If convertRGBtoCMYK = True Then
            ' The matrix is applied to each pixel by GDI+ while drawing, so imgObj's own pixels
            ' are not modified.
            Dim myColorMatrix As ColorMatrix = Color_GetMatrix_RGBtoCMYK()
            Dim myImageAttributes As New ImageAttributes()
            myImageAttributes.SetColorMatrix(myColorMatrix)

            drawG.DrawImage(imgObj, New Rectangle(posX, posY, outWidth, outHeight), 0, 0, imgObj.Width, imgObj.Height,
                             GraphicsUnit.Pixel, myImageAttributes)

            myImageAttributes.Dispose()

        Else

            ' This path changes imgObj's resolution to the DC's DPI and leaves it that way after
            ' the call.
            imgObj.SetResolution(drawG.DpiX, drawG.DpiY)
            drawG.DrawImage(imgObj, New Rectangle(posX, posY, outWidth, outHeight))
        End If


        drawG.Dispose()

    End Sub

    Private Function Color_GetMatrix_RGBtoCMYK() As ColorMatrix
        ' In GDI+ a ColorMatrix multiplies each pixel as the row vector R, G, B, A, 1. Row n gives
        ' the weights of input channel n in each output column, and the fifth row holds constant
        ' offsets.
        Dim myColorMatrix As New ColorMatrix(New Single()() {
    New Single() {0.92, 0.2, 0.08, 0, 1},
    New Single() {0.04, 0.75, 0.07, 0, 0},
    New Single() {0.04, 0.05, 0.85, 0, 0},
    New Single() {0, 0, 0, 1, 0},
    New Single() {0, 0, 0, 0, 1}
})

        Return myColorMatrix
    End Function


    Public Sub Image_SetPalette_1bit(ByVal imgObj As Image, ByVal color0 As System.Drawing.Color, ByVal color1 As System.Drawing.Color)
        ' Palette returns a copy, so the edited palette must be assigned back for the change to
        ' take effect. An image with fewer than two palette entries throws at SetValue.
        Dim CP As System.Drawing.Imaging.ColorPalette = imgObj.Palette
        CP.Entries.SetValue(color0, 0)
        CP.Entries.SetValue(color1, 1)
        imgObj.Palette = CP
    End Sub

    Public Sub hDC_DrawImageObjectUnscaled(ByVal hDC As IntPtr, ByVal srcImg As Bitmap,
                                        Optional ByVal posX As Integer = 0, Optional ByVal posY As Integer = 0)

        If IsNothing(srcImg) = True Then Exit Sub

        Dim imgWidth As Integer = srcImg.Width
        Dim imgHeight As Integer = srcImg.Height
        Dim outWidth As Integer = 0
        Dim outHeight As Integer = 0

        ' outWidth and outHeight are always 0 here, so the drawn size is always the image's own
        ' pixel size.
        If outWidth = 0 And outHeight = 0 Then outWidth = imgWidth : outHeight = imgHeight

        Dim drawG As Graphics = Graphics.FromHdc(hDC)

        ' DrawImageUnscaled sizes the image from its resolution. Setting it to the DC's DPI makes
        ' one image pixel cover one device pixel, and the original DPI is put back after drawing.
        Dim dpiX As PointF = ImageDPI_Get(srcImg) : ImageDPI_Set(srcImg, drawG.DpiX, drawG.DpiY)
        drawG.DrawImageUnscaled(srcImg, posX, posY, outWidth, outHeight)

        ImageDPI_Set(srcImg, dpiX.X, dpiX.Y)

        drawG.Dispose()

    End Sub

    Public Function hDC_CreateFromImageFile(ByVal imgFileName As String, ByRef retDC As IntPtr, ByRef retDCwidth As Integer,
                                        ByRef retDCheight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer) As Boolean
        ' An empty name returns False with every output zeroed. A missing file throws from the
        ' FileStream constructor instead.
        If imgFileName = "" Then
            retDC = System.IntPtr.Zero : retDCwidth = 0 : retDCheight = 0 : retDPIx = 0 : retDPIy = 0
            Return False
        End If

        Dim fs As FileStream = New FileStream(imgFileName, FileMode.Open, FileAccess.Read, FileShare.Read)

        ' The file is copied into memory in 32000-byte chunks. The loop ends when Read returns 0,
        ' so the file can be closed before decoding.
        Dim ms As MemoryStream = New MemoryStream(fs.Length)
        Dim cnt As Integer = 32000
        Dim b(cnt - 1) As Byte
        Do
            cnt = fs.Read(b, 0, cnt)
            If cnt = 0 Then
                Exit Do
            End If

            ms.Write(b, 0, cnt)
        Loop

        ms.Position = 0
        fs.Close()

        Dim tmpImg As Image = Image.FromStream(ms)

        ' The decoded image is copied to a Bitmap at the same pixel size before it is drawn onto
        ' the new DC.
        Dim tempBitmap As Bitmap = New Bitmap(tmpImg, tmpImg.Width, tmpImg.Height)
        Dim tempG As Graphics = Graphics.FromImage(tempBitmap)

        ' The DC is created at 32 bpp with a white fill, so any transparent areas of the image end
        ' up white.
        retDC = hDC_Create(tmpImg.Width, tmpImg.Height, 32, RGB(255, 255, 255), True)
        retDCwidth = tmpImg.Width : retDCheight = tmpImg.Height
        ' The image resolution is a Single and is rounded to an Integer on assignment.
        retDPIx = tmpImg.HorizontalResolution : retDPIy = tmpImg.VerticalResolution


        Dim drawG As Graphics = Graphics.FromHdc(retDC)
        drawG.DrawImageUnscaled(tempBitmap, 0, 0)

        tempG.Dispose() : tempBitmap.Dispose() : tmpImg.Dispose() : drawG.Dispose() : ms.Close() : ms.Dispose() : fs.Dispose()
        Return True

    End Function


    Public Function hDC_CopySection_GDIplus(ByVal srcDC As IntPtr, ByVal destDC As IntPtr, Optional ByVal srcX1 As Single = 0, Optional ByVal srcY1 As Single = 0,
       Optional ByVal srcX2 As Single = -1, Optional ByVal srcY2 As Single = -1, Optional ByVal destX As Single = 0,
       Optional ByVal destY As Single = 0, Optional ByVal destWidth As Single = -1, Optional ByVal destHeight As Single = -1,
       Optional ByVal pasteTransparent As Boolean = False, Optional ByVal pasteAntiAlias As Boolean = False,
       Optional ByVal rasterOp As Integer = 8913094, Optional ByVal transparentColor As Integer = -1) As Boolean


        ' pasteAntiAlias sets both the DC's stretch mode here and the GDI+ smoothing mode below.
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        Dim rasterOpInt As Integer
        If pasteTransparent = True Then rasterOpInt = rasterOp Else rasterOpInt = SRCCOPY

        Dim srcWidth As Single, srcHeight As Single, srcDCwidth As Integer, srcDCheight As Integer
        ' Defaults take the whole DC. Otherwise the inclusive size comes from Abs, so the ends may
        ' be given in either order: 10 and 4 give a width of 7.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, srcDCwidth, srcDCheight)
            srcWidth = srcDCwidth : srcHeight = srcDCheight
            srcX2 = srcWidth - 1 : srcY2 = srcHeight - 1
        Else
            srcWidth = Abs(srcX2 - srcX1) + 1 : srcHeight = Abs(srcY2 - srcY1) + 1
        End If

        Dim destX2 As Single, destY2 As Single
        Call hDC_SetLowHigh_Single(srcX1, srcX2) : Call hDC_SetLowHigh_Single(srcY1, srcY2)

        ' A destination size of -1 means copying at the source size with no scaling.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth : destHeight = srcHeight : destX2 = destWidth : destY2 = destHeight
        Else
            destX2 = destX + destWidth : destY2 = destY + destHeight
        End If

        Dim destOutWidth As Double : Dim destOutHeight As Double

        If srcWidth <= 0 Or srcHeight <= 0 Then destOutWidth = 1 : destOutHeight = 1 _
            Else destOutWidth = destWidth / srcWidth : destOutHeight = destHeight / srcHeight

        Dim srcHBMP As IntPtr = hDC_GetHBitMap(srcDC)
        Dim destHBMP As IntPtr = hDC_GetHBitMap(destDC)

        Dim srcImage As Bitmap
        ' The source is copied out of the DC's bitmap as a GDI+ Bitmap, so making a colour
        ' transparent does not alter the source DC.
        srcImage = Image.FromHbitmap(srcHBMP)
        ' As in Image_CopyDCsection_GDIplus, transparentColor is an ARGB value; the default -1 is white.
        If pasteTransparent = True Then srcImage.MakeTransparent(Color.FromArgb(transparentColor))

        Dim gPaint As Graphics
        gPaint = System.Drawing.Graphics.FromHdc(destDC)

        gPaint.CompositingMode = Drawing2D.CompositingMode.SourceOver
        gPaint.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

        If pasteAntiAlias = True Then gPaint.SmoothingMode = Drawing2D.SmoothingMode.HighQuality _
            Else gPaint.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed

        ' Bicubic interpolation applies only when the DrawImage branch below scales the source.
        gPaint.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        Dim srcDPI As PointF = ImageDPI_Get(srcImage)
        ImageDPI_Set(srcImage, gPaint.DpiX, gPaint.DpiY)
        ' A same-size copy from the origin uses the unscaled clipped draw. Any offset or size
        ' change uses DrawImage with a pixel source rectangle, which scales into the destination
        ' rectangle.
        If srcWidth = destWidth And srcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            gPaint.DrawImageUnscaledAndClipped(srcImage, New Rectangle(destX, destY, srcWidth, srcHeight))
        Else
            gPaint.DrawImage(srcImage, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        ' The DPI is restored before disposal so the order matches the other helpers. srcImage is
        ' a private copy either way.
        ImageDPI_Set(srcImage, srcDPI.X, srcDPI.Y)

        gPaint.Dispose() : srcImage.Dispose()
        Return True

    End Function

    ''' <summary>
    ''' Follows the same rules as hDC_CopySection_GDIplus, but the source and destination are GDI+
    ''' images, and the destination is drawn into through Graphics.FromImage.
    ''' </summary>
    Public Function Image_CopySection(ByVal srcImg As Image, ByVal destImg As Image, Optional ByVal srcX1 As Single = 0, Optional ByVal srcY1 As Single = 0,
   Optional ByVal srcX2 As Single = -1, Optional ByVal srcY2 As Single = -1, Optional ByVal destX As Single = 0,
   Optional ByVal destY As Single = 0, Optional ByVal destWidth As Single = -1, Optional ByVal destHeight As Single = -1,
   Optional ByVal pasteTransparent As Boolean = False, Optional ByVal pasteAntiAlias As Boolean = False,
   Optional ByVal rasterOp As Integer = 8913094, Optional ByVal transparentColor As Integer = -1) As Boolean

        Dim rasterOpInt As Integer
        If pasteTransparent = True Then rasterOpInt = rasterOp Else rasterOpInt = SRCCOPY

        Dim srcWidth As Single, srcHeight As Single, srcImgWidth As Integer, srcImgHeight As Integer
        ' As in the DC version, -1 selects the full source image, and explicit ends give an
        ' inclusive size regardless of their order.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call Image_GetDimensions(srcImg, srcImgWidth, srcImgHeight)
            srcWidth = srcImgWidth : srcHeight = srcImgHeight
            srcX2 = srcWidth - 1 : srcY2 = srcHeight - 1
        Else
            srcWidth = Abs(srcX2 - srcX1) + 1 : srcHeight = Abs(srcY2 - srcY1) + 1
        End If

        Dim destX2 As Single, destY2 As Single
        Call hDC_SetLowHigh_Single(srcX1, srcX2) : Call hDC_SetLowHigh_Single(srcY1, srcY2)

        ' A -1 destination size keeps the source size, which makes the unscaled path below
        ' possible when copying from the origin.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth : destHeight = srcHeight : destX2 = destWidth : destY2 = destHeight
        Else
            destX2 = destX + destWidth : destY2 = destY + destHeight
        End If

        Dim destOutWidth As Double : Dim destOutHeight As Double

        If srcWidth <= 0 Or srcHeight <= 0 Then destOutWidth = 1 : destOutHeight = 1 _
            Else destOutWidth = destWidth / srcWidth : destOutHeight = destHeight / srcHeight

        Dim gPaint As Graphics
        gPaint = System.Drawing.Graphics.FromImage(destImg)

        gPaint.CompositingMode = Drawing2D.CompositingMode.SourceOver
        ' This copy favours speed in compositing and uses High rather than HighQualityBicubic
        ' interpolation.
        gPaint.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed

        If pasteAntiAlias = True Then gPaint.SmoothingMode = Drawing2D.SmoothingMode.HighQuality _
            Else gPaint.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed

        gPaint.InterpolationMode = Drawing2D.InterpolationMode.High

        Dim srcDPI As PointF = ImageDPI_Get(srcImg)
        ' The pixels of transparentColor are made transparent in a copy, so srcImg stays as it is.
        If pasteTransparent = True Then srcImg = New Bitmap(srcImg) : CType(srcImg, Bitmap).MakeTransparent(Color.FromArgb(transparentColor))
        ImageDPI_Set(srcImg, gPaint.DpiX, gPaint.DpiY)
        ' Same branch as the DC version: an identical size at the source origin draws unscaled and
        ' clipped, and anything else is scaled by DrawImage.
        If srcWidth = destWidth And srcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            gPaint.DrawImageUnscaledAndClipped(srcImg, New Rectangle(destX, destY, srcWidth, srcHeight))
        Else
            gPaint.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        ' The resolution is restored on whichever image was drawn. When pasteTransparent made a
        ' copy, the caller's srcImg is not the one changed here.
        ImageDPI_Set(srcImg, srcDPI.X, srcDPI.Y)

        gPaint.Dispose()

        Return True
    End Function

End Module
