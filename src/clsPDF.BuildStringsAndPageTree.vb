Partial Friend Class clsPDF

    ''' <summary>
    ''' Builds one self-contained content stream entry that draws a literal string at pdfTextX,
    ''' pdfTextY, rotated by pdfFontRotation degrees, slanted, and filled in CMYK.
    ''' </summary>
    Public Function PDF_BuildPageStreamEntry_Text_Bytes_CMYK_ForceItalic(ByRef pdfTextBytes() As Byte, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByRef pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, ByVal txtCyan As Double, ByVal txtMagenta As Double, ByVal txtYellow As Double, ByVal txtBlack As Double, ByVal txtHscale As Double, ByVal txtAdditionalSpaceWidth_Points As Double, ByVal txtAdditionalCharWidth_Points As Double) As String
        ' An empty font ID produces no content at all.
        If Len(pdfFontID) = 0 Then Return "" '<-- no font specified

        'NOTE: pdfFontRotation is clockwise but rotation transform is counter-clockwise, so we have to flip it before generating the transformation Stream Entries
        pdfFontRotation = -pdfFontRotation

        Dim strTextTransform As String = ""
        Dim pdfForceItalicTransform As String = ""

        ' cm may not appear between BT and ET, so position and rotation are applied to the
        ' graphics state before the text object opens.
        strTextTransform = "1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation)
        ' Each cm concatenates onto the current matrix, so this slant acts in the space already
        ' translated and rotated above. Keep that order.
        strTextTransform = strTextTransform & PDF_BuildStreamEntryEx_SetTransformSkew(0, 10) 'force italic font-slant with 'shear' transform

        'TEXT SETTINGS
        'HSCALE
        Dim pdfHscale As String = ""
        ' 100 is the default horizontal scale, so Tz is written only when the value differs from
        ' it by more than 0.01 and is positive. Zero or negative scales write nothing.
        If txtHscale < 99.99 Or txtHscale > 100.01 Then If txtHscale > 0 Then pdfHscale = PDF_FormatNumber(txtHscale) & " Tz" & vbLf

        'ADITIONAL SPACE BETWEEN WORDS
        Dim pdfSpaceAdjust As String = ""
        ' Values within plus or minus 0.01 write no Tw. A NaN fails both range tests and also
        ' writes none.
        If (txtAdditionalSpaceWidth_Points < -0.01 Or txtAdditionalSpaceWidth_Points > 0.01) And (txtAdditionalSpaceWidth_Points <> Double.NaN) Then pdfSpaceAdjust = PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf 'adjust space between words Tw, 0 Tw"

        'ADITIONAL SPACE BETWEEN CHARACTERS ('kerning' fix for RENDER MODE TEXT)
        Dim pdfCharSpaceAdjust As String = "" 'adjust space between chars (kerning fix) Tc
        ' Unlike Tw there is no tolerance here; any non-zero value writes Tc.
        If txtAdditionalCharWidth_Points <> 0 Then pdfCharSpaceAdjust = PDF_FormatNumber(txtAdditionalCharWidth_Points) & " Tc" & vbLf

        'FILL/STROKE COLOR
        Dim pdfNonStrokingColor As String = ""
        Dim pdfStrokingColor As String = ""

        ' Components come in on a 0-255 scale and k expects 0-1: cyan 255 and magenta 128 give "1
        ' .502 0 0 k". A result of exactly 0 0 0 1 is dropped below together with the trailing
        ' entry.
        pdfNonStrokingColor = PDF_FormatNumber(txtCyan / 255) & " " & PDF_FormatNumber(txtMagenta / 255) & " " & PDF_FormatNumber(txtYellow / 255) & " " & PDF_FormatNumber(txtBlack / 255) & " k" & vbLf
        pdfStrokingColor = "0 0 0 1 k" & vbLf 'WE DON'T USE OUTLINES ON THIS TEXT

        'if we've got the default color, we need to ignore it
        If pdfNonStrokingColor = "0 0 0 1 k" & vbLf Then pdfNonStrokingColor = "" : pdfStrokingColor = ""

        ' A negative black component writes no color entries at all, so the text keeps the fill
        ' color of the enclosing graphics state.
        If txtBlack < 0 Then pdfNonStrokingColor = "" : pdfStrokingColor = "" 'do not set a color for the text


        Dim pdfFontSizeStr As String = PDF_FormatNumber(pdfFontSize)
        Dim pdfTextString As String = PDF_FormatText_Bytes_ToString(pdfTextBytes, pdfTextLength)
        Dim pdfFontString As String = "/" & pdfFontID & " " & pdfFontSizeStr & " Tf" & vbLf

        ' With no Tf, the Tj relies on a font already selected in the enclosing state.
        If pdfFontID = "" Or pdfFontSize = 0 Then pdfFontString = "" '<-- no font specified

        ' The q/Q pair confines the transforms, text state and color to this entry, so later
        ' content starts from the caller's state.
        Return "q" & vbLf & strTextTransform & "BT" & vbLf & "" & pdfForceItalicTransform & pdfFontString & pdfSpaceAdjust & pdfHscale & pdfCharSpaceAdjust & pdfNonStrokingColor & "(" & pdfTextString & ") Tj" & vbLf & pdfStrokingColor & "ET" & vbLf & "Q" & vbLf
    End Function

    ''' <summary>
    ''' For example, 12, 0, "&lt;&lt;&gt;&gt;" gives "12 0 obj", the value and "endobj", each ending
    ''' in a line feed.
    ''' </summary>
    Private Function PDF_BuildValueResourceString(ByVal objID As Integer, ByVal objGen As Integer, ByVal resValue As String) As String
        Return objID & " " & objGen & " obj" & vbLf & resValue & vbLf & "endobj" & vbLf
    End Function

    Private Function PDF_BuildStreamEntry_XObject(ByVal xobjectName As String, ByVal pdfObjX As Double, ByVal pdfObjY As Double, ByVal pdfObjDrawWidth As Double, ByVal pdfObjDrawHeight As Double, ByVal pdfObjRotation As Integer, ByVal pdfObjBlendWithBackground As Boolean) As String

        If Len(xobjectName) = 0 Then Return ""

        Dim dummyValL As Double
        Dim dummyValT As Double
        Dim dummyValR As Double
        Dim dummyValB As Double

        ' The outputs come back in the sub's order newTop, newLeft, newBottom, newRight. So
        ' dummyValR receives newBottom, the largest Y of the rotated box, and dummyValL receives
        ' newTop.
        PDF_GetRotatedRectRange(0, 0, pdfObjDrawWidth, pdfObjDrawHeight, pdfObjDrawWidth / 2, pdfObjDrawHeight / 2, pdfObjRotation, dummyValL, dummyValT, dummyValR, dummyValB)

        pdfObjX = pdfObjX
        ' With no rotation dummyValR is half the height, so Y moves down by the full height:
        ' height 50 at y 700 gives 650.
        pdfObjY = pdfObjY - dummyValR - (pdfObjDrawHeight / 2)

        'NOTE: pdfImgRotation is clockwise but rotation transform is counter-clockwise, so we have to flip it before generating the transformation Stream Entries
        pdfObjRotation = -pdfObjRotation

        Dim strImgRotation As String = ""
        ' Rotation is written here only when non-zero; the form XObject variant always writes it.
        If pdfObjRotation <> 0 Then strImgRotation = PDF_BuildStreamEntryEx_SetTransformRotation(pdfObjRotation)

        Dim pdfBlendWithBackground As String = ""
        If pdfObjBlendWithBackground = True Then pdfBlendWithBackground = "/OP true" & vbLf                                                        'optimal blend with overprint param

        ' An image XObject is painted into the unit square, so the second cm scales it to the
        ' drawing size. At exactly 1 by 1 that scale is the identity and is left out.
        If pdfObjDrawWidth = 1 And pdfObjDrawHeight = 1 Then
            Return "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfObjX) & " " & PDF_FormatNumber(pdfObjY) & " cm" & vbLf & strImgRotation & pdfBlendWithBackground & "/" & xobjectName & " Do" & vbLf & "Q" & vbLf
        Else
            'scale the xobject to the drawing specified in terms of the points by adding an extra transform here (be sure to unscale it in the drawing code)
            Return "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfObjX) & " " & PDF_FormatNumber(pdfObjY) & " cm" & vbLf &
                strImgRotation & PDF_FormatNumber(pdfObjDrawWidth) & " 0 0 " & PDF_FormatNumber(pdfObjDrawHeight) & " 0 0 cm" & vbLf & 'add scale to the CTM
                pdfBlendWithBackground & "/" & xobjectName & " Do" & vbLf & "Q" & vbLf
        End If

    End Function

    Private Function PDF_BuildStreamEntry_FormXObject(ByVal xobjectName As String, ByVal pdfObjX As Double, ByVal pdfObjY As Double, ByVal pdfObjDrawWidth As Double, ByVal pdfObjDrawHeight As Double, ByVal pdfObjRotation As Integer, ByVal pdfObjBlendWithBackground As Boolean) As String

        If Len(xobjectName) = 0 Then Return ""

        Dim dummyValL As Double
        Dim dummyValT As Double
        Dim dummyValR As Double
        Dim dummyValB As Double

        PDF_GetRotatedRectRange(0, 0, pdfObjDrawWidth, pdfObjDrawHeight, pdfObjDrawWidth / 2, pdfObjDrawHeight / 2, pdfObjRotation, dummyValL, dummyValT, dummyValR, dummyValB)

        pdfObjX = pdfObjX
        pdfObjY = pdfObjY - dummyValR - (pdfObjDrawHeight / 2)

        'NOTE: pdfImgRotation is clockwise but rotation transform is counter-clockwise, so we have to flip it before generating the transformation Stream Entries
        pdfObjRotation = -pdfObjRotation

        Dim strImgRotation As String = PDF_BuildStreamEntryEx_SetTransformRotation(pdfObjRotation)

        Dim pdfBlendWithBackground As String = ""
        If pdfObjBlendWithBackground = True Then pdfBlendWithBackground = "/OP true" & vbLf                                                        'optimal blend with overprint param

        ' The scale cm is always the identity, so a form XObject draws at the size of its own
        ' bounding box. The width and height only shift the Y position.
        Return "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfObjX) & " " & PDF_FormatNumber(pdfObjY) & " cm" & vbLf &
                strImgRotation & PDF_FormatNumber(1) & " 0 0 " & PDF_FormatNumber(1) & " 0 0 cm" & vbLf & 'add scale to the CTM
                pdfBlendWithBackground & "/" & xobjectName & " Do" & vbLf & "Q" & vbLf

    End Function

    Private Function PDF_BuildGroupDictionaryString(ByVal objID As Integer, ByVal objGen As Integer, ByVal groupColorSpace As String, Optional ByVal includeObjHdrAndTrlr As Boolean = True) As String

        ' The leading slash is stripped, so "/DeviceRGB" and "DeviceRGB" both give /CS/DeviceRGB.
        If Left(groupColorSpace, 1) = "/" Then groupColorSpace = Mid(groupColorSpace, 2) 'strip the slash in case we added one

        If includeObjHdrAndTrlr = True Then
            Return objID & " " & objGen & " obj" & vbLf & "<</Type/Group/S/Transparency/CS/" & groupColorSpace & "/I true>>" & vbLf & "endobj" & vbLf
        Else
            ' Without header and trailer this is the bare dictionary, for use as a direct value
            ' such as a page /Group entry.
            Return "<</Type/Group/S/Transparency/CS/" & groupColorSpace & "/I true>>"
        End If

    End Function

    Private Function PDF_BuildExtGStateString(ByVal objID As Integer, ByVal objGen As Integer, ByVal overprintStroking As Boolean, ByVal overprintNonStroking As Boolean, ByVal overprintWhiteIsClear As Boolean, ByVal overprintBlendMode As String, ByVal opacityStroking0to100 As Single, ByVal opacityNonStroking0to100 As Single) As String
        ' Example: 12 0 obj
        '          <</Type/ExtGState/OP true/op true/OPM 1/BM/Multiply/CA .5/ca .5>>
        '          endobj
        ' OPM 1 (overprintWhiteIsClear): colour components of 0 leave what is below unchanged.
        ' An empty blend mode leaves /BM out.

        Dim blendModeStr As String = ""
        If overprintBlendMode <> "" Then
            If Left(overprintBlendMode, 1) = "/" Then overprintBlendMode = Mid(overprintBlendMode, 2)
            blendModeStr = "/BM/" & overprintBlendMode
        End If

        Return PDF_BuildValueResourceString(objID, objGen, "<</Type/ExtGState/OP " & LCase(CStr(overprintStroking)) & "/op " & LCase(CStr(overprintNonStroking)) & _
            "/OPM " & IIf(overprintWhiteIsClear, "1", "0") & blendModeStr & _
            "/CA " & PDF_FormatNumber(CDbl(opacityStroking0to100) / 100) & "/ca " & PDF_FormatNumber(CDbl(opacityNonStroking0to100) / 100) & ">>")

    End Function

    Private Function PDF_BuildColorSpace_ICC_String(ByVal objID As Integer, ByVal objGen As Integer, ByVal iccStreamObjID As Integer, ByVal iccStreamObjGen As Integer) As String
        ' Example: 15 0 obj
        '          [/ICCBased 14 0 R]
        '          endobj
        Return PDF_BuildValueResourceString(objID, objGen, "[/ICCBased " & iccStreamObjID & " " & iccStreamObjGen & " R]")
    End Function

    Private Function PDF_BuildColorSpace_Indexed8bitCMYK_String(ByVal objID As Integer, ByVal objGen As Integer, ByVal lookupObjID As Integer, ByVal lookupObjGen As Integer) As String
        ' 256 colours, the lookup table stream holds 4 CMYK bytes for each (1024 bytes)
        ' Example: 17 0 obj
        '          [/Indexed/DeviceCMYK 255 16 0 R]
        '          endobj
        Return PDF_BuildValueResourceString(objID, objGen, "[/Indexed/DeviceCMYK 255 " & lookupObjID & " " & lookupObjGen & " R]")
    End Function

    Private Function PDF_BuildColorProfileStream_ICC_String(ByVal objID As Integer, ByVal objGen As Integer, ByRef iccByteArray() As Byte, ByVal iccByteCount As Integer, ByVal iccNumComponents As Integer) As String
        ' Example: 14 0 obj
        '          <</N 3/Alternate/DeviceRGB/Length 3144>>stream
        '          {profile bytes}
        '          endstream
        '          endobj
        ' The alternate colour space follows the number of components (1 gray, 4 CMYK, else RGB).

        Dim alternateStr As String
        Select Case iccNumComponents
            Case 1
                alternateStr = "/DeviceGray"
            Case 4
                alternateStr = "/DeviceCMYK"
            Case Else
                alternateStr = "/DeviceRGB"
        End Select

        Return objID & " " & objGen & " obj" & vbLf & "<</N " & iccNumComponents & "/Alternate" & alternateStr & "/Length " & iccByteCount & ">>stream" & vbLf & _
            ArrayB_GetString(iccByteArray, 0, iccByteCount) & vbLf & "endstream" & vbLf & "endobj" & vbLf
    End Function

    ''' <summary>
    ''' Glyph widths are in thousandths of the font size: 500 units at 12 points gives 6 points.
    ''' </summary>
    Public Function PDF_ConvertFontUnitsToPoints(ByVal theVal_FontUnits As Integer, ByVal fontPointSize As Double) As Double
        Return theVal_FontUnits * fontPointSize * 0.001
    End Function

    ''' <summary>
    ''' newTop receives the smallest Y and newBottom the largest; newLeft and newRight receive the
    ''' smallest and largest X. The seeds are plus and minus 32767, so results hold only while the
    ''' corners lie within that range.
    ''' </summary>
    Private Sub PDF_GetRotatedRectRange(ByVal rectX1 As Double, ByVal rectY1 As Double, ByVal rectX2 As Double, ByVal rectY2 As Double, ByVal rotationPointX As Double, ByVal rotationPointY As Double, ByVal rotationAngle As Double, ByRef newTop As Double, ByRef newLeft As Double, ByRef newBottom As Double, ByRef newRight As Double)

        'this function returns the range that the rotated rectangle would take up - not the actual coordinates of the new, rotated rect (use PDF_GetRotatedRectPoints for that).
        'this function is very handy if you need to know the new page width/height after a page has been rotated.   

        'rotate the corners of the initial rectangle
        Dim newObjX1 As Double, newObjY1 As Double
        Dim newObjX2 As Double, newObjY2 As Double
        Dim newObjX3 As Double, newObjY3 As Double
        Dim newObjX4 As Double, newObjY4 As Double

        ' PDF_RotatePoint turns the point about 0,0 and then adds the origin, with the origin's Y
        ' ending up negated. The rotation point therefore acts as an offset here, not as a pivot.
        PDF_RotatePoint(rectX1, rectY1, rotationAngle, newObjX1, newObjY1, rotationPointX, rotationPointY) 'rotate about the center of the page
        PDF_RotatePoint(rectX1, rectY2, rotationAngle, newObjX2, newObjY2, rotationPointX, rotationPointY) 'rotate about the center of the page
        PDF_RotatePoint(rectX2, rectY1, rotationAngle, newObjX3, newObjY3, rotationPointX, rotationPointY) 'rotate about the center of the page
        PDF_RotatePoint(rectX2, rectY2, rotationAngle, newObjX4, newObjY4, rotationPointX, rotationPointY) 'rotate about the center of the page

        'now get the new width and height of the bounding box that is needed to fit the rotated rectangle
        Dim newLeftMax As Double = Short.MaxValue
        Dim newBottomMax As Double = Short.MaxValue
        Dim newRightMax As Double = Short.MinValue
        Dim newTopMax As Double = Short.MinValue

        If newObjX1 < newLeftMax Then newLeftMax = newObjX1
        If newObjX1 > newRightMax Then newRightMax = newObjX1
        If newObjX2 < newLeftMax Then newLeftMax = newObjX2
        If newObjX2 > newRightMax Then newRightMax = newObjX2
        If newObjX3 < newLeftMax Then newLeftMax = newObjX3
        If newObjX3 > newRightMax Then newRightMax = newObjX3
        If newObjX4 < newLeftMax Then newLeftMax = newObjX4
        If newObjX4 > newRightMax Then newRightMax = newObjX4

        If newObjY1 < newBottomMax Then newBottomMax = newObjY1
        If newObjY1 > newTopMax Then newTopMax = newObjY1
        If newObjY2 < newBottomMax Then newBottomMax = newObjY2
        If newObjY2 > newTopMax Then newTopMax = newObjY2
        If newObjY3 < newBottomMax Then newBottomMax = newObjY3
        If newObjY3 > newTopMax Then newTopMax = newObjY3
        If newObjY4 < newBottomMax Then newBottomMax = newObjY4
        If newObjY4 > newTopMax Then newTopMax = newObjY4

        newTop = newBottomMax
        newLeft = newLeftMax
        newBottom = newTopMax
        newRight = newRightMax

    End Sub

    ''' <summary>
    ''' Sums the per-character widths by Asc code, in the units stored in CharWidths.
    ''' </summary>
    Private Function PDF_GetTextWidth_Long(ByVal theText As String, ByRef CharWidths() As Integer) As Double

        Dim totalWidth As Double

        Dim textLen As Integer = Len(theText)

        Dim k As Integer
        Dim m As Integer

        For k = 1 To textLen
            m = Asc(Mid(theText, k, 1))

            ' A code with no entry in CharWidths raises an index error that is skipped, so that
            ' character adds nothing. An empty string returns 0.
            On Error Resume Next
            totalWidth += CharWidths(m)
            On Error GoTo 0

        Next k

        Return totalWidth

    End Function

    ''' <summary>
    ''' The angle is in degrees. Y is negated before and after the standard counter-clockwise
    ''' formula, which in a Y-up system turns the point clockwise: 1,0 at 90 degrees becomes 0,-1.
    ''' </summary>
    Private Sub PDF_RotatePoint(ByVal aPoint_X As Double, ByVal aPoint_Y As Double, ByVal RotateAngle As Double, ByRef newPoint_X As Double, ByRef newPoint_Y As Double, Optional ByVal originPoint_X As Double = 0, Optional ByVal originPoint_Y As Double = 0, Optional ByVal PositiveIsClockWise As Boolean = False)
        'counterclockwise
        '==================================================================
        'Note: Unless a Value is returned to a Variable, Passing a Value 
        'directly to a Procedure in this method basically has no use.  
        'It is intended specifically for this solely as the third arg.  
        'Consider carefully the formulae you insert, for flexiblility 
        'of this method, as the defined First two parameters are the 
        'Point you wish to work with, the next is the desired rotation 
        'ONLY IN DEGREES!

        'convert degrees to radians
        Dim newRotateAngle As Double = RotateAngle * PDF_Degrees2Radians

        'flip the y values because of PDF coord system
        aPoint_Y = -aPoint_Y

        newPoint_X = ((aPoint_X * Math.Cos(newRotateAngle)) - (aPoint_Y * Math.Sin(newRotateAngle)))
        newPoint_Y = ((aPoint_Y * Math.Cos(newRotateAngle)) + (aPoint_X * Math.Sin(newRotateAngle)))


        ' The origin is added before the final Y flip, so origin Y comes out subtracted: point 0,0
        ' with origin 5,5 at 0 degrees gives 5,-5.
        newPoint_X = newPoint_X + originPoint_X
        newPoint_Y = newPoint_Y + originPoint_Y

        'flip the y values because of PDF coord system
        newPoint_Y = -newPoint_Y


    End Sub

    Private Function PDF_FileLen(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1) As Long
        Dim fNum As Long

        ' A file number below 1 means this function opens and closes its own handle. Otherwise the
        ' caller's handle is left open.
        If openFileNumber < 1 Then

            On Error GoTo PDF_FileLen_Error

            FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum)

            On Error GoTo 0

            PDF_FileLen = FileNum_GetFileSize(fNum)

            FileNum_Close(fNum)
        Else
            Return FileNum_GetFileSize(openFileNumber)
        End If

        ' Exiting here keeps the success path out of the error handler below.
        Exit Function

PDF_FileLen_Error:

        PDF_FileLen = -1

        If openFileNumber < 1 Then FileNum_Close(fNum)
    End Function

    Private Function PDF_FormatNumber(ByRef aNumber As Double) As String
        'does number formatting for integers and 'regular' decimal (double) nums
        'formats 'international' numbers (ie with commas instead of decimals) to the PDF 'standard' decimal formatting

        '### NOTE: The xlate from a comma[,] to a decimal[.] is done in this function, as opposed to the formatting function above because the CSTR ach is faster than string manipulation and also uses less mem 

        If aNumber = 0 Then Return "0"

        Dim retNumber As String

        Dim tmpNum As Long

        ' Assigning to Long rounds to the nearest whole number, so the equality below holds only
        ' for whole values. NaN or values outside the Long range raise an overflow here.
        tmpNum = aNumber

        If tmpNum = aNumber Then
            retNumber = tmpNum

        Else
            ' This gives at most three decimals, rounded: 12.34567 gives 12.346. The pattern has
            ' no group separator, so the only comma the current culture can produce is the decimal
            ' one.
            retNumber = Format(aNumber, "######0.0##")

            ' Values smaller than 0.0005 round to "0.0" and are written as 0.
            If retNumber = "0.0" Or retNumber = "0,0" Then retNumber = "0"

            ' Only positive fractions drop the leading zero: 0.25 becomes .25, while -0.25 stays
            ' -0.25.
            If aNumber < 1 And aNumber > 0 Then
                If Left(retNumber, 2) = "0." Then retNumber = Mid(retNumber, 2)
            End If
        End If

        '### NOTE: This CSTR technique is faster and uses less mem
        Return Replace(retNumber, ",", ".") 'replace the 'comma' decimals with 'dot' decimals

    End Function

    ''' <summary>
    ''' Up to six decimals and always at least one, with the leading zero kept: 5 gives 5.0 and
    ''' 0.1234567 gives 0.123457.
    ''' </summary>
    Private Function PDF_FormatNumberPRECISE(ByRef aNumber As Double) As String
        '*** PDF_FormatNumberPRECISE
        'This function is identical to the one above, except it adds precision to handle SHARP DETAIL
        'ie for things like DJVU [b/w images] (JBIG2 standard)

        If aNumber = 0 Then Return "0"

        Dim formattedNum As String = Format(aNumber, "######0.0#####") 'get currency independent Number string

        Return Replace(formattedNum, ",", ".") 'replace the 'comma' decimals with 'dot' decimals

    End Function

    ''' <summary>
    ''' Escapes backslash, parentheses, tab, LF, FF and CR for a PDF literal string; every other
    ''' character passes through unchanged.
    ''' </summary>
    Private Function PDF_FormatText(ByVal theText As String, ByVal textTextLength As Integer) As String
        'note: this currently only deals with OUT OF BOUNDS characters in text
        'ie - only escapes characters in the 'out of bound's range AND the '(' & ')' chars

        Dim retText As New System.Text.StringBuilder()

        'not checking for empty string (file corruption happens!)

        Dim currPos As Integer
        Dim currChar As Integer

        For currPos = 1 To textTextLength


            ' textTextLength drives the loop, not Len(theText). It must not exceed the string
            ' length, since past the end Mid returns an empty string and Asc of that raises an
            ' error.
            currChar = Asc(Mid(theText, currPos, 1))

            Select Case currChar

                Case 9
                    'horizontal tab
                    retText.Append("\t")

                Case 10
                    'line feed 
                    retText.Append("\n")

                Case 12
                    'form feed 
                    retText.Append("\f")

                Case 13
                    'carriage return 
                    retText.Append("\r")

                Case 40
                    'left paren
                    retText.Append("\(")

                Case 41
                    'right paren 
                    retText.Append("\)")

                Case 92
                    'backslash 
                    retText.Append("\\")
                Case Else

                    retText.Append(Mid(theText, currPos, 1))
            End Select

            '32 	space 	Not treated as a delimiter, but treated as blank space
            '40 	( 	left parenthesis 	Stream dictionary delimiter	
            '41 	) 	right parenthesis 	Stream dictionary delimiter	
            '60 	< 	less than sign 	Dictionary delimiter	
            '62 	> 	greater than sign 	Dictionary delimiter	
            '91 	[ 	left square bracket 	Array delimiter	
            '93 	] 	right square bracket 	Array delimiter	
            '123 	{ 	left curly brace 	Procedure body delimiter	
            '125 	} 	right curly brace 	Procedure body delimiter	
            '47 	/ 	solidus 	Literal name prefix	

        Next currPos

        Return retText.ToString

    End Function

    Private Sub PDF_FormatText_Bytes(ByRef textBytes() As Byte, ByVal textBytesLength As Integer, ByRef fixedTextBytes() As Byte, ByRef fixedTextBytesLength As Integer)
        'note: this currently only deals with OUT OF BOUNDS characters in text
        'ie - only escapes characters in the 'out of bound's range AND the '(' & ')' chars

        'not checking for empty string (file corruption happens!)

        ReDim fixedTextBytes(textBytesLength * 2)
        ' The buffer above holds twice the input length plus one, since each byte becomes at most
        ' two.
        Dim retBytesCount As Integer = 0 '0 based

        Dim currPos As Integer
        Dim currByteVal As Integer

        Dim chTab As Byte '  horizontal tab
        Dim chLineFeed As Byte '  line feed 
        Dim chFormFeed As Byte '  form feed 
        Dim chLeftParen As Byte '  left paren
        Dim chRightParen As Byte '  right paren 
        Dim chBackslash As Byte '  backslash 
        Dim chCarriageReturn As Byte '  carriage return 

        chTab = CByte(9)
        chLineFeed = CByte(10)
        chFormFeed = CByte(12)
        chLeftParen = CByte(40)
        chRightParen = CByte(41)
        chBackslash = CByte(92)
        chCarriageReturn = CByte(13)

        For currPos = 0 To textBytesLength - 1
            currByteVal = textBytes(currPos)

            Select Case currByteVal

                Case 9
                    'horizontal tab
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chTab
                    retBytesCount += 2

                Case 10
                    'line feed 
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chLineFeed
                    retBytesCount += 2

                Case 12
                    'form feed 
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chFormFeed
                    retBytesCount += 2

                Case 13
                    'carriage return 
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chCarriageReturn
                    retBytesCount += 2

                Case 40
                    'left paren
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chLeftParen
                    retBytesCount += 2

                Case 41
                    'right paren 
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chRightParen
                    retBytesCount += 2

                Case 92
                    'backslash 
                    fixedTextBytes(retBytesCount) = chBackslash
                    fixedTextBytes(retBytesCount + 1) = chBackslash
                    retBytesCount += 2

                Case Else
                    fixedTextBytes(retBytesCount) = CByte(currByteVal)
                    retBytesCount += 1
            End Select

        Next currPos

        ' When nothing was written the array keeps one zero byte while fixedTextBytesLength is 0.
        ' Callers must go by the length, not the array size.
        If retBytesCount > 0 Then
            ReDim Preserve fixedTextBytes(retBytesCount - 1)
        Else
            ReDim fixedTextBytes(0)
        End If

        fixedTextBytesLength = retBytesCount
    End Sub

    Private Function PDF_FormatText_Bytes_ToString(ByRef textBytes() As Byte, ByVal textBytesLength As Integer) As String
        'note: this currently only deals with OUT OF BOUNDS characters in text
        'ie - only escapes characters in the 'out of bound's range AND the '(' & ')' chars

        'not checking for empty string (file corruption happens!)

        Dim retText As New System.Text.StringBuilder()

        Dim currPos As Integer
        Dim currChar As Integer

        For currPos = 0 To textBytesLength - 1

            currChar = textBytes(currPos)

            Select Case currChar

                Case 9
                    'horizontal tab
                    retText.Append("\t")

                Case 10
                    'line feed 
                    retText.Append("\n")

                Case 12
                    'form feed 
                    retText.Append("\f")

                Case 13
                    'carriage return 
                    retText.Append("\r")

                Case 40
                    'left paren
                    retText.Append("\(")

                Case 41
                    'right paren 
                    retText.Append("\)")

                Case 92
                    'backslash 
                    retText.Append("\\")
                Case Else

                    ' Chr maps codes 128-255 through the current system ANSI code page, so the
                    ' characters produced for those bytes depend on the machine's settings.
                    retText.Append(Chr(currChar))
            End Select

            '32 	space 	Not treated as a delimiter, but treated as blank space
            '40 	( 	left parenthesis 	Stream dictionary delimiter	
            '41 	) 	right parenthesis 	Stream dictionary delimiter	
            '60 	< 	less than sign 	Dictionary delimiter	
            '62 	> 	greater than sign 	Dictionary delimiter	
            '91 	[ 	left square bracket 	Array delimiter	
            '93 	] 	right square bracket 	Array delimiter	
            '123 	{ 	left curly brace 	Procedure body delimiter	
            '125 	} 	right curly brace 	Procedure body delimiter	
            '47 	/ 	solidus 	Literal name prefix	

        Next currPos

        Return retText.ToString

    End Function

    Private Function PDF_FormatText_Bytes_ToString_OLD(ByRef textBytes() As Byte, ByVal textBytesLength As Integer) As String
        'note: this currently only deals with OUT OF BOUNDS characters in text
        'ie - only escapes characters in the 'out of bound's range AND the '(' & ')' chars

        'not checking for empty string (file corruption happens!)

        Dim retText As String = New String(ChrW(0), textBytesLength * 2)
        Dim strPos As Integer = 1

        Dim currPos As Integer
        Dim currChar As Integer

        For currPos = 0 To textBytesLength - 1

            currChar = textBytes(currPos)

            Select Case currChar
                Case 9
                    'horizontal tab
                    Mid(retText, strPos, 2) = "\t"
                    strPos += 2

                Case 10
                    'line feed 
                    Mid(retText, strPos, 2) = "\n"
                    strPos += 2

                Case 12
                    'form feed 
                    Mid(retText, strPos, 2) = "\f"
                    strPos += 2

                Case 13
                    'carriage return 
                    Mid(retText, strPos, 2) = "\r"
                    strPos += 2

                Case 40
                    'left paren
                    Mid(retText, strPos, 2) = "\("
                    strPos += 2

                Case 41
                    'right paren 
                    Mid(retText, strPos, 2) = "\)"
                    strPos += 2

                Case 92
                    'backslash 
                    Mid(retText, strPos, 2) = "\\"
                    strPos += 2

                Case Else

                    Mid(retText, strPos, 1) = CStr(Chr(currChar))
                    strPos += 1
            End Select

            '32 	space 	Not treated as a delimiter, but treated as blank space
            '40 	( 	left parenthesis 	Stream dictionary delimiter	
            '41 	) 	right parenthesis 	Stream dictionary delimiter	
            '60 	< 	less than sign 	Dictionary delimiter	
            '62 	> 	greater than sign 	Dictionary delimiter	
            '91 	[ 	left square bracket 	Array delimiter	
            '93 	] 	right square bracket 	Array delimiter	
            '123 	{ 	left curly brace 	Procedure body delimiter	
            '125 	} 	right curly brace 	Procedure body delimiter	
            '47 	/ 	solidus 	Literal name prefix	

        Next currPos

        Return Left(retText, strPos - 1)


    End Function    'this currently only deals with OUT OF BOUNDS characters in text


    ''' <summary>
    ''' Returns the index of the first match in 0 to arrayMax inclusive, or -1. arrayMax must not
    ''' exceed the array's upper bound.
    ''' </summary>
    Private Function ArrayL_FindItem(ByRef numArray() As Integer, ByVal arrayMax As Integer, ByVal numVal As Integer) As Integer

        Dim i As Integer
        Dim safetyCount As Long

        ArrayL_FindItem = -1 'not found

        'loop thru the array to find match
        For i = 0 To arrayMax
            If numArray(i) = numVal Then
                ArrayL_FindItem = i
                Exit Function
            End If

            safetyCount += 1
            If safetyCount > 2000 Then
                safetyCount = 0
            End If
        Next i


        'if we are here - we couldn't find a match
        ArrayL_FindItem = -1

    End Function

    Public Function PDFfile_AddBlankPage(ByVal pdfFileName As String, ByVal outPDFfileName As String, ByVal pgWidth_Inches As Double, ByVal pgHeight_Inches As Double) As Boolean
        'appends a 1 page pdf to an existing PDF

        Dim retBool As Boolean

        'work on a copy when a separate output file is given
        If Len(outPDFfileName) > 0 And StrComp(outPDFfileName, pdfFileName, vbTextCompare) <> 0 Then
            System.IO.File.Copy(pdfFileName, outPDFfileName, True)
            pdfFileName = outPDFfileName
        End If

        retBool = PDFwrite_AppendExistingFile(pdfFileName) 'allocate mem buffer and append the existing objects to the mem buffer

        'add a new blank page
        retBool = PDFwrite_BeginPage(pdfFileName, CInt(pgWidth_Inches * 72), CInt(pgHeight_Inches * 72), -1, False)
        retBool = PDFwrite_EndPage(pdfFileName, -1)


        ' Only the result of closing the file is returned; the earlier results are overwritten.
        retBool = PDFwrite_CloseFile(pdfFileName, -1, True)


        Return retBool
    End Function

    Private Function PDFfile_RemoveEntryFromPagetree(ByVal pdfFileName As String, ByVal pagetreeOffset As Long, ByVal delPageNumber As Integer, ByRef currPageNum As Integer, ByVal openFileNumber As Long, ByRef removedSuccess As Boolean) As Boolean

        Dim currVal As String
        Dim newVal As String

        Dim valEndLoc As Long
        Dim currArrItem As Integer
        Dim currOffset As Long

        ' currPageNum is shared by reference across the recursion, so pages are counted in
        ' document order through nested nodes. The flag is reset only when the count is 0, that
        ' is, on a call starting from the first page.
        If currPageNum = 0 Then removedSuccess = False 'init the var


        'get the pagetree kids
        currOffset = pagetreeOffset
        Do
            currOffset = PDFfile_FindNextStopPos(pdfFileName, currOffset, openFileNumber, -1)
            currVal = PDFfile_ReadItem(pdfFileName, currOffset, openFileNumber)
        Loop Until StrComp(currVal, "/kids", vbTextCompare) = 0

        'loop thru the kids list and remove the matching page
        Do

            currOffset = PDFfile_FindNextStopPos(pdfFileName, currOffset, openFileNumber, -1)
            currVal = PDFfile_ReadItem(pdfFileName, currOffset, openFileNumber)

            ' A "]", a "/" or "endobj" ends the /Kids scan without a match.
            If StrComp(currVal, "]", vbBinaryCompare) = 0 Then Exit Do 'end of pagetree, parsing error - return false 'excape clause
            If StrComp(currVal, "/", vbBinaryCompare) = 0 Then Exit Do 'end of pagetree, parsing error - return false 'excape clause
            If StrComp(currVal, "endobj", vbTextCompare) = 0 Then Exit Do 'end of pagetree, parsing error - return false 'excape clause

            ' A positive number starts an "id gen R" reference. valEndLoc ends up at the R token,
            ' so blanking from currOffset through valEndLoc covers the whole reference.
            If Val(currVal) > 0 Then 'we've got a ptr [objID] - get the obj gen and the obj type
                Dim objectID As Integer = CInt(Val(currVal))
                Dim currObjGen As Integer
                Dim currOffsetTemp As Long

                currOffsetTemp = PDFfile_FindNextStopPos(pdfFileName, currOffset, openFileNumber, -1)
                currVal = PDFfile_ReadItem(pdfFileName, currOffsetTemp, openFileNumber)
                currObjGen = CInt(Val(currVal))

                valEndLoc = PDFfile_FindNextStopPos(pdfFileName, currOffsetTemp, openFileNumber, -1)
                currVal = PDFfile_ReadItem(pdfFileName, valEndLoc, openFileNumber)

                Dim valR_Pos As String = currVal
                Dim objType As String

                'check the objType
                Dim tmpResParts As PDFResource
                tmpResParts = PDFread_FindResource(pdfFileName, objectID, currObjGen, openFileNumber)
                objType = tmpResParts.resType

                If StrComp(objType, "/pages", vbTextCompare) = 0 Then
                    'found another node - recurse
                    Dim newPagetreeOffset As Long

                    newPagetreeOffset = PDFread_GetResourceOffset(pdfFileName, objectID, currObjGen)

                    PDFfile_RemoveEntryFromPagetree(pdfFileName, newPagetreeOffset, delPageNumber, currPageNum, openFileNumber, removedSuccess)

                ElseIf StrComp(objType, "/page", vbTextCompare) = 0 Then
                    'check the page num
                    If currPageNum = delPageNumber Then
                        'write a space over this entry
                        currVal = Space(CInt(valEndLoc - currOffset + 1))
                        ' Blanking the reference with spaces instead of cutting it out keeps the
                        ' file length and every later byte offset unchanged, so the
                        ' cross-reference table stays valid without being rebuilt.
                        FileNum_Binary_PutString(openFileNumber, currOffset, currVal)
                        removedSuccess = True
                    Else
                        currPageNum = currPageNum + 1
                    End If
                End If
                If removedSuccess = True Then
                    'fix the pagetree page count; a page removed in a child node counts here too
                    currOffset = pagetreeOffset
                    Do
                        currOffset = PDFfile_FindNextStopPos(pdfFileName, currOffset, openFileNumber, -1)
                        currVal = PDFfile_ReadItem(pdfFileName, currOffset, openFileNumber)
                    Loop Until StrComp(currVal, "/count", vbTextCompare) = 0

                    currOffsetTemp = PDFfile_FindNextStopPos(pdfFileName, currOffset, openFileNumber, -1)
                    currVal = PDFfile_ReadItem(pdfFileName, currOffsetTemp, openFileNumber)

                    ' currOffset is reused here only to hold the decremented count.
                    currOffset = CInt(Val(currVal) - 1)
                    newVal = CStr(currOffset)

                    ' The new count is written back over the old digits. When the decrement
                    ' loses a digit it gets one leading space so it fills the same width: 10
                    ' becomes " 9" and 100 becomes " 99".
                    If Len(newVal) <> Len(currVal) Then newVal = " " & newVal

                    FileNum_Binary_PutString(openFileNumber, currOffsetTemp, newVal)

                    Exit Do
                End If
                ' Scanning resumes after the R token of the reference just handled.
                currOffset = valEndLoc + 0
            End If

            currArrItem += 1

            If currArrItem > 2000 Then
                currArrItem = 0
            End If

        Loop

        ' The return value is always True; whether a page was removed is reported through
        ' removedSuccess.
        Return True
    End Function

    Public Function PDFfile_SetVersion(ByVal pdfFileName As String, ByVal pdfVersion As String, Optional ByVal openFileNumber As Long = -1) As Boolean
        'sets the version string in the header of the pdf

        Dim fNum As Long

        pdfVersion = Trim(pdfVersion)

        ' The version must be exactly three characters, such as 1.7; anything else becomes 1.4.
        If Len(pdfVersion) <> 3 Then
            pdfVersion = "1.4"
        End If

        On Error GoTo PDFfile_SetVersion_Error

        If openFileNumber < 1 Then
            FileNum_OpenBINARY(pdfFileName, fNum)
        Else
            fNum = openFileNumber
        End If

        Dim tmpStr As String = Space(100)

        FileNum_Binary_GetString(fNum, 1, -1, tmpStr)

        Dim newLinePos As Integer = InStr(1, tmpStr, vbLf)

        'write the new version string
        Dim newHdrString As String
        ' The header line is rebuilt at the same length as the old first line, padded with spaces,
        ' so nothing after it moves. The Mid statement never changes string length, so a version
        ' text longer than the old line is cut short. If no line feed appears in the first 100
        ' bytes, newLinePos is 0, Space(-1) raises an error, and the handler returns False.
        newHdrString = Space(newLinePos - 1) & vbLf
        Mid(newHdrString, 1) = "%PDF-" & pdfVersion

        FileNum_Binary_PutString(fNum, 1, newHdrString)

        If openFileNumber < 1 Then FileNum_Close(fNum)

        On Error GoTo 0
        ' Returning here keeps the success path out of the error handler below.
        Return True
PDFfile_SetVersion_Error:

        If openFileNumber < 1 Then FileNum_Close(fNum)

        Return False
    End Function


    ''' <summary>
    ''' Returns the offset of the first font whose LastChar - FirstChar + 1 reaches
    ''' minNumberOfChars. Failing that it returns the font with the largest range, or -1 if no font
    ''' array was read.
    ''' </summary>
    Public Function PDFread_GetFirstUsefulFontOffset(ByVal pdfFileName As String, ByVal minNumberOfChars As Integer, Optional ByVal openFileNumber As Long = -1) As Long

        'NOTE: font char array just has a list of the chars in the font - it does not have the actual char glyphs

        'this function only returns the FIRST FONT WITH A GIVEN AMOUNT OF USEFUL CHARS - else returns the biggest font

        Dim fileFontArray() As String
        ReDim fileFontArray(0)

        Dim fontOffsetArray() As Long
        ReDim fontOffsetArray(0)

        Dim fileFontCount As Integer
        Dim loopCnt As Integer

        Dim fontFirstChar As Integer
        Dim fontLastChar As Integer

        Dim fontBiggestIdx As Integer = -1
        Dim fontBiggestNumChars As Integer = -1

        Dim fNum As Long

        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum)
        Else
            fNum = openFileNumber
        End If

        Dim gotFontArray As Boolean = PDFread_GetFileFontArray(pdfFileName, fileFontArray, fontOffsetArray, fileFontCount, fNum)

        If gotFontArray = False Then
            If openFileNumber < 1 Then FileNum_Close(fNum)
            Return -1
        End If

        For loopCnt = 0 To fileFontCount - 1
            'get the firstchar/lastchar fields - these indicate which chars (if any) are in the font glyph definition list of the PDF
            'see table 108 - PDF Spec (1.5)
            'eg - the CID in the pdf file is the offset into the embedded TSIP/TSID font file, which requires the glyph name in the font file, not the cid (unicode charpoint)

            PDFread_GetFontInfo_StartAndEnd(pdfFileName, fontOffsetArray(loopCnt), fontFirstChar, fontLastChar, fNum)

            ' The test is strictly greater, so among fonts of equal range the earliest wins.
            If CInt(fontLastChar - fontFirstChar + 1) > fontBiggestNumChars Then
                fontBiggestIdx = loopCnt
                fontBiggestNumChars = CInt(fontLastChar - fontFirstChar + 1)
            End If

            If CInt(fontLastChar - fontFirstChar + 1) >= minNumberOfChars Then
                PDFread_GetFirstUsefulFontOffset = fontOffsetArray(loopCnt)

                If openFileNumber < 1 Then FileNum_Close(fNum)
                Exit Function
            End If
        Next loopCnt

        'if we are here - didn't find a matching font
        If fontBiggestIdx > -1 Then
            PDFread_GetFirstUsefulFontOffset = fontOffsetArray(fontBiggestIdx)
        Else
            PDFread_GetFirstUsefulFontOffset = -1
        End If

        If openFileNumber < 1 Then FileNum_Close(fNum)


    End Function

    Public Function PDFread_GetMostUsefulFontOffset(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1) As Long


        'NOTE: font char array just has a list of the chars in the font - it does not have the actual char glyphs

        Dim fileFontArray() As String
        ReDim fileFontArray(0)

        Dim fontOffsetArray() As Long
        ReDim fontOffsetArray(0)

        Dim fileFontCount As Integer
        Dim loopCnt As Integer

        Dim fontFirstChar As Integer
        Dim fontLastChar As Integer

        ' Starting at 0 means a font must cover at least one code to be picked; if none does, the
        ' result is -1. The first-useful variant starts at -1 and can return a font with a range
        ' of 0.
        Dim fontBiggestNumChars As Integer = 0
        Dim fontBiggestArrayIdx As Integer = -1

        Dim fNum As Long

        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum)
        Else
            fNum = openFileNumber
        End If

        Dim gotFontArray As Boolean = PDFread_GetFileFontArray(pdfFileName, fileFontArray, fontOffsetArray, fileFontCount, fNum)

        If gotFontArray = False Then
            If openFileNumber < 1 Then FileNum_Close(fNum)
            Return -1
        End If

        For loopCnt = 0 To fileFontCount - 1
            'get the firstchar/lastchar fields - these indicate which chars (if any) are in the font glyph definition list of the PDF
            'see table 108 - PDF Spec (1.5)
            'eg - the CID in the pdf file is the offset into the embedded TSIP/TSID font file, which requires the glyph name in the font file, not the cid (unicode charpoint)

            PDFread_GetFontInfo_StartAndEnd(pdfFileName, fontOffsetArray(loopCnt), fontFirstChar, fontLastChar, fNum)

            If CInt(fontLastChar - fontFirstChar + 1) > fontBiggestNumChars Then
                fontBiggestArrayIdx = loopCnt
                fontBiggestNumChars = CInt(fontLastChar - fontFirstChar + 1)
            End If

        Next loopCnt

        If fontBiggestArrayIdx > -1 Then
            PDFread_GetMostUsefulFontOffset = fontOffsetArray(fontBiggestArrayIdx)
        Else
            PDFread_GetMostUsefulFontOffset = -1
        End If

        If openFileNumber < 1 Then FileNum_Close(fNum)


    End Function

    ''' <summary>
    ''' Stores each /Widths value at FirstChar plus its position: FirstChar 32 with "278 333" sets
    ''' index 32 to 278 and index 33 to 333.
    ''' </summary>
    Public Function PDFread_GetFontInfo_TrueTypeCharWidths_FontUnits(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, ByRef pdfCharWidths() As Integer, ByRef pdfCharFirst As Integer, ByRef pdfCharLast As Integer, Optional ByVal openFileNumber As Long = -1) As Integer
        'returns the width in 1000ths for a given char - WIDTH = (pdfCharWidths[CharIndex] * (1 / 1000))

        Dim widthVals As String = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Widths", openFileNumber)

        Dim widthValsArr() As String = Split(widthVals, " ")

        Dim k As Integer
        PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontOffset, pdfCharFirst, pdfCharLast, openFileNumber)
        Dim arrMaxIdx As Integer = -1
        ' The array is sized from LastChar, clamped to 0-255; entries that fall outside it are
        ' dropped.
        ReDim pdfCharWidths(PDF_CharWidthsUpperBound(pdfCharLast))

        'get tht max array idx
        Dim tmpMaxIdx As Integer = -1
        On Error Resume Next
        tmpMaxIdx = UBound(widthValsArr)
        On Error GoTo 0

        For k = 0 To tmpMaxIdx
            widthValsArr(k) = Trim(widthValsArr(k))
            If Len(widthValsArr(k)) <> 0 Then
                Dim charIdx As Long = CLng(k) + pdfCharFirst
                If charIdx >= 0 And charIdx <= UBound(pdfCharWidths) Then
                    ' Values are clamped to the Integer range before CInt, so a huge width cannot
                    ' overflow.
                    pdfCharWidths(CInt(charIdx)) = CInt(Math.Max(Math.Min(Val(widthValsArr(k)), Integer.MaxValue), Integer.MinValue))
                End If
            End If
        Next k

        ' arrMaxIdx is never changed, so the return value is always -1; the widths come back
        ' through pdfCharWidths.
        Return arrMaxIdx
    End Function

    Public Function PDFread_GetFontInfo_TrueTypeCharWidths_Points(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, ByVal pdfFontPointSize As Double, ByRef pdfCharWidths() As Single, ByRef pdfCharFirst As Integer, ByRef pdfCharLast As Integer, Optional ByVal openFileNumber As Long = -1) As Integer
        'returns the width in points for a given char - WIDTH = (pdfCharWidths[CharIndex] * (1 / 1000))

        Dim widthVals As String = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Widths", openFileNumber)

        Dim widthValsArr() As String = Split(widthVals, " ")

        Dim k As Integer
        PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontOffset, pdfCharFirst, pdfCharLast, openFileNumber)
        Dim arrMaxIdx As Integer = -1
        ReDim pdfCharWidths(PDF_CharWidthsUpperBound(pdfCharLast))

        ' Each width is scaled by size / 1000: 500 at 12 points gives 6.
        Dim pointAdjustmentVal As Double = pdfFontPointSize * 0.001

        'get tht max array idx
        Dim tmpMaxIdx As Integer = -1
        On Error Resume Next
        tmpMaxIdx = UBound(widthValsArr)
        On Error GoTo 0

        For k = 0 To tmpMaxIdx
            widthValsArr(k) = Trim(widthValsArr(k))
            If Len(widthValsArr(k)) <> 0 Then
                Dim charIdx As Long = CLng(k) + pdfCharFirst
                If charIdx >= 0 And charIdx <= UBound(pdfCharWidths) Then
                    pdfCharWidths(CInt(charIdx)) = CSng(Val(widthValsArr(k)) * pointAdjustmentVal)
                End If
            End If
        Next k

        Return arrMaxIdx
    End Function

    ''' <summary>
    ''' -1 gives an empty array and anything above 255 is cut to 255: 300 gives 255.
    ''' </summary>
    Private Function PDF_CharWidthsUpperBound(ByVal pdfCharLast As Integer) As Integer
        'simple font character codes are single bytes (0 - 255)
        Return Math.Min(Math.Max(pdfCharLast, -1), 255)
    End Function

    Public Function PDFread_GetFontInfo_StartAndEnd(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, ByRef fontFirstChar As Integer, ByRef fontLastChar As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        'gets the first and last (valid) char indexes in a character enum [eg - a font dictionary font-char-list, else a (new) custom encoding glyph dictionary]
        'use these values to loop thru the glyph chars in the pdf file

        Dim fTypeVal As String

        fTypeVal = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FirstChar", openFileNumber)
        ' Val of a missing value is 0.
        fontFirstChar = CInt(Val(fTypeVal))
        fTypeVal = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/LastChar", openFileNumber)
        fontLastChar = CInt(Val(fTypeVal))

        ' Only the /LastChar text is tested. When it is missing, a Type1 font gets the full
        ' single-byte range 0-255 and any other font returns False.
        If Len(fTypeVal) = 0 Then

            'for some reason Type1 fonts DO not have any char info embedded in the pdf doc (first/last char = standard chars)
            fTypeVal = PDFread_GetFontInfo_Subtype(pdfFileName, pdfFontOffset, openFileNumber)
            If StrComp(fTypeVal, "Type1", vbTextCompare) = 0 Then
                fontFirstChar = 0
                fontLastChar = 255 '256 glyphs for 1 byte  

                Return True
            Else
                Return False
            End If


        Else
            Return True
        End If


    End Function

End Class
