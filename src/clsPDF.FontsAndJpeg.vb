' Writes shared PDF resource objects (ToUnicode maps, graphics states, embedded TrueType fonts,
' Type 3 font headers, bookmark outlines, web-link annotations and JPEG images) by appending them
' to the output file and registering each one so later page content and the cross-reference can
' find it. The fields below hold the running object-number counter and flags for an open page or
' form stream, and every writer reads and advances that counter. Most writers refuse to run while
' a page stream is open and close an open form XObject first, so resources must be added between
' pages. A caller-chosen resource ID must be unused; a repeated source name reuses the earlier
' object instead of writing a new one.
Imports System.IO
Imports System.IO.Compression


Partial Friend Class clsPDF

    ''' <summary>
    ''' Next free PDF object number. Each writer takes its ID from here and advances it only after
    ''' the object is written, so IDs in the file stay consecutive.
    ''' </summary>
    Private PDFwrite_NextID As Integer
    ''' <summary>
    ''' Non-zero while a page content stream is open; resource writers check this and return False
    ''' instead of writing into the middle of the page.
    ''' </summary>
    Private PDFwrite_PageStreamStartOffset As Long
    ''' <summary>
    ''' Non-zero while a form XObject stream is open; resource writers end that form before
    ''' appending their own object.
    ''' </summary>
    Private PDFwrite_FormStreamStartOffset As Long
    ''' <summary>
    ''' Per-character content-procedure object IDs for the Type 3 font being built, indexed by
    ''' character code and resized to 0..fontLastChar by PDFwrite_AddRes_BeginType3Font.
    ''' </summary>
    Private PDFwrite_Type3cpIDs() As Integer
    ''' <summary>
    ''' Object number reserved for the Type 3 character-procedures object; it equals the font object
    ''' number plus one, matching the reference written into the font dictionary.
    ''' </summary>
    Private PDFwrite_Type3cpObjID As Integer
    ''' <summary>
    ''' Object number reserved for the Type 3 encoding object, equal to the font object number plus
    ''' two.
    ''' </summary>
    Private PDFwrite_Type3encObjID As Integer
    ''' <summary>
    ''' Writes a ToUnicode CMap covering codes 0 to 255 built from the EBCDIC table and returns its
    ''' object number in retObjID, which stays -1 when the call is refused.
    ''' </summary>
    Public Function PDFwrite_AddRes_ToUnicode_FromEbcdic(ByVal pdfFileName As String, ByVal pdfToUnicodeID As String, ByRef retObjID As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        retObjID = -1
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim thisObjID As Integer = PDFwrite_NextID
        Dim thisObjGen As Integer = 0
        ' A resource ID already in use is rejected outright, while a repeated source name falls
        ' through to reuse below.
        If PDFwrite_IsResourceIDTaken(pdfToUnicodeID) = True Then Return False

        Dim originalImageName As String = pdfToUnicodeID
        ' Reuse path: the existing object's number, looked up in the font resource array, is
        ' handed back and nothing is written, so the counter does not move.
        If PDFwrite_IsResourceOriginalNameTaken(originalImageName) = True Then
            Dim tmpInfo As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(originalImageName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            retObjID = tmpInfo.resObjID
            Return True
        End If

        Dim pdfString As String = PDF_BuildToUnicodeString_EBCDIC(thisObjID, 0, 255, True)
        Dim writeReturn As Boolean

        ' The offset is the current file length plus one, taken before the write, so it marks
        ' where this object begins for the cross-reference.
        Dim fileOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddResToArray(pdfFileName, thisObjID, thisObjGen, pdfFileName, fileOffset, "/ToUnicode", 0, 0)
        retObjID = thisObjID
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        ' The counter advances only after a successful path has used thisObjID; the early returns
        ' above leave it untouched.
        PDFwrite_NextID += 1
        Return writeReturn

    End Function

    ''' <summary>
    ''' Same flow as the EBCDIC variant, but the 0 to 255 CMap is built from the ANSI table.
    ''' </summary>
    Public Function PDFwrite_AddRes_ToUnicode_FromANSI(ByVal pdfFileName As String, ByVal pdfToUnicodeID As String, ByRef retObjID As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        retObjID = -1
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim thisObjID As Integer = PDFwrite_NextID
        Dim thisObjGen As Integer = 0
        If PDFwrite_IsResourceIDTaken(pdfToUnicodeID) = True Then Return False

        Dim originalImageName As String = pdfToUnicodeID
        If PDFwrite_IsResourceOriginalNameTaken(originalImageName) = True Then
            Dim tmpInfo As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(originalImageName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            retObjID = tmpInfo.resObjID
            Return True
        End If

        ' The CMap text is built with thisObjID, which is the same number registered and returned
        ' below.
        Dim pdfString As String = PDF_BuildToUnicodeString_ANSI(thisObjID, 0, 255, True)
        Dim writeReturn As Boolean

        Dim fileOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddResToArray(pdfFileName, thisObjID, thisObjGen, pdfFileName, fileOffset, "/ToUnicode", 0, 0)
        retObjID = thisObjID
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        PDFwrite_NextID += 1
        Return writeReturn

    End Function

    ''' <summary>
    ''' Writes an ExtGState dictionary for overprint, blend mode and opacity, and registers it under
    ''' pdfExtGStateID in the graphics-state list that pages draw from.
    ''' </summary>
    Public Function PDFwrite_AddRes_ExtGState(ByVal pdfFileName As String, ByVal pdfExtGStateID As String, ByVal overprintStroking As Boolean, ByVal overprintNonStroking As Boolean, ByVal overprintWhiteIsClear As Boolean, ByVal overprintBlendMode As String, ByVal opacityStroking0to100 As Single, ByVal opacityNonStroking0to100 As Single, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim thisObjID As Integer = PDFwrite_NextID
        Dim thisObjGen As Integer = 0
        If PDFwrite_IsResourceIDTaken(pdfExtGStateID) = True Then Return False

        Dim originalImageName As String = pdfExtGStateID
        ' When the same state name already exists, the new ID is mapped to the existing object's
        ' number, generation and offset, so two IDs share one object and no bytes are written.
        If PDFwrite_IsResourceOriginalNameTaken(originalImageName) = True Then
            Dim tmpInfo As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(originalImageName, PDFwrite_GStateResArray, PDFwrite_GStateResCount)
            PDFwrite_AddGStateResToArray(tmpInfo.resObjID, tmpInfo.resObjGen, tmpInfo.resObjOffset, pdfExtGStateID)
            Return True
        End If

        Dim pdfString As String = PDF_BuildExtGStateString(thisObjID, thisObjGen, overprintStroking, overprintNonStroking, overprintWhiteIsClear, overprintBlendMode, opacityStroking0to100, opacityNonStroking0to100)
        Dim writeReturn As Boolean

        Dim fileOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddResToArray(pdfFileName, thisObjID, thisObjGen, pdfFileName, fileOffset, "ExtGState", 0, 0)
        ' The state is registered twice: once in the general object list for the cross-reference
        ' and once in the graphics-state list keyed by the caller's ID.
        writeReturn = PDFwrite_AddGStateResToArray(thisObjID, thisObjGen, fileOffset, pdfExtGStateID)
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        PDFwrite_NextID += 1
        ' Constant opacity needs PDF 1.4, so the header version is raised whenever either opacity
        ' is below 100; for example 50 for non-stroking triggers it, while 100 and 100 leave the
        ' version alone.
        If opacityStroking0to100 < 100 Or opacityNonStroking0to100 < 100 Then PDFfile_SetVersion(pdfFileName, "1.4", pdfOpenFileNumber)
        Return writeReturn

    End Function

    ''' <summary>
    ''' Embeds a TrueType file as three consecutive objects: the font program stream (N), a font
    ''' descriptor pointing to it (N+1), and the font dictionary pointing to the descriptor (N+2).
    ''' Only N+2 goes into the font resource list under pdfFontID.
    ''' </summary>
    Public Function PDFwrite_AddRes_TrueTypeFont(ByVal pdfFileName As String, ByVal ttfFileName As String, ByVal pdfFontID As String, ByVal ttfPSname As String, ByVal ttfBBoxX As Integer, ByVal ttfBBoxY As Integer, ByVal ttfBBoxWidth As Integer, ByVal ttfBBoxHeight As Integer, ByVal ttfItalicAngle As Integer, ByVal ttfAscent As Integer, ByVal ttfDescent As Integer, ByVal ttfCapHeight As Integer, ByVal ttfStemV As Integer, ByVal ttfFlags As Integer, ByVal ttfMaxWidth As Integer, ByVal ttfAvgWidth As Integer, ByVal ttfMissingWidth As Integer, ByVal ttfFamilyName As String, ByVal ttfWeightClass As Integer, ByVal ttfWidthClass As Integer, ByVal ttfFirstChar As Integer, ByVal ttfLastChar As Integer, ByRef ttfCharWidths() As Integer, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal compressTTFdata As Boolean = True) As Boolean

        ' A missing or unreadable file leaves fileLength at 0, and the next check turns that into
        ' a False return before any ID is used.
        On Error Resume Next
        Dim fileLength As Integer = CInt(FileLen(ttfFileName))
        On Error GoTo 0
        If fileLength < 1 Then Return False
        If PDFwrite_IsResourceIDTaken(pdfFontID) = True Then Return False

        Dim originalImageName As String = ttfFileName
        ' The TTF path serves as the source name, so embedding the same file again under a new ID
        ' only maps that ID to the earlier font object.
        If PDFwrite_IsResourceOriginalNameTaken(originalImageName) = True Then
            Dim tmpInfo As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(originalImageName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            PDFwrite_AddFontResToArray(tmpInfo.resObjID, tmpInfo.resObjGen, tmpInfo.resObjOffset, pdfFontID, originalImageName)
            Return True
        End If

        Dim writeReturn As Boolean
        Dim pdfString As String
        Dim fileOffset As Long

        ' fontfile stream
        Dim descTtfFileID As Integer = PDFwrite_NextID
        Dim descTtfFileGen As Integer = 0
        fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        If compressTTFdata = False Then
            ' Uncompressed form: /Length and /Length1 are both the raw file size because the
            ' stream holds the file bytes unchanged.
            pdfString = descTtfFileID & " " & descTtfFileGen & " obj" & vbLf & "<</Length " & fileLength & "/Length1 " & fileLength & ">>stream" & vbLf
            writeReturn = PDFwrite_AddResToArray(pdfFileName, descTtfFileID, descTtfFileGen, pdfFileName, fileOffset, "/FontFile2", 0, 0)
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
            ' Copies the whole font file straight into the PDF, starting from byte 1.
            writeReturn = PDFwrite_WriteBytesFromFile(pdfFileName, ttfFileName, 1, fileLength, pdfOpenFileNumber, -1)
            pdfString = vbLf & "endstream" & vbLf & "endobj" & vbLf
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
        Else
            Dim ttfBytes() As Byte = System.IO.File.ReadAllBytes(ttfFileName)
            Dim compressedBytes() As Byte = New Byte(0) {}
            Dim compressLength As Integer
            ' Compressed form: /Length is the deflated size and /Length1 remains the original
            ' size, and the stream is marked FlateDecode so readers inflate it before use.
            StreamFilter_Deflate_CompressBytes(ttfBytes, fileLength, compressedBytes, compressLength)
            pdfString = descTtfFileID & " " & descTtfFileGen & " obj" & vbLf & "<</Length " & compressLength & "/Filter/FlateDecode" & "/Length1 " & fileLength & ">>stream" & vbLf
            writeReturn = PDFwrite_AddResToArray(pdfFileName, descTtfFileID, descTtfFileGen, pdfFileName, fileOffset, "/FontFile2", 0, 0)
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
            writeReturn = PDFwrite_WriteBytes(pdfFileName, compressedBytes, pdfOpenFileNumber)
            pdfString = vbLf & "endstream" & vbLf & "endobj" & vbLf
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
        End If


        ' font descriptor object
        PDFwrite_NextID += 1
        Dim descFontID As Integer = PDFwrite_NextID
        Dim descFontGen As Integer = 0
        pdfString = PDF_BuildFontDescriptorString(descFontID, descFontGen, ttfPSname, ttfBBoxX, ttfBBoxY, ttfBBoxWidth, ttfBBoxHeight, ttfItalicAngle, ttfAscent, ttfDescent, ttfCapHeight, ttfStemV, ttfFlags, ttfMaxWidth, ttfAvgWidth, ttfMissingWidth, descTtfFileID, descTtfFileGen, ttfFamilyName, ttfWeightClass, ttfWidthClass)
        fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddResToArray(pdfFileName, descFontID, descFontGen, pdfFileName, fileOffset, "/FontDescriptor", 0, 0)
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        ' font object
        PDFwrite_NextID += 1
        Dim resFontID As Integer = PDFwrite_NextID
        Dim resFontGen As Integer = 0
        pdfString = PDF_BuildFontString_TrueType(resFontID, resFontGen, ttfPSname, ttfFirstChar, ttfLastChar, ttfCharWidths, descFontID, descFontGen)
        fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        ' The offset is taken after the descriptor is written, so it points at the font dictionary
        ' itself.
        writeReturn = PDFwrite_AddFontResToArray(resFontID, resFontGen, fileOffset, pdfFontID, originalImageName)
        writeReturn = PDFwrite_AddResToArray(pdfFileName, resFontID, resFontGen, pdfFileName, fileOffset, "/Font", 0, 0)
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        ' Leaves the counter at N+3, past all three objects.
        PDFwrite_NextID += 1
        Return writeReturn

    End Function

    ''' <summary>
    ''' Starts a Type 3 font by writing its font dictionary and reserving the object numbers that
    ''' later glyph and encoding writes will fill in. With the font at N, the dictionary references
    ''' N+1 and N+2, which are exactly the IDs stored in PDFwrite_Type3cpObjID and
    ''' PDFwrite_Type3encObjID.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginType3Font(ByVal pdfFileName As String, ByVal pdfFontID As String, ByVal fontPtSize As Double, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer, ByRef fontCharWidths() As Integer, ByRef fontCharIsValid() As Boolean, ByVal fontDPIx As Integer, ByVal fontDPIy As Integer, ByVal fontMaxWidth As Double, ByVal fontMaxHeight As Double, ByVal fontBaseFontName As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal fontMaxDescender As Double = 0, Optional ByVal pdfToUnicodeID As Integer = -1, Optional ByVal useObjectStreamCompression As Boolean = True) As Boolean

        ' prep
        fontBaseFontName = Replace(fontBaseFontName, " ", "_")
        If PDFwrite_IsResourceIDTaken(pdfFontID) = True Then Return False

        Dim pdfFontString As String = pdfFontID & CStr(fontFirstChar) & "*" & CStr(fontLastChar)
        Dim writeReturn As Boolean
        Dim pdfString As String
        Dim fileOffset As Long

        ' font resource object
        Dim resObjID As Integer = PDFwrite_NextID
        Dim resObjGen As Integer = 0
        ' Advanced at once so the reservations below begin at N+1.
        PDFwrite_NextID += 1
        pdfString = PDF_BuildFontString_Type3(resObjID, resObjGen, fontPtSize, fontFirstChar, fontLastChar, fontCharWidths, fontCharIsValid, resObjID + 1, 0, resObjID + 2, 0, fontDPIx, fontDPIy, fontMaxWidth, fontMaxHeight, fontMaxDescender, pdfToUnicodeID, fontBaseFontName)
        fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddFontResToArray(resObjID, resObjGen, fileOffset, pdfFontID, fontBaseFontName)

        If useObjectStreamCompression = True Then

            ' object stream compression
            Dim objstmObjID As Integer = resObjID + 3
            ' With object-stream packing, the font dictionary is wrapped in an object stream
            ' numbered N+3, which stays free because the counter is pushed to N+4 below.
            pdfString = PDFwrite_ConvertObjectToObjStm(objstmObjID, resObjID, pdfString, 0)
            ' The font is recorded as living inside the container N+3, and the container itself is
            ' then recorded as a plain object at the same file offset.
            writeReturn = PDFwrite_AddResToArray(pdfFileName, resObjID, 0, pdfFileName, fileOffset, "/Font", objstmObjID, 0)
            resObjID = objstmObjID
            writeReturn = PDFwrite_AddResToArray(pdfFileName, resObjID, resObjGen, pdfFileName, fileOffset, "", 0, 0)
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

            ' reserved structure IDs
            PDFwrite_Type3cpObjID = PDFwrite_NextID
            PDFwrite_NextID += 1
            PDFwrite_Type3encObjID = PDFwrite_NextID
            PDFwrite_NextID += 1
            ' This extra step moves past N+3, the object-stream number taken above, so later
            ' writers cannot reuse it.
            PDFwrite_NextID += 1

        Else

            ' same as above but without objstmObjID and extension object ID for type3 fonts which cannot be written to obj streams
            writeReturn = PDFwrite_AddResToArray(pdfFileName, resObjID, resObjGen, pdfFileName, fileOffset, "/Font", 0, 0)
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

            ' reserved structure IDs
            PDFwrite_Type3cpObjID = PDFwrite_NextID
            PDFwrite_NextID += 1
            PDFwrite_Type3encObjID = PDFwrite_NextID
            PDFwrite_NextID += 1

        End If

        ' referenced charprocs
        ReDim PDFwrite_Type3cpIDs(fontLastChar)

        Return writeReturn

    End Function

    ''' <summary>
    ''' Writes one top-level outline item per non-blank page title and then the Outlines root that
    ''' links to the first and last items. Blank or Nothing titles are skipped but still use up
    ''' their page index, so each item points at its own page.
    ''' </summary>
    Public Function PDFwrite_AddRes_Bookmarks(ByVal pdfFileName As String, ByRef arrayPageTitles() As String, ByVal pageTitleCount As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        Dim fileOffset As Long
        Dim pdfString As String

        ' outline catalog entry
        Dim objOutlinesID As Integer = PDFwrite_NextID
        Dim objOutlinesGen As Integer = 0
        PDFwrite_NextID += 1

        Dim firstTopLevelOutlineID As Integer = 0
        Dim firstTopLevelOutlineGen As Integer = 0
        Dim lastTopLevelOutlineID As Integer = 0
        Dim lastTopLevelOutlineGen As Integer = 0

        ' page bookmarks
        Dim i As Integer
        Dim writeReturn As Boolean
        Dim firstSubOutlineID As Integer
        Dim prevOutlineID As Integer = 0
        Dim nthBookmark As Integer
        Dim currBookmarkCount As Integer = 0
        For i = 0 To pageTitleCount - 1

            ' skip blank titles
            If IsNothing(arrayPageTitles(i)) = True OrElse arrayPageTitles(i) = "" Then Continue For

            ' create a bookmark for each item
            Dim outlineID As Integer = PDFwrite_NextID
            Dim outlineGen As Integer = 0
            PDFwrite_NextID += 1

            ' set first listing (to be added to top level catalog entry)
            If firstTopLevelOutlineID < 1 Then firstTopLevelOutlineID = outlineID

            ' goto page location
            fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
            Dim pageStreamID As Long = 0
            Dim pageObjID As Integer
            Dim pageObjGen As Integer
            ' Looks up the page object for index i so the outline item can point at it.
            PDFwrite_GetPageInfo(pdfFileName, i, pageStreamID, pageObjID, pageObjGen, 0)

            ' add outlines that have child outlines
            firstSubOutlineID = 0
            ' Looks for any later non-blank title; since the next item will receive outlineID + 1,
            ' that value is passed on, or 0 when this is the last item. Example with titles A,
            ' blank, B and the counter at 10: the root is 10, A is 11 and passes 12, B is 12 with
            ' previous 11 and passes 0, and the root links first 11 and last 12 with a count of 2.
            For nthBookmark = i + 1 To pageTitleCount - 1
                If IsNothing(arrayPageTitles(nthBookmark)) = False AndAlso arrayPageTitles(nthBookmark) <> "" Then
                    firstSubOutlineID = outlineID + 1
                    Exit For
                End If
            Next
            pdfString = PDF_BuildOutlineItemString(outlineID, outlineGen, objOutlinesID, objOutlinesGen, firstSubOutlineID, 0, prevOutlineID, 0, pageObjID, pageObjGen, arrayPageTitles(i))
            writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
            PDFwrite_AddResToArray(pdfFileName, outlineID, outlineGen, "", fileOffset, "", 0, 0)

            ' iterate
            prevOutlineID = outlineID
            lastTopLevelOutlineID = outlineID
            currBookmarkCount += 1

        Next
        ' With no titles, the root ID reserved at the start is handed back and nothing is written,
        ' and the call still counts as a success.
        If currBookmarkCount = 0 Then
            PDFwrite_NextID -= 1
            Return True
        End If

        ' create catalog entry once first outline has an ID
        fileOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        pdfString = PDF_BuildOutlinesString(objOutlinesID, objOutlinesGen, firstTopLevelOutlineID, firstTopLevelOutlineGen, lastTopLevelOutlineID, lastTopLevelOutlineGen, currBookmarkCount)
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)
        PDFwrite_AddResToArray(pdfFileName, objOutlinesID, objOutlinesGen, "", fileOffset, "/Outlines", 0, 0)

        Return True

    End Function

    ''' <summary>
    ''' Writes a URI link annotation for the rectangle (annotX1, annotY1)-(annotX2, annotY2) and
    ''' registers it in the image resource list under pdfAnnotationID.
    ''' </summary>
    Public Function PDFwrite_AddRes_Annotation_WebLink(ByVal pdfFileName As String, ByVal annotX1 As Double, ByVal annotY1 As Double, ByVal annotX2 As Double, ByVal annotY2 As Double, ByVal annotURL As String, ByVal pdfAnnotationID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim thisObjID As Integer = PDFwrite_NextID
        Dim thisObjGen As Integer = 0
        If PDFwrite_IsResourceIDTaken(pdfAnnotationID) = True Then Return False

        Dim annotURLsafe As String = annotURL
        annotURLsafe = Replace(annotURLsafe, "/", "*")
        annotURLsafe = Replace(annotURLsafe, "\", "*")
        Dim originalImageName As String = CStr(annotX1) & "_" & CStr(annotY1) & "_" & CStr(annotX2) & "_" & CStr(annotY2) & "_" & annotURLsafe
        ' The same rectangle and URL seen again maps the new ID to the existing annotation without
        ' writing another object.
        If PDFwrite_IsResourceOriginalNameTaken(originalImageName) = True Then
            Dim tmpInfo As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(originalImageName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(tmpInfo.resObjID, tmpInfo.resObjGen, tmpInfo.resObjOffset, pdfAnnotationID, originalImageName)
            Return True
        End If

        Dim pdfString As String = PDF_BuildAnnotationString_WebLink(thisObjID, thisObjGen, annotX1, annotY1, annotX2, annotY2, annotURL)
        Dim writeReturn As Boolean

        Dim fileOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        writeReturn = PDFwrite_AddResToArray(pdfFileName, thisObjID, thisObjGen, pdfFileName, fileOffset, "/Annot", 0, 0)
        writeReturn = PDFwrite_AddImageResToArray(thisObjID, thisObjGen, fileOffset, pdfAnnotationID, originalImageName)
        writeReturn = PDFwrite_WriteString(pdfFileName, pdfString, pdfOpenFileNumber, -1)

        PDFwrite_NextID += 1
        Return writeReturn

    End Function

    ''' <summary>
    ''' Reads an entire JPEG file, either by path or through an already open file number, and passes
    ''' the bytes to the general image writer.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal jpgOpenFileNumber As Long = -1) As Boolean

        ' read image into one array
        Dim jpgByteData() As Byte = New Byte(0) {}
        Dim jpgByteDataLen As Long
        ' A file number below 1 means no file is open, so the file is read by path; otherwise the
        ' open file's size sets how many bytes are read from position 1.
        If jpgOpenFileNumber < 1 Then
            On Error Resume Next
            jpgByteDataLen = FileLen(jpgFileName)
            On Error GoTo 0
            jpgByteData = System.IO.File.ReadAllBytes(jpgFileName)
        Else
            On Error Resume Next
            jpgByteDataLen = FileNum_GetFileSize(jpgOpenFileNumber)
            On Error GoTo 0
            FileNum_Binary_GetBytes(jpgOpenFileNumber, 1, CInt(jpgByteDataLen), jpgByteData)
        End If

        ' The length passed is the array's length, not jpgByteDataLen, so it matches whatever was
        ' actually loaded into the array.
        Return PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, jpgBitsPerPixel, jpgWidth, jpgHeight, jpgByteData, jpgByteData.Length, pdfImageID, pdfOpenFileNumber, "", True, "")

    End Function

    ''' <summary>
    ''' Same as the file version, but the JPEG comes from a stream sized to the stream's full
    ''' length.
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegStream(ByVal pdfFileName As String, ByVal jpgStream As Stream, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        ' read image into one array
        Dim jpgByteData(CInt(jpgStream.Length - 1)) As Byte
        ' Rewinds first so the whole image is read even if the stream was left positioned at its
        ' end.
        jpgStream.Position = 0
        jpgStream.Read(jpgByteData, 0, CInt(jpgStream.Length))

        Return PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, jpgBitsPerPixel, jpgWidth, jpgHeight, jpgByteData, jpgByteData.Length, pdfImageID, pdfOpenFileNumber, "", True, "")

    End Function

    Public Function PDFwrite_AddRes_JpegBytes(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByRef jpegImageBytes() As Byte, ByVal jpegImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        ' Passes the caller's buffer and count straight to the shared image writer, using the same
        ' trailing flag and empty strings as the file and stream versions.
        Return PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, jpgBitsPerPixel, jpgWidth, jpgHeight, jpegImageBytes, jpegImageByteCount, pdfImageID, pdfOpenFileNumber, "", True, "")

    End Function

End Class
