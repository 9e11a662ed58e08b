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
    Private PDFwrite_Linear_2_DictOffset As Long
    Private PDFwrite_EbcdicToAscii_ToUnicodeOID As Integer
    Private PDFwrite_Type3touObjID As Integer

    Private PDFread_RES_CurrentFN As String

    Private PDFwrite_PageContentCache() As PDFwrite_CachedContentInfo
    Private PDFwrite_PagesID As Integer
    Private PDFwrite_PagesGen As Integer
    Private PDFwrite_PagesModified As Boolean
    Private PDFwrite_PageStreamCompress As Boolean
    Private PDFwrite_Type3cpCount As Integer

    'Page resources

    Private PDFwrite_NamesDict_IDs() As Integer
    Private PDFwrite_NamesDict_Gens() As Integer
    Private PDFwrite_NamesDict_Names() As String
    Private PDFwrite_NamesDict_Count As Integer


    Public Function PDFread_GetXrefInfo(pdfFileName As String, xrefOffset As Long, ByRef objIDarray() As Integer, ByRef objGenArray() As Integer, ByRef objOffsetArray() As Long, ByRef objCount As Integer, ByRef highestObjID As Integer, ByRef firstXrefOffset As Long, Optional openFileNumber As Long = -1) As Boolean
        Dim pdfFileNum As Long
        Dim objArraySize As Integer = 5000
        ReDim objIDarray(objArraySize) : ReDim objGenArray(objArraySize) : ReDim objOffsetArray(objArraySize) : objCount = 0 : highestObjID = 0 : firstXrefOffset = xrefOffset
        Dim lastXrefStartObjNum As Integer, sectionXrefCount As Integer, errorCounter As Integer = 0

        On Error GoTo gxiErr
        If openFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
        Dim fileSize As Long = FileNum_GetFileSize(pdfFileNum)
        On Error GoTo 0

        Dim xrefStreamOffset As Long = xrefOffset
        Dim visitedXrefOffsets As New System.Collections.Generic.HashSet(Of Long)
        visitedXrefOffsets.Add(xrefStreamOffset)
nextxrefstream:
        firstXrefOffset = xrefStreamOffset : Dim foundTrailer As Boolean = False : Dim trailerOffset As Long : Dim lastPos As Long = xrefStreamOffset

        Dim pdfItem As String = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
        If pdfItem <> "xref" And IsNumeric(pdfItem) Then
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
            For i3 = 0 To objCount2B - 1
                If objCount > objArraySize Then
                    objArraySize += 5000 : ReDim Preserve objIDarray(objArraySize) : ReDim Preserve objGenArray(objArraySize) : ReDim Preserve objOffsetArray(objArraySize)
                End If
                objIDarray(objCount) = objIDarrayB(i3)
                objGenArray(objCount) = objGenArrayB(i3)
                objOffsetArray(objCount) = objOffsetArrayB(i3)
                objCount += 1
            Next i3
            'Go to prev object and loop back
            If Val(pdfPrevOffset) > 0 Then
                xrefStreamOffset = Val(pdfPrevOffset) + 1
                If visitedXrefOffsets.Add(xrefStreamOffset) Then GoTo nextxrefstream
            End If
            Exit Function
        End If

        Do
            lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, -1)
            pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
            If pdfItem = "trailer" Then foundTrailer = True : Exit Do
            lastXrefStartObjNum = Val(pdfItem)
            lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, -1)
            pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
            sectionXrefCount = Val(PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum))
            Dim thisObjID As Integer
            thisObjID = lastXrefStartObjNum
            For i2 = 0 To sectionXrefCount - 1
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True : Exit For
                Dim tempOffset As Integer = CInt(Val(pdfItem)) + 1
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True : Exit For
                Dim tempGen As Integer = CInt(Val(pdfItem))
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                Dim itemN As String = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)

                If itemN = "n" Or itemN = "f" Then
                    If objCount > objArraySize Then
                        objArraySize += 5000 : ReDim Preserve objIDarray(objArraySize) : ReDim Preserve objGenArray(objArraySize) : ReDim Preserve objOffsetArray(objArraySize)
                    End If
                    objIDarray(objCount) = thisObjID
                    objGenArray(objCount) = tempGen
                    If itemN = "f" And thisObjID <> 0 Then objOffsetArray(objCount) = -1 Else objOffsetArray(objCount) = tempOffset
                    objCount += 1
                    If thisObjID > highestObjID Then highestObjID = thisObjID
                ElseIf StrComp(itemN, "trailer", CompareMethod.Binary) = 0 Then
                    foundTrailer = True : Exit For
                End If

                errorCounter += 1 : If errorCounter > 2000 Then errorCounter = 0
                thisObjID += 1
            Next i2
            If foundTrailer = False Then
                trailerOffset = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                If trailerOffset > 0 Then
                    pdfItem = PDFfile_ReadItem(pdfFileName, trailerOffset, pdfFileNum)
                    If StrComp(pdfItem, "trailer", CompareMethod.Binary) = 0 Then foundTrailer = True
                End If
            End If
            Do
                lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                If lastPos < 1 Then Exit Do
                pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                If StrComp(pdfItem, "/prev", CompareMethod.Text) = 0 Then
                    lastPos = PDFfile_FindNextStopPos(pdfFileName, lastPos, pdfFileNum, fileSize)
                    pdfItem = PDFfile_ReadItem(pdfFileName, lastPos, pdfFileNum)
                    Dim prevOffset As Integer = CInt(Val(pdfItem))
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
        Return foundTrailer
gxiErr:
        If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
        ReDim objIDarray(0) : ReDim objGenArray(0) : ReDim objOffsetArray(0) : objCount = -1
        Return False
    End Function

    Private Function PDFread_AddResToArray(currentPDFfilename As String, ByRef pdfResourceArray() As PDFResource, ByRef pdfResourceCount As Integer, resID As Integer, ByRef resGen As Integer, resFileName As String, resOffset As Long, resObjType As String, Optional streamContainerObjID As Integer = 0, Optional streamContainerObjIndex As Integer = 0) As Boolean
        On Error Resume Next
        If StrComp(currentPDFfilename, PDFread_RES_CurrentFN, CompareMethod.Text) <> 0 Then ReDim pdfResourceArray(0)

        Dim maxNum As Integer = -1
        maxNum = UBound(pdfResourceArray, 1)
        On Error GoTo 0
        If maxNum = -1 Then pdfResourceCount = 0 : PDFread_RES_CurrentFN = currentPDFfilename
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

    Public Function PDFread_GetXrefOffset(pdfFileName As String, Optional openFileNumber As Long = -1) As Integer
        Dim pdfFileNum As Long
        On Error GoTo gxoErr
        If openFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber

        Dim fileLength As Long = FileNum_GetFileSize(pdfFileNum)
        On Error GoTo 0
        Dim bufferLen As Integer, startPos As Long
        If fileLength > 2048 Then bufferLen = 2048 : startPos = fileLength - bufferLen + 1 Else bufferLen = fileLength : startPos = 1
        Dim pdfHeadString As String = Space(bufferLen)
        FileNum_Binary_GetString(pdfFileNum, startPos, -1, pdfHeadString)
        Dim xRefPos As Long = InStrRev(pdfHeadString, "startxref", -1, CompareMethod.Text)
        If xRefPos = 0 Then
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
            Return -1
        End If
        xRefPos = xRefPos + startPos - 1
        Dim xRefItemPos As Long = PDFfile_FindNextStopPos(pdfFileName, xRefPos, pdfFileNum, -1)
        pdfHeadString = PDFfile_ReadItem(pdfFileName, xRefPos, pdfFileNum)
        If xRefItemPos = 0 Then
            If openFileNumber < 1 Then FileNum_Close(pdfFileNum)
            Return -1
        End If
        Dim xRefItem As String = PDFfile_ReadItem(pdfFileName, xRefItemPos, pdfFileNum)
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

    Public Function PDFwrite_AddComment(pdfFileName As String, strComment As String, Optional openFileNumber As Long = -1) As Boolean
        Dim comm As String = vbLf & "%" & strComment & vbLf
        Return PDFwrite_WriteString(pdfFileName, comm, openFileNumber, -1)
    End Function
#Region "PDF Write"

    Public Function PDFwrite_CreateFile_InMemory(pdfFileName As String, Optional pdfVersion As String = "1.2", Optional maxBytes As UInt32 = 20000000) As Long
        PDFwrite_InitConstants()
        Dim fileHeader As String = PDF_BuildFileHeaderString(pdfVersion, True)
        fileHeader = fileHeader & "%-[" & DateString & " " & TimeString & "]-%" + vbLf
        pdfVersion = Trim(pdfVersion) : If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"

        Dim pdfFileNum As Long : Dim result As Boolean = FileNum_OpenBINARY_InMemory(pdfFileName, pdfFileNum, maxBytes)
        PDFwrite_WriteString(pdfFileName, fileHeader, pdfFileNum, 1)
        Dim retPDFwriteMemFileNum As Long = pdfFileNum

        PDFwrite_Linear_2_DictOffset = 1 + Len(fileHeader)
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
        ReDim PDFwrite_PageContentCache(0)
        PDFwrite_EbcdicToAscii_ToUnicodeOID = 0

        Return retPDFwriteMemFileNum
    End Function

    Public Function PDFwrite_CreateFile(pdfFileName As String, Optional pdfVersion As String = "1.2", Optional openFileNumber As Long = 0) As Boolean
        PDFwrite_InitConstants()
        Dim pdfFileNum As Long
        Dim fileHeader As String = PDF_BuildFileHeaderString(pdfVersion, True)
        fileHeader = fileHeader & "%-[" & DateString & " " & TimeString & "]-%" + vbLf
        pdfVersion = Trim(pdfVersion) : If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"

        On Error GoTo pcfErr
        If openFileNumber < 1 Then FileNum_OpenOUTPUT(pdfFileName, pdfFileNum) Else pdfFileNum = openFileNumber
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

    Public Function PDFwrite_CreateFileFromExistingFile(existingPDFfileName As String, outPDFfileName As String) As Boolean
        PDFwrite_InitConstants()
        Dim result As Boolean = PDFfile_IsPDFcomplete(existingPDFfileName)
        Dim xrefOffset As Long = PDFread_GetXrefOffset(existingPDFfileName, -1)
        Dim firstXrefOffset As Long
        Dim objIDarrayA(0) As Integer : Dim objGenArrayA(0) As Integer : Dim objOffsetArrayA(0) As Long : Dim objCountA As Integer : Dim highestObjID As Integer
        result = PDFread_GetXrefInfo(existingPDFfileName, xrefOffset, objIDarrayA, objGenArrayA, objOffsetArrayA, objCountA, highestObjID, firstXrefOffset, -1)
        xrefOffset = firstXrefOffset

        Dim rootObjID As Integer, rootObjGen As Integer
        result = PDFread_GetRootID(existingPDFfileName, rootObjID, rootObjGen)
        Dim rootOffset As Long = PDFread_GetResourceOffset(existingPDFfileName, rootObjID, rootObjGen)
        Dim pagesObjID As Integer, pagesObjGen As Integer : Dim namesObjID As Integer, namesObjGen As Integer
        result = PDFread_GetRootInfo(existingPDFfileName, rootOffset, pagesObjID, pagesObjGen, namesObjID, namesObjGen)
        Dim pagesOffset As Long = PDFread_GetResourceOffset(existingPDFfileName, pagesObjID, pagesObjGen)

        ReDim PDFwrite_NamesDict_IDs(0) : ReDim PDFwrite_NamesDict_Gens(0) : ReDim PDFwrite_NamesDict_Names(0) : PDFwrite_NamesDict_Count = 0
        If namesObjID > 0 Then
            Dim namesResource As PDFResource = PDFread_FindResource(existingPDFfileName, namesObjID, namesObjGen, -1)
            If namesResource.resObjID <> 0 Then PDFread_GetNamesArray(existingPDFfileName, namesResource.resOffset, PDFwrite_NamesDict_IDs, PDFwrite_NamesDict_Gens, PDFwrite_NamesDict_Names, PDFwrite_NamesDict_Count, -1)
        End If

        Dim pageObjOffsetArray(0) As Long : Dim pageCount As Integer
        result = PDFread_GetPageOffsetArray(existingPDFfileName, pageObjOffsetArray, pageCount)
        Dim kidsIDarray(0) As Integer : Dim kidsGenArray(0) As Integer : Dim kidCount As Integer
        result = PDFread_GetPagetreeInfo(existingPDFfileName, pagesOffset, kidsIDarray, kidsGenArray, kidCount)

        Dim outFN As Long : FileNum_OpenOUTPUT(outPDFfileName, outFN) : FileNum_Close(outFN) : FileNum_OpenBINARY(outPDFfileName, outFN)
        result = PDFwrite_WriteBytesFromFile(outPDFfileName, existingPDFfileName, 1, xrefOffset - 1, outFN, -1)
        FileNum_Close(outFN)
        PDFwrite_RES_CurrentFN = outPDFfileName
        PDFwrite_PageStreamCompress = False : PDFwrite_PageStreamStartOffset = 0 : PDFwrite_FormStreamStartOffset = 0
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
        For j = 0 To objCountA - 1
            'Keep original offset
            If objIDarrayA(j) <> 0 Then
                'Skip Pages object
                If objIDarrayA(j) <> pagesObjID Then
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = outPDFfileName : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = objIDarrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = objGenArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = objOffsetArrayA(j) : PDFwrite_RES_Array(PDFwrite_RES_Count).resType = ""
                    Dim k As Integer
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
        For j = 0 To kidCount - 1
            PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(j)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = kidsGenArray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = kidsIDarray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = pageObjOffsetArray(j) : PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = "" : PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = j
            PDFwrite_PageResCount += 1
        Next
        Return True
    End Function

#End Region


End Class
