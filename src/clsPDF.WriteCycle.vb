Imports System.IO
Imports System.IO.Compression
Imports IxleNix.modZLIB
Imports IxleNix.modJPX
Imports IxleNix.modJPEG2000
Imports IxleNix.modJPEG
Imports IxleNix.modFileAPI
Imports IxleNix.modTypes
Imports IxleNix.modXPS
Imports IxleNix.modText
Imports System.Windows.Xps.Packaging

Partial Class clsPDF
    ''' <summary>
    ''' Set only by PDFwrite_CreateFile_InMemory, to the 1-based position just past the file header,
    ''' which is where the first object of an in-memory file begins.
    ''' </summary>
    Private PDFwrite_Linear_2_DictOffset As Long
    ''' <summary>
    ''' Reset to 0 by all three create routines, so an object number recorded for one file never
    ''' carries into the next.
    ''' </summary>
    Private PDFwrite_EbcdicToAscii_ToUnicodeOID As Integer
    Private PDFwrite_Type3touObjID As Integer

    ''' <summary>
    ''' Name of the file whose records PDFread_AddResToArray is collecting; a call for any other
    ''' file name (compared without case) empties the passed array first.
    ''' </summary>
    Private PDFread_RES_CurrentFN As String

    Private PDFwrite_PageContentCache() As PDFwrite_CachedContentInfo
    ''' <summary>
    ''' Object ID of the /Pages object: 1 for a new file, so PDFwrite_NextID starts at 2, or the
    ''' existing file's /Pages ID when continuing one. Every /Page written by PDFwrite_EndPage names
    ''' it as /Parent, and PDFwrite_CloseFile writes the object itself at the end.
    ''' </summary>
    Private PDFwrite_PagesID As Integer
    Private PDFwrite_PagesGen As Integer
    ''' <summary>
    ''' Set True by PDFwrite_EndPage once a page is added, and False again by each create routine.
    ''' </summary>
    Private PDFwrite_PagesModified As Boolean
    ''' <summary>
    ''' Taken from the compressPageStream argument of PDFwrite_BeginPage; PDFwrite_EndPage deflates
    ''' the finished stream when it is True.
    ''' </summary>
    Private PDFwrite_PageStreamCompress As Boolean
    Private PDFwrite_Type3cpCount As Integer
    ' Kept by PDFwrite_BeginPage for PDFwrite_EndPage: the page size in points and the ID of the
    ' page's content stream (its /Length object takes the next ID).
    Private PDFwrite_PageWidth As Integer
    Private PDFwrite_PageHeight As Integer
    Private PDFwrite_PageContentObjID As Integer

    'Page resources

    Private PDFwrite_NamesDict_IDs() As Integer
    ''' <summary>
    ''' Parallel to PDFwrite_NamesDict_IDs: index i of the IDs, Gens and Names arrays is one entry,
    ''' and PDFwrite_NamesDict_Count is how many are filled. They are emptied for a new file and
    ''' loaded through PDFread_GetNamesArray by PDFwrite_CreateFileFromExistingFile.
    ''' </summary>
    Private PDFwrite_NamesDict_Gens() As Integer
    Private PDFwrite_NamesDict_Names() As String
    Private PDFwrite_NamesDict_Count As Integer


    ''' <summary>
    ''' Walks the file's chain of cross-reference sections, starting at the 1-based xrefOffset and
    ''' following each /Prev, and appends every entry to the three parallel output arrays. A section
    ''' may be a cross-reference stream or a classic "xref" table, and one chain can hold both
    ''' kinds. Offsets are stored 1-based and highestObjID is the largest ID seen. The arrays are
    ''' trimmed to objCount on success; when the file cannot be opened, objCount is -1.
    ''' </summary>
    Public Function PDFread_GetXrefInfo(pdfFileName As String, xrefOffset As Long, ByRef objIDarray() As Integer, ByRef objGenArray() As Integer, ByRef objOffsetArray() As Long, ByRef objCount As Integer, ByRef highestObjID As Integer, ByRef firstXrefOffset As Long, Optional openFileNumber As Long = -1) As Boolean
        Dim pdfFileNum As Long
        ' The output arrays start with 5001 slots and grow by 5000 whenever objCount passes the
        ' upper bound; with no entries found they keep those 5001 slots, since the final trim runs
        ' only for a positive count.
        Dim objArraySize As Integer = 5000
        ReDim objIDarray(objArraySize) : ReDim objGenArray(objArraySize) : ReDim objOffsetArray(objArraySize) : objCount = 0 : highestObjID = 0 : firstXrefOffset = xrefOffset
        Dim lastXrefStartObjNum As Integer, sectionXrefCount As Integer, errorCounter As Integer = 0

        ' Only opening the file and reading its size are routed to gxiErr; errors after that are
        ' not.
        On Error GoTo gxiErr
        If openFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
        Dim fileSize As Long = FileNum_GetFileSize(pdfFileNum)
        On Error GoTo 0

        Dim xrefStreamOffset As Long = xrefOffset
        ' HashSet.Add returns False for an offset already read, so a /Prev that points back into
        ' the chain ends the walk instead of looping forever.
        Dim visitedXrefOffsets As New System.Collections.Generic.HashSet(Of Long)
        visitedXrefOffsets.Add(xrefStreamOffset)
nextxrefstream:
        ' Each pass starts again here with foundTrailer cleared. firstXrefOffset is overwritten on
        ' every pass, so after a chain from section A to section B it holds B's offset.
        firstXrefOffset = xrefStreamOffset : Dim foundTrailer As Boolean = False : Dim trailerOffset As Long : Dim lastPos As Long = xrefStreamOffset

        ' A classic table begins with the keyword "xref"; a cross-reference stream begins with the
        ' object number of its "N G obj" header, so any numeric first item is handled as a stream.
        Dim pdfItem As String = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
        If pdfItem <> "xref" And IsNumeric(pdfItem) Then
            ' The stream's dictionary entries are fetched as strings and handed, with the decoded
            ' stream data, to PDFread_GetXrefInfo_FromStreamBytes.
            Dim pdfSize As String = PDFread_GetResourceItemValue(pdfFileName, xrefStreamOffset, "/Size", pdfFileNum)
            Dim pdfIndex As String = PDFread_GetResourceItemValue(pdfFileName, xrefStreamOffset, "/Index", pdfFileNum)
            Dim pdfRoot As String = PDFread_GetResourceItemValue(pdfFileName, xrefStreamOffset, "/Root", pdfFileNum)
            Dim pdfWArray As String = PDFread_GetResourceItemValue(pdfFileName, xrefStreamOffset, "/W", pdfFileNum)
            Dim pdfPrevOffset As String = PDFread_GetResourceItemValue(pdfFileName, xrefStreamOffset, "/Prev", pdfFileNum)
            'Has a stream
            Dim xrefStreamBuff() As Byte = {0}
            PDFread_GetResourceStreamBytes_Decoded(pdfFileName, xrefStreamOffset, xrefStreamBuff, 0, pdfFileNum)
            Dim objIDarrayB(0) As Integer : Dim objGenArrayB(0) As Integer : Dim objOffsetArrayB(0) As Long
            Dim objTypeB(0) As Integer : Dim section2B(0) As Integer : Dim objCount2B As Integer
            Dim i3 As Integer, i2 As Integer
            PDFread_GetXrefInfo_FromStreamBytes(xrefStreamBuff, pdfSize, pdfIndex, pdfRoot, pdfWArray, objIDarrayB, objGenArrayB, objOffsetArrayB, objTypeB, section2B, objCount2B)
            ' Entries from this section are placed after those already collected, so a section
            ' read earlier in the chain lists its entries ahead of an older section's entries for
            ' the same ID.
            For i3 = 0 To objCount2B - 1
                If objCount > objArraySize Then
                    objArraySize += 5000 : ReDim Preserve objIDarray(objArraySize) : ReDim Preserve objGenArray(objArraySize) : ReDim Preserve objOffsetArray(objArraySize)
                End If
                objIDarray(objCount) = objIDarrayB(i3)
                objGenArray(objCount) = objGenArrayB(i3)
                objOffsetArray(objCount) = objOffsetArrayB(i3)
                If objIDarrayB(i3) > highestObjID Then highestObjID = objIDarrayB(i3)
                objCount += 1
            Next i3
            'Go to prev object and loop back
            If Val(pdfPrevOffset) > 0 Then
                ' /Prev holds a 0-based byte offset, and + 1 makes it the 1-based position this
                ' reader uses. Example: /Prev 1234 restarts at position 1235. A /Prev whose Val is
                ' not above 0 ends the chain.
                xrefStreamOffset = Val(pdfPrevOffset) + 1
                If visitedXrefOffsets.Add(xrefStreamOffset) Then GoTo nextxrefstream
            End If
            ' A file number passed in by the caller is left open.
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
            ' Trims each array to exactly objCount elements. Example: 37 entries leave an upper
            ' bound of 36.
            If objCount > 0 Then ReDim Preserve objIDarray(objCount - 1) : ReDim Preserve objGenArray(objCount - 1) : ReDim Preserve objOffsetArray(objCount - 1)
            Return True
        End If

        ' Classic table: each pass reads one subsection, a header "start count" followed by count
        ' entries of "offset generation n|f", until the trailer keyword is met.
        Do
            lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, -1)
            pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
            If pdfItem = "trailer" Then foundTrailer = True : Exit Do
            ' The header's first number is the ID of the subsection's first entry, and later
            ' entries take consecutive IDs. Example: "10 3" describes objects 10, 11 and 12.
            lastXrefStartObjNum = Val(pdfItem)
            lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, -1)
            pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
            sectionXrefCount = Val(PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum))
            Dim thisObjID As Integer
            thisObjID = lastXrefStartObjNum
            ' A "trailer" met where an offset or generation is expected ends the table early, so a
            ' count larger than the entries present stops at the keyword.
            For i2 = 0 To sectionXrefCount - 1
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True : Exit For
                ' Entry offsets are 0-based in the file; + 1 stores them 1-based. Example:
                ' "0000000017" becomes 18.
                Dim tempOffset As Integer = CInt(Val(pdfItem)) + 1
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True : Exit For
                Dim tempGen As Integer = CInt(Val(pdfItem))
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                Dim itemN As String = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)

                ' Only entries ending in n or f are stored. Any other third item is skipped, but
                ' thisObjID still advances, which keeps later IDs in step with their lines.
                If itemN = "n" Or itemN = "f" Then
                    If objCount > objArraySize Then
                        objArraySize += 5000 : ReDim Preserve objIDarray(objArraySize) : ReDim Preserve objGenArray(objArraySize) : ReDim Preserve objOffsetArray(objArraySize)
                    End If
                    objIDarray(objCount) = thisObjID
                    objGenArray(objCount) = tempGen
                    ' Free entries are stored with offset -1, except object 0, which keeps its
                    ' field plus one. Example: "0000000000 65535 f" for object 0 is stored with
                    ' offset 1 and generation 65535.
                    If itemN = "f" And thisObjID <> 0 Then objOffsetArray(objCount) = -1 Else objOffsetArray(objCount) = tempOffset
                    objCount += 1
                    If thisObjID > highestObjID Then highestObjID = thisObjID
                ElseIf StrComp(itemN, "trailer", CompareMethod.Binary) = 0 Then
                    foundTrailer = True : Exit For
                End If

                errorCounter += 1 : If errorCounter > 2000 Then errorCounter = 0
                thisObjID += 1
            Next i2
            ' When the entries ran out without meeting the keyword, the next item is checked for
            ' "trailer" directly.
            If foundTrailer = False Then
                trailerOffset = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                If trailerOffset > 0 Then
                    pdfItem = PDFfile_ReadItem(pdfFileName, trailerOffset, pdfFileNum)
                    If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True
                End If
            End If
            ' Scans item by item for /Prev, compared without case. The scan stops at a ">" item or
            ' when no further position is found.
            Do
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                If lastPos < 1 Then Exit Do
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "/prev", CompareMethod.Text) = 0 Then
                    lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                    pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                    Dim prevOffset As Integer = CInt(Val(pdfItem))
                    ' The 0-based /Prev value becomes a 1-based position. An unvisited section
                    ' restarts the walk at nextxrefstream; one already read ends it as if the
                    ' trailer were complete.
                    xrefStreamOffset = prevOffset + 1
                    If visitedXrefOffsets.Add(xrefStreamOffset) Then GoTo nextxrefstream
                    foundTrailer = True
                    Exit Do
                ElseIf StrComp(pdfItem, ">", CompareMethod.Binary) = 0 Then
                    Exit Do
                End If
            Loop
        Loop Until foundTrailer = True

        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        If objCount > 0 Then ReDim Preserve objIDarray(objCount - 1) : ReDim Preserve objGenArray(objCount - 1) : ReDim Preserve objOffsetArray(objCount - 1)
        ' True when a trailer ended the table; the arrays are trimmed first, as in the stream
        ' case.
        Return foundTrailer
gxiErr:
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        ' Failure leaves one-element arrays and objCount -1, which a caller can tell apart from a
        ' table with no entries.
        ReDim objIDarray(0) : ReDim objGenArray(0) : ReDim objOffsetArray(0) : objCount = -1
        Return False
    End Function

    ''' <summary>
    ''' Appends one object record to a caller-owned array for the reader. A call naming a different
    ''' file than PDFread_RES_CurrentFN, compared without case, erases the array first, so records
    ''' of two files are never mixed. Always returns True.
    ''' </summary>
    Private Function PDFread_AddResToArray(currentPDFfilename As String, ByRef pdfResourceArray() As PDFResource, ByRef pdfResourceCount As Integer, resID As Integer, ByRef resGen As Integer, resFileName As String, resOffset As Long, resObjType As String, Optional streamContainerObjID As Integer = 0, Optional streamContainerObjIndex As Integer = 0) As Boolean
        On Error Resume Next
        If StrComp(currentPDFfilename, PDFread_RES_CurrentFN, CompareMethod.Text) <> 0 Then Erase pdfResourceArray

        Dim maxNum As Integer = -1
        ' UBound on an erased array raises an error, which On Error Resume Next swallows and
        ' leaves maxNum at -1; that is how an empty array is detected and its count reset.
        maxNum = UBound(pdfResourceArray, 1)
        On Error GoTo 0
        If maxNum = -1 Then pdfResourceCount = 0 : PDFread_RES_CurrentFN = currentPDFfilename
        ' Space is added 2000 slots at a time. Example: an empty array's maxNum of -1 becomes
        ' 1999, and a full array with upper bound 1999 grows to 3999.
        If PDFread_RES_Count > maxNum Then maxNum += 2000 : ReDim Preserve pdfResourceArray(maxNum)
        If PDFread_RES_Count <= maxNum Then
            pdfResourceArray(PDFread_RES_Count).resFileName = resFileName
            pdfResourceArray(PDFread_RES_Count).resObjID = resID
            pdfResourceArray(PDFread_RES_Count).resObjGen = resGen
            pdfResourceArray(PDFread_RES_Count).resOffset = resOffset
            pdfResourceArray(PDFread_RES_Count).resType = resObjType
            pdfResourceArray(PDFread_RES_Count).streamContainerObjID = streamContainerObjID
            pdfResourceArray(PDFread_RES_Count).streamContainerObjIndex = streamContainerObjIndex
            pdfResourceCount += 1
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds the last "startxref" near the end of the file and returns the number after it as a
    ''' 1-based position, shifted by where the PDF starts inside its host file. Returns -1 when the
    ''' keyword or number is missing or the file cannot be opened. The result is narrowed to
    ''' Integer.
    ''' </summary>
    Public Function PDFread_GetXrefOffset(pdfFileName As String, Optional openFileNumber As Long = -1) As Integer
        Dim pdfFileNum As Long
        On Error GoTo gxoErr
        If openFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber

        Dim fileLength As Long = FileNum_GetFileSize(pdfFileNum)
        On Error GoTo 0
        Dim bufferLen As Integer, startPos As Long
        ' Only the last 2048 bytes are searched, or the whole file when it is smaller. Example: a
        ' 10,000-byte file is read from position 7953 to 10000.
        If fileLength > 2048 Then bufferLen = 2048 : startPos = fileLength - bufferLen + 1 Else bufferLen = fileLength : startPos = 1
        Dim pdfHeadString As String = Space(bufferLen)
        FileNum_Binary_GetString(pdfFileNum, startPos, -1, pdfHeadString)
        ' InStrRev finds the last occurrence, so in a file with incremental updates the newest
        ' startxref is used. The search ignores case.
        Dim xRefPos As Long = InStrRev(pdfHeadString, "startxref", -1, CompareMethod.Text)
        If xRefPos = 0 Then
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
            Return -1
        End If
        ' Converts the position in the buffer to a file position. Example: a hit at 100 in a
        ' buffer starting at 7953 is file position 8052.
        xRefPos = xRefPos + startPos - 1
        ' The next stop after the keyword is where the offset number begins; 0 means nothing
        ' follows it.
        Dim xRefItemPos As Long = PDFfile_FindNextStopPos(pdfFileName, xRefPos, pdfFileNum, -1)
        pdfHeadString = PDFfile_ReadItem(pdfFileName, xRefPos, pdfFileNum)
        If xRefItemPos = 0 Then
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
            Return -1
        End If
        Dim xRefItem As String = PDFfile_ReadItem(pdfFileName, xRefItemPos, pdfFileNum)
        ' startxref holds a 0-based offset; + 1 makes it 1-based like every other offset here.
        Dim xRef As Long = CInt(Val(xRefItem)) + 1

        'Adjust offset when PDF inside another file
        Dim adj As Long = PDFread_LoadFileResources_GetFileStartOffset(pdfFileNum)
        xRef += adj

        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        Return CInt(xRef)

gxoErr:
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        Return -1
    End Function

    ''' <summary>
    ''' Writes strComment as a PDF comment line at the end of the file; the leading line feed makes
    ''' "%" start a fresh line. A line break inside strComment would end the comment there and leave
    ''' the rest as file content.
    ''' </summary>
    Public Function PDFwrite_AddComment(pdfFileName As String, strComment As String, Optional openFileNumber As Long = -1) As Boolean
        Dim comm As String = vbLf & "%" & strComment & vbLf
        Return PDFwrite_WriteString(pdfFileName, comm, openFileNumber, -1)
    End Function
#Region "PDF Write"

    ''' <summary>
    ''' Starts a new PDF in an in-memory file of up to maxBytes bytes and returns its file number,
    ''' which later calls must receive as their open file number. The header carries a comment with
    ''' the current date and time. All per-file writer state is reset, with ID 1 kept for the /Pages
    ''' object and new objects starting at 2.
    ''' </summary>
    Public Function PDFwrite_CreateFile_InMemory(pdfFileName As String, Optional pdfVersion As String = "1.2", Optional maxBytes As UInt32 = 20000000) As Long
        PDFwrite_InitConstants()
        Dim fileHeader As String = PDF_BuildFileHeaderString(pdfVersion, True)
        fileHeader = fileHeader & "%-[" & DateString & " " & TimeString & "]-%" + vbLf
        pdfVersion = Trim(pdfVersion) : If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"

        Dim pdfFileNum As Long : Dim result As Boolean = FileNum_OpenBINARY_InMemory(pdfFileName, pdfFileNum, maxBytes)
        ' Offset 1 places the header at the very start of the file.
        PDFwrite_WriteString(pdfFileName, fileHeader, pdfFileNum, 1)
        Dim retPDFwriteMemFileNum As Long = pdfFileNum

        ' The header is one byte per character, so 1 + its length is the first position after it.
        PDFwrite_Linear_2_DictOffset = 1 + Len(fileHeader)
        PDFwrite_RES_CurrentFN = pdfFileName

        PDFwrite_PageStreamCompress = False : PDFwrite_PageStreamStartOffset = 0 : PDFwrite_FormStreamStartOffset = 0
        PDFwrite_PagesID = 1 : PDFwrite_PagesGen = 0 : PDFwrite_NextID = 2 : PDFwrite_PagesModified = False
        ReDim PDFwrite_NamesDict_IDs(0) : ReDim PDFwrite_NamesDict_Gens(0) : ReDim PDFwrite_NamesDict_Names(0) : PDFwrite_NamesDict_Count = 0
        PDFwrite_Type3cpObjID = 0 : ReDim PDFwrite_Type3cpIDs(0) : PDFwrite_Type3cpCount = 0 : PDFwrite_Type3encObjID = 0 : PDFwrite_Type3touObjID = 0
        ' Each table is reset to a single empty slot with a count of 0; the count, not the array
        ' size, says how many slots are in use.
        ReDim PDFwrite_RES_Array(0) : PDFwrite_RES_Count = 0
        ReDim PDFwrite_FontResArray(0) : PDFwrite_FontResCount = 0
        ReDim PDFwrite_ImageResArray(0) : PDFwrite_ImageResCount = 0
        ReDim PDFwrite_PageResArray(0) : PDFwrite_PageResCount = 0
        ReDim PDFwrite_PatternResArray(0) : PDFwrite_PatternResCount = 0
        ReDim PDFwrite_CSpaceResArray(0) : PDFwrite_CSpaceResCount = 0
        ReDim PDFwrite_GStateResArray(0) : PDFwrite_GStateResCount = 0
        ReDim PDFwrite_FuncResArray(0) : PDFwrite_FuncResCount = 0
        ReDim PDFwrite_PageProcs(0) : PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0) : PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0) : PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0) : PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageAnnots(0) : PDFwrite_PageAnnotCount = 0
        ReDim PDFwrite_PageContentCache(0)
        PDFwrite_EbcdicToAscii_ToUnicodeOID = 0

        Return retPDFwriteMemFileNum
    End Function

    ''' <summary>
    ''' Creates or overwrites pdfFileName with just the header and resets the writer state as the
    ''' in-memory variant does. Unlike that variant it returns the write result rather than a file
    ''' number, and a file it opened itself is closed again, so later calls reopen it by name unless
    ''' they are given a file number.
    ''' </summary>
    Public Function PDFwrite_CreateFile(pdfFileName As String, Optional pdfVersion As String = "1.2", Optional openFileNumber As Long = 0) As Boolean
        PDFwrite_InitConstants()
        Dim pdfFileNum As Long
        Dim fileHeader As String = PDF_BuildFileHeaderString(pdfVersion, True)
        fileHeader = fileHeader & "%-[" & DateString & " " & TimeString & "]-%" + vbLf
        pdfVersion = Trim(pdfVersion) : If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"

        On Error GoTo pcfErr
        If openFileNumber < 1 Then FileNum_OpenOUTPUT(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
        ' Truncating to zero first keeps an existing file's old bytes from remaining after the
        ' shorter header.
        FileNum_SetFileSize(pdfFileNum, 0)
        On Error GoTo 0
        Dim createResult As Boolean = PDFwrite_WriteString(pdfFileName, fileHeader, pdfFileNum, 1)
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)

        PDFwrite_RES_CurrentFN = pdfFileName

        PDFwrite_PageStreamCompress = False : PDFwrite_PageStreamStartOffset = 0 : PDFwrite_FormStreamStartOffset = 0
        PDFwrite_PagesID = 1 : PDFwrite_PagesGen = 0 : PDFwrite_NextID = 2 : PDFwrite_PagesModified = False
        ReDim PDFwrite_NamesDict_IDs(0) : ReDim PDFwrite_NamesDict_Gens(0) : ReDim PDFwrite_NamesDict_Names(0) : PDFwrite_NamesDict_Count = 0
        PDFwrite_Type3cpObjID = 0 : ReDim PDFwrite_Type3cpIDs(0) : PDFwrite_Type3cpCount = 0 : PDFwrite_Type3encObjID = 0 : PDFwrite_Type3touObjID = 0
        ReDim PDFwrite_RES_Array(0) : PDFwrite_RES_Count = 0
        ReDim PDFwrite_FontResArray(0) : PDFwrite_FontResCount = 0
        ReDim PDFwrite_ImageResArray(0) : PDFwrite_ImageResCount = 0
        ReDim PDFwrite_PageResArray(0) : PDFwrite_PageResCount = 0
        ReDim PDFwrite_PatternResArray(0) : PDFwrite_PatternResCount = 0
        ReDim PDFwrite_CSpaceResArray(0) : PDFwrite_CSpaceResCount = 0
        ReDim PDFwrite_GStateResArray(0) : PDFwrite_GStateResCount = 0
        ReDim PDFwrite_FuncResArray(0) : PDFwrite_FuncResCount = 0
        ReDim PDFwrite_PageProcs(0) : PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0) : PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0) : PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0) : PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageAnnots(0) : PDFwrite_PageAnnotCount = 0
        PDFwrite_EbcdicToAscii_ToUnicodeOID = 0
        ReDim PDFwrite_PageContentCache(0)

        Return createResult
pcfErr:
        FileNum_Close(pdfFileNum)
        Return False
    End Function

    ''' <summary>
    ''' One-time set-up for the writer. The writer uses the reader's helpers, so the reader's tables
    ''' are filled here; per-file state is reset by the Create/Append routines.
    ''' </summary>
    Private Sub PDFwrite_InitConstants()
        PDFread_InitConstants()
    End Sub

    ''' <summary>
    ''' "%PDF-x.y" on a line of its own (PDFfile_SetVersion overwrites it there), then optionally a
    ''' comment of four bytes above 127 that marks the file as binary. Every character is one byte.
    ''' </summary>
    Private Function PDF_BuildFileHeaderString(ByVal pdfVersion As String, Optional ByVal addBinaryMarker As Boolean = True) As String
        ' Versions that are not exactly three characters after trimming fall back to 1.4. Example:
        ' " 1.7 " gives "1.7", while "1.10" gives "1.4".
        pdfVersion = Trim(pdfVersion) : If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"
        Dim s As String = "%PDF-" & pdfVersion & vbLf
        If addBinaryMarker Then s = s & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf
        Return s
    End Function

    ''' <summary>
    ''' Writes strData at the 1-based fileOffset, or at the end of the file when fileOffset is below
    ''' 1 (every recorded object offset assumes appends at the end). A file number below 1 opens and
    ''' closes pdfFileName here; otherwise the caller's file number is used and left open.
    ''' </summary>
    Private Function PDFwrite_WriteString(ByVal pdfFileName As String, ByVal strData As String, Optional ByVal openFileNumber As Long = -1, Optional ByVal fileOffset As Long = -1) As Boolean
        Dim pdfFileNum As Long
        On Error GoTo pwsErr
        If openFileNumber < 1 Then FileNum_OpenBINARY(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
        ' Example: a 500-byte file is written from position 501.
        If fileOffset < 1 Then fileOffset = FileNum_GetFileSize(pdfFileNum) + 1
        PDFwrite_WriteString = FileNum_Binary_PutString(pdfFileNum, fileOffset, strData)
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        Exit Function
pwsErr:
        ' Closes only a file opened here, and only once a file number had been assigned.
        If openFileNumber < 1 And pdfFileNum > 0 Then FileNum_Close(pdfFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Appends the whole array at the end of the file. File numbers as in PDFwrite_WriteString.
    ''' </summary>
    Private Function PDFwrite_WriteBytes(ByVal pdfFileName As String, ByRef byteData() As Byte, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim pdfFileNum As Long
        On Error GoTo pwbErr
        If openFileNumber < 1 Then FileNum_OpenBINARY(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
        ' The bytes start at file size + 1, the same end-of-file rule as PDFwrite_WriteString.
        PDFwrite_WriteBytes = FileNum_Binary_PutBytes(pdfFileNum, FileNum_GetFileSize(pdfFileNum) + 1, byteData)
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        Exit Function
pwbErr:
        If openFileNumber < 1 And pdfFileNum > 0 Then FileNum_Close(pdfFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Appends numBytes of srcFileName, from its 1-based srcOffset, to the PDF, in chunks. A source
    ''' file number below 1 opens and closes srcFileName here.
    ''' </summary>
    Private Function PDFwrite_WriteBytesFromFile(ByVal pdfFileName As String, ByVal srcFileName As String, ByVal srcOffset As Long, ByVal numBytes As Long, Optional ByVal openFileNumber As Long = -1, Optional ByVal srcOpenFileNumber As Long = -1) As Boolean
        Dim srcFileNum As Long
        Dim chunkBytes() As Byte
        Dim chunkLen As Integer
        Dim result As Boolean = True
        On Error GoTo pwfErr
        If srcOpenFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(srcFileName, srcFileNum) Else srcFileNum = srcOpenFileNumber
        Do While numBytes > 0 And result
            ' Chunks of at most 1 MiB bound memory use. Example: 2,500,000 bytes are copied as
            ' 1,048,576, then 1,048,576, then 402,848.
            chunkLen = CInt(Math.Min(numBytes, 1048576))
            ReDim chunkBytes(chunkLen - 1)
            FileNum_Binary_GetBytes(srcFileNum, srcOffset, chunkLen, chunkBytes)
            ' The loop stops after the first failed write and returns False; a numBytes of 0 or
            ' less writes nothing and returns True.
            result = PDFwrite_WriteBytes(pdfFileName, chunkBytes, openFileNumber)
            srcOffset += chunkLen : numBytes -= chunkLen
        Loop
        If srcOpenFileNumber < 1 Then FileNum_Close(srcFileNum)
        Return result
pwfErr:
        If srcOpenFileNumber < 1 And srcFileNum > 0 Then FileNum_Close(srcFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Opens a page: writes the header of the page's content stream, whose /Length refers to the
    ''' next object ID, and marks the page open. The AddPageObject_* calls then append to the stream,
    ''' and no resource can be added until PDFwrite_EndPage. Sizes are in points.
    ''' </summary>
    Public Function PDFwrite_BeginPage(ByVal pdfFileName As String, ByVal pgWidth As Integer, ByVal pgHeight As Integer, Optional ByVal openFileNumber As Long = -1, Optional ByVal compressPageStream As Boolean = False) As Boolean
        ' A page cannot open inside another page; an open form XObject is closed first so its
        ' stream is complete before the page stream starts.
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, openFileNumber)

        ' The per-page lists record which resources this page's content names; they are emptied so
        ' the resources object written by PDFwrite_EndPage lists only this page's.
        ReDim PDFwrite_PageProcs(0) : PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0) : PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0) : PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0) : PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageCSpaces(0) : PDFwrite_PageCSpaceCount = 0
        ReDim PDFwrite_PageGStates(0) : PDFwrite_PageGStateCount = 0
        ReDim PDFwrite_PageAnnots(0) : PDFwrite_PageAnnotCount = 0

        PDFwrite_PageStreamCompress = compressPageStream
        PDFwrite_PageWidth = pgWidth : PDFwrite_PageHeight = pgHeight
        ' The content stream takes the next ID and its length object the one after. Example: with
        ' PDFwrite_NextID at 7, the header says "/Length 8 0 R" and PDFwrite_EndPage later writes
        ' object 8.
        PDFwrite_PageContentObjID = PDFwrite_NextID

        ' The offset is taken before writing so the cross-reference entry points at the "N 0 obj"
        ' line.
        Dim objOffset As Long = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, PDFwrite_PageContentObjID, 0, pdfFileName, objOffset, "")
        Dim result As Boolean = PDFwrite_WriteString(pdfFileName, PDF_BuildStreamHeaderString(PDFwrite_PageContentObjID, 0, (PDFwrite_PageContentObjID + 1) & " 0 R", PDFwrite_PageStreamCompress), openFileNumber, -1)
        ' Advanced once only, as in PDFwrite_AddRes_BeginImageData_LZW8bit: the next ID is the
        ' length object that PDFwrite_EndPage writes.
        PDFwrite_NextID += 1

        ' The first byte of the stream data. Above 0, it marks the page as open.
        PDFwrite_PageStreamStartOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        Return result
    End Function

    ''' <summary>
    ''' Closes the open page: ends its content stream, then writes the stream's length object, the
    ''' page's resources object (the resources its page objects named), an annotations array when
    ''' there are annotations, and the /Page object, which is added to the page list. Without an
    ''' open page it does nothing and returns False.
    ''' </summary>
    Public Function PDFwrite_EndPage(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1) As Boolean
        If PDFwrite_PageStreamStartOffset < 1 Then Return False

        Dim result As Boolean = True
        Dim objOffset As Long
        ' The bytes written since the stream began. Example: a stream start of 1001 and a file
        ' length of 1500 give 1500 + 1 - 1001 = 500.
        Dim streamLen As Long = PDF_FileLen(pdfFileName, openFileNumber) + 1 - PDFwrite_PageStreamStartOffset

        ' A compressed page stream is read back, cut off and written again deflated.
        If PDFwrite_PageStreamCompress And streamLen > 0 Then
            Dim pdfFileNum As Long
            If openFileNumber < 1 Then FileNum_OpenBINARY(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
            Dim rawBytes(CInt(streamLen) - 1) As Byte
            Dim packedBytes() As Byte = {0}
            ' Reads back exactly the stream's bytes, then truncates the file to just before the
            ' stream so the deflated bytes replace the raw ones in the same place. Example: a
            ' stream start of 1001 cuts the file to 1000 bytes.
            FileNum_Binary_GetBytes(pdfFileNum, PDFwrite_PageStreamStartOffset, CInt(streamLen), rawBytes)
            FileNum_SetFileSize(pdfFileNum, PDFwrite_PageStreamStartOffset - 1)
            StreamFilter_Deflate_CompressBytes(rawBytes, CInt(streamLen), packedBytes, 0)
            result = PDFwrite_WriteBytes(pdfFileName, packedBytes, pdfFileNum)
            ' The length object gets the deflated size, not the raw one.
            streamLen = packedBytes.Length
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        End If
        ' The line feed before "endstream" is outside /Length, as in the image writers.
        result = result And PDFwrite_WriteString(pdfFileName, vbLf & PDF_BuildStreamTrailerString(), openFileNumber, -1)

        'length object
        Dim lenID As Integer = PDFwrite_PageContentObjID + 1
        ' The length object's ID, PDFwrite_PageContentObjID + 1, matches the reference
        ' PDFwrite_BeginPage wrote into the stream header, so its number can be known only now,
        ' after the stream is finished.
        objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, lenID, 0, pdfFileName, objOffset, "")
        result = result And PDFwrite_WriteString(pdfFileName, PDF_BuildValueResourceString(lenID, 0, CStr(streamLen)), openFileNumber, -1)
        PDFwrite_NextID += 1

        'resources object
        Dim resID As Integer = PDFwrite_NextID
        ' The resources object lists what the page named: procedure sets, fonts, XObjects,
        ' patterns, colour spaces and graphics states.
        objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, resID, 0, pdfFileName, objOffset, "")
        result = result And PDFwrite_WriteString(pdfFileName, PDF_BuildPageResourcesString(resID, 0, PDFwrite_PageProcs, PDFwrite_PageProcCount, PDFwrite_PageFonts, PDFwrite_PageFontCount, PDFwrite_PageXobjs, PDFwrite_PageXobjCount, PDFwrite_PagePatterns, PDFwrite_PagePatternCount, PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, PDFwrite_PageGStates, PDFwrite_PageGStateCount), openFileNumber, -1)
        PDFwrite_NextID += 1

        'annotations array
        Dim annotsRef As String = ""
        ' Without annotations no object is written and /Annots is left out of the page.
        If PDFwrite_PageAnnotCount > 0 Then
            Dim annotsID As Integer = PDFwrite_NextID
            objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
            PDFwrite_AddResToArray(pdfFileName, annotsID, 0, pdfFileName, objOffset, "")
            result = result And PDFwrite_WriteString(pdfFileName, PDF_BuildPageAnnotsString(annotsID, 0, PDFwrite_PageAnnots, PDFwrite_PageAnnotCount), openFileNumber, -1)
            PDFwrite_NextID += 1
            annotsRef = "/Annots " & annotsID & " 0 R"
        End If

        'page object; page numbers are 0-based
        Dim pageID As Integer = PDFwrite_NextID
        objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, pageID, 0, pdfFileName, objOffset, "/Page")
        ' /Parent names the /Pages object that PDFwrite_CloseFile writes later; the forward
        ' reference resolves through the cross-reference table.
        result = result And PDFwrite_WriteString(pdfFileName, PDF_BuildValueResourceString(pageID, 0, "<</Type/Page/Parent " & PDFwrite_PagesID & " " & PDFwrite_PagesGen & " R/MediaBox[0 0 " & PDFwrite_PageWidth & " " & PDFwrite_PageHeight & "]/Contents " & PDFwrite_PageContentObjID & " 0 R/Resources " & resID & " 0 R" & annotsRef & ">>"), openFileNumber, -1)
        ' The current page count is passed as the page number, so pages are numbered in the order
        ' they are ended. Example: the third page ended gets number 2.
        PDFwrite_AddPageResToArray(pageID, 0, objOffset, PDFwrite_PageResCount)
        PDFwrite_NextID += 1

        PDFwrite_PagesModified = True
        ' 0 marks the page as closed, so resources can be added and a new page begun.
        PDFwrite_PageStreamStartOffset = 0
        Return result
    End Function

    ''' <summary>
    ''' Ends the file: closes an open page, then writes the /Pages object (the pages in page order),
    ''' the /Catalog, a cross-reference table of every object written (offsets 0-based there, 20
    ''' bytes a line) and the trailer. The caller's file number is left open. isAppendMode needs
    ''' nothing more here, since the table lists the existing objects too.
    ''' </summary>
    Public Function PDFwrite_CloseFile(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1, Optional ByVal isAppendMode As Boolean = False) As Boolean
        ' An open page or form is finished first so the file holds no half-written object.
        If PDFwrite_PageStreamStartOffset > 0 Then PDFwrite_EndPage(pdfFileName, openFileNumber)
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, openFileNumber)

        Dim result As Boolean
        Dim objOffset As Long
        Dim i As Integer
        Dim pgOffset As Long, arrPos As Integer

        'pages object; with no page the kids array holds a single 0, which PDF_BuildPagesString skips
        Dim kidIDs(0) As Integer, kidGens(0) As Integer
        If PDFwrite_PageResCount > 0 Then ReDim kidIDs(PDFwrite_PageResCount - 1) : ReDim kidGens(PDFwrite_PageResCount - 1)
        For i = 0 To PDFwrite_PageResCount - 1
            ' PDFwrite_GetPageInfo fills slot i with the ID and generation of page i, so the kids
            ' come in page order.
            PDFwrite_GetPageInfo(pdfFileName, i, pgOffset, kidIDs(i), kidGens(i), arrPos)
        Next i
        objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        ' A /Pages object taken over from an existing file is already in the table: it moves here.
        If PDFwrite_FindResource(pdfFileName, PDFwrite_PagesID, PDFwrite_PagesGen).resObjID = PDFwrite_PagesID Then
            PDFwrite_ModifyResInArray(pdfFileName, PDFwrite_PagesID, PDFwrite_PagesGen, pdfFileName, objOffset, "/Pages")
        Else
            PDFwrite_AddResToArray(pdfFileName, PDFwrite_PagesID, PDFwrite_PagesGen, pdfFileName, objOffset, "/Pages")
        End If
        result = PDFwrite_WriteString(pdfFileName, PDF_BuildPagesString(PDFwrite_PagesID, PDFwrite_PagesGen, kidIDs, kidGens), openFileNumber, -1)

        'catalog object
        Dim catID As Integer = PDFwrite_NextID
        objOffset = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, catID, 0, pdfFileName, objOffset, "/Catalog")
        result = result And PDFwrite_WriteString(pdfFileName, PDF_BuildValueResourceString(catID, 0, "<</Type/Catalog/Pages " & PDFwrite_PagesID & " " & PDFwrite_PagesGen & " R>>"), openFileNumber, -1)
        PDFwrite_NextID += 1

        'cross-reference table: one entry per object ID; IDs never written are free
        Dim highestID As Integer = PDFwrite_NextID - 1
        ' Recorded IDs can exceed PDFwrite_NextID - 1 when they come from an existing file, so the
        ' table runs up to the largest. Example: a next ID of 12 and a taken-over object 40 give
        ' entries 0 to 40.
        For i = 0 To PDFwrite_RES_Count - 1
            If PDFwrite_RES_Array(i).resObjID > highestID Then highestID = PDFwrite_RES_Array(i).resObjID
        Next i
        ' Indexed by object ID; an offset left at 0 marks an ID that was never written.
        Dim xrefOffsets(highestID) As Long, xrefGens(highestID) As Integer
        For i = 0 To PDFwrite_RES_Count - 1
            ' An object kept inside an object stream has no offset of its own (it would need a
            ' cross-reference stream); the stream that holds it is listed.
            If PDFwrite_RES_Array(i).resObjID > 0 And PDFwrite_RES_Array(i).streamContainerObjID = 0 Then
                xrefOffsets(PDFwrite_RES_Array(i).resObjID) = PDFwrite_RES_Array(i).resOffset
                xrefGens(PDFwrite_RES_Array(i).resObjID) = PDFwrite_RES_Array(i).resObjGen
            End If
        Next i
        ' The table starts at the current end of the file, and this 1-based position is handed to
        ' the trailer builder.
        Dim xrefOffset As Long = PDF_FileLen(pdfFileName, openFileNumber) + 1
        ' The header "0 N" covers every ID from 0 to highestID in one subsection, and object 0 is
        ' the head of the free list with generation 65535.
        Dim xrefStr As New System.Text.StringBuilder("xref" & vbLf & "0 " & (highestID + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For i = 1 To highestID
            If xrefOffsets(i) > 0 Then
                ' Offsets are 0-based in the table. Example: an object at position 1001 with
                ' generation 0 gives "0000001000 00000 n " and a line feed, 20 bytes.
                xrefStr.Append(Format(xrefOffsets(i) - 1, "0000000000") & " " & Format(xrefGens(i), "00000") & " n " & vbLf)
            Else
                ' Unwritten IDs are listed as free, which keeps the single subsection contiguous.
                xrefStr.Append("0000000000 65535 f " & vbLf)
            End If
        Next i
        xrefStr.Append(PDF_BuildFileTrailerString(highestID, catID, 0, xrefOffset))
        result = result And PDFwrite_WriteString(pdfFileName, xrefStr.ToString, openFileNumber, -1)

        Return result
    End Function

    ''' <summary>
    ''' Starts an output file that continues an existing PDF: the existing bytes before its
    ''' cross-reference are copied, its cross-reference entries are loaded into the writer's table
    ''' with their offsets unchanged, and its /Pages ID and page list are taken over. Pages added
    ''' afterwards join that list, and PDFwrite_CloseFile writes a new /Pages, /Catalog and
    ''' cross-reference covering old and new objects. Returns False when the cross-reference or the
    ''' root cannot be read.
    ''' </summary>
    Public Function PDFwrite_CreateFileFromExistingFile(existingPDFfileName As String, outPDFfileName As String) As Boolean
        PDFwrite_InitConstants()
        Dim result As Boolean = PDFfile_IsPDFcomplete(existingPDFfileName)
        Dim xrefOffset As Long = PDFread_GetXrefOffset(existingPDFfileName, -1)
        Dim firstXrefOffset As Long
        Dim objIDarrayA(0) As Integer : Dim objGenArrayA(0) As Integer : Dim objOffsetArrayA(0) As Long : Dim objCountA As Integer : Dim highestObjID As Integer
        result = PDFread_GetXrefInfo(existingPDFfileName, xrefOffset, objIDarrayA, objGenArrayA, objOffsetArrayA, objCountA, highestObjID, firstXrefOffset, -1)
        ' Stops when nothing could be read or no entries were found.
        If result = False Or objCountA < 1 Then Return False
        ' firstXrefOffset is the last section reached along the /Prev chain; when it lies later in
        ' the file than the startxref target, copying runs up to it instead. Example: a startxref
        ' target of 5000 and a /Prev section at 8000 copy positions 1 to 7999.
        If firstXrefOffset > xrefOffset Then xrefOffset = firstXrefOffset

        Dim rootObjID As Integer, rootObjGen As Integer
        ' The root gives the /Pages and /Names objects used below.
        result = PDFread_GetRootID(existingPDFfileName, rootObjID, rootObjGen)
        If result = False Then Return False
        Dim rootOffset As Long = PDFread_GetResourceOffset(existingPDFfileName, rootObjID, rootObjGen)
        Dim pagesObjID As Integer, pagesObjGen As Integer : Dim namesObjID As Integer, namesObjGen As Integer
        result = PDFread_GetRootInfo(existingPDFfileName, rootOffset, pagesObjID, pagesObjGen, namesObjID, namesObjGen)
        Dim pagesOffset As Long = PDFread_GetResourceOffset(existingPDFfileName, pagesObjID, pagesObjGen)

        ReDim PDFwrite_NamesDict_IDs(0) : ReDim PDFwrite_NamesDict_Gens(0) : ReDim PDFwrite_NamesDict_Names(0) : PDFwrite_NamesDict_Count = 0
        ' Names are loaded only when the root names a /Names object that the reader can find.
        If namesObjID > 0 Then
            Dim namesResource As PDFResource = PDFread_FindResource(existingPDFfileName, namesObjID, namesObjGen, -1)
            If namesResource.resObjID <> 0 Then PDFread_GetNamesArray(existingPDFfileName, namesResource.resOffset, PDFwrite_NamesDict_IDs, PDFwrite_NamesDict_Gens, PDFwrite_NamesDict_Names, PDFwrite_NamesDict_Count, -1)
        End If

        Dim pageObjOffsetArray(0) As Long : Dim pageCount As Integer
        result = PDFread_GetPageOffsetArray(existingPDFfileName, pageObjOffsetArray, pageCount)
        Dim kidsIDarray(0) As Integer : Dim kidsGenArray(0) As Integer : Dim kidCount As Integer
        result = PDFread_GetPagetreeInfo(existingPDFfileName, pagesOffset, kidsIDarray, kidsGenArray, kidCount)

        ' Opening for output and closing creates or empties the file; it is then reopened in
        ' binary mode for the copy.
        Dim outFN As Long : FileNum_OpenOUTPUT(outPDFfileName, outFN) : FileNum_Close(outFN) : FileNum_OpenBINARY(outPDFfileName, outFN)
        ' Copies positions 1 to xrefOffset - 1. Because the copy starts at position 1, each copied
        ' object sits where it was, so its recorded offset stays valid.
        result = PDFwrite_WriteBytesFromFile(outPDFfileName, existingPDFfileName, 1, xrefOffset - 1, outFN, -1)
        FileNum_Close(outFN)
        PDFwrite_RES_CurrentFN = outPDFfileName
        PDFwrite_PageStreamCompress = False : PDFwrite_PageStreamStartOffset = 0 : PDFwrite_FormStreamStartOffset = 0
        ' New object IDs start after the count of entries read. Example: 25 entries give a next ID
        ' of 26. PDFwrite_PagesID now names the existing /Pages object.
        PDFwrite_PagesID = pagesObjID : PDFwrite_PagesGen = pagesObjGen : PDFwrite_NextID = objCountA + 1 : PDFwrite_PagesModified = False
        PDFwrite_Type3cpObjID = 0 : ReDim PDFwrite_Type3cpIDs(0) : PDFwrite_Type3cpCount = 0 : PDFwrite_Type3encObjID = 0 : PDFwrite_Type3touObjID = 0
        ReDim PDFwrite_RES_Array(0) : PDFwrite_RES_Count = 0
        ReDim PDFwrite_FontResArray(0) : PDFwrite_FontResCount = 0
        ReDim PDFwrite_ImageResArray(0) : PDFwrite_ImageResCount = 0
        ReDim PDFwrite_PageResArray(0) : PDFwrite_PageResCount = 0
        ReDim PDFwrite_PatternResArray(0) : PDFwrite_PatternResCount = 0
        ReDim PDFwrite_CSpaceResArray(0) : PDFwrite_CSpaceResCount = 0
        ReDim PDFwrite_GStateResArray(0) : PDFwrite_GStateResCount = 0
        ReDim PDFwrite_FuncResArray(0) : PDFwrite_FuncResCount = 0
        ReDim PDFwrite_PageProcs(0) : PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0) : PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0) : PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0) : PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageAnnots(0) : PDFwrite_PageAnnotCount = 0
        ReDim PDFwrite_PageContentCache(0)
        PDFwrite_EbcdicToAscii_ToUnicodeOID = 0

        'Add original objects as resources
        ReDim PDFwrite_RES_Array(objCountA - 1)
        Dim j As Integer
        ' Entries for object 0 are skipped. The /Pages entry is kept too, so PDFwrite_CloseFile
        ' finds it by ID and points it at the newly written copy.
        For j = 0 To objCountA - 1
            'Keep original offset
            If objIDarrayA(j) <> 0 Then
                'Skip Pages object
                If objIDarrayA(j) <> pagesObjID Then
                    ' Offsets stay 1-based as the reader stored them, which PDFwrite_CloseFile
                    ' turns 0-based. A free entry's offset of -1 is copied as well, and
                    ' PDFwrite_CloseFile lists any offset not above 0 as free.
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = outPDFfileName : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = objIDarrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = objGenArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = objOffsetArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resType = ""
                    Dim k As Integer
                    ' An object is typed "/Page" when its offset equals one in the page offset
                    ' array.
                    For k = 0 To pageCount - 1
                        If pageObjOffsetArray(k) = objOffsetArrayA(j) Then PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Page" : Exit For
                    Next
                    PDFwrite_RES_Count += 1
                Else
                    'Treat Pages object as resource
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = outPDFfileName : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = objIDarrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = objGenArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = objOffsetArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Pages"
                    PDFwrite_RES_Count += 1
                End If
            Else
                'Omit free object
            End If
        Next
        'Make sure count > ID number for overwrites
        PDFwrite_RES_Count = objCountA

        'Setup page array
        ReDim PDFwrite_PageResArray(kidCount - 1)
        ' One page record per kid of the existing /Pages object, numbered from 0 in kid order,
        ' each paired with the page offset at the same index.
        For j = 0 To kidCount - 1
            PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(j)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = kidsGenArray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = kidsIDarray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = pageObjOffsetArray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = "" : PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = j
            PDFwrite_PageResCount += 1
        Next
        Return True
    End Function

#End Region


End Class
