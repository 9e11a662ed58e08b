' Converts colors between packed integers, YCbCr, 15-bit and 1-bit forms, builds color tables, and
' sizes raw byte buffers laid out like Win32 structures such as BITMAPINFO and LOGPALETTE. Packed
' colors use the RGB() layout, with red in the low byte, and Option Strict Off lets the many
' Double-to-Integer assignments round implicitly. Color tables and buffers feed
' hDC_Create_WithColorTable, which builds a memory DC holding a DIB and a realized palette; the
' gradient routines then paint into a DC one line at a time. The thread DPI-awareness routines
' share DPIawarenessSet and DPIawarenessPrev, so each Ensure call is meant to be undone by
' Display_DPI_RestoreDPIawareness. GDI handles returned by the brush and display functions belong
' to the caller and are released with the matching destroy or close routine.
Option Strict Off
Option Explicit On

Imports System.Windows.Media.Imaging

Partial Module modDC

    ''' <summary>
    ''' Same value as the GDI extended-pen flag for square line ends, meant to be combined with
    ''' other pen flags by Or.
    ''' </summary>
    Private Const PS_ENDCAP_SQUARE As Integer = 256

#Region "Conversion of Unix-format to Windows-format"

#End Region

#Region "Color conversion functions"

    ''' <summary>
    ''' Uses the JPEG/JFIF full-range equations, with Cb and Cr centred on 128, so Y=128, Cb=128,
    ''' Cr=128 gives gray 128,128,128. Each channel is rounded to Integer on assignment and then
    ''' clamped: Y=255 with Cr=255 gives red 255+1.402*127, about 433, which is clamped to 255. The
    ''' clamped channels are written back through the ByRef arguments, and the packed color is also
    ''' returned.
    ''' </summary>
    Public Function Color_YCbCr_2_RGB(yValue As Double, CbValue As Double, CrValue As Double, ByRef rgbRed As Integer, ByRef rgbGreen As Integer, ByRef rgbBlue As Integer) As Integer
        rgbRed = yValue + 1.402 * (CrValue - 128)
        rgbGreen = yValue - 0.34414 * (CbValue - 128) - 0.71414 * (CrValue - 128)
        rgbBlue = yValue + 1.772 * (CbValue - 128)
        If rgbRed > 255 Then rgbRed = 255
        If rgbRed < 0 Then rgbRed = 0
        If rgbGreen > 255 Then rgbGreen = 255
        If rgbGreen < 0 Then rgbGreen = 0
        If rgbBlue > 255 Then rgbBlue = 255
        If rgbBlue < 0 Then rgbBlue = 0
        Return RGB(rgbRed, rgbGreen, rgbBlue)
    End Function

    ''' <summary>
    ''' Swaps the two values so that valLOW &lt;= valHIGH afterwards. In a single-line If, every
    ''' statement after the colons runs only when the condition holds.
    ''' </summary>
    Private Sub hDC_SetLowHigh_Single(ByRef valLOW As Single, ByRef valHIGH As Single)
        If valLOW > valHIGH Then Dim tempval As Single : tempval = valHIGH : valHIGH = valLOW : valLOW = tempval
    End Sub

    ''' <summary>
    ''' Integer version of the swap above; equal values are left unchanged.
    ''' </summary>
    Private Sub hDC_SetLowHigh_Long(ByRef valLOW As Integer, ByRef valHIGH As Integer)
        If valLOW > valHIGH Then Dim tempval As Integer : tempval = valHIGH : valHIGH = valLOW : valLOW = tempval
    End Sub

#End Region

#Region "UDT initialization functions"
    ''' <summary>
    ''' The 40-byte buffer starts as zeros, so putting 40 in byte 0 makes the little-endian size
    ''' field at offset 0 read as 40.
    ''' </summary>
    Private Sub UDT_InitBITMAPINFOHEADER(ByRef udtBytes() As Byte)
        '/// set first value of length to 40, because this is an implied padding value for byteOverhead
        ReDim udtBytes(40 - 1) 'size of Byte = 1, size of BITMAPINFOHEADER = 40
        udtBytes(0) = 40
    End Sub

    Public Sub UDT_InitLOGFONT(ByRef udtBytes() As Byte)
        ' Returns a zero-filled buffer whose length is set by LOGFONT_UDTsize; any field values
        ' must be written by the caller.
        ReDim udtBytes(LOGFONT_UDTsize - 1) 'size of Byte = 1, size of LOGFONT = LOGFONT_UDTsize
    End Sub

    ''' <summary>
    ''' The buffer has a 4-byte header, then 4 bytes per palette entry, so 16 entries give 4 + 64 =
    ''' 68 bytes. The entry count is stored as a little-endian Short at offsets 2 and 3, while
    ''' offsets 0 and 1 stay zero.
    ''' </summary>
    Public Sub UDT_InitLOGPALETTE(ByRef udtBytes() As Byte, palNumEntries As Short)
        ReDim udtBytes(4 + palNumEntries * 4 - 1)

        Dim byteCopy(1) As Byte 'stores two bytes
        byteCopy = BitConverter.GetBytes(palNumEntries)
        Array.Copy(byteCopy, 0, udtBytes, 2, 2) 'store value in third and fourth bytes
    End Sub

    Private Sub UDT_InitRGBQUAD(ByRef udtBytes() As Byte)
        ReDim udtBytes(4 - 1) 'sizeof(RGBQUAD) = 4
    End Sub

    Private Sub UDT_InitPALETTEENTRY(ByRef udtBytes() As Byte)
        ReDim udtBytes(4 - 1) 'sizeof(PALETTEENTRY) = 4
    End Sub

    ''' <summary>
    ''' The buffer is the 40-byte header followed by one 4-byte color slot per entry, so 256 colors
    ''' give 1064 bytes. Only the size field is set here; the color slots stay zero until they are
    ''' filled.
    ''' </summary>
    Private Sub UDT_InitBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, numColors As Integer)
        '/// set first value of length to 40, because this is an implied padding value for byteOverhead
        Dim byteOverhead As Integer = 40 + numColors * 4
        ReDim udtBytes(byteOverhead - 1) 'BITMAPINFO + (numColors-1) * RGBQUAD
        udtBytes(0) = 40 '(1st byte = 40 AND array size = byteOverhead) implies padding
    End Sub

    ''' <summary>
    ''' Writing 40 as a 4-byte little-endian Integer at offset 0 stores the same bytes as the single
    ''' assignment just before it.
    ''' </summary>
    Private Sub UDT_InitBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte)
        ReDim udtBytes(40 - 1) 'sizeof(BITMAPINFO) = 40
        udtBytes(0) = 40 '(1st byte = 40 AND array size = byteOverhead) implies padding
        Dim byteCopy(3) As Byte '4 bytes = 32 bits
        byteCopy = BitConverter.GetBytes(40)
        Array.Copy(byteCopy, 0, udtBytes, 0, 4)
    End Sub
#End Region

#Region "Byte array manipulation"

    ' When setting the bytes of a bit depth not divisible by 8, often a starting point is specified
    ' Since bytes contain 8 bits each, you have to reach into a byte and set *part* of it
    '   For example, to set bytes with a bit depth of 1, you set each byte bit by bit
    Private Sub ArrayB_SetBits_FromBytes(ByRef byteArray() As Byte, startBit_FromLeft As Integer, ByRef ByteArrayOfBits() As Byte, ByRef numBitsToSet As Integer)
        ' Bits are copied most-significant first, in both the source and the target. Start bit 10
        ' selects target byte 1 (10 \ 8), and 7 - (10 Mod 8) = 5 is the position passed to
        ' BYTE_SetBitAsBOOL. The source is always read from bit 0 of ByteArrayOfBits onward. Both
        ' arrays must be long enough to hold numBitsToSet bits from their starting points.
        Dim arrayIndex As Integer
        Dim targetBit_FromLeft As Integer
        Dim bitArrayBit_FromLeft As Integer
        Dim bitArrayIndex As Integer
        Dim BitVal As Boolean

        targetBit_FromLeft = startBit_FromLeft Mod 8 'find the remainder
        targetBit_FromLeft = 7 - targetBit_FromLeft 'need to go from right to left
        arrayIndex = startBit_FromLeft \ 8

        bitArrayBit_FromLeft = 7 'check the leftmost bit of each byte
        bitArrayIndex = 0 'go from left array item to right array item

        For i As Integer = 0 To numBitsToSet - 1
            BitVal = BYTE_GetBitAsBOOL(ByteArrayOfBits(bitArrayIndex), bitArrayBit_FromLeft)
            BYTE_SetBitAsBOOL(byteArray(arrayIndex), targetBit_FromLeft, BitVal)
            ' Each position counter moves right one bit; when it drops below 0 it wraps to 7 and
            ' the counter moves to the next byte. The source and target wrap on their own, so a
            ' target start that is not byte-aligned still reads the source bits in order.
            targetBit_FromLeft -= 1
            If targetBit_FromLeft < 0 Then
                targetBit_FromLeft = 7
                arrayIndex += 1
            End If
            bitArrayBit_FromLeft -= 1
            If bitArrayBit_FromLeft < 0 Then
                bitArrayBit_FromLeft = 7
                bitArrayIndex += 1
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Returns False, and copies nothing, when the source is empty or Nothing, or when srcFirstItem
    ''' is past srcLastItem. A srcLastItem of -1 means the last source element. The destination
    ''' grows with ReDim Preserve when it is too short but is never shrunk. Example: a 5-element
    ''' source copied from index 1 into index 2 copies 4 items, so the destination is grown to upper
    ''' bound 5 when needed.
    ''' </summary>
    Private Function ArrayL_CopyTo_ArrayL(ByRef srcArray() As Integer, ByRef dstArray() As Integer, Optional ByVal srcFirstItem As Integer = 0, Optional ByVal srcLastItem As Integer = -1, Optional dstFirstItem As Integer = 0) As Boolean
        Dim srcUbound As Integer = -1
        srcUbound = ArrayL_GetUBound(srcArray)
        If srcUbound = -1 Then Return False

        If srcLastItem = -1 Then srcLastItem = srcUbound
        If srcFirstItem > srcLastItem Then Return False
        Dim ItemsToCopy As Integer = srcLastItem - srcFirstItem + 1
        Dim dstLastItem As Integer = -1
        dstLastItem = ArrayL_GetUBound(dstArray)
        If dstLastItem < dstFirstItem + ItemsToCopy - 1 Then
            ReDim Preserve dstArray(dstFirstItem + ItemsToCopy - 1)
            dstLastItem = dstFirstItem + ItemsToCopy - 1
        End If

        Array.Copy(srcArray, srcFirstItem, dstArray, dstFirstItem, ItemsToCopy)
        Return True
    End Function

    ''' <summary>
    ''' UBound throws on a Nothing array, and On Error Resume Next turns that into the starting
    ''' value of -1. An empty array also gives -1, so callers treat -1 as "no elements" in both
    ''' cases.
    ''' </summary>
    Public Function ArrayL_GetUBound(ByRef longArray() As Integer) As Integer
        Dim returnValue As Integer = -1
        On Error Resume Next
        returnValue = UBound(longArray)
        On Error GoTo 0
        Return returnValue
    End Function

    ''' <summary>
    ''' String-array version of the -1-on-Nothing upper bound.
    ''' </summary>
    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Integer
        Dim returnValue As Integer = -1
        On Error Resume Next
        returnValue = UBound(stringArray)
        On Error GoTo 0
        Return returnValue
    End Function

    ''' <summary>
    ''' Byte-array version of the -1-on-Nothing upper bound.
    ''' </summary>
    Private Function ArrayB_GetUBound(ByRef byteArray() As Byte) As Integer
        Dim returnValue As Integer = -1
        On Error Resume Next
        returnValue = UBound(byteArray)
        On Error GoTo 0
        Return returnValue
    End Function
#End Region

#Region "DIB conversion Functions"
    Private Sub DIB_InitConstants()
        ' DIB_InitComplete makes this a one-time setup: later calls return at once, and the powers
        ' of two from 2^0 to 2^63 are not rebuilt.
        If DIB_InitComplete Then Exit Sub

        ReDim DIB_TwoPowers(63)
        For i As Integer = 0 To 63
            DIB_TwoPowers(i) = 2 ^ i
        Next i

        DIB_InitComplete = True
    End Sub

    ''' <summary>
    ''' Packs a color into 5 bits per channel, with red in bits 10-14 of the 16-bit value, green
    ''' split across the two bytes, and blue in bits 0-4. The low 3 bits of green go into the top of
    ''' loByte, and the top 2 bits go into the bottom of hiByte. White gives 31,31,31, g1 = 7, g2 =
    ''' 3, loByte = 7*32+31 = 255 and hiByte = 3+31*4 = 127, which is &amp;H7FFF.
    ''' </summary>
    Public Sub Color_Long_2_RGB15(aColor As Integer, ByRef hiByte As Byte, ByRef loByte As Byte)
        Dim Rvalue As Integer, Gvalue As Integer, Bvalue As Integer
        Color_Long_2_RGB(aColor, Rvalue, Gvalue, Bvalue)
        Rvalue = Rvalue \ 8 '\ divide and round to zero
        Gvalue = Gvalue \ 8
        Bvalue = Bvalue \ 8

        Dim g1 As Integer, g2 As Integer
        g1 = Gvalue Mod 8
        ' Gvalue - g1 is a multiple of 8, so this division is exact even though / yields a Double.
        g2 = (Gvalue - g1) / 8
        loByte = CByte(g1 * 32 + Bvalue)
        hiByte = CByte(g2 + Rvalue * 4)
    End Sub

    ''' <summary>
    ''' A value with the sign bit set is read as a system-color index: the flag is cleared, the low
    ''' byte is kept, and the system color is fetched. So &amp;H8000000F asks for index 15. Any
    ''' value without the sign bit is already a color and is returned unchanged.
    ''' </summary>
    Public Function Color_SystemColor_2_Long(sysColor As Integer) As Integer
        '/// check sign bit
        If (sysColor And &H80000000) = 0 Then
            'positive, so do stuff
            Return sysColor
        Else
            'negative, so do stuff
            Return GetSysColor((sysColor Xor &H80000000) Mod 256)
        End If
    End Function

    ''' <summary>
    ''' Builds a table of 2^imgBitDepth entries. Depth 1 gives white at index 0 and black at index
    ''' 1. Depth 4 gives the 16 QBColor colors, and depth 8 gives a 256-step gray ramp. For depth 16
    ''' the code steps through 32 levels per channel.
    ''' </summary>
    Public Function ColorTable_CreateBasicTable(imgBitDepth As Integer, ByRef retColorTable() As Integer) As Boolean
        Dim numColors As Integer
        Dim curColor As Integer
        Dim curGray As Integer

        Dim numSteps As Double, stepSize As Double
        Dim curR As Double, curG As Double, curB As Double

        numColors = 2 ^ imgBitDepth
        ReDim retColorTable(numColors - 1)

        If imgBitDepth = 1 Then
            retColorTable(0) = ColorTranslator.ToOle(Color.White)
            retColorTable(1) = ColorTranslator.ToOle(Color.Black)
            Return True
        End If

        If imgBitDepth = 4 Then
            Dim tempQBcolor As Integer
            For tempQBcolor = 0 To 15
                retColorTable(tempQBcolor) = QBColor(tempQBcolor)
            Next tempQBcolor
            Return True
        End If

        If imgBitDepth = 8 Then
            numSteps = 6
            For curGray = 0 To 255
                retColorTable(curGray) = RGB(curGray, curGray, curGray)
            Next curGray
            Return True
        End If

        If imgBitDepth = 16 Then numSteps = 32

        ' With 32 levels the step is 255/31, about 8.23. The value in curB changes fastest, then
        ' curG, then curR. Because curB is passed as RGB's first argument, it ends up in the red
        ' channel. The loop stops when curR passes 255 or the table is full, and any entries it
        ' does not reach stay 0.
        stepSize = 255 / (numSteps - 1)
        Do
            retColorTable(curColor) = RGB(CInt(curB), CInt(curG), CInt(curR))
            curColor += 1
            curB += stepSize
            If curB > 255 Then
                curB = 0
                curG += stepSize
                If curG > 255 Then
                    curG = 0
                    curR += stepSize
                    If curR > 255 Then
                        Exit Do
                    End If
                End If
            End If
        Loop Until curColor > 2 ^ imgBitDepth - 1
        Return True
    End Function

    ''' <summary>
    ''' Fills the table by linear interpolation from startColor at index 0 to endColor at the last
    ''' index, including both ends. At depth 2 from black to pure red, red comes out as 0, 85, 170
    ''' and 255. Math.Max keeps the divisor at 1 for a one-entry table (depth 0), so that entry is
    ''' just startColor. CInt rounds each channel, and each channel is clamped to 0..255.
    ''' </summary>
    Public Function ColorTable_CreateComponentTable(imgBitDepth As Integer, startColor As Integer, endColor As Integer, ByRef retColorTable() As Integer) As Boolean
        Dim table_numColors As Integer
        Dim tableColor As Integer
        Dim tempColor As Integer
        Dim Rrange As Double, Grange As Double, brange As Double
        Dim Rbase As Double, Gbase As Double, Bbase As Double
        Dim Rvalue As Integer, Gvalue As Integer, Bvalue As Integer

        table_numColors = 2 ^ imgBitDepth
        ReDim retColorTable(table_numColors - 1)
        Color_Long_2_RGB(startColor, Rvalue, Gvalue, Bvalue)

        Rbase = CDbl(Rvalue)
        Gbase = CDbl(Gvalue)
        Bbase = CDbl(Bvalue)
        Color_Long_2_RGB(endColor, Rvalue, Gvalue, Bvalue)
        Rrange = CDbl(Rvalue) - Rbase
        Grange = CDbl(Gvalue) - Gbase
        brange = CDbl(Bvalue) - Bbase

        For tempColor = 0 To table_numColors - 1
            Rvalue = CInt(Rbase + Rrange * tempColor / Math.Max(table_numColors - 1, 1)) : Gvalue = CInt(Gbase + Grange * tempColor / Math.Max(table_numColors - 1, 1)) : Bvalue = CInt(Bbase + brange * tempColor / Math.Max(table_numColors - 1, 1))
            If Rvalue > 255 Then Rvalue = 255
            If Rvalue < 0 Then Rvalue = 0
            If Gvalue > 255 Then Gvalue = 255
            If Gvalue < 0 Then Gvalue = 0
            If Bvalue > 255 Then Bvalue = 255
            If Bvalue < 0 Then Bvalue = 0
            tableColor = RGB(Rvalue, Gvalue, Bvalue)
            retColorTable(tempColor) = tableColor
        Next tempColor

        Return True
    End Function

    ''' <summary>
    ''' byteOverhead is used twice: first as the bytes per scan line, to get the total bits size
    ''' (stride * imgH), and then as the color count 2^imgBPP passed with the table. Unsupported
    ''' depths fall back to 1 bit. The buffer's room for colors comes from numColors, which is set
    ''' apart from the 2^imgBPP count.
    ''' </summary>
    Private Sub DIB_CreateBITMAPINFO_WithColorTable(imgW As Integer, imgH As Integer, imgBPP As Integer, numColors As Integer, ByRef imgColorTable() As Integer, ByRef retBitmapInfoBytes() As Byte)
        Dim imgBitsUBound As Integer
        Dim byteOverhead As Integer 'width of bytes in line

        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1
        byteOverhead = DIB_GetBytesPerScanLine(imgW, imgBPP)
        imgBitsUBound = byteOverhead * imgH 'total size of buffer

        byteOverhead = 2 ^ imgBPP 'bit depth determines number of colors

        UDT_InitBITMAPINFO_WithColorTable(retBitmapInfoBytes, numColors)
        UDT_SetBITMAPINFO_WithColorTable(retBitmapInfoBytes,
                                         imgW, imgH, 1, imgBPP, 0, imgBitsUBound, 0, 0, byteOverhead, imgColorTable)
    End Sub


#End Region

#Region "Color to 1-bit"

    ''' <summary>
    ''' Returns True for black output and False for white. Exact black and exact white are decided
    ''' before any conversion, so white always stays white. Any other color goes to black unless the
    ''' y value from Color_RGB_2_YCbCr is above maxYellow (default 120).
    ''' </summary>
    Public Function Color_Long_2_1bit(aColor As Integer, Optional maxYellow As Integer = 120) As Boolean
        'returns black if true, white if false

        If aColor = ColorTranslator.ToOle(Color.Black) Then Return True

        'XPS prints white as transparent (which is not what we want in most cases)
        'so return false for white colors (preserve white), but anything else is black
        If aColor = ColorTranslator.ToOle(Color.White) Then Return False

        Dim RVal As Integer, GVal As Integer, BVal As Integer
        Dim y As Double
        Dim cb As Double = 0
        Dim cr As Double = 0
        Color_Long_2_RGB(aColor, RVal, GVal, BVal)
        Color_RGB_2_YCbCr(RVal, GVal, BVal, y, cb, cr)
        If y > maxYellow Then Return False 'white
        Return True 'black
    End Function

    ''' <summary>
    ''' Same threshold test as Color_Long_2_1bit, without the exact black and white shortcuts.
    ''' </summary>
    Public Function Color_RGB_2_1bit(Rvalue As Integer, Gvalue As Integer, Bvalue As Integer, Optional maxYellow As Integer = 120) As Boolean
        'returns black if true, white if false

        Dim y As Double
        Dim cb As Double = 0
        Dim cr As Double = 0
        Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, y, cb, cr)
        If y > maxYellow Then Return False 'white
        Return True 'black
    End Function

#End Region

#Region "Win10 approach to DPI awareness"

    ' /// Described here:
    ' /// https://docs.microsoft.com/en-us/windows/win32/hidpi/setting-the-default-dpi-awareness-for-a-process

    Public Sub Display_DPI_EnsureDPIawareness_Current()
        ' As in the other guarded Ensure routines, only the first call before a restore has any
        ' effect. The context it replaces is kept in DPIawarenessPrev for
        ' Display_DPI_RestoreDPIawareness.
        If DPIawarenessSet Then Exit Sub
        DPIawarenessSet = True
        ' Reads the thread's current context and sets it again. The mode does not change, but the
        ' flag and saved context are set, so later guarded Ensure calls do nothing until a
        ' restore.
        DPIawarenessPrev = GetThreadDpiAwarenessContext()
        SetThreadDpiAwarenessContext(DPIawarenessPrev)
    End Sub

    Public Sub Display_DPI_EnsureDPIawareness_Unaware()
        If DPIawarenessSet Then Exit Sub
        DPIawarenessSet = True
        ' -1 is the Win32 pseudo-handle for DPI-unaware. SetThreadDpiAwarenessContext returns the
        ' context it replaces, which becomes the one to restore.
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-1)
    End Sub

    Public Sub Display_DPI_EnsureDPIawareness_LoadPresentationCore()
        ' /// need a PresentationCore routine it seems,
        'otherwise DPI awareness is not applied sometimes!
        Dim PCinitializer As BitmapSource()
    End Sub

    ''' <summary>
    ''' Unlike the guarded variants, this one always applies the system-aware context (-2). It
    ''' records the previous context only when no earlier Ensure call had already saved one, so a
    ''' later restore still returns to the original context. Exceptions from either API call are
    ''' swallowed, so the routine never fails; it also marks the process DPI-aware through
    ''' SetProcessDPIAware.
    ''' </summary>
    Public Sub Display_DPI_EnsureDPIawareness_SystemAware()
        Dim DPIawarenessSetBackup As Boolean = DPIawarenessSet
        DPIawarenessSet = True
        Dim result As Integer = 0
        Try
            result = SetThreadDpiAwarenessContext(-2)
            If Not DPIawarenessSetBackup Then DPIawarenessPrev = result
        Catch ex As Exception

        End Try
        Try
            SetProcessDPIAware()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Display_DPI_EnsureDPIawareness_PerMonitorAware()
        If DPIawarenessSet Then Exit Sub
        DPIawarenessSet = True
        ' -3 is the Win32 pseudo-handle for per-monitor DPI awareness.
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-3)
    End Sub

    Public Sub Display_DPI_EnsureDPIawareness_PerMonitorAwareV2()
        If DPIawarenessSet Then Exit Sub
        DPIawarenessSet = True
        ' -4 is the Win32 pseudo-handle for per-monitor awareness version 2.
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-4)
    End Sub

    Public Sub Display_DPI_EnsureDPIawareness_Unaware_GDIscaled()
        If DPIawarenessSet Then Exit Sub
        DPIawarenessSet = True
        ' -5 is the Win32 pseudo-handle for DPI-unaware with GDI scaling.
        DPIawarenessPrev = SetThreadDpiAwarenessContext(-5)
    End Sub

    Public Sub Display_DPI_RestoreDPIawareness()
        ' Does nothing unless an Ensure call set the flag. Clearing the flag and the saved context
        ' lets the next Ensure call save a new previous context.
        If Not DPIawarenessSet Then Exit Sub
        DPIawarenessSet = False
        SetThreadDpiAwarenessContext(DPIawarenessPrev)
        DPIawarenessPrev = 0
    End Sub

#End Region

#Region "Display device context (DC) functions"
    'DC descriptor tag= "DD_"

    Public Sub Display_CloseDC(dispDC As IntPtr)
        ' Releases a screen DC obtained with a null window, as Display_OpenDC does, so every
        ' Display_OpenDC handle should come back through here.
        ReleaseDC(IntPtr.Zero, dispDC)
    End Sub

    Public Function Display_OpenDC() As IntPtr
        ' A null window handle gets a DC for the whole screen.
        Return GetDC(IntPtr.Zero)
    End Function

#End Region

#Region "Hatch Brush functions"
    'hBrush descriptor tag= "hBR_"

    Public Function hBrush_CreateSolidBrush(brushColor As Integer) As IntPtr
        ' The returned GDI brush must later be freed with hBrush_Destroy.
        Return CreateSolidBrush(brushColor)
    End Function

    ''' <summary>
    ''' Line breaks are removed first, so a pattern string may be written over several lines. Type 8
    ''' makes a solid brush, and types 9 to 16 (&amp;H9 to &amp;H10 in hex) make a 1-bit pattern
    ''' brush from the string. -1 makes an 8x8 all-"0" pattern, and any other value is passed to
    ''' GDI's CreateHatchBrush as a hatch style.
    ''' </summary>
    Public Function hBrush_CreateHatchBrush(brushColor As Integer, hatchType As Integer, hatchPatternStr As String, hatchPatternWidth As Integer, hatchPatternHeight As Integer, ByRef hatchPatternDC As IntPtr) As IntPtr
        'Begin simulation of semi-transparent brush, if necessary
        hatchPatternStr = Replace(hatchPatternStr, vbCrLf, "")

        If hatchType = &H8 Then
            Return CreateSolidBrush(brushColor)
        ElseIf hatchType >= &H9 And hatchType <= &H10 Then
            Return hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)
        ElseIf hatchType = -1 Then
            'Transparent Brush
            hatchPatternStr = New String("0"c, 64) 'invisible
            hatchPatternWidth = 8
            hatchPatternHeight = 8
            Return hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)
        Else
            Return CreateHatchBrush(hatchType, brushColor)
        End If
        'End simulation of semi-transparent brush, if necessary
    End Function

    ''' <summary>
    ''' Zeroes the caller's handle after deleting it, so a second call on the same variable does
    ''' nothing.
    ''' </summary>
    Public Sub hBrush_Destroy(ByRef hBrush As IntPtr)
        If hBrush = IntPtr.Zero Then Exit Sub
        DeleteObject(hBrush)
        hBrush = IntPtr.Zero
    End Sub

#End Region

#Region "Create compatible DC"
    'We have many internal hDCs, they all have a "DC_" descriptor tag
    '   NOTE: IntPtr

    Private Sub hPal_GetLogPalArray_FromRGBarray(ByRef argbArray() As Integer, ByRef lpColorArray() As Integer)
        ' For each source Integer, the top three bytes are reversed into the three low bytes and
        ' the lowest byte is dropped. Example: &H00112233 has little-endian bytes 33 22 11 00,
        ' which become 00 11 22 00, or &H00221100. The output array is resized to match the input.
        ReDim lpColorArray(argbArray.Length - 1)
        Dim colorBytes(3) As Byte
        Dim i As Integer
        For i = 0 To argbArray.Length - 1
            colorBytes = BitConverter.GetBytes(argbArray(i))
            Dim srcBytes() As Byte = BitConverter.GetBytes(argbArray(i))
            colorBytes(0) = srcBytes(3)
            colorBytes(1) = srcBytes(2)
            colorBytes(2) = srcBytes(1)
            colorBytes(3) = 0
            lpColorArray(i) = BitConverter.ToInt32(colorBytes, 0)
        Next i
    End Sub

    ''' <summary>
    ''' Unsupported depths become 1 bit, and a zero width or height becomes 1. imgColorTable needs
    ''' at least two entries, because index 1 is read. The returned memory DC keeps the new DIB and
    ''' fixed palette selected, and the caller owns that DC.
    ''' </summary>
    Public Function hDC_Create_WithColorTable(imgW As Integer, imgH As Integer, imgBPP As Integer, ByRef imgColorTable() As Integer, imgBackColor As Integer) As IntPtr
        '/// standard GDI function to create device-independent color bitmaps

        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1
        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1

        Dim tempDC As IntPtr
        Dim newDC As IntPtr
        Dim Dib As IntPtr
        Dim aBitmap As IntPtr
        Dim imgBitmapBits As IntPtr
        Dim idcFixedPalInfo_LOGPALETTE() As Integer
        Dim hFixedPalette As IntPtr
        Dim hPalOriginal As IntPtr
        Dim deviceBits As Integer
        Dim deviceColors(0) As Byte
        UDT_InitDEVMODE(deviceColors)

        ' The display DC is only a template for CreateCompatibleDC, so it is deleted as soon as
        ' the memory DC exists.
        tempDC = CreateDC_NoUDT("DISPLAY", vbNullString, vbNullString, deviceColors(0))
        newDC = CreateCompatibleDC(tempDC)
        DeleteDC(tempDC)

        Dib = hDIB_Create_WithColorTable(newDC, imgW, imgH, imgBPP, imgColorTable, imgBitmapBits)

        ' SelectObject returns the DC's original bitmap, which is destroyed at the end because the
        ' DIB takes its place.
        aBitmap = SelectObject(newDC, Dib) ' 'WINAPI GDI Function
        ReDim idcFixedPalInfo_LOGPALETTE(imgColorTable.Length - 1)
        hPal_GetLogPalArray_FromRGBarray(imgColorTable, idcFixedPalInfo_LOGPALETTE)

        'Now actually set the palette based on UDT data
        If imgColorTable(1) Then imgColorTable = imgColorTable
        ' The palette gets 2^imgBPP entries built from the color table. It is selected into the DC
        ' and then realized, and realizing maps it into the DC's color space.
        hFixedPalette = hPal_Create(imgColorTable, 2 ^ imgBPP)
        hPalOriginal = SelectPalette(newDC, hFixedPalette, 0)
        deviceBits = RealizePalette(newDC)
        If deviceBits <> imgColorTable.Length Then deviceBits = deviceBits

        hDC_Clear(newDC, imgBackColor)
        hDC_SetStretchToGray(newDC, True)

        hDC_Create_WithColorTable = newDC
        ' Only the objects that the new DIB and palette replaced are destroyed here; the new ones
        ' stay in use by the DC.
        hPal_Destroy(hPalOriginal)
        hDIB_Destroy(aBitmap)
        hDC_Create_WithColorTable = newDC
    End Function

    '/// Gradient routines
    Public Sub hDC_DrawGradient(imageDC As IntPtr, startColor As Integer, endColor As Integer, TopToBottom As Boolean, doubleGradient As Boolean)
        ' Fills the whole DC with a gradient, drawing one line per row (or per column) from
        ' startColor toward endColor.
        Dim lngImageW As Integer
        Dim lngImageH As Integer
        hDC_GetDimensions(imageDC, lngImageW, lngImageH)

        Dim RgbStartColor(2) As Integer
        Dim RgbEndColor(2) As Integer

        ' Splits each packed color into red, green and blue with Mod 256 and integer division. Red
        ' comes from the low byte.
        RgbStartColor(0) = startColor Mod 256
        startColor = (startColor - RgbStartColor(0)) \ 256
        RgbStartColor(1) = startColor Mod 256
        startColor = (startColor - RgbStartColor(1)) \ 256
        RgbStartColor(2) = startColor Mod 256

        RgbEndColor(0) = endColor Mod 256
        endColor = (endColor - RgbEndColor(0)) \ 256
        RgbEndColor(1) = endColor Mod 256
        endColor = (endColor - RgbEndColor(1)) \ 256
        RgbEndColor(2) = endColor Mod 256

        Dim numSteps As Integer
        If doubleGradient Then
            numSteps = 2
        Else
            numSteps = 1
        End If

        Dim curR As Double, curG As Double, curB As Double
        Dim rStep As Double, gStep As Double, bStep As Double
        Dim i As Integer

        curR = RgbStartColor(0) 'red
        curG = RgbStartColor(1) 'green
        curB = RgbStartColor(2) 'blue

        If TopToBottom Then
            ' The per-line step is the channel difference divided by the line count. A double
            ' gradient doubles the step so the end color is reached halfway. Example: height 100,
            ' red 0 to 200, double, gives 4 per row.
            rStep = ((RgbEndColor(0) - RgbStartColor(0)) / lngImageH) * numSteps
            gStep = ((RgbEndColor(1) - RgbStartColor(1)) / lngImageH) * numSteps
            bStep = ((RgbEndColor(2) - RgbStartColor(2)) / lngImageH) * numSteps
            For i = 0 To lngImageH - 1
                hDC_DrawRect(imageDC, 0, i, lngImageW, i, RGB(curR, curG, curB), False)
                'incriment colors
                curR = curR + rStep
                curG = curG + gStep
                curB = curB + bStep
                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255
                If doubleGradient Then
                    ' The steps flip once, after the halfway line, but only when the red step is
                    ' positive; after the flip it is negative, so the test fails from then on. In
                    ' the example, red is drawn up to 204 at row 51, then the next row starts at
                    ' 208 and falls from there.
                    If i > (lngImageH / numSteps) And rStep > 0 Then rStep = rStep * -1 : gStep = gStep * -1 : bStep = bStep * -1
                End If
            Next i
            Exit Sub

        ElseIf Not TopToBottom Then
            ' Left-to-right version: the step is divided by the width, and each column is drawn
            ' over the full height.
            rStep = ((RgbEndColor(0) - RgbStartColor(0)) / lngImageW) * numSteps
            gStep = ((RgbEndColor(1) - RgbStartColor(1)) / lngImageW) * numSteps
            bStep = ((RgbEndColor(2) - RgbStartColor(2)) / lngImageW) * numSteps
            For i = 0 To lngImageW - 1
                hDC_DrawRect(imageDC, i, 0, i, lngImageH, RGB(curR, curG, curB), False)
                'incriment colors
                curR = curR + rStep
                curG = curG + gStep
                curB = curB + bStep
                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255
                If doubleGradient Then
                    If i > (lngImageW / numSteps) And rStep > 0 Then rStep = rStep * -1 : gStep = gStep * -1 : bStep = bStep * -1
                End If
            Next i
            Exit Sub
        End If
    End Sub

    Public Sub hDC_DrawGradientRect(imageDC As IntPtr, startColor As Integer, endColor As Integer, TopToBottom As Boolean, doubleGradient As Boolean,
                                    rectX1 As Integer, rectY1 As Integer, rectX2 As Integer, rectY2 As Integer)
        ' Width and height include both edges, so X from 10 to 19 covers 10 columns.
        Dim rectW As Integer = rectX2 - rectX1 + 1
        Dim ImageH As Integer = rectY2 - rectY1 + 1

        Dim RgbStartColor(2) As Integer
        Dim RgbEndColor(2) As Integer

        RgbStartColor(0) = startColor Mod 256
        startColor = (startColor - RgbStartColor(0)) \ 256
        RgbStartColor(1) = startColor Mod 256
        startColor = (startColor - RgbStartColor(1)) \ 256
        RgbStartColor(2) = startColor Mod 256

        RgbEndColor(0) = endColor Mod 256
        endColor = (endColor - RgbEndColor(0)) \ 256
        RgbEndColor(1) = endColor Mod 256
        endColor = (endColor - RgbEndColor(1)) \ 256
        RgbEndColor(2) = endColor Mod 256

        Dim numSteps As Integer
        If doubleGradient Then
            numSteps = 2
        Else
            numSteps = 1
        End If

        Dim curR As Double, curG As Double, curB As Double
        Dim rStep As Double, gStep As Double, bStep As Double
        Dim i As Integer

        curR = RgbStartColor(0) 'red
        curG = RgbStartColor(1) 'green
        curB = RgbStartColor(2) 'blue

        If TopToBottom Then
            rStep = ((RgbEndColor(0) - RgbStartColor(0)) / ImageH) * numSteps
            gStep = ((RgbEndColor(1) - RgbStartColor(1)) / ImageH) * numSteps
            bStep = ((RgbEndColor(2) - RgbStartColor(2)) / ImageH) * numSteps
            For i = 0 To ImageH - 1
                hDC_DrawRect(imageDC, rectX1, rectY1 + i, rectX2, rectY1 + i, RGB(curR, curG, curB), False)
                'incriment colors
                curR = curR + rStep
                curG = curG + gStep
                curB = curB + bStep
                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255
                If doubleGradient Then
                    ' Setting doubleGradient to False after the flip makes the reversal happen
                    ' only once, whatever the sign of the steps.
                    If i > (ImageH / numSteps) Then rStep = rStep * -1 : gStep = gStep * -1 : bStep = bStep * -1 : doubleGradient = False
                End If
            Next i
            Exit Sub

        ElseIf Not TopToBottom Then
            rStep = ((RgbEndColor(0) - RgbStartColor(0)) / rectW) * numSteps
            gStep = ((RgbEndColor(1) - RgbStartColor(1)) / rectW) * numSteps
            bStep = ((RgbEndColor(2) - RgbStartColor(2)) / rectW) * numSteps
            For i = 0 To rectW - 1
                hDC_DrawRect(imageDC, i + rectX1, rectY1, i + rectX1, rectY2, RGB(curR, curG, curB), False)
                'incriment colors
                curR = curR + rStep
                curG = curG + gStep
                curB = curB + bStep
                If curR < 0 Then curR = 0 'Need to have lower value in the range of colors.
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255
                If doubleGradient Then
                    ' Same single reversal for the column-by-column case.
                    If i > (rectW / numSteps) Then rStep = rStep * -1 : gStep = gStep * -1 : bStep = bStep * -1 : doubleGradient = False
                End If
            Next i
        End If
    End Sub

#End Region

#Region "HDC Transform functions"

    ''' <summary>
    ''' Rotates all four corners about the pivot with Rotation_RotatePoint and returns the
    ''' axis-aligned bounding box of the results. For a 90-degree turn of a wide rectangle, this
    ''' gives a tall box.
    ''' </summary>
    Public Sub Rotation_GetRotatedRectRange(rectX1 As Integer, rectY1 As Integer, rectX2 As Integer, rectY2 As Integer,
                                            rotationPointX As Integer, rotationPointY As Integer, rotationAngle As Double,
                                            ByRef newTop As Integer, ByRef newLeft As Integer, ByRef newBottom As Integer, ByRef newRight As Integer)

        Dim isX1 As Integer, isY1 As Integer
        Rotation_RotatePoint(rectX1, rectY1, rotationAngle, isX1, isY1, rotationPointX, rotationPointY, False)
        Dim isX2 As Integer, isY2 As Integer
        Rotation_RotatePoint(rectX1, rectY2, rotationAngle, isX2, isY2, rotationPointX, rotationPointY, False)
        Dim isX3 As Integer, isY3 As Integer
        Rotation_RotatePoint(rectX2, rectY1, rotationAngle, isX3, isY3, rotationPointX, rotationPointY, False)
        Dim isX4 As Integer, isY4 As Integer
        Rotation_RotatePoint(rectX2, rectY2, rotationAngle, isX4, isY4, rotationPointX, rotationPointY, False)

        ' The starting minimum and maximum are the limits of the 16-bit range, so any corner
        ' inside that range replaces them on the first comparison.
        Dim ils As Integer = 32767
        Dim ile As Integer = -32768
        Dim its As Integer = 32767
        Dim ite As Integer = -32768

        If isX1 < ils Then ils = isX1
        If isX1 > ile Then ile = isX1
        If isX2 < ils Then ils = isX2
        If isX2 > ile Then ile = isX2
        If isX3 < ils Then ils = isX3
        If isX3 > ile Then ile = isX3
        If isX4 < ils Then ils = isX4
        If isX4 > ile Then ile = isX4
        If isY1 < its Then its = isY1
        If isY1 > ite Then ite = isY1
        If isY2 < its Then its = isY2
        If isY2 > ite Then ite = isY2
        If isY3 < its Then its = isY3
        If isY3 > ite Then ite = isY3
        If isY4 < its Then its = isY4
        If isY4 > ite Then ite = isY4

        newTop = its
        newLeft = ils
        newBottom = ite
        newRight = ile
    End Sub

#End Region

End Module
