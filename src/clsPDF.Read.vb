Partial Friend Class clsPDF

    Private PDFread_RES_CurrentFLen As Long

    Public Function PDFwrite_AddRes_ImageDataS_Group4(ByVal pdfFileName As String,
            ByVal imgData As String, ByVal imgDataLen As Integer,
            ByVal imgWidth As Integer, ByVal imgHeight As Integer,
            ByVal pdfImageID As String, ByVal EncodedByteAlign As Boolean,
            Optional ByVal pdfOpenFileNumber As Long = -1,
            Optional ByVal bboxWidth As Double = -1, Optional ByVal bboxHeight As Double = -1) As Boolean
        'add a CCITT Group 4 (1-bit) image XObject resource to the pdf file, using
        'an extra Flate compression of the image data when that makes it smaller

        If imgDataLen < 1 Then Return False

        'images can not be added while a page stream is open
        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'close an open form XObject first
        If PDFwrite_FormStreamStartOffset > 0 Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        Dim resID As Integer = PDFwrite_NextID
        Dim resGen As Integer = 0
        Dim origName As String = ""
        origName = pdfImageID

        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            'the same image was already written, re-use its resource
            Dim resMap As pdfResourceIDMap
            resMap = PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            Call PDFwrite_AddImageResToArray(resMap.resObjID, resMap.resObjGen, resMap.resObjOffset, pdfImageID, origName)
            Return True
        End If

        Dim retVal As Boolean
        Dim objHeader As String

        Dim alignStr As String = ""
        If EncodedByteAlign Then alignStr = "/EncodedByteAlign true/EndOfBlock false"

        Dim trimBoxStr As String = ""
        If bboxWidth > 0 AndAlso bboxHeight > 0 Then trimBoxStr = "/TrimBox[0 " & PDF_FormatNumber(bboxHeight) & " " & PDF_FormatNumber(bboxWidth) & " 0]"

        Dim compressedData As String = ""
        Call StreamFilter_Deflate_CompressString(imgData, compressedData)

        If compressedData.Length + 25 < imgDataLen Then
            'use the Flate compressed version
            imgData = compressedData
            imgDataLen = compressedData.Length
            objHeader = resID & " " & resGen & " obj" & vbLf &
                "<</Type/XObject/Subtype/Image/ImageMask true/Filter[/FlateDecode/CCITTFaxDecode]/DecodeParms[<<>> <</K -1/Columns " &
                imgWidth & alignStr & ">>]/BitsPerComponent 1/Width " & imgWidth & "/Height " & imgHeight &
                "/Length " & imgDataLen & trimBoxStr & ">>stream" & vbLf
        Else
            objHeader = resID & " " & resGen & " obj" & vbLf &
                "<</Type/XObject/Subtype/Image/ImageMask true/Filter/CCITTFaxDecode/DecodeParms<</K -1/Columns " &
                imgWidth & alignStr & ">>/BitsPerComponent 1/Width " & imgWidth & "/Height " & imgHeight &
                "/Length " & imgDataLen & trimBoxStr & ">>stream" & vbLf
        End If

        Dim resOffset As Long
        resOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        retVal = PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, resOffset, "/XObject", 0, 0)
        retVal = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, origName)

        retVal = PDFwrite_WriteString(pdfFileName, objHeader, pdfOpenFileNumber, -1)
        retVal = PDFwrite_WriteString(pdfFileName, imgData, pdfOpenFileNumber, -1)
        retVal = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber, -1)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return retVal
    End Function

    Private Function PDFfile_FindNextEOLpos(ByVal pdfFileName As String,
            ByVal currPos As Long, ByVal openFileNumber As Long) As Long
        ' (FILE COMPATIBILITY NOTE: only works for 32-bit or less file sizes!)
        'search current .pdf (main) file data, starting at {currPos}, up until
        'the next occurrence of an EOL (CR or LF) character

        Dim onePDFbytes() As Byte
        Dim pdfByteNum As Integer
        Dim pdfFSize As Long
        Dim seekOffset As Long
        Dim bytesAtATime As Integer
        Dim fgOffset As Integer
        Dim p As Integer
        Dim aByte As Integer
        Dim arrayIndex As Integer
        Dim lastPDFByteIndex As Integer
        Dim totalBytesRead As Integer
        Dim chunkIndex As Integer
        Dim fn As Long

        fn = openFileNumber

        'get the file size, or re-use the already-known size
        If StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then
            pdfFSize = PDFread_RES_CurrentFLen
        Else
            pdfFSize = FileNum_GetFileSize(fn)
        End If

        seekOffset = currPos + 1
        If seekOffset > pdfFSize Then
            Return -1
        End If

        'read chunk of data from pdf (main)
        bytesAtATime = 4000
        chunkIndex = 0
        totalBytesRead = 0
        ReDim onePDFbytes(bytesAtATime - 1)
        Do
            Call FileNum_Binary_GetBytes(fn, seekOffset, -1, onePDFbytes)
            For fgOffset = 0 To bytesAtATime - 1
                aByte = onePDFbytes(fgOffset)
                If aByte = 10 Or aByte = 13 Then
                    PDFfile_FindNextEOLpos = seekOffset + fgOffset
                    Exit Do
                End If
            Next fgOffset

            chunkIndex = chunkIndex + 1

            seekOffset = seekOffset + bytesAtATime
            totalBytesRead = totalBytesRead + bytesAtATime
            If totalBytesRead > 10000 Then
                totalBytesRead = 0
            End If
        Loop While seekOffset <= pdfFSize
    End Function

    Private Function PDFfile_FindNextStopPos(ByVal pdfFileName As String,
            ByVal currPos As Long, Optional ByVal openFileNumber As Long = -1,
            Optional ByVal pdfFileLength As Long = -1) As Long
        'search current .pdf (main) file data, starting at {currPos}, for the start of
        'the NEXT pdf 'item': the next delimiter char, or the first non-space char after
        'white space.  "<<" and ">>" are one item, any other delimiter (except "/") at
        '{currPos} is a one-character item
        '
        'return that position (always > currPos), or 0 if no item follows before the
        'end of the file (or before {pdfFileLength}, when passed)

        PDFread_InitConstants()

        Dim fn As Long
        If openFileNumber < 1 Then
            On Error GoTo exitFunct
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
            On Error GoTo 0
        Else
            fn = openFileNumber
        End If

        'get the file size, or re-use the already-known size
        Dim pdfFSize As Long
        If pdfFileLength > 0 Then
            pdfFSize = pdfFileLength
        ElseIf Len(PDFread_RES_CurrentFN) > 0 AndAlso StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then
            pdfFSize = PDFread_RES_CurrentFLen
        Else
            pdfFSize = FileNum_GetFileSize(fn)
        End If

        Dim retPos As Long = 0

        If currPos >= 1 And currPos <= pdfFSize Then
            Dim bytesAtATime As Integer = 4000
            Dim onePDFbytes() As Byte
            Dim seekOffset As Long = currPos
            Dim chunkLen As Integer
            Dim fgOffset As Integer
            Dim firstOffset As Integer = 1
            Dim aByte As Integer
            Dim itemEnded As Boolean = False

            'read chunk of data from pdf (main), the first byte is the item at currPos
            ReDim onePDFbytes(bytesAtATime - 1)
            chunkLen = CInt(Math.Min(bytesAtATime, pdfFSize - seekOffset + 1))
            Call FileNum_Binary_GetBytes(fn, seekOffset, chunkLen, onePDFbytes)

            aByte = onePDFbytes(0)
            If PDFread_SpaceChars(aByte) Then
                itemEnded = True
            ElseIf PDFread_DelimiterChars(aByte) And aByte <> 47 Then
                'one-character item (or "<<", ">>"), the next item starts right after it
                itemEnded = True
                If (aByte = 60 Or aByte = 62) And chunkLen > 1 Then
                    If onePDFbytes(1) = aByte Then firstOffset = 2
                End If
            End If

            Do
                For fgOffset = firstOffset To chunkLen - 1
                    aByte = onePDFbytes(fgOffset)
                    If PDFread_SpaceChars(aByte) Then
                        itemEnded = True
                    ElseIf itemEnded Or PDFread_DelimiterChars(aByte) Then
                        retPos = seekOffset + fgOffset
                        Exit Do
                    End If
                Next fgOffset

                seekOffset = seekOffset + chunkLen
                If seekOffset > pdfFSize Then Exit Do
                chunkLen = CInt(Math.Min(bytesAtATime, pdfFSize - seekOffset + 1))
                Call FileNum_Binary_GetBytes(fn, seekOffset, chunkLen, onePDFbytes)
                firstOffset = 0
            Loop
        End If

        If openFileNumber < 1 Then FileNum_Close(fn)
        Return retPos

exitFunct:
        Return 0
    End Function

    Private Function PDFread_ObjHeaderStr_FindNextStopPos(ByVal headerStr As String, ByVal currPos As Integer) As Integer
        'scan the !passed! string ({headerStr}), starting at {currpos}, looking for the
        'end of the current 'text' being evaluated (when whitespace or a delimeter is
        'encountered, etc.)
        '
        'return the position AFTER the found 'stop' (which, may or may not be the same as {currPos}
        'if {currPos} was an 'end-of-text' char to begin with)
        'return (length of string + 1) if NO more 'stop' chars were found before EOS (end-of-string)
        Dim strLen As Integer
        Dim k As Integer, chrAsc As Integer
        Dim lastType_Space As Integer
        Dim lastType_Space_Pos As Integer
        Dim nextStopPos As Integer
        Dim nextChar As String

        nextStopPos = -1
        lastType_Space = -1
        lastType_Space_Pos = -1

        'check the char AT currPos.   IF it is a 'typically-paired,
        'doubleable delimiter' char ("<",">"), AND it is IMMEDIATELY
        'followed by the same char, then currPos MUST be incremented to
        'account for them (only <<,>> are currently known about)
        nextChar = Mid(headerStr, currPos, 1)
        If nextChar = "<" Then
            If Mid(headerStr, currPos + 1, 1) = "<" Then
                currPos = currPos + 1
            End If
        ElseIf nextChar = ">" Then
            If Mid(headerStr, currPos + 1, 1) = ">" Then
                currPos = currPos + 1
            End If
        End If

        'scan forward
        strLen = headerStr.Length
        For k = (currPos - 1) + 1 To strLen - 1
            chrAsc = Asc(headerStr.Chars(k))

            If PDFread_SpaceChars(chrAsc) = True Then
                lastType_Space = chrAsc
                lastType_Space_Pos = k
            Else
                If PDFread_DelimiterChars(Asc(headerStr.Chars(k))) = True Then
                    nextStopPos = k + 1
                    Return nextStopPos
                Else
                    'not a space (including tab), not a delimiter (including HTAB), must be normal data...
                    If lastType_Space <> -1 Then
                        nextStopPos = k + 1
                        Return nextStopPos
                    End If
                End If
            End If
        Next

        'if no new type-change was found before EOS, return value that
        'is 1 higher than the length of the passed string
        '
        'note:  This only really happens when scanning for the next non-space char
        '       starting at a position beyond the last REAL non-space char in the string
        Return headerStr.Length + 1
    End Function

    Private Function PDFread_ObjHeaderStr_CleanWhiteSpace(ByVal headerStr As String) As String
        'return a version of {headerstr} with all white space characters replaced with
        'a single space char (convenient for later 'item' parsing using .Split(" "), or
        'predictable-offset-scanning-and-retrieval)

        If IsNothing(headerStr) Then Return ""

        PDFread_InitConstants()

        Dim strLen As Integer
        Dim k As Integer, chrAsc As Integer
        Dim newVersion As System.Text.StringBuilder
        Dim lastType_Space As Integer

        strLen = headerStr.Length
        newVersion = New System.Text.StringBuilder

        lastType_Space = 120

        For k = 0 To headerStr.Length - 1
            chrAsc = Asc(headerStr.Chars(k))

            If PDFread_SpaceChars(chrAsc) = False Then
                'not a space (including tab), must be normal data...
                If PDFread_SpaceChars(lastType_Space) = True Then
                    newVersion.Append(" ")
                End If
                newVersion.Append(headerStr.Chars(k))
            End If

            lastType_Space = chrAsc
        Next

        Return newVersion.ToString
    End Function

    Private Function PDFread_ObjHeaderStr_FindNextEOLpos(ByVal headerStr As String, ByVal currPos As Integer) As Integer
        '(currPos is not used by this function...yet)

        'scan the !passed! string ({headerStr}) looking for the
        'next CR or LF char

        'LIMITATIONS:  currently designed to handle reading a text-mode file
        'c:\x\psamples\PDF_Title_Refs.pdf !

        '*if {currpos} is pointing to a CR char, it SHOULD simply be considered an EOS
        'char at that point (no need to seek for the next LF, etc.)
        '
        'return the position AFTER the found EOL
        'return 0 if NO more EOL chars were found before EOS (end-of-string)
        Dim strLen As Integer
        Dim k As Integer, chrAsc As Integer

        strLen = headerStr.Length

        For k = 0 To strLen - 1
            chrAsc = Asc(headerStr.Chars(k))

            If (chrAsc = 10) Or (chrAsc = 13) Then
                Return k + 1
            End If
        Next

        'no CR or LF was encountered before the end of the string
        Return 0
    End Function

    Private Function PDFread_ObjHeaderStr_ReadItem(ByVal headerStr As String, ByVal itemPos As Integer) As String
        'return the PDF (simple) 'item' located at {itemPos} in an
        'already-read pdf 'header' whitespace-cleaned string (ie: an 'object' definition header)
        'PDFs divide almost all simple items with a space char, or a
        'defined 'delimiter' char (),<>{}/%[]  )

        'RETURN "" if itempos is 0

        'BLOCKCOPY: restrict this function to '/SLASH' or '<DOUBLED>' or '>DOUBLED<' or '[' or ']' 'delimiter' items?!

        If itemPos = 0 Then Return ""

        Dim stopPos As Integer
        Dim startPos As Integer
        Dim theItem As String, p As Integer, k As Integer
        startPos = itemPos

CheckStartAgain:
        stopPos = PDFread_ObjHeaderStr_FindNextStopPos(headerStr, itemPos)
        If stopPos = startPos Then
            startPos = startPos + 1
            GoTo CheckStartAgain
        End If
        If stopPos < startPos Then
            Return ""
        End If
        theItem = Mid(headerStr, itemPos, (stopPos - 1) - startPos + 1)

        For k = Len(theItem) To 1 Step -1
            p = Asc(Mid(theItem, k, 1))
            If p <> 0 And
                    p <> 9 And
                    p <> 10 And
                    p <> 12 And
                    p <> 13 And
                    p <> 32 Then
                theItem = Left(theItem, k)
                Exit For
            End If
        Next

        Return theItem
    End Function

    Public Function PDFfile_GetResourceInfoFromOffset(ByVal pdfFileName As String,
            ByVal pdfResOffset As Long, ByRef objID As Integer, ByRef objGen As Integer,
             Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim fn As Long
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
        Else
            fn = openFileNumber
        End If

        Dim pdfItemPos As Long
        Dim tIDstr As String, tGENstr As String, tOBJstr As String
        pdfItemPos = pdfResOffset
        tIDstr = PDFfile_ReadItem(pdfFileName, pdfItemPos, fn)
        pdfItemPos = PDFfile_FindNextStopPos(pdfFileName, pdfItemPos, fn, -1)
        tGENstr = PDFfile_ReadItem(pdfFileName, pdfItemPos, fn)
        pdfItemPos = PDFfile_FindNextStopPos(pdfFileName, pdfItemPos, fn, -1)
        tOBJstr = PDFfile_ReadItem(pdfFileName, pdfItemPos, fn)
        If StrComp(tOBJstr, "obj", CompareMethod.Text) = 0 Then
            objID = CInt(Val(tIDstr))
            objGen = CInt(Val(tGENstr))

            PDFfile_GetResourceInfoFromOffset = True
        Else
            objID = -1
            objGen = -1

            PDFfile_GetResourceInfoFromOffset = False
        End If

        If openFileNumber < 1 Then FileNum_Close(fn)
    End Function

    Public Function PDFfile_ReadItem(ByVal pdfFileName As String,
                ByVal itemPos As Long, Optional ByVal openFileNumber As Long = -1) As String
        'read and return the PDF (simple) 'item' located at {itemPos}
        'PDFs divide all simple items with a space char or a
        'defined 'delimiter' char (),<>{}/%[]  )
        'this is used only on the main pdf file

        'BLOCKCOPY: restrict this function to '/SLASH' or '<DOUBLED>' or '>DOUBLED<' or '[' or ']' 'delimiter' items?!

        Dim stopPos As Long
        Dim p As Integer, k As Integer

        'open pdf (main) as BINARY file
        Dim startPos As Long
        startPos = itemPos
        Dim fn As Long
        If openFileNumber < 1 Then
            On Error GoTo exitFunct
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
            On Error GoTo 0
        Else
            fn = openFileNumber
        End If

CheckStartAgain:
        'read pdf data up to expected length
        stopPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)

        If stopPos = startPos Then
            startPos = startPos + 1
            GoTo CheckStartAgain
        End If
        If stopPos < startPos Then
            If openFileNumber < 1 Then FileNum_Close(fn)
            Return ""
        End If

        Dim theItem As String
        theItem = Space(CInt((stopPos - 1) - startPos + 1))
        Call FileNum_Binary_GetString(fn, startPos, -1, theItem)

        If openFileNumber < 1 Then FileNum_Close(fn)

        For k = Len(theItem) To 1 Step -1
            p = Asc(Mid(theItem, k, 1))
            If p <> 0 And
                    p <> 9 And
                    p <> 10 And
                    p <> 12 And
                    p <> 13 And
                    p <> 32 Then
                theItem = Left(theItem, k)
                Exit For
            End If
        Next

        Return theItem

exitFunct:
        Return ""
    End Function

    Private Function PDFread_ReadBytes(ByVal pdfFileName As String,
            ByVal itemPos As Long, ByVal numBytes As Integer,
            ByRef retBytes() As Byte, Optional ByVal openFileNumber As Long = -1) As Boolean
        'read {numBytes} raw bytes located at {itemPos} into {retBytes}
        'this is used only on the main pdf file

        Dim stopPos As Long
        Dim p As Integer, k As Integer

        'open pdf (main) as BINARY file
        Dim startPos As Long
        startPos = itemPos
        Dim fn As Long
        If openFileNumber < 1 Then
            On Error GoTo exitFunct
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
            On Error GoTo 0
        Else
            fn = openFileNumber
        End If

        ReDim retBytes(numBytes - 1)
        Call FileNum_Binary_GetBytes(fn, itemPos, numBytes, retBytes)

        If openFileNumber < 1 Then FileNum_Close(fn)

        Return True

exitFunct:
        If openFileNumber < 1 Then FileNum_Close(fn)
        Return False
    End Function

    Public Function PDFread_GetFileFontArray(ByVal pdfFileName As String,
                    ByRef pdfFontNameArray() As String, ByRef pdfFontOffsetArray() As Long,
                    ByRef pdfFontCount As Integer,
                   Optional ByVal openFileNumber As Long = -1) As Boolean
        'return a list of each (current) font name/pdf object pair currently
        'listed in the pdf file

        'given that this is the FIRST funct called after the pdf file is loaded by
        'READLoadPDF, load any required global variables used by the other PDFREAD functions here!

        'load all resource details into the RESarray
        Call PDFread_LoadFileResources(pdfFileName, openFileNumber)

        Dim pdfFontBlockSize As Integer
        pdfFontBlockSize = 10
        ReDim pdfFontNameArray(pdfFontBlockSize)
        ReDim pdfFontOffsetArray(pdfFontBlockSize)
        pdfFontCount = 0

        Dim k As Integer
        Dim fontName As String
        Dim tSubtype As String

        For k = 0 To PDFread_RES_Count - 1
            If StrComp(PDFread_RES_Array(k).resType, "/font", CompareMethod.Text) = 0 Then
                tSubtype = PDFread_GetFontInfo_Subtype(PDFread_RES_Array(k).resFileName, PDFread_RES_Array(k).resOffset, openFileNumber)
                If InStr(1, tSubtype, "CIDFontType", CompareMethod.Text) = 0 Then
                    fontName = PDFread_GetFontInfo_FontName(PDFread_RES_Array(k).resFileName, PDFread_RES_Array(k).resOffset, openFileNumber)
                    If Len(fontName) > 0 Then
                        If pdfFontCount > pdfFontBlockSize Then
                            pdfFontBlockSize = pdfFontBlockSize + 10
                            ReDim Preserve pdfFontNameArray(pdfFontBlockSize)
                            ReDim Preserve pdfFontOffsetArray(pdfFontBlockSize)
                        End If
                        pdfFontNameArray(pdfFontCount) = fontName
                        pdfFontOffsetArray(pdfFontCount) = PDFread_RES_Array(k).resOffset
                        pdfFontCount = pdfFontCount + 1
                    End If
                Else
                    'SKIP this resource, it appears to be an IDENTITY-H (UID) embedded type
                End If
            End If
        Next

        If pdfFontCount = 0 Then
            ReDim pdfFontNameArray(0)
            ReDim pdfFontOffsetArray(0)
        Else
            ReDim Preserve pdfFontNameArray(pdfFontCount - 1)
            ReDim Preserve pdfFontOffsetArray(pdfFontCount - 1)
        End If

        Return True
    End Function

    Public Function PDFread_GetFontInfo_ToUnicode(ByVal pdfFileName As String,
                    ByVal pdfFontOffset As Long,
          Optional ByVal openFileNumber As Long = -1) As String
        'locate and decode the /ToUnicode stream of the specified font resource
        '
        'currently always returns ""
        Dim seekStr As String
        Dim tStr As String
        Dim tOffset As Long
        Dim tChrID As Integer, tResID As Integer, tMarker As Integer
        Dim tBytes(0) As Byte, tBytesLen As Long
        Dim tFilterStr As String = ""
        Dim decodedLen As Integer = 0

        seekStr = ""
        tStr = ""
        seekStr = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/ToUnicode", openFileNumber)
        If Right(seekStr, 2) = "_R" Then
            'indirect
            tChrID = CInt(Val(seekStr))
            tMarker = InStr(1, seekStr, "_")
            tResID = CInt(Val(Mid(seekStr, tMarker + 1)))
            tOffset = PDFread_FindResource(pdfFileName, tChrID, tResID, openFileNumber).resOffset
            tBytesLen = PDFread_GetResourceStreamLength(pdfFileName, tOffset, openFileNumber)

            tFilterStr = PDFread_GetResourceItemValue(pdfFileName, tOffset,
                            "/Filter", openFileNumber)

            Call PDFread_GetResourceStreamBytes_Decoded(pdfFileName, tOffset, tBytes, decodedLen, openFileNumber)
        End If

        Return tStr
    End Function

    Public Function PDFread_GetFontInfo_FontName(ByVal pdfFileName As String,
                    ByVal pdfFontOffset As Long,
          Optional ByVal openFileNumber As Long = -1) As String
        'get the NAME of the specified font resource, and modify as needed
        '
        'if not found, return ""
        Dim tStr As String
        Dim tDesc As String = ""
        Dim tOffset As Long
        Dim tChrID As Integer, tResID As Integer, tMarker As Integer

        tDesc = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/BaseFont", openFileNumber)
        tStr = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FontDescriptor", openFileNumber)
        If Right(tStr, 2) = "_R" Then
            'indirect
            tChrID = CInt(Val(tStr))
            tMarker = InStr(1, tStr, "_")
            tResID = CInt(Val(Mid(tStr, tMarker + 1)))
            tOffset = PDFread_FindResource(pdfFileName, tChrID, tResID, openFileNumber).resOffset
            tStr = PDFread_GetResourceItemValue(pdfFileName, tOffset,
                            "/FontName", openFileNumber)

            If Mid(tStr, 8, 1) = "+" Then
                tStr = Mid(tStr, 9)
            Else
                tStr = Mid(tStr, 2)
            End If

            PDFread_GetFontInfo_FontName = tStr
        Else
            'direct, use the /BaseFont value
            If Mid(tDesc, 8, 1) = "+" Then
                tDesc = Mid(tDesc, 9)
            Else
                tDesc = Mid(tDesc, 2)
            End If

            PDFread_GetFontInfo_FontName = tDesc
        End If
    End Function

    Public Function PDFread_GetPagetreeInfo(ByVal pdfFileName As String,
            ByVal pdfPagetreeOffset As Long, ByRef pgObjIDs() As Integer,
            ByRef pgObjGens() As Integer, ByRef pgCount As Integer) As Boolean
        Return PDFread_GetPagetreeInfo(pdfFileName, pdfPagetreeOffset, pgObjIDs, pgObjGens, pgCount,
                                       New System.Collections.Generic.HashSet(Of Long))
    End Function

    Private Function PDFread_GetPagetreeInfo(ByVal pdfFileName As String,
            ByVal pdfPagetreeOffset As Long, ByRef pgObjIDs() As Integer,
            ByRef pgObjGens() As Integer, ByRef pgCount As Integer,
            ByVal visitedOffsets As System.Collections.Generic.HashSet(Of Long)) As Boolean
        'expand and parse the pagetree location, and find all page objects
        'mentioned in the tree, and return a list
        'of the object ID/Generation pairs that are /page type resources

        'NOTE: pgCount will contain the number of pages that were found, and
        'each page's objid and objGen will be stored in pgObjIDs and pgObjGens
        '
        'IF pgCount is 0 THEN NO PAGES WERE FOUND, OR ERROR, etc!
        Dim fn As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)

        'NOTE:  This function does NOT rely on , or set ANY global pdfread_ variables

        'locate the pagetree object
        Dim itemPos As Long
        Dim theItem As String

        pgCount = 0
        ReDim pgObjIDs(0)
        ReDim pgObjGens(0)

        itemPos = pdfPagetreeOffset

        visitedOffsets.Add(pdfPagetreeOffset)

        Dim prevPos As Long
        Do
            prevPos = itemPos
            itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
            If itemPos <= prevPos Then
                Call FileNum_Close(fn)
                Return False
            End If
            theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
        Loop Until StrComp(theItem, "/kids", CompareMethod.Text) = 0

        Dim lKidsCount As Integer
        Dim lKidObjID() As Integer, lKidObjGen() As Integer
        Dim kidObjCount As Integer
        Dim kidOBJID As Integer
        Dim kidOBJGEN As Integer
        Dim k As Integer, p As Integer
        Dim cSafety2 As Integer

        ReDim lKidObjID(0)
        ReDim lKidObjGen(0)

        Dim tRes As PDFResource

        cSafety2 = 0
        Do
            prevPos = itemPos
            itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
            If itemPos <= prevPos Then
                Exit Do
            End If
            theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
            If StrComp(theItem, "]") = 0 Then
                Exit Do
            End If
            If StrComp(theItem, "/") = 0 Then
                'safety exit because SOME files don't necessarily use
                'the ']' char to end the list entirely, and seek beyond
                'the end of the KIDS list (during the NEXT LOOP READ)
                Exit Do
            End If
            If StrComp(theItem, "endobj", CompareMethod.Text) = 0 Then
                'safety exit because SOME files don't necessarily use
                'the ']' char to end the list entirely, and seek beyond
                'the end of the KIDS list (during the NEXT LOOP READ)
                Exit Do
            End If

            If Val(theItem) > 0 Then
                kidOBJID = CInt(Val(theItem))
                itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)

                theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                kidOBJGEN = CInt(Val(theItem))

                'get referenced resource details
                tRes = PDFread_FindResource(pdfFileName, kidOBJID, kidOBJGEN, fn)

                '****************************************
                '10-08-17  Some pdf go to the pagetree object, which then goes to the
                'pages object, which then can have multiple pages at that SAME first
                'intermediate tree layer

                'Build a list of each NESTED 'kid' object
                'IF OTHER KIDS ARE FOUND IN THAT NESTED LEVEL, ADD THEM TO THE MAIN LIST?!

                If StrComp(tRes.resType, "/pages", CompareMethod.Text) = 0 Then
                    If Not visitedOffsets.Contains(tRes.resOffset) Then
                        Call PDFread_GetPagetreeInfo(pdfFileName, tRes.resOffset, lKidObjID, lKidObjGen, lKidsCount, visitedOffsets)
                        ReDim Preserve pgObjIDs(pgCount + lKidsCount)
                        ReDim Preserve pgObjGens(pgCount + lKidsCount)
                        For k = 0 To lKidsCount - 1
                            pgObjIDs(k + pgCount) = lKidObjID(k)
                            pgObjGens(k + pgCount) = lKidObjGen(k)
                        Next
                        pgCount = pgCount + lKidsCount
                    End If

                ElseIf StrComp(tRes.resType, "/page", CompareMethod.Text) = 0 Then
                    'increase page size
                    ReDim Preserve pgObjIDs(pgCount)
                    ReDim Preserve pgObjGens(pgCount)

                    'add page info
                    pgObjIDs(pgCount) = kidOBJID
                    pgObjGens(pgCount) = kidOBJGEN

                    'inc page count
                    pgCount = pgCount + 1
                End If

            Else
                'must be some other 'T' item type
            End If

            '**************
            'faulty pdf/improbable cases: increase length?!
            cSafety2 = cSafety2 + 1
            If cSafety2 > 2000 Then
                cSafety2 = 0
            End If

        Loop

        PDFread_GetPagetreeInfo = True

        Call FileNum_Close(fn)
    End Function


    Public Function PDFread_GetPagetreeKids(ByVal pdfFileName As String,
            ByVal pdfPagetreeOffset As Long, ByRef pgObjIDs() As Integer,
            ByRef pgObjGens() As Integer, ByRef pgCount As Integer) As Boolean
        'DIFFERENT than PDFread_GetPagetreeInfo, this function does NOT recursively
        'search the found pagetree kids (looking for embedded further pagetree kids),
        'but rather simply returns a list of pages as found directly in the Kids object,
        'and does NOT investigate further.
        '----------
        'expand and parse the pagetree location, and return a list
        'of the object ID/Generation pairs listed in the Kids array

        'NOTE: pgCount will contain the number of pages that were found, and
        'each page's objid and objGen will be stored in pgObjIDs and pgObjGens
        '
        'IF pgCount is 0 THEN NO PAGES WERE FOUND, OR ERROR, etc!
        Dim fn As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)

        'NOTE:  This function does NOT rely on , or set ANY global pdfread_ variables

        'locate the pagetree object
        Dim itemPos As Long
        Dim theItem As String

        pgCount = 0
        ReDim pgObjIDs(0)
        ReDim pgObjGens(0)

        itemPos = pdfPagetreeOffset

        Dim prevPos As Long
        Do
            prevPos = itemPos
            itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
            If itemPos <= prevPos Then
                Call FileNum_Close(fn)
                Return False
            End If
            theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
        Loop Until StrComp(theItem, "/kids", CompareMethod.Text) = 0

        Dim tRes As PDFResource

        Dim k As Integer, p As Integer
        Dim kidOBJID As Integer, kidOBJGEN As Integer
        Dim cSafety2 As Integer

        cSafety2 = 0
        Do
            prevPos = itemPos
            itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
            If itemPos <= prevPos Then
                Exit Do
            End If
            theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
            If StrComp(theItem, "]") = 0 Then
                Exit Do
            End If
            If StrComp(theItem, "/") = 0 Then
                'safety exit because SOME files don't necessarily use
                'the ']' char to end the list entirely, and seek beyond
                'the end of the KIDS list (during the NEXT LOOP READ)
                Exit Do
            End If
            If StrComp(theItem, "endobj", CompareMethod.Text) = 0 Then
                'safety exit because SOME files don't necessarily use
                'the ']' char to end the list entirely, and seek beyond
                'the end of the KIDS list (during the NEXT LOOP READ)
                Exit Do
            End If

            If Val(theItem) > 0 Then
                kidOBJID = CInt(Val(theItem))
                itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)

                theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                kidOBJGEN = CInt(Val(theItem))

                ReDim Preserve pgObjIDs(pgCount)
                ReDim Preserve pgObjGens(pgCount)
                pgObjIDs(pgCount) = kidOBJID
                pgObjGens(pgCount) = kidOBJGEN
                pgCount = pgCount + 1
            Else
                'must be some other 'T' item type
            End If

            '**************
            'faulty pdf/improbable cases: increase length?!
            cSafety2 = cSafety2 + 1
            If cSafety2 > 2000 Then
                cSafety2 = 0
            End If

        Loop

        PDFread_GetPagetreeKids = True

        Call FileNum_Close(fn)
    End Function

    Public Function PDFread_GetNamestreeNames(ByVal pdfFileName As String,
            ByVal pdfNamestreeOffset As Long, ByRef arrayObjNames() As String,
            ByRef arrayObjIDs() As Integer, ByRef arrayObjGens() As Integer,
            ByRef arrayObjCount As Integer) As Boolean
        '20-03-28  This function needs to be improved much more for more pdf files than
        'just the file(s) that I used for testing, for now this is ONLY intended to retrieve
        'javascript objects
        '---------------------------------------
        'read the namestream and get details for each name on the list
        'excluding NULL (empty) lists

        'populate three arrays with the name, and object data for each name-reference
        Dim fn As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)

        'NOTE:  This function does NOT rely on , or set ANY global pdfread_ variables

        'locate the namestream object
        Dim itemPos As Long
        Dim theItem As String

        arrayObjCount = 0
        ReDim arrayObjNames(0)
        ReDim arrayObjIDs(0)
        ReDim arrayObjGens(0)

        itemPos = pdfNamestreeOffset

        Dim prevPos As Long
        Do
            prevPos = itemPos
            itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
            If itemPos <= prevPos Then
                FileNum_Close(fn)
                Return False
            End If
            theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
            If theItem = "endobj" Then
                Exit Do
            End If
        Loop Until StrComp(theItem, "/Names", CompareMethod.Text) = 0


        If theItem = "endobj" Then
            FileNum_Close(fn)
            PDFread_GetNamestreeNames = False
        Else
            Dim tName As String
            Dim tOBJID As Integer
            Dim tGEN As Integer
            Dim k As Integer, p As Integer
            Dim cSafety2 As Integer

            cSafety2 = 0
            Do
                prevPos = itemPos
                itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
                If itemPos <= prevPos Then
                    Exit Do
                End If
                theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                If StrComp(theItem, "]") = 0 Then
                    Exit Do
                End If
                If StrComp(theItem, "/") = 0 Then
                    'safety exit because SOME files don't necessarily use
                    'the ']' char to end the list entirely, and seek beyond
                    'the end of the list (during the NEXT LOOP READ)
                    Exit Do
                End If
                If StrComp(theItem, "endobj", CompareMethod.Text) = 0 Then
                    'safety exit because SOME files don't necessarily use
                    'the ']' char to end the list entirely, and seek beyond
                    'the end of the list (during the NEXT LOOP READ)
                    Exit Do
                End If

                If Left(theItem, 1) = "(" Then
                    'name
                    itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
                    theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                    tName = theItem

                    itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
                    theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)

                    itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
                    theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                    tOBJID = CInt(Val(theItem))

                    itemPos = PDFfile_FindNextStopPos(pdfFileName, itemPos, fn, -1)
                    theItem = PDFfile_ReadItem(pdfFileName, itemPos, fn)
                    tGEN = CInt(Val(theItem))

                    'add the data
                    ReDim Preserve arrayObjNames(arrayObjCount)
                    ReDim Preserve arrayObjIDs(arrayObjCount)
                    ReDim Preserve arrayObjGens(arrayObjCount)

                    arrayObjNames(arrayObjCount) = tName
                    arrayObjIDs(arrayObjCount) = tOBJID
                    arrayObjGens(arrayObjCount) = tGEN

                    arrayObjCount = arrayObjCount + 1
                End If

                '**************
                'faulty pdf/improbable cases: increase length?!
                cSafety2 = cSafety2 + 1
                If cSafety2 > 2000 Then
                    cSafety2 = 0
                End If

            Loop

            PDFread_GetNamestreeNames = True
            FileNum_Close(fn)
        End If
    End Function

End Class
