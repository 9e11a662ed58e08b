' Writes text and resource objects into a PDF being built, and keeps in-memory maps from resource
' identifiers to object IDs, generations and file offsets. The text methods build content-stream
' entries, append them with PDFwrite_WriteString, and then add the font identifier to
' PDFwrite_PageFonts. The resource methods share a common flow. Each takes its object ID from
' PDFwrite_NextID and returns False while a page stream is open. It closes an open form XObject
' first. It then either maps the new identifier to an object already written, or records each new
' object's offset (output length + 1) before appending it and then advances PDFwrite_NextID.
' Objects copied from another PDF are renumbered consecutively, and PDFwrite_WriteResFromPDFfile
' rewrites their "id gen R" references.
Option Explicit On

Partial Friend Class clsPDF

    ''' <summary>
    ''' Splits pdfText into lines that fit wrapWidth points and writes one text entry per line, each
    ''' lineIncrement below the one before. A line breaks after the last space (trailing spaces
    ''' dropped) or after a hyphen before the overflowing character. retLineCount gets the number of
    ''' lines and retLastLineWidth the width of the last line in points.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_WrapText( _
        ByVal pdfFileName As String, _
        ByVal pdfText As String, _
        ByVal txtX As Double, _
        ByVal txtY As Double, _
        ByVal pdfFontID As String, _
        ByVal pdfFontSize As Single, _
        ByVal txtRotation As Integer, _
        ByVal txtRed As Integer, _
        ByVal txtGreen As Integer, _
        ByVal txtBlue As Integer, _
        ByVal wrapWidth As Double, _
        ByRef charWidths_FontUnits() As Integer, _
        ByVal charWidthCount As Integer, _
        ByVal txtAlignment As String, _
        ByVal lineIncrement As Double, _
        ByRef retLineCount As Integer, _
        ByRef retLastLineWidth As Double, _
        Optional ByVal startXpos As Double = -1.0#, _
        Optional ByVal openFileNumber As Long = -1 _
    ) As Boolean

        Dim ratio As Double
        Dim lenstr As Integer
        Dim i As Integer
        Dim lineCount As Integer
        Dim lineWidth As Integer
        Dim lenProposedLine As Integer
        Dim lineChar As Integer
        Dim LineWords() As String
        Dim tSTR As String
        Dim fCNT As Integer
        Dim bCNT As Integer
        Dim fBEG As Integer
        Dim strX As Double
        Dim testStr As String

        ' Widths in charWidths_FontUnits are in thousandths of the font size: at size 12 the ratio
        ' is 0.012, so a 500-unit glyph is 6 points wide.
        ratio = pdfFontSize * 0.001
        ' Alignment is compared case-insensitively after trimming, so " c " selects centring.
        txtAlignment = UCase(Trim(txtAlignment))
        If (startXpos = -1.0#) Then startXpos = 0

        'reformat text to wrap lines
        lenstr = Len(pdfText)
        ' Empty text writes nothing and does not record the font, but it still reports one line of
        ' width 0 so callers can advance by one line.
        If (lenstr < 1) Then
            retLineCount = 1
            retLastLineWidth = 0
            PDFwrite_AddPageObject_WrapText = True
            Exit Function
        End If

        ' LineWords collects the finished lines. fBEG is the 1-based position where the current
        ' line starts.
        ReDim LineWords(0)
        lineCount = 0
        fBEG = 1

        lineWidth = 0
        For i = 1 To lenstr
            lineChar = Asc(Mid$(pdfText, i, 1))
            ' charWidths_FontUnits needs an entry for every character code in the text. The
            ' product is stored in an Integer, so each glyph width is rounded to whole points
            ' before it is summed.
            lenProposedLine = charWidths_FontUnits(lineChar) * ratio
            ' Worked example: every glyph is 5 points, wrapWidth is 12 and the text is "ab cd". At
            ' i=3 the sum is 10+5=15>12, so the line "ab" is cut at the space and "cd" is measured
            ' afresh. The final "d" fits (5+5), so it ends the second line.
            If (lineWidth + lenProposedLine) > wrapWidth Then
                'current line is too full
                For fCNT = i To fBEG Step -1
                    lineChar = Asc(Mid$(pdfText, fCNT, 1))
                    If (lineChar = 32) Then
                        'break line
                        For bCNT = fCNT - 1 To fBEG Step -1
                            lineChar = Asc(Mid$(pdfText, bCNT, 1))
                            If (lineChar <> 32) Then
                                tSTR = Mid$(pdfText, fBEG, bCNT - fBEG + 1)
                                ReDim Preserve LineWords(lineCount)
                                LineWords(lineCount) = tSTR
                                lineCount = lineCount + 1
                                lineWidth = 0
                                ' Setting i to the break position makes the next loop pass resume
                                ' just after it. The characters after the break are then
                                ' re-measured from zero as the start of the new line.
                                i = fCNT
                                fBEG = fCNT + 1
                                Exit For
                            End If
                        Next bCNT
                        Exit For
                    ElseIf (lineChar = 45) Then
                        tSTR = Mid$(pdfText, fBEG, fCNT - fBEG + 1)
                        ReDim Preserve LineWords(lineCount)
                        LineWords(lineCount) = tSTR
                        lineCount = lineCount + 1
                        lineWidth = 0
                        fBEG = fCNT + 1
                        i = fCNT
                        Exit For
                    End If
                Next fCNT
                ' When no break point was found, the overflowing character's width is not added
                ' and scanning goes on. A word wider than wrapWidth therefore grows until the text
                ' ends, and here the whole remainder from fBEG becomes the last line.
                If (i = lenstr) And (fBEG <= lenstr) Then
                    'last char: the rest found no space or hyphen, so it is the final line
                    tSTR = Mid$(pdfText, fBEG)
                    ReDim Preserve LineWords(lineCount)
                    LineWords(lineCount) = tSTR
                    lineCount = lineCount + 1
                    lineWidth = 0
                End If
            Else
                ' The final line is emitted here when the last character fits on the current line.
                If (i = lenstr) Then
                    'last char
                    tSTR = Mid$(pdfText, fBEG, i - fBEG + 1)
                    ReDim Preserve LineWords(lineCount)
                    LineWords(lineCount) = tSTR
                    lineCount = lineCount + 1
                    lineWidth = 0
                    Exit For
                Else
                    'increment line width
                    lineWidth = lineWidth + lenProposedLine
                End If
            End If
        Next i

        ' The second pass positions and writes each line. The first line sits at txtY and later
        ' lines move down by lineIncrement.
        testStr = ""
        For fCNT = 0 To lineCount - 1
            ' Each line is re-measured as a whole with PDF_GetTextWidth_Long, and the result is
            ' again rounded to whole points by the Integer lineWidth.
            lineWidth = PDF_GetTextWidth_Long(LineWords(fCNT), charWidths_FontUnits) * ratio
            Select Case txtAlignment
                Case "C"
                    strX = txtX - lineWidth / 2.0#
                    testStr = PDF_BuildStreamEntry_Text(LineWords(fCNT), Len(LineWords(fCNT)), strX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100.0#, 0.0#)
                Case "R"
                    'right justify
                    strX = txtX - lineWidth
                    ' For right alignment, txtX is where the line ends: the same line starts at
                    ' 220.
                    testStr = PDF_BuildStreamEntry_Text(LineWords(fCNT), Len(LineWords(fCNT)), strX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100.0#, 0.0#)
                ' "F" and any other value place each line's left edge at txtX.
                Case "F"
                    strX = txtX
                    testStr = PDF_BuildStreamEntry_Text(LineWords(fCNT), Len(LineWords(fCNT)), strX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100.0#, 0.0#)
                Case Else
                    strX = txtX
                    testStr = PDF_BuildStreamEntry_Text(LineWords(fCNT), Len(LineWords(fCNT)), strX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100.0#, 0.0#)
            End Select
            ' Each line is appended as its own entry. The function returns what the last write
            ' returned.
            PDFwrite_AddPageObject_WrapText = PDFwrite_WriteString(pdfFileName, testStr, openFileNumber, -1)
            ' Example: txtY 700 with lineIncrement 14 puts the lines at 700, 686 and 672.
            txtY = txtY - lineIncrement
        Next fCNT
        retLineCount = lineCount
        ' This is the width of the last line from the second pass, in whole points, for example to
        ' continue text after it.
        retLastLineWidth = lineWidth
        ' The font identifier is recorded for the current page once the lines are written.
        ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)

    End Function

    ''' <summary>
    ''' Converts the RGB colour to CMYK and passes the text to
    ''' PDFwrite_AddPageObject_Text_Bytes_CMYK, so the text is written with CMYK values and the font
    ''' is recorded there.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Text_Bytes_RGBtoCMYK( _
        ByVal pdfFileName As String, _
        ByRef pdfTextBytes() As Byte, _
        ByVal textBytesLength As Integer, _
        ByVal txtX As Double, _
        ByVal txtY As Double, _
        ByRef pdfFontID As String, _
        ByVal pdfFontSize As Double, _
        ByVal txtRotation As Integer, _
        ByVal txtRed As Integer, _
        ByVal txtGreen As Integer, _
        ByVal txtBlue As Integer, _
        ByVal txtHscale As Double, _
        ByVal txtAdditionalSpaceWidth_Points As Double, _
        ByVal txtAdditionalCharWidth_Points As Double, _
        ByVal openFileNumber As Long _
    ) As Boolean

        Dim Cyan As Double
        Dim Magenta As Double
        Dim Yellow As Double
        Dim Black As Double

        ' With no bytes, nothing is converted or written and True is returned.
        If (textBytesLength < 1) Then PDFwrite_AddPageObject_Text_Bytes_RGBtoCMYK = True : Exit Function
        Call PDF_Color_RGB_2_CMYK100(txtRed, txtGreen, txtBlue, Cyan, Magenta, Yellow, Black)
        ' PDF_Color_RGB_2_CMYK100's results are multiplied by 255/100 before they are passed on,
        ' so 100 becomes 255 and 50 becomes 127.5.
        Cyan = Cyan * 255# / 100.0#
        Magenta = Magenta * 255# / 100.0#
        Yellow = Yellow * 255# / 100.0#
        Black = Black * 255# / 100.0#
        PDFwrite_AddPageObject_Text_Bytes_RGBtoCMYK = PDFwrite_AddPageObject_Text_Bytes_CMYK(pdfFileName, pdfTextBytes, textBytesLength, txtX, txtY, pdfFontID, pdfFontSize, txtRotation, Cyan, Magenta, Yellow, Black, txtHscale, txtAdditionalSpaceWidth_Points, txtAdditionalCharWidth_Points, openFileNumber)

    End Function

    ''' <summary>
    ''' Builds a text entry from the raw bytes with CMYK colour, horizontal scale and extra
    ''' character and word spacing, appends it, and records the font for the page. The result is the
    ''' write's result.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Text_Bytes_CMYK( _
        ByVal pdfFileName As String, _
        ByRef pdfTextBytes() As Byte, _
        ByVal textBytesLength As Integer, _
        ByVal txtX As Double, _
        ByVal txtY As Double, _
        ByRef pdfFontID As String, _
        ByVal pdfFontSize As Double, _
        ByVal txtRotation As Integer, _
        ByVal txtCyan As Double, _
        ByVal txtMagenta As Double, _
        ByVal txtYellow As Double, _
        ByVal txtBlack As Double, _
        ByVal txtHscale As Double, _
        ByVal txtAdditionalSpaceWidth_Points As Double, _
        ByVal txtAdditionalCharWidth_Points As Double, _
        ByVal openFileNumber As Long _
    ) As Boolean

        Dim pdfStreamEntry As String

        ' An empty byte run returns True without writing and without recording the font.
        If (textBytesLength < 1) Then PDFwrite_AddPageObject_Text_Bytes_CMYK = True : Exit Function
        pdfStreamEntry = PDF_BuildPageStreamEntry_Text_Bytes_CMYK(pdfTextBytes, textBytesLength, txtX, txtY, pdfFontID, pdfFontSize, txtRotation, txtCyan, txtMagenta, txtYellow, txtBlack, txtHscale, txtAdditionalSpaceWidth_Points, txtAdditionalCharWidth_Points)
        PDFwrite_AddPageObject_Text_Bytes_CMYK = PDFwrite_WriteString(pdfFileName, pdfStreamEntry, openFileNumber, -1)
        ' The font is recorded only after the write, whatever the write returned.
        ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)

    End Function

    ''' <summary>
    ''' Same flow as the CMYK variant, but the entry is built with RGB colour by
    ''' PDF_BuildStreamEntry_Text_Bytes_RGB.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Text_Bytes( _
        ByVal pdfFileName As String, _
        ByRef pdfTextBytes() As Byte, _
        ByVal textBytesLength As Integer, _
        ByVal txtX As Double, _
        ByVal txtY As Double, _
        ByRef pdfFontID As String, _
        ByVal pdfFontSize As Double, _
        ByVal txtRotation As Integer, _
        ByVal txtRed As Integer, _
        ByVal txtGreen As Integer, _
        ByVal txtBlue As Integer, _
        ByVal txtHscale As Double, _
        ByVal txtAdditionalSpaceWidth_Points As Double, _
        ByVal txtAdditionalCharWidth_Points As Double, _
        ByVal openFileNumber As Long _
    ) As Boolean

        Dim pdfStreamEntry As String

        If (textBytesLength < 1) Then PDFwrite_AddPageObject_Text_Bytes = True : Exit Function
        pdfStreamEntry = PDF_BuildStreamEntry_Text_Bytes_RGB(pdfTextBytes, textBytesLength, txtX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, txtHscale, txtAdditionalSpaceWidth_Points, txtAdditionalCharWidth_Points)
        PDFwrite_AddPageObject_Text_Bytes = PDFwrite_WriteString(pdfFileName, pdfStreamEntry, openFileNumber, -1)
        ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)

    End Function
    ''' <summary>
    ''' Adds a standard Type 1 font object named pdfBaseFontName under the identifier pdfFontID. It
    ''' returns False while a page stream is open or when the identifier is already used. If that
    ''' base font was written before, the new identifier points at the existing object instead.
    ''' </summary>
    Public Function PDFwrite_AddRes_Type1Font( _
        ByVal pdfFileName As String, _
        ByVal pdfBaseFontName As String, _
        ByVal pdfFontID As String, _
        Optional ByVal pdfOpenFileNumber As Long = -1 _
    ) As Boolean

        Dim objID As Integer
        Dim objGen As Integer
        Dim objString As String
        Dim objOffset As Long

        ' The ID is read before the checks, but PDFwrite_NextID is only advanced after a new
        ' object is written, so the early exits consume no ID.
        objID = PDFwrite_NextID
        objGen = 0

        'check for plausibility
        If (PDFwrite_PageStreamStartOffset > 0) Then Exit Function

        ' An open form XObject is ended before a new object is appended, so the font object does
        ' not land inside the form's stream.
        If (PDFwrite_FormStreamStartOffset > 0) Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'check to see if pdfFontID is in the res list already
        If (PDFwrite_IsResourceIDTaken(pdfFontID) = True) Then Exit Function
        ' The base font name is the original-name key. For example, "Helvetica" first added as F1
        ' and later as F2 gives two identifiers for the same object.
        objString = pdfBaseFontName
        'check to see if font is in the res list already
        If (PDFwrite_IsResourceOriginalNameTaken(objString) = True) Then
            Dim pdfResourceNumberMap As pdfResourceIDMap
            ' The alias path writes nothing and leaves PDFwrite_NextID unchanged. It reuses the
            ' found entry's ID, generation and offset.
            pdfResourceNumberMap = PDFwrite_GetResourceIDMapFromOriginalName(objString, PDFwrite_FontResArray, PDFwrite_FontResCount)
            PDFwrite_AddFontResToArray(pdfResourceNumberMap.resObjID, pdfResourceNumberMap.resObjGen, pdfResourceNumberMap.resObjOffset, pdfFontID, objString)
            PDFwrite_AddRes_Type1Font = True
            Exit Function
        End If

        ' Only reached for a base font not yet written: this builds the complete object text for
        ' objID.
        objString = PDF_BuildFontString_Type1(objID, objGen, pdfBaseFontName)

        Dim Success As Boolean
        ' The offset is one past the current length, which is where the object's first byte will
        ' land. It must be read before PDFwrite_WriteString appends the object.
        objOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        ' The output file name is passed both as the current PDF and as the resource's file name,
        ' since the object is created in this file.
        Success = PDFwrite_AddResToArray(pdfFileName, objID, objGen, pdfFileName, objOffset, "/Font")
        Success = PDFwrite_AddFontResToArray(objID, objGen, objOffset, pdfFontID, pdfBaseFontName)
        PDFwrite_AddRes_Type1Font = PDFwrite_WriteString(pdfFileName, objString, pdfOpenFileNumber, -1)
        ' The ID is advanced by one, matching the single object written.
        PDFwrite_NextID = PDFwrite_NextID + 1

    End Function

    ''' <summary>
    ''' Copies a font object and every object it requires from another PDF into the output,
    ''' renumbering them from PDFwrite_NextID. With pdfFontOffset &lt; 1, the font is chosen by
    ''' PDFread_GetMostUsefulFontOffset. It returns True after copying or when the same source font
    ''' is already in the font list. It returns False on an open page stream, a taken identifier, a
    ''' missing source file, no font found, or an open or read error.
    ''' </summary>
    Public Function PDFwrite_AddRes_FontFromPDFfile( _
        ByVal pdfFileName As String, _
        ByVal pdfFontFileName As String, _
        ByVal pdfFontOffset As Long, _
        ByVal pdfFontID As String, _
        Optional ByVal openOutputFileNumber As Long = -1, _
        Optional ByVal openFontFileNumber As Long = -1 _
    ) As Boolean

        Dim fileLen As Long
        Dim filNumF As Long
        Dim filNumO As Long

        Dim pdfResourceNumberMap As pdfResourceIDMap
        Dim resourceObjID() As Integer
        Dim resourceGen() As Integer
        Dim newObjID() As Integer
        Dim newObjGen() As Integer
        Dim objCount As Integer
        Dim fCNT As Integer
        Dim objID As Integer
        Dim objGen As Integer

        Dim chkObjID As Integer
        Dim chkObjGen As Integer

        Dim resObjType As String
        Dim resObjOffset As Long
        Dim origFileName As String

        'check for plausibility
        If (PDFwrite_PageStreamStartOffset > 0) Then Exit Function
        ' The same preconditions as PDFwrite_AddRes_Type1Font: no open page stream, and any open
        ' form XObject is ended first.
        If (PDFwrite_FormStreamStartOffset > 0) Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, openOutputFileNumber)

        objID = PDFwrite_NextID
        objGen = 0

        'check to see if pdfFontID is in the res list already
        If (PDFwrite_IsResourceIDTaken(pdfFontID) = True) Then Exit Function

        ' The existence check runs only when a source file name is given.
        If (Not pdfFontFileName = "") Then If (PDFfile_FileExists(pdfFontFileName) = False) Then Exit Function

        'check to see if font is in the res list already
        If (pdfFontOffset > 0) Then
            origFileName = ""
            ' The original-name key is the file name followed by the offset: "fonts.pdf" at 1234
            ' gives "fonts.pdf1234". This lets a second request for that font reuse the copied
            ' objects.
            origFileName = pdfFontFileName & CStr(pdfFontOffset)
            If (PDFwrite_IsResourceOriginalNameTaken(origFileName) = True) Then
                pdfResourceNumberMap = PDFwrite_GetResourceIDMapFromOriginalName(origFileName, PDFwrite_FontResArray, PDFwrite_FontResCount)
                PDFwrite_AddFontResToArray(pdfResourceNumberMap.resObjID, pdfResourceNumberMap.resObjGen, pdfResourceNumberMap.resObjOffset, pdfFontID, origFileName)
                PDFwrite_AddRes_FontFromPDFfile = True
                Exit Function
            End If
        End If

        'go find the resourceOffset
        If (openFontFileNumber < 1) Then
            ' A handle is opened here only when the caller passes none (< 1). Every exit below
            ' closes only a handle opened here.
            On Error GoTo errorhandler
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFontFileName, filNumF)
            On Error GoTo 0
        Else
            filNumF = openFontFileNumber
        End If

        ' When the offset is found here, the reuse check is repeated below with the found offset,
        ' because the earlier check was skipped.
        If (pdfFontOffset < 1) Then
            'we need to find it
            pdfFontOffset = PDFread_GetMostUsefulFontOffset(pdfFontFileName, filNumF)
            If (pdfFontOffset < 1) Then
                'no font found
                If (openFontFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumF)
                Exit Function
            End If
        End If
        origFileName = ""
        origFileName = pdfFontFileName & CStr(pdfFontOffset)
        If (PDFwrite_IsResourceOriginalNameTaken(origFileName) = True) Then
            pdfResourceNumberMap = PDFwrite_GetResourceIDMapFromOriginalName(origFileName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            PDFwrite_AddFontResToArray(pdfResourceNumberMap.resObjID, pdfResourceNumberMap.resObjGen, pdfResourceNumberMap.resObjOffset, pdfFontID, origFileName)
            PDFwrite_AddRes_FontFromPDFfile = True
            If (openFontFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumF)
            Exit Function
        End If

        ' chkObjID and chkObjGen receive the source ID and generation of the font object at
        ' pdfFontOffset.
        Call PDFfile_GetResourceInfoFromOffset(pdfFontFileName, pdfFontOffset, chkObjID, chkObjGen, filNumF)
        ReDim resourceObjID(0 To 0)
        ReDim resourceGen(0 To 0)
        ' The requirement list comes from PDFread_GetResourceRequirements. If it returns False,
        ' the error handler closes any handles opened here and the function returns False.
        If Not PDFread_GetResourceRequirements(pdfFontFileName, pdfFontOffset, resourceObjID, resourceGen, objCount, filNumF, True, 0) Then GoTo errorhandler
        ReDim Preserve resourceObjID(0 To objCount)
        ReDim Preserve resourceGen(0 To objCount)
        ' The font object is appended after the objects it requires, so it is copied last and gets
        ' the highest new ID. Example: requirements 9 and 12, font 7 and NextID 40 map 9→40, 12→41
        ' and 7→42.
        resourceObjID(objCount) = chkObjID
        resourceGen(objCount) = chkObjGen
        objCount = objCount + 1

        'build new resource objID & objGen
        'the generation numbers for all new resources will be 0 (zero)
        ReDim newObjID(0 To objCount - 1)
        ' newObjGen keeps its default zeros, so every copied object gets generation 0.
        ReDim newObjGen(0 To objCount - 1)
        For fCNT = 0 To objCount - 1
            ' New IDs are consecutive from objID, in list order.
            newObjID(fCNT) = objID + fCNT
        Next fCNT

        'open the output file if needed
        If (openOutputFileNumber < 1) Then
            On Error GoTo errorhandler
            ' The output file is opened only without a caller handle, so each object's position
            ' can be read from the handle's size.
            Call modFileAPI.FileNum_OpenBINARY(pdfFileName, filNumO)
            On Error GoTo 0
        Else
            filNumO = openOutputFileNumber
        End If

        'copy necessary resources
        For fCNT = 0 To objCount - 1
            ' Each source object is looked up twice, once for its offset and once for its type.
            resObjOffset = PDFread_FindResource(pdfFontFileName, resourceObjID(fCNT), resourceGen(fCNT), filNumF).resOffset
            resObjType = PDFread_FindResource(pdfFontFileName, resourceObjID(fCNT), resourceGen(fCNT), filNumF).resType
            ' The output position is taken before each write, so every entry records where that
            ' object's header starts.
            fileLen = FileNum_GetFileSize(filNumO) + 1
            Call PDFwrite_AddResToArray(pdfFileName, newObjID(fCNT), newObjGen(fCNT), pdfFontFileName, fileLen, resObjType)
            ' Only objects of type "/Font" get a font-list entry under pdfFontID. Because
            ' PDFwrite_AddFontResToArray refuses an identifier it already holds, the first such
            ' object keeps the identifier.
            If (resObjType = "/Font") Then Call PDFwrite_AddFontResToArray(newObjID(fCNT), newObjGen(fCNT), fileLen, pdfFontID, origFileName)
            ' The full ID map is passed for every object, so references to any copied object are
            ' renumbered while other references keep their source numbers.
            PDFwrite_WriteResFromPDFfile(pdfFileName, pdfFontFileName, resObjOffset, resourceObjID, newObjID, newObjGen, objCount - 1, filNumO, filNumF)
        Next fCNT

        ' NextID moves past all IDs used: 40 plus 3 objects gives 43.
        PDFwrite_NextID = objID + objCount

        If (openOutputFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumO)
        If (openFontFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumF)

        PDFwrite_AddRes_FontFromPDFfile = True
        Exit Function

' Reached from open or read failures and from a failed requirement lookup. The function then
' returns False.
errorhandler:
        If (openOutputFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumO)
        If (openFontFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumF)

    End Function

    ''' <summary>
    ''' Copies a page object, the objects it requires and its /Parent object from another PDF,
    ''' renumbering them from PDFwrite_NextID. The copied objects are recorded only in the general
    ''' resource list. It returns True after copying, and False on an open page stream, an open
    ''' error or a failed requirement lookup.
    ''' </summary>
    Public Function PDFwrite_AddRes_PageFromPDFfile( _
        ByVal pdfFileName As String, _
        ByVal pdfPageFileName As String, _
        ByVal pdfPageOffset As Long, _
        Optional ByVal openOutputFileNumber As Long = -1, _
        Optional ByVal openPageFileNumber As Long = -1 _
    ) As Boolean

        Dim filNumP As Long
        Dim resObjCount As Integer
        Dim resObjID() As Integer
        Dim resObjGen() As Integer
        Dim resObjID_New() As Integer
        Dim resObjGen_New() As Integer
        Dim resObjOffset As Long
        Dim resObjType As String
        Dim resMaxID As Integer
        Dim resMaxGen As Integer

        Dim newObjID As Integer
        Dim newObjGen As Integer
        Dim filNumO As Long
        Dim fCNT As Integer
        Dim resObjParentObjID As Integer
        Dim resObjParentObjGen As Integer
        Dim tRstr As String
        Dim sepPos As Integer
        Dim fileLen As Long

        Call MsgBox("DO NOT USE THIS FUNCTION.  ", MsgBoxStyle.OkOnly)

        'check for plausibility
        If (PDFwrite_PageStreamStartOffset > 0) Then Exit Function
        ' The same preconditions as the font copy: no open page stream, and any open form XObject
        ' is ended first.
        If (PDFwrite_FormStreamStartOffset > 0) Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, openOutputFileNumber)

        newObjID = PDFwrite_NextID
        newObjGen = 0

        'open the file if needed
        If (openPageFileNumber < 1) Then
            On Error GoTo errorhandler
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfPageFileName, filNumP)
            On Error GoTo 0
        Else
            filNumP = openPageFileNumber
        End If

        ' resMaxID and resMaxGen receive the ID and generation of the page object itself.
        Call PDFfile_GetResourceInfoFromOffset(pdfPageFileName, pdfPageOffset, resMaxID, resMaxGen, filNumP)

        ReDim resObjID(0 To 0)
        ReDim resObjGen(0 To 0)
        ' The objects the page requires are listed, with their source IDs and generations, into
        ' resObjID and resObjGen.
        If Not PDFread_GetResourceRequirements(pdfPageFileName, pdfPageOffset, resObjID, resObjGen, resObjCount, filNumP, True, 0) Then GoTo errorhandler

        'now include the Parent object
        tRstr = PDFread_GetResourceItemValue(pdfPageFileName, pdfPageOffset, "/Parent", filNumP)
        ' The parent value is read as "id_gen": "12_0" gives ID 12 through Val's leading digits
        ' and generation 0 from after the underscore. Without an underscore, InStr gives 0 and Mid
        ' rereads the whole string, so "12" gives 12 and 12.
        resObjParentObjID = CInt(Val(tRstr))
        sepPos = InStr(1, tRstr, "_")
        resObjParentObjGen = CInt(Val(Mid(tRstr, sepPos + 1)))
        ' Two slots are added: one for the page object, then one for its parent.
        ReDim Preserve resObjID(0 To resObjCount + 1)
        ReDim Preserve resObjGen(0 To resObjCount + 1)
        resObjID(resObjCount) = resMaxID
        resObjGen(resObjCount) = resMaxGen
        resObjCount = resObjCount + 1
        resObjID(resObjCount) = resObjParentObjID
        resObjGen(resObjCount) = resObjParentObjGen
        resObjCount = resObjCount + 1

        'build new resource objID & objGen
        'the generation numbers for all new resources will be 0 (zero)
        ReDim resObjID_New(0 To resObjCount - 1)
        ReDim resObjGen_New(0 To resObjCount - 1)
        For fCNT = 0 To resObjCount - 1
            ' New IDs are consecutive from NextID, in list order.
            resObjID_New(fCNT) = newObjID + fCNT
        Next fCNT
        ' The parent, the last entry, is mapped to object 1 generation 0 instead of a consecutive
        ' ID. References to it in the copied objects therefore become "1 0 R".
        resObjID_New(resObjCount - 1) = 1
        resObjGen_New(resObjCount - 1) = 0

        'open the file if needed
        If (openOutputFileNumber < 1) Then
            On Error GoTo errorhandler
            Call modFileAPI.FileNum_OpenBINARY(pdfFileName, filNumO)
            On Error GoTo 0
        Else
            filNumO = openOutputFileNumber
        End If


        'copy necessary resources
        For fCNT = 0 To resObjCount - 1
            ' As in the font copy, each object's output offset is recorded before it is written,
            ' with the full ID map passed for renumbering. No font-list entries are made here.
            resObjOffset = PDFread_FindResource(pdfPageFileName, resObjID(fCNT), resObjGen(fCNT), filNumP).resOffset
            resObjType = PDFread_FindResource(pdfPageFileName, resObjID(fCNT), resObjGen(fCNT), filNumP).resType
            fileLen = FileNum_GetFileSize(filNumO) + 1
            Call PDFwrite_AddResToArray(pdfFileName, resObjID_New(fCNT), resObjGen_New(fCNT), pdfPageFileName, fileLen, resObjType)
            Call PDFwrite_WriteResFromPDFfile(pdfFileName, pdfPageFileName, resObjOffset, resObjID, resObjID_New, resObjGen_New, resObjCount - 1, filNumO, filNumP)
        Next fCNT

        'assign next ID number
        PDFwrite_NextID = newObjID + resObjCount

        'close the file if opened in this function
        If (openOutputFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumO)
        If (openPageFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumP)
        PDFwrite_AddRes_PageFromPDFfile = True
        Exit Function

' Reached from open failures and a failed requirement lookup. The function returns False.
errorhandler:
        If (openOutputFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumO)
        If (openPageFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumP)


    End Function

    ''' <summary>
    ''' Appends a copy of the object at srcResOffset of another PDF. Its "id gen obj" header and each
    ''' "id gen R" reference whose id is one of srcObjIDs(0 To objMaxIndex) take the matching
    ''' newObjIDs/newObjGens; stream data is copied as it is. The caller records the offset first.
    ''' </summary>
    Private Function PDFwrite_WriteResFromPDFfile( _
        ByVal pdfFileName As String, _
        ByVal srcPDFfileName As String, _
        ByVal srcResOffset As Long, _
        ByRef srcObjIDs() As Integer, _
        ByRef newObjIDs() As Integer, _
        ByRef newObjGens() As Integer, _
        ByVal objMaxIndex As Integer, _
        Optional ByVal openFileNumber As Long = -1, _
        Optional ByVal srcOpenFileNumber As Long = -1 _
    ) As Boolean

        Dim filNumS As Long
        Dim objSize As Integer
        Dim objBytes() As Byte
        Dim objText As String
        Dim textLen As Integer
        Dim streamMatch As System.Text.RegularExpressions.Match
        Dim refMatch As System.Text.RegularExpressions.Match
        Dim newText As System.Text.StringBuilder
        Dim lastPos As Integer
        Dim k As Integer
        Dim Success As Boolean

        ' The source is opened only without a caller handle. That handle is closed right after the
        ' read, or on the error path.
        If (srcOpenFileNumber < 1) Then
            On Error GoTo errorhandler
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(srcPDFfileName, filNumS)
            On Error GoTo 0
        Else
            filNumS = srcOpenFileNumber
        End If

        ' The whole object, from its header to just past "endobj".
        objSize = CInt(Val(PDFread_GetResourceSize(srcPDFfileName, srcResOffset, filNumS)))
        ' The size comes back as text and is parsed with Val. A size below 1 returns False without
        ' writing anything.
        If (objSize < 1) Then GoTo errorhandler
        ReDim objBytes(0 To objSize - 1)
        On Error GoTo errorhandler
        Call FileNum_Binary_GetBytes(filNumS, srcResOffset, objSize, objBytes)
        On Error GoTo 0
        If (srcOpenFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumS)

        ' One character per byte. Only the text before the stream data is rewritten.
        objText = System.Text.Encoding.GetEncoding(1252).GetString(objBytes)
        ' By default the whole object is treated as text, which is the case for an object with no
        ' stream.
        textLen = objSize
        ' Code page 1252 turns each byte into exactly one character, so a character index here is
        ' also a byte offset into objBytes, which the stream copy below relies on. The first
        ' "stream" followed by CR LF, LF or CR ends the text part.
        streamMatch = System.Text.RegularExpressions.Regex.Match(objText, "stream(\r\n|\n|\r)")
        ' The text part includes the end-of-line after the keyword: a keyword at index 80 followed
        ' by CR LF gives textLen 88.
        If (streamMatch.Success) Then textLen = streamMatch.Index + streamMatch.Length

        newText = New System.Text.StringBuilder
        lastPos = 0
        ' Each match is a number, whitespace, a number, whitespace, then "R" or "obj" as a whole
        ' word. It may not follow a digit or a dot, so a value such as 2.5 0 R is not read as a
        ' reference to object 5.
        For Each refMatch In System.Text.RegularExpressions.Regex.Matches(objText.Substring(0, textLen), "(?<![\d.])(\d+)\s+(\d+)\s+(R|obj)\b")
            ' The text between matches is copied unchanged.
            newText.Append(objText, lastPos, refMatch.Index - lastPos)
            ' Only the object number is compared, within the first objMaxIndex+1 entries, and the
            ' source generation is ignored. With srcObjIDs {7, 9} and newObjIDs {40, 41}, "9 0 R"
            ' becomes "41 0 R" and "7 0 obj" becomes "40 0 obj".
            k = Array.IndexOf(srcObjIDs, CInt(refMatch.Groups(1).Value), 0, objMaxIndex + 1)
            If (k >= 0) Then
                ' A rewritten reference uses single spaces whatever whitespace the source had.
                newText.Append(newObjIDs(k) & " " & newObjGens(k) & " " & refMatch.Groups(3).Value)
            Else
                ' A number pair not in the map, such as "12 0 R", is kept as written.
                newText.Append(refMatch.Value)
            End If
            lastPos = refMatch.Index + refMatch.Length
        Next
        ' The rest of the text part after the last match is copied up to textLen.
        newText.Append(objText, lastPos, textLen - lastPos)

        ' The header and dictionary are written as a string. The stream data that follows is
        ' appended as raw bytes, so binary content is not passed through a string conversion.
        Success = PDFwrite_WriteString(pdfFileName, newText.ToString, openFileNumber, -1)
        If (textLen < objSize) Then
            Dim dataBytes(0 To objSize - textLen - 1) As Byte
            Array.Copy(objBytes, textLen, dataBytes, 0, objSize - textLen)
            ' The result is True only when both the text write and the byte write returned True.
            Success = Success And PDFwrite_WriteBytes(pdfFileName, dataBytes, openFileNumber)
        End If
        PDFwrite_WriteResFromPDFfile = Success
        Exit Function

' The handler returns False and closes only a handle opened here.
errorhandler:
        If (srcOpenFileNumber < 1) Then Call modFileAPI.FileNum_Close(filNumS)

    End Function

    ''' <summary>
    ''' Finds the first resource-list entry with the same ID and generation and replaces its offset,
    ''' file name and type. Its stream-container fields are left as they are. It returns False when
    ''' no entry matches.
    ''' </summary>
    Private Function PDFwrite_ModifyResInArray( _
        ByVal currentPDFfilename As String, _
        ByVal resID As Integer, _
        ByRef resGen As Integer, _
        ByVal resFileName As String, _
        ByVal resOffset As Long, _
        ByVal resObjType As String, _
        Optional ByVal openFileNumber As Long = -1 _
    ) As Boolean

        Dim fCNT As Integer
        Dim arrPos As Integer

        arrPos = -1
        ' This is a linear search, and the first match wins.
        For fCNT = 0 To PDFwrite_RES_Count - 1
            If (PDFwrite_RES_Array(fCNT).resObjID = resID) Then
                If (PDFwrite_RES_Array(fCNT).resObjGen = resGen) Then
                    arrPos = fCNT
                    Exit For
                End If
            End If
        Next fCNT

        If (arrPos = -1) Then Exit Function
        PDFwrite_RES_Array(arrPos).resOffset = resOffset
        PDFwrite_RES_Array(arrPos).resFileName = resFileName
        PDFwrite_RES_Array(arrPos).resType = resObjType
        PDFwrite_ModifyResInArray = True

    End Function

    ''' <summary>
    ''' Appends an entry to PDFwrite_RES_Array for the current output file and returns True. No
    ''' duplicate check is made, so the same ID and generation can be added twice.
    ''' </summary>
    Private Function PDFwrite_AddResToArray( _
        ByVal currentPDFfilename As String, _
        ByVal resID As Integer, _
        ByRef resGen As Integer, _
        ByVal resFileName As String, _
        ByVal resOffset As Long, _
        Optional ByVal resObjType As String = "", _
        Optional ByVal streamContainerObjID As Integer = 0, _
        Optional ByVal streamContainerObjIndex As Integer = 0 _
    ) As Boolean

        Dim arrSize As Integer

        ' Types are stored with a leading slash: "Font" becomes "/Font". An empty type stays
        ' empty.
        If (Len(resObjType) > 0) Then
            If (Left$(resObjType, 1) <> "/") Then resObjType = "/" & resObjType
        End If
        'see if the PDF file is still the same
        'added 1/27/2011
        If StrComp(currentPDFfilename, PDFwrite_RES_CurrentFN, vbTextCompare) <> 0 Then
            ' The list belongs to one output file. A different name, compared case-insensitively,
            ' discards every entry and restarts with 101 slots. An empty name keeps the current
            ' list.
            If (currentPDFfilename <> "") Then
                ReDim PDFwrite_RES_Array(0 To 100)
                PDFwrite_RES_Count = 0
                PDFwrite_RES_CurrentFN = currentPDFfilename
            End If
        End If

        arrSize = -1
        On Error Resume Next
        ' An unallocated array raises an error on UBound, which Resume Next turns into arrSize
        ' staying -1.
        arrSize = UBound(PDFwrite_RES_Array)
        On Error GoTo 0
        ' The list grows by 1000 slots once the count passes the upper bound: with 101 slots full
        ' (count 101 > 100), it becomes 0 to 1100.
        If (PDFwrite_RES_Count > arrSize) Then
            'increase size of array
            arrSize = arrSize + 1000
            ReDim Preserve PDFwrite_RES_Array(0 To arrSize)
        End If

        PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = resFileName
        PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = resID
        PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = resGen
        PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = resOffset
        PDFwrite_RES_Array(PDFwrite_RES_Count).resType = resObjType
        PDFwrite_RES_Array(PDFwrite_RES_Count).streamContainerObjID = streamContainerObjID
        PDFwrite_RES_Array(PDFwrite_RES_Count).streamContainerObjIndex = streamContainerObjIndex
        PDFwrite_RES_Count = PDFwrite_RES_Count + 1
        PDFwrite_AddResToArray = True

    End Function

    ''' <summary>
    ''' Adds an identifier-to-object entry to the font list. Several identifiers may point at the
    ''' same object, which is how reuse by original name works. It returns False and changes nothing
    ''' when the identifier, compared case-sensitively, is already present, so an identifier keeps
    ''' its first mapping.
    ''' </summary>
    Private Function PDFwrite_AddFontResToArray( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal fontIdentifier As String, _
        ByVal baseFontName As String _
    ) As Boolean

        Dim arrSize As Integer
        Dim i As Integer

        arrSize = -1
        On Error Resume Next
        arrSize = UBound(PDFwrite_FontResArray)
        On Error GoTo 0
        ' The first call allocates 101 slots and resets the count.
        If (arrSize = -1) Then
            arrSize = 100
            ReDim PDFwrite_FontResArray(0 To arrSize)
            PDFwrite_FontResCount = 0
        End If
        ' Afterwards the list grows by 100 slots once the count passes the upper bound.
        If (PDFwrite_FontResCount > arrSize) Then
            arrSize = arrSize + 100
            ReDim Preserve PDFwrite_FontResArray(0 To arrSize)
        End If

        For i = 0 To PDFwrite_FontResCount - 1
            If (StrComp(PDFwrite_FontResArray(i).resIdentifier, fontIdentifier, vbBinaryCompare) = 0) Then
                Exit Function
            End If
        Next i

        PDFwrite_FontResArray(PDFwrite_FontResCount).resIdentifier = fontIdentifier
        PDFwrite_FontResArray(PDFwrite_FontResCount).resObjID = objID
        PDFwrite_FontResArray(PDFwrite_FontResCount).resObjGen = objGen
        PDFwrite_FontResArray(PDFwrite_FontResCount).resObjOffset = objOffset
        PDFwrite_FontResArray(PDFwrite_FontResCount).resOriginalName = baseFontName
        PDFwrite_FontResCount = PDFwrite_FontResCount + 1
        PDFwrite_AddFontResToArray = True

    End Function
    ''' <summary>
    ''' Same allocation, growth and duplicate rule as the font list, for image identifiers. On
    ''' success the new entry is the last one, at index PDFwrite_ImageResCount - 1.
    ''' </summary>
    Private Function PDFwrite_AddImageResToArray( _
        ByVal objID As Integer, _
        ByRef objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal imageIdentifier As String, _
        ByVal imageFileName As String _
    ) As Boolean

        Dim arrSize As Integer
        Dim i As Integer

        arrSize = -1
        On Error Resume Next
        arrSize = UBound(PDFwrite_ImageResArray)
        On Error GoTo 0
        If (arrSize = -1) Then
            arrSize = 100
            ReDim PDFwrite_ImageResArray(0 To arrSize)
            PDFwrite_ImageResCount = 0
        End If
        If (PDFwrite_ImageResCount > arrSize) Then
            arrSize = arrSize + 100
            ReDim Preserve PDFwrite_ImageResArray(0 To arrSize)
        End If

        For i = 0 To PDFwrite_ImageResCount - 1
            If (StrComp(PDFwrite_ImageResArray(i).resIdentifier, imageIdentifier, vbBinaryCompare) = 0) Then
                Exit Function
            End If
        Next i

        PDFwrite_ImageResArray(PDFwrite_ImageResCount).resIdentifier = imageIdentifier
        PDFwrite_ImageResArray(PDFwrite_ImageResCount).resObjID = objID
        PDFwrite_ImageResArray(PDFwrite_ImageResCount).resObjGen = objGen
        PDFwrite_ImageResArray(PDFwrite_ImageResCount).resObjOffset = objOffset
        PDFwrite_ImageResArray(PDFwrite_ImageResCount).resOriginalName = imageFileName
        PDFwrite_ImageResCount = PDFwrite_ImageResCount + 1
        PDFwrite_AddImageResToArray = True

    End Function

    ''' <summary>
    ''' PDFwrite_AddImageResToArray, then the resources the image needs (colour space, graphics state
    ''' or XObject identifiers with their types) are kept with the new entry; empty identifiers are
    ''' skipped. PDFwrite_AddPageObject_ImageRef copies them into the page's lists.
    ''' </summary>
    Private Function PDFwrite_AddImageResToArrayEX( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal imageIdentifier As String, _
        ByVal imageFileName As String, _
        ByRef resReqIdentifiers() As String, _
        ByRef resReqTypes() As String, _
        ByVal resReqCount As Integer _
    ) As Boolean

        Dim i As Integer
        Dim reqCount As Integer
        Dim reqArray() As PDFResourceRequirement

        ' The requirements are attached to the last entry, which the base call has just appended.
        ' A refused duplicate identifier stores nothing.
        If (PDFwrite_AddImageResToArray(objID, objGen, objOffset, imageIdentifier, imageFileName) = False) Then Return False

        ' At least one slot is allocated, so a zero count still gives a one-element array, with
        ' resRequirementCount 0.
        ReDim reqArray(0 To Math.Max(resReqCount - 1, 0))
        reqCount = 0
        ' Entries keep their order: identifiers {"CS0", "", "GS1"} give two requirements, CS0 then
        ' GS1, each with its matching type.
        For i = 0 To resReqCount - 1
            If (Len(resReqIdentifiers(i)) > 0) Then
                reqArray(reqCount).resIdentifier = resReqIdentifiers(i)
                reqArray(reqCount).resType = resReqTypes(i)
                reqCount = reqCount + 1
            End If
        Next i
        PDFwrite_ImageResArray(PDFwrite_ImageResCount - 1).resRequirements = reqArray
        PDFwrite_ImageResArray(PDFwrite_ImageResCount - 1).resRequirementCount = reqCount
        PDFwrite_AddImageResToArrayEX = True

    End Function

    ''' <summary>
    ''' Adds an entry to one of the resource lists with the growth and duplicate rule of the font
    ''' list: the array grows in blocks of 100, and an identifier already present returns False.
    ''' </summary>
    Private Function PDFwrite_AddResToMap( _
        ByRef resArray() As pdfResourceIDMap, _
        ByRef resCount As Integer, _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal resIdentifier As String, _
        ByVal resOriginalName As String _
    ) As Boolean

        Dim arrSize As Integer
        Dim i As Integer

        ' Because resArray and resCount are ByRef, the first-call allocation and later growth
        ' reach the caller's list and count fields.
        arrSize = -1
        On Error Resume Next
        arrSize = UBound(resArray)
        On Error GoTo 0
        If (arrSize = -1) Then
            arrSize = 100
            ReDim resArray(0 To arrSize)
            resCount = 0
        End If
        If (resCount > arrSize) Then
            arrSize = arrSize + 100
            ReDim Preserve resArray(0 To arrSize)
        End If

        For i = 0 To resCount - 1
            If (StrComp(resArray(i).resIdentifier, resIdentifier, vbBinaryCompare) = 0) Then
                Exit Function
            End If
        Next i

        resArray(resCount).resIdentifier = resIdentifier
        resArray(resCount).resObjID = objID
        resArray(resCount).resObjGen = objGen
        resArray(resCount).resObjOffset = objOffset
        resArray(resCount).resOriginalName = resOriginalName
        resCount = resCount + 1
        PDFwrite_AddResToMap = True

    End Function

    ''' <summary>
    ''' The colour-space list, kept by PDFwrite_AddResToMap.
    ''' </summary>
    Private Function PDFwrite_AddColorSpaceResToArray( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal cspaceIdentifier As String, _
        ByVal cspaceOriginalName As String _
    ) As Boolean

        Return PDFwrite_AddResToMap(PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount, objID, objGen, objOffset, cspaceIdentifier, cspaceOriginalName)

    End Function

    ''' <summary>
    ''' The function list, kept by PDFwrite_AddResToMap.
    ''' </summary>
    Private Function PDFwrite_AddFunctionResToArray( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal funcIdentifier As String, _
        ByVal funcOriginalName As String _
    ) As Boolean

        Return PDFwrite_AddResToMap(PDFwrite_FuncResArray, PDFwrite_FuncResCount, objID, objGen, objOffset, funcIdentifier, funcOriginalName)

    End Function

    ''' <summary>
    ''' The graphics-state list. Without an original name the identifier is kept as the name, which
    ''' PDFwrite_AddRes_ExtGState looks up.
    ''' </summary>
    Private Function PDFwrite_AddGStateResToArray( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal gstateIdentifier As String, _
        Optional ByVal gstateOriginalName As String = "" _
    ) As Boolean

        ' Example: "GS1" added with no original name is stored with original name "GS1".
        If (gstateOriginalName = "") Then gstateOriginalName = gstateIdentifier
        Return PDFwrite_AddResToMap(PDFwrite_GStateResArray, PDFwrite_GStateResCount, objID, objGen, objOffset, gstateIdentifier, gstateOriginalName)

    End Function

    ''' <summary>
    ''' The pattern list, kept by PDFwrite_AddResToMap.
    ''' </summary>
    Private Function PDFwrite_AddPatternResToArray( _
        ByVal objID As Integer, _
        ByVal objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal patternIdentifier As String, _
        Optional ByVal patternOriginalName As String = "" _
    ) As Boolean

        Return PDFwrite_AddResToMap(PDFwrite_PatternResArray, PDFwrite_PatternResCount, objID, objGen, objOffset, patternIdentifier, patternOriginalName)

    End Function

    ''' <summary>
    ''' True when an entry of the font, image, pattern, colour space, graphics state or function
    ''' list already has this identifier (compared case-sensitively). The page list is not searched.
    ''' </summary>
    Private Function PDFwrite_IsResourceIDTaken(ByVal resIdentifier As String) As Boolean

        ' An empty identifier is never reported as taken.
        If (resIdentifier = "") Then Return False
        ' A miss returns an entry with an empty identifier, so an empty identifier means not
        ' found. The lists are checked in order, and the search stops at the first hit.
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_FontResArray, PDFwrite_FontResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_ImageResArray, PDFwrite_ImageResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_PatternResArray, PDFwrite_PatternResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_GStateResArray, PDFwrite_GStateResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromID(resIdentifier, PDFwrite_FuncResArray, PDFwrite_FuncResCount).resIdentifier <> "") Then Return True
        Return False

    End Function

    ''' <summary>
    ''' True when an entry of the same six lists was written for this original name (a file name, a
    ''' file and offset key, or the first identifier). Identifiers are not compared.
    ''' </summary>
    Private Function PDFwrite_IsResourceOriginalNameTaken(ByVal resOriginalName As String) As Boolean

        ' As above, the returned entry's identifier is the found flag. An empty name is never
        ' reported as written.
        If (resOriginalName = "") Then Return False
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_FontResArray, PDFwrite_FontResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_ImageResArray, PDFwrite_ImageResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_PatternResArray, PDFwrite_PatternResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_GStateResArray, PDFwrite_GStateResCount).resIdentifier <> "") Then Return True
        If (PDFwrite_GetResourceIDMapFromOriginalName(resOriginalName, PDFwrite_FuncResArray, PDFwrite_FuncResCount).resIdentifier <> "") Then Return True
        Return False

    End Function

    ''' <summary>
    ''' A copy of the first of the resCount entries with this identifier (case-sensitive), or an
    ''' empty entry (object 0, no identifier) when there is none.
    ''' </summary>
    Private Function PDFwrite_GetResourceIDMapFromID( _
        ByVal resIdentifier As String, _
        ByRef resArray() As pdfResourceIDMap, _
        ByVal resCount As Integer _
    ) As pdfResourceIDMap

        Dim i As Integer

        ' This is a linear search, so its cost grows with the list size.
        For i = 0 To resCount - 1
            If (StrComp(resArray(i).resIdentifier, resIdentifier, vbBinaryCompare) = 0) Then
                PDFwrite_GetResourceIDMapFromID = resArray(i)
                Exit Function
            End If
        Next i
        PDFwrite_GetResourceIDMapFromID = New pdfResourceIDMap

    End Function

    ''' <summary>
    ''' As PDFwrite_GetResourceIDMapFromID, matched on the original name.
    ''' </summary>
    Private Function PDFwrite_GetResourceIDMapFromOriginalName( _
        ByVal resOriginalName As String, _
        ByRef resArray() As pdfResourceIDMap, _
        ByVal resCount As Integer _
    ) As pdfResourceIDMap

        Dim i As Integer

        For i = 0 To resCount - 1
            If (StrComp(resArray(i).resOriginalName, resOriginalName, vbBinaryCompare) = 0) Then
                PDFwrite_GetResourceIDMapFromOriginalName = resArray(i)
                Exit Function
            End If
        Next i
        PDFwrite_GetResourceIDMapFromOriginalName = New pdfResourceIDMap

    End Function

    ''' <summary>
    ''' Adds an entry to the page list, keyed by page number rather than identifier. It returns
    ''' False and changes nothing when that page number is already present. Growth follows the font
    ''' list.
    ''' </summary>
    Private Function PDFwrite_AddPageResToArray( _
        ByVal objID As Integer, _
        ByRef objGen As Integer, _
        ByVal objOffset As Long, _
        ByVal PageNumber As Integer _
    ) As Boolean

        Dim arrSize As Integer
        Dim i As Integer

        arrSize = -1
        On Error Resume Next
        arrSize = UBound(PDFwrite_PageResArray)
        On Error GoTo 0
        If (arrSize = -1) Then
            arrSize = 100
            ReDim PDFwrite_PageResArray(0 To arrSize)
            PDFwrite_PageResCount = 0
        End If
        If (PDFwrite_PageResCount > arrSize) Then
            arrSize = arrSize + 100
            ReDim Preserve PDFwrite_PageResArray(0 To arrSize)
        End If

        For i = 0 To PDFwrite_PageResCount - 1
            If (PDFwrite_PageResArray(i).resPageNumber = PageNumber) Then
                Exit Function
            End If
        Next i

        ' The identifier is the page number as text: page 3 gives "3".
        PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(PageNumber)
        PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = objID
        PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = objGen
        PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = objOffset
        ' The original name is the output file name last set by PDFwrite_AddResToArray.
        PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = PDFwrite_RES_CurrentFN
        PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = PageNumber
        PDFwrite_PageResCount = PDFwrite_PageResCount + 1
        PDFwrite_AddPageResToArray = True

    End Function

End Class
