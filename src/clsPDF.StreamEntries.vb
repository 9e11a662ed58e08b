' Builds PDF content-stream fragments as strings, each operator ending in a line feed, for callers
' to join into a page stream: path segments and polygons, filled rectangles, colour settings,
' transform matrices and text blocks, plus stream object headers and trailers and the file
' trailer. Every number goes through PDF_FormatNumber. Text goes through PDF_FormatText or
' PDF_FormatText_Bytes_ToString before it is placed in a "( ) Tj" literal. Colour inputs use a
' 0..255 scale and are divided by 255 into the 0..1 range that PDF operators expect. The Ex text
' helpers build a block piece by piece: BeginText, then position, font and text, then EndText.
' Their save flags must match so that q and Q stay balanced. SetFont is the only method here that
' writes to the class's page-font list.
Option Strict Off
Option Explicit On
Partial Friend Class clsPDF

    ''' <summary>
    ''' Multiplying degrees by this gives radians; for example, 30 degrees becomes about 0.5236 rad,
    ''' and 90 degrees becomes about 1.5708 rad.
    ''' </summary>
    Private Const PDF_Degrees2Radians As Double = 0.017453292519943278 '(System.Math.PI / 180)    'to translate from degree to rad

    ''' <summary>
    ''' Font IDs used on the page. PDF_BuildStreamEntryEx_Text_SetFont passes each ID it emits,
    ''' together with this array and PDFwrite_PageFontCount, to ArraySsorted_AddItem. No other
    ''' method in this file reads or resets them.
    ''' </summary>
    Private PDFwrite_PageFonts() As String
    Private PDFwrite_PageFontCount As Integer

#Region "PDF Building Blocks  --  other Sub-Functions"
    ''' <summary>
    ''' The PDF "n" operator ends the current path without filling or stroking it, so the path is
    ''' discarded unless a clip operator came before it.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Path_End() As String
        Return "n" & vbLf
        '---------------------------
    End Function
    ''' <summary>
    ''' The "c" operator appends a cubic curve from the current point: (x1,y1) and (x2,y2) are the
    ''' control points and (x3,y3) is the end point, which becomes the new current point.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Path_CubicBezierCurve_x1y1x2y2x3y3(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double) As String
        Return (PDF_FormatNumber(x1) & " " & PDF_FormatNumber(y1) & " " & PDF_FormatNumber(x2) & " " & PDF_FormatNumber(y2) & " " & PDF_FormatNumber(x3) & " " & PDF_FormatNumber(y3) & " c" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Path_PolyBezier_x2y2x3y3(ByRef x2array() As Double, ByRef y2array() As Double, ByRef x3array() As Double, ByVal y3array() As Double, ByVal arrayPosCount As Integer) As String
        ' Emits one "v" curve per index, from 0 to arrayPosCount-1, each starting where the
        ' previous one ended. A count of 0 returns an empty string, and a count larger than any
        ' array raises an index error. No move is emitted, so a current point must already exist
        ' in the stream.
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_CubicBezierCurve_x2y2x3y3(x2array(i), y2array(i), x3array(i), y3array(i)))
        Next i
        Return str
        '---------------------------
    End Function
    ''' <summary>
    ''' Integer overload of the same loop; the Integer elements widen to Double when passed to the
    ''' "v" builder.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Path_PolyBezier_x2y2x3y3(ByRef x2array() As Integer, ByRef y2array() As Integer, ByRef x3array() As Integer, ByVal y3array() As Integer, ByVal arrayPosCount As Integer) As String
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_CubicBezierCurve_x2y2x3y3(x2array(i), y2array(i), x3array(i), y3array(i)))
        Next i
        Return str
        '---------------------------
    End Function
    ''' <summary>
    ''' The "v" operator takes the current point as its first control point, so only the second
    ''' control point (x2,y2) and the end point (x3,y3) are written.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Path_CubicBezierCurve_x2y2x3y3(ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double) As String
        Return (PDF_FormatNumber(x2) & " " & PDF_FormatNumber(y2) & " " & PDF_FormatNumber(x3) & " " & PDF_FormatNumber(y3) & " v" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Path_CubicBezierCurve_x1y1x3y3(ByVal x1 As Double, ByVal y1 As Double, ByVal x3 As Double, ByVal y3 As Double) As String
        ' The "y" operator makes the second control point coincide with the end point (x3,y3), so
        ' only the first control point (x1,y1) is given.
        Return (PDF_FormatNumber(x1) & " " & PDF_FormatNumber(y1) & " " & PDF_FormatNumber(x3) & " " & PDF_FormatNumber(y3) & " y" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Path_PolyLine(ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer) As String
        ' Appends one LineTo segment per point, from index 0 to arrayPosCount-1. It writes no move
        ' or close, so the caller must set the starting point first. A count of 0 yields an empty
        ' string.
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_LineTo(arrayPosX(i), arrayPosY(i)))
        Next i
        Return str
        '---------------------------
    End Function
    ''' <summary>
    ''' Double overload of the same loop.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Path_PolyLine(ByRef arrayPosX() As Double, ByRef arrayPosY() As Double, ByVal arrayPosCount As Integer) As String
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_LineTo(arrayPosX(i), arrayPosY(i)))
        Next i
        Return str
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Draw_Polygon(ByVal startPosX As Double, ByVal startPosY As Double, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, ByVal drawBorder As Boolean, ByVal fillInside As Boolean) As String
        ' Builds the path once, as a move to the start point followed by one LineTo per array
        ' point, and keeps a copy in pathStr. A PDF painting operator ends the current path. So
        ' when both fill and border are requested, the output is the path, fill, the same path
        ' again, then stroke. With both flags False, the path is returned with no painting
        ' operator, leaving it open for the caller to finish.
        Dim str As String = ""
        '-------------------------------
        str = PDF_BuildStreamEntryEx_Path_MoveTo(startPosX, startPosY) & vbLf
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_LineTo(arrayPosX(i), arrayPosY(i)))
        Next i
        'polygon close path not needed
        Dim pathStr As String = str
        '-------------------------------
        If (fillInside = True) Then
            ' Fill is emitted before stroke so that the border is drawn on top of the filled area.
            str = str & PDF_BuildStreamEntryEx_Path_Fill() & vbLf
        End If
        '-------------------------------
        If (drawBorder = True) Then
            ' Re-emits the path because the fill above consumed it; without this, stroke would
            ' have no path to draw.
            If (fillInside = True) Then str = str & pathStr
            str = str & PDF_BuildStreamEntryEx_Path_Stroke() & vbLf
        End If
        '-------------------------------
        Return str
        '---------------------------
    End Function
    ''' <summary>
    ''' Double-array overload with the same fill-then-stroke sequencing as the Integer version.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Draw_Polygon(ByVal startPosX As Double, ByVal startPosY As Double, ByRef arrayPosX() As Double, ByRef arrayPosY() As Double, ByVal arrayPosCount As Integer, ByVal drawBorder As Boolean, ByVal fillInside As Boolean) As String
        Dim str As String = ""
        '-------------------------------
        str = PDF_BuildStreamEntryEx_Path_MoveTo(startPosX, startPosY) & vbLf
        Dim i As Integer
        For i = 0 To (arrayPosCount - 1) Step 1
            str = (str & PDF_BuildStreamEntryEx_Path_LineTo(arrayPosX(i), arrayPosY(i)))
        Next i
        'polygon close path not needed
        Dim pathStr As String = str
        '-------------------------------
        If (fillInside = True) Then
            ' Fill comes first, so that a stroke drawn afterwards stays visible over the filled
            ' area.
            str = str & PDF_BuildStreamEntryEx_Path_Fill() & vbLf
        End If
        '-------------------------------
        If (drawBorder = True) Then
            ' The path must be rebuilt after fill, because the fill operator cleared it.
            If (fillInside = True) Then str = str & pathStr
            str = str & PDF_BuildStreamEntryEx_Path_Stroke() & vbLf
        End If
        '-------------------------------
        Return str
        '---------------------------
    End Function
#End Region
#Region "PDF Building Blocks  --  Streams: Rect, Line, Text"
    '===========================
    Private Function PDF_BuildStreamEntry_Rect_RGB(ByVal rectX As Double, ByVal rectY As Double, ByVal rectWidth As Double, ByVal rectHeight As Double, ByVal rectRed As Integer, ByVal rectGreen As Integer, ByVal rectBlue As Integer) As String
        ' Bitwise Or of the three components is zero only when all three are zero, so pure black
        ' skips the "rg" set and its later reset. That branch relies on the current fill already
        ' being black. Each non-black rectangle restores "0 0 0 rg" after its fill, which keeps
        ' that assumption true for later calls.
        If ((rectRed Or rectGreen Or rectBlue) <> 0) Then
            Dim r, g, b As Double
            ' Scales 0..255 to 0..1; for example, 255 becomes 1 and 128 becomes about 0.502.
            r = (rectRed / 255)
            g = (rectGreen / 255)
            b = (rectBlue / 255)
            ' rectY is treated as the top edge, while "re" wants the lower-left corner, so the
            ' height is subtracted. For example, y=700 with height=50 draws from y=650 up to 700.
            Return (PDF_FormatNumber(r) & " " & PDF_FormatNumber(g) & " " & PDF_FormatNumber(b) & " rg" & vbLf & PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf & "0 0 0 rg" & vbLf)
            '---------------------------
        Else
            ' Same rectangle as above, filled with whatever colour is current, which the rule
            ' above keeps black.
            Return (PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf)
            '---------------------------
        End If
    End Function
    '===========================
    Private Function PDF_BuildStreamEntry_Rect_CMYK(ByVal rectX As Double, ByVal rectY As Double, ByVal rectWidth As Double, ByVal rectHeight As Double, ByVal rectCyan As Double, ByVal rectMagenta As Double, ByVal rectYellow As Double, ByVal rectBlack As Double) As String
        ' The test is False only when C+M+Y is at most 0 and black is at least 255, which means
        ' full black. Both branches set the "k" colour and draw the rectangle; only the non-black
        ' branch appends the "0 0 0 1 k" reset. For example, (0,0,0,255) takes the Else branch,
        ' while (0,0,0,128) takes the first branch and resets afterwards.
        If ((rectCyan + rectMagenta + rectYellow > 0) Or (rectBlack < 255)) Then
            Dim c, m, y, k As Double
            c = (rectCyan / 255)
            m = (rectMagenta / 255)
            y = (rectYellow / 255)
            k = (rectBlack / 255)
            ' Components are divided by 255, so 255 gives 1 and 0 gives 0; the trailing reset
            ' restores full black fill.
            Return (PDF_FormatNumber(c) & " " & PDF_FormatNumber(m) & " " & PDF_FormatNumber(y) & " " & PDF_FormatNumber(k) & " k" & vbLf & PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf & "0 0 0 1 k" & vbLf)
            '---------------------------
        Else
            Dim c, m, y, k As Double
            c = (rectCyan / 255)
            m = (rectMagenta / 255)
            y = (rectYellow / 255)
            k = (rectBlack / 255)
            ' Full black needs no reset afterwards, because it already equals the reset value.
            Return (PDF_FormatNumber(c) & " " & PDF_FormatNumber(m) & " " & PDF_FormatNumber(y) & " " & PDF_FormatNumber(k) & " k" & vbLf & PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf)
            '---------------------------
        End If
    End Function
    '===========================
    Private Function PDF_BuildStreamEntry_ColoredPatternRect(ByVal rectColorPatternID As String, ByVal rectX1 As Double, ByVal rectY1 As Double, ByVal rectWidth As Double, ByVal rectHeight As Double) As String
        ' Wrapped in q/Q so that the pattern colour space does not leak to later drawing. The ID
        ' is written after "/" in the "scn" operand, so it is passed without a slash. Unlike the
        ' RGB and CMYK rectangle builders, rectY1 is used directly as the lower-left corner, with
        ' no height subtracted.
        Return ("q" & vbLf & "/Pattern cs/" & rectColorPatternID & " scn" & vbLf & PDF_FormatNumber(rectX1) & " " & PDF_FormatNumber(rectY1) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf & "/DeviceRGB cs" & vbLf & "Q" & vbLf)
        '---------------------------
    End Function
    '===========================
    Private Function PDF_BuildStreamEntry_SetGState(ByVal GStateName As String) As String
        ' The "gs" operator applies the named graphics-state dictionary; the name is passed
        ' without its leading slash.
        Return "/" & GStateName & " gs" & vbLf
        '---------------------------
    End Function
#End Region
#Region "PDF Building Blocks  --  Transform"
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetTransformSkew(ByVal angleA As Double, ByVal angleB As Double) As String
        ' Emits the matrix [1 tanA tanB 1 0 0]. Each x unit shifts y by tan(A), and each y unit
        ' shifts x by tan(B). For example, A=45 and B=0 gives "1 1 0 1 0 0 cm". Angles near 90
        ' degrees make the tangent very large.
        Dim radA As Double = (angleA * PDF_Degrees2Radians)   'to translate from degree to rad
        Dim radB As Double = (angleB * PDF_Degrees2Radians)   'to translate from degree to rad
        Return ("1 " & PDF_FormatNumber(System.Math.Tan(radA)) & " " & PDF_FormatNumber(System.Math.Tan(radB)) & " 1 0 0 cm" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetTransformRotation(ByVal ccwRotation As Integer) As String
        ' Standard rotation matrix [cos sin -sin cos 0 0], which turns counterclockwise in PDF's
        ' y-up space. For example, 90 gives cos of about 0 and sin of 1. Because "cm" multiplies
        ' onto the current matrix, repeated calls add up unless the caller brackets them with q/Q.
        Dim rad As Double = (ccwRotation * PDF_Degrees2Radians)   'to translate from degree to rad
        Dim trmPosR11, trmPosR12, trmPosR21, trmPosR22 As Double
        trmPosR11 = System.Math.Cos(rad)
        trmPosR12 = System.Math.Sin(rad)
        trmPosR21 = -trmPosR12
        trmPosR22 = trmPosR11
        '-------------------------------
        Return (PDF_FormatNumber(trmPosR11) & " " & PDF_FormatNumber(trmPosR12) & " " & PDF_FormatNumber(trmPosR21) & " " & PDF_FormatNumber(trmPosR22) & " 0 0 cm" & vbLf)
        '-------------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetTransformScale(ByVal scaleX As Double, ByVal scaleY As Double) As String
        ' Like the other "cm" builders, this concatenates with the current matrix instead of
        ' replacing it.
        Return (PDF_FormatNumber(scaleX) & " 0 0 " & PDF_FormatNumber(scaleY) & " 0 0 cm" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetTransformOffset(ByVal theOffsetX As Double, ByVal theOffsetY As Double) As String
        ' Pure translation; it shifts the origin by the given offsets in current user-space units.
        Return ("1 0 0 1 " & PDF_FormatNumber(theOffsetX) & " " & PDF_FormatNumber(theOffsetY) & " cm" & vbLf)
        '---------------------------
    End Function
#End Region
#Region "PDF Building Blocks  --  Text, Shared Functions"
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetTransformOffset(ByVal theOffsetX As Double, ByVal theOffsetY As Double) As String
        ' "Tm" replaces the text matrix rather than concatenating with it, and it is only valid
        ' between BT and ET.
        Return ("1 0 0 1 " & PDF_FormatNumber(theOffsetX) & " " & PDF_FormatNumber(theOffsetY) & " Tm" & vbLf)
        '---------------------------
    End Function
#End Region
#Region "PDF Building Blocks  --  Text, RGB"
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetNonStrokingColor_RGB(ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer) As String
        ' Sets the non-stroking colour used by fills and text, scaling 0..255 input to 0..1; for
        ' example, (255,0,0) becomes "1 0 0 rg".
        Dim r, g, b As Double
        r = (colorR / 255)
        g = (colorG / 255)
        b = (colorB / 255)
        Return (PDF_FormatNumber(r) & " " & PDF_FormatNumber(g) & " " & PDF_FormatNumber(b) & " rg" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetNonStrokingColor_CMYK(ByVal colorC As Double, ByVal colorM As Double, ByVal colorY As Double, ByVal colorK As Double) As String
        ' The inputs are on a 0..255 scale and each is divided by 255; for example, black 255
        ' gives k=1.
        Dim c, m, y, k As Double
        c = (colorC / 255)
        m = (colorM / 255)
        y = (colorY / 255)
        k = (colorK / 255)
        Return (PDF_FormatNumber(c) & " " & PDF_FormatNumber(m) & " " & PDF_FormatNumber(y) & " " & PDF_FormatNumber(k) & " k" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetStrokingColor_RGB(ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer) As String
        ' Uppercase "RG" sets the stroking colour used by lines and borders, separate from the
        ' fill colour set by "rg".
        Dim r, g, b As Double
        r = (colorR / 255)
        g = (colorG / 255)
        b = (colorB / 255)
        Return (PDF_FormatNumber(r) & " " & PDF_FormatNumber(g) & " " & PDF_FormatNumber(b) & " RG" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_SetStrokingColor_CMYK(ByVal colorC As Double, ByVal colorM As Double, ByVal colorY As Double, ByVal colorK As Double) As String
        ' Uppercase "K" sets the CMYK stroking colour, using the same /255 scaling as the fill
        ' version.
        Dim c, m, y, k As Double
        c = (colorC / 255)
        m = (colorM / 255)
        y = (colorY / 255)
        k = (colorK / 255)
        Return (PDF_FormatNumber(c) & " " & PDF_FormatNumber(m) & " " & PDF_FormatNumber(y) & " " & PDF_FormatNumber(k) & " K" & vbLf)
        '---------------------------
    End Function
    '===========================
    Private Function PDF_BuildStreamHeaderString(ByVal objID As Integer, ByVal objGen As Integer, ByVal lengthAsString As String, Optional ByVal filterDeflate As Boolean = False) As String
        '-------------------------------
        Dim s As String
        ' The length is taken as a string, so the caller can supply either a literal byte count or
        ' other text for the dictionary value. With filterDeflate the header declares FlateDecode,
        ' and the stream data the caller writes after it must already be compressed to match.
        If (filterDeflate = False) Then
            s = (objID & " " & objGen & " obj" & vbLf & "<</Length " & lengthAsString & ">>stream" & vbLf)
            '---------------------------
        Else
            s = (objID & " " & objGen & " obj" & vbLf & "<</Filter/FlateDecode/Length " & lengthAsString & ">>stream" & vbLf)
            '---------------------------
        End If
        '-------------------------------
        Return s
        '-------------------------------
    End Function
    '===========================
    Private Function PDF_BuildStreamTrailerString() As String
        '-------------------------------
        Return ("endstream" & vbLf & "endobj" & vbLf)
        '-------------------------------
    End Function
    '===========================
    Private Function PDF_BuildFileTrailerString(ByVal pdfObjectCount As Integer, ByVal pdfCatalogID As Integer, ByVal pdfCatalogGen As Integer, ByVal pdfXrefOffset As Long) As String
        '-------------------------------
        pdfObjectCount += 1
        ' Both adjustments change only the ByVal copies. Size becomes one more than the given
        ' count, and the written startxref is one less than the given offset. For example, count
        ' 10 and offset 1235 give "/Size 11" and "startxref 1234".
        pdfXrefOffset -= 1
        '-------------------------------
        Dim s As String
        s = ""
        ' The trailer names the catalog object as /Root through an indirect reference "id gen R".
        s = (s & "trailer <</Size " & pdfObjectCount & "/Root " & pdfCatalogID & " " & pdfCatalogGen & " R>>" & vbLf)
        s = (s & vbLf)
        s = (s & "startxref" & vbLf)
        s = (s & pdfXrefOffset & vbLf)
        s = (s & "%%EOF" & vbLf)
        '-------------------------------
        Return s
        '-------------------------------
    End Function
    '===========================
    Private Function PDF_BuildStreamEntry_Text(ByVal pdfText As String, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByVal pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, Optional ByVal txtRed As Integer = 0, Optional ByVal txtGreen As Integer = 0, Optional ByVal txtBlue As Integer = 0, Optional ByVal txtHscale As Double = 100, Optional ByVal txtAdditionalSpaceWidth_Points As Double = 0) As String
        ' Without a font ID no text can be shown, so nothing at all is emitted.
        If (Len(pdfFontID) = 0) Then Return ""
        '-------------------------------
        pdfText = PDF_FormatText(pdfText, pdfTextLength)
        '-------------------------------

        Dim textSizeStr As String = PDF_FormatNumber(pdfFontSize)
        '-------------------------------
        Dim rotStartStr As String = ""
        ' The sign is flipped before the counterclockwise rotation builder is called, so a
        ' positive value turns the text clockwise. The translation to (x,y) is written before the
        ' rotation, so the text pivots about its own starting point.
        If (pdfFontRotation <> 0) Then
            pdfFontRotation = -pdfFontRotation
            rotStartStr = PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation)
        End If
        '-------------------------------
        Dim hscaleStr As String = ""
        ' "Tz" is emitted only when the scale differs from 100 percent, the normal width; zero and
        ' negative values are ignored.
        If (txtHscale <> 100) Then
            If (txtHscale > 0) Then
                hscaleStr = PDF_FormatNumber(txtHscale) & " Tz" & vbLf
            End If
        End If
        '-------------------------------
        Dim wordspaceStr As String = ""
        ' "Tw" is emitted only for a non-zero value, so a zero value leaves the current word
        ' spacing unchanged.
        If (txtAdditionalSpaceWidth_Points <> 0) Then
            wordspaceStr = PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf
        End If
        '-------------------------------
        Dim nonStrokeColorRGB As String = ""
        Dim nonStrokeColorRGBclear As String = ""
        ' As in the rectangle builder, black emits no colour operators. Other colours are set
        ' before Tj and reset to black before ET, which keeps the black assumption valid for later
        ' entries.
        If ((txtRed Or txtGreen Or txtBlue) <> 0) Then
            nonStrokeColorRGB = (PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " rg" & vbLf)
            nonStrokeColorRGBclear = "0 0 0 rg" & vbLf
        End If
        '-------------------------------
        Return "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & rotStartStr & "BT" & vbLf & "/" & pdfFontID & " " & textSizeStr & " Tf" & vbLf & wordspaceStr & hscaleStr & nonStrokeColorRGB & "(" & pdfText & ") Tj" & vbLf & nonStrokeColorRGBclear & "ET" & vbLf & "Q" & vbLf
        '---------------------------
    End Function
    ''' <summary>
    ''' Called with True, it opens a q save. It must be paired with
    ''' PDF_BuildStreamEntryEx_Text_EndText(True), or the save and restore operators will not
    ''' balance.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Text_BeginText(Optional ByVal state_SaveState As Boolean = True) As String
        '-------------------------------
        If (state_SaveState = True) Then
            '-------------------------------
            Return "q" & vbLf & "BT" & vbLf
            '---------------------------
        Else
            '-------------------------------
            Return "BT" & vbLf
            '---------------------------
        End If
        '-------------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetPosition(ByVal pdfTextX As Double, ByVal pdfTextY As Double) As String
        ' "Td" moves relative to the start of the current line, not to an absolute page position;
        ' it is absolute only when it is the first move after BT.
        Return (PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " Td" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetHScale(ByVal txtHScale As Double) As String
        ' The value is a percentage of normal glyph width, so 100 is unchanged and 50 is half
        ' width.
        Return (PDF_FormatNumber(txtHScale) & " Tz" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetAdditionalSpaceWidth(ByVal txtAdditionalSpaceWidth_Points As Double) As String
        ' The value is added to the width of each space character drawn with Tj.
        Return (PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetAdditionalCharWidth(ByVal txtAdditionalCharWidth_Points As Double) As String
        ' The value is added after every character drawn with Tj, including spaces.
        Return (PDF_FormatNumber(txtAdditionalCharWidth_Points) & " Tc" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetColor_RGBtoCMYK(ByVal txtRed As Double, ByVal txtGreen As Double, ByVal txtBlue As Double) As String
        '-------------------------------
        Dim nonStrokeColor_CMYK_c, nonStrokeColor_CMYK_m, nonStrokeColor_CMYK_y, nonStrokeColor_CMYK_k As Double
        ' CInt rounds the Double inputs to whole numbers before conversion. Scaling each result by
        ' 255/100 and then dividing by 255 amounts to dividing by 100; for example, a returned
        ' component of 40 is written as 0.4.
        PDF_Color_RGB_2_CMYK100(CInt(txtRed), CInt(txtGreen), CInt(txtBlue), nonStrokeColor_CMYK_c, nonStrokeColor_CMYK_m, nonStrokeColor_CMYK_y, nonStrokeColor_CMYK_k)
        nonStrokeColor_CMYK_c = ((nonStrokeColor_CMYK_c * 255) / 100)
        nonStrokeColor_CMYK_m = ((nonStrokeColor_CMYK_m * 255) / 100)
        nonStrokeColor_CMYK_y = ((nonStrokeColor_CMYK_y * 255) / 100)
        nonStrokeColor_CMYK_k = ((nonStrokeColor_CMYK_k * 255) / 100)
        '-------------------------------
        Return (PDF_FormatNumber(nonStrokeColor_CMYK_c / 255) & " " & PDF_FormatNumber(nonStrokeColor_CMYK_m / 255) & " " & PDF_FormatNumber(nonStrokeColor_CMYK_y / 255) & " " & PDF_FormatNumber(nonStrokeColor_CMYK_k / 255) & " k" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetColor_CMYK(ByVal txtCyan As Double, ByVal txtMagenta As Double, ByVal txtYellow As Double, ByVal txtBlack As Double) As String
        ' The inputs are on a 0..255 scale; for example, (0,0,0,255) becomes "0 0 0 1 k".
        Return (PDF_FormatNumber(txtCyan / 255) & " " & PDF_FormatNumber(txtMagenta / 255) & " " & PDF_FormatNumber(txtYellow / 255) & " " & PDF_FormatNumber(txtBlack / 255) & " k" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_SetFont(ByVal pdfFontID As String, ByVal pdfFontSize As Double) As String
        '-------------------------------
        ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)
        '-------------------------------
        Return ("/" & pdfFontID & " " & PDF_FormatNumber(pdfFontSize) & " Tf" & vbLf)
        '---------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_AddText_Str(ByVal pdfText As String) As String
        '-------------------------------
        Dim pdfTextLength As Integer = Len(pdfText)
        ' The full length of the string is passed, so all of it is formatted before it is wrapped
        ' in parentheses for Tj.
        pdfText = PDF_FormatText(pdfText, pdfTextLength)
        '-------------------------------
        Return ("(" & pdfText & ") Tj" & vbLf)
        '-------------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_AddText(ByRef pdfTextBytes() As Byte, ByVal pdfTextLength As Integer) As String
        '-------------------------------
        Return ("(" & PDF_FormatText_Bytes_ToString(pdfTextBytes, pdfTextLength) & ") Tj" & vbLf)
        '-------------------------------
    End Function
    '===========================
    Public Function PDF_BuildStreamEntryEx_Text_EndText(Optional ByVal state_RestoreState As Boolean = True) As String
        '-------------------------------
        If (state_RestoreState = True) Then
            '-------------------------------
            Return "ET" & vbLf & "Q" & vbLf
            '---------------------------
        Else
            '-------------------------------
            Return "ET" & vbLf
            '---------------------------
        End If
        '-------------------------------
    End Function
    '===========================
    Private Function PDF_BuildStreamEntry_Text_Bytes_RGB(ByRef pdfTextBytes() As Byte, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByRef pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, ByVal txtRed As Integer, ByVal txtGreen As Integer, ByVal txtBlue As Integer, ByVal txtHscale As Double, ByVal txtAdditionalSpaceWidth_Points As Double, ByVal txtAdditionalCharWidth_Points As Double) As String
        ' If the font ID is empty, nothing is emitted, just as in the string-based builder.
        If (Len(pdfFontID) = 0) Then Return ""
        '-------------------------------
        pdfFontRotation = -pdfFontRotation
        '-------------------------------
        Dim cmStartStr As String = ""
        Dim tdStartStr As String = ""
        ' With rotation, the position is applied through "cm" before BT, so the text pivots about
        ' its own origin. Without rotation, a "Td" right after BT positions the text; the text
        ' matrix starts as identity there, so the move acts as absolute.
        If (pdfFontRotation <> 0) Then
            cmStartStr = ("1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation))
        Else
            tdStartStr = (PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " Td" & vbLf)
        End If
        '-------------------------------
        Dim hscaleStr As String = ""
        If (txtHscale <> 100) Then
            If (txtHscale > 0) Then
                hscaleStr = PDF_FormatNumber(txtHscale) & " Tz" & vbLf
            End If
        End If
        '-------------------------------
        Dim wordspaceStr As String = ""
        ' "Tw" is emitted only for a non-zero value, so zero leaves any word spacing already in
        ' force.
        If ((txtAdditionalSpaceWidth_Points <> 0) And (txtAdditionalSpaceWidth_Points <> Double.NaN)) Then
            wordspaceStr = (PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf)
        End If
        Dim charspaceStr As String = ""
        ' "Tc" is emitted only for a non-zero value.
        If (txtAdditionalCharWidth_Points <> 0) Then
            charspaceStr = (PDF_FormatNumber(txtAdditionalCharWidth_Points) & " Tc" & vbLf)
        End If
        '-------------------------------
        Dim nonStrokeColorRGB As String = ""
        Dim nonStrokeColorRGBclear As String = ""
        ' Colour is set and reset only for non-black text, the same pattern as
        ' PDF_BuildStreamEntry_Text.
        If ((txtRed Or txtGreen Or txtBlue) <> 0) Then
            nonStrokeColorRGB = (PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " rg" & vbLf)
            nonStrokeColorRGBclear = "0 0 0 rg" & vbLf
        End If
        '-------------------------------
        'make this the last operation due to the string concat
        Dim textSizeStr As String = PDF_FormatNumber(pdfFontSize)
        Dim pdfText As String = PDF_FormatText_Bytes_ToString(pdfTextBytes, pdfTextLength)
        Return ("q" & vbLf & cmStartStr & "BT" & vbLf & tdStartStr & "/" & pdfFontID & " " & textSizeStr & " Tf" & vbLf & wordspaceStr & hscaleStr & charspaceStr & nonStrokeColorRGB & "(" & pdfText & ") Tj" & vbLf & nonStrokeColorRGBclear & "ET" & vbLf & "Q" & vbLf)
        '---------------------------
    End Function
    Public Function PDF_BuildPageStreamEntry_Text_Bytes_CMYK(ByRef pdfTextBytes() As Byte, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByRef pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, ByVal txtCyan As Double, ByVal txtMagenta As Double, ByVal txtYellow As Double, ByVal txtBlack As Double, ByVal txtHscale As Double, ByVal txtAdditionalSpaceWidth_Points As Double, ByVal txtAdditionalCharWidth_Points As Double) As String
        ' CMYK variant of the byte-text builder. It differs in that the Tz and Tw settings are
        ' ignored when they are within 0.01 of their defaults, and in how the colour and font are
        ' skipped below.
        If (Len(pdfFontID) = 0) Then Return ""
        '-------------------------------
        pdfFontRotation = -pdfFontRotation
        '-------------------------------
        Dim cmStartStr As String = ""
        Dim tdStartStr As String = ""
        If (pdfFontRotation <> 0) Then
            cmStartStr = ("1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation))
        Else
            tdStartStr = (PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " Td" & vbLf)
        End If
        '-------------------------------
        Dim hscaleStr As String = ""
        ' Values within 0.01 of 100 count as unchanged; for example, 100.005 emits no Tz, while
        ' 99.5 does.
        If ((txtHscale < 99.99) OrElse (txtHscale > 100.01)) Then
            If (txtHscale > 0) Then
                hscaleStr = PDF_FormatNumber(txtHscale) & " Tz" & vbLf
            End If
        End If
        '-------------------------------
        Dim wordspaceStr As String = ""
        ' Spacing within 0.01 points of zero is treated as none; for example, 0.005 emits no Tw.
        If (((txtAdditionalSpaceWidth_Points < -0.01) Or (txtAdditionalSpaceWidth_Points > 0.01)) And (txtAdditionalSpaceWidth_Points <> Double.NaN)) Then
            wordspaceStr = (PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf)
        End If
        Dim charspaceStr As String = ""
        If (txtAdditionalCharWidth_Points <> 0) Then
            charspaceStr = (PDF_FormatNumber(txtAdditionalCharWidth_Points) & " Tc" & vbLf)
        End If
        '-------------------------------
        Dim nonStrokeColorCMYK As String = ""
        Dim nonStrokeColorCMYKclear As String = ""
        nonStrokeColorCMYK = (PDF_FormatNumber(txtCyan / 255) & " " & PDF_FormatNumber(txtMagenta / 255) & " " & PDF_FormatNumber(txtYellow / 255) & " " & PDF_FormatNumber(txtBlack / 255) & " k" & vbLf)
        nonStrokeColorCMYKclear = "0 0 0 1 k" & vbLf
        ' Compares against the formatted text, so default full black (0,0,0,255) emits neither a
        ' set nor a reset. The match depends on PDF_FormatNumber writing the values exactly as "0"
        ' and "1".
        If (nonStrokeColorCMYK = "0 0 0 1 k" & vbLf) Then
            nonStrokeColorCMYK = ""
            nonStrokeColorCMYKclear = ""
        End If
        ' A negative black value leaves the current fill colour untouched, whatever the C, M and Y
        ' values are.
        If (txtBlack < 0) Then
            nonStrokeColorCMYK = ""
            nonStrokeColorCMYKclear = ""
        End If
        '-------------------------------
        'make this the last operation due to the string concat
        Dim textSizeStr As String = PDF_FormatNumber(pdfFontSize)
        Dim pdfText As String = PDF_FormatText_Bytes_ToString(pdfTextBytes, pdfTextLength)
        Dim fontIdStr As String = ("/" & pdfFontID & " " & textSizeStr & " Tf" & vbLf)
        ' An empty ID has already returned at the top of the method, so in practice a size of 0 is
        ' what omits "Tf". In that case the text uses the font already set in the stream.
        If ((pdfFontID = "") Or (pdfFontSize = 0)) Then fontIdStr = ""
        Return ("q" & vbLf & cmStartStr & "BT" & vbLf & tdStartStr & fontIdStr & wordspaceStr & hscaleStr & charspaceStr & nonStrokeColorCMYK & "(" & pdfText & ") Tj" & vbLf & nonStrokeColorCMYKclear & "ET" & vbLf & "Q" & vbLf)
        '---------------------------
    End Function
#End Region

End Class
