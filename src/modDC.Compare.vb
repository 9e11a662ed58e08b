' Compares two same-size images pixel by pixel, counts the differing pixels outside the ignore
' rectangles, and can build a picture that marks each difference. The sources can be device
' contexts, GDI+ Images or raw byte or Int32 buffers. The public wrappers check for null and for
' equal size, then pull pixel buffers through hDC_GetImageBytes, Image_GetBytes or
' Image_GetBytes_AsINTs, and pass them to ImageBytes_Compare_GetComparedImage or
' ImageINTs_Compare_GetComparedImage. Each highlight picture has two layers: a white sheet with a
' filled circle at each counted difference, and a per-pixel mask drawn over it. The match
' percentage treats every skipped pixel as a match. The module also has a first-difference finder,
' a byte-array equality test, a 24-bit mask applier and a WPF pixel copier.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Module modDC
    ''' <summary>
    ''' GDI raster operation that ANDs source with destination; passed to
    ''' Image_CopyDCsection_GDIplus in hDC_ApplyTransparencyMask24.
    ''' </summary>
    Private Const SRCAND As Int32 = &H8800C6
    ''' <summary>
    ''' Used here only as the byte-length threshold in ArrayB_Compare.
    ''' </summary>
    Private Const FW_NORMAL As Int32 = 400

    ''' <summary>
    ''' Reads both DCs as 3 bytes per pixel and counts each differing pixel, unless an ignore
    ''' rectangle contains it or the tolerance check returns 0. Returns True only when no pixel was
    ''' counted. On null handles or a size mismatch it returns False and leaves both out parameters
    ''' as they were.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, ByVal tolerance_XYpixels As Int32, ByVal tolerance_ColorPct As Double) As Boolean
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        Call hDC_GetDimensions(img1DC, img1Width, img1Height)
        Call hDC_GetDimensions(img2DC, img2Width, img2Height)
        ' Both buffers are walked with one x/y loop, so equal dimensions are required; the two
        ' strides may still differ.
        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False
        If Not (IsNothing(retComparedImage)) Then
        End If
        ' Cleared before the comparison so that no image passed in by the caller survives into the
        ' result.
        retComparedImage = Nothing

        Dim img1Bytes(0) As Byte
        Dim img1StrideBytes As Int32
        ' Gives the pixel bytes and the signed row stride; the loops below step rows by its
        ' absolute value.
        Call hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        Dim img1StrideBytesABS As Int32 = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Byte
        Dim img2StrideBytes As Int32
        Call hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        Dim img2StrideBytesABS As Int32 = Abs(img2StrideBytes)

        Dim i1 As Int32 = 0
        Dim i2 As Int32 = 0
        Dim y1 As Int32 = 0
        Dim y2 As Int32 = 0
        ' Pixels are always read as 3 bytes (B, G, R) whatever imgPixelFormat is; the format only
        ' shapes the buffer that hDC_GetImageBytes returns.
        Dim bytesPerPxl As Int32 = 3
        Dim bitsPerPxl As Int32 = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim x As Int32 = 0
        Dim y As Int32
        Dim imgPixels1() As Byte
        Dim imgPixels2() As Byte
        Dim isMatch As Boolean = True

        ' A zero or negative radius falls back to 20 pixels.
        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20

        Dim compColorSum As Int32
        ' Turns a percentage into a 0–256 scale for the tolerance helper, e.g. 10% gives 25.6,
        ' which CInt rounds to 26; 0% gives 0, and with no XY tolerance that skips the helper.
        Dim compColorSumPct As Int32 = CInt((tolerance_ColorPct * 256) / 100)
        Dim compColorVAL As Int32 = 0

        Dim compareWidth As Double = 1

        ' compareWidth is 1, so the sheet has the source's exact size and pixel coordinates map
        ' 1:1.
        Dim cmpImgW As Int32 = CInt(img1Width * compareWidth)
        Dim cmpImgH As Int32 = CInt(img1Height * compareWidth)
        ' The white sheet that receives the circles and then the mask; it becomes
        ' retComparedImage.
        Dim highlightImg As New Bitmap(cmpImgW, cmpImgH, PixelFormat.Format32bppArgb)

        Dim gHxx As Graphics = Graphics.FromImage(highlightImg)
        Dim gBrush As New SolidBrush(highlightColor)
        Dim rectFillRect As New RectangleF
        ' Despite its name this equals the full radius, so each circle's box has side 2 × radius.
        Dim highlightRadiusHalf As Int32 = CInt(highlightRadiusPixels * compareWidth)

        ' Opaque white background, so areas with no circle stay white.
        gHxx.Clear(Color.FromArgb(255, 255, 255, 255))

        Dim maskImg As New Bitmap(img1Width, img1Height, PixelFormat.Format32bppArgb)
        maskImg.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
        Dim maskG As Graphics = Graphics.FromImage(maskImg)
        Dim maskBytes(0) As Byte

        Dim maskWidthBytes As Int32

        ' Gets the blank mask's 32-bit BGRA buffer and stride; the loop writes into maskBytes, and
        ' Image_PutBytes copies it back later.
        Call Image_GetBytes(maskImg, maskBytes, PixelFormat.Format32bppArgb, maskWidthBytes)
        Dim maskWidthBytesABS As Int32 = Abs(maskWidthBytes)

        Dim jj As Int32 = 0
        Dim j1 As Int32 = 0

        maskG.Clear(Color.FromArgb(0, 0, 0, 0))
        Dim hDCm As IntPtr = maskG.GetHdc


        Dim compBytes1_PXL32 As UInt32
        Dim compBytes2_PXL32 As UInt32

        Dim compImgBytes1_24() As Byte = {0, 0, 0, 0}
        Dim maskPxlColor As Int32

        Dim nonMatchCount As Int32 = 0
        Dim rectChkIdx As Int32 = 0

        Dim isChkMatchNoDisplay As Boolean = False

        ' y1/y2/jj hold each row's start offset in the three buffers, and i1/i2/j1 step 3, 3 and 4
        ' bytes across the row. Row padding is skipped this way: a 10-pixel 24-bit row has 30
        ' pixel bytes but may have a 32-byte stride.
        For y = 0 To img1Height - 1
            i1 = y1
            i2 = y2
            j1 = jj
            For x = 0 To img1Width - 1
                compBytes1_PXL32 = 0 : compBytes2_PXL32 = 0
                ' The 4-byte scratch buffer's last byte stays 0, so ToUInt32 gives B + G·256 +
                ' R·65536. White (255,255,255) gives 16777215, the value tested below.
                Array.Copy(img1Bytes, i1, compImgBytes1_24, 0, bytesPerPxl)
                compBytes1_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)
                Array.Copy(img2Bytes, i2, compImgBytes1_24, 0, bytesPerPxl)
                compBytes2_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)

                isChkMatchNoDisplay = False

                ' The ignore check and the tolerance check can each only set the flag to True, so
                ' their order does not change the result.
                If compBytes1_PXL32 <> compBytes2_PXL32 Then
                    For rectChkIdx = 0 To rectCount - 1
                        If rectsIgnoreAreas(rectChkIdx).Contains(x, y) Then
                            isChkMatchNoDisplay = True
                            Exit For
                        End If
                    Next
                    ' A return of 0 from the helper means the pixel matches within the allowed
                    ' neighbourhood or colour distance.
                    If tolerance_XYpixels > 0 OrElse compColorSumPct > 0 Then
                        compColorVAL = hdc_Compare_GetComparedImage_ComparePixelWithTolerance(img1Bytes, img2Bytes, img1StrideBytesABS, img2StrideBytesABS, x, y, img1Width, img1Height, compColorSumPct, tolerance_XYpixels)
                        If compColorVAL = 0 Then isChkMatchNoDisplay = True
                    End If
                End If

                If compBytes1_PXL32 <> compBytes2_PXL32 AndAlso Not (isChkMatchNoDisplay) Then
                    ' E.g. radius 20 at pixel (50,30) fills the ellipse in box (30,10,40,40), so
                    ' marks near an edge are clipped by the bitmap.
                    rectFillRect = New RectangleF(CInt(x * compareWidth) - highlightRadiusHalf, CInt(y * compareWidth) - highlightRadiusHalf, highlightRadiusHalf * 2, highlightRadiusHalf * 2)
                    gHxx.FillEllipse(gBrush, rectFillRect)
                    isMatch = False
                    nonMatchCount += 1

                    'Special case
                    If compBytes1_PXL32 = 16777215 Then
                        ' Opaque mask colours: green where the first image is white, red where
                        ' only the second is, else the second image's own colour.
                        maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 255 : maskBytes(j1 + 2) = 0
                    ElseIf compBytes2_PXL32 = 16777215 Then
                        maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 0 : maskBytes(j1 + 2) = 255
                    Else
                        maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = img2Bytes(i2 + 0) : maskBytes(j1 + 1) = img2Bytes(i2 + 1) : maskBytes(j1 + 2) = img2Bytes(i2 + 2)
                    End If
                Else
                    ' Matching and excused pixels become an opaque grey taken from the second
                    ' image's green byte, and transparent where the first image is white.
                    maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = img2Bytes(i2 + 1) : maskBytes(j1 + 1) = img2Bytes(i2 + 1) : maskBytes(j1 + 2) = img2Bytes(i2 + 1)
                    If compBytes1_PXL32 = 16777215 Then maskBytes(j1 + 3) = 0
                End If
                ' The mask is 4 bytes per pixel, against 3 in the sources.
                i1 += bytesPerPxl : i2 += bytesPerPxl : j1 += 4
            Next
            ' Rows start at absolute stride offsets, so a bottom-up (negative) stride is still
            ' read in buffer order.
            y1 += img1StrideBytesABS
            y2 += img2StrideBytesABS
            jj += maskWidthBytesABS
        Next

        gBrush.Dispose()

        maskG.ReleaseHdc(hDCm)
        maskG.Dispose()
        ' Writes the edited mask bytes back into maskImg so DrawImage below shows them.
        Call Image_PutBytes(maskImg, maskBytes)


        ' Every mask pixel ends up opaque unless it matched where the first image is white, so
        ' circles only show through at those transparent points.
        gHxx.DrawImage(maskImg, 0, 0, cmpImgW, cmpImgH)
        gHxx.Dispose()
        maskImg.Dispose()

        retComparedImage = highlightImg

        ' Ignored and tolerated pixels count as matches. A 0×0 image gives 0/0, which yields NaN
        ' as a Double.
        Dim pixelsChecked As Int32 = img1Width * img1Height
        Dim pixelsMatch As Int32 = pixelsChecked - nonMatchCount
        ' E.g. 10,000 pixels with 250 counted gives 9750 / 10000 × 100 = 97.5.
        Dim pctMatch As Double = (pixelsMatch / pixelsChecked) * 100
        retMatchedPct = pctMatch
        ' Unlike the sibling functions, this result is the flag and not a test of the percentage.
        Return isMatch
    End Function
    ''' <summary>
    ''' Byte-for-byte equality: arrays of different lengths are unequal, and a Nothing array raises
    ''' NullReferenceException at .Length.
    ''' </summary>
    Public Function ArrayB_Compare(ByRef array1Bytes() As Byte, ByRef array2Bytes() As Byte) As Boolean
        Dim retcmp As Int32
        If array2Bytes.Length <> array1Bytes.Length Then Return False
        ' Arrays under 400 bytes are compared in a managed loop that stops at the first
        ' difference; longer ones go to memcmp.
        If array1Bytes.Length < FW_NORMAL Then
            Dim i As Int32
            For i = 0 To (array1Bytes.Length - 1)
                If array1Bytes(i) <> array2Bytes(i) Then Return False
            Next
            Return True
        Else
            ' memcmp returns 0 only when all Length bytes are equal.
            retcmp = memcmp(array1Bytes, array2Bytes, CType(array1Bytes.Length, UIntPtr))
        End If
        Return (retcmp = 0)
    End Function
    ''' <summary>
    ''' Compares two Int32-per-pixel buffers that share one width, height and byte stride, and draws
    ''' highlights through GDI calls on the sheet's HDC. Whole Int32 values are compared, so every
    ''' byte of each pixel takes part. Returns True only when the percentage is exactly 100.
    ''' </summary>
    Public Function ImageINTs_Compare_GetComparedImage(ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByVal imgStrideABS As Int32, ByRef img1Bytes() As Int32, ByRef img2Bytes() As Int32, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, Optional ByVal returnNothingIfMatch100pct As Boolean = True) As Boolean
        ' The byte stride becomes a stride in Int32 elements, e.g. 400 bytes gives 100, since
        ' i1/i2 index Int32 arrays.
        imgStrideABS = imgStrideABS \ 4
        Dim i1 As Int32 = 0
        Dim i2 As Int32 = 0
        Dim y1 As Int32 = 0
        Dim y2 As Int32 = 0
        Dim bytesPerPxl As Int32 = 1
        Dim x As Int32
        Dim y As Int32
        Dim isMatch As Boolean = True

        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20

        Dim cmpWidth As Int32 = imgWidth
        Dim cmpHeight As Int32 = imgHeight

        ' A 24-bit sheet cleared to white; GDI draws the circles onto it through hDCx.
        Dim hBMP As New Bitmap(cmpWidth, cmpHeight, PixelFormat.Format24bppRgb)
        Dim hGxx As Graphics = Graphics.FromImage(hBMP)
        hGxx.Clear(Color.FromArgb(255, 255, 255, 255))

        ' While this HDC is held the Graphics object cannot be used, so ReleaseHdc must come
        ' before DrawImage.
        Dim hDCx As IntPtr = hGxx.GetHdc
        ' RGB packs the colour as R + G·256 + B·65536, the layout GDI brush and pen functions
        ' take.
        Dim hBrush As IntPtr = hBrush_CreateSolidBrush(RGB(highlightColor.R, highlightColor.G, highlightColor.B))
        Dim hPen As IntPtr = hPen_Create(1, RGB(highlightColor.R, highlightColor.G, highlightColor.B), 0)

        Dim rect1(0) As Byte
        UDT_InitRECT(rect1)
        Dim highlightRadiusHalf As Int32 = highlightRadiusPixels


        Dim maskImg As New Bitmap(imgWidth, imgHeight, PixelFormat.Format32bppArgb)
        maskImg.MakeTransparent()
        Dim maskG As Graphics = Graphics.FromImage(maskImg)
        Dim maskBytes(0) As Byte
        ' Mask stride from width at 32 bits with 4-byte alignment, so it is width × 4; the ReDim
        ' gives one spare byte past stride × height.
        Dim maskWidthBytes As Int32 = Image_GetBytesPerScanLine(imgWidth, 32, 4)
        ReDim maskBytes(maskWidthBytes * imgHeight)
        Dim maskWidthBytesABS As Int32 = Abs(maskWidthBytes)
        Dim jj As Int32 = 0
        Dim j1 As Int32 = 0

        Dim hDCm As IntPtr = maskG.GetHdc


        Dim compBytes1_PXL32 As Int32
        Dim compBytes2_PXL32 As Int32

        Dim compImgBytes1_24() As Byte = {0, 0, 0, 0}
        Dim maskPxlColor As Int32

        Dim nonMatchCount As Int32 = 0
        Dim rectChkIdx As Int32 = 0

        Dim isChkMatchNoDisplay As Boolean = False

        ' Mask pixels here are partly transparent, so the sheet and its circles show through every
        ' mask pixel.
        Dim maskAlpha As Byte = 140

        Dim ptNoData As New Point(-100, -100)
        Dim hasNoDataColor As Boolean = False

        Dim colorNoData As Byte = 127

        ' Adds five zeroed elements to each array; as the parameters are ByRef, the caller's
        ' arrays grow too.
        ReDim Preserve img1Bytes(img1Bytes.Length + 4)
        ReDim Preserve img2Bytes(img2Bytes.Length + 4)
        Dim pxlCMP(3) As Byte
        Dim pxlCMPz As Int32
        For y = 0 To imgHeight - 1
            i1 = y1
            i2 = y2
            j1 = jj
            For x = 0 To imgWidth - 1

                ' One Int32 per pixel, so bytesPerPxl is 1 and i1/i2 step by whole elements.
                compBytes1_PXL32 = img1Bytes(i1)
                compBytes2_PXL32 = img2Bytes(i2)

                If compBytes1_PXL32 <> compBytes2_PXL32 Then
                    isChkMatchNoDisplay = False
                    For rectChkIdx = 0 To rectCount - 1
                        If rectsIgnoreAreas(rectChkIdx).Contains(x, y) Then
                            isChkMatchNoDisplay = True
                            Exit For
                        End If
                    Next
                    If Not (isChkMatchNoDisplay) Then
                        ' Circle centred on (x, y) with radius highlightRadiusPixels, drawn with
                        ' the GDI brush and pen.
                        hDC_DrawCircle_WithBrushAndPen(hDCx, hBrush, hPen, x, y, highlightRadiusHalf)
                        isMatch = False
                        nonMatchCount += 1

                        ' Blue where the first image is white or the second is black; red where
                        ' the second is white or the first is black; else the second image's
                        ' colour.
                        If compBytes1_PXL32 = 16777215 OrElse compBytes2_PXL32 = 0 Then
                            maskBytes(j1 + 3) = maskAlpha : maskBytes(j1 + 0) = 255 : maskBytes(j1 + 1) = 0 : maskBytes(j1 + 2) = 0
                        ElseIf compBytes2_PXL32 = 16777215 OrElse compBytes1_PXL32 = 0 Then
                            maskBytes(j1 + 3) = maskAlpha : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 0 : maskBytes(j1 + 2) = 255
                        Else
                            ' GetBytes is little-endian, so bytes 0, 1 and 2 are the low three
                            ' bytes of the Int32, written as the mask's B, G, R.
                            pxlCMP = BitConverter.GetBytes(img2Bytes(i2))
                            maskBytes(j1 + 3) = maskAlpha
                            maskBytes(j1 + 0) = pxlCMP(0)
                            maskBytes(j1 + 1) = pxlCMP(1)
                            maskBytes(j1 + 2) = pxlCMP(2)

                        End If
                    End If
                Else
                    ' Equal pixels: transparent if white, otherwise grey from byte 1 of the second
                    ' image's value, at the shared alpha.
                    If compBytes1_PXL32 = 16777215 Then ' white
                        maskBytes(j1 + 3) = 0
                    Else ' gray
                        pxlCMP = BitConverter.GetBytes(img2Bytes(i2))
                        colorNoData = pxlCMP(1)
                        maskBytes(j1 + 3) = maskAlpha
                        maskBytes(j1 + 0) = colorNoData
                        maskBytes(j1 + 1) = colorNoData
                        maskBytes(j1 + 2) = colorNoData
                    End If
                End If
                i1 += bytesPerPxl : i2 += bytesPerPxl : j1 += 4
            Next
            y1 += imgStrideABS
            y2 += imgStrideABS
            jj += maskWidthBytesABS
        Next
        ' Releases the GDI brush and pen and both HDCs before any GDI+ call on these Graphics
        ' objects.
        Call hBrush_Destroy(hBrush) : Call hPen_Destroy(hPen)
        hGxx.ReleaseHdc(hDCx)
        maskG.ReleaseHdc(hDCm) : maskG.Dispose()

        Dim pixelsChecked As Int32 = imgWidth * imgHeight
        Dim pixelsMatch As Int32 = pixelsChecked - nonMatchCount
        Dim pctMatch As Double = (pixelsMatch / pixelsChecked) * 100
        retMatchedPct = pctMatch

        ' The mask is only applied when an image is wanted; with a full match and
        ' returnNothingIfMatch100pct set, the sheet is disposed and retComparedImage keeps its
        ' incoming value.
        If returnNothingIfMatch100pct = False Or retMatchedPct < 100 Then
            Call Image_PutBytes(maskImg, maskBytes)

            hGxx.DrawImage(maskImg, 0, 0, cmpWidth, cmpHeight)
            hGxx.Dispose()
            retComparedImage = hBMP
        Else
            hGxx.Dispose()
            hBMP.Dispose()
        End If
        maskImg.Dispose()
        ' Exact comparison is sound here: with no counted pixel the quotient is exactly 1, so the
        ' percentage is exactly 100.
        Return (retMatchedPct = 100)
    End Function
    ''' <summary>
    ''' Byte-array form of ImageINTs_Compare_GetComparedImage. Both arrays are walked 3 bytes per
    ''' pixel (B, G, R) with the one stride given. A differing pixel is not counted when it lies in
    ''' an ignore rectangle, when it is white in either image and compareWhitePixels is off, when
    ''' it is grey (R = G = B, neither black nor white) in either image and compareGrayPixels is
    ''' off, or when hdc_Compare_GetComparedImage_ComparePixelWithTolerance lets it pass. Unless
    ''' getPctOnly is set, the highlight sheet is built as hdc_Compare_GetComparedImage builds it,
    ''' with GDI+ only. Returns True only when no pixel was flagged.
    ''' </summary>
    Public Function ImageBytes_Compare_GetComparedImage(ByVal imgWidth As Int32, ByVal imgHeight As Int32, ByVal imgStrideABS As Int32, ByRef img1Bytes() As Byte, ByRef img2Bytes() As Byte, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, ByVal returnNothingIfMatch100pct As Boolean, ByVal tolerance_XYpixels As Int32, ByVal tolerance_ColorPct As Double, ByVal compareWhitePixels As Boolean, ByVal compareGrayPixels As Boolean, ByVal getPctOnly As Boolean) As Boolean
        Dim i1 As Int32 = 0
        Dim y1 As Int32 = 0
        Dim bytesPerPxl As Int32 = 3
        Dim x As Int32
        Dim y As Int32

        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20

        ' Same scale as in hdc_Compare_GetComparedImage: e.g. 5% gives 12.8, which CInt rounds to
        ' 13.
        Dim compColorSumPct As Int32 = CInt((tolerance_ColorPct * 256) / 100)
        Dim compColorVAL As Int32 = 0

        ' The sheet and the mask are made only when an image is wanted.
        Dim highlightImg As Bitmap = Nothing
        Dim gHxx As Graphics = Nothing
        Dim gBrush As SolidBrush = Nothing
        Dim rectFillRect As New RectangleF
        Dim maskImg As Bitmap = Nothing
        Dim maskBytes(0) As Byte
        Dim maskWidthBytes As Int32 = 0
        Dim maskWidthBytesABS As Int32 = 0
        Dim jj As Int32 = 0
        Dim j1 As Int32 = 0
        ' With getPctOnly set, maskWidthBytesABS stays 0 and jj/j1 never advance, which is
        ' harmless because maskBytes is never touched then.
        If Not (getPctOnly) Then
            highlightImg = New Bitmap(imgWidth, imgHeight, PixelFormat.Format32bppArgb)
            gHxx = Graphics.FromImage(highlightImg)
            gHxx.Clear(Color.FromArgb(255, 255, 255, 255))
            gBrush = New SolidBrush(highlightColor)

            maskImg = New Bitmap(imgWidth, imgHeight, PixelFormat.Format32bppArgb)
            ' Gives the blank mask's bytes and stride; alpha starts at 0, but the loop sets every
            ' pixel's alpha.
            Call Image_GetBytes(maskImg, maskBytes, PixelFormat.Format32bppArgb, maskWidthBytes)
            maskWidthBytesABS = Abs(maskWidthBytes)
        End If

        Dim compBytes1_PXL32 As UInt32
        Dim compBytes2_PXL32 As UInt32
        Dim compImgBytes1_24() As Byte = {0, 0, 0, 0}

        Dim nonMatchCount As Int32 = 0
        Dim rectChkIdx As Int32 = 0

        Dim isChkMatchNoDisplay As Boolean = False

        For y = 0 To imgHeight - 1
            i1 = y1
            j1 = jj
            For x = 0 To imgWidth - 1
                ' A single offset i1 indexes both buffers, so they must share the stride in
                ' imgStrideABS; the wrappers pass the first image's stride.
                Array.Copy(img1Bytes, i1, compImgBytes1_24, 0, bytesPerPxl)
                compBytes1_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)
                Array.Copy(img2Bytes, i1, compImgBytes1_24, 0, bytesPerPxl)
                compBytes2_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)

                isChkMatchNoDisplay = False

                ' Pixels that are equal in their three colour bytes skip all the excuse checks.
                If compBytes1_PXL32 <> compBytes2_PXL32 Then
                    For rectChkIdx = 0 To rectCount - 1
                        If rectsIgnoreAreas(rectChkIdx).Contains(x, y) Then
                            isChkMatchNoDisplay = True
                            Exit For
                        End If
                    Next
                    ' With compareWhitePixels off, a difference where either side is pure white is
                    ' not counted.
                    If Not (compareWhitePixels) AndAlso (compBytes1_PXL32 = 16777215 OrElse compBytes2_PXL32 = 16777215) Then
                        isChkMatchNoDisplay = True
                    End If
                    If Not (compareGrayPixels) Then
                        ' Grey means B = G = R while not 0 and not 16777215, so black and white
                        ' still take part when compareGrayPixels is off.
                        If img1Bytes(i1) = img1Bytes(i1 + 1) AndAlso img1Bytes(i1) = img1Bytes(i1 + 2) AndAlso compBytes1_PXL32 <> 0 AndAlso compBytes1_PXL32 <> 16777215 Then isChkMatchNoDisplay = True
                        If img2Bytes(i1) = img2Bytes(i1 + 1) AndAlso img2Bytes(i1) = img2Bytes(i1 + 2) AndAlso compBytes2_PXL32 <> 0 AndAlso compBytes2_PXL32 <> 16777215 Then isChkMatchNoDisplay = True
                    End If
                    ' As in hdc_Compare_GetComparedImage, a result of 0 counts the pixel as
                    ' matching.
                    If Not (isChkMatchNoDisplay) AndAlso (tolerance_XYpixels > 0 OrElse compColorSumPct > 0) Then
                        compColorVAL = hdc_Compare_GetComparedImage_ComparePixelWithTolerance(img1Bytes, img2Bytes, imgStrideABS, imgStrideABS, x, y, imgWidth, imgHeight, compColorSumPct, tolerance_XYpixels)
                        If compColorVAL = 0 Then isChkMatchNoDisplay = True
                    End If
                End If

                ' nonMatchCount rises even when getPctOnly is set, so the percentage is the same
                ' in both modes.
                If compBytes1_PXL32 <> compBytes2_PXL32 AndAlso Not (isChkMatchNoDisplay) Then
                    nonMatchCount += 1
                    If Not (getPctOnly) Then
                        ' Box of side 2 × radius around the pixel, e.g. radius 20 at (5,5) gives
                        ' (-15,-15,40,40), clipped by the sheet.
                        rectFillRect = New RectangleF(x - highlightRadiusPixels, y - highlightRadiusPixels, highlightRadiusPixels * 2, highlightRadiusPixels * 2)
                        gHxx.FillEllipse(gBrush, rectFillRect)

                        ' Mask bytes run B, G, R, A: green where only the first image is white,
                        ' red where only the second is, else the second image's colour.
                        If compBytes1_PXL32 = 16777215 Then
                            maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 255 : maskBytes(j1 + 2) = 0
                        ElseIf compBytes2_PXL32 = 16777215 Then
                            maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 0 : maskBytes(j1 + 2) = 255
                        Else
                            maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = img2Bytes(i1 + 0) : maskBytes(j1 + 1) = img2Bytes(i1 + 1) : maskBytes(j1 + 2) = img2Bytes(i1 + 2)
                        End If
                    End If
                ElseIf Not (getPctOnly) Then
                    ' Matching or excused pixels: opaque grey from the second image's G byte,
                    ' transparent where the first image is white.
                    maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = img2Bytes(i1 + 1) : maskBytes(j1 + 1) = img2Bytes(i1 + 1) : maskBytes(j1 + 2) = img2Bytes(i1 + 1)
                    If compBytes1_PXL32 = 16777215 Then maskBytes(j1 + 3) = 0
                End If
                ' Source offsets step 3 bytes and mask offsets 4, with rows restarted from y1 and
                ' jj.
                i1 += bytesPerPxl : j1 += 4
            Next
            y1 += imgStrideABS
            jj += maskWidthBytesABS
        Next

        ' Pixels skipped above count as matches, as in the sibling functions.
        Dim pixelsChecked As Int32 = imgWidth * imgHeight
        Dim pixelsMatch As Int32 = pixelsChecked - nonMatchCount
        Dim pctMatch As Double = (pixelsMatch / pixelsChecked) * 100
        retMatchedPct = pctMatch

        If Not (getPctOnly) Then
            gBrush.Dispose()
            ' As in ImageINTs_Compare_GetComparedImage, retComparedImage is left as passed when
            ' every pixel matched and returnNothingIfMatch100pct is set.
            If returnNothingIfMatch100pct = False Or retMatchedPct < 100 Then
                ' maskBytes must be written back before DrawImage reads maskImg.
                Call Image_PutBytes(maskImg, maskBytes)
                gHxx.DrawImage(maskImg, 0, 0, imgWidth, imgHeight)
                retComparedImage = highlightImg
            Else
                highlightImg.Dispose()
            End If
            gHxx.Dispose()
            maskImg.Dispose()
        End If
        Return (retMatchedPct = 100)
    End Function
    ''' <summary>
    ''' Checks both Images for Nothing and equal size, returning False without touching the out
    ''' parameters if either check fails. It then reads each image as Int32 pixels and hands them to
    ''' ImageINTs_Compare_GetComparedImage.
    ''' </summary>
    Public Function Image_Compare_GetComparedImage_INT32(ByVal img1DC As Image, ByVal img2DC As Image, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, Optional ByVal returnNothingIfMatch100pct As Boolean = True) As Boolean
        If IsNothing(img1DC) OrElse IsNothing(img2DC) Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        img1Width = img1DC.Width
        img1Height = img1DC.Height
        img2Width = img2DC.Width
        img2Height = img2DC.Height
        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False
        If Not (IsNothing(retComparedImage)) Then
        End If
        ' Set to Nothing here because on a full match the callee leaves retComparedImage as it
        ' found it.
        retComparedImage = Nothing

        Dim img1Bytes(0) As Int32
        Dim img1StrideBytes As Int32
        Call Image_GetBytes_AsINTs(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        Dim img1StrideBytesABS As Int32 = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Int32
        Dim img2StrideBytes As Int32
        Call Image_GetBytes_AsINTs(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        Dim img2StrideBytesABS As Int32 = Abs(img2StrideBytes)

        ' Only the first image's stride is passed; the callee indexes both arrays with it.
        Return ImageINTs_Compare_GetComparedImage(img1Width, img1Height, img1StrideBytesABS, img1Bytes, img2Bytes, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct)
    End Function
    ''' <summary>
    ''' Image-based entry to the byte comparer. It offers white-pixel and grey-pixel skipping and a
    ''' percentage-only mode, and the flags default to comparing everything and building the image.
    ''' </summary>
    Public Function Image_Compare_GetComparedImage(ByVal img1DC As Image, ByVal img2DC As Image, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, ByVal returnNothingIfMatch100pct As Boolean, ByVal tolerance_XYpixels As Int32, ByVal tolerance_ColorPct As Double, Optional ByVal compareWhitePixels As Boolean = True, Optional ByVal compareGrayPixels As Boolean = True, Optional ByVal getPctOnly As Boolean = False) As Boolean
        If IsNothing(img1DC) OrElse IsNothing(img2DC) Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        img1Width = img1DC.Width
        img1Height = img1DC.Height
        img2Width = img2DC.Width
        img2Height = img2DC.Height

        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False
        If Not (IsNothing(retComparedImage)) Then
        End If
        retComparedImage = Nothing

        Dim img1Bytes(0) As Byte
        Dim img1StrideBytes As Int32
        ' Both images are read in the caller's imgPixelFormat, while the comparer always steps 3
        ' bytes per pixel.
        Call Image_GetBytes(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        Dim img1StrideBytesABS As Int32 = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Byte
        Dim img2StrideBytes As Int32
        Call Image_GetBytes(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        Dim img2StrideBytesABS As Int32 = Abs(img2StrideBytes)

        ' The second stride is not passed; ImageBytes_Compare_GetComparedImage assumes it equals
        ' the first.
        Return ImageBytes_Compare_GetComparedImage(img1Width, img1Height, img1StrideBytesABS, img1Bytes, img2Bytes, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct, tolerance_XYpixels, tolerance_ColorPct, compareWhitePixels, compareGrayPixels, getPctOnly)


    End Function

    ''' <summary>
    ''' DC-based entry to ImageBytes_Compare_GetComparedImage with white and grey pixels compared
    ''' and the image always built; returns False on null handles or unequal sizes.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_Harder(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32, ByVal returnNothingIfMatch100pct As Boolean, ByVal tolerance_XYpixels As Int32, ByVal tolerance_ColorPct As Double) As Boolean
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        Call hDC_GetDimensions(img1DC, img1Width, img1Height)
        Call hDC_GetDimensions(img2DC, img2Width, img2Height)
        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False

        If Not (IsNothing(retComparedImage)) Then
        End If
        retComparedImage = Nothing

        Dim img1Bytes(0) As Byte
        Dim img1StrideBytes As Int32
        Call hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        Dim img1StrideBytesABS As Int32 = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Byte
        Dim img2StrideBytes As Int32
        Call hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        Dim img2StrideBytesABS As Int32 = Abs(img2StrideBytes)

        ' The positional True, True, False set compareWhitePixels, compareGrayPixels and
        ' getPctOnly.
        Return ImageBytes_Compare_GetComparedImage(img1Width, img1Height, img1StrideBytesABS, img1Bytes, img2Bytes, imgPixelFormat, highlightColor, highlightRadiusPixels, retComparedImage, retMatchedPct, rectsIgnoreAreas, rectCount, returnNothingIfMatch100pct, tolerance_XYpixels, tolerance_ColorPct, True, True, False)
    End Function
    ''' <summary>
    ''' DC comparison without tolerance that draws each highlight with GDI as both a rectangle and a
    ''' circle, and partly blends the mask over them. Returns True only when the percentage is
    ''' exactly 100.
    ''' </summary>
    Public Function hdc_Compare_GetComparedImage_4(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByVal highlightColor As Color, ByVal highlightRadiusPixels As Int32, ByRef retComparedImage As Image, ByRef retMatchedPct As Double, ByRef rectsIgnoreAreas() As Rectangle, ByVal rectCount As Int32) As Boolean
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        Call hDC_GetDimensions(img1DC, img1Width, img1Height)
        Call hDC_GetDimensions(img2DC, img2Width, img2Height)
        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False
        If Not (IsNothing(retComparedImage)) Then
        End If
        retComparedImage = Nothing

        Dim img1Bytes(0) As Byte
        Dim img1StrideBytes As Int32
        Call hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        Dim img1StrideBytesABS As Int32 = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Byte
        Dim img2StrideBytes As Int32
        Call hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        Dim img2StrideBytesABS As Int32 = Abs(img2StrideBytes)

        Dim i1 As Int32 = 0
        Dim i2 As Int32 = 0
        Dim y1 As Int32 = 0
        Dim y2 As Int32 = 0
        Dim bytesPerPxl As Int32 = 3
        Dim bitsPerPxl As Int32 = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim x As Int32 = 0
        Dim y As Int32
        Dim imgPixels1() As Byte
        Dim imgPixels2() As Byte
        Dim isMatch As Boolean = True

        If highlightRadiusPixels < 1 Then highlightRadiusPixels = 20

        Dim cmpWidth As Int32 = img1Width
        Dim cmpHeight As Int32 = img1Height

        ' A 24-bit white sheet; a DC size mismatch returns earlier, so the sheet matches both
        ' sources.
        Dim hBMP As New Bitmap(cmpWidth, cmpHeight, PixelFormat.Format24bppRgb)
        Dim hGxx As Graphics = Graphics.FromImage(hBMP)
        hGxx.Clear(Color.FromArgb(255, 255, 255, 255))

        Dim hDCx As IntPtr = hGxx.GetHdc
        Dim hBrush As IntPtr = hBrush_CreateSolidBrush(RGB(highlightColor.R, highlightColor.G, highlightColor.B))
        Dim hPen As IntPtr = hPen_Create(1, RGB(highlightColor.R, highlightColor.G, highlightColor.B), 0)

        Dim rect1(0) As Byte
        UDT_InitRECT(rect1)
        ' The full radius is used; the name does not halve it.
        Dim highlightRadiusHalf As Int32 = highlightRadiusPixels


        Dim maskImg As New Bitmap(img1Width, img1Height, PixelFormat.Format32bppArgb)
        maskImg.MakeTransparent()
        Dim maskG As Graphics = Graphics.FromImage(maskImg)
        Dim maskBytes(0) As Byte
        Dim maskWidthBytes As Int32
        Call Image_GetBytes(maskImg, maskBytes, PixelFormat.Format32bppArgb, maskWidthBytes)
        Dim maskWidthBytesABS As Int32 = Abs(maskWidthBytes)
        Dim jj As Int32 = 0
        Dim j1 As Int32 = 0

        Dim hDCm As IntPtr = maskG.GetHdc


        Dim compBytes1_PXL32 As UInt32
        Dim compBytes2_PXL32 As UInt32

        Dim compImgBytes1_24() As Byte = {0, 0, 0, 0}
        Dim maskPxlColor As Int32

        Dim nonMatchCount As Int32 = 0
        Dim rectChkIdx As Int32 = 0

        Dim isChkMatchNoDisplay As Boolean = False

        ' Same row/offset walk as hdc_Compare_GetComparedImage: 3-byte source pixels, 4-byte mask
        ' pixels, rows from absolute strides.
        For y = 0 To cmpHeight - 1
            i1 = y1
            i2 = y2
            j1 = jj
            For x = 0 To cmpWidth - 1
                compBytes1_PXL32 = 0 : compBytes2_PXL32 = 0
                Array.Copy(img1Bytes, i1, compImgBytes1_24, 0, bytesPerPxl)
                compBytes1_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)
                Array.Copy(img2Bytes, i2, compImgBytes1_24, 0, bytesPerPxl)
                compBytes2_PXL32 = BitConverter.ToUInt32(compImgBytes1_24, 0)

                isChkMatchNoDisplay = False

                ' Only the ignore rectangles can excuse a pixel here; there is no tolerance step.
                If compBytes1_PXL32 <> compBytes2_PXL32 Then
                    For rectChkIdx = 0 To rectCount - 1
                        If rectsIgnoreAreas(rectChkIdx).Contains(x, y) Then
                            isChkMatchNoDisplay = True
                            Exit For
                        End If
                    Next
                End If

                If compBytes1_PXL32 <> compBytes2_PXL32 AndAlso Not (isChkMatchNoDisplay) Then
                    ' Rectangle from (x − r, y − r) to (x + 2r, y + 2r), e.g. r = 20 at (50,30)
                    ' spans (30,10)–(90,70), so it extends further right and down than the circle.
                    hDC_DrawRect_WithBrush(hDCx, x - highlightRadiusHalf, y - highlightRadiusHalf, x + (highlightRadiusHalf * 2), y + (highlightRadiusHalf * 2), hBrush)
                    hDC_DrawCircle_WithBrushAndPen(hDCx, hBrush, hPen, x, y, highlightRadiusHalf)
                    isMatch = False
                    nonMatchCount += 1

                    'Special case
                    If compBytes1_PXL32 = 16777215 Or compBytes2_PXL32 = 0 Then
                        ' Green when the first image is white or the second black; red when the
                        ' second is white or the first black; both are opaque.
                        maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 255 : maskBytes(j1 + 2) = 0
                    ElseIf compBytes2_PXL32 = 16777215 Or compBytes1_PXL32 = 0 Then
                        maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = 0 : maskBytes(j1 + 1) = 0 : maskBytes(j1 + 2) = 255
                    Else
                        ' Other differences take the second image's colour at alpha 127, so the
                        ' highlight beneath shows through partly.
                        maskBytes(j1 + 3) = 127 : maskBytes(j1 + 0) = img2Bytes(i2 + 0) : maskBytes(j1 + 1) = img2Bytes(i2 + 1) : maskBytes(j1 + 2) = img2Bytes(i2 + 2)
                    End If
                Else
                    ' Equal or ignored pixels become opaque grey from the second image's G byte,
                    ' and transparent where the first image is white.
                    maskBytes(j1 + 3) = 255 : maskBytes(j1 + 0) = img2Bytes(i2 + 1) : maskBytes(j1 + 1) = img2Bytes(i2 + 1) : maskBytes(j1 + 2) = img2Bytes(i2 + 1)
                    If compBytes1_PXL32 = 16777215 Then maskBytes(j1 + 3) = 0
                End If
                i1 += bytesPerPxl : i2 += bytesPerPxl : j1 += 4
            Next
            y1 += img1StrideBytesABS
            y2 += img2StrideBytesABS
            jj += maskWidthBytesABS
        Next
        Call hBrush_Destroy(hBrush) : Call hPen_Destroy(hPen)
        ' Both HDCs are released before Image_PutBytes and DrawImage, which use GDI+ on these
        ' bitmaps.
        hGxx.ReleaseHdc(hDCx)
        maskG.ReleaseHdc(hDCm) : maskG.Dispose()
        ' Unlike the other builders, this one always returns the sheet, even on a full match.
        Call Image_PutBytes(maskImg, maskBytes)

        hGxx.DrawImage(maskImg, 0, 0, cmpWidth, cmpHeight)
        hGxx.Dispose()
        retComparedImage = hBMP
        maskImg.Dispose()

        Dim pixelsChecked As Int32 = img1Width * img1Height
        Dim pixelsMatch As Int32 = pixelsChecked - nonMatchCount
        Dim pctMatch As Double = (pixelsMatch / pixelsChecked) * 100
        retMatchedPct = pctMatch
        ' An exactly 100 percentage means nonMatchCount was 0.
        Return (retMatchedPct = 100)

    End Function
    ''' <summary>
    ''' Scans row by row, top to bottom and left to right, and reports the first pixel whose 3
    ''' colour bytes differ.
    ''' </summary>
    Public Function hdc_Compare_GetFirstNonMatchingPixel(ByVal img1DC As IntPtr, ByVal img2DC As IntPtr, ByVal imgPixelFormat As PixelFormat, ByRef retNonMatchingPixelXY As Point) As Boolean
        ' Set before any early return, so a caller sees (-1,-1) on null handles, on unequal sizes
        ' and on a full match.
        retNonMatchingPixelXY = New Point(-1, -1)
        If img1DC = IntPtr.Zero OrElse img2DC = IntPtr.Zero Then Return False
        Dim img1Width As Int32
        Dim img1Height As Int32
        Dim img2Width As Int32
        Dim img2Height As Int32
        Call hDC_GetDimensions(img1DC, img1Width, img1Height)
        Call hDC_GetDimensions(img2DC, img2Width, img2Height)
        ' False is returned here for a size mismatch as well as for a found difference; only the
        ' point tells them apart.
        If img1Width <> img2Width OrElse img1Height <> img2Height Then Return False

        Dim img1Bytes(0) As Byte
        Dim img1StrideBytes As Int32
        Dim img1StrideBytesABS As Int32

        Call hDC_GetImageBytes(img1DC, img1Bytes, imgPixelFormat, img1StrideBytes)
        img1StrideBytesABS = Abs(img1StrideBytes)

        Dim img2Bytes(0) As Byte
        Dim img2StrideBytes As Int32
        Dim img2StrideBytesABS As Int32

        Call hDC_GetImageBytes(img2DC, img2Bytes, imgPixelFormat, img2StrideBytes)
        img2StrideBytesABS = Abs(img2StrideBytes)

        Dim i1 As Int32 = 0
        Dim i2 As Int32 = 0
        Dim y1 As Int32 = 0
        Dim y2 As Int32 = 0
        Dim bytesPerPxl As Int32 = 3
        Dim bitsPerPxl As Int32 = hDC_GetBitsPerPixel_FromPixelFormat(imgPixelFormat)
        Dim pxl1Idx As Int32 = 0
        Dim x As Int32
        Dim y As Int32
        Dim imgPixels1() As Byte
        Dim imgPixels2() As Byte
        Dim isMatch As Boolean = True

        ' Strides may differ between the two buffers, so each image keeps its own row offset.
        For y = 0 To img1Height - 1
            i1 = y1
            i2 = y2
            For x = 0 To img1Width - 1
                ' Compares byte by byte and leaves this loop at the first differing byte of the
                ' pixel.
                For pxl1Idx = 0 To bytesPerPxl - 1
                    If img1Bytes(i1 + pxl1Idx) <> img2Bytes(i2 + pxl1Idx) Then
                        isMatch = False
                        retNonMatchingPixelXY = New Point(x, y)
                        Exit For
                    End If
                Next
                i1 += bytesPerPxl : i2 += bytesPerPxl
                ' The flag carries the break out of the x loop and then the y loop, so (x, y) is
                ' the earliest difference in row-major order.
                If isMatch = False Then Exit For
            Next
            y1 += img1StrideBytesABS
            y2 += img2StrideBytesABS
            If isMatch = False Then Exit For
        Next
        ' True means every pixel's 3 bytes were equal, and the point stays at (-1,-1).
        Return isMatch
    End Function

    ''' <summary>
    ''' Builds a 32-bit image from a source DC, using a 24-bit mask DC to choose which pixels become
    ''' fully transparent.
    ''' </summary>
    Public Sub hDC_ApplyTransparencyMask24(ByVal srcDC As IntPtr, ByVal maskDC24bit As IntPtr, ByRef retImage32bit As Image)
        ' With no mask the source is ANDed onto a white bitmap made transparent, and returned
        ' without any per-pixel masking.
        If maskDC24bit = IntPtr.Zero And srcDC <> IntPtr.Zero Then
            Dim srcWidth As Int32
            Dim srcHeight As Int32
            Call hDC_GetDimensions(srcDC, srcWidth, srcHeight)
            retImage32bit = New Bitmap(srcWidth, srcHeight, PixelFormat.Format32bppArgb)
            Image_Clear(retImage32bit, Color.FromArgb(255, 255, 255, 255))
            CType(retImage32bit, Bitmap).MakeTransparent()
            ' The -1 arguments stand for the full size of the source and destination areas.
            Call Image_CopyDCsection_GDIplus(srcDC, retImage32bit, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)

            Exit Sub
        End If
        ' When either handle is null, retImage32bit is left as passed.
        If maskDC24bit = IntPtr.Zero OrElse srcDC = IntPtr.Zero Then Exit Sub

        Dim srcPixelFormat As PixelFormat = PixelFormat.Format24bppRgb
        Dim srcBytes(0) As Byte
        Dim srcWidthBytes As Int32 = 0
        Dim srcBitsPerPxl As Int32

        ' Both source and mask are read as 24-bit, so the loop steps 3 bytes in each.
        Call hDC_GetImageBytes(srcDC, srcBytes, srcPixelFormat, srcWidthBytes)
        srcBitsPerPxl = hDC_GetBitsPerPixel_FromPixelFormat(srcPixelFormat)
        Dim srcWidthBytesABS As Int32 = Abs(srcWidthBytes)


        Dim maskBytes(0) As Byte
        Dim maskWidthBytes As Int32 = 0
        Dim maskBitsPerPxl As Int32 = 24
        Call hDC_GetImageBytes(maskDC24bit, maskBytes, PixelFormat.Format24bppRgb, maskWidthBytes)
        Dim maskWidthBytesABS As Int32 = Abs(maskWidthBytes)

        Dim maskWidth As Int32
        Dim maskHeight As Int32

        ' The loop uses the source's size, so the mask must be at least as large.
        Call hDC_GetDimensions(maskDC24bit, maskWidth, maskHeight)

        Dim imgWidth As Int32
        Dim imgHeight As Int32
        Call hDC_GetDimensions(srcDC, imgWidth, imgHeight)
        retImage32bit = New Bitmap(imgWidth, imgHeight, PixelFormat.Format32bppArgb)

        Dim newBytes(0) As Byte
        Dim newWidthBytes As Int32 = 0
        ' The 32-bit stride is width × 4, which needs no padding, so offsetBytes_new can run on
        ' across rows without a reset.
        Call Image_GetBytes(retImage32bit, newBytes, PixelFormat.Format32bppArgb, newWidthBytes)
        Dim newWidthBytesABS As Int32 = Abs(newWidthBytes)

        Call hDC_GetDimensions(srcDC, imgWidth, imgHeight)
        If imgWidth = 0 Or imgHeight = 0 Then

        End If

        Dim nrpp As Int32 = Image_GetBytesPerScanLine(imgWidth, srcBitsPerPxl, 4)

        Dim offsetBytes As Int32 = 0
        Dim xadd As Int32 = 0
        Dim offsetBytes_mask As Int32 = 0
        Dim xadd_mask As Int32 = 0
        Dim offsetBytes_new As Int32 = 0
        Dim presuffStrideBytes As Int32 = 0

        Dim x1 As Int32
        Dim y1 As Int32


        ' xadd and xadd_mask hold each row's start in the padded 24-bit source and mask buffers.
        For y1 = 0 To imgHeight - 1
            offsetBytes = xadd
            offsetBytes_mask = xadd_mask
            For x1 = 0 To imgWidth - 1
                ' Only the mask's first byte (blue in BGR) is tested: above 127, e.g. 200, the
                ' output pixel becomes transparent black; 127 or less keeps the source colour.
                If maskBytes(offsetBytes_mask) > 127 Then
                    newBytes(offsetBytes_new + 0) = 0 : newBytes(offsetBytes_new + 1) = 0 : newBytes(offsetBytes_new + 2) = 0 : newBytes(offsetBytes_new + 3) = 0
                Else
                    ' Source B, G, R are copied as they are, at alpha 255.
                    newBytes(offsetBytes_new + 0) = srcBytes(offsetBytes + 0) : newBytes(offsetBytes_new + 1) = srcBytes(offsetBytes + 1) : newBytes(offsetBytes_new + 2) = srcBytes(offsetBytes + 2) : newBytes(offsetBytes_new + 3) = 255
                End If
                ' Source and mask step 3 bytes per pixel and the output 4.
                offsetBytes += 3 : offsetBytes_mask += 3 : offsetBytes_new += 4
            Next
            ' Row starts advance by the absolute strides, so bottom-up buffers are read in memory
            ' order.
            xadd += srcWidthBytesABS
            xadd_mask += maskWidthBytesABS
            presuffStrideBytes += newWidthBytesABS
        Next

        Call Image_PutBytes(retImage32bit, newBytes)
    End Sub

    ''' <summary>
    ''' Copies a WPF BitmapImage's pixels into a tightly packed buffer in the image's own format and
    ''' returns the stride used.
    ''' </summary>
    Public Sub BitmapImage_GetBytes(ByVal objBMPI As System.Windows.Media.Imaging.BitmapImage, ByRef retBytes() As Byte, ByVal currPxlFormat As PixelFormat, ByRef retStrideBytes As Int32)
        Dim bpp As Int32 = objBMPI.Format.BitsPerPixel
        ' Bytes per row are rounded up to whole bytes with no 4-byte padding, e.g. 10 pixels at 24
        ' bpp give (240 + 7) \ 8 = 30.
        Dim stride As Int32 = ((objBMPI.PixelWidth * bpp) + 7) \ 8
        ReDim retBytes(stride * objBMPI.PixelHeight - 1)
        ' The buffer holds exactly stride × height bytes, which CopyPixels needs for the whole
        ' image.
        objBMPI.CopyPixels(retBytes, stride, 0)
        retStrideBytes = stride

    End Sub
End Module
