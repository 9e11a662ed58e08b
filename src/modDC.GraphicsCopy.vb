' Copies rectangular pixel regions between GDI+ images, Graphics surfaces and GDI device contexts,
' with optional scaling and colour-key transparency, and adds helpers that create, clear and
' destroy device contexts, read display metrics, scale image size and DPI, and read file
' properties. All copy routines normalize their arguments the same way: end coordinates are
' inclusive, a source end of -1 means the whole source, and a destination size of -1 means the
' source size. The GDI+ routines set the source bitmap's resolution to the destination DPI for the
' draw and then restore it. The GDI routines walk the region in tiles of at most 1000 source
' pixels per side. hDC_LoadedHandles is a module-wide table that hDC_GetDIBpointer and
' hDC_GetOpenHandles both read.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Module modDC


    ''' <summary>
    ''' Draws a rectangle of a GDI+ image onto a Graphics the caller owns, scaling when the
    ''' destination size differs from the source size. End coordinates are inclusive, so srcX1=10
    ''' and srcX2=19 give a width of 10. srcImg must be a Bitmap, because its resolution is changed
    ''' through a Bitmap cast in ImageDPI_Set. The function returns True once drawing finishes;
    ''' errors from GDI+ propagate as exceptions.
    ''' </summary>
    Public Function Graphics_CopySection(ByVal srcImg As Image,
                                         ByVal destGfx As Graphics,
                                         Optional ByVal srcX1 As Single = 0,
                                         Optional ByVal srcY1 As Single = 0,
                                         Optional ByVal srcX2 As Single = -1,
                                         Optional ByVal srcY2 As Single = -1,
                                         Optional ByVal destX As Single = 0,
                                         Optional ByVal destY As Single = 0,
                                         Optional ByVal destWidth As Single = -1,
                                         Optional ByVal destHeight As Single = -1,
                                         Optional ByVal pasteTransparent As Boolean = False,
                                         Optional ByVal pasteAntiAlias As Boolean = False,
                                         Optional ByVal rasterOp As Integer = SRCAND,
                                         Optional ByVal transparentColor As Integer = -1) As Boolean

        Dim retData As Boolean
        Dim useRasterOp As Integer
        Dim srcWidth As Single
        Dim srcHeight As Single
        Dim tgtX2 As Single
        Dim tgtY2 As Single
        Dim ratioX As Double
        Dim ratioY As Double
        Dim oldImgDPI As PointF
        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        ' Either end being -1 takes the size from the image itself and moves the ends to the last
        ' pixel index, so a 640x480 image gives srcX2=639 and srcY2=479.
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim origImgW As Integer
            Dim origImgH As Integer
            Call Image_GetDimensions(srcImg, origImgW, origImgH)
            srcWidth = origImgW
            srcHeight = origImgH
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            ' The width counts both end pixels and uses the absolute difference, so swapped ends
            ' give the same size: X1=19 and X2=10 still give 10.
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        ' These calls come after the sizes are computed, so they cannot change srcWidth or
        ' srcHeight; the draw below reads only srcX1 and srcY1 as the rectangle origin.
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        ' If only one of destWidth or destHeight is -1, both are replaced by the source size, so a
        ' caller cannot fix one dimension and let the other be derived.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth
            tgtY2 = destHeight
        Else
            tgtX2 = destX + destWidth
            tgtY2 = destY + destHeight
        End If

        ' This guards the division against an empty source, where ratios of 1 mean no scaling. For
        ' example, a source width of 100 and a destination width of 250 give ratioX = 2.5.
        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        ' The resolution is read before any transparent copy is made, so the value restored after
        ' drawing is the caller's original one.
        oldImgDPI = ImageDPI_Get(srcImg)
        ' The pixels of transparentColor (ARGB) are made transparent in a copy, so srcImg stays as
        ' it is.
        If pasteTransparent = True Then srcImg = New Bitmap(srcImg) : CType(srcImg, Bitmap).MakeTransparent(Color.FromArgb(transparentColor))
        ' Matching the source resolution to the destination DPI keeps GDI+ from rescaling by
        ' physical size during the draw, so one source pixel lands on one device pixel.
        Call ImageDPI_Set(srcImg, destGfx.DpiX, destGfx.DpiY)

        'copy the image Section
        If srcWidth = destWidth And srcHeight = destHeight And srcX1 = 0 And srcY1 = 0 Then
            ' The unscaled path is taken only when the section starts at the image origin and
            ' keeps its size. Under Option Strict Off, the Single arguments go into an integer
            ' Rectangle through implicit conversion, which rounds them.
            destGfx.DrawImageUnscaledAndClipped(srcImg, New Rectangle(destX, destY, srcWidth, srcHeight))
        Else
            ' Every other case maps the source rectangle, measured in pixels, onto the destination
            ' rectangle, stretching or shrinking it to fit.
            destGfx.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        ' This restores the saved resolution. When pasteTransparent made a copy, the copy receives
        ' the value and srcImg itself was never altered.
        Call ImageDPI_Set(srcImg, oldImgDPI.X, oldImgDPI.Y)
        retData = True
        Return retData

    End Function

    ''' <summary>
    ''' Works like Graphics_CopySection, but the source is a device context and the target is an
    ''' Image. The DC's bitmap becomes a GDI+ Bitmap, is drawn through a Graphics opened over
    ''' destImg, and both objects are disposed before the function returns True. When -1 defaults
    ''' apply, the whole-source size is read from the DC.
    ''' </summary>
    Public Function Image_CopyDCsection_GDIplus(ByVal srcDC As IntPtr,
                                                ByVal destImg As Image,
                                                Optional ByVal srcX1 As Single = 0,
                                                Optional ByVal srcY1 As Single = 0,
                                                Optional ByVal srcX2 As Single = -1,
                                                Optional ByVal srcY2 As Single = -1,
                                                Optional ByVal destX As Single = 0,
                                                Optional ByVal destY As Single = 0,
                                                Optional ByVal destWidth As Single = -1,
                                                Optional ByVal destHeight As Single = -1,
                                                Optional ByVal pasteTransparent As Boolean = False,
                                                Optional ByVal pasteAntiAlias As Boolean = False,
                                                Optional ByVal rasterOp As Integer = SRCAND,
                                                Optional ByVal transparentColor As Integer = -1) As Boolean


        Dim useRasterOp As Integer
        Dim srcWidth As Single
        Dim srcHeight As Single
        Dim tgtX2 As Single
        Dim tgtY2 As Single
        Dim ratioX As Double
        Dim ratioY As Double
        Dim pDC As IntPtr
        Dim srcBmp As Bitmap
        Dim destGfx As Graphics
        Dim oldImgDPI As PointF

        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        If srcX2 = -1 Or srcY2 = -1 Then
            Dim origImgW As Integer
            Dim origImgH As Integer
            ' The size comes from the device context, not from an Image, because the source here
            ' is a DC handle.
            Call hDC_GetDimensions(srcDC, origImgW, origImgH)
            srcWidth = origImgW
            srcHeight = origImgH
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth
            tgtY2 = destHeight
        Else
            tgtX2 = destX + destWidth
            tgtY2 = destY + destHeight
        End If

        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        ' Image.FromHbitmap builds an independent GDI+ copy of the bitmap selected in srcDC.
        ' MakeTransparent and the resolution changes below therefore never touch the DC's own
        ' pixels. The GDI handle is not deleted here; it stays with the DC.
        pDC = hDC_GetHBitMap(srcDC)
        srcBmp = Image.FromHbitmap(pDC)

        If pasteTransparent = True Then
            Dim oldColor As Color = Color.FromArgb(transparentColor)
            ' The key colour is compared as ARGB. With the default of -1, opaque white pixels
            ' become transparent.
            srcBmp.MakeTransparent(Color.FromArgb(transparentColor))
        End If

        destGfx = Graphics.FromImage(destImg)
        ' SourceOver blends the source over the destination, so pixels made transparent above
        ' leave destImg showing through.
        destGfx.CompositingMode = CompositingMode.SourceOver

        destGfx.CompositingQuality = CompositingQuality.HighQuality
        ' pasteAntiAlias chooses only the smoothing mode. Interpolation stays High in both cases
        ' and affects the scaled path.
        If pasteAntiAlias = True Then
            destGfx.SmoothingMode = SmoothingMode.HighQuality
        Else
            destGfx.SmoothingMode = SmoothingMode.HighSpeed
        End If
        destGfx.InterpolationMode = InterpolationMode.High
        ' The bitmap's resolution is saved and then set to the DPI of the Graphics over destImg,
        ' for the same reason as in Graphics_CopySection.
        oldImgDPI = ImageDPI_Get(srcBmp)
        Call ImageDPI_Set(srcBmp, destGfx.DpiX, destGfx.DpiY)

        'copy the image Section
        If srcWidth = destWidth And srcHeight = destHeight Then
            ' This overload draws at a point and sizes the result from the bitmap's resolution,
            ' which is why the resolution was matched to destGfx first.
            destGfx.DrawImage(srcBmp, destX, destY, New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        Else
            ' When the sizes differ, the source rectangle is stretched into the explicit
            ' destination rectangle, measured in pixels.
            destGfx.DrawImage(srcBmp, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        Call ImageDPI_Set(srcBmp, oldImgDPI.X, oldImgDPI.Y)

        ' The Graphics was created here over destImg, so it is disposed here, along with the
        ' temporary bitmap. destImg itself stays with the caller.
        destGfx.Dispose()
        srcBmp.Dispose()

        Return True

    End Function


    ''' <summary>
    ''' Copies a section of an image during a paste process
    ''' </summary>
    Public Function Graphics_CopyDCsection(ByVal srcDC As IntPtr,
                                           ByVal destGfx As Graphics,
                                           Optional ByVal srcX1 As Single = 0,
                                           Optional ByVal srcY1 As Single = 0,
                                           Optional ByVal srcX2 As Single = -1,
                                           Optional ByVal srcY2 As Single = -1,
                                           Optional ByVal destX As Single = 0,
                                           Optional ByVal destY As Single = 0,
                                           Optional ByVal destWidth As Single = -1,
                                           Optional ByVal destHeight As Single = -1,
                                           Optional ByVal pasteTransparent As Boolean = False,
                                           Optional ByVal pasteAntiAlias As Boolean = False,
                                           Optional ByVal rasterOp As Integer = SRCAND,
                                           Optional ByVal transparentColor As Integer = -1) As Boolean

        ' Performs the same DC-to-bitmap conversion as Image_CopyDCsection_GDIplus, but draws onto
        ' a Graphics the caller owns. Compositing, smoothing and interpolation are therefore
        ' whatever the caller set, and destGfx is left open; only the temporary bitmap is
        ' disposed.
        Dim retData As Boolean
        Dim useRasterOp As Integer
        Dim srcWidth As Single
        Dim srcHeight As Single
        Dim tgtX2 As Single
        Dim tgtY2 As Single
        Dim ratioX As Double
        Dim ratioY As Double
        Dim pDC As IntPtr
        Dim srcBmp As Bitmap
        Dim oldImgDPI As PointF

        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        If srcX2 = -1 Or srcY2 = -1 Then
            Dim origImgW As Integer
            Dim origImgH As Integer
            ' A -1 end takes the whole device context's size, so the ends become its last pixel
            ' indexes.
            Call hDC_GetDimensions(srcDC, origImgW, origImgH)
            srcWidth = origImgW
            srcHeight = origImgH
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth
            tgtY2 = destHeight
        Else
            tgtX2 = destX + destWidth
            tgtY2 = destY + destHeight
        End If

        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        ' The pixels are copied out of the DC's selected bitmap into a GDI+ Bitmap, so the colour
        ' key and resolution changes below stay local to srcBmp.
        pDC = hDC_GetHBitMap(srcDC)
        srcBmp = Image.FromHbitmap(pDC)

        If pasteTransparent = True Then
            Dim oldColor As Color = Color.FromArgb(transparentColor)
            srcBmp.MakeTransparent(Color.FromArgb(transparentColor))

        End If

        ' The copy's resolution is set to the caller's DPI so that the point-based DrawImage below
        ' draws one source pixel per device pixel.
        oldImgDPI = ImageDPI_Get(srcBmp)
        Call ImageDPI_Set(srcBmp, destGfx.DpiX, destGfx.DpiY)


        'copy the image Section
        If srcWidth = destWidth And srcHeight = destHeight Then
            ' Equal sizes use the point overload, whose output size depends on the resolution set
            ' just above.
            destGfx.DrawImage(srcBmp, destX, destY, New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        Else
            destGfx.DrawImage(srcBmp, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        Call ImageDPI_Set(srcBmp, oldImgDPI.X, oldImgDPI.Y)

        ' srcBmp was created in this call and is disposed here. The source DC and destGfx both
        ' remain open.
        srcBmp.Dispose()
        retData = True
        Return retData

    End Function
    ''' <summary>
    ''' Copies a section from one Image into another through a Graphics opened over destImg and
    ''' disposed before returning True. When -1 defaults apply, the whole-source size is taken from
    ''' srcImg.Width and srcImg.Height. srcImg must be a Bitmap because of the resolution cast, and
    ''' destImg must have a format that Graphics.FromImage accepts.
    ''' </summary>
    Public Function Image_CopyImage(
                                     ByVal srcImg As Image,
                                     ByVal destImg As Image,
                                 Optional ByVal srcX1 As Single = 0,
                                           Optional ByVal srcY1 As Single = 0,
                                           Optional ByVal srcX2 As Single = -1,
                                           Optional ByVal srcY2 As Single = -1,
                                           Optional ByVal destX As Single = 0,
                                           Optional ByVal destY As Single = 0,
                                           Optional ByVal destWidth As Single = -1,
                                           Optional ByVal destHeight As Single = -1,
                                           Optional ByVal pasteTransparent As Boolean = False,
                                           Optional ByVal pasteAntiAlias As Boolean = False,
                                           Optional ByVal rasterOp As Integer = SRCAND,
                                           Optional ByVal transparentColor As Integer = -1) As Boolean


        Dim useRasterOp As Integer
        Dim srcWidth As Single
        Dim srcHeight As Single
        Dim tgtX2 As Single
        Dim tgtY2 As Single
        Dim ratioX As Double
        Dim ratioY As Double

        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        If srcX2 = -1 Or srcY2 = -1 Then
            srcWidth = srcImg.Width
            srcHeight = srcImg.Height
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth
            tgtY2 = destHeight
        Else
            tgtX2 = destX + destWidth
            tgtY2 = destY + destHeight
        End If

        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        ' Graphics.FromImage throws for indexed pixel formats, so destImg must use a non-indexed
        ' format.
        Dim destGfx As Graphics = Graphics.FromImage(destImg)
        destGfx.CompositingMode = CompositingMode.SourceOver

        ' Compositing quality here is HighSpeed, unlike the HighQuality setting in
        ' Image_CopyDCsection_GDIplus.
        destGfx.CompositingQuality = CompositingQuality.HighSpeed
        If pasteAntiAlias = True Then
            destGfx.SmoothingMode = SmoothingMode.HighQuality
        Else
            destGfx.SmoothingMode = SmoothingMode.HighSpeed
        End If
        destGfx.InterpolationMode = InterpolationMode.High
        Dim oldImgDPI As PointF = ImageDPI_Get(srcImg)
        Call ImageDPI_Set(srcImg, destGfx.DpiX, destGfx.DpiY)


        'copy the image Section
        If srcWidth = destWidth And srcHeight = destHeight Then
            ' The point overload sizes its output from srcImg's resolution, which was just matched
            ' to destGfx.
            destGfx.DrawImage(srcImg, destX, destY, New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        Else
            destGfx.DrawImage(srcImg, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, srcWidth, srcHeight), GraphicsUnit.Pixel)
        End If
        ' The Graphics is disposed before the resolution is restored; the restore touches only
        ' srcImg.
        destGfx.Dispose()
        Call ImageDPI_Set(srcImg, oldImgDPI.X, oldImgDPI.Y)

        Return True


    End Function


    ''' <summary>
    ''' The cast to Bitmap means a non-Bitmap Image, such as a Metafile, throws InvalidCastException
    ''' here. Every GDI+ copy routine in this module passes its source through this call.
    ''' </summary>
    Private Sub ImageDPI_Set(ByVal inpImageOrBitmap As Image, ByVal newDPIx As Single, ByVal newDPIy As Single)

        Call CType(inpImageOrBitmap, Bitmap).SetResolution(newDPIx, newDPIy)

    End Sub

    ''' <summary>
    ''' Packs the horizontal resolution into X and the vertical into Y, the same shape ImageDPI_Set
    ''' takes back when the value is restored.
    ''' </summary>
    Private Function ImageDPI_Get(ByVal inpImageOrBitmap As Image) As PointF

        Dim retData As PointF = New PointF(inpImageOrBitmap.HorizontalResolution, inpImageOrBitmap.VerticalResolution)
        Return retData

    End Function

    ''' <summary>
    ''' Copies a section from the given device context and its mask into a given location in another device context
    ''' </summary>
    Public Function hDC_CopySection_InTiles_WithMask(ByVal srcImageDC As IntPtr,
                                                     ByVal srcMaskDC As IntPtr,
                                                     ByVal destDC As IntPtr,
                                                     Optional ByVal srcX1 As Integer = 0,
                                                     Optional ByVal srcY1 As Integer = 0,
                                                     Optional ByVal srcX2 As Integer = -1,
                                                     Optional ByVal srcY2 As Integer = -1,
                                                     Optional ByVal destX As Integer = 0,
                                                     Optional ByVal destY As Integer = 0,
                                                     Optional ByVal destWidth As Integer = -1,
                                                     Optional ByVal destHeight As Integer = -1,
                                                     Optional ByVal pasteTransparent As Boolean = False,
                                                     Optional ByVal pasteAntiAlias As Boolean = False,
                                                     Optional ByVal rasterOp As Integer = SRCAND,
                                                     Optional ByVal transparentColor As Integer = -1) As Boolean


        ' With no mask handle, the call is forwarded with all of the caller's arguments, including
        ' the transparency settings and colour key.
        If srcMaskDC = IntPtr.Zero Then
            Return hDC_CopySection_InTiles(srcImageDC, destDC, srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, pasteTransparent, pasteAntiAlias, rasterOp, transparentColor)
        Else
            ' With a mask, the same rectangle gets three passes in order: image, mask, image. Each
            ' pass sends pasteTransparent as False and omits transparentColor, so the callee's
            ' default of -1 applies. The result reported is that of the third pass.
            Call hDC_CopySection_InTiles(srcImageDC, destDC, srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, False, pasteAntiAlias, SRCINVERT)
            Call hDC_CopySection_InTiles(srcMaskDC, destDC, srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, False, pasteAntiAlias, SRCAND)
            Return hDC_CopySection_InTiles(srcImageDC, destDC, srcX1, srcY1, srcX2, srcY2, destX, destY, destWidth, destHeight, False, pasteAntiAlias, SRCINVERT)
        End If

    End Function

    ''' <summary>
    ''' Copies a section of an image during a paste process
    ''' </summary>
    Public Function hDC_CopySection_InTiles(ByVal srcDC As IntPtr,
                                            ByVal destDC As IntPtr,
                                            Optional ByVal srcX1 As Integer = 0,
                                            Optional ByVal srcY1 As Integer = 0,
                                            Optional ByVal srcX2 As Integer = -1,
                                            Optional ByVal srcY2 As Integer = -1,
                                            Optional ByVal destX As Integer = 0,
                                            Optional ByVal destY As Integer = 0,
                                            Optional ByVal destWidth As Integer = -1,
                                            Optional ByVal destHeight As Integer = -1,
                                            Optional ByVal pasteTransparent As Boolean = False,
                                            Optional ByVal pasteAntiAlias As Boolean = False,
                                            Optional ByVal rasterOp As Integer = SRCAND,
                                            Optional ByVal transparentColor As Integer = -1) As Boolean

        ' Copies a source rectangle from srcDC to destDC in tiles of at most 1000x1000 source
        ' pixels, scaling each tile by the overall destination-to-source ratio. The stretch
        ' setting is applied to destDC before any tile is drawn.
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        Dim useRasterOp As Integer
        Dim useSrcX As Integer
        Dim useSrcY As Integer
        Dim useDestX As Integer
        Dim useDestY As Integer
        Dim srcWidth As Integer
        Dim srcHeight As Integer
        Dim useSrcWidth As Integer
        Dim useSrcHeight As Integer
        Dim useDestWidth As Integer
        Dim useDestHeight As Integer
        Dim tgtX2 As Integer
        Dim tgtY2 As Integer
        Dim ratioX As Double
        Dim ratioY As Double
        ' When pasteTransparent is False, SRCCOPY is forced whatever rasterOp holds; the caller's
        ' rasterOp is used only when pasteTransparent is True.
        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        If srcX2 = -1 Or srcY2 = -1 Then
            ' A -1 end takes the DC's full size, and the ends become its last pixel indexes.
            hDC_GetDimensions(srcDC, srcWidth, srcHeight)
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth - 1
            tgtY2 = destHeight - 1
        Else
            tgtX2 = destX + destWidth - 1
            tgtY2 = destY + destHeight - 1
        End If


        ' Each tile's destination size is the tile's source size times these ratios. For example,
        ' srcWidth 2000 with destWidth 1000 gives 0.5, so a full tile is drawn 500 pixels wide.
        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        'copy the image Section
        Dim retVal As Integer
        ' Both cursors start at the top-left corner of their rectangles. The destination cursor
        ' advances by drawn sizes and the source cursor by tile sizes.
        useDestY = destY

        useSrcY = srcY1


        Do
            ' Full rows are 1000 high and the last row takes the remainder. With srcY1=0 and
            ' srcY2=2499 the rows are 1000, 1000 and 500. With srcY2=1000 they are 1000 and then
            ' 1, because 0+1000 is not greater than 1000.
            If useSrcY + 1000 > srcY2 Then
                useSrcHeight = srcY2 - useSrcY + 1
            Else
                useSrcHeight = 1000
            End If
            ' Each tile is truncated on its own, so with ratioY=1/3 a full tile becomes 333 rows.
            ' The sum over several rows can fall short of destHeight by up to one pixel per row of
            ' tiles.
            useDestHeight = CInt(Fix(useSrcHeight * ratioY))
            ' Every row of tiles restarts at the left edge of both rectangles.
            useDestX = destX
            useSrcX = srcX1

            Do
                ' Uses the same rule as for rows: full tiles are 1000 wide and the last one covers
                ' the remainder up to srcX2 inclusive.
                If useSrcX + 1000 > srcX2 Then
                    useSrcWidth = srcX2 - useSrcX + 1
                Else
                    useSrcWidth = 1000
                End If
                useDestWidth = CInt(Fix(useSrcWidth * ratioX))
                ' A colour key of -1 means no key. Any other value sends every tile through
                ' TransparentBlt with that COLORREF as the key, and the raster op is not used.
                If transparentColor = -1 Then
                    ' BitBlt is used only when this tile is drawn unscaled with SRCCOPY. An
                    ' unscaled tile with another raster op still goes through StretchBlt with
                    ' equal sizes.
                    If useDestWidth = useSrcWidth And useDestHeight = useSrcHeight Then
                        If useRasterOp = SRCCOPY Then
                            retVal = BitBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useRasterOp)
                        Else
                            retVal = StretchBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useSrcWidth, useSrcHeight, useRasterOp)
                        End If
                    Else
                        retVal = StretchBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useSrcWidth, useSrcHeight, useRasterOp)
                    End If
                Else
                    retVal = TransparentBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useSrcWidth, useSrcHeight, transparentColor)
                End If
                ' Both cursors advance by the sizes actually used for this tile, so truncated
                ' destination tiles still sit edge to edge with no gaps.
                useSrcX = useSrcX + useSrcWidth
                useDestX = useDestX + useDestWidth
            Loop Until useSrcX > srcX2
            useSrcY = useSrcY + useSrcHeight
            useDestY = useDestY + useDestHeight
        Loop Until useSrcY > srcY2

        ' retVal holds only the last tile's blit result, so an earlier tile that failed is not
        ' reflected in the return value.
        Return (retVal <> 0)

    End Function

    ''' <summary>
    ''' Copies a section of an image during a paste process
    ''' </summary>
    Public Function hDC_CopySection_InTiles_Transparent(ByVal srcDC As IntPtr,
                                                                ByVal destDC As IntPtr,
                                                                Optional ByVal srcX1 As Integer = 0,
                                                                Optional ByVal srcY1 As Integer = 0,
                                                                Optional ByVal srcX2 As Integer = -1,
                                                                Optional ByVal srcY2 As Integer = -1,
                                                                Optional ByVal destX As Integer = 0,
                                                                Optional ByVal destY As Integer = 0,
                                                                Optional ByVal destWidth As Integer = -1,
                                                                Optional ByVal destHeight As Integer = -1,
                                                                Optional ByVal pasteTransparent As Boolean = False,
                                                                Optional ByVal pasteAntiAlias As Boolean = False,
                                                                Optional ByVal transparentColor As Integer = 0) As Boolean

        ' Has the same tiling as hDC_CopySection_InTiles, but every tile goes through
        ' TransparentBlt keyed on transparentColor. Its default of 0 is black as a COLORREF,
        ' unlike the -1 default in the other copy routines.
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        Dim useRasterOp As Integer
        Dim srcWidth As Integer
        Dim srcHeight As Integer
        Dim tgtX2 As Integer
        Dim tgtY2 As Integer
        Dim ratioX As Double
        Dim ratioY As Double
        useRasterOp = SRCCOPY

        ' A -1 end takes the DC's full size; an explicit pair is measured inclusively, in either
        ' order.
        If srcX2 = -1 Or srcY2 = -1 Then
            hDC_GetDimensions(srcDC, srcWidth, srcHeight)
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth - 1
            tgtY2 = destHeight - 1
        Else
            tgtX2 = destX + destWidth - 1
            tgtY2 = destY + destHeight - 1
        End If

        If srcWidth <= 0 Or srcHeight <= 0 Then
            ratioX = 1
            ratioY = 1
        Else
            ratioX = destWidth / srcWidth
            ratioY = destHeight / srcHeight
        End If

        'copy the image Section
        Dim retVal As Integer
        Dim useDestY As Integer = destY

        Dim useSrcY As Integer = srcY1
        Dim useSrcX As Integer
        Dim useDestX As Integer
        Dim useSrcWidth As Integer
        Dim useSrcHeight As Integer
        Dim useDestWidth As Integer
        Dim useDestHeight As Integer

        Do
            ' Full rows are 1000 high; the last row covers whatever remains up to srcY2 inclusive.
            If useSrcY + 1000 > srcY2 Then
                useSrcHeight = srcY2 - useSrcY + 1
            Else
                useSrcHeight = 1000
            End If
            useDestHeight = CInt(Fix(useSrcHeight * ratioY))
            useDestX = destX
            useSrcX = srcX1

            Do
                If useSrcX + 1000 > srcX2 Then
                    useSrcWidth = srcX2 - useSrcX + 1
                Else
                    useSrcWidth = 1000
                End If
                useDestWidth = CInt(Fix(useSrcWidth * ratioX))

                ' The source and destination sizes may differ here, so TransparentBlt also
                ' performs the scaling for each tile.
                retVal = TransparentBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useSrcWidth, useSrcHeight, transparentColor)

                useSrcX = useSrcX + useSrcWidth
                useDestX = useDestX + useDestWidth
            Loop Until useSrcX > srcX2
            useSrcY = useSrcY + useSrcHeight
            useDestY = useDestY + useDestHeight
        Loop Until useSrcY > srcY2

        ' Only the final tile's TransparentBlt result is returned.
        Return (retVal <> 0)

    End Function

    ''' <summary>
    ''' Copies a section of an image during a paste process
    ''' </summary>
    Private Function hDC_CopySection_InTiles_PRV(ByVal srcDC As IntPtr,
                                              ByVal destDC As IntPtr,
                                              Optional ByVal srcX1 As Integer = 0,
                                              Optional ByVal srcY1 As Integer = 0,
                                              Optional ByVal srcX2 As Integer = -1,
                                              Optional ByVal srcY2 As Integer = -1,
                                              Optional ByVal destX As Integer = 0,
                                              Optional ByVal destY As Integer = 0,
                                              Optional ByVal destWidth As Integer = -1,
                                              Optional ByVal destHeight As Integer = -1,
                                              Optional ByVal pasteTransparent As Boolean = False,
                                              Optional ByVal pasteAntiAlias As Boolean = False,
                                              Optional ByVal rasterOp As Integer = SRCAND) As Boolean

        ' A private tiling variant that draws every tile with StretchBlt using the chosen raster
        ' op. It has no colour-key path and no BitBlt shortcut.
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        Dim useRasterOp As Integer
        Dim srcWidth As Integer
        Dim srcHeight As Integer
        Dim tgtX2 As Integer
        Dim tgtY2 As Integer
        Dim ratioX As Double
        Dim ratioY As Double
        If pasteTransparent = True Then useRasterOp = rasterOp Else useRasterOp = SRCCOPY

        If srcX2 = -1 Or srcY2 = -1 Then
            hDC_GetDimensions(srcDC, srcWidth, srcHeight)
            srcX2 = srcWidth - 1
            srcY2 = srcHeight - 1
        Else
            srcWidth = Math.Abs(srcX2 - srcX1) + 1
            srcHeight = Math.Abs(srcY2 - srcY1) + 1
        End If

        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If destWidth = -1 Or destHeight = -1 Then
            destWidth = srcWidth
            destHeight = srcHeight
            tgtX2 = destWidth - 1
            tgtY2 = destHeight - 1
        Else
            tgtX2 = destX + destWidth - 1
            tgtY2 = destY + destHeight - 1
        End If


        ' Unlike the public variants, the ratios are computed here without a zero-size check, so
        ' callers pass a non-empty source rectangle.
        ratioX = destWidth / srcWidth
        ratioY = destHeight / srcHeight

        'copy the image Section
        Dim retVal As Integer
        Dim useDestY As Integer = destY
        Dim useSrcY As Integer = srcY1
        Dim useSrcX As Integer
        Dim useDestX As Integer
        Dim useSrcWidth As Integer
        Dim useSrcHeight As Integer
        Dim useDestWidth As Integer
        Dim useDestHeight As Integer

        Do
            If useSrcY + 1000 > srcY2 Then
                useSrcHeight = srcY2 - useSrcY + 1
            Else
                useSrcHeight = 1000
            End If
            ' The same per-tile truncation applies: a 1000-row tile at ratio 0.5 is drawn 500 rows
            ' high.
            useDestHeight = CInt(Fix(useSrcHeight * ratioY))
            useDestX = destX
            useSrcX = srcX1

            Do
                If useSrcX + 1000 > srcX2 Then
                    useSrcWidth = srcX2 - useSrcX + 1
                Else
                    useSrcWidth = 1000
                End If
                useDestWidth = CInt(Fix(useSrcWidth * ratioX))

                ' StretchBlt is used even for unscaled tiles, with the source and destination
                ' sizes simply equal.
                retVal = StretchBlt(destDC, useDestX, useDestY, useDestWidth, useDestHeight, srcDC, useSrcX, useSrcY, useSrcWidth, useSrcHeight, useRasterOp)

                useSrcX = useSrcX + useSrcWidth
                useDestX = useDestX + useDestWidth
            Loop Until useSrcX > srcX2
            useSrcY = useSrcY + useSrcHeight
            useDestY = useDestY + useDestHeight
        Loop Until useSrcY > srcY2

        Return (retVal <> 0)

    End Function


    ''' <summary>
    ''' Converts degrees to radians; for example, 90 gives π/2, about 1.5708, and 180 gives π.
    ''' </summary>
    Private Function Convert_Deg2Rad(ByVal numDegrees As Double) As Double

        Return numDegrees * Math.PI / 180.0

    End Function

    ''' <summary>
    ''' Reports the screen's size and bit depth as read from the screen DC. The DPI returned is the
    ''' desktop window's, used for both axes.
    ''' </summary>
    Public Sub Display_GetInfo(ByRef dispW As Integer,
                               ByRef dispH As Integer,
                               ByRef dpiX As Integer,
                               ByRef dpiY As Integer,
                               ByRef dispBitDepth As Integer)

        ' Pending window messages are processed before the screen is queried.
        Call System.Windows.Forms.Application.DoEvents()

        Dim hDC As IntPtr
        ' A window handle of IntPtr.Zero gives a DC for the whole screen, which is released
        ' further down.
        Dim hDCold As IntPtr = GetDC(IntPtr.Zero)
        Dim dm(0) As Byte
        Call UDT_InitDEVMODE(dm)

        ' These LOGPIXELS readings are overwritten below by the desktop window's DPI.
        dpiY = GetDeviceCaps(hDCold, LOGPIXELSY)  'log Pixels Y
        dpiX = GetDeviceCaps(hDCold, LOGPIXELSX)

        dispW = GetDeviceCaps(hDCold, 8) 'hor res.
        dispH = GetDeviceCaps(hDCold, 10) 'vert. res.
        dispBitDepth = GetDeviceCaps(hDCold, 12)

        Dim nColors As Integer = GetDeviceCaps(hDCold, COLORRES)
        ' hDC is never assigned, so it is IntPtr.Zero, matching the zero window handle that was
        ' passed to GetDC.
        Dim bReturn = ReleaseDC(hDC, hDCold)
        Dim deskhwnd As IntPtr = GetDesktopWindow()
        ' The single desktop DPI replaces both axes; for example, a display scaled to 150% reports
        ' 144 (96 × 1.5).
        Dim deskDPI As Integer = GetDpiForWindow(deskhwnd)
        dpiX = deskDPI
        dpiY = deskDPI

    End Sub

    ''' <summary>
    ''' Fills from 0,0 with a rectangle the size of the visible clip bounds, so a clip that starts
    ''' elsewhere gets a filled area of its size anchored at the origin. The Graphics stays open for
    ''' the caller; only the brush is disposed.
    ''' </summary>
    Public Sub Graphics_Clear(ByVal imgDC As Graphics, ByVal imgFillColor As Color)

        Dim br As SolidBrush = New SolidBrush(imgFillColor)
        imgDC.FillRectangle(br, 0, 0, imgDC.VisibleClipBounds.Width, imgDC.VisibleClipBounds.Height)
        br.Dispose()

    End Sub

    ''' <summary>
    ''' Returns a new bitmap with the colours inverted and leaves the input unchanged; the caller
    ''' owns and disposes the result. The matrix scales each colour channel by -1 and its last row
    ''' adds 1, so each channel c becomes 1 - c while alpha is kept. For example, RGB (51,0,255)
    ''' becomes (204,255,0).
    ''' </summary>
    Public Function Image_InvertColors(ByVal Image As Image) As Image
        Dim ia As New ImageAttributes
        Dim cm As New ColorMatrix(New Single()() _
            {New Single() {-1.0F, 0.0F, 0.0F, 0.0F, 0.0F},
             New Single() {0.0F, -1.0F, 0.0F, 0.0F, 0.0F},
             New Single() {0.0F, 0.0F, -1.0F, 0.0F, 0.0F},
             New Single() {0.0F, 0.0F, 0.0F, 1.0F, 0.0F},
             New Single() {1.0F, 1.0F, 1.0F, 0.0F, 1.0F}})
        ia.SetColorMatrix(cm)

        ' The copy keeps the input's size, pixel format and resolution, so only the colours
        ' change.
        Dim bm As New Bitmap(Image.Width, Image.Height, Image.PixelFormat)
        bm.SetResolution(Image.HorizontalResolution, Image.VerticalResolution)

        ' Graphics.FromImage throws for indexed pixel formats, so an indexed input image fails
        ' here.
        Dim gr As Graphics = Graphics.FromImage(bm)
        ' The colour matrix is applied to each pixel as the image is drawn one-to-one into the new
        ' bitmap.
        gr.DrawImage(Image, New Rectangle(0, 0, bm.Width, bm.Height), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, ia)
        gr.Dispose()
        ia.Dispose()

        Return bm
    End Function

    ''' <summary>
    ''' Fills the whole image with a new Graphics under the default SourceOver mode, so a
    ''' translucent fill colour blends over the existing pixels instead of replacing them. Both the
    ''' brush and the Graphics are disposed.
    ''' </summary>
    Public Sub Image_Clear(ByVal imgDC As Image, ByVal imgFillColor As Color)

        Dim destgfx As Graphics = Graphics.FromImage(imgDC)
        Dim br As SolidBrush = New SolidBrush(imgFillColor)
        destgfx.FillRectangle(br, 0, 0, imgDC.Width, imgDC.Height)
        br.Dispose()
        destgfx.Dispose()

    End Sub

    ''' <summary>
    ''' Returns False only for a zero handle; any other DC returns True after the fill path is
    ''' chosen by the bit depth of its selected bitmap. imgFillColor is a COLORREF value.
    ''' </summary>
    Public Function hDC_Clear(ByVal imgDC As IntPtr, ByVal imgFillColor As Integer) As Boolean

        If imgDC = IntPtr.Zero Then Return False
        Dim imgW As Integer
        Dim imgH As Integer
        Dim imgBitDepth As Integer = 0

        ' The handle from hDC_GetHBitMap is read for its width, height and bit depth. The size
        ' feeds the 32-bit and 24-bit clear routines.
        Dim hPen As IntPtr = hDC_GetHBitMap(imgDC)
        Call hDIB_GetInfo(hPen, imgW, imgH, 0, 0, imgBitDepth)

        Select Case imgBitDepth
            Case 32
                Call hDC_Clear32(imgDC, imgFillColor, imgW, imgH)
                Return True
            Case 24
                Call hDC_Clear24(imgDC, imgFillColor, imgW, imgH)
                Return True
            ' Other bit depths, such as 16, are filled with a GDI solid brush over the DC's full
            ' dimensions. The brush is deleted right after use.
            Case Else
                Dim maxWidth As Integer
                Dim maxHeight As Integer
                Call hDC_GetDimensions(imgDC, maxWidth, maxHeight)

                ' The RECT is held as a byte buffer and filled through the UDT helpers before
                ' being passed to FillRect_NoUDT.
                Dim rc(0) As Byte
                Call UDT_InitRECT(rc)
                Call UDT_SetRECT(rc, 0, 0, maxWidth, maxHeight)
                Dim hBrush As IntPtr = CreateSolidBrush(imgFillColor)
                Call FillRect_NoUDT(imgDC, rc, hBrush)
                Call DeleteObject(hBrush)
                Return True
        End Select

    End Function

    ''' <summary>
    ''' Creates a memory DC compatible with the screen, selects a new DIB of the requested size and
    ''' depth into it, and returns the DC. The caller owns the DC; hDC_Destroy takes it apart
    ''' together with its selected bitmap.
    ''' </summary>
    Public Function hDC_Create(ByVal imgW As Integer,
                               ByVal imgH As Integer,
                               ByVal imgBPP As Integer,
                               ByVal imgBackColor As Integer,
                               Optional ByVal doClearTheImage As Boolean = True) As IntPtr

        'returns an offscreen device context for the desired image
        Dim newDC As IntPtr
        Dim oldDC As IntPtr = CreateCompatibleDC(IntPtr.Zero)

        ' Depths other than 16, 24 and 32 become 24, so 8 becomes 24. Zero sizes become 1, and
        ' negative values pass through unchanged.
        If imgBPP <> 16 And imgBPP <> 24 And imgBPP <> 32 Then imgBPP = 24
        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1

        Dim oldBMP As IntPtr = hDIB_CreateForDC(imgW, imgH, imgBPP, Nothing, oldDC)

        ' SelectObject returns the object that was selected in the fresh DC before. That handle,
        ' kept in newDC, goes to hDIB_Destroy, and the new DIB stays selected in oldDC.
        newDC = SelectObject(oldDC, oldBMP)
        Call hDC_SetStretchToGray(oldDC, True)
        ' The clear runs after the DIB is selected, so it fills the new bitmap.
        If doClearTheImage = True Then Call hDC_Clear(oldDC, imgBackColor)
        Call hDIB_Destroy(newDC)
        Return oldDC

    End Function

    ''' <summary>
    ''' First asks hDIB_GetInfo about the object currently selected in the DC and returns any
    ''' nonzero result. Failing that, it looks the DC up in hDC_LoadedHandles and returns that
    ''' entry's stored currPtr. If neither succeeds, it returns IntPtr.Zero.
    ''' </summary>
    Public Function hDC_GetDIBpointer(ByVal hDC As IntPtr) As IntPtr

        'return the pointer for the current hDC, whether it was loaded or created
        Dim hPen As IntPtr = GetCurrentObject(hDC, 7)

        Dim srcGDI As IntPtr

        Dim i As Integer

        Dim dibWidth As Integer = 0
        Dim dibHeight As Integer = 0
        Dim dibXPels As Integer = 0
        Dim dibYPels As Integer = 0
        Dim dibBitCount As Integer = 0

        Dim retPtr As IntPtr = hDIB_GetInfo(hPen, dibWidth, dibHeight, dibXPels, dibYPels, dibBitCount)
        If retPtr <> IntPtr.Zero Then Return retPtr

        ' The bounds are inclusive, so slot hDC_MaxHandles is searched too; the first slot whose
        ' hdc matches wins.
        For i = 0 To hDC_MaxHandles
            With hDC_LoadedHandles(i)
                If .hdc = hDC Then

                    srcGDI = .currBMP
                    dibBitCount = 0
                    dibYPels = 0
                    dibXPels = 0
                    dibHeight = 0
                    dibWidth = 0
                    retPtr = hDIB_GetInfo(srcGDI, dibBitCount, dibYPels, dibXPels, dibHeight, dibWidth)
                    ' The stored currPtr is returned whatever the hDIB_GetInfo call just above
                    ' yields.
                    Return .currPtr
                End If
            End With
        Next i
        Return IntPtr.Zero

    End Function

    ''' <summary>
    ''' Halves both DPIs until the scaled pixel count fits outMaxPixels, then rounds the DPIs, size
    ''' and position up to integers. For example, 4000x3000 at 300 DPI with a maximum of 5,000,000
    ''' gives 12,000,000 at 300 DPI and then 3,000,000 at 150 DPI, so the output is 2000x1500 at 150
    ''' DPI.
    ''' </summary>
    Public Sub Image_ScaleSizeAndResolution(ByVal inpWidth As Integer, ByVal inpHeight As Integer, ByVal inpDPIx As Integer, ByVal inpDPIy As Integer, ByVal outMaxPixels As Integer, ByRef outWidth As Integer, ByRef outHeight As Integer, ByRef outDPIx As Integer, ByRef outDPIy As Integer, Optional ByVal inpPosX As Integer = 0, Optional ByVal inpPosY As Integer = 0, Optional ByRef outPosX As Integer = 0, Optional ByRef outPosY As Integer = 0)

        outDPIx = inpDPIx
        outDPIy = inpDPIy
        outWidth = inpWidth
        outHeight = inpHeight
        Dim newDPIx As Double = outDPIx
        Dim newDPIy As Double = outDPIy
        Dim newNumPixels As Double
        Do While True
            ' The size is recomputed from the original input each pass, so halving never compounds
            ' rounding errors.
            Dim newWidth As Double = inpWidth * newDPIx / inpDPIx
            Dim newHeight As Double = inpHeight * newDPIy / inpDPIy
            newNumPixels = newWidth * newHeight
            If newNumPixels > outMaxPixels Then
                newDPIx = newDPIx / 2
                newDPIy = newDPIy / 2
            Else
                Exit Do
            End If
        Loop
        ' DPIs that are not whole numbers after halving round up: 75 halves to 37.5, which becomes
        ' 38.
        outDPIx = Math_RoundDecimalUp(newDPIx)
        outDPIy = Math_RoundDecimalUp(newDPIy)
        ' VB's / operator is floating-point, so 150/300 is 0.5, not 0. With a DPI of 38 from 300,
        ' a width of 4000 becomes 506.67, which rounds up to 507.
        outWidth = Math_RoundDecimalUp(inpWidth * (outDPIx / inpDPIx))
        outHeight = Math_RoundDecimalUp(inpHeight * (outDPIy / inpDPIy))

        outPosX = Math_RoundDecimalUp(inpPosX * (outDPIx / inpDPIx))
        outPosY = Math_RoundDecimalUp(inpPosY * (outDPIy / inpDPIy))

    End Sub

    ''' <summary>
    ''' Acts as a ceiling. CInt rounds to nearest with ties to even, and a result below the input
    ''' gets 1 added: 1.2 becomes 1 then 2, 1.7 becomes 2, 2.5 becomes 2 then 3, 3.0 stays 3, and
    ''' -1.2 becomes -1.
    ''' </summary>
    Private Function Math_RoundDecimalUp(ByVal inpDecVal As Double) As Integer

        'round the decimal up to integer, i.e. 1.2 to 2
        Dim currDecVal = inpDecVal
        Dim roundedInt As Integer = CInt(inpDecVal)
        If currDecVal > roundedInt Then roundedInt = roundedInt + 1
        Return roundedInt

    End Function

    ''' <summary>
    ''' Collects every nonzero hdc in hDC_LoadedHandles while holding a lock on the table. The array
    ''' grows by one per match; when nothing matches, retArray is left as the caller passed it, so
    ''' callers should rely on retCount.
    ''' </summary>
    Public Sub hDC_GetOpenHandles(ByRef retArray() As IntPtr, ByRef retCount As Integer)
        retCount = 0
        SyncLock hDC_LoadedHandles
            For i = 0 To hDC_MaxHandles
                If hDC_LoadedHandles(i).hdc <> IntPtr.Zero Then
                    ReDim Preserve retArray(retCount)
                    retArray(retCount) = hDC_LoadedHandles(i).hdc
                    retCount = retCount + 1
                End If
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns True immediately for a zero handle. Otherwise it reads the DC's selected objects,
    ''' deletes the DC, destroys the palette, pen, font and bitmap, and clears the caller's variable
    ''' through ByRef, so a second call with the same variable also returns early.
    ''' </summary>
    Public Function hDC_Destroy(ByRef theDC As IntPtr) As Boolean

        If theDC = IntPtr.Zero Then Return True
        Dim objHandle As IntPtr
        Dim gdiPen As IntPtr
        Dim gdiBrush As IntPtr
        Dim gdiFont As IntPtr
        Dim gdiPal As IntPtr
        Dim gdiOther As IntPtr

        Dim retData As Boolean = False

        Call hDC_GetObjectHandles(theDC, objHandle, gdiPen, gdiBrush, gdiFont, gdiOther, gdiPal)

        ' Deleting the DC first means the objects are no longer selected into it when they are
        ' destroyed; DeleteObject fails on objects that are still selected.
        DeleteDC(theDC)
        Call hPal_Destroy(gdiPal)
        Call hPen_Destroy(gdiPen)
        Call hFont_Destroy(gdiFont)
        Call hDIB_Destroy(objHandle)

        theDC = IntPtr.Zero
        Return True

    End Function

    ''' <summary>
    ''' Sets one pixel to a COLORREF colour with SetPixelV. No success value is reported back.
    ''' </summary>
    Public Sub hDC_SetPixel(ByVal imageDC As IntPtr, ByVal pxlX As Integer, ByVal pxlY As Integer, ByVal pxlColor As Integer)

        SetPixelV(imageDC, pxlX, pxlY, pxlColor)

    End Sub

    ''' <summary>
    ''' Gets the modification date, the modification time and the attribute letters of a file.
    ''' </summary>
    ''' <param name="imgFileName">File name for which to get the properties.</param>
    ''' <returns>True if successful, false if supplied file does not exist.</returns>
    Public Function ImageFile_GetFileProps(ByVal imgFileName As String,
                                           ByRef imgFileModDate As String,
                                           ByRef imgFileModTime As String,
                                           ByRef imgFileAttribs As String) As Boolean

        ' The three outputs are cleared when the file is missing, so callers never see stale
        ' values alongside a False result.
        Dim fileProps As String

        If ImageFile_FileExists(imgFileName) = False Then
            imgFileModDate = ""
            imgFileModTime = ""
            imgFileAttribs = ""
            Return False
        End If

        ' FileDateTime returns a Date, which Option Strict Off converts to a string in the current
        ' culture's format. A time of exactly midnight is omitted from that string.
        fileProps = VB.FileSystem.FileDateTime(imgFileName)
        Dim strMod As String = ""
        Dim strModTime As String = ""

        Dim i As Integer
        ' The text is split at the first space into date and time. When there is no space, the
        ' whole string is the date and the time stays empty.
        i = InStr(fileProps, " ")

        If i > 0 Then
            strMod = Left(fileProps, i - 1)
            strModTime = Mid(fileProps, i + 1)
        Else
            strMod = fileProps
        End If

        Dim dFileAttributes As VB.FileAttribute = CType(GetAttr(imgFileName), VB.FileAttribute)
        Dim strAttr As String = ""

        ' Letters are appended in the fixed order A, R, S, H, D; for example, an archived
        ' read-only file gives "AR", and a file with none of these attributes gives an empty
        ' string.
        If (dFileAttributes And vbArchive) = vbArchive Then strAttr = strAttr + "A"
        If (dFileAttributes And vbReadOnly) = vbReadOnly Then strAttr = strAttr + "R"
        If (dFileAttributes And vbSystem) = vbSystem Then strAttr = strAttr + "S"
        If (dFileAttributes And vbHidden) = vbHidden Then strAttr = strAttr + "H"
        If (dFileAttributes And vbDirectory) = vbDirectory Then strAttr = strAttr + "D"

        imgFileModDate = strMod
        imgFileModTime = strModTime
        imgFileAttribs = strAttr
        Return True

    End Function

    ''' <summary>
    ''' A blank or whitespace-only name returns False without calling Dir. Any error from Dir is
    ''' swallowed, leaving strb empty and the result False. The attribute mask lets hidden, system
    ''' and read-only files count. Dir accepts wildcards, so a pattern returns True if any file
    ''' matches it.
    ''' </summary>
    Private Function ImageFile_FileExists(ByVal imageFileName As String) As Boolean

        Dim strb As String = ""
        On Error Resume Next
        If Trim(imageFileName) <> "" Then
            strb = Dir(imageFileName, FileAttribute.Archive Or FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)
        End If
        On Error GoTo 0
        Return (Len(strb) > 0)

    End Function


End Module
