Partial Friend Class clsPDF

    'Reading PDF file
    ' - And getting resource information.
    ' - Objects in a PDF are called 'resource' in this code.
    Public Function PDFread_GetResourceSize(ByVal pdfFileName As String, _
                                            ByVal pdfResourceOffset As Long, _
                                   Optional ByVal openFileNumber As Long = -1) As String
        Dim pdfFileNum As Long
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum)
        Else
            pdfFileNum = openFileNumber
        End If

        Dim DebugLoops As Integer = 0
        Dim curPos, prvPos As Long
        Dim resStartPos, streamLength As Long
        Dim curDelim As String
        Dim prvDelim As String = ""

        'get contents of PDF resources between object start and end
        Dim nxtPos, nxtPos2, nxtPos3 As Long
        Dim nxtDelim, nxtDelim2, nxtDelim3 As String

        'get the object ID and generation number from the object header
        'get delimiters around each header part (if available)
        'to faciliate this, skip to the start of the object header...
        curPos = pdfResourceOffset
        'make sure to load current
        nxtPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
        nxtDelim = PDFfile_ReadItem(pdfFileName, nxtPos, pdfFileNum)
        'load header part 1
        nxtPos2 = PDFfile_FindNextStopPos(pdfFileName, nxtPos, pdfFileNum, -1)
        nxtDelim2 = PDFfile_ReadItem(pdfFileName, nxtPos2, pdfFileNum)
        'load property/value pairs
        nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos2, pdfFileNum, -1)
        nxtDelim3 = PDFfile_ReadItem(pdfFileName, nxtPos3, pdfFileNum)
        'NOTE: AN OBJECT HAS ONLY 3 ITEMS IN IT'S HEADER
        'after this we have the content (or endobj string).
        Dim inBraceArray As Boolean = False
        Dim inPeriod As Boolean = False
        Dim curChar As String = ""
        Dim retEndPos As Long
        Do
            curPos = nxtPos
            nxtPos = nxtPos2
            nxtPos2 = nxtPos3
            prvDelim = nxtDelim
            nxtDelim = nxtDelim2
            nxtDelim2 = nxtDelim3
            nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos3, pdfFileNum, -1) 'get new next pos...
            nxtDelim3 = PDFfile_ReadItem(pdfFileName, nxtPos3, pdfFileNum)
            'SPECIAL CASE: 'STREAM' detected
            If StrComp(nxtDelim3, "stream", vbTextCompare) = 0 Then
                'the stream length indicator directly precedes the stream and the stream ends BEFORE the final 'endobj'.
                streamLength = PDFread_GetResourceStreamLength(pdfFileName, pdfResourceOffset, pdfFileNum)
                'position right at 'stream'
                If streamLength > 0 Then
                    nxtPos3 = nxtPos3 + streamLength
                End If
            Else
                'Walk the content and detect ending of object (endobj).
                'Note: Values or property names can be in parenthesis.
                '      if they are, they should be skipped.
                'Note: Comments can also occur outside of Paren.
                'Note: Value can also be arrayed or a dictionary, in which case it should be skipped. (that's why this is so ugly)
                If nxtDelim3 = "(" Then
                    inPeriod = True
                ElseIf nxtDelim3 = ")" Then
                    inPeriod = False
                ElseIf nxtDelim3 = "%" Then
                    'be sure to skip to next EOL since otherwise this isn't a real comment!
                    If inPeriod = False Then
                        nxtPos3 = PDFfile_FindNextEOLpos(pdfFileName, nxtPos3, pdfFileNum)
                        'NOTE: It's important at this point not to rely on findnextstop to find the EOL (Silly linefeeds create problems)
                        nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos3, pdfFileNum, -1)
                    End If
                ElseIf StrComp(nxtDelim3, "endobj", vbTextCompare) = 0 Then
                    If inPeriod = False Then
                        nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos3, pdfFileNum, -1) 'endobj ends is at the next stop pos.
                        retEndPos = nxtPos3
                        Exit Do 'WE GOT IT
                    End If
                End If
            End If
            DebugLoops = DebugLoops + 1
            If (DebugLoops > 1000) Then DebugLoops = 0
        Loop Until (nxtPos3 < 1)

        If openFileNumber < 1 Then
            Call FileNum_Close(pdfFileNum)
        End If

        Return retEndPos - pdfResourceOffset

    End Function

    'Note: We can only GET requirements - we cannot change requirements (other resources reference the returned array).
    Public Function PDFread_GetResourceRequirements(ByVal pdfFileName As String, _
                                                    ByVal pdfResourceOffset As Long, _
                                                     ByRef reqResIDs() As Integer, _
                                                     ByRef reqResGens() As Integer, _
                                                     ByRef reqResCount As Integer, _
                                            Optional ByVal openFileNumber As Long = -1, _
                                            Optional ByVal GetSubRequirements As Boolean = True, _
                                            Optional ByVal pvtResourceLevel As Integer = 0) As Boolean
        On Error GoTo ErrorHandler

        Dim pvtMaxUBound As Integer
        If (pvtResourceLevel = 0) Then
            pvtMaxUBound = 500
            ReDim reqResIDs(pvtMaxUBound)
            ReDim reqResGens(pvtMaxUBound)
            pvtMaxUBound = -1
        Else
            pvtMaxUBound = UBound(reqResIDs)
        End If

        Dim pdfFileNum As Long
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum)
        Else
            pdfFileNum = openFileNumber
        End If
        Dim DebugLoops As Integer = 0

        'get delimiters around each header part (if available)
        'to faciliate this, skip to the start of the object header...
        Dim curPos As Long = pdfResourceOffset
        Dim prvDelim As String = ""
        'make sure to load current
        Dim nxtPos As Long = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
        Dim nxtDelim As String = PDFfile_ReadItem(pdfFileName, nxtPos, pdfFileNum)
        'load header part 1
        Dim nxtPos2 As Long = PDFfile_FindNextStopPos(pdfFileName, nxtPos, pdfFileNum, -1)
        Dim nxtDelim2 As String = PDFfile_ReadItem(pdfFileName, nxtPos2, pdfFileNum)

        'get the object ID and generation number from the object header
        'load property/value pairs
        Dim nxtPos3 As Long = PDFfile_FindNextStopPos(pdfFileName, nxtPos2, pdfFileNum, -1)
        Dim nxtDelim3 As String = PDFfile_ReadItem(pdfFileName, nxtPos3, pdfFileNum)

        'NOTE: AN OBJECT HAS ONLY 3 ITEMS IN IT'S HEADER
        'after this we have the content (or endobj string).

        Dim curChar As String

        'walk to the end of the object to find the ending 'endobj' position
        'while walking, load any PDF indirect references 'R' (resources are always references)
        'Note: Values or property names can be in parenthesis.
        '      if they are, they should be skipped.
        'Note: Comments can also occur outside of Paren.
        'Note: Value can also be arrayed or a dictionary, in which case it should be skipped. (that's why this is so ugly)
        'Note: The already existing GetResourceSize funciton is the same as a skip loop
        '      except it returns only when finished.
        Dim prvPos As Long
        Dim curDelim As String
        Dim inBraceArray As Boolean = False
        Dim inPeriod As Boolean = False
        Dim inStream As Boolean = False
        'WARNING: RECURSION OF A THIS SORT CAUSES A SERIOUS STACK SEGMENT INCREASE
        Dim resLoadPos, prvID, prvGen As Integer
        Dim subReqResIDs(), subReqResGens() As Integer
        Dim subReqResCount As Integer
        Dim subResLoadedOK As Boolean
        Dim curCount As Integer
        If pvtResourceLevel = 0 Then
            curCount = 0
        Else
            curCount = reqResCount
        End If
        Do
            prvPos = nxtPos
            prvDelim = nxtDelim
            nxtPos = nxtPos2
            nxtDelim = nxtDelim2
            nxtPos2 = nxtPos3
            nxtDelim2 = nxtDelim3
            'NOTE: AN OBJECT HAS ONLY 3 ITEMS IN IT'S HEADER (first, make sure to cycle once to get these though...)
            nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos3, pdfFileNum, -1) 'get new nextpos 3...
            nxtDelim3 = PDFfile_ReadItem(pdfFileName, nxtPos3, pdfFileNum)
            If StrComp(nxtDelim3, "stream", vbTextCompare) = 0 Then
                'everything S/B in parenthesis, so ignore (just to be sure)
                If inPeriod = False Then
                    inStream = True
                    Exit Do
                End If
            ElseIf nxtDelim3 = "R" Then
                'everything S/B in parenthesis, so ignore (just to be sure)
                If inPeriod = False And (StrComp(prvDelim, "/Parent", vbTextCompare) <> 0) And (StrComp(prvDelim, "/Last", vbTextCompare) <> 0) And (StrComp(prvDelim, "/Prev", vbTextCompare) <> 0) Then
                    'OK, now back up to the precious reference and get the actual resource we came here for.
                    'nxtPos is 'R' and there is one prior, the one we want, so back up to the precious one and load it.
                    If curCount > pvtMaxUBound Then
                        'RESIZE BY 100
                        pvtMaxUBound = pvtMaxUBound + 100
                        ReDim Preserve reqResIDs(pvtMaxUBound)
                        ReDim Preserve reqResGens(pvtMaxUBound)
                    End If
                    If (curCount <= pvtMaxUBound) Then

                        resLoadPos = nxtPos 'use the start of the current reference object.
                        prvID = CInt(Val(nxtDelim))
                        prvGen = CInt(Val(nxtDelim2))

                        'check for duplicates
                        Dim i As Integer
                        For i = 0 To curCount - 1
                            If reqResIDs(i) = prvID Then
                                If reqResGens(i) = prvGen Then
                                    GoTo DuplicateFound
                                End If
                            End If
                        Next
                        reqResIDs(curCount) = prvID
                        reqResGens(curCount) = prvGen
                        'increase and don't worry about a resize since it done BEFORE adding values.
                        curCount = curCount + 1

                        'find all subresources
                        If GetSubRequirements = True Then
                            Dim subResLoc As Long = PDFread_FindResource(pdfFileName, prvID, prvGen, pdfFileNum).resOffset
                            subResLoadedOK = PDFread_GetResourceRequirements(pdfFileName, subResLoc, reqResIDs, reqResGens, curCount, pdfFileNum, GetSubRequirements, pvtResourceLevel + 1)
                            If subResLoadedOK = False Then
                                GoTo ErrorHandler
                            End If
                            pvtMaxUBound = UBound(reqResIDs)
                        End If

DuplicateFound:
                    End If
                End If
            Else
                If nxtDelim3 = "(" Then
                    inPeriod = True
                ElseIf nxtDelim3 = ")" Then
                    inPeriod = False
                ElseIf nxtDelim3 = "%" Then
                    'be sure to skip to next EOL since otherwise this isn't a real comment!
                    If inPeriod = False Then
                        nxtPos3 = PDFfile_FindNextEOLpos(pdfFileName, nxtPos3, pdfFileNum)

                        'NOTE: It's important at this point not to rely on findnextstop to find the EOL (Silly linefeeds create problems)
                        nxtPos3 = PDFfile_FindNextStopPos(pdfFileName, nxtPos3, pdfFileNum, -1)
                    End If
                ElseIf StrComp(nxtDelim3, "endobj", vbTextCompare) = 0 Then
                    'NOTE: CHECKING FOR ENDOBJ BEFORE ENDSTREAM IS RIGHT
                    If inPeriod = False Then
                        'UNLESS SOMETHING ISN'T OK WITH INPERIOD, ENDOBJ S/B UNREACHABLE!
                        Exit Do
                    End If
                End If
            End If

            DebugLoops = DebugLoops + 1
            If (DebugLoops > 1000) Then DebugLoops = 0

        Loop Until (nxtPos3 < 1)

        If curCount = 0 Then
            ReDim reqResIDs(0)
            ReDim reqResGens(0)

            If openFileNumber < 1 Then
                Call FileNum_Close(pdfFileNum)
            End If

            reqResCount = curCount
            Return True
        End If

        ReDim Preserve reqResIDs(curCount - 1)
        ReDim Preserve reqResGens(curCount - 1)

        If openFileNumber < 1 Then
            Call FileNum_Close(pdfFileNum)
        End If

        reqResCount = curCount
        Return True

ErrorHandler:
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfFileNum)
        End If
        Return False

    End Function

    Public Function PDFread_GetResourceStreamBytes_Decoded(ByVal pdfFileName As String, _
                                                           ByVal pdfResourceOffset As Long, _
                                                           ByRef retBytes() As Byte, _
                                                           ByRef retByteCount As Integer, _
                                                  Optional ByVal openFileNumber As Long = -1) As Boolean
        'PURPOSE: Decode the resource stream bytes if possible.

        Dim filterStart As Integer
        Dim isOK, tmpContainsID As Boolean
        'get the header string and parse it into 'property/value' pairs
        Dim tmpHdrString As String = PDFread_GetEntireObjectHeader(pdfFileName, pdfResourceOffset, isOK, openFileNumber)
        Dim tmpProps(0), tmpVals(0) As String, tmpValCount As Integer = 0
        Call PDFread_ObjHeaderStr_GetEntryArray(tmpHdrString, tmpProps, tmpVals, tmpValCount, tmpContainsID)

        'grab the decoding type from the
        '  - decode parms - detremines how to reverse
        '  - and filterName type - determins if you also have a specific decode alg.s
        Dim decodeParms As String = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/DecodeParms", openFileNumber)
        Dim filterName As String = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/Filter", openFileNumber)

        'now that we have the filter, get the resource stream length
        '  since the resource stream length is known, we can retrieve ONLY the actual object (even with end junk)
        Dim resStreamLen As Integer = PDFread_GetResourceStreamLength(pdfFileName, pdfResourceOffset, openFileNumber)
        Dim resStreamBytes(0), resStreamBytes2(0) As Byte
        Call PDFread_GetResourceStreamBytes(pdfFileName, pdfResourceOffset, resStreamLen, resStreamBytes, openFileNumber)

        'now that we have the stream stripped untill the finish (so we don't accidentally convert something at the end),
        '   - decode the stream using the keyword.
        Dim filters(0) As String
        filters = Split(filterName, "/")
        If filters.Length > 0 Then
            For i As Integer = 0 To filters.Length - 1 - 1
                filters(i) = filters(i + 1)
            Next i
            ReDim Preserve filters(filters.Length - 1 - 1)
        End If

        Dim decodeParmsSplit(0) As String
        decodeParmsSplit = Split(decodeParms, ">>")
        ReDim Preserve decodeParmsSplit(filters.Length - 1)

        Dim tmpOutLen As Integer
        For i As Integer = 0 To filters.Length - 1
            filters(i) = PDFread_ObjHeaderStr_CleanWhiteSpace(filters(i))
            filters(i) = Replace(filters(i), " ", "")
            filters(i) = Replace(filters(i), "]", "")
            filters(i) = Replace(filters(i), "[", "")
            filters(i) = Trim(filters(i))

            decodeParmsSplit(i) = PDFread_ObjHeaderStr_CleanWhiteSpace(decodeParmsSplit(i))
            decodeParmsSplit(i) = Replace(decodeParmsSplit(i), "<<", "")
            decodeParmsSplit(i) = Replace(decodeParmsSplit(i), "]", "")
            decodeParmsSplit(i) = Replace(decodeParmsSplit(i), "[", "")
            decodeParmsSplit(i) = Trim(decodeParmsSplit(i))
            'grab the filter/decodeparms splits for the indexed filter and decode parm
            '  and apply the filters they be for the corresponding decodeparms item for that filter
            Dim lzwEarlyChange As String = PDFread_ObjHeaderStr_GetResourceItemValue(decodeParmsSplit(i), "/EarlyChange", "1")
            Dim flateDLZWpredict As String = PDFread_ObjHeaderStr_GetResourceItemValue(decodeParmsSplit(i), "/Predictor", "1")
            Dim lzwFlateColors As String = PDFread_ObjHeaderStr_GetResourceItemValue(decodeParmsSplit(i), "/Colors", "1")
            Dim lzwFlateColums As String = PDFread_ObjHeaderStr_GetResourceItemValue(decodeParmsSplit(i), "/Columns", "1")
            Dim perColorBPC As String = PDFread_ObjHeaderStr_GetResourceItemValue(decodeParmsSplit(i), "/BitsPerComponent", "8")

            Dim bitsPerCol As String = CStr(CInt(Val(perColorBPC) * Val(lzwFlateColors)))

            'apply decode parms for the type of filter this is.
            Select Case filters(i)
                Case "CCITTFaxDecode"
                Case "DCTDecode"
                Case "JPXDecode"
                Case "JBIG2Decode"
                Case "ASCIIHexDecode"
                    'ASCIIHexDecode
                    StreamFilter_AsciiHex_DecodeBytes( _
                             resStreamBytes, _
                            resStreamLen, _
                             resStreamBytes2, _
                            tmpOutLen _
                    )
                    ReDim resStreamBytes(tmpOutLen - 1)
                    Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                    resStreamLen = tmpOutLen
                Case "ASCII85Decode"
                    'ASCII85Decode decode
                    StreamFilter_Ascii85_DecodeBytes( _
                            resStreamBytes, _
                            resStreamLen, _
                            resStreamBytes2, _
                            tmpOutLen _
                    )
                    ReDim resStreamBytes(tmpOutLen - 1)
                    Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                    resStreamLen = tmpOutLen
                Case "LZWDecode"
                    'LZW decompress
                    StreamFilter_LZW_DecompressBytes( _
                                resStreamBytes _
                              , resStreamLen _
                              , resStreamBytes2 _
                              , tmpOutLen _
                              , 12 _
                              , lzwEarlyChange = "1" _
                    )
                    ReDim resStreamBytes(tmpOutLen - 1)
                    Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                    resStreamLen = tmpOutLen
                Case "FlateDecode"
                    'Deflate decompress
                    StreamFilter_Deflate_DecompressBytes( _
                            resStreamBytes _
                          , resStreamLen _
                          , resStreamBytes2 _
                          , tmpOutLen _
                    )
                    ReDim resStreamBytes(tmpOutLen - 1)
                    Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                    resStreamLen = tmpOutLen
                Case "RunLengthDecode"
                    'RunLength decompress
                    StreamFilter_RunLength_DecompressBytes( _
                            resStreamBytes _
                          , resStreamLen _
                          , resStreamBytes2 _
                          , tmpOutLen _
                    )
                    ReDim resStreamBytes(tmpOutLen - 1)
                    Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                    resStreamLen = tmpOutLen
                Case "["
                Case "]"
                Case Else
            End Select
            'This is not a filter but a predictor - it can be applied just after any of the other filters.
            If CInt(Val(flateDLZWpredict)) > 1 Then
                Call StreamFilter_DeDifferenceBytes(resStreamBytes _
                                                  , resStreamBytes2 _
                                                  , CInt(Val(lzwFlateColums)) _
                                                  , CInt(Val(bitsPerCol)) _
                                                  , CInt(Val(flateDLZWpredict)) _
                )
                tmpOutLen = resStreamBytes2.Length
                ReDim resStreamBytes(tmpOutLen - 1)
                Array.Copy(resStreamBytes2, 0, resStreamBytes, 0, tmpOutLen)
                resStreamLen = tmpOutLen
            End If
        Next i
        'sucessfully return the processed byte array
        retBytes = resStreamBytes
        retByteCount = resStreamBytes.Length

        Return True

    End Function

    Private Function PDFread_GetXrefInfo_FromStreamBytes(ByRef xrefStreamBytes() As Byte, _
                                                         ByVal xrefSize As String, _
                                                         ByVal xrefIndex As String, _
                                                         ByVal xrefRoot As String, _
                                                         ByVal xrefWArray As String, _
                                                         ByRef objIDarray() As Integer, _
                                                         ByRef objGenArray() As Integer, _
                                                         ByRef objOffsetArray() As Long, _
                                                         ByRef objTypeArray() As Integer, _
                                                         ByRef objField2Array() As Integer, _
                                                         ByRef objCount As Integer) As Boolean
        'PURPOSE: Read the rows of a (decoded) cross-reference stream (PDF 1.5).
        '  - xrefWArray is the /W value (eg "1 2 1 "), the byte widths of the 3 fields of a row (big-endian)
        '  - xrefIndex is the /Index value (pairs of first object number and count), "" means "0 {/Size}"
        '  - type 0 (free) rows get offset -1
        '  - type 1 rows get offset = field 2 + 1 (1-based, as the xref table reader) and generation = field 3
        '  - type 2 rows (object inside an object stream) get offset -1, field 2 is the object stream's
        '    object number and field 3 (in objGenArray) the index inside that stream
        '  - the type (1 when /W gives it no bytes) and field 2 of every row are kept in objTypeArray and objField2Array
        '  (xrefRoot is not needed to read the rows)

        objCount = 0
        ReDim objIDarray(0) : ReDim objGenArray(0) : ReDim objOffsetArray(0) : ReDim objTypeArray(0) : ReDim objField2Array(0)

        Dim wItems() As String = Split(Trim(PDFread_ObjHeaderStr_CleanWhiteSpace(xrefWArray)), " ")
        If UBound(wItems) < 2 Then Return False
        Dim fieldWidths(2) As Integer
        Dim f As Integer
        For f = 0 To 2
            fieldWidths(f) = CInt(Val(wItems(f)))
        Next f
        Dim rowLen As Integer = fieldWidths(0) + fieldWidths(1) + fieldWidths(2)
        If rowLen < 1 Then Return False

        If Trim(xrefIndex) = "" Then xrefIndex = "0 " & CStr(CInt(Val(xrefSize)))
        Dim indexItems() As String = Split(Trim(PDFread_ObjHeaderStr_CleanWhiteSpace(xrefIndex)), " ")

        Dim byteCount As Integer = 0
        If Not IsNothing(xrefStreamBytes) Then byteCount = xrefStreamBytes.Length
        Dim rowCount As Integer = byteCount \ rowLen
        If rowCount < 1 Then Return False
        ReDim objIDarray(rowCount - 1) : ReDim objGenArray(rowCount - 1) : ReDim objOffsetArray(rowCount - 1)
        ReDim objTypeArray(rowCount - 1) : ReDim objField2Array(rowCount - 1)

        Dim fieldVals(2) As Long
        Dim bytePos As Integer = 0
        Dim s As Integer, k As Integer, j As Integer
        Dim sectionFirstID As Integer, sectionCount As Integer
        For s = 0 To UBound(indexItems) - 1 Step 2
            sectionFirstID = CInt(Val(indexItems(s)))
            sectionCount = CInt(Val(indexItems(s + 1)))
            For k = 0 To sectionCount - 1
                If objCount >= rowCount Then Exit For

                For f = 0 To 2
                    fieldVals(f) = 0
                    For j = 1 To fieldWidths(f)
                        fieldVals(f) = fieldVals(f) * 256 + xrefStreamBytes(bytePos)
                        bytePos += 1
                    Next j
                Next f
                If fieldWidths(0) = 0 Then fieldVals(0) = 1

                objIDarray(objCount) = sectionFirstID + k
                objTypeArray(objCount) = CInt(fieldVals(0))
                objField2Array(objCount) = CInt(fieldVals(1))
                objGenArray(objCount) = CInt(fieldVals(2))
                If fieldVals(0) = 1 Then
                    objOffsetArray(objCount) = fieldVals(1) + 1
                Else
                    objOffsetArray(objCount) = -1
                End If
                objCount += 1
            Next k
        Next s

        Return (objCount > 0)

    End Function

    Public Function PDFread_GetRootID(ByVal pdfFileName As String, _
                                      ByRef rootObjID As Integer, _
                                      ByRef rootObjGen As Integer) As Boolean
        'PURPOSE: For PDF files, this function is used to find the 'root' object.
        '         - it basically first loads the xref to find the trailer, and then loads the xref start ID from there.
        '         - At the xref start ID the root object is then located.

        Dim xrefPos As Integer = PDFread_GetXrefOffset(pdfFileName, -1)
        If xrefPos < 1 Then
            Return False
        End If

        Dim pdfFileNum As Long
        Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum)

        Dim curPos As Long = xrefPos
        'make sure to get first word correctly...
        Dim curItem As String = PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)
        curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'first num is object ID
        curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'second num is count of object generation entries (also count of items below)
        curItem = PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)
        Dim objCount As Integer = CInt(Val(curItem))
        curPos = curPos + (objCount * 20) 'advance 20 X the num of object generation entries

        'go from there until you find the first occurance of '/root'
        'full structure is: [/Root count root_x 0 R]
        'note ending on 'trailer' signifies no more xrefs (Also xref marks the start of the xref file section)
        Do
            curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
            curItem = PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)
            If StrComp(curItem, "/root", vbTextCompare) = 0 Then
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
                rootObjID = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'next item is generation number
                rootObjGen = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                PDFread_GetRootID = True
                Call FileNum_Close(pdfFileNum) 'BE SURE TO CLOSE THE FILE - xref returns false if file already open!!! BAD!!
                Exit Function
            End If
        Loop Until ((StrComp(curItem, "trailer", vbTextCompare) = 0) Or (curPos < 1)) 'end condition
        If (curPos < 1) Then
            PDFread_GetRootID = False
            Call FileNum_Close(pdfFileNum) 'BE SURE TO CLOSE THE FILE - xref returns false if file already open!!! BAD!!
            Exit Function
        End If

        'in case 'root' is not found in xref, find it in the trailer!
        Dim debugCount As Integer = 0
        Do
            curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
            curItem = PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)
            If StrComp(curItem, "/root", vbTextCompare) = 0 Then
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
                rootObjID = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'next item is generation number
                rootObjGen = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                PDFread_GetRootID = True
                Call FileNum_Close(pdfFileNum) 'BE SURE TO CLOSE THE FILE - xref returns false if file already open!!! BAD!!
                Exit Function
            End If

            debugCount = debugCount + 1
            If (debugCount > 2000) Then debugCount = 0
        Loop Until (curPos < 1)

        Call FileNum_Close(pdfFileNum) 'BE SURE TO CLOSE THE FILE - xref returns false if file already open!!! BAD!!
        PDFread_GetRootID = False

    End Function

    Private Function PDFread_GetRootInfo(ByVal pdfFileName As String _
                               , ByVal pdfRootOffset As Long _
                               , ByRef pagetreeID As Integer _
                               , ByRef pagetreeGen As Integer _
                               , ByRef namesdictID As Integer _
                               , ByRef namesdictGen As Integer) As Boolean

        pagetreeID = 0
        pagetreeGen = 0
        namesdictID = 0
        namesdictGen = 0

        Dim curPos As Long = pdfRootOffset
        Dim curItem As String

        Dim pdfFileNum As Long
        Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFileNum)
        Do
            curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
            curItem = PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)
            If StrComp(curItem, "/pages", vbTextCompare) = 0 Then
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
                pagetreeID = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'next item is generation number
                pagetreeGen = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
            End If
            If StrComp(curItem, "/names", vbTextCompare) = 0 Then
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1)
                namesdictID = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
                curPos = PDFfile_FindNextStopPos(pdfFileName, curPos, pdfFileNum, -1) 'next item is generation number
                namesdictGen = CInt(Val(PDFfile_ReadItem(pdfFileName, curPos, pdfFileNum)))
            End If
            If StrComp(curItem, "endobj", vbTextCompare) = 0 Then
                Exit Do
            End If
        Loop Until (curPos < 1)
        Call FileNum_Close(pdfFileNum)

        'generation number 0 is valid, only a missing page tree ID means not found
        If (pagetreeID = 0) Then
            Return False
        End If
        Return True

    End Function

    Public Function PDFread_GetPageOffsetArray(ByVal pdfFileName As String, _
                                               ByRef pageOffsetArray() As Long, _
                                               ByRef pageCount As Integer, _
                                      Optional ByVal openFileNumber As Long = -1) As Boolean
        'PURPOSE: Return the file offsets of all page objects, in the order of PDFread_GetPagetreeInfo
        '         (root -> page tree -> pages), so index i of both lists is the same page.
        '         - returns False when the root, the page tree or its kids were not found (pageCount 0).

        pageCount = 0
        ReDim pageOffsetArray(0)

        Dim rootID, rootGen As Integer
        If PDFread_GetRootID(pdfFileName, rootID, rootGen) = False Then Return False
        Dim rootOffset As Long = PDFread_FindResource(pdfFileName, rootID, rootGen, openFileNumber).resOffset
        If rootOffset < 1 Then Return False

        Dim pagetreeID, pagetreeGen, namesdictID, namesdictGen As Integer
        If PDFread_GetRootInfo(pdfFileName, rootOffset, pagetreeID, pagetreeGen, namesdictID, namesdictGen) = False Then Return False
        Dim pagetreeOffset As Long = PDFread_FindResource(pdfFileName, pagetreeID, pagetreeGen, openFileNumber).resOffset
        If pagetreeOffset < 1 Then Return False

        Dim pgObjIDs() As Integer = New Integer(0) {}
        Dim pgObjGens() As Integer = New Integer(0) {}
        Dim pgCount As Integer
        If PDFread_GetPagetreeInfo(pdfFileName, pagetreeOffset, pgObjIDs, pgObjGens, pgCount) = False Then Return False

        If pgCount > 0 Then
            ReDim pageOffsetArray(pgCount - 1)
            Dim i As Integer
            For i = 0 To pgCount - 1
                pageOffsetArray(i) = PDFread_FindResource(pdfFileName, pgObjIDs(i), pgObjGens(i), openFileNumber).resOffset
            Next i
        End If
        pageCount = pgCount
        Return True

    End Function

    Public Sub PDFtest_ParseRootRecursive(ByVal pdfFileName As String)

        Dim lastTime As String = TimeString
        Dim retBool As Boolean
        Dim rootGen, rootID As Integer
        retBool = PDFread_GetRootID(pdfFileName, rootID, rootGen)
        Dim retLong As Long = PDFread_FindResource(pdfFileName, rootID, rootGen, -1).resOffset
        MsgBox("Found Root (and loaded resources)  " & lastTime & " - " & TimeString)


        lastTime = TimeString
        Dim resReqIDs(0), resReqGens(0), reqCount As Integer
        Call PDFread_GetResourceRequirements( _
                pdfFileName, _
                retLong, _
                resReqIDs, _
                resReqGens, _
                reqCount, _
                -1, _
                True, _
                0)
        MsgBox("Enumerated " & reqCount & " resources.   " & lastTime & " - " & TimeString)

    End Sub

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_Line_RGB(ByVal pdfFileName As String, _
                                                    ByVal lineX1 As Double, _
                                                    ByVal lineY1 As Double, _
                                                    ByVal lineX2 As Double, _
                                                    ByVal lineY2 As Double, _
                                                    ByVal lineWidth As Double, _
                                                    ByVal lineRed As Integer, _
                                                    ByVal lineGreen As Integer, _
                                                    ByVal lineBlue As Integer, _
                           Optional ByVal openFileNumber As Long = -1) As Boolean
        'build the stream and write it to the end of the PDF file

        Dim stream_line As String = PDF_BuildStreamEntry_Line_RGB(lineX1, lineY1, lineX2, lineY2, lineWidth, lineRed, lineGreen, lineBlue)
        Return PDFwrite_WriteString(pdfFileName, stream_line, openFileNumber, -1)

    End Function

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_RectRGB(ByRef pdfFileName As String, _
                                                   ByVal rectX As Double, _
                                                   ByVal rectY As Double, _
                                                   ByVal rectWidth As Double, _
                                                   ByVal rectHeight As Double, _
                                                   ByVal rectRed As Integer, _
                                                   ByVal rectGreen As Integer, _
                                                   ByVal rectBlue As Integer, _
                           Optional ByVal openFileNumber As Long = -1) As Boolean
        If (rectWidth = 0 And rectHeight = 0) Then
            Return True
        End If

        'build the stream and write it to the end of the PDF file

        Dim stream_rect As String = PDF_BuildStreamEntry_Rect_RGB(rectX, rectY, rectWidth, rectHeight, rectRed, rectGreen, rectBlue)
        Return PDFwrite_WriteString(pdfFileName, stream_rect, openFileNumber, -1)

    End Function

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_RectCMYK(ByRef pdfFileName As String, _
                                                    ByVal rectX As Double, _
                                                    ByVal rectY As Double, _
                                                    ByVal rectWidth As Double, _
                                                    ByVal rectHeight As Double, _
                                                    ByVal rectCyan As Double, _
                                                    ByVal rectMagenta As Double, _
                                                    ByVal rectYellow As Double, _
                                                    ByVal rectBlack As Double, _
                           Optional ByVal openFileNumber As Long = -1) As Boolean
        If (rectWidth = 0 And rectHeight = 0) Then
            Return True
        End If

        'build the stream and write it to the end of the PDF file

        Dim stream_rect As String = PDF_BuildStreamEntry_Rect_CMYK(rectX, rectY, rectWidth, rectHeight, rectCyan, rectMagenta, rectYellow, rectBlack)
        Return PDFwrite_WriteString(pdfFileName, stream_rect, openFileNumber, -1)

    End Function

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_RectRGBtoCMYK(ByRef pdfFileName As String, _
                                                         ByVal rectX As Double, _
                                                         ByVal rectY As Double, _
                                                         ByVal rectWidth As Double, _
                                                         ByVal rectHeight As Double, _
                                                         ByVal rectRed As Integer, _
                                                         ByVal rectGreen As Integer, _
                                                         ByVal rectBlue As Integer, _
                           Optional ByVal openFileNumber As Long = -1) As Boolean
        If (rectWidth = 0 And rectHeight = 0) Then
            Return True
        End If

        Dim tmpCyan, tmpMagenta, tmpYellow, tmpBlack As Double
        Call PDF_Color_RGB_2_CMYK100(rectRed, rectGreen, rectBlue, tmpCyan, tmpMagenta, tmpYellow, tmpBlack)
        tmpCyan = tmpCyan * 255 / 100
        tmpMagenta = tmpMagenta * 255 / 100
        tmpYellow = tmpYellow * 255 / 100
        tmpBlack = tmpBlack * 255 / 100

        'build the stream and write it to the end of the PDF file

        Return PDFwrite_AddPageObject_RectCMYK(pdfFileName, rectX, rectY, rectWidth, rectHeight, tmpCyan, tmpMagenta, tmpYellow, tmpBlack, openFileNumber)

    End Function

    ' ************************************************************************************************************************************
    ' **********************************************  ADD GRAPHICS OBJECTS  **************************************************************
    ' ************************************************************************************************************************************
    'Find the right MediaBox size - these are 2 POINTS. try /CropBox as well.
    'For /CropBox (the allowable area of data) you can then write the data out.
    '   -Instead of using a /MediaBox or /CropBox in the page header, PDF allows you
    '    to specify the actual box size and positio within the contents area.

    ''' <SUMMARY>
    '''  DOES: At this point, graphic state is saved on the stack
    '''        and each time an object wants to change the graphic state, it can do
    '''        without regard for leaving an effect on subsequent objects.
    '''  NOTE: Fonts do not need to be set with this command.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_InvokeExtGState(ByRef pdfFileName As String, _
                                                           ByVal pdfExtGStateID As String, _
                                                  Optional ByVal openFileNumber As Long = -1) As Boolean
        'write the new page graphic object to the end of the PDF file

        Dim tmpStream As String = PDF_BuildStreamEntry_SetGState(pdfExtGStateID)
        Dim retBool As Boolean = PDFwrite_WriteString(pdfFileName, tmpStream, openFileNumber, -1)

        Call ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, pdfExtGStateID)

        Return retBool

    End Function

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_SetNonStrokingColorRGB(ByRef pdfFileName As String, _
                                                                  ByVal rVal As Integer, _
                                                                  ByVal gVal As Integer, _
                                                                  ByVal bVal As Integer, _
                                                         Optional ByVal openFileNumber As Long = -1) As Boolean
        'build the stream and write it to the end of the PDF file

        Dim streamString As String = PDF_BuildStreamEntryEx_SetNonStrokingColor_RGB(rVal, gVal, bVal)
        Return PDFwrite_WriteString(pdfFileName, streamString, openFileNumber, -1)

    End Function

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_SetStrokingColorRGB(ByRef pdfFileName As String, _
                                                               ByVal rVal As Integer, _
                                                               ByVal gVal As Integer, _
                                                               ByVal bVal As Integer, _
                                                      Optional ByVal openFileNumber As Long = -1) As Boolean
        'build the stream and write it to the end of the PDF file

        Dim streamString As String = PDF_BuildStreamEntryEx_SetStrokingColor_RGB(rVal, gVal, bVal)
        Return PDFwrite_WriteString(pdfFileName, streamString, openFileNumber, -1)

    End Function

    ' ************************************************************************************************************************************
    ' **********************************************  ADD TEXT OBJECTS  ******************************************************************
    ' ************************************************************************************************************************************

    ''' <SUMMARY>
    ''' Annotate and write user input data to the PDF page as a page object.
    ''' - Updates page stream with new object to be displayed on this page.
    ''' </SUMMARY>
    Public Function PDFwrite_AddPageObject_Text(ByVal pdfFileName As String, _
                                                ByVal pdfText As String, _
                                                ByVal txtX As Double, _
                                                ByVal txtY As Double, _
                                                ByVal pdfFontID As String, _
                                                ByVal pdfFontSize As Single, _
                                                ByVal txtRotation As Integer, _
                                                ByVal txtRed As Integer, _
                                                ByVal txtGreen As Integer, _
                                                ByVal txtBlue As Integer, _
                                                ByVal txtHscale As Double, _
                                                ByVal txtAdditionalSpaceWidth_Points As Double, _
                                       Optional ByVal openFileNumber As Long = -1) As Boolean
        If (pdfText.Length < 1) Then
            Return True
        End If

        'build the stream and write it to the end of the PDF file
        Dim text_stream As String = PDF_BuildStreamEntry_Text(pdfText, pdfText.Length _
                                                              , txtX, txtY _
                                                              , pdfFontID, pdfFontSize, txtRotation _
                                                              , txtRed, txtGreen, txtBlue _
                                                              , txtHscale, txtAdditionalSpaceWidth_Points)
        Dim retBool As Boolean = PDFwrite_WriteString(pdfFileName, text_stream, openFileNumber, -1)

        Call ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)

        Return retBool

    End Function

End Class
