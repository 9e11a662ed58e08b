' Locates and reads indirect objects in an existing PDF, and keeps the tables used while writing
' one. On the read side, PDFread_LoadFileResources builds a per-file table from the
' cross-reference data, with one entry per object in use and its /Type, sorted by offset.
' PDFread_FindResource then looks objects up in that table by ID and generation, and the table
' stays cached until the file name or length changes. The token readers start at an object's
' offset and advance item by item with PDFfile_FindNextStopPos and PDFfile_ReadItem; they track
' "(", ")" and "%" items and stop at "stream" or at an "endobj" outside parentheses. The
' ObjHeaderStr functions apply the same scanning to header text already in memory, and the pattern
' adders append a new object to the output, register it in the write tables under PDFwrite_NextID,
' then advance that counter.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Friend Class clsPDF

    ''' <summary>
    ''' Name of the file the write-side tables describe; PDFwrite_GetNumPages compares it, ignoring
    ''' case, before reporting PDFwrite_PageResCount.
    ''' </summary>
    Dim PDFwrite_RES_CurrentFN As String
    ''' <summary>
    ''' Write-side table of objects added to the output, searched linearly by PDFwrite_FindResource;
    ''' only the first PDFwrite_RES_Count entries are in use.
    ''' </summary>
    Dim PDFwrite_RES_Array() As PDFResource
    Dim PDFwrite_RES_Count As Integer

    ''' <summary>
    ''' Write-side page table; PDFwrite_GetPageInfo finds an entry by its 1-based resPageNumber and
    ''' also hands back the entry's index in this array.
    ''' </summary>
    Dim PDFwrite_PageResArray() As pdfResourceIDMap
    Dim PDFwrite_PageResCount As Integer

#Region "Read PDF Resource Functions"

    'fills array retArrayObjIDs with the list of Obj IDs
    Private Function PDFread_GetResourceItemValue_RefArray(ByVal pdfFileName As String,
                                                           ByVal objOffset As Long,
                                                           ByVal objArrayVarName As String,
                                                           ByRef arrayObjIDs() As Integer,
                                                           ByRef arrayObjGens() As Integer,
                                                           ByRef arrayObjCount As Integer) As Boolean

        ' Collects the object references listed under one array entry of the object at objOffset,
        ' always opening and closing the file itself. Items are scanned from objOffset until one
        ' equals objArrayVarName, ignoring case. After that, each item whose Val is above zero is
        ' taken as an object ID and the following item as its generation, until "]", a lone "/" or
        ' "endobj" is reached. Example: "/Kids [ 3 0 R 7 0 R ]" gives IDs 3 and 7, generations 0
        ' and 0, count 2, while "[" and "R" have Val 0 and are passed over.
        Dim inpFileNum As Long
        FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)

        arrayObjCount = 0
        ' With no references both arrays keep one slot while arrayObjCount stays 0, so callers
        ' must loop on the count, not on the array length.
        ReDim arrayObjIDs(0)
        ReDim arrayObjGens(0)
        Dim itmStartPos As Long = objOffset
        Dim nextItem As String
        Do
            itmStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
            nextItem = PDFfile_ReadItem(pdfFileName, itmStartPos, inpFileNum)
            ' An object without the requested entry stops at its own "endobj" and returns False
            ' with a count of 0, instead of scanning on into later objects.
            If nextItem = "endobj" Then Exit Do
        Loop Until StrComp(nextItem, objArrayVarName, CompareMethod.Text) = 0

        If nextItem = "endobj" Then
            FileNum_Close(inpFileNum)
            Return False
        End If

        Dim thisObjID As Integer
        Dim thisObjGn As Integer
        Dim itmCount As Integer = 0
        Do

            itmStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
            nextItem = PDFfile_ReadItem(pdfFileName, itmStartPos, inpFileNum)

            If StrComp(nextItem, "]", CompareMethod.Binary) = 0 Then Exit Do
            If StrComp(nextItem, "/", CompareMethod.Binary) = 0 Then Exit Do
            If StrComp(nextItem, "endobj", CompareMethod.Text) = 0 Then Exit Do
            'check for value to see if reference 'x x R'
            If Val(nextItem) > 0 Then
                ' Any positive number starts a pair, so the pairing assumes the array holds only
                ' "id gen R" references; an ID of 0 is never collected because its Val is not
                ' above zero.
                thisObjID = Val(nextItem)
                ' The generation is consumed here, so on the next pass the "R" item is read and
                ' dropped by the Val test.
                itmStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
                nextItem = PDFfile_ReadItem(pdfFileName, itmStartPos, inpFileNum)
                thisObjGn = Val(nextItem)

                'add this to array
                ReDim Preserve arrayObjIDs(arrayObjCount)
                ' Both arrays grow by one slot per reference, which keeps index i of IDs and
                ' generations describing the same reference.
                ReDim Preserve arrayObjGens(arrayObjCount)
                arrayObjIDs(arrayObjCount) = thisObjID
                arrayObjGens(arrayObjCount) = thisObjGn
                arrayObjCount += 1
            End If

            itmCount += 1
            If itmCount > 2000 Then
                itmCount = 0
            End If
        Loop
        ' True means the entry name was found, even when its array held no references.
        FileNum_Close(inpFileNum)
        Return True
    End Function

    ''' <summary>
    ''' Returns the read-side entry whose ID and generation both match, loading the table for
    ''' pdfFileName first or reusing the cached one. A failed load, a load already in progress, or
    ''' no match all yield a blank PDFResource whose ID, generation and offset are -1 and whose file
    ''' name and type are empty, so callers test resObjID or resOffset against -1. Example: asking
    ''' for 12 0 when the table only has 12 1 yields the -1 entry.
    ''' </summary>
    Private Function PDFread_FindResource(ByVal pdfFileName As String,
                                          ByVal pdfObjID As Integer,
                                          ByVal pdfObjGen As Integer,
                                          Optional ByVal openFileNumber As Long = -1) As PDFResource

        Dim resourceLoaded As Boolean = PDFread_LoadFileResources(pdfFileName, openFileNumber)
        If resourceLoaded Then
            Dim cnt2 As Integer
            Dim cnt3 As Integer = 0
            ' The first match in table order wins; after loading, that order is by file offset.
            For cnt2 = 0 To PDFread_RES_Count - 1
                If PDFread_RES_Array(cnt2).resObjID = pdfObjID Then
                    If PDFread_RES_Array(cnt2).resObjGen = pdfObjGen Then
                        Return PDFread_RES_Array(cnt2)
                    End If
                End If
                cnt3 += 1
                If cnt3 > 2000 Then
                    cnt3 = 0
                End If
            Next cnt2
        End If

        Dim emptyResource As New PDFResource
        emptyResource.resFileName = ""
        emptyResource.resObjGen = -1
        emptyResource.resObjID = -1
        emptyResource.resOffset = -1
        emptyResource.resType = ""
        Return emptyResource
    End Function

    ''' <summary>
    ''' True while PDFread_LoadFileResources fills the table, so that a lookup made during the load
    ''' (an xref stream whose /Length is an indirect object) does not start a second load.
    ''' </summary>
    Private PDFread_RES_Loading As Boolean

    ''' <summary>
    ''' Returns True when the table for this file was already cached, or was just loaded with at
    ''' least one entry. It uses openFileNumber when that is 1 or more, and otherwise opens and
    ''' closes the file itself.
    ''' </summary>
    Private Function PDFread_LoadFileResources(ByVal pdfFileName As String,
                                               Optional ByVal openFileNumber As Long = -1) As Boolean
        'fill the read-side resource table (PDFread_RES_Array) for this file from its xref:
        'one entry per object in use, with its /Type value, sorted by file offset
        'the table is kept while the file name and the file length stay the same

        If PDFread_RES_Loading Then Return False

        Dim inpFileNum As Long
        ' The error handler covers every later step, including the xref reading and the /Type
        ' lookups, so a failure anywhere lands in lfrErr, which clears PDFread_RES_Loading again.
        On Error GoTo lfrErr
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)
        Else
            inpFileNum = openFileNumber
        End If
        Dim fileLength As Long = FileNum_GetFileSize(inpFileNum)

        ' The cache test needs both a case-insensitive name match and the same byte length, so a
        ' file rewritten under the same name with a new length is loaded again.
        If StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 And fileLength = PDFread_RES_CurrentFLen Then
            If openFileNumber < 1 Then FileNum_Close(inpFileNum)
            Return True
        End If

        'the name and length are set first: PDFread_AddResToArray starts a new array for any
        'other name, and the item readers re-use the length
        PDFread_RES_Loading = True
        PDFread_RES_CurrentFN = pdfFileName
        PDFread_RES_CurrentFLen = fileLength
        ' Starts a fresh table with count 0; entries held for a previous file are dropped here.
        ReDim PDFread_RES_Array(0)
        PDFread_RES_Count = 0

        Dim objIDs() As Integer = New Integer(0) {}
        Dim objGens() As Integer = New Integer(0) {}
        Dim objOffsets() As Long = New Long(0) {}
        Dim objCount As Integer, highestObjID As Integer
        Dim firstXrefOffset As Long
        ' When no xref offset is found, objCount stays 0 and the function returns False. The name
        ' and length stay stored, so a later call for the same unchanged file takes the cached
        ' branch and returns True with an empty table.
        Dim xrefOffset As Long = PDFread_GetXrefOffset(pdfFileName, inpFileNum)
        If xrefOffset > 0 Then
            ' The three arrays are filled in parallel: objIDs(i), objGens(i) and objOffsets(i)
            ' describe one xref entry.
            Call PDFread_GetXrefInfo(pdfFileName, xrefOffset, objIDs, objGens, objOffsets, objCount, highestObjID, firstXrefOffset, inpFileNum)
        End If

        'the newest xref section is read first, so an object listed again in an older
        'section (an earlier version of it) is skipped
        Dim seenIDs As New System.Collections.Generic.HashSet(Of Integer)
        Dim resType As String
        Dim i As Integer
        For i = 0 To objCount - 1
            ' HashSet.Add returns False for an ID already seen. Example: ID 5 listed at offset
            ' 9000 in the newest section and at 1200 in an older one keeps only the 9000 entry.
            If seenIDs.Add(objIDs(i)) Then
                'free entries have offset -1, object 0 heads the free list
                If objIDs(i) > 0 And objOffsets(i) > 0 Then
                    ' The open file number is passed on so each lookup reuses this handle; an
                    ' object with no /Type entry is stored with an empty type string.
                    resType = PDFread_GetResourceItemValue(pdfFileName, objOffsets(i), "/Type", inpFileNum)
                    Call PDFread_AddResToArray(pdfFileName, PDFread_RES_Array, PDFread_RES_Count, objIDs(i), objGens(i), pdfFileName, objOffsets(i), resType)
                End If
            End If
        Next i

        'sort by file offset (PDFread_GetNextResourceOffset relies on it)
        If PDFread_RES_Count > 1 Then
            Dim sortKeys() As Long
            ReDim sortKeys(PDFread_RES_Count - 1)
            For i = 0 To PDFread_RES_Count - 1
                sortKeys(i) = PDFread_RES_Array(i).resOffset
            Next i
            ' This Array.Sort overload sorts only the first PDFread_RES_Count entries of both
            ' arrays together, keyed by offset. Example: offsets 9000, 15 and 4200 become 15, 4200
            ' and 9000, with their resources moved alongside.
            Array.Sort(sortKeys, PDFread_RES_Array, 0, PDFread_RES_Count)
        End If

        PDFread_RES_Loading = False
        If openFileNumber < 1 Then FileNum_Close(inpFileNum)
        ' A load that found no objects in use reports False even though the stored name now
        ' matches.
        Return (PDFread_RES_Count > 0)

lfrErr:
        'a failed load is not kept
        PDFread_RES_Loading = False
        PDFread_RES_CurrentFN = ""
        PDFread_RES_Count = 0
        ' Only a file opened by this call is closed; a handle passed in by the caller stays open.
        If openFileNumber < 1 And inpFileNum > 0 Then FileNum_Close(inpFileNum)
        Return False
    End Function

    Private Function PDFread_LoadFileResources_GetFileStartOffset(ByVal openFileNumber As Long) As Long
        'return the number of bytes in front of "%PDF-" (a pdf inside another file)
        'return 0 for a normal pdf file, or when "%PDF-" is not in the first 1024 bytes
        Dim fileLength As Long = FileNum_GetFileSize(openFileNumber)
        If fileLength < 1 Then Return 0

        ' The probe holds at most 1024 characters, fewer for a smaller file, and is filled from
        ' byte position 1.
        Dim probeStr As String = Space(CInt(Math.Min(1024, fileLength)))
        FileNum_Binary_GetString(openFileNumber, 1, -1, probeStr)
        Dim versIndex As Integer = InStr(1, probeStr, "%PDF-")
        ' InStr is 1-based, so "%PDF-" at position 1 gives 0, and at position 513 it gives 512
        ' bytes of leading data.
        If versIndex > 0 Then Return versIndex - 1
        Return 0
    End Function

    ''' <summary>
    ''' Runs the same ID-and-generation search as PDFread_FindResource, but over the write-side
    ''' table and without any loading; pdfFileName and openFileNumber play no part in it. A miss
    ''' returns the same blank entry with -1 values.
    ''' </summary>
    Private Function PDFwrite_FindResource(ByVal pdfFileName As String,
                                           ByVal pdfObjID As Integer,
                                           ByVal pdfObjGen As Integer,
                                           Optional ByVal openFileNumber As Long = -1) As PDFResource

        Dim cnt2 As Integer
        Dim cnt3 As Integer = 0
        For cnt2 = 0 To PDFwrite_RES_Count - 1
            If PDFwrite_RES_Array(cnt2).resObjID = pdfObjID Then
                If PDFwrite_RES_Array(cnt2).resObjGen = pdfObjGen Then
                    Return PDFwrite_RES_Array(cnt2)
                End If
            End If
            cnt3 += 1
            If cnt3 > 2000 Then
                cnt3 = 0
            End If
        Next cnt2

        Dim emptyResource As New PDFResource
        emptyResource.resFileName = ""
        emptyResource.resObjGen = -1
        emptyResource.resObjID = -1
        emptyResource.resOffset = -1
        emptyResource.resType = ""
        Return emptyResource
    End Function

#End Region

    ''' <summary>
    ''' Appends a colored tiling pattern object built by PDF_BuildColoredTilePatternString_8bitGrey
    ''' to pdfFileName and registers it under pdfPatternID. It returns False without writing while a
    ''' page content stream is open, and ends an open form XObject first so the pattern is written
    ''' after that form. The returned value is the result of the write, since the two table updates'
    ''' results are overwritten by it.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey(ByVal pdfFileName As String,
                                                                     ByVal pdfPatternID As String,
                                                                     ByVal patRed As Integer,
                                                                     ByVal patGreen As Integer,
                                                                     ByVal patBlue As Integer,
                                                                     ByRef patRasterBytes() As Byte,
                                                                     ByVal patRasterByteCount As Integer,
                                                                     ByVal patRasterWidth As Integer,
                                                                     ByVal patRasterHeight As Integer,
                                                                     ByVal patternWidth As Double,
                                                                     ByVal patternHeight As Double,
                                                                     ByVal tileXinc As Double,
                                                                     ByVal tileYinc As Double,
                                                                     ByVal tileOriginX As Double,
                                                                     ByVal tileOriginY As Double,
                                                                     Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        ' This return happens before any ID is taken, so PDFwrite_NextID and the write tables are
        ' left unchanged.
        If PDFwrite_PageStreamStartOffset > 0 Then
            Return False
        End If

        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'this is a resource request, first update resource list with this new resource
        'make a new objID
        Dim thisID As Integer = PDFwrite_NextID
        ' New objects always get generation 0. PDFwrite_NextID is advanced only after the write,
        ' so the built string, both table entries and the written object all carry the same ID.
        Dim thisGen As Integer = 0
        Dim resString As String

        'build pattern string
        resString = PDF_BuildColoredTilePatternString_8bitGrey(thisID, thisGen, patRasterBytes, patRasterByteCount, patRasterWidth, patRasterHeight,
                                                         patternWidth, patternHeight, tileXinc, tileYinc,
                                                         tileOriginX, tileOriginY)

        'update resource array
        Dim retVal As Boolean
        ' The recorded position is the current length plus one, the 1-based position of the first
        ' byte the following write adds, so it must be taken before PDFwrite_WriteString. Example:
        ' 10240 bytes so far gives 10241.
        Dim myPos As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'position of this resource update
        retVal = PDFwrite_AddResToArray(pdfFileName, thisID, thisGen, pdfFileName, myPos, "/Pattern", 0, 0)

        ' The object is recorded twice: in the general table with type "/Pattern", and in the
        ' pattern table, where pdfPatternID maps to the same ID, generation and position.
        retVal = PDFwrite_AddPatternResToArray(thisID, thisGen, myPos, pdfPatternID)

        'now write resource to file and update 'PDFwrite_NextID'
        retVal = PDFwrite_WriteString(pdfFileName, resString, pdfOpenFileNumber, -1)
        ' The counter advances whatever the write returned, so a failed write still uses up this
        ' ID.
        PDFwrite_NextID += 1

        Return retVal
    End Function

    ''' <summary>
    ''' Follows the same sequence as the 8-bit grey variant, but builds the object with
    ''' PDF_BuildColoredTilePatternString_1bit, which also receives patRed, patGreen and patBlue.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_1bit(ByVal pdfFileName As String,
                                                                 ByVal pdfPatternID As String,
                                                                 ByVal patRed As Integer,
                                                                 ByVal patGreen As Integer,
                                                                 ByVal patBlue As Integer,
                                                                 ByRef patRasterBytes() As Byte,
                                                                 ByVal patRasterByteCount As Integer,
                                                                 ByVal patRasterWidth As Integer,
                                                                 ByVal patRasterHeight As Integer,
                                                                 ByVal patternWidth As Double,
                                                                 ByVal patternHeight As Double,
                                                                 ByVal tileXinc As Double,
                                                                 ByVal tileYinc As Double,
                                                                 ByVal tileOriginX As Double,
                                                                 ByVal tileOriginY As Double,
                                                                 Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        ' As in the grey variant, nothing is reserved or recorded when this returns False.
        If PDFwrite_PageStreamStartOffset > 0 Then
            Return False
        End If

        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'this is a resource request, first update resource list with this new resource
        'make a new objID
        Dim thisID As Integer = PDFwrite_NextID
        Dim thisGen As Integer = 0
        Dim resString As String

        'build pattern string
        resString = PDF_BuildColoredTilePatternString_1bit(thisID, thisGen, patRasterBytes, patRasterByteCount, patRasterWidth, patRasterHeight,
                                                         patternWidth, patternHeight, tileXinc, tileYinc, patRed, patGreen, patBlue,
                                                         tileOriginX, tileOriginY)

        'update resource array
        Dim retVal As Boolean
        ' Taken before the write, so it points at where the new object begins.
        Dim myPos As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'position of this resource update
        retVal = PDFwrite_AddResToArray(pdfFileName, thisID, thisGen, pdfFileName, myPos, "/Pattern", 0, 0)

        retVal = PDFwrite_AddPatternResToArray(thisID, thisGen, myPos, pdfPatternID)

        'now write resource to file and update 'PDFwrite_NextID'
        retVal = PDFwrite_WriteString(pdfFileName, resString, pdfOpenFileNumber, -1)
        ' Advanced after the write, keeping the ID in the written text equal to the one in the
        ' tables.
        PDFwrite_NextID += 1

        Return retVal
    End Function

    ''' <summary>
    ''' Returns -1 when pdfFileName is not the file the write tables belong to, so callers can tell
    ''' another file apart from a file with 0 pages.
    ''' </summary>
    Public Function PDFwrite_GetNumPages(ByVal pdfFileName As String) As Integer
        If StrComp(PDFwrite_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then
            Return PDFwrite_PageResCount
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Searches linearly for the first page entry with this number. All four outputs are preset to
    ''' -1, so a miss returns False with every output at -1; for example, with pages 1 to 3
    ''' recorded, pgNumber 0 or 4 fails. retArrayPos is the index in PDFwrite_PageResArray.
    ''' </summary>
    Public Function PDFwrite_GetPageInfo(ByVal pdfFileName As String, _
                                         ByVal pgNumber As Integer, _
                                         ByRef retPgOffset As Long, _
                                         ByRef retPgObjID As Integer, _
                                         ByRef retPgObjGen As Integer, _
                                         ByRef retArrayPos As Integer) As Boolean
        'NOTE: pgNumber is a 1-based value, first page is number 1, second is 2,etc.

        retPgOffset = -1 : retPgObjID = -1 : retPgObjGen = -1 : retArrayPos = -1
        Dim success As Boolean = False
        Dim cnt1 As Integer
        For cnt1 = 0 To PDFwrite_PageResCount - 1
            If PDFwrite_PageResArray(cnt1).resPageNumber = pgNumber Then
                retPgOffset = PDFwrite_PageResArray(cnt1).resObjOffset
                retPgObjID = PDFwrite_PageResArray(cnt1).resObjID
                retPgObjGen = PDFwrite_PageResArray(cnt1).resObjGen
                retArrayPos = cnt1
                success = True
                Exit For
            End If
        Next cnt1
        Return success
    End Function

    ''' <summary>
    ''' Looks the identifier up with an exact, case-sensitive match, first in the font table and
    ''' then in the image table only if the font table has no match. A font entry therefore wins
    ''' over an image entry with the same identifier, and -1 means neither table holds it.
    ''' </summary>
    Public Function PDFwrite_GetResourceOffsetFromID(ByVal pdfResourceID As String) As Long
        Dim retOffset As Long = -1
        Dim cnt1 As Integer
        Dim cnt2 As Integer = 0
        For cnt1 = 0 To PDFwrite_FontResCount - 1
            If PDFwrite_FontResArray(cnt1).resIdentifier = pdfResourceID Then
                retOffset = PDFwrite_FontResArray(cnt1).resObjOffset
                Exit For
            End If
            cnt2 += 1
            If cnt2 > 2000 Then
                cnt2 = 0
            End If
        Next cnt1

        If retOffset = -1 Then
            For cnt1 = 0 To PDFwrite_ImageResCount - 1
                If PDFwrite_ImageResArray(cnt1).resIdentifier = pdfResourceID Then
                    retOffset = PDFwrite_ImageResArray(cnt1).resObjOffset
                    Exit For
                End If
                cnt2 += 1
                If cnt2 > 2000 Then
                    cnt2 = 0
                End If
            Next cnt1
        End If

        Return retOffset
    End Function

    ''' <summary>
    ''' Returns an object's text from just after "N G obj" up to "stream" or "endobj", with items
    ''' separated by single spaces, and sets retStreamPresent when the text ended at "stream".
    ''' Example: "4 0 obj &lt;&lt; /Length 36 &gt;&gt; stream" yields "&lt;&lt; /Length 36 &gt;&gt;"
    ''' with the flag True, and "7 0 obj 612 endobj" yields "612" with the flag False. It uses
    ''' openFileNumber when that is 1 or more, and otherwise opens and closes the file itself.
    ''' </summary>
    Public Function PDFread_GetEntireObjectHeader(ByVal pdfFileName As String, _
                                                  ByVal pdfResourceOffset As Long, _
                                                  ByRef retStreamPresent As Boolean, _
                                                  Optional ByVal openFileNumber As Long = -1) As String

        retStreamPresent = False

        'get file number
        Dim inpFileNum As Long
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)
        Else
            inpFileNum = openFileNumber
        End If

        Dim reqItemStartOffset As Long, thisItemStartPos As Long, lastItemStartPos As Long, nextItemStartPos As Long
        Dim currentItem As String, lastItem As String
        Dim prevItem2 As String

        'build the header of the resource, ends at stream or endobj (if no stream present)
        Dim myPrevItem As String = ""

        Dim inOpenParenth As Boolean = False, lastIsStream As Boolean = False
        Dim itemCount As Integer = 0

        'initial values
        Dim myBuilder As New System.Text.StringBuilder
        prevItem2 = ""
        reqItemStartOffset = pdfResourceOffset
        ' The item at the offset itself, the object number, is passed over. The two reads that
        ' follow land on the generation and "obj", and the loop starts from the "obj" position, so
        ' the first item appended is the one after "obj".
        thisItemStartPos = PDFfile_FindNextStopPos(pdfFileName, reqItemStartOffset, inpFileNum, -1)
        lastItem = PDFfile_ReadItem(pdfFileName, thisItemStartPos, inpFileNum)
        lastItemStartPos = PDFfile_FindNextStopPos(pdfFileName, thisItemStartPos, inpFileNum, -1)
        currentItem = PDFfile_ReadItem(pdfFileName, lastItemStartPos, inpFileNum)
        nextItemStartPos = lastItemStartPos

        Do

            'shift everything down one
            reqItemStartOffset = thisItemStartPos
            thisItemStartPos = lastItemStartPos
            lastItemStartPos = nextItemStartPos

            prevItem2 = lastItem
            lastItem = currentItem
            currentItem = myPrevItem

            'read the next item
            nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
            ' Each item is appended before it is tested, so the closing "stream" or "endobj" is in
            ' the builder and is stripped after the loop.
            myPrevItem = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)

            'check if this item is an open parenthesis ( or close parenthesis )
            'if it is then set flag and ignore everything until close parenthesis is found
            myBuilder.Append(myPrevItem) : myBuilder.Append(" ")
            ' "stream" ends the scan even inside parentheses, because it is tested before the
            ' parenthesis state.
            If StrComp(myPrevItem, "stream", CompareMethod.Text) = 0 Then
                Exit Do
            End If

            If StrComp(myPrevItem, "(", CompareMethod.Binary) = 0 Then
                inOpenParenth = True
            ElseIf StrComp(myPrevItem, ")", CompareMethod.Binary) = 0 Then
                inOpenParenth = False
            ElseIf StrComp(myPrevItem, "%", CompareMethod.Binary) = 0 Then 'skip all characters till end of line
                If Not inOpenParenth Then
                    ' The "%" item itself stays in the text, but the rest of its line is skipped
                    ' by moving to the end of the line and then on to the next item.
                    nextItemStartPos = PDFfile_FindNextEOLpos(pdfFileName, nextItemStartPos, inpFileNum)
                    nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
                End If
            ElseIf StrComp(myPrevItem, "endobj", CompareMethod.Text) = 0 Then
                ' The loop ends only here or at "stream"; an "endobj" inside a "(" ... ")" string
                ' is kept as text.
                If Not inOpenParenth Then
                    Exit Do
                End If
            End If

        Loop

        If openFileNumber < 1 Then FileNum_Close(inpFileNum)

        Dim retStr As String = myBuilder.ToString()
        retStr = Trim(retStr)
        ' Both keywords are 6 characters long; each is cut off and the text trimmed again,
        ' "endobj" first, then "stream".
        If retStr.EndsWith("endobj") Then
            retStr = Microsoft.VisualBasic.Left(retStr, Len(retStr) - 6)
            retStr = Trim(retStr)
        End If
        If retStr.EndsWith("stream") Then
            retStreamPresent = True
            retStr = Microsoft.VisualBasic.Left(retStr, Len(retStr) - 6)
            retStr = Trim(retStr)
        End If
        Return retStr
    End Function

    Public Function PDFread_GetResourceValue(ByVal pdfFileName As String, _
                                             ByVal pdfResourceOffset As Long, _
                                             Optional ByVal openFileNumber As Long = -1) As String
        'return the value of an indirect object that is not a dictionary, eg "612" or
        '"[ 0 0 612 792 ]" (the text between "obj" and "endobj")
        'an offset below 1 (object not found) returns "", as PDFread_GetResourceItemValue does
        If pdfResourceOffset < 1 Then Return ""
        Dim streamPresent As Boolean
        ' The stream flag is dropped, so for a stream object the result is its dictionary text.
        Return PDFread_GetEntireObjectHeader(pdfFileName, pdfResourceOffset, streamPresent, openFileNumber)
    End Function

    ''' <summary>
    ''' Parses text such as "12 0 R" into 12 and 0 and returns True; the outputs are set only on
    ''' success. Exactly one space must separate the parts: "12  0 R" splits into four parts and
    ''' fails. The "12_0_R" form returned by PDFread_GetResourceItemValue does not end in " R" and
    ''' fails too.
    ''' </summary>
    Public Function PDFread_ObjHeaderStr_ParseObjectRef(ByVal inpValStr As String, _
                                                        Optional ByRef retObjID As Integer = Nothing, Optional ByRef retObjGen As Integer = Nothing) As Boolean
        If inpValStr.EndsWith(" R") = False Then Return False
        Dim itms() As String = Split(inpValStr, " ")
        'expecting 3 elements OBJ_ID, OBJ_GEN, and 'R'
        If itms.Length <> 3 Then Return False
        If IsNumeric(itms(0)) = False Then Return False
        If IsNumeric(itms(1)) = False Then Return False
        If itms(2) <> "R" Then Return False

        retObjID = Val(itms(0))
        retObjGen = Val(itms(1))
        Return True
    End Function

    Public Function PDFread_ObjHeaderStr_GetEntryArray(ByVal headerStr As String, _
                                                       ByRef itemNames() As String, ByRef itemValues() As String, ByRef itemCount As Integer, _
                                                       ByRef objIsDictionary As Boolean) As Boolean
        'fills 'itemNames' and 'itemValues' with the names and values that make up this dictionary
        'headerStr is the full string header of the object, eg: '<< /Type /Annot /Subtype /Widget /Rect [ 455.022 68.15991 566.7229 83.75989 ] /Border [ 0 0 0 ] /H /I >>'
        'returns TRUE if successful

        ReDim itemNames(0) : ReDim itemValues(0) : itemCount = 0
        If Microsoft.VisualBasic.Left$(headerStr, 2) <> "<<" Then
            'this is not a dictionary, simply return the item value passed in headerStr
            itemNames(0) = ""
            itemValues(0) = headerStr
            itemCount = 1
            objIsDictionary = False
            Return True
        End If
        objIsDictionary = True

        'clean up white space and array tokens
        headerStr = PDFread_ObjHeaderStr_CleanWhiteSpace(headerStr)

        ' The outer loop below skips the first and last tokens, the opening and closing brackets
        ' of the dictionary, and treats each token it lands on as an entry name.
        Dim itms() As String = Split(headerStr, " ")

        Dim itmVal As String

        Dim cnt1 As Integer, cnt2 As Integer
        Dim arrayDepth As Integer = 0, dictDepth As Integer = 0
        Dim openParentFnd As Boolean = False
        Dim hasRef As Boolean = False

        Dim inpLength As Integer = itms.Length

        ' Each entry needs at least a name token and a value token, so inpLength \ 2 + 1 slots are
        ' enough. Example: "<< /A 1 /B 2 >>" has 6 tokens, giving 4 slots for 2 entries; the spare
        ' slots are trimmed at the end.
        ReDim itemNames(inpLength \ 2)
        ReDim itemValues(inpLength \ 2)

        For cnt1 = 1 To inpLength - 2
            itemNames(itemCount) = itms(cnt1)
            itemValues(itemCount) = ""
            ' A reference is recognised when the token three places after the name is "R" and the
            ' next token does not open a dictionary, array or string; the value becomes "id gen
            ' R". Continue For plus the loop step moves cnt1 four tokens on, to the next name.
            ' Example: "/Parent 3 0 R /Rect ..." gives the value "3 0 R" and continues at "/Rect".
            If cnt1 + 3 <= inpLength - 1 AndAlso StrComp(itms(cnt1 + 3), "R", CompareMethod.Binary) = 0 Then
                If (StrComp(itms(cnt1 + 1), "<<", CompareMethod.Binary) <> 0) AndAlso (StrComp(itms(cnt1 + 1), "[", CompareMethod.Binary) <> 0) _
                    AndAlso (StrComp(itms(cnt1 + 1), "(", CompareMethod.Binary) <> 0) Then
                    'have a reference, combine as 'xxxxx xxxx R'
                    itemValues(itemCount) = itms(cnt1 + 1) & " " & itms(cnt1 + 2) & " " & itms(cnt1 + 3)
                    itemCount += 1
                    cnt1 = cnt1 + 3
                    Continue For
                End If
            End If
            'pull parts to build item value
            For cnt2 = cnt1 + 1 To inpLength - 1
                ' Value tokens are appended until array and dictionary depth are both back at 0
                ' outside a string. A plain value stops after one token, while "[ 0 0 0 ]" or "(
                ' Hello World )" is kept whole. Setting cnt1 to the last value token lets the
                ' outer loop step land on the next name.
                itmVal = itms(cnt2)
                If StrComp(itmVal, "(", CompareMethod.Binary) = 0 Then
                    openParentFnd = True
                Else
                    If StrComp(itmVal, ")", CompareMethod.Binary) = 0 Then
                        openParentFnd = False
                    End If
                End If

                If StrComp(itmVal, "<<", CompareMethod.Binary) = 0 Then
                    ' Brackets inside a "(" ... ")" string leave the depths unchanged, so a "[" or
                    ' "<<" in string text does not stretch the value.
                    If Not openParentFnd AndAlso Not hasRef Then dictDepth += 1
                ElseIf StrComp(itmVal, ">>", CompareMethod.Binary) = 0 Then
                    If Not openParentFnd AndAlso Not hasRef Then dictDepth -= 1
                ElseIf StrComp(itmVal, "[", CompareMethod.Binary) = 0 Then
                    If Not openParentFnd AndAlso Not hasRef Then arrayDepth += 1
                ElseIf StrComp(itmVal, "]", CompareMethod.Binary) = 0 Then
                    If Not openParentFnd AndAlso Not hasRef Then arrayDepth -= 1
                End If
                itemValues(itemCount) &= itms(cnt2) & " "
                If Not openParentFnd Then
                    If arrayDepth = 0 Then
                        If dictDepth = 0 Then
                            'stop
                            itemValues(itemCount) = Trim(itemValues(itemCount))
                            itemCount += 1
                            cnt1 = cnt2
                            Exit For
                        End If
                    End If
                End If
            Next cnt2
        Next cnt1
        ' An empty dictionary such as "<< >>" runs no loop passes, so this ReDim to -1 leaves both
        ' arrays empty with itemCount 0, and the function still returns True.
        ReDim Preserve itemNames(itemCount - 1)
        ReDim Preserve itemValues(itemCount - 1)

        Return True
    End Function

    ''' <summary>
    ''' Finds itemName, ignoring case, in header text held in memory and returns its value, or
    ''' defaultReturnVal when it is absent. The scan keeps a window of four items, prevItem2,
    ''' lastItem, currentItem and nextItem; a match is when prevItem2 equals the name, which makes
    ''' lastItem the first value item. Only matches outside parentheses count, and the first one
    ''' wins at any nesting depth.
    ''' </summary>
    Public Function PDFread_ObjHeaderStr_GetResourceItemValue(ByVal headerStr As String, _
                                                              ByVal itemName As String, Optional ByVal defaultReturnVal As String = "") As String

        'from an object header returns the item value for the provided 'itemName'
        'NOTE: if the object is a stream then you should pass in the entire line from the object that starts with '<<' to the '>>'
        '      eg: '4 0 obj << /Length 36 >> stream'  ('4 0 obj' - 'stream' statement not needed)

        Dim lastItemStartPos As Integer, itmStartPos As Integer, nextItemStartPos As Integer
        Dim lastItem As String, currentItem As String, nextItem As String
        Dim prevItem2 As String

        Dim inOpenParenth As Boolean = False

        'initial values
        Dim openNestCount As Integer = 0
        Dim hasArray As Boolean = False
        Dim myOpenNest As Integer
        Dim refNum As Integer, refGen As Integer
        Dim retVal As String = ""

        ' Positions are 1-based character indexes into headerStr.
        itmStartPos = 1
        lastItem = PDFread_ObjHeaderStr_ReadItem(headerStr, itmStartPos)

        lastItemStartPos = PDFread_ObjHeaderStr_FindNextStopPos(headerStr, itmStartPos)
        currentItem = PDFread_ObjHeaderStr_ReadItem(headerStr, lastItemStartPos)

        nextItemStartPos = PDFread_ObjHeaderStr_FindNextStopPos(headerStr, lastItemStartPos)
        nextItem = PDFread_ObjHeaderStr_ReadItem(headerStr, nextItemStartPos)
        Do
            'shift everything down one
            myOpenNest = itmStartPos
            itmStartPos = lastItemStartPos
            lastItemStartPos = nextItemStartPos

            ' myOpenNest briefly holds the oldest window position; once it is past the end of the
            ' string, every item has been through the window and the search stops.
            If myOpenNest > headerStr.Length Then Exit Do

            prevItem2 = lastItem
            lastItem = currentItem
            currentItem = nextItem

            'read the next item
            nextItemStartPos = PDFread_ObjHeaderStr_FindNextStopPos(headerStr, nextItemStartPos)
            nextItem = PDFread_ObjHeaderStr_ReadItem(headerStr, nextItemStartPos)

            If StrComp(prevItem2, itemName, CompareMethod.Text) = 0 And Not inOpenParenth Then
                'found seek item name outside of parenthesis
                If lastItem = "[" Then
                    'array
                    hasArray = True
                    ' Array values come back without brackets, each item followed by a space.
                    ' Example: "/MediaBox [ 0 0 612 792 ]" gives "0 0 612 792 ".
                    retVal &= currentItem & " "
                End If
                ' Dictionary values come back without the outer brackets. Example: "/Resources <<
                ' /Font 5 0 R >>" gives "/Font 5 0 R " and stops at the matching ">>".
                If lastItem = "<<" Then openNestCount += 1 : retVal &= currentItem & " "

                If hasArray Then
                    If nextItem = "]" Then
                        Exit Do
                    End If
                Else
                    If openNestCount <> 0 Then
                        'inside a dictionary
                        If StrComp(nextItem, ">>", CompareMethod.Text) = 0 Then
                            openNestCount -= 1
                            If openNestCount = 0 Then Exit Do
                        End If
                    Else
                        'not an array or dictionary
                        If nextItem <> "R" Then
                            ' A plain value is returned as it stands, so "/Length 36 >>" gives
                            ' "36". When the item after the generation is "R", the reference is
                            ' returned instead, so "/Font 5 0 R" gives "5_0_R".
                            retVal = lastItem
                            Exit Do
                        Else
                            'have a reference, combine as 'xxxxx_xxxx_R'
                            refNum = Val(lastItem)
                            refGen = Val(currentItem)
                            retVal = refNum & "_" & refGen & "_R"
                            Exit Do
                        End If
                    End If
                End If
            End If

            'collect array items and nested dictionary items
            If hasArray Then
                'array, ignore nesting or endobj's
                If nextItem = "]" Then
                    Exit Do
                End If
                retVal &= nextItem & " "
            End If
            If openNestCount <> 0 Then
                'is nested
                If StrComp(nextItem, ">>", CompareMethod.Text) = 0 Then
                    openNestCount -= 1
                    If openNestCount = 0 Then Exit Do
                ElseIf StrComp(nextItem, "<<", CompareMethod.Text) = 0 Then
                    openNestCount += 1
                End If
                retVal &= nextItem & " "
            End If

            ' "stream" ends the search, so header text that runs on through "stream" can be passed
            ' in; "endobj" ends it only outside parentheses.
            If StrComp(nextItem, "stream", CompareMethod.Text) = 0 Then
                Exit Do
            End If

            If StrComp(nextItem, "(", CompareMethod.Binary) = 0 Then
                inOpenParenth = True
            ElseIf StrComp(nextItem, ")", CompareMethod.Binary) = 0 Then
                inOpenParenth = False
            ElseIf StrComp(nextItem, "%", CompareMethod.Binary) = 0 Then 'skip all characters till end of line
                If Not inOpenParenth Then
                    nextItemStartPos = PDFread_ObjHeaderStr_FindNextEOLpos(headerStr, nextItemStartPos)
                    nextItemStartPos = PDFread_ObjHeaderStr_FindNextStopPos(headerStr, nextItemStartPos)
                End If
            ElseIf StrComp(nextItem, "endobj", CompareMethod.Text) = 0 Then
                If Not inOpenParenth Then
                    Exit Do
                End If
            End If

        Loop

        If retVal = "" Then retVal = defaultReturnVal
        Return retVal
    End Function

    ''' <summary>
    ''' Reads the object number and generation with Val from "N G obj" at pdfResourceOffset; "12 0
    ''' obj" gives 12 and 0. It returns False only for an offset below 1, and otherwise True, with 0
    ''' for any item that is not a number.
    ''' </summary>
    Public Function PDFread_GetResourceIDandGen(ByVal pdfFileName As String, _
                                                ByVal pdfResourceOffset As Long, _
                                                ByRef retObjID As Integer, ByRef retObjGen As Integer, _
                                                Optional ByVal openFileNumber As Long = -1) As Boolean

        If pdfResourceOffset < 1 Then Return False

        'get file number
        Dim inpFileNum As Long
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)
        Else
            inpFileNum = openFileNumber
        End If

        Dim itemCount As Integer = 0

        'initial values
        Dim lastItemStartPos As Long, itmStartPos As Long, nextItemStartPos As Long, fourthItemStartPos As Long
        Dim lastItem As String, nextItem As String
        Dim thirdItem As String, fourthItem As String

        itmStartPos = pdfResourceOffset
        ' Unlike the other readers, this one reads the item at the offset itself, since that item
        ' is the object number.
        lastItem = PDFfile_ReadItem(pdfFileName, itmStartPos, inpFileNum)
        lastItemStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
        nextItem = PDFfile_ReadItem(pdfFileName, lastItemStartPos, inpFileNum)
        nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, lastItemStartPos, inpFileNum, -1)
        thirdItem = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)
        fourthItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
        fourthItem = PDFfile_ReadItem(pdfFileName, fourthItemStartPos, inpFileNum)

        retObjID = Val(lastItem)
        retObjGen = Val(nextItem)

        If openFileNumber < 1 Then FileNum_Close(inpFileNum)
        Return True

    End Function

    ''' <summary>
    ''' Runs the same window search as PDFread_ObjHeaderStr_GetResourceItemValue, but reads items
    ''' from the file and returns "" when the name is absent. Results take the same forms: a plain
    ''' value, "id_gen_R", array items without brackets, or inner dictionary text. The first match
    ''' outside parentheses wins at any depth, so a name in an inline sub-dictionary can match
    ''' before a later top-level one. PDFread_LoadFileResources calls this with "/Type", where
    ''' "/Type /Page" gives "/Page".
    ''' </summary>
    Public Function PDFread_GetResourceItemValue(ByVal pdfFileName As String, _
                                                 ByVal pdfResourceOffset As Long, _
                                                 ByVal itemName As String, _
                                                 Optional ByVal openFileNumber As Long = -1) As String

        If pdfResourceOffset < 1 Then Return ""

        'get file number
        Dim inpFileNum As Long
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)
        Else
            inpFileNum = openFileNumber
        End If

        Dim itemCount As Integer = 0

        'initial values
        Dim currentItemStartPos As Long
        Dim itmStartPos As Long = pdfResourceOffset
        Dim lastItemStartPos As Long, nextItemStartPos As Long
        Dim currentItem As String
        Dim prevItem2 As String = ""

        ' The window starts on the generation, "obj" and the item after it, so the first
        ' comparisons are made against those before any dictionary entry.
        lastItemStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
        Dim lastItem As String = PDFfile_ReadItem(pdfFileName, lastItemStartPos, inpFileNum)

        currentItemStartPos = PDFfile_FindNextStopPos(pdfFileName, lastItemStartPos, inpFileNum, -1)
        currentItem = PDFfile_ReadItem(pdfFileName, currentItemStartPos, inpFileNum)

        nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, currentItemStartPos, inpFileNum, -1)
        Dim nextItem As String = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)

        Dim inOpenParenth As Boolean = False
        Dim hasArray As Boolean = False
        Dim openNestCount As Integer = 0
        Dim refNum As Integer, refGen As Integer
        Dim retVal As String = ""
        Do

            'shift everything down one
            itmStartPos = lastItemStartPos
            lastItemStartPos = currentItemStartPos
            currentItemStartPos = nextItemStartPos

            prevItem2 = lastItem
            lastItem = currentItem
            currentItem = nextItem

            'read the next item
            nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
            nextItem = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)

            If StrComp(prevItem2, itemName, CompareMethod.Text) = 0 And Not inOpenParenth Then
                'found seek item name outside of parenthesis
                If lastItem = "[" Then
                    'array
                    hasArray = True
                    retVal &= currentItem & " "
                End If
                If lastItem = "<<" Then openNestCount += 1 : retVal &= currentItem & " "

                If hasArray Then
                    If nextItem = "]" Then
                        Exit Do
                    End If
                Else
                    If openNestCount <> 0 Then
                        'inside a dictionary
                        If StrComp(nextItem, ">>", CompareMethod.Text) = 0 Then
                            openNestCount -= 1
                            If openNestCount = 0 Then Exit Do
                        End If
                    Else
                        'not an array or dictionary
                        If nextItem <> "R" Then
                            retVal = lastItem
                            Exit Do
                        Else
                            'have a reference, combine as 'xxxxx_xxxx_R'
                            refNum = Val(lastItem)
                            refGen = Val(currentItem)
                            retVal = refNum & "_" & refGen & "_R"
                            Exit Do
                        End If
                    End If
                End If
            End If

            'collect array items and nested dictionary items
            If hasArray Then
                'array, ignore nesting or endobj's
                If nextItem = "]" Then
                    Exit Do
                End If
                retVal &= nextItem & " "
            End If
            If openNestCount <> 0 Then
                'is nested
                If StrComp(nextItem, ">>", CompareMethod.Text) = 0 Then
                    openNestCount -= 1
                    If openNestCount = 0 Then Exit Do
                ElseIf StrComp(nextItem, "<<", CompareMethod.Text) = 0 Then
                    openNestCount += 1
                End If
                retVal &= nextItem & " "
            End If

            ' "stream" ends the search before any stream data is read as items.
            If StrComp(nextItem, "stream", CompareMethod.Text) = 0 Then
                Exit Do
            End If

            If StrComp(nextItem, "(", CompareMethod.Binary) = 0 Then
                inOpenParenth = True
            ElseIf StrComp(nextItem, ")", CompareMethod.Binary) = 0 Then
                inOpenParenth = False
            ElseIf StrComp(nextItem, "%", CompareMethod.Binary) = 0 Then 'skip all characters till end of line
                If Not inOpenParenth Then
                    nextItemStartPos = PDFfile_FindNextEOLpos(pdfFileName, nextItemStartPos, inpFileNum)
                    nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
                End If
            ElseIf StrComp(nextItem, "endobj", CompareMethod.Text) = 0 Then
                If Not inOpenParenth Then
                    Exit Do
                End If
            End If

            itemCount += 1
            If itemCount > 1000 Then
                itemCount = 0
            End If

        Loop

        If openFileNumber < 1 Then FileNum_Close(inpFileNum)
        Return retVal
    End Function

    ''' <summary>
    ''' Finds the "stream" keyword of the object at pdfResourceOffset and reads streamLength bytes
    ''' into streamBytes with PDFread_ReadBytes, starting at the position PDFfile_FindNextStopPos
    ''' gives after the keyword. The caller supplies the length, for example from the object's
    ''' /Length value through PDFread_GetResourceItemValue. It returns True only when "stream" was
    ''' found; reaching an "endobj" outside parentheses returns False and leaves streamBytes
    ''' untouched by this call.
    ''' </summary>
    Public Function PDFread_GetResourceStreamBytes(ByVal pdfFileName As String, _
                                                   ByVal pdfResourceOffset As Long, _
                                                   ByVal streamLength As Integer, _
                                                   ByRef streamBytes() As Byte, _
                                                   Optional ByVal openFileNumber As Long = -1) As Boolean

        'get file number
        Dim inpFileNum As Long
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, inpFileNum)
        Else
            inpFileNum = openFileNumber
        End If

        Dim itemCount As Integer = 0

        'initial values
        Dim currentItemStartPos As Long
        Dim itmStartPos As Long = pdfResourceOffset
        Dim lastItemStartPos As Long, nextItemStartPos As Long
        Dim currentItem As String
        Dim prevItem2 As String = ""

        lastItemStartPos = PDFfile_FindNextStopPos(pdfFileName, itmStartPos, inpFileNum, -1)
        Dim lastItem As String = PDFfile_ReadItem(pdfFileName, lastItemStartPos, inpFileNum)

        currentItemStartPos = PDFfile_FindNextStopPos(pdfFileName, lastItemStartPos, inpFileNum, -1)
        currentItem = PDFfile_ReadItem(pdfFileName, currentItemStartPos, inpFileNum)

        nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, currentItemStartPos, inpFileNum, -1)
        Dim nextItem As String = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)

        Dim inOpenParenth As Boolean = False, lastIsStream As Boolean = False
        Dim streamFound As Boolean = False
        Dim retVal As String = ""
        Do

            'shift everything down one
            itmStartPos = lastItemStartPos
            lastItemStartPos = currentItemStartPos
            currentItemStartPos = nextItemStartPos

            prevItem2 = lastItem
            lastItem = currentItem
            currentItem = nextItem

            'read the next item
            nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
            nextItem = PDFfile_ReadItem(pdfFileName, nextItemStartPos, inpFileNum)

            If lastIsStream Then
                If StrComp(nextItem, "]", CompareMethod.Text) = 0 Then
                    Exit Do
                End If
                retVal &= nextItem & " "
            End If

            ' "stream" is tested before the parenthesis state, so it is honoured even after an
            ' unmatched "(".
            If StrComp(nextItem, "stream", CompareMethod.Text) = 0 Then
                'have found the start, next read binary data in the stream
                nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
                PDFread_ReadBytes(pdfFileName, nextItemStartPos, streamLength, streamBytes, inpFileNum)
                streamFound = True
                Exit Do
            ElseIf StrComp(nextItem, "(", CompareMethod.Binary) = 0 Then
                inOpenParenth = True
            ElseIf StrComp(nextItem, ")", CompareMethod.Binary) = 0 Then
                inOpenParenth = False
            ElseIf StrComp(nextItem, "%", CompareMethod.Binary) = 0 Then 'skip all characters till end of line
                If Not inOpenParenth Then
                    nextItemStartPos = PDFfile_FindNextEOLpos(pdfFileName, nextItemStartPos, inpFileNum)
                    nextItemStartPos = PDFfile_FindNextStopPos(pdfFileName, nextItemStartPos, inpFileNum, -1)
                End If
            ElseIf StrComp(nextItem, "endobj", CompareMethod.Text) = 0 Then
                If Not inOpenParenth Then
                    Exit Do
                End If
            End If

            itemCount += 1
            If itemCount > 1000 Then
                itemCount = 0
            End If

        Loop

        ' Only a file opened by this call is closed here.
        If openFileNumber < 1 Then FileNum_Close(inpFileNum)

        Return streamFound
    End Function

End Class
