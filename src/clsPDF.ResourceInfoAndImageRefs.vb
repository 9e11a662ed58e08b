' Reads page, font and stream properties out of a PDF's object table, builds dictionary and array
' text for objects being written, and records which images, forms, patterns and annotations the
' current written page uses. Read methods map an object ID and generation to a file offset through
' PDFread_FindResource or PDFread_LoadFileResources. They then pull a key's value with
' PDFread_GetResourceItemValue, following values that end in "_R" as indirect references. Write
' methods append drawing operators with PDFwrite_WriteString and add names to the per-page
' PDFwrite_Page lists. ArraySsorted_AddItem keeps those lists sorted and free of duplicates, using
' ArraySsorted_FindItemPos and ArrayS_ShiftItemsRight.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Partial Friend Class clsPDF

    ''' <summary>
    ''' Set by PDFread_InitConstants once the two lookup tables below are filled, so later calls
    ''' return at once and do not rebuild them.
    ''' </summary>
    Private PDFread_InitComplete As Boolean
    ''' <summary>
    ''' Indexed by byte value 0 to 255. True for the PDF delimiter characters % ( ) / &lt; &gt; [ ]
    ''' { }.
    ''' </summary>
    Private PDFread_DelimiterChars() As Boolean
    ''' <summary>
    ''' Indexed by byte value 0 to 255. True for the six PDF whitespace bytes: NUL, tab, form feed,
    ''' space, line feed and carriage return.
    ''' </summary>
    Private PDFread_SpaceChars() As Boolean

    'for read and write - resources
    Private PDFread_RES_Array() As PDFResource
    ''' <summary>
    ''' Number of valid leading entries in PDFread_RES_Array. The loops below never read past this
    ''' count.
    ''' </summary>
    Private PDFread_RES_Count As Integer

    'for write - page items
    Private PDFwrite_PageProcs() As String
    ''' <summary>
    ''' Count of used entries in PDFwrite_PageProcs. Each Page list and its count are passed ByRef
    ''' together to ArraySsorted_AddItem, which keeps the entries sorted by ordinal comparison with
    ''' no duplicates or empty strings.
    ''' </summary>
    Private PDFwrite_PageProcCount As Integer

    ''' <summary>
    ''' XObject names for the current page. The image and form methods add the drawn ID here, along
    ''' with any /XObject requirements recorded for that ID.
    ''' </summary>
    Private PDFwrite_PageXobjs() As String
    Private PDFwrite_PageXobjCount As Integer

    ''' <summary>
    ''' Pattern names for the current page, added only by PDFwrite_AddPageObject_ColoredPatternRect.
    ''' </summary>
    Private PDFwrite_PagePatterns() As String
    Private PDFwrite_PagePatternCount As Integer

    ''' <summary>
    ''' Colour space names for the current page, taken only from /ColorSpace requirements of drawn
    ''' images and forms.
    ''' </summary>
    Private PDFwrite_PageCSpaces() As String
    Private PDFwrite_PageCSpaceCount As Integer

    ''' <summary>
    ''' Graphics state names for the current page, taken only from /ExtGState requirements of drawn
    ''' images and forms.
    ''' </summary>
    Private PDFwrite_PageGStates() As String
    Private PDFwrite_PageGStateCount As Integer

    ''' <summary>
    ''' Annotation IDs for the current page, added by PDFwrite_AddPageObject_Annotation without
    ''' writing any stream content.
    ''' </summary>
    Private PDFwrite_PageAnnots() As String
    Private PDFwrite_PageAnnotCount As Integer

    'for write - ImageResArray

    Function PDFread_GetFontInfo_Subtype(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, Optional ByVal openFileNumber As Long = -1) As String
        ' Returns the raw value text of /Subtype in the font dictionary at pdfFontOffset. No
        ' reference following or conversion is done.
        Return PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Subtype", openFileNumber)
    End Function

    ''' <summary>
    ''' The /MissingWidth value is looked up only through an indirect /FontDescriptor. If the font
    ''' has no such reference, or the descriptor lacks the key, tmpStr stays empty and Val turns it
    ''' into 0.
    ''' </summary>
    Function PDFread_GetFontInfo_MissingWidth_FontUnits(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, Optional ByVal openFileNumber As Long = -1) As Integer

        Dim tmpFontDesc As String = ""
        Dim tmpStr As String = ""
        Dim itmID As Integer
        Dim itmPos As Integer
        Dim itmGen As Integer
        Dim itmOff As Long

        'get font descriptor dictionary reference
        tmpFontDesc = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FontDescriptor", openFileNumber)
        If Right(tmpFontDesc, 2) = "_R" Then
            'parse
            itmID = CInt(Val(tmpFontDesc))
            itmPos = InStr(1, tmpFontDesc, "_")
            itmGen = CInt(Val(Mid(tmpFontDesc, itmPos + 1)))
            'get offset
            itmOff = PDFread_FindResource(pdfFileName, itmID, itmGen, openFileNumber).resOffset
            'get property
            tmpStr = PDFread_GetResourceItemValue(pdfFileName, itmOff, "/MissingWidth", openFileNumber)
        End If

        Return CInt(Val(tmpStr))

    End Function

    ''' <summary>
    ''' Returns the offset of the first table entry, in table order, whose offset exceeds
    ''' pdfResOffset. The given offset does not need to start an object. If no entry qualifies, it
    ''' returns one past the file length.
    ''' </summary>
    Private Function PDFread_GetNextResourceOffset(ByVal pdfFileName As String, ByVal pdfResOffset As Integer) As Long
        'pdfResOffset might not be existing resource

        Dim i As Integer

        ' Passing -1 as the file number lets the loader open the file itself. The table must be
        ' loaded before PDFread_RES_Array is scanned.
        PDFread_LoadFileResources(pdfFileName, -1)

        For i = 0 To PDFread_RES_Count - 1
            If PDFread_RES_Array(i).resOffset > pdfResOffset Then
                Return PDFread_RES_Array(i).resOffset
            End If
        Next i

        'not found (should not happen)
        Return CInt(FileLen(pdfFileName) + 1)

    End Function

    ''' <summary>
    ''' Pass the offset of a Page object. The three ByRef outputs are reset to 0 first, so on
    ''' failure they hold 0 rather than earlier values.
    ''' </summary>
    Function PDFread_GetPageInfo(ByVal pdfFileName As String, ByVal pdfPageOffset As Long, ByRef pdfPageWidth As Integer, ByRef pdfPageHeight As Integer, ByRef pdfPageRotation As Integer) As Boolean

        'returns True if page width & height were found
        'page dimensions are read from the MediaBox entry of the Page or of the Pages up the chain
        'page rotation is read from the Rotate entry of the Page or of the Pages up the chain - 0 if not found

        Dim dimIndex As Integer
        ' The lower-left corner of the MediaBox. Width and height are the upper-right values minus
        ' these, so a box of 10 20 622 812 gives 612 by 792.
        Dim pageDimsLLx, pageDimsLLy As Double

        pdfPageWidth = 0
        pdfPageHeight = 0
        pdfPageRotation = 0

        ' Kept so the /Rotate search can start again from the page itself, because the /MediaBox
        ' loop moves pdfPageOffset up the /Parent chain.
        Dim pdfPageReadOffset As Long = pdfPageOffset

        'Locate the MediaBox entry in a Page or the Pages up the chain
        Dim itmStr As String = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/MediaBox", -1)
        Dim parentStr As String
        Dim loc, i As Integer
        Dim resPageOffset As Long
        Dim lngItmID, lngItmPos, lngItmGen As Integer

        ' Climbs /Parent references until a node with /MediaBox is found. It stops when /Parent is
        ' missing or is not a reference, which leaves itmStr empty.
        While Len(itmStr) = 0
            parentStr = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Parent", -1)
            If Right(parentStr, 2) <> "_R" Then Exit While
            'get ID, pos and gen
            lngItmID = CInt(Val(parentStr))
            lngItmPos = InStr(1, parentStr, "_")
            lngItmGen = CInt(Val(Mid(parentStr, lngItmPos + 1)))
            resPageOffset = PDFread_FindResource(pdfFileName, lngItmID, lngItmGen, -1).resOffset
            'locate MediaBox
            itmStr = PDFread_GetResourceItemValue(pdfFileName, resPageOffset, "/MediaBox", -1)
            pdfPageOffset = resPageOffset
        End While

        Dim pageDimsStr As String
        ' Len of an empty string is 0, which converts to False under Option Strict Off. The parse
        ' is skipped and width and height stay 0.
        If Len(itmStr) Then

            ' The MediaBox value may itself be an indirect reference. In that case the referenced
            ' object's whole value is read in its place.
            If Right(itmStr, 2) = "_R" Then
                'parse resource to get item ID, pos and gen
                lngItmID = CInt(Val(itmStr))
                lngItmPos = InStr(1, itmStr, "_")
                lngItmGen = CInt(Val(Mid(itmStr, lngItmPos + 1)))
                'find main item and return
                resPageOffset = PDFread_FindResource(pdfFileName, lngItmID, lngItmGen, -1).resOffset
                itmStr = PDFread_GetResourceValue(pdfFileName, resPageOffset, -1)
            End If

            'guard, always add extra space
            itmStr = Trim$(itmStr) & " "

            ' i starts at 0, so the first token begins at character 1. The trailing space added
            ' above makes sure the last number is also ended by a space.
            loc = InStr(i + 1, itmStr, " ")
            While loc
                pageDimsStr = Mid$(itmStr, i + 1, loc - i)
                ' Only tokens whose first character is a digit 0 to 9 are counted. Other tokens
                ' are skipped and do not advance dimIndex. For "0 0 612 792 " the four tokens fill
                ' LLx, LLy, width 612 and height 792.
                If Asc(Left$(pageDimsStr, 1)) > 47 And Asc(Left$(pageDimsStr, 1)) < 58 Then
                    If dimIndex = 0 Then
                        pageDimsLLx = Val(pageDimsStr)
                    ElseIf dimIndex = 1 Then
                        pageDimsLLy = Val(pageDimsStr)
                    ElseIf dimIndex = 2 Then
                        pdfPageWidth = CInt(Val(pageDimsStr) - pageDimsLLx)
                    ElseIf dimIndex = 3 Then
                        pdfPageHeight = CInt(Val(pageDimsStr) - pageDimsLLy)
                    End If
                    dimIndex = dimIndex + 1
                End If
                i = loc
                loc = InStr(i + 1, itmStr, " ")
            End While

        End If

        'Locate the Rotate entry in a Page or the Pages up the chain
        pdfPageOffset = pdfPageReadOffset
        ' The rotation gets the same inheritance walk as the MediaBox, starting from the page's
        ' own offset again.
        itmStr = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Rotate", -1)

        While Len(itmStr) = 0
            parentStr = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Parent", -1)
            If Right(parentStr, 2) <> "_R" Then Exit While
            'get ID, pos and gen
            lngItmID = CInt(Val(parentStr))
            lngItmPos = InStr(1, parentStr, "_")
            lngItmGen = CInt(Val(Mid(parentStr, lngItmPos + 1)))
            resPageOffset = PDFread_FindResource(pdfFileName, lngItmID, lngItmGen, -1).resOffset
            'locate Rotate
            itmStr = PDFread_GetResourceItemValue(pdfFileName, resPageOffset, "/Rotate", -1)
            pdfPageOffset = resPageOffset
        End While

        If Len(itmStr) Then

            If Right(itmStr, 2) = "_R" Then
                'get ID, pos and gen
                lngItmID = CInt(Val(itmStr))
                lngItmPos = InStr(1, itmStr, "_")
                lngItmGen = CInt(Val(Mid(itmStr, lngItmPos + 1)))
                'find main item and return
                resPageOffset = PDFread_FindResource(pdfFileName, lngItmID, lngItmGen, -1).resOffset
                itmStr = PDFread_GetResourceValue(pdfFileName, resPageOffset, -1)
            End If

            ' A /Rotate that is missing everywhere in the chain leaves itmStr empty, and
            ' pdfPageRotation stays 0.
            pdfPageRotation = CInt(Val(itmStr))

        End If

        'to find the results simply read pdfPageRotation, pdfPageWidth and pdfPageHeight
        If (pdfPageWidth = 0) Or (pdfPageHeight = 0) Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Copies the loaded object table into four parallel arrays, all of length resCount. When the
    ''' count is 0, ReDim to -1 gives empty arrays. The return value reports whether the load
    ''' succeeded, but the arrays are filled either way.
    ''' </summary>
    Function PDFread_GetResourceInfoArrays(ByVal pdfFileName As String, ByRef resIDs() As Integer, ByRef resGens() As Integer, ByRef resOffsets() As Long, ByRef resTypes() As String, ByRef resCount As Integer, Optional ByVal openPDFfileNumber As Long = -1) As Boolean

        Dim i As Integer
        Dim FileLoadOK As Boolean

        FileLoadOK = PDFread_LoadFileResources(pdfFileName, openPDFfileNumber)

        resCount = PDFread_RES_Count

        ReDim resIDs(resCount - 1)
        ReDim resGens(resCount - 1)
        ReDim resOffsets(resCount - 1)
        ReDim resTypes(resCount - 1)

        For i = 0 To resCount - 1
            resIDs(i) = PDFread_RES_Array(i).resObjID
            resGens(i) = PDFread_RES_Array(i).resObjGen
            resOffsets(i) = PDFread_RES_Array(i).resOffset
            resTypes(i) = PDFread_RES_Array(i).resType
        Next

        PDFread_GetResourceInfoArrays = FileLoadOK

    End Function

    ''' <summary>
    ''' Returns -1 when the lookup result carries no file name, which this code treats as object not
    ''' found. Otherwise it returns the object's offset.
    ''' </summary>
    Function PDFread_GetResourceOffset(ByVal pdfFileName As String, ByVal objID As Integer, ByVal objGen As Integer) As Long
        Dim tmpRes As PDFResource
        tmpRes = PDFread_FindResource(pdfFileName, objID, objGen, -1)
        If Len(tmpRes.resFileName) = 0 Then
            PDFread_GetResourceOffset = -1
        Else
            PDFread_GetResourceOffset = tmpRes.resOffset
        End If
    End Function

    ''' <summary>
    ''' Same contract as PDFread_GetResourceOffset, but it searches the write-side table through
    ''' PDFwrite_FindResource.
    ''' </summary>
    Function PDFwrite_GetResourceOffset(ByVal pdfFileName As String, ByVal objID As Integer, ByVal objGen As Integer) As Long
        Dim tmpRes As PDFResource
        tmpRes = PDFwrite_FindResource(pdfFileName, objID, objGen, -1)
        If Len(tmpRes.resFileName) = 0 Then
            PDFwrite_GetResourceOffset = -1
        Else
            PDFwrite_GetResourceOffset = tmpRes.resOffset
        End If
    End Function

    ''' <summary>
    ''' /Length may be a direct number or an indirect reference. A reference such as "5_0_R" is
    ''' followed to object 5 generation 0, and that object's value is read. A missing key yields 0
    ''' through Val.
    ''' </summary>
    Function PDFread_GetResourceStreamLength(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, Optional ByVal openFileNumber As Long = -1) As Long

        Dim strTmp As String
        Dim itmId, itmPos, itmGen As Integer
        Dim itmOff As Long

        strTmp = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/Length", openFileNumber)
        If Right(strTmp, 2) = "_R" Then
            'parse
            itmId = CInt(Val(strTmp))
            itmPos = InStr(1, strTmp, "_")
            itmGen = CInt(Val(Mid(strTmp, itmPos + 1)))
            'get offset
            itmOff = PDFread_FindResource(pdfFileName, itmId, itmGen, openFileNumber).resOffset
            'get the length value
            strTmp = PDFread_GetResourceValue(pdfFileName, itmOff, openFileNumber)
        End If

        Return CLng(Val(strTmp))

    End Function

    ''' <summary>
    ''' Builds the byte-class tables used when parsing. The flag makes repeated calls return at
    ''' once.
    ''' </summary>
    Private Sub PDFread_InitConstants()

        'called once only - when first file is parsed

        If PDFread_InitComplete Then Exit Sub

        ReDim PDFread_DelimiterChars(255)
        ReDim PDFread_SpaceChars(255)

        Dim i As Integer
        ' ReDim already gives False elements. This loop states the starting state explicitly
        ' before the chosen bytes are set.
        For i = 0 To 255
            PDFread_DelimiterChars(i) = False
            PDFread_SpaceChars(i) = False
        Next i

        PDFread_DelimiterChars(&H25) = True
        PDFread_DelimiterChars(&H28) = True
        PDFread_DelimiterChars(&H29) = True
        PDFread_DelimiterChars(&H2F) = True
        PDFread_DelimiterChars(&H3C) = True
        PDFread_DelimiterChars(&H3E) = True
        PDFread_DelimiterChars(&H5B) = True
        PDFread_DelimiterChars(&H5D) = True
        PDFread_DelimiterChars(&H7B) = True
        PDFread_DelimiterChars(&H7D) = True
        PDFread_SpaceChars(&H0) = True
        PDFread_SpaceChars(&H9) = True
        PDFread_SpaceChars(&HC) = True
        PDFread_SpaceChars(&H20) = True
        PDFread_SpaceChars(&HA) = True
        PDFread_SpaceChars(&HD) = True

        PDFread_InitComplete = True

    End Sub

    ''' <summary>
    ''' Emits a name followed by either one reference or a sub-dictionary of named references. An
    ''' objCount of 0 gives "". For names "/Im1" and "/Im2", IDs 5 and 7 and generation 0, with the
    ''' name "XObject", the output is "/XObject &lt;&lt;/Im1 5 0 R", a line feed, "/Im2 7 0 R", a
    ''' line feed, then "&gt;&gt;" and a line feed.
    ''' </summary>
    Function PDFstring_BuildDictionaryString(ByRef objNames() As String, ByRef objIDs() As Integer, ByRef objGens() As Integer, ByVal objCount As Integer, ByVal dictionaryName As String) As String
        If objCount = 0 Then
            PDFstring_BuildDictionaryString = ""
            Exit Function
        End If
        If Left$(dictionaryName, 1) <> "/" Then
            'we need to do this as user may specify "Subtype" instead of "/Subtype"
            dictionaryName = "/" & dictionaryName
        End If
        Dim resultStr As New StringBuilder
        Dim i As Integer
        ' A single entry with an empty name is written as a direct reference, such as "/Parent 3 0
        ' R" followed by a line feed, with no << >> wrapper.
        If objCount = 1 And objNames(0) = "" Then
            'name + single reference
            resultStr.Append(dictionaryName & " " & CStr(objIDs(0)) & " " & CStr(objGens(0)) & " R" & vbLf)
        Else
            'name + dictionary of refs
            resultStr.Append(dictionaryName & " <<")
            For i = 0 To objCount - 1
                resultStr.Append(objNames(i) & " " & CStr(objIDs(i)) & " " & CStr(objGens(i)) & " R" & vbLf)
            Next i
            resultStr.Append(">>" & vbLf)
        End If
        PDFstring_BuildDictionaryString = resultStr.ToString()
        'will always end with vbLf
    End Function


    ''' <summary>
    ''' Joins the items with a trailing space each inside brackets after the name. "Filter" with the
    ''' one item "/FlateDecode" gives "/Filter[/FlateDecode ]" followed by a line feed. A count of 0
    ''' gives "".
    ''' </summary>
    Function PDFstring_BuildArrayString(ByRef objNames() As String, ByRef arrayItems() As String, ByVal arrayItemCount As Integer, ByVal arrayName As String) As String

        Dim i As Integer
        Dim tmpStr As String

        If arrayItemCount = 0 Then
            PDFstring_BuildArrayString = ""
            Exit Function
        End If

        If Left$(arrayName, 1) <> "/" Then
            'we need to do this as user may specify "Filter" instead of "/Filter"
            arrayName = "/" & arrayName
        End If

        tmpStr = arrayName & "["
        For i = 0 To arrayItemCount - 1
            tmpStr = tmpStr & arrayItems(i) & " "
        Next i
        tmpStr = tmpStr & "]" & vbLf

        PDFstring_BuildArrayString = tmpStr

    End Function

    ''' <summary>
    ''' Maps the six PDF whitespace bytes to spaces, drops leading whitespace and collapses runs to
    ''' a single space. One trailing space can remain. A CR LF, two spaces, "a", a space, a tab, "b"
    ''' and two more spaces becomes "a b ".
    ''' </summary>
    Private Function PDFstring_CleanUpWhiteSpace(ByVal inpString As String) As String

        Dim strLen As Integer = Len(inpString)
        ' The output can never be longer than the input. The buffer is sized to the input and
        ' filled in place through Mid, with chrCnt as the next 1-based write position.
        Dim buffStr As String = Space(strLen)
        Dim chrCnt As Integer = 1
        Dim chr As String
        Dim chrAsc As Integer
        Dim chrCurr As String
        Dim i As Integer

        For i = 1 To strLen

            chr = Mid$(inpString, i, 1)
            chrAsc = Asc(chr)

            chrCurr = chr
            Select Case chrAsc
                Case &H0
                    chrCurr = " "
                Case &H9
                    chrCurr = " "
                Case &HC
                    chrCurr = " "
                Case &H20
                    chrCurr = " "
                Case &HA
                    chrCurr = " "
                Case &HD
                    chrCurr = " "
            End Select

            ' The check against the previous character in buffStr is what collapses a run. A
            ' whitespace is only written when the last written character is not already a space.
            If chrCurr = " " Then
                'we have a whitespace
                If chrCnt = 1 Then
                    'line begin
                    chrCurr = ""
                Else
                    'prevent >1 consecutive whitespace
                    If Mid$(buffStr, chrCnt - 1, 1) = " " Then
                        chrCurr = ""
                    End If
                End If
                'now add if filled
                If chrCurr <> "" Then
                    Mid(buffStr, chrCnt, 1) = chrCurr
                    chrCnt = chrCnt + 1
                End If
            Else
                'a regular non-space character - add it
                Mid(buffStr, chrCnt, 1) = chr
                chrCnt = chrCnt + 1
            End If

        Next i

        ' chrCnt - 1 is the number of characters written. The unused tail of the buffer is dropped
        ' here.
        PDFstring_CleanUpWhiteSpace = Left$(buffStr, chrCnt - 1)

    End Function

    ''' <summary>
    ''' Writes the operators that place the image, then registers what the page needs. The procedure
    ''' set names depend on imgBitsPerPixel, the image ID goes into the XObject list, and the
    ''' image's recorded colour space, graphics state and XObject requirements go into the matching
    ''' page lists.
    ''' </summary>
    Function PDFwrite_AddPageObject_ImageRef(ByVal pdfFileName As String, ByVal imgPosX As Double, ByVal imgPosY As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRotation As Integer, ByVal pdfImageID As String, Optional ByVal imgBitsPerPixel As Integer = 0, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds tag for image object (specified by its resource ID) at current page
        'the imgRotation parameter is in degrees - clockwise, eg. 90 = image turned clockwise by 90 degrees
        'nothing is drawn if both imgDrawWidth and imgDrawHeight are zero

        Dim pdfStream As String
        Dim resMap As pdfResourceIDMap
        Dim isInlineImage As Boolean = False
        Dim ctrI As Integer

        If Len(pdfImageID) = 0 Then Return True
        ' A call with both sizes at zero returns True without writing anything or registering the
        ' image.
        If (imgDrawWidth = 0) And (imgDrawHeight = 0) Then Return True

        pdfStream = PDF_BuildStreamEntry_XObject(pdfImageID, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, isInlineImage)

        PDFwrite_AddPageObject_ImageRef = PDFwrite_WriteString(pdfFileName, pdfStream, openFileNumber, -1)

        ' 24 or more bits gives "ImageC" only, and 1 bit gives "ImageB" only. Any other value,
        ' including the default 0, adds all three names so every image kind is covered.
        If imgBitsPerPixel >= 24 Then
            'Image draw procedure set - ColorImage
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageC")
        ElseIf imgBitsPerPixel = 1 Then
            'Image draw procedure set - ImageMask
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
        Else
            'Image draw procedure set - ColorImage, ImageMask, ImageIndexed
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageC")
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageI")
        End If

        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfImageID)

        ' The requirements map is looked up by image ID in PDFwrite_ImageResArray. Requirement
        ' types other than the three listed are ignored.
        resMap = PDFwrite_GetResourceIDMapFromID(pdfImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For ctrI = 0 To resMap.resRequirementCount - 1
            Select Case resMap.resRequirements(ctrI).resType
                Case "/ColorSpace"
                    ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/ExtGState"
                    ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/XObject"
                    ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, resMap.resRequirements(ctrI).resIdentifier)
            End Select
        Next ctrI

        ' The result is the write status from PDFwrite_WriteString. The page lists are updated
        ' even when the write reports failure.
        Return PDFwrite_AddPageObject_ImageRef

    End Function

    ''' <summary>
    ''' Works like the image version, except that no procedure set names are added and there is no
    ''' zero-size early return. The function's result is the PDFwrite_WriteString status.
    ''' </summary>
    Function PDFwrite_AddPageObject_FormXObject(ByVal pdfFileName As String, ByVal formPosX As Double, ByVal formPosY As Double, ByVal formDrawWidth As Double, ByVal formDrawHeight As Double, ByVal formRotation As Integer, ByVal pdfFormID As String, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds tag for Form XObject object (specified by its resource ID) at current page
        'the formRotation parameter is in degrees - clockwise, eg. 90 = form turned clockwise by 90 degrees

        Dim pdfStream As String
        Dim resMap As pdfResourceIDMap
        Dim isInlineImage As Boolean = False
        Dim ctrI As Integer

        If Len(pdfFormID) = 0 Then Return True

        'Add tags for form xobject

        pdfStream = PDF_BuildStreamEntry_FormXObject(pdfFormID, formPosX, formPosY, formDrawWidth, formDrawHeight, formRotation, isInlineImage)

        PDFwrite_AddPageObject_FormXObject = PDFwrite_WriteString(pdfFileName, pdfStream, openFileNumber, -1)

        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfFormID)

        resMap = PDFwrite_GetResourceIDMapFromID(pdfFormID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For ctrI = 0 To resMap.resRequirementCount - 1
            Select Case resMap.resRequirements(ctrI).resType
                Case "/ColorSpace"
                    ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/ExtGState"
                    ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/XObject"
                    ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, resMap.resRequirements(ctrI).resIdentifier)
            End Select
        Next ctrI

    End Function

    ''' <summary>
    ''' Only records pdfAnnotID in the page annotation list. Nothing is written to the page stream,
    ''' and it returns True even for an empty ID.
    ''' </summary>
    Function PDFwrite_AddPageObject_Annotation(ByVal pdfFileName As String, ByVal pdfAnnotID As String, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds annotation reference to the current page

        If Len(pdfAnnotID) = 0 Then Return True
        ArraySsorted_AddItem(PDFwrite_PageAnnots, PDFwrite_PageAnnotCount, pdfAnnotID)

        Return True

    End Function

    ''' <summary>
    ''' Converts RGB to CMYK in 0 to 100, scales each channel to 0 to 255 and hands off to
    ''' PDFwrite_AddPageObject_ImageRef_1bit_CMYK. A channel of 50 becomes 50 * 255 / 100 = 127.5.
    ''' </summary>
    Function PDFwrite_AddPageObject_ImageRef_1bit_RGBtoCMYK(ByVal pdfFileName As String, ByVal imgPosX As Double, ByVal imgPosY As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRotation As Integer, ByVal pdfImageID As String, ByVal imgRed As Integer, ByVal imgGreen As Integer, ByVal imgBlue As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim tmpC, tmpM, tmpY, tmpK As Double

        If Len(pdfImageID) = 0 Then Return True

        PDF_Color_RGB_2_CMYK100(imgRed, imgGreen, imgBlue, tmpC, tmpM, tmpY, tmpK)

        'convert from 0-100 to the 0-255 value range
        tmpC = (tmpC * 255) / 100
        tmpM = (tmpM * 255) / 100
        tmpY = (tmpY * 255) / 100
        tmpK = (tmpK * 255) / 100

        PDFwrite_AddPageObject_ImageRef_1bit_RGBtoCMYK = PDFwrite_AddPageObject_ImageRef_1bit_CMYK(pdfFileName, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, pdfImageID, tmpC, tmpM, tmpY, tmpK, openFileNumber)

    End Function

    ''' <summary>
    ''' For a 1-bit image whose set bits take the current fill colour. The colour is set before the
    ''' image is drawn and reset to RGB 0,0,0 afterwards, so later content keeps a black fill.
    ''' </summary>
    Function PDFwrite_AddPageObject_ImageRef_1bit_RGB(ByVal pdfFileName As String, ByVal imgPosX As Double, ByVal imgPosY As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRotation As Integer, ByVal pdfImageID As String, ByVal imgRed As Integer, ByVal imgGreen As Integer, ByVal imgBlue As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds tag for image object (specified by its resource ID) at current page, this item is embedded within a color
        'the imgRotation parameter is in degrees - clockwise, eg. 90 = image turned clockwise by 90 degrees

        Dim pdfStream As String
        Dim resMap As pdfResourceIDMap
        Dim isInlineImage As Boolean = False
        Dim ctrI As Integer

        If Len(pdfImageID) = 0 Then Return True

        pdfStream = ""
        ' Bitwise Or of the three channels is nonzero when any one of them is nonzero. For
        ' example, 255, 0, 0 takes the colour path. All zeros draws the image with no colour
        ' operators.
        If imgRed Or imgGreen Or imgBlue Then
            pdfStream = pdfStream & PDF_BuildStreamEntryEx_SetNonStrokingColor_RGB(imgRed, imgGreen, imgBlue)

            pdfStream = pdfStream & PDF_BuildStreamEntry_XObject(pdfImageID, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, isInlineImage)

            pdfStream = pdfStream & PDF_BuildStreamEntryEx_SetNonStrokingColor_RGB(0, 0, 0)
        Else
            pdfStream = pdfStream & PDF_BuildStreamEntry_XObject(pdfImageID, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, isInlineImage)
        End If

        PDFwrite_AddPageObject_ImageRef_1bit_RGB = PDFwrite_WriteString(pdfFileName, pdfStream, openFileNumber, -1)

        ' Only "ImageB" is registered, since this path handles 1-bit images alone.
        ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfImageID)

        resMap = PDFwrite_GetResourceIDMapFromID(pdfImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For ctrI = 0 To resMap.resRequirementCount - 1
            Select Case resMap.resRequirements(ctrI).resType
                Case "/ColorSpace"
                    ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/ExtGState"
                    ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/XObject"
                    ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, resMap.resRequirements(ctrI).resIdentifier)
            End Select
        Next ctrI

    End Function

    ''' <summary>
    ''' Always wraps the image in a CMYK fill colour and then resets the fill to 0,0,0,1. It
    ''' registers the same page resources as the RGB variant.
    ''' </summary>
    Function PDFwrite_AddPageObject_ImageRef_1bit_CMYK(ByVal pdfFileName As String, ByVal imgPosX As Double, ByVal imgPosY As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRotation As Integer, ByVal pdfImageID As String, ByVal imgCyan As Double, ByVal imgMagenta As Double, ByVal imgYellow As Double, ByVal imgBlack As Double, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds tag for image object (specified by its resource ID) at current page, this item is embedded within a color
        'the imgRotation parameter is in degrees - clockwise, eg. 90 = image turned clockwise by 90 degrees

        Dim pdfStream As String
        Dim resMap As pdfResourceIDMap
        Dim isInlineImage As Boolean = False
        Dim ctrI As Integer

        If Len(pdfImageID) = 0 Then Return True

        pdfStream = ""
        pdfStream = pdfStream & PDF_BuildStreamEntryEx_SetNonStrokingColor_CMYK(imgCyan, imgMagenta, imgYellow, imgBlack)

        pdfStream = pdfStream & PDF_BuildStreamEntry_XObject(pdfImageID, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, isInlineImage)

        pdfStream = pdfStream & PDF_BuildStreamEntryEx_SetNonStrokingColor_CMYK(0, 0, 0, 1)

        PDFwrite_AddPageObject_ImageRef_1bit_CMYK = PDFwrite_WriteString(pdfFileName, pdfStream, openFileNumber, -1)

        ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfImageID)

        resMap = PDFwrite_GetResourceIDMapFromID(pdfImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For ctrI = 0 To resMap.resRequirementCount - 1
            Select Case resMap.resRequirements(ctrI).resType
                Case "/ColorSpace"
                    ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/ExtGState"
                    ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, resMap.resRequirements(ctrI).resIdentifier)
                Case "/XObject"
                    ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, resMap.resRequirements(ctrI).resIdentifier)
            End Select
        Next ctrI

    End Function

    ''' <summary>
    ''' Moves entries from firstItemToShift to the end one slot right, growing the array by one
    ''' element when it is full, and blanks the freed slot. When no array exists yet, it allocates a
    ''' single empty slot and returns without shifting.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)

        'do not call with firstItemToShift set to <0 or >= strArrayItemCount
        'shifts values to the right, from firstItemToShift on, to make room for a new item

        Dim i, strArrayLBound, strArrayUBound As Integer

        strArrayLBound = 0
        strArrayUBound = -1
        On Error Resume Next
        strArrayUBound = UBound(strArray)
        On Error GoTo 0

        If strArrayUBound = -1 Then
            'fresh storage
            ReDim strArray(0)
            Exit Sub
        ElseIf strArrayItemCount - 1 >= strArrayUBound Then
            'enlarge
            ReDim Preserve strArray(strArrayUBound + 1)
        End If

        ' The loop runs from the end backwards so that each entry is copied before it is
        ' overwritten. When firstItemToShift equals the count, the loop body does not run and only
        ' the new last slot is blanked.
        For i = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(i + 1) = strArray(i)
        Next i

        'clear the newest element
        strArray(firstItemToShift) = ""

    End Sub

    ''' <summary>
    ''' Inserts strItemToAdd at its sorted position using ordinal, case-sensitive comparison. Empty
    ''' strings and exact duplicates are ignored. dstItemCount is updated only when an item is
    ''' actually inserted.
    ''' </summary>
    Private Sub ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String)

        'adds an item to a sorted array, skipping items already present
        'uses binary search to find the insert position

        Dim position As Integer
        Dim arrayUBound As Integer

        If Len(strItemToAdd) = 0 Then Exit Sub

        arrayUBound = -1
        On Error Resume Next
        arrayUBound = UBound(dstArray)
        On Error GoTo 0

        ' UBound on an unallocated array raises an error, which the Resume Next above turns into
        ' the -1 default. That -1 marks fresh storage here.
        If arrayUBound = -1 Then
            'fresh storage
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            'dst array = 1 item big
            Exit Sub
        Else
            position = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        End If

        ' position can equal the item count, meaning append after the last item. The bounds test
        ' keeps that index out of the duplicate comparison.
        If (position <= arrayUBound) And (position >= 0) Then
            'we need to check if item exists
            If StrComp(dstArray(position), strItemToAdd, CompareMethod.Binary) = 0 Then Exit Sub
        End If

        'add the item
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, position)
        dstArray(position) = strItemToAdd
        dstItemCount = dstItemCount + 1

    End Sub

    ''' <summary>
    ''' Binary search over the first strArrayItemCount entries. It returns the index of an equal
    ''' entry, otherwise the index where the string should be inserted, which lies between 0 and the
    ''' item count.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer

        Dim strArrayLBound, strArrayUBound As Integer
        Dim c, min, max, mid As Integer

        strArrayLBound = 0
        strArrayUBound = -1
        On Error Resume Next
        strArrayLBound = LBound(strArray)
        strArrayUBound = UBound(strArray)
        On Error GoTo 0

        If strArrayUBound < strArrayLBound Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        ElseIf strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        'find pos with a binary search
        'takes about Log2(n) steps to find the position in the sorted array

        min = strArrayLBound
        max = strArrayItemCount - 1 + strArrayLBound
        Do
            mid = (max + min) \ 2
            ' StrComp with binary comparison returns exactly -1, 0 or 1, so the three branches
            ' cover every outcome.
            c = StrComp(strToFindPos, strArray(mid), CompareMethod.Binary)
            If c = 1 Then
                min = mid + 1
                If min > max Then
                    mid = min
                    'use greater position relative to test item
                    Exit Do
                End If
            ElseIf c = -1 Then
                max = mid
                If max = min Then
                    'use lesser position relative to test item
                    Exit Do
                End If
            Else
                'StrComp: strings are Equal
                'use equal position relative to test item
                Exit Do
            End If
        Loop

        ArraySsorted_FindItemPos = mid

    End Function

    ''' <summary>
    ''' Writes a rectangle filled with the named pattern and adds the pattern name to the page
    ''' pattern list. An empty name is still written to the stream, but ArraySsorted_AddItem does
    ''' not record it.
    ''' </summary>
    Function PDFwrite_AddPageObject_ColoredPatternRect(ByVal pdfFileName As String, ByVal rectX1 As Double, ByVal rectY1 As Double, ByVal rectWidth As Double, ByVal rectHeight As Double, ByVal rectPatterID As String, Optional ByVal openFileNumber As Long = -1) As Boolean

        'adds tag for pattern as a rectangle object at current page

        Dim pdfStream As String

        pdfStream = PDF_BuildStreamEntry_ColoredPatternRect(rectPatterID, rectX1, rectY1, rectWidth, rectHeight)

        PDFwrite_AddPageObject_ColoredPatternRect = PDFwrite_WriteString(pdfFileName, pdfStream, openFileNumber, -1)

        ArraySsorted_AddItem(PDFwrite_PagePatterns, PDFwrite_PagePatternCount, rectPatterID)

    End Function

End Class
