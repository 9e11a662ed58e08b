' Gathers the Windows interop surface and shared state for GDI drawing: entry points from user32,
' gdi32, shcore, shell32, msimg32, kernel32 and msvcrt, the constant values passed to them, and
' module-level fields. Many GDI structures are not declared as types. Functions with a _NoUDT
' suffix take Byte arrays in their place, and the *_UDTsize constants give the byte length each
' buffer must have. Every declaration is Private, so only code in modDC can reach them. The fields
' are module-scoped and not thread-local, so one copy is shared by every caller and every thread.
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Windows.Xps.Packaging

''' <summary>
''' As a VB Module, every member is implicitly Shared: the fields below exist once per process and
''' keep their values between calls.
''' </summary>
Module modDC

    'DPI stuff:
    Private DPIawarenessSet As Boolean = False
    ''' <summary>
    ''' DPIawarenessPrev is an Integer to match the declared results of
    ''' Get/SetThreadDpiAwarenessContext, so a value read from one can be handed back to the setter;
    ''' DPIawarenessSet starts False.
    ''' </summary>
    Private DPIawarenessPrev As Integer = 0

    ''' <summary>
    ''' Acts on the whole process, unlike the thread-scoped context functions below; the Declare
    ''' form's default Ansi string handling does not matter because it takes no arguments.
    ''' </summary>
    Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' Affects only the calling thread and returns the context that was in effect before.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetThreadDpiAwarenessContext(ByVal dpiContext As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetThreadDpiAwarenessContext() As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetDesktopWindow() As IntPtr
    End Function

    ''' <summary>
    ''' Given the handle from GetDesktopWindow, this reads the desktop's DPI, where 96 is 100%
    ''' scale; for example, 144 means 150%.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetDpiForWindow(ByVal hWnd As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' System.Drawing.Point is two 32-bit integers, the same 8-byte layout as a Win32 POINT, so it
    ''' can be passed by value; dwFlags picks what comes back when the point lies on no monitor.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function MonitorFromPoint(ByVal pt As Point, ByVal dwFlags As UInt32) As IntPtr
    End Function

    ''' <summary>
    ''' Writes horizontal and vertical DPI through the two ByRef UInt32 outputs, and dpiType selects
    ''' which DPI measure is reported.
    ''' </summary>
    <DllImport("shcore.dll", SetLastError:=True)>
    Private Function GetDpiForMonitor(ByVal hMonitor As IntPtr, ByVal dpiType As Integer, ByRef outDPIx As UInt32, ByRef outDPIy As UInt32) As IntPtr
    End Function

    Private DIB_InitComplete As Boolean
    ''' <summary>
    ''' These three arrays start with one element (upper bound 0) rather than Nothing, so Length
    ''' reads 1 and UBound reads 0 from the start.
    ''' </summary>
    Private DIB_TwoPowers(0) As Double
    Private hdcDraw_PrevPrevRunPos(0) As Integer
    Private hdcDraw_PrevCurrRunPos(0) As Integer

    ''' <summary>
    ''' hdcDraw_PrevBuffer has no initializer, so it starts as Nothing rather than an empty String;
    ''' the counters start at 0 and the flags at False.
    ''' </summary>
    Private hdcDraw_PrevBuffer As String
    Private hdcDraw_PrevPrevRunCount As Integer
    Private hdcDraw_PrevCurrRunCount As Integer
    Private hdcDraw_PrevBlackRun As Boolean
    Private hdcDraw_PrevLineHitH As Boolean
    Private hdcDraw_PrevLineHitHnum As Integer
    Private hdcDraw_Prev1Dmode As Boolean

    Private hdcDraw_PrevImgX As Integer
    Private hdcDraw_PrevImgY As Integer
    Private hdcDraw_PrevCrX As Integer
    Private hdcDraw_PrevCrY As Integer
    ''' <summary>
    ''' A raw device-context handle is only a number to .NET, so keeping it here neither keeps the
    ''' DC alive nor releases it.
    ''' </summary>
    Private hdcDraw_PrevDC As IntPtr

    ''' <summary>
    ''' One full turn in radians, about 6.2832; a quarter turn is Tau / 4 = PI / 2, with PI coming
    ''' from the System.Math import.
    ''' </summary>
    Private Tau As Double = 2 * PI
    ''' <summary>
    ''' Values match GDI's arc-direction codes used by SetArcDirection and GetArcDirection, which
    ''' decide which way Arc and ArcTo sweep between their start and end points.
    ''' </summary>
    Private AD_CLOCKWISE As Integer = 2
    Private AD_COUNTERCLOCKWISE As Integer = 1

    ''' <summary>
    ''' The Unicode char set sends iconPath as UTF-16, and index is an in/out 16-bit WORD, hence
    ''' ByRef Short.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Function ExtractAssociatedIcon(ByVal hInst As IntPtr, ByVal iconPath As String,
                                           ByRef index As Short) As IntPtr
    End Function

    ''' <summary>
    ''' Closes kernel-object handles; GDI objects are released with DeleteObject, and DCs with
    ''' DeleteDC or ReleaseDC.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' Cdecl is required because C runtime functions leave stack cleanup to the caller, and count
    ''' is UIntPtr so it has size_t width on both 32-bit and 64-bit. The result is 0 when the first
    ''' count bytes match.
    ''' </summary>
    <DllImport("msvcrt.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Function memcmp(ByVal b1 As Byte(), ByVal b2 As Byte(), ByVal count As UIntPtr) As Integer
    End Function

    ''' <summary>
    ''' Fills the first byteCount bytes of b1 with the low byte of c, so c = 255 sets each byte to
    ''' &amp;HFF. byteCount must not exceed b1.Length, because the C function checks no bounds.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Private Function MemSet(ByVal b1 As Byte(), ByVal c As Integer, ByVal byteCount As Integer) As IntPtr
    End Function

    Private Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' Declare without a char set marshals strings as ANSI, which matches the CreateDCA alias.
    ''' </summary>
    Private Declare Function CreateDC_NoUDT Lib "gdi32" Alias "CreateDCA" (ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByRef lpInitData As Byte) As IntPtr
    ''' <summary>
    ''' A DC from GetDC must go back through ReleaseDC with the same hWnd, not through DeleteDC.
    ''' GetDC(IntPtr.Zero) returns the DC for the whole screen.
    ''' </summary>
    Private Declare Function GetDC Lib "user32" (ByVal hWnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' pBitmapInfo is a BITMAPINFO packed into bytes: a 40-byte header followed by the color table.
    ''' lpvBits receives the address of pixel memory that GDI allocates; that memory lives as long
    ''' as the returned bitmap and is freed by DeleteObject on it.
    ''' </summary>
    Private Declare Function CreateDIBSection_NoUDT Lib "gdi32" Alias "CreateDIBSection" (ByVal hdc As IntPtr, ByVal pBitmapInfo As Byte(), ByVal un As Integer, ByRef lpvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As UInt32) As IntPtr
    ''' <summary>
    ''' Pass a screen or window DC here: a fresh memory DC holds a 1x1 monochrome bitmap, so the
    ''' result would also be monochrome.
    ''' </summary>
    Private Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    ''' <summary>
    ''' lpBits is an IntPtr, so a pixel pointer such as the one CreateDIBSection_NoUDT returns
    ''' passes straight through; wUsage takes a DIB_ constant and dwRop a raster code such as
    ''' SRCCOPY.
    ''' </summary>
    Private Declare Function StretchDIBits_NoUDT_ByVal Lib "gdi32" Alias "StretchDIBits" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal wSrcWidth As Integer, ByVal wSrcHeight As Integer, ByVal lpBits As IntPtr, ByVal lpBitsInfo As Byte(), ByVal wUsage As Integer, ByVal dwRop As Integer) As Integer
    ''' <summary>
    ''' Writes un2 entries starting at index un1 into the DIB selected into hdc. Each RGBQUAD is
    ''' blue, green, red, reserved, so as a little-endian Integer pure red is &amp;HFF0000, whereas
    ''' the COLORREF form used elsewhere is &amp;HFF.
    ''' </summary>
    Private Declare Function SetDIBColorTable Lib "gdi32" (ByVal hdc As IntPtr, ByVal un1 As Integer, ByVal un2 As Integer, ByVal pcRGBQuad As Integer()) As Integer
    ''' <summary>
    ''' The buffer is a 4-byte LOGPALETTE header (version, entry count) followed by 4 bytes per
    ''' entry, so 256 entries take 4 + 4 * 256 = 1028 bytes.
    ''' </summary>
    Private Declare Function CreatePalette_NoUDT Lib "gdi32" Alias "CreatePalette" (ByVal lpLogPalette As Byte()) As IntPtr

    ''' <summary>
    ''' This is the ANSI variant. A negative nHeight requests a character height and a positive one
    ''' a cell height; fnWeight takes FW_ values such as FW_BOLD = 700.
    ''' </summary>
    Private Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (ByVal nHeight As Integer, ByVal nWidth As Integer, ByVal nEscapement As Integer, ByVal nOrientation As Integer, ByVal fnWeight As Integer, ByVal fdwItalic As Boolean, ByVal fdwUnderline As Boolean, ByVal fdwStrikeOut As Boolean, ByVal fdwCharSet As Integer, ByVal fdwOutputPrecision As Integer, ByVal fdwClipPrecision As Integer, ByVal fdwQuality As Integer, ByVal fdwPitchAndFamily As Integer, ByVal lpszFace As String) As IntPtr
    Private Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As IntPtr
    ''' <summary>
    ''' Each brush or pen created here belongs to the caller and must be freed with DeleteObject
    ''' once it is no longer selected into any DC.
    ''' </summary>
    Private Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As IntPtr
    ''' <summary>
    ''' nIndex takes an HS_ hatch index, for example HS_CROSS = 4.
    ''' </summary>
    Private Declare Function CreateHatchBrush Lib "gdi32" (ByVal nIndex As Integer, ByVal crColor As Integer) As IntPtr
    Private Declare Function CreatePatternBrush Lib "gdi32" (ByVal hBitmap As IntPtr) As IntPtr
    Private Declare Function CreateDIBPatternBrush Lib "gdi32" (ByVal hPackedDIB As IntPtr, ByVal wUsage As Integer) As IntPtr
    Private Declare Function SetArcDirection Lib "gdi32" (ByVal hdc As IntPtr, ByVal ArcDirection As Integer) As Integer
    Private Declare Function GetArcDirection Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    ''' <summary>
    ''' Draws a line from the current position to the arc's start, then the arc, and leaves the
    ''' current position at the arc's end; the angles are degrees, not the radians Tau measures.
    ''' </summary>
    Private Declare Function AngleArc Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal dwRadius As Integer, ByVal eStartAngle As Single, ByVal eSweepAngle As Single) As Integer
    ''' <summary>
    ''' Arc leaves the current position alone, while ArcTo also draws a line to the arc start and
    ''' moves the current position.
    ''' </summary>
    Private Declare Function Arc Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nXStartArc As Integer, ByVal nYStartArc As Integer, ByVal nXEndArc As Integer, ByVal nYEndArc As Integer) As Boolean
    ''' <summary>
    ''' Byte(,) point buffers hold packed POINTs of POINTAPI_UDTsize (8) bytes each, and nCount
    ''' counts points, not bytes: 3 points take 24 bytes. PolyBezier needs 3n+1 points, PolyBezierTo
    ''' 3n.
    ''' </summary>
    Private Declare Function Polygon_NoUDT Lib "gdi32" Alias "Polygon" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer
    Private Declare Function Polyline_NoUDT Lib "gdi32" Alias "Polyline" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer
    Private Declare Function PolyBezier_NoUDT Lib "gdi32" Alias "PolyBezier" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal cPoints As Integer) As Integer
    Private Declare Function ArcTo Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nXRadial1 As Integer, ByVal nYRadial1 As Integer, ByVal nXRadial2 As Integer, ByVal nYRadial2 As Integer) As Boolean
    Private Declare Function PolylineTo_NoUDT Lib "gdi32" Alias "PolylineTo" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer
    Private Declare Function PolyBezierTo_NoUDT Lib "gdi32" Alias "PolyBezierTo" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal cPoints As Integer) As Integer
    Private Declare Function LineTo Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    ''' <summary>
    ''' Between BeginPath and EndPath, drawing is recorded into the DC's path instead of painted.
    ''' Afterward StrokePath, FillPath, StrokeAndFillPath, FlattenPath or GetPath use that path, and
    ''' AbortPath discards it.
    ''' </summary>
    Private Declare Function BeginPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function EndPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function StrokePath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function FillPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    ''' <summary>
    ''' Valid only inside a BeginPath/EndPath bracket; it joins the figure's end back to its start.
    ''' </summary>
    Private Declare Function CloseFigure Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function StrokeAndFillPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function AbortPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer
    ''' <summary>
    ''' Replaces every curve in the path with line segments, so a following GetPath returns only
    ''' line points.
    ''' </summary>
    Private Declare Function FlattenPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer
    ''' <summary>
    ''' Called with nSize = 0, it returns the point count, which sizes lpPoints and lpTypeFirst (one
    ''' type byte per point) for a second call; GetPath_BYTES binds the same export but takes 8
    ''' bytes per point.
    ''' </summary>
    Private Declare Function GetPath Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal lpPoints As Point(), ByVal lpTypeFirst As Byte(), ByVal nSize As Integer) As Integer
    Private Declare Function GetPath_BYTES Lib "gdi32.dll" Alias "GetPath" (ByVal hdc As IntPtr, ByVal lpPoints As Byte(), ByVal lpTypeFirst As Byte(), ByVal nSize As Integer) As Integer
    Private Declare Function GetCurrentPositionEx Lib "gdi32.dll" (ByVal hDC As IntPtr, ByRef lpPoint As Point) As Boolean
    ''' <summary>
    ''' The bitmap must not be selected into a DC during this call. Each scan line in retBytes is
    ''' padded to a multiple of 4 bytes, so a 10-pixel 24-bit row of 30 bytes takes 32.
    ''' </summary>
    Private Declare Function GetDIBits Lib "gdi32" (ByVal hDC As IntPtr, ByVal hBMP As IntPtr, ByVal startScan As Integer, ByVal scanNumLines As Integer, ByVal retBytes As Byte(), ByRef retBMPinfo As Byte, ByVal uUsage As Integer) As Integer
    ''' <summary>
    ''' A new memory DC starts with a 1x1 monochrome bitmap selected.
    ''' </summary>
    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
    ''' <summary>
    ''' Returns the object it replaces; select that one back before DeleteDC or DeleteObject,
    ''' because a GDI object still selected into a DC is not deleted.
    ''' </summary>
    Private Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer
    ''' <summary>
    ''' uObjectType takes one of the OBJ_ constants below, such as OBJ_FONT = 6.
    ''' </summary>
    Private Declare Function GetCurrentObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal uObjectType As Integer) As IntPtr
    ''' <summary>
    ''' Both this and GetObject_NoUDT copy an object's description into a byte buffer of cbBuffer
    ''' bytes; a font from GetObjectA fills LOGFONT_UDTsize (60) bytes.
    ''' </summary>
    Private Declare Function GetObjectInfo Lib "gdi32" Alias "GetObject" (ByVal hGDIobj As IntPtr, ByVal cbBuffer As Integer, ByVal udtBytes As Byte()) As Integer
    ''' <summary>
    ''' A palette takes effect only after SelectPalette and then RealizePalette, in that order.
    ''' </summary>
    Private Declare Function SelectPalette Lib "gdi32" (ByVal hdc As IntPtr, ByVal hPalette As IntPtr, ByVal bForceBackground As Integer) As IntPtr
    Private Declare Function RealizePalette Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Private Declare Function SetTextColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer
    Private Declare Function SetBkMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nBkMode As Integer) As Integer
    ''' <summary>
    ''' The background color shows only in opaque mode: BM_OPAQUE = 2 and BM_TRANSPARENT = 1 match
    ''' the values SetBkMode takes.
    ''' </summary>
    Private Declare Function SetBkColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer
    ''' <summary>
    ''' nCount is the number of ANSI characters to draw; the string is not read up to a terminator.
    ''' </summary>
    Private Declare Function TextOut Lib "gdi32" Alias "TextOutA" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal lpString As String, ByVal nCount As Integer) As Integer
    Private Declare Function Ellipse Lib "gdi32" (ByVal hDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Private Declare Function SetStretchBltMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nStretchMode As Integer) As Integer
    ''' <summary>
    ''' After SetStretchBltMode selects HALFTONE, the brush origin must be reset through this call;
    ''' lppt receives the previous 8-byte origin.
    ''' </summary>
    Private Declare Function SetBrushOrgEx_NoUDT Lib "gdi32" Alias "SetBrushOrgEx" (ByVal hdc As IntPtr, ByVal nXOrg As Integer, ByVal nYOrg As Integer, ByVal lppt As Byte()) As Integer
    ''' <summary>
    ''' crTransparent is a COLORREF (&amp;H00BBGGRR), so source pixels equal to, for example,
    ''' &amp;HFF00FF (magenta) are not copied.
    ''' </summary>
    Private Declare Function TransparentBlt Lib "msimg32.dll" (ByVal hdc As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As IntPtr, ByVal xSrc As Int32, ByVal ySrc As Int32, ByVal nSrcWidth As Int32, ByVal nSrcHeight As Int32, ByVal crTransparent As Int32) As Boolean
    Private Declare Function GetPixel Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    ''' <summary>
    ''' lpRect is a 16-byte RECT of left, top, right, bottom as 32-bit ints; the right and bottom
    ''' edges are not filled.
    ''' </summary>
    Private Declare Function FillRect_NoUDT Lib "user32" Alias "FillRect" (ByVal hdc As IntPtr, ByVal lpRect As Byte(), ByVal hBrush As IntPtr) As Integer
    Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal dwRop As Integer) As Integer
    Private Declare Function StretchBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer
    Private Declare Function SetPixelV Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal crColor As Integer) As Integer
    ''' <summary>
    ''' The 4-byte BLENDFUNCTION is packed into an Integer: BlendOp in the low byte, then flags,
    ''' SourceConstantAlpha, and AlphaFormat in the high byte. Half opacity without per-pixel alpha
    ''' is 128 &lt;&lt; 16 = &amp;H800000.
    ''' </summary>
    Private Declare Function AlphaBlend_INTfunc Lib "gdi32" Alias "GdiAlphaBlend" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal blendFunction As Integer) As Integer
    ''' <summary>
    ''' hbmMask1bit must be a monochrome bitmap, and rop is a four-part code combining foreground
    ''' and background raster operations.
    ''' </summary>
    Private Declare Function MaskBlt Lib "gdi32" (ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal width As Integer, ByVal height As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal hbmMask1bit As IntPtr, ByVal xMask As Integer, ByVal yMask As Integer, ByVal rop As Integer) As Integer
    ''' <summary>
    ''' lpPoint receives the previous current position as 8 bytes, or may be Nothing.
    ''' </summary>
    Private Declare Function MoveToEx_NoUDT Lib "gdi32" Alias "MoveToEx" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal lpPoint As Byte()) As Integer
    Private Declare Function GetClipBox_NoUDT Lib "gdi32" Alias "GetClipBox" (ByVal hdc As IntPtr, ByVal lpRect As Byte()) As Integer
    Private Declare Function GetSysColor Lib "user32" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' cbString counts characters, and lpSize receives 8 bytes: cx followed by cy.
    ''' </summary>
    Private Declare Function GetTextExtentPoint32_NoUDT Lib "gdi32" Alias "GetTextExtentPoint32A" (ByVal hdc As IntPtr, ByVal lpsz As String, ByVal cbString As Integer, ByVal lpSize As Byte()) As Integer
    Private Declare Function GetObject_NoUDT Lib "gdi32" Alias "GetObjectA" (ByVal hObject As IntPtr, ByVal nCount As Integer, ByVal lpObject As Byte()) As Integer

    ''' <summary>
    ''' These match GDI's ALTERNATE and WINDING polygon fill modes.
    ''' </summary>
    Private Const POLYFILLMODE_ALTERNATE As Integer = 1
    Private Const POLYFILLMODE_WINDING As Integer = 2
    Private Const POLYFILLMODE_LAST As Integer = 2

    ''' <summary>
    ''' Values for the dwRop arguments of BitBlt, StretchBlt and StretchDIBits; SRCINVERT XORs the
    ''' source into the destination, so applying it twice restores the destination.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020
    Private Const SRCPAINT As Integer = &HEE0086
    Private Const SRCINVERT As Integer = &H660046
    Private Const SRCERASE As Integer = &H440328
    Private Const NOTSRCCOPY As Integer = &H330008
    Private Const NOTSRCERASE As Integer = &H1100A6
    Private Const MERGECOPY As Integer = &HC000CA
    Private Const MERGEPAINT As Integer = &HBB0226
    Private Const PATCOPY As Integer = &HF00021
    Private Const PATPAINT As Integer = &HFB0A09
    Private Const PATINVERT As Integer = &H5A0049
    Private Const DSTINVERT As Integer = &H550009
    Private Const BLACKNESS As Integer = &H42
    Private Const WHITENESS As Integer = &HFF0062

    Private Const OBJ_PEN As Integer = 1
    Private Const OBJ_BRUSH As Integer = 2
    Private Const OBJ_DC As Integer = 3
    Private Const OBJ_METADC As Integer = 4
    Private Const OBJ_PAL As Integer = 5
    Private Const OBJ_FONT As Integer = 6
    Private Const OBJ_BITMAP As Integer = 7

    Private Const BM_TRANSPARENT As Integer = 1
    Private Const BM_OPAQUE As Integer = 2
    Private Const BM_BKMODE_LAST As Integer = 2

    Private Const HS_HORIZONTAL As Integer = 0
    Private Const HS_VERTICAL As Integer = 1
    Private Const HS_FDIAGONAL As Integer = 2
    Private Const HS_BDIAGONAL As Integer = 3
    Private Const HS_CROSS As Integer = 4
    Private Const HS_DIAGCROSS As Integer = 5
    Private Const HS_FDIAGONAL1 As Integer = 6
    Private Const HS_BDIAGONAL1 As Integer = 7
    Private Const HS_SOLID As Integer = 8
    Private Const HS_DENSE1 As Integer = 9
    Private Const HS_DENSE2 As Integer = 10
    Private Const HS_DENSE3 As Integer = 11
    Private Const HS_DENSE4 As Integer = 12
    Private Const HS_DENSE5 As Integer = 13
    Private Const HS_DENSE6 As Integer = 14
    Private Const HS_DENSE7 As Integer = 15
    Private Const HS_DENSE8 As Integer = 16
    Private Const HS_NOSHADE As Integer = 17
    Private Const HS_HALFTONE As Integer = 18
    Private Const HS_SOLIDCLR As Integer = 19
    Private Const HS_DITHEREDCLR As Integer = 20
    Private Const HS_SOLIDTEXTCLR As Integer = 21
    Private Const HS_DITHEREDTEXTCLR As Integer = 22
    Private Const HS_SOLIDBKCLR As Integer = 23
    Private Const HS_DITHEREDBKCLR As Integer = 24
    Private Const HS_API_MAX As Integer = 25

    Private Const PS_SOLID As Integer = 0
    Private Const PS_DASH As Integer = 1
    Private Const PS_DOT As Integer = 2
    Private Const PS_DASHDOT As Integer = 3
    Private Const PS_DASHDOTDOT As Integer = 4
    Private Const PS_NULL As Integer = 5
    Private Const PS_INSIDEFRAME As Integer = 6
    Private Const PS_USERSTYLE As Integer = 7
    Private Const PS_ALTERNATE As Integer = 8
    Private Const PS_STYLE_MASK As Integer = &HF

    ''' <summary>
    ''' Cap and join flags sit in separate nibbles from the style (masks &amp;HF, &amp;HF00,
    ''' &amp;HF000), so they combine with Or without overlap: PS_DASH Or PS_ENDCAP_FLAT Or
    ''' PS_JOIN_BEVEL = &amp;H1201. Round is 0, so leaving a flag out means round.
    ''' </summary>
    Private Const PS_ENDCAP_ROUND As Integer = &H0
    Private Const PS_ENDCAP_FLAT As Integer = &H200
    Private Const PS_ENDCAP_MASK As Integer = &HF00

    Private Const PS_JOIN_ROUND As Integer = &H0
    Private Const PS_JOIN_BEVEL As Integer = &H1000
    Private Const PS_JOIN_MITER As Integer = &H2000
    Private Const PS_JOIN_MASK As Integer = &HF000

    'sizes of GDI components (structures, classes, enums, etc):
    Private Const RECT_UDTsize As Integer = (2 * 4) * 2
    ''' <summary>
    ''' RECT_UDTsize is four 32-bit ints, 16 bytes; POINTAPI_UDTsize is two, 8 bytes.
    ''' </summary>
    Private Const POINTAPI_UDTsize As Integer = 4 * 2

    ''' <summary>
    ''' Values for biCompression in the 40-byte header; BI_RGB means uncompressed pixels.
    ''' </summary>
    Private Const BI_RGB As Integer = 0
    Private Const BI_RLE8 As Integer = 1
    Private Const BI_RLE4 As Integer = 2
    Private Const BI_bitfields As Integer = 3
    Private Const BI_JPEG As Integer = 4
    Private Const BI_PNG As Integer = 5
    Private Const BI_CMYK As Integer = 11

    Private Const BITMAPINFOHEADER_UDTsize As Integer = 40
    Private Const RGBQUAD_UDTsize As Integer = 4
    ''' <summary>
    ''' This gives 40 + 4 * 256 = 1064 bytes, enough for any color table up to 8 bits per pixel.
    ''' </summary>
    Private Const BITMAPINFO_UDTsize As Integer = BITMAPINFOHEADER_UDTsize +
                                                  RGBQUAD_UDTsize * 256
                                                  '^number of 8-bpp palette entries

    Private Const CCHDEVICENAME As Integer = 32
    Private Const CCHFORMNAME As Integer = 32
    Private Const DEVMODE_UDTsize As Integer = 126

    'printer capability constants, only being used as necessary:
    Private Const DRIVERVERSION As Integer = 0
    ''' <summary>
    ''' Index values for GetDeviceCaps: HORZSIZE is millimetres, HORZRES is pixels, and LOGPIXELSX
    ''' is pixels per logical inch, so at 96 a one-inch line spans 96 pixels.
    ''' </summary>
    Private Const TECHNOLOGY As Integer = 2
    Private Const HORZSIZE As Integer = 4
    Private Const VERTSIZE As Integer = 6
    Private Const HORZRES As Integer = 8
    Private Const VERTRES As Integer = 10
    Private Const BITSPIXEL As Integer = 12
    Private Const PLANES As Integer = 14
    Private Const NUMBRUSHES As Integer = 16
    Private Const NUMPENS As Integer = 18
    Private Const NUMMARKERS As Integer = 20
    Private Const NUMFONTS As Integer = 22
    Private Const numColors As Integer = 24
    Private Const PDEVICESIZE As Integer = 26
    Private Const CURVECAPS As Integer = 28
    Private Const LINECAPS As Integer = 30
    Private Const POLYGONALCAPS As Integer = 32
    Private Const TEXTCAPS As Integer = 34
    Private Const CLIPCAPS As Integer = 36
    Private Const RASTERCAPS As Integer = 38
    Private Const ASPECTX As Integer = 40
    Private Const ASPECTY As Integer = 42
    Private Const ASPECTXY As Integer = 44
    Private Const LOGPIXELSX As Integer = 88
    Private Const LOGPIXELSY As Integer = 90
    Private Const SIZEPALETTE As Integer = 104
    Private Const NUMRESERVED As Integer = 106
    Private Const COLORRES As Integer = 108

    ''' <summary>
    ''' Weights run from 0 to 1000; FW_DONTCARE lets the font mapper choose.
    ''' </summary>
    Private Const FW_DONTCARE As Integer = 0
    Private Const FW_THIN As Integer = 100
    Private Const FW_BOLD As Integer = 700

    Private Const SIZE_UDTsize As Integer = 4 * 2
    Private Const BLACKONWHITE As Integer = 1
    Private Const WHITEONBLACK As Integer = 2
    Private Const COLORONCOLOR As Integer = 3
    Private Const HALFTONE As Integer = 4

    Private Const DIB_RGB_COLORS As Integer = 0 'color table in RGBs
    Private Const DIB_PAL_COLORS As Integer = 1 'color table in palette indices

    ''' <summary>
    ''' An ANSI LOGFONT is 28 bytes of fields plus a 32-byte face name; the LOGPALETTE size covers
    ''' only its header.
    ''' </summary>
    Private Const LOGFONT_UDTsize As Integer = 60
    Private Const PALETTEENTRY_UDTsize As Integer = 4
    Private Const LOGPALETTE_UDTsize As Integer = 4

    ''' <summary>
    ''' A VB array bound is the upper index, so this table has 251 slots, indices 0 through 250.
    ''' </summary>
    Private Const hDC_MaxHandles As Integer = 250
    Private hDC_LoadedHandles(hDC_MaxHandles) As hDC_Handles
End Module
