Imports System.IO
Imports System.Text


Partial Friend Class clsPDF

    Private afpTable_EBC2ASC() As Byte


    ' Ye olde append function
    Public Function PDFwrite_AppendExistingFile(ByVal existingPDFfileName As String) As Boolean
        ' Appending works only on a file that starts with the PDF marker and has a cross-reference
        ' offset. Any other file returns False before the file is touched.
        Dim filePDFcomplete As Boolean = PDFfile_IsPDFcomplete(existingPDFfileName)
        If Not filePDFcomplete Then Return False
        ' The -1 means no file number is already open, so the reader opens the file itself. The
        ' same holds for the other -1 arguments in this method.
        Dim xrefOffset As Long = PDFread_GetXrefOffset(existingPDFfileName, -1)
        Dim trailerOffset As Long
        Dim objID() As Integer = New Integer(0) {}
        Dim objGen() As Integer = New Integer(0) {}
        Dim objOffset() As Long = New Long(0) {}
        Dim maxID As Integer, tObjCount As Integer
        ' This fills parallel arrays (object ID, generation, byte offset) for every
        ' cross-reference entry. It also returns maxID, which later becomes the base for new
        ' object numbers, and the trailer offset.
        filePDFcomplete = PDFread_GetXrefInfo(existingPDFfileName, xrefOffset, objID, objGen, objOffset, maxID, tObjCount, trailerOffset, -1)
        If Not filePDFcomplete Then Return False

        ' For a cross-reference stream the trailer can sit after the xref position. Taking the
        ' larger offset makes the truncation below cut at that later point.
        If trailerOffset > xrefOffset Then xrefOffset = trailerOffset  ' necessary to make the read-trailer section work for XRef-Stream-based PDFs.

        ' 09-06-2013 The trailer section should contain these values and we 
        ' should read it from there instead of getting them from the root
        ' dictionary.
        Dim rootID As Integer, rootGen As Integer
        filePDFcomplete = PDFread_GetRootID(existingPDFfileName, rootID, rootGen)

        ' The root object's byte offset is needed so its /Pages and /Names references can be read.
        Dim rootOffset As Long = PDFread_GetResourceOffset(existingPDFfileName, rootID, rootGen)

        Dim pagesID As Integer, pagesGen As Integer
        Dim pagesOffset As Long
        Dim namesID As Integer, namesGen As Integer
        filePDFcomplete = PDFread_GetRootInfo(existingPDFfileName, rootOffset, pagesID, pagesGen, namesID, namesGen)

        ' The offset of the existing page tree root is looked up so its kids can be listed further
        ' down.
        pagesOffset = PDFread_GetResourceOffset(existingPDFfileName, pagesID, pagesGen)

        ' Get the names/ids of any existing named images, etc
        PDFwrite_NamesDict_IDs = New Integer(0) {}
        PDFwrite_NamesDict_Gens = New Integer(0) {}
        PDFwrite_NamesDict_Names = New String(0) {}
        PDFwrite_NamesDict_Count = 0

        ' Get the Names Dictionary resource so we can read the `Kids` `Names` and `Limits` arrays
        Dim namesRes As PDFResource
        ' An ID of 0 means the root had no names entry, so the name arrays stay empty with a count
        ' of 0.
        If namesID > 0 Then
            namesRes = PDFread_FindResource(existingPDFfileName, namesID, namesGen, -1)
            ' A resource with object ID 0 means the lookup found nothing, and the names tree is
            ' then skipped.
            If namesRes.resObjID <> 0 Then
                PDFread_GetNamesArray(existingPDFfileName,
                                      namesRes.resOffset,
                                      PDFwrite_NamesDict_IDs,
                                      PDFwrite_NamesDict_Gens,
                                      PDFwrite_NamesDict_Names,
                                      PDFwrite_NamesDict_Count,
                                      -1)
            End If
        End If


        Dim pageOffsetArray() As Long = New Long(0) {}
        Dim pagesCount As Integer
        ' The page offsets are used below to tag which cross-reference objects are pages. By
        ' position they also give each page-tree entry its offset.
        filePDFcomplete = PDFread_GetPageOffsetArray(existingPDFfileName, pageOffsetArray, pagesCount)

        Dim retPageIDs() As Integer = New Integer(0) {}
        Dim retPageGens() As Integer = New Integer(0) {}
        Dim retPageCount As Integer
        filePDFcomplete = PDFread_GetPagetreeInfo(existingPDFfileName, pagesOffset, retPageIDs, retPageGens, retPageCount)

        Dim fNumPDFread As Long
        FileNum_OpenBINARY(existingPDFfileName, fNumPDFread)
        ' The file is cut at the xref (or the later trailer) offset. Everything from there on is
        ' removed, so new objects are written directly after the existing object bodies.
        FileNum_SetFileSize(fNumPDFread, xrefOffset)
        FileNum_Close(fNumPDFread)

        ' This must be set before anything else is written. Later writer calls treat a non-empty
        ' file name as append mode.
        PDFwrite_RES_CurrentFN = existingPDFfileName   ' defining this var sets the overall PDFwrite engine into APPEND mode.
        PDFwrite_PageStreamCompress = False
        PDFwrite_PageStreamStartOffset = 0
        PDFwrite_FormStreamStartOffset = 0


        PDFwrite_PagesID = pagesID
        PDFwrite_PagesGen = pagesGen
        ' New objects are numbered from one past the highest existing ID, so they never collide
        ' with objects already in the file.
        PDFwrite_NextID = maxID + 1
        PDFwrite_PagesModified = False
        PDFwrite_Type3cpObjID = 0
        PDFwrite_Type3cpIDs = New Integer(0) {}
        PDFwrite_Type3cpCount = 0
        PDFwrite_Type3encObjID = 0
        PDFwrite_Type3touObjID = 0

        ' All writer tables and counters are reset. Fonts, images, page resources and page-level
        ' lists from an earlier document therefore cannot leak into the appended one.
        PDFwrite_RES_Array = New PDFResource(0) {}
        PDFwrite_RES_Count = 0
        PDFwrite_FontResArray = New pdfResourceIDMap(0) {}
        PDFwrite_FontResCount = 0
        PDFwrite_ImageResArray = New pdfResourceIDMap(0) {}
        PDFwrite_ImageResCount = 0

        PDFwrite_PageResArray = New pdfResourceIDMap(0) {}
        PDFwrite_PageResCount = 0
        PDFwrite_PatternResArray = New pdfResourceIDMap(0) {}
        PDFwrite_PatternResCount = 0
        PDFwrite_CSpaceResArray = New pdfResourceIDMap(0) {}
        PDFwrite_CSpaceResCount = 0
        PDFwrite_GStateResArray = New pdfResourceIDMap(0) {}
        PDFwrite_GStateResCount = 0
        PDFwrite_FuncResArray = New pdfResourceIDMap(0) {}
        PDFwrite_FuncResCount = 0

        PDFwrite_PageProcs = New String(0) {}
        PDFwrite_PageProcCount = 0
        PDFwrite_PageFonts = New String(0) {}
        PDFwrite_PageFontCount = 0
        PDFwrite_PageXobjs = New String(0) {}
        PDFwrite_PageXobjCount = 0
        PDFwrite_PagePatterns = New String(0) {}
        PDFwrite_PagePatternCount = 0
        PDFwrite_PageAnnots = New String(0) {}
        PDFwrite_PageAnnotCount = 0

        ' Now, redim the RES array to the maximum size maxID
        ' and load up a list of all objects found in the xref table(s).
        ' Most importantly, the CONTENTS(streams) objects have to map
        ' back to their parent PAGE object.
        PDFwrite_RES_Array = New PDFResource(Math.Max(maxID, 0) - 1) {}
        ' The loop bound is the smallest of maxID and the three xref array lengths. This keeps
        ' every index inside all four arrays, even when the xref data is shorter than maxID.
        Dim objLimit As Integer = Math.Min(maxID, Math.Min(objID.Length, Math.Min(objGen.Length, objOffset.Length)))
        Dim pageOffsetLimit As Integer = Math.Min(pagesCount, pageOffsetArray.Length)
        For i As Integer = 0 To objLimit - 1
            ' Entries with ID 0 are skipped. The page tree root is also left out of the resource
            ' table. Kept entries are packed from index 0 using PDFwrite_RES_Count as the write
            ' position.
            If objID(i) <> 0 Then
                If objID(i) <> pagesID Then
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = existingPDFfileName
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = objID(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = objGen(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = objOffset(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resType = ""
                    For p As Integer = 0 To pageOffsetLimit - 1
                        ' An object counts as a page when its byte offset equals one from the page
                        ' offset list. For example, an object at offset 1500 that also appears in
                        ' pageOffsetArray gets resType "/Page". Any other object keeps an empty
                        ' type.
                        If pageOffsetArray(p) = objOffset(i) Then
                            ' need to mark each of the page object in the RES array with the dict type
                            PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Page"
                            Exit For
                        End If
                    Next
                    PDFwrite_RES_Count += 1
                End If
            End If
        Next

        PDFwrite_RES_Count = maxID - 1

        ' Now set up the PageResArray so the page list in the new document
        ' will include previously existing pages and new pages.
        Dim pageLimit As Integer = Math.Min(retPageCount, Math.Min(retPageIDs.Length, retPageGens.Length))
        PDFwrite_PageResArray = New pdfResourceIDMap(Math.Max(pageLimit, 0) - 1) {}
        For i As Integer = 0 To pageLimit - 1
            ' Existing pages are keyed by their zero-based position as text. For example, the
            ' third page gets identifier "2" and resPageNumber 2, so new pages can be added after
            ' them in order.
            PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = retPageGens(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = retPageIDs(i)
            ' The i-th page-tree entry is paired by position with the i-th page offset. If fewer
            ' offsets were found, the offset is left at its default of 0.
            If i < pageOffsetArray.Length Then
                PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = pageOffsetArray(i)
            End If
            PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = ""
            PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = i

            PDFwrite_PageResCount += 1
        Next

        Return True
    End Function


    ''' <summary>
    ''' An empty or blank name never reaches Dir and returns False. The hidden, system, read-only
    ''' and archive flags let such files be found too.
    ''' </summary>
    Private Function PDFfile_FileExists(ByVal pdfFileName As String) As Boolean
        Dim tStr As String = ""
        ' With errors suppressed, a malformed path that makes Dir throw leaves tStr empty, so the
        ' function reports False instead of raising.
        On Error Resume Next
        If Trim(pdfFileName) <> "" Then
            tStr = Dir(pdfFileName, vbHidden Or vbSystem Or vbReadOnly Or vbArchive)
        End If
        Return (Len(tStr) > 0)
    End Function

    Public Function PDFfile_GetVersion(ByVal pdfFileName As String) As String
        Dim fNumPDFread As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fNumPDFread)

        ' Only the first 512 characters are probed. A version marker that starts later in the file
        ' is not found, and the result is an empty string.
        Dim probeStrF As String = New String(Chr(0), 512)
        FileNum_Binary_GetString(fNumPDFread, 1, -1, probeStrF)
        Dim versIndex As Integer = InStr(1, probeStrF, "%PDF-")
        Dim versStr As String
        If versIndex > 0 Then
            ' InStr is 1-based. Adding 5 skips "%PDF-" itself. For example, a marker at position 1
            ' yields 6, which is the position of the version digits handed to PDFfile_ReadItem.
            versIndex += 5
            versStr = PDFfile_ReadItem(pdfFileName, versIndex, fNumPDFread)
        Else
            versStr = ""
        End If

        FileNum_Close(fNumPDFread)

        Return versStr
    End Function

    Public Function PDFfile_IsPDFcomplete(ByVal pdfFileName As String) As Boolean
        Dim fNumPDFread As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fNumPDFread)

        Dim probeStr As String = New String(Chr(0), 512)
        ' The marker must lie within the first 512 characters. The xref offset is only searched
        ' for when it is found, which avoids scanning non-PDF files.
        FileNum_Binary_GetString(fNumPDFread, 1, -1, probeStr)

        Dim versIndex As Integer
        Dim xrefStartOffset As Integer = -1
        versIndex = InStr(1, probeStr, "%PDF-")
        If versIndex > 0 Then
            xrefStartOffset = PDFread_GetXrefOffset(pdfFileName, fNumPDFread)
        End If

        FileNum_Close(fNumPDFread)

        ' Both conditions must hold. A file with the marker but an xref offset of 0 or -1 is
        ' treated as incomplete and returns False.
        If versIndex > 0 And xrefStartOffset > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ' return TRUE/FALSE and list of image IDs
    Public Function PDFwrite_GetCurrentPageImages(ByVal odfFileName As String,
                                                  ByRef pgImageIDs() As String,
                                                  ByRef pgImageCount As Integer) As Boolean
        ' With no image XObjects on the current page, a one-element array is still returned, but
        ' with a count of 0. Callers must rely on the count, not the array length.
        If PDFwrite_PageXobjCount < 1 Then
            ReDim pgImageIDs(0)
            pgImageCount = 0
            Return True
        End If
        ' The names are copied out of PDFwrite_PageXobjs into the caller's array. The returned
        ' list covers only XObjects registered for the page currently being written.
        ReDim pgImageIDs(PDFwrite_PageXobjCount - 1)
        pgImageCount = PDFwrite_PageXobjCount
        For i As Integer = 0 To PDFwrite_PageXobjCount - 1
            pgImageIDs(i) = PDFwrite_PageXobjs(i)
        Next
        Return True
    End Function

    ' return TRUE/FALSE and the page's bounding box geometry/dimension information
    Public Function PDFwrite_GetPageDimensions(ByVal pdfFileName As String,
                                               ByVal pgNumber As Integer,
                                               ByRef mboxLeft As Double,
                                               ByRef mboxBottom As Double,
                                               ByRef mboxRight As Double,
                                               ByRef mboxTop As Double,
                                               ByRef mboxRotation As Double,
                                               Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fileNum As Long = -1
        ' The page is found by its zero-based resPageNumber, and the page object's byte offset is
        ' taken from it. If no entry matches, the offset stays -1 and the lookups below return
        ' empty values.
        For i As Integer = 0 To PDFwrite_PageResCount - 1
            If PDFwrite_PageResArray(i).resPageNumber = pgNumber Then
                fileNum = PDFwrite_PageResArray(i).resObjOffset
                Exit For
            End If
        Next
        ' Both reference following and parent searching are enabled. A box stored as an indirect
        ' object or inherited from a /Pages ancestor is therefore still found.
        Dim mboxValue As String = PDFwrite_GetResourceItemValue(pdfFileName, fileNum, "/MediaBox", openFileNumber, True, True)
        Dim cboxValue As String = PDFwrite_GetResourceItemValue(pdfFileName, fileNum, "/CropBox", openFileNumber, True, True)
        Dim rotValue As String = PDFwrite_GetResourceItemValue(pdfFileName, fileNum, "/Rotate", openFileNumber, True, True)
        ' clean up the array characters
        mboxValue = Replace(mboxValue, "[", "")
        mboxValue = Replace(mboxValue, "]", "")
        ' Get the individual array values
        mboxValue = Trim(mboxValue)
        Dim uB As Integer = -1
        ' For example, "[0 0 612 792]" loses its brackets and splits into four parts, which become
        ' left 0, bottom 0, right 612 and top 792.
        Dim tArr() As String = Split(mboxValue, " ")
        On Error Resume Next
        uB = UBound(tArr)
        On Error GoTo 0
        ' At least four parts are required. With fewer, the four box outputs keep whatever values
        ' the caller passed in.
        If uB > 2 Then
            mboxLeft = Val(tArr(0))
            mboxBottom = Val(tArr(1))
            mboxRight = Val(tArr(2))
            mboxTop = Val(tArr(3))
        End If
        ' Val of an empty or missing /Rotate value gives 0, so unrotated pages report 0.
        mboxRotation = Val(rotValue)
        Return mboxValue <> ""
    End Function

    ' return the value of an entry of an object already written to the pdf being written
    ' (objects are located through the write-side table, PDFwrite_FindResource)
    '  followReferences: a reference value ("ID_GEN_R") is replaced by the value of that object
    '  searchParents: an entry missing from the object is looked for up its /Parent chain
    Private Function PDFwrite_GetResourceItemValue(ByVal pdfFileName As String,
                                                   ByVal pdfResourceOffset As Long,
                                                   ByVal itemName As String,
                                                   Optional ByVal openFileNumber As Long = -1,
                                                   Optional ByVal followReferences As Boolean = False,
                                                   Optional ByVal searchParents As Boolean = False) As String
        ' The item is first read directly from the object at the given offset. The loop below runs
        ' only when that comes back empty and parent searching was requested.
        Dim retVal As String = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, itemName, openFileNumber)
        Dim refStr As String
        Dim refID As Integer, refGen As Integer

        Do While retVal = "" And searchParents
            ' References are read in the form "ID_GEN_R", for example "7_0_R". Anything not ending
            ' in "_R" ends the climb up the tree.
            refStr = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/Parent", openFileNumber)
            If Right(refStr, 2) <> "_R" Then Exit Do
            ' Val stops at the first underscore, so "7_0_R" gives ID 7. Mid after that underscore
            ' leaves "0_R", whose Val gives generation 0.
            refID = CInt(Val(refStr))
            refGen = CInt(Val(Mid(refStr, InStr(1, refStr, "_") + 1)))
            pdfResourceOffset = PDFwrite_FindResource(pdfFileName, refID, refGen, openFileNumber).resOffset
            ' An offset below 1 means the parent was not found in the write-side table. The search
            ' stops, and the result stays empty.
            If pdfResourceOffset < 1 Then Exit Do
            retVal = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, itemName, openFileNumber)
        Loop

        ' When the final value is itself a reference, the whole value of the referenced object is
        ' returned instead of the reference text. If that object cannot be located, the reference
        ' text is returned unchanged.
        If followReferences And Right(retVal, 2) = "_R" Then
            refID = CInt(Val(retVal))
            refGen = CInt(Val(Mid(retVal, InStr(1, retVal, "_") + 1)))
            Dim refOffset As Long = PDFwrite_FindResource(pdfFileName, refID, refGen, openFileNumber).resOffset
            If refOffset > 0 Then retVal = PDFread_GetResourceValue(pdfFileName, refOffset, openFileNumber)
        End If

        Return retVal
    End Function

    Private Function PDFread_GetNamesArray(ByVal pdfFileName As String, ByVal namesOffset As Long, ByRef namesIDs() As Integer, ByRef namesGens() As Integer, ByRef namesStrings() As String, ByRef namesCount As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        ' The outputs are reset to one-element arrays with a count of 0. The recursive helper
        ' grows them from there and always appends at namesCount.
        namesCount = 0
        namesIDs = New Integer(0) {}
        namesGens = New Integer(0) {}
        namesStrings = New String(0) {}
        Dim retBool As Boolean = PDFread_GetNamesArray_Pvt(pdfFileName, namesOffset, namesIDs, namesGens, namesStrings, namesCount, -1)
        Return retBool
    End Function

    Private Function PDFread_GetNamesArray_Pvt(ByVal pdfFileName As String, ByVal namesOffset As Long, ByRef namesIDs() As Integer, ByRef namesGens() As Integer, ByRef namesStrings() As String, ByRef namesCount As Integer, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim tStrings() As String = New String(0) {}
        Dim tIDs() As Integer = New Integer(0) {}
        Dim tGens() As Integer = New Integer(0) {}
        Dim uB As Integer


        ' uB receives the number of /Kids references, not an upper bound. It is 0 when the node
        ' has no kids.
        Dim retBool As Boolean = PDFread_GetResourceItemValue_RefArray(pdfFileName, namesOffset, "/Kids", tIDs, tGens, uB)


        ' Any node with at least one kid is treated as an intermediate node. Each kid that
        ' resolves to an offset is walked recursively, and all of them add to the same output
        ' arrays.
        If uB <> 0 Then
            ' more than 1 sub tree; recursively process each one
            For i As Integer = 0 To uB - 1
                Dim subTreeOffset As Long = PDFread_GetResourceOffset(pdfFileName, tIDs(i), tGens(i))
                If subTreeOffset <> -1 Then
                    PDFread_GetNamesArray_Pvt(pdfFileName, subTreeOffset, namesIDs, namesGens, namesStrings, namesCount, openFileNumber)
                End If
            Next
        Else
            ' If no KIDS, might be single tree. Try reading `Names`
            retBool = PDFread_GetNamestreeNames(pdfFileName, namesOffset, tStrings, tIDs, tGens, uB)
            If uB > 0 Then
                ' We have access to an array; This is the end of the recursion goes here
                ReDim Preserve namesStrings(namesCount + uB - 1)
                ReDim Preserve namesIDs(namesCount + uB - 1)
                ReDim Preserve namesGens(namesCount + uB - 1)

                For i As Integer = 0 To uB - 1
                    namesStrings(namesCount) = tStrings(i)
                    namesIDs(namesCount) = tIDs(i)
                    namesGens(namesCount) = tGens(i)
                    namesCount += 1
                Next
            Else
                ' neither case happened, try `Pages`.  Single tree base case
                PDFread_GetResourceItemValue_RefArray(pdfFileName, namesOffset, "/Pages", tIDs, tGens, uB)
                If uB = 1 Then
                    ' the tree is on the first element of the (1) array in Pages
                    Dim treeOffset As Long = PDFread_GetResourceOffset(pdfFileName, tIDs(0), tGens(0))
                    PDFread_GetNamesArray_Pvt(pdfFileName, treeOffset, namesIDs, namesGens, namesStrings, namesCount, openFileNumber)
                End If
            End If
        End If


        ' True is returned whatever the individual reads produced. Callers have to check
        ' namesCount to know whether anything was found.
        Return True
    End Function

    ' retrieves objID and objGEN from an objRef string formatted like:   123 34 R
    Private Function PDF_GetObjectInfoFromObjRefString(ByVal objRefString As String, ByRef objID As Integer, ByRef objGen As Integer) As Boolean
        ' The outputs are zeroed first. Any string that fails to parse therefore returns False
        ' with ID and generation both 0.
        objRefString = Trim(objRefString)
        objID = 0
        objGen = 0

        Dim objIDendpos As Integer = InStr(1, objRefString, " ")
        If objIDendpos > 1 Then
            ' A second space is required, so "123 34" with no trailing token fails.
            Dim objGENendPos As Integer = InStr(objIDendpos + 1, objRefString, " ")
            If objGENendPos <> 0 Then
                ' For "123 34 R", the first space is at 4 and the second at 7. Left(...,4) gives
                ' "123 ", which is ID 123. Mid from 5 for 3 characters gives "34 ", which is
                ' generation 34.
                If Val(Left(objRefString, objIDendpos)) > 0 Then
                    objID = CInt(Val(Left(objRefString, objIDendpos)))
                    objGen = CInt(Val(Mid(objRefString, objIDendpos + 1, objGENendPos - objIDendpos)))
                End If
            End If
        End If

        ' An ID of 0 or a negative ID is treated as not parsed.
        Return (objID > 0)
    End Function

    ' -----------------------------------------------------
    ' CMap-ToUnicode functions
    ' -----------------------------------------------------

    Public Function PDF_BuildToUnicodeString_ANSI(ByVal objID As Integer,
                                                  Optional ByVal fontFirstCharVal As Integer = 0,
                                                  Optional ByVal fontLastCharVal As Integer = 255,
                                                  Optional ByVal useCompression As Boolean = True) As String
        ' this creates a CMAPBYTESTRING for a non-embedded,
        ' (presumably) two-byte font that will map 0-255 
        ' to itself

        Dim strB As New StringBuilder
        ' The CMap declares a single one-byte code space from 00 to FF. Every source code below is
        ' written as two hex digits.
        strB.Append("/CIDInit /ProcSet findresource begin" & vbLf)
        strB.Append("12 dict begin" & vbLf)
        strB.Append("begincmap" & vbLf)
        strB.Append("/CIDSystemInfo" & vbLf)
        strB.Append("<< /Registry (PrileRoA2A)" & vbLf)
        strB.Append("/Ordering (PrileRoA2A)" & vbLf)
        strB.Append("/Supplement 0" & vbLf)
        strB.Append(">> def" & vbLf)
        strB.Append("/CMapName /PrileRoA2A def" & vbLf)
        strB.Append("/CMapType 2 def" & vbLf)
        strB.Append("1 begincodespacerange" & vbLf)
        strB.Append("<00> <FF>" & vbLf)
        strB.Append("endcodespacerange" & vbLf)

        Dim arrLen As Integer = 0
        Dim i As Integer
        Dim i2 As Integer

        ' [32,64)
        strB.Append("32 beginbfchar" & vbLf)
        For i = 32 To 63
            i2 = i
            ' The source code is padded to two hex digits and the target to four. For example, 65
            ' is written as "<41> <0041>", which maps each code to the Unicode value with the same
            ' number.
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)

        ' [64,164)
        strB.Append("100 beginbfchar" & vbLf)
        For i = 64 To 163
            i2 = i
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)

        ' [164,256)
        strB.Append("92 beginbfchar" & vbLf)
        For i = 164 To 255
            i2 = i
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)


        strB.Append("endcmap" & vbLf)
        strB.Append("CMapName currentdict /CMap defineresource pop" & vbLf)

        strB.Append("end" & vbLf)
        strB.Append("end" & vbLf)


        ' The length of the uncompressed text is captured before any stream wrapper is added. This
        ' is the /Length written in the uncompressed branch.
        Dim streamLen As Integer = strB.Length
        Dim retStr As String = ""
        If useCompression Then
            ' create Length String
            Dim newLen As String = ""
            Dim compressFilters As String
            ' newLen receives the encoded stream data, not a number. The function's return value
            ' is the filter text for the dictionary, and the character count of newLen becomes
            ' /Length.
            compressFilters = PDF_GetBestDataCompressionFilter_String(strB.ToString, newLen, 12, False)


            retStr = objID & " 0 obj" & vbLf &
                "<<" & compressFilters &
                "/Length " & newLen.Length &
                ">>stream" & vbLf &
                newLen
            retStr &= vbLf & "endstream" & vbLf
            retStr &= "endobj" & vbLf
        Else
            ' Here the stream terminators are appended after the length was measured, so /Length
            ' still covers only the CMap text.
            strB.Append(vbLf & "endstream" & vbLf)
            strB.Append("endobj" & vbLf)
            retStr = objID & " 0 obj" &
                vbLf & "<</Length " & streamLen & ">>" &
                "stream" & vbLf &
                strB.ToString
        End If

        Return retStr


    End Function

    ''' <summary>
    ''' The structure is the same as the ANSI builder. The only difference is that each target value
    ''' comes from afpTable_EBC2ASC instead of the code itself.
    ''' </summary>
    Public Function PDF_BuildToUnicodeString_EBCDIC(ByVal objID As Integer,
                                                    Optional ByVal fontFirstCharVal As Integer = 0,
                                                    Optional ByVal fontLastCharVal As Integer = 255,
                                                    Optional ByVal useCompression As Boolean = True) As String
        ' this creates a CMAPBYTESTRING for a non-embedded,
        ' (presumably) two-byte font that will use EBCDIC2ASCII
        ' 8-bit encoding

        Dim strB As New StringBuilder
        strB.Append("/CIDInit /ProcSet findresource begin" & vbLf)
        strB.Append("12 dict begin" & vbLf)
        strB.Append("begincmap" & vbLf)
        strB.Append("/CIDSystemInfo" & vbLf)
        strB.Append("<< /Registry (PrileRoE2A)" & vbLf)
        strB.Append("/Ordering (PrileRoE2A)" & vbLf)
        strB.Append("/Supplement 0" & vbLf)
        strB.Append(">> def" & vbLf)
        strB.Append("/CMapName /PrileRoE2A def" & vbLf)
        strB.Append("/CMapType 2 def" & vbLf)
        strB.Append("1 begincodespacerange" & vbLf)
        strB.Append("<00> <FF>" & vbLf)
        strB.Append("endcodespacerange" & vbLf)

        Dim arrLen As Integer = 0
        Dim i As Integer
        Dim i2 As Integer

        ' [32,64)
        strB.Append("32 beginbfchar" & vbLf)
        For i = 32 To 63
            ' afpTable_EBC2ASC must already hold at least 256 entries. Otherwise indexing any code
            ' from 32 to 255 fails.
            i2 = afpTable_EBC2ASC(i)
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)

        ' [64,164)
        strB.Append("100 beginbfchar" & vbLf)
        For i = 64 To 163
            i2 = afpTable_EBC2ASC(i)
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)

        ' [164,256)
        strB.Append("92 beginbfchar" & vbLf)
        For i = 164 To 255
            i2 = afpTable_EBC2ASC(i)
            strB.Append("<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf)
        Next
        strB.Append("endbfchar" & vbLf)


        strB.Append("endcmap" & vbLf)
        strB.Append("CMapName currentdict /CMap defineresource pop" & vbLf)

        strB.Append("end" & vbLf)
        strB.Append("end" & vbLf)


        ' As in the ANSI builder, this length is taken before the endstream and endobj text is
        ' appended in the uncompressed branch.
        Dim streamLen As Integer = strB.Length
        Dim retStr As String = ""
        If useCompression Then
            ' create Length String
            Dim newLen As String = ""
            Dim compressFilters As String
            compressFilters = PDF_GetBestDataCompressionFilter_String(strB.ToString, newLen, 12, False)


            retStr = objID & " 0 obj" & vbLf &
                "<<" & compressFilters &
                "/Length " & newLen.Length &
                ">>stream" & vbLf &
                newLen
            retStr &= vbLf & "endstream" & vbLf
            retStr &= "endobj" & vbLf
        Else
            strB.Append(vbLf & "endstream" & vbLf)
            strB.Append("endobj" & vbLf)
            retStr = objID & " 0 obj" &
                vbLf & "<</Length " & streamLen & ">>" &
                "stream" & vbLf &
                strB.ToString
        End If

        Return retStr


    End Function

    ''' <summary>
    ''' This produces the same object text as PDF_BuildToUnicodeString_EBCDIC, but builds it by
    ''' repeated string concatenation instead of a StringBuilder.
    ''' </summary>
    Public Function PDF_BuildToUnicodeString_EBCDIC_OLD(ByVal objID As Integer,
                                                    Optional ByVal fontFirstCharVal As Integer = 0,
                                                    Optional ByVal fontLastCharVal As Integer = 255,
                                                    Optional ByVal useCompression As Boolean = True) As String
        ' this creates a CMAPBYTESTRING for a non-embedded,
        ' (presumably) two-byte font that will use EBCDIC2ASCII
        ' 8-bit encoding

        Dim retStr As String = ""
        retStr &= "/CIDInit /ProcSet findresource begin" & vbLf
        retStr &= "12 dict begin" & vbLf
        retStr &= "begincmap" & vbLf
        retStr &= "/CIDSystemInfo" & vbLf
        retStr &= "<< /Registry (PrileRoE2A)" & vbLf
        retStr &= "/Ordering (PrileRoE2A)" & vbLf
        retStr &= "/Supplement 0" & vbLf
        retStr &= ">> def" & vbLf
        retStr &= "/CMapName /PrileRoE2A def" & vbLf
        retStr &= "/CMapType 2 def" & vbLf
        retStr &= "1 begincodespacerange" & vbLf
        retStr &= "<00> <FF>" & vbLf
        retStr &= "endcodespacerange" & vbLf


        Dim arrLen As Integer = 0
        Dim i As Integer
        Dim i2 As Integer

        ' [32,64)
        retStr &= "32 beginbfchar" & vbLf
        For i = 32 To 63
            i2 = afpTable_EBC2ASC(i)
            retStr &= "<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf
        Next
        retStr &= "endbfchar" & vbLf

        ' 100 [64,164)
        retStr &= "100 beginbfchar" & vbLf
        For i = 64 To 163
            i2 = afpTable_EBC2ASC(i)
            retStr &= "<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf
        Next
        retStr &= "endbfchar" & vbLf

        ' [164,256)
        retStr &= "92 beginbfchar" & vbLf
        For i = 164 To 255
            i2 = afpTable_EBC2ASC(i)
            retStr &= "<" & Right("000" & Hex(i), 2) & "> <" & Right("000" & Hex(i2), 4) & ">" & vbLf
        Next
        retStr &= "endbfchar" & vbLf


        retStr &= "endcmap" & vbLf
        retStr &= "CMapName currentdict /CMap defineresource pop" & vbLf

        retStr &= "end" & vbLf
        retStr &= "end" & vbLf


        ' The CMap length is recorded before the terminators are added. The uncompressed /Length
        ' therefore excludes "endstream" and "endobj".
        Dim arrLenCompressedString As Integer = retStr.Length
        If useCompression Then
            ' create Length String
            Dim newLen As String = ""
            Dim compressFilters As String
            compressFilters = PDF_GetBestDataCompressionFilter_String(retStr, newLen, 12, False)


            retStr = objID & " 0 obj" & vbLf &
                "<<" & compressFilters &
                "/Length " & newLen.Length &
                ">>stream" & vbLf &
                newLen

            retStr &= vbLf & "endstream" & vbLf
            retStr &= "endobj" & vbLf
        Else
            ' The terminators are appended first and the object header is put in front afterwards.
            ' The final text is header, CMap, endstream, endobj, in that order.
            retStr &= vbLf & "endstream" & vbLf
            retStr &= "endobj" & vbLf

            retStr = objID & " 0 obj" & vbLf &
                "<</Length " & arrLenCompressedString & ">>" &
                "stream" & vbLf & retStr


        End If

        Return retStr


    End Function

    Private Sub PDF_Color_Long_2_RGB(ByVal aColor As Integer, ByRef redValue As Integer, ByRef greenValue As Integer, ByRef blueValue As Integer)
        ' for a standard VBLong RGB color, decompose to RED, GREEN, BLUE
        Dim iBytes(3) As Byte
        ' On a little-endian machine the lowest byte is red. For example, &H0080FF splits into red
        ' 255, green 128 and blue 0, and the highest byte is ignored.
        iBytes = BitConverter.GetBytes(aColor)
        redValue = iBytes(0)
        greenValue = iBytes(1)
        blueValue = iBytes(2)
    End Sub

    Public Sub PDF_Color_RGB_2_CMYK100(ByVal inpR As Integer,
                                       ByVal inpG As Integer,
                                       ByVal inpB As Integer,
                                       ByRef retC As Double, ' PDF style color components are all in 0->100%
                                       ByRef retM As Double, ' ditto
                                       ByRef retY As Double, ' ditto
                                       ByRef retK As Double) ' ditto

        ' Convert from a 0->255 style color model to a 0->100% style color
        ' model (for the four CMYK components).
        retC = 1 - inpR / 255
        retM = 1 - inpG / 255
        retY = 1 - inpB / 255
        retK = 1
        If retC < retK Then retK = retC
        If retM < retK Then retK = retM
        If retY < retK Then retK = retY

        ' Pure black gives K = 1, and dividing by 1 - K would then be division by zero, so C, M
        ' and Y are set to 0 directly.
        If retK >= 1 Then
            retC = 0
            retM = 0
            retY = 0
        Else
            ' For example, red (255,0,0) gives C=0 and M=Y=1 with K=0, which becomes C 0, M 100, Y
            ' 100, K 0. C, M and Y are rounded to whole numbers here, but K is not.
            retC = CInt((retC - retK) / (1 - retK) * 100)
            retM = CInt((retM - retK) / (1 - retK) * 100)
            retY = CInt((retY - retK) / (1 - retK) * 100)
        End If

        retK = retK * 100

        If retC > 100 Then retC = 100
        If retM > 100 Then retM = 100
        If retY > 100 Then retY = 100
        If retK > 100 Then retK = 100

        If retC < 0 Then retC = 0
        If retM < 0 Then retM = 0
        If retY < 0 Then retY = 0
        If retK < 0 Then retK = 0


        ' avoid pure K text on pdf due to the auto-rip problem of removing
        ' underlying CMY data for text and lines.
        If retK > 0 Then
            ' When only K remains, part of it is spread into the other channels. For example, gray
            ' (128,128,128) gives K of about 49.8, which becomes C 19.92, M 14.94 and Y 14.94.
            ' Black (0,0,0) becomes C 40, M 30, Y 30, K 100.
            If retC = 0 AndAlso retM = 0 AndAlso retY = 0 Then
                retC = retK * 0.4
                retM = retK * 0.3
                retY = retK * 0.3
            End If
        End If
    End Sub


    Private Function PDFwrite_CachedPageContent_GetPageIndex_ByContentsID(ByVal contentsID As Integer) As Integer
        For j As Integer = 0 To PDFwrite_PageResCount - 1
            For i As Integer = 0 To PDFwrite_PageResArray(j).resRequirementCount - 1
                ' Each page's requirement list is searched for the text "<id> 0 R", so generation
                ' 0 is assumed. For example, contents ID 42 matches "42 0 R". The zero-based page
                ' index is returned, or -1 when no page uses it.
                If PDFwrite_PageResArray(j).resRequirements(i).resIdentifier = contentsID & " 0 R" Then
                    Return j
                End If
            Next
        Next
        Return -1
    End Function

    Private Sub PDFwrite_CachedPageContent_FindContent(ByVal pgStreamBytes() As Byte,
                                                  ByVal pgStreamLength As Integer,
                                                  ByRef retObjID As Integer,
                                                  ByRef retObjGen As Integer,
                                                  ByRef retObjOffset As Long,
                                                  ByRef retResourcesID As Integer,
                                                  ByRef retAnnotsID As Integer)
        ' All outputs are zeroed first, so a returned ID of 0 means no cached stream matched.
        retObjID = 0
        retObjGen = 0
        retObjOffset = 0
        retResourcesID = 0
        retAnnotsID = 0

        ' A cache shorter than the configured size is grown to that size before the scan, so every
        ' slot index used below exists.
        If PDFwrite_PageContentCache.Length < PDFwrite_MaxPageContentsCached Then ReDim PDFwrite_PageContentCache(PDFwrite_MaxPageContentsCached - 1)
        ' The scan runs from the highest slot down. New entries are inserted at slot 0 by
        ' AddPageContent, so the oldest matching copy is the one taken.
        For i As Integer = PDFwrite_MaxPageContentsCached - 1 To 0 Step -1
            If PDFwrite_PageContentCache(i).streamLength > 0 Then
                ' Comparing lengths first skips the byte-by-byte comparison for most entries. Only
                ' streams of equal length and equal bytes count as a match.
                If PDFwrite_PageContentCache(i).streamLength = pgStreamLength Then
                    If modDC.ArrayB_Compare(pgStreamBytes, PDFwrite_PageContentCache(i).streamBytes) Then
                        retObjID = PDFwrite_PageContentCache(i).contentObjID
                        retObjGen = PDFwrite_PageContentCache(i).contentObjGen
                        retResourcesID = PDFwrite_PageContentCache(i).resourcesObjID
                        retAnnotsID = PDFwrite_PageContentCache(i).annotsObjID
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub

    Private Sub PDFwrite_CachedPageContent_AddPageContent(ByVal pgContentObjID As Integer,
                                                  ByVal pgContentObjOffset As Long,
                                                  ByRef pgStreamBytes() As Byte,
                                                  ByVal pgStreamLength As Integer,
                                                  ByVal pgResourcesObjID As Integer,
                                                  ByVal pgAnnotsObjID As Integer)
        ' stores the pgContent if possible. The writer tries to write the current page's content object to
        ' a smaller disk footprint when the previous page's content object is identical

        If (PDFwrite_PageContentCache.Length >= PDFwrite_MaxPageContentsCached) Then
            ' Slot 15 is treated as the last slot. Once it is occupied, new content is no longer
            ' stored and the cache stays as it is.
            If (PDFwrite_PageContentCache(15).streamLength > 0) Then
                Return
            End If
        End If
        Dim tArr(PDFwrite_MaxPageContentsCached - 1) As PDFwrite_CachedContentInfo
        tArr(0).contentOffset = pgContentObjOffset
        ' The array reference is stored, not a copy. The caller must not change those bytes
        ' afterwards, or later comparisons would use the changed data.
        tArr(0).streamBytes = pgStreamBytes
        tArr(0).streamLength = pgStreamLength
        tArr(0).contentObjID = pgContentObjID
        tArr(0).contentObjGen = 0
        tArr(0).annotsObjID = pgAnnotsObjID
        tArr(0).resourcesObjID = pgResourcesObjID

        ' The existing entries move down one slot, from 0 to 14 into 1 to 15. This needs at least
        ' 15 existing entries and a configured size of at least 16, or Array.Copy throws.
        System.Array.Copy(PDFwrite_PageContentCache, 0, tArr, 1, 15)

        PDFwrite_PageContentCache = tArr
    End Sub

    Public Function PDF_GetBestImageCompressionFilter(ByRef imgRasterBytes() As Byte,
                                                      ByRef compressedBytes() As Byte,
                                                      ByVal imgWidth As Integer,
                                                      ByVal imgHeight As Integer,
                                                      ByVal imgDataBitDepth As Integer,
                                                      ByVal imgDataIsJPEG As Boolean,
                                                      ByVal returnInlineCode As Boolean) As String

        ' 1-bit images go to the bilevel path, which alone receives returnInlineCode. All other
        ' depths go to the gray or color path, which alone receives the JPEG flag.
        If imgDataBitDepth = 1 Then
            Return PDF_GetBestImageCompressionFilter_1bit(imgRasterBytes, compressedBytes, imgWidth, imgHeight, returnInlineCode)
        Else
            Return PDF_GetBestImageCompressionFilter_GrayOrColor(imgRasterBytes, compressedBytes, imgWidth, imgHeight, imgDataBitDepth, imgDataIsJPEG)
        End If
    End Function


End Class
