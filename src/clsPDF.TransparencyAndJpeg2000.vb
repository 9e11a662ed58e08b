' Adds PDF resource objects to the output file: transparency group form XObjects that draw already
' registered XObjects under an ExtGState, JPEG 2000 and JPEG image XObjects, and type 4 PostScript
' calculator functions. The methods that build objects themselves refuse while a page content
' stream is open and close any open form XObject first. They then take an object number from
' PDFwrite_NextID, record the object's offset and resource ID in the shared resource arrays, write
' the object text, and only then advance PDFwrite_NextID. A taken resource ID makes them return
' False, while a repeated original name adds an alias to the existing object without writing new
' data. The two JPEG-with-color-space methods only load bytes and hand them to
' PDFwrite_AddRes_ImgBytes_AnyBitDepth.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Math
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Class clsPDF


    ''' <summary>
    ''' Builds one form XObject whose stream saves the graphics state, applies the ExtGState, paints
    ''' each listed XObject at its own size with Do, and restores the state. The group dictionary is
    ''' embedded inline after /Group. Example: with GS1 and members Im1 and Im2, the stream is
    ''' "q\n/GS1 gs\n/Im1 Do\n/Im2 Do\nQ\n", which is 28 characters, and the requirements are GS1,
    ''' then whatever Im1 needs, then Im1, then whatever Im2 needs, then Im2.
    ''' </summary>
    Public Function PDFwrite_AddRes_TransparencyGroup(ByVal pdfFileName As String, ByVal pdfGroupID As String, ByRef grpObjectIDs() As String, ByVal grpObjectCount As Integer, ByVal grpBox_Width As Double, ByVal grpBox_Height As Double, ByVal grpExtGStateID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        ' A resource object cannot be appended in the middle of an open page content stream, so
        ' the call fails. An open form XObject is ended instead, so the new object is written
        ' after it.
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        If PDFwrite_IsResourceIDTaken(pdfGroupID) Then Return False
        ' The slash is removed so the name is stored bare in the requirement list and prefixed
        ' exactly once in the content stream.
        If Left(grpExtGStateID, 1) = "/" Then grpExtGStateID = Mid(grpExtGStateID, 2)

        ' The requirement arrays grow by one slot per entry with ReDim Preserve, so resReqCount
        ' always equals their length. Index 0 is always the ExtGState.
        Dim resRequirements(0) As String
        Dim resTypes(0) As String
        Dim resReqCount As Integer
        Dim grpContent As String
        resRequirements(0) = grpExtGStateID
        resTypes(0) = "/ExtGState"
        resReqCount = 1
        grpContent = ""
        grpContent = grpContent & "q" & vbLf
        grpContent = grpContent & "/" & grpExtGStateID & " gs" & vbLf

        Dim i As Integer
        Dim j As Integer
        Dim grpContentByteCount As Integer

        For i = 0 To grpObjectCount - 1
            Dim pdfResInfo_Object As pdfResourceIDMap
            ' Each member is looked up in the image resource map, and its own requirements are
            ' copied in. The group's resource needs then include everything the nested XObjects
            ' use.
            pdfResInfo_Object = PDFwrite_GetResourceIDMapFromID(grpObjectIDs(i), PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            For j = 0 To pdfResInfo_Object.resRequirementCount - 1
                ReDim Preserve resRequirements(resReqCount)
                ReDim Preserve resTypes(resReqCount)
                resRequirements(resReqCount) = pdfResInfo_Object.resRequirements(j).resIdentifier
                resTypes(resReqCount) = pdfResInfo_Object.resRequirements(j).resType
                resReqCount = resReqCount + 1
            Next

            grpContent = grpContent & "/" & grpObjectIDs(i) & " Do" & vbLf

            ReDim Preserve resRequirements(resReqCount)
            ReDim Preserve resTypes(resReqCount)
            resRequirements(resReqCount) = grpObjectIDs(i)
            resTypes(resReqCount) = "/XObject"
            resReqCount = resReqCount + 1

        Next

        grpContent = grpContent & "Q" & vbLf

        ' Length is the character count of the content. It equals the byte count while the IDs
        ' contain only single-byte characters.
        grpContentByteCount = Len(grpContent)


        Dim grpID As String = pdfGroupID
        Dim grpDictStr As String
        ' Object number 0 and False are passed here, and the returned text is concatenated
        ' straight after /Group, so the group dictionary lives inside the form dictionary rather
        ' than as its own object.
        grpDictStr = PDF_BuildGroupDictionaryString(0, 0, "DeviceCMYK", False)

        Dim grpContentObjID As Integer
        Dim grpContentObjGen As Integer

        grpContentObjID = PDFwrite_NextID
        grpContentObjGen = 0

        Dim grpContentObjDict As String
        grpContentObjDict = grpContentObjID & " " & grpContentObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Form/Group" & grpDictStr & "/BBox[0 0 " & PDF_FormatNumber(grpBox_Width) & " " & PDF_FormatNumber(grpBox_Height) & "]/Length " & grpContentByteCount & ">>stream" & vbLf & grpContent & vbLf & "endstream" & vbLf & "endobj" & vbLf
        Dim grpContentObjOffset As Long
        ' The offset is read before writing, so it points at the start of the object header that
        ' PDFwrite_WriteString is about to append.
        grpContentObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        Dim flagSuccess As Boolean
        ' The object is registered first in the general resource array and then in the image map,
        ' under pdfGroupID with its requirement list, so pages can place the group like an image.
        ' flagSuccess keeps only the last call's result.
        flagSuccess = PDFwrite_AddResToArray(pdfFileName, grpContentObjID, grpContentObjGen, pdfFileName, grpContentObjOffset, "/XObject", 0, 0)
        flagSuccess = PDFwrite_AddImageResToArrayEX(grpContentObjID, grpContentObjGen, grpContentObjOffset, pdfGroupID, grpID, resRequirements, resTypes, resReqCount)
        flagSuccess = PDFwrite_WriteString(pdfFileName, grpContentObjDict, pdfOpenFileNumber, -1)

        PDFwrite_AddRes_TransparencyGroup = flagSuccess

        ' The number used in the header is consumed only after a write, so early returns above
        ' leave PDFwrite_NextID unchanged.
        PDFwrite_NextID = PDFwrite_NextID + 1

    End Function


    ''' <summary>
    ''' Works like PDFwrite_AddRes_TransparencyGroup, but each member is placed at its own position
    ''' and size, and the group dictionary becomes a separate indirect object. Example: with
    ''' PDFwrite_NextID at 40, the group dictionary is object 40, the form is object 41, and
    ''' PDFwrite_NextID ends at 42.
    ''' </summary>
    Public Function PDFwrite_AddRes_TransparencyGroupEX(ByVal pdfFileName As String, ByVal pdfGroupID As String, ByRef grpObjectIDs() As String, ByRef grpObjectPositionsX() As Double, ByRef grpObjectPositionsY() As Double, ByRef grpObjectSizesX() As Double, ByRef grpObjectSizesY() As Double, ByVal grpObjectCount As Integer, ByVal grpBox_Width As Double, ByVal grpBox_Height As Double, ByVal grpExtGStateID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        If PDFwrite_IsResourceIDTaken(pdfGroupID) Then Return False
        If Left(grpExtGStateID, 1) = "/" Then grpExtGStateID = Mid(grpExtGStateID, 2)

        Dim resRequirements(0) As String
        Dim resTypes(0) As String
        Dim resReqCount As Integer
        Dim grpContent As String
        resRequirements(0) = grpExtGStateID
        resTypes(0) = "/ExtGState"
        resReqCount = 1
        grpContent = ""
        grpContent = grpContent & "q" & vbLf
        grpContent = grpContent & "/" & grpExtGStateID & " gs" & vbLf

        Dim i As Integer
        Dim j As Integer
        Dim grpContentByteCount As Integer

        For i = 0 To grpObjectCount - 1
            Dim pdfResInfo_Object As pdfResourceIDMap
            pdfResInfo_Object = PDFwrite_GetResourceIDMapFromID(grpObjectIDs(i), PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            For j = 0 To pdfResInfo_Object.resRequirementCount - 1
                ReDim Preserve resRequirements(resReqCount)
                ReDim Preserve resTypes(resReqCount)
                resRequirements(resReqCount) = pdfResInfo_Object.resRequirements(j).resIdentifier
                resTypes(resReqCount) = pdfResInfo_Object.resRequirements(j).resType
                resReqCount = resReqCount + 1
            Next

            ' Each member gets its own q/Q pair, so its two cm operators do not accumulate into
            ' the next member. A translate to (10, 20) followed by a scale of 100 by 50 maps the
            ' image's unit square onto the rectangle from (10, 20) to (110, 70).
            grpContent = grpContent & "q" & vbLf
            grpContent = grpContent & "1 0 0 1 " & PDF_FormatNumber(grpObjectPositionsX(i)) & " " & PDF_FormatNumber(grpObjectPositionsY(i)) & " cm" & vbLf
            grpContent = grpContent & PDF_FormatNumber(grpObjectSizesX(i)) & " 0 0 " & PDF_FormatNumber(grpObjectSizesY(i)) & " 0 0 cm" & vbLf
            grpContent = grpContent & "/" & grpObjectIDs(i) & " Do" & vbLf
            grpContent = grpContent & "Q" & vbLf

            ReDim Preserve resRequirements(resReqCount)
            ReDim Preserve resTypes(resReqCount)
            resRequirements(resReqCount) = grpObjectIDs(i)
            resTypes(resReqCount) = "/XObject"
            resReqCount = resReqCount + 1

        Next


        grpContent = grpContent & "Q" & vbLf

        grpContentByteCount = Len(grpContent)


        Dim grpContentID As String = pdfGroupID
        Dim grpContentRequestID As Integer
        Dim grpContentRequestGen As Integer

        grpContentRequestID = PDFwrite_NextID
        grpContentRequestGen = 0

        Dim grpDictStr As String
        ' With True and the reserved number, the builder's output is written unchanged as a
        ' standalone object at grpDictObjOffset.
        grpDictStr = PDF_BuildGroupDictionaryString(grpContentRequestID, grpContentRequestGen, "DeviceCMYK", True)

        '**** Write the group dictionary object here
        Dim flagSuccess As Boolean
        Dim grpDictObjOffset As Long
        grpDictObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        ' The group dictionary is registered under the "/Group" type with its own offset. It has
        ' no image-map entry, so it is reached only through the form's reference.
        flagSuccess = PDFwrite_AddResToArray(pdfFileName, grpContentRequestID, grpContentRequestGen, pdfFileName, grpDictObjOffset, "/Group", 0, 0)
        flagSuccess = PDFwrite_WriteString(pdfFileName, grpDictStr, pdfOpenFileNumber, -1)
        ' PDFwrite_NextID is advanced between the two objects, so the form takes the following
        ' number and its /Group entry can point back at grpContentRequestID.
        PDFwrite_NextID = PDFwrite_NextID + 1

        Dim grpObjID As Integer
        Dim grpObjGen As Integer

        grpObjID = PDFwrite_NextID
        grpObjGen = 0

        Dim grpObjDict As String
        grpObjDict = grpObjID & " " & grpObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Form/Group " & grpContentRequestID & " " & grpContentRequestGen & " R/BBox[0 0 " & PDF_FormatNumber(grpBox_Width) & " " & PDF_FormatNumber(grpBox_Height) & "]/Length " & grpContentByteCount & ">>stream" & vbLf & grpContent & vbLf & "endstream" & vbLf & "endobj" & vbLf
        Dim grpObjOffset As Long
        grpObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        flagSuccess = PDFwrite_AddResToArray(pdfFileName, grpObjID, grpObjGen, pdfFileName, grpObjOffset, "/XObject", 0, 0)
        flagSuccess = PDFwrite_AddImageResToArrayEX(grpObjID, grpObjGen, grpObjOffset, pdfGroupID, grpContentID, resRequirements, resTypes, resReqCount)
        flagSuccess = PDFwrite_WriteString(pdfFileName, grpObjDict, pdfOpenFileNumber, -1)

        PDFwrite_AddRes_TransparencyGroupEX = flagSuccess

        PDFwrite_NextID = PDFwrite_NextID + 1

    End Function

    ''' <summary>
    ''' Embeds a JPEG 2000 file as an image XObject, deflating it first when that pays off. The file
    ''' path serves as the original name, so adding the same file under a second ID reuses the first
    ''' object.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg2000(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim resReq_ObjID As Integer
        Dim resReq_ObjGen As Integer
        ' The object number is only reserved here. PDFwrite_NextID advances at the end, so the
        ' early returns below consume no number.
        resReq_ObjID = PDFwrite_NextID
        resReq_ObjGen = 0


        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        Dim imgOrigName As String
        imgOrigName = jpgFileName

        ' The same file is already embedded, so the new ID is mapped to the existing object's
        ' number and offset, and nothing is written.
        If PDFwrite_IsResourceOriginalNameTaken(imgOrigName) Then
            Dim pdfResInfo_OrigName As pdfResourceIDMap
            pdfResInfo_OrigName = PDFwrite_GetResourceIDMapFromOriginalName(imgOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResInfo_OrigName.resObjID, pdfResInfo_OrigName.resObjGen, pdfResInfo_OrigName.resObjOffset, pdfImageID, imgOrigName)
            Return True
        End If

        ' Errors from FileLen, such as a missing file, are suppressed. jpgFileLen then stays 0 and
        ' the next check returns False.
        On Error Resume Next
        Dim jpgFileLen As Integer
        jpgFileLen = FileLen(jpgFileName)
        On Error GoTo 0

        If jpgFileLen < 1 Then Return False

        Dim resReq_ColorSpaceID As String
        ' 8 and 16 bits per pixel map to DeviceGray, 24 to DeviceRGB and 32 to DeviceCMYK. Any
        ' other depth falls back to DeviceRGB.
        Select Case jpgBitsPerPixel
            Case 8
                resReq_ColorSpaceID = "DeviceGray"
            Case 16
                resReq_ColorSpaceID = "DeviceGray"
            Case 24
                resReq_ColorSpaceID = "DeviceRGB"
            Case 32
                resReq_ColorSpaceID = "DeviceCMYK"
            Case Else
                resReq_ColorSpaceID = "DeviceRGB"
        End Select


        Dim flagSuccess As Boolean
        Dim imgDataBytes As Byte()
        imgDataBytes = File.ReadAllBytes(jpgFileName)
        Dim imgDataBytes_deflated As Byte() = {0}

        Dim imgDataByteCount As Integer
        imgDataByteCount = imgDataBytes.Length
        StreamFilter_Deflate_CompressBytes(imgDataBytes, imgDataByteCount, imgDataBytes_deflated, 0)


        Dim imgObjOffset As Long
        imgObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        Dim imgObjDict As String
        ' The deflated copy is kept only if it is more than 14 bytes smaller. Example: for a
        ' 10,000-byte file, 9,980 deflated bytes are kept but 9,990 are not. When kept,
        ' FlateDecode is listed before JPXDecode, so readers inflate first, and Length becomes the
        ' deflated size.
        If imgDataBytes_deflated.Length < imgDataBytes.Length - 14 Then
            imgDataBytes = imgDataBytes_deflated
            jpgFileLen = imgDataBytes_deflated.Length
            imgObjDict = resReq_ObjID & " " & resReq_ObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Image/Filter[/FlateDecode/JPXDecode]/BitsPerComponent " & jpgBitsPerComponent & "/ColorSpace/" & resReq_ColorSpaceID & "/Width " & jpgWidth & "/Height " & jpgHeight & "/Length " & jpgFileLen & ">>stream" & vbLf
        Else
            imgObjDict = resReq_ObjID & " " & resReq_ObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Image/Filter/JPXDecode/BitsPerComponent " & jpgBitsPerComponent & "/ColorSpace/" & resReq_ColorSpaceID & "/Width " & jpgWidth & "/Height " & jpgHeight & "/Length " & jpgFileLen & ">>stream" & vbLf
        End If

        flagSuccess = PDFwrite_AddResToArray(pdfFileName, resReq_ObjID, resReq_ObjGen, pdfFileName, imgObjOffset, "/XObject", 0, 0)
        flagSuccess = PDFwrite_AddImageResToArray(resReq_ObjID, resReq_ObjGen, imgObjOffset, pdfImageID, imgOrigName)
        flagSuccess = PDFwrite_WriteString(pdfFileName, imgObjDict, pdfOpenFileNumber, -1)

        ' The header, raw bytes and closing text are written in three separate calls. Only the
        ' result of the final write reaches the caller.
        flagSuccess = PDFwrite_WriteBytes(pdfFileName, imgDataBytes, pdfOpenFileNumber)

        Dim imgObjEnd As String
        imgObjEnd = vbLf & "endstream" & vbLf & "endobj" & vbLf
        flagSuccess = PDFwrite_WriteString(pdfFileName, imgObjEnd, pdfOpenFileNumber, -1)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return flagSuccess

    End Function

    ''' <summary>
    ''' Loads the JPEG bytes, either by path or, when jpgOpenFileNumber is 1 or more, from that
    ''' already open file. It then delegates with the caller's color space ID. jpgBitsPerComponent
    ''' is not passed on, and the delegate receives the array's own length.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg_WithNewColorSpace(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, ByVal newColorSpaceID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal jpgOpenFileNumber As Long = -1) As Boolean

        Dim jpegImgData_bytes As Byte() = {0}
        Dim jpegImgData_byteCount As Long
        If jpgOpenFileNumber < 1 Then
            On Error Resume Next
            jpegImgData_byteCount = FileLen(jpgFileName)
            On Error GoTo 0
            jpegImgData_bytes = File.ReadAllBytes(jpgFileName)
        Else
            ' A failed size lookup leaves the count at 0, which is then used as the number of
            ' bytes to read from position 1.
            On Error Resume Next
            jpegImgData_byteCount = FileNum_GetFileSize(jpgOpenFileNumber)
            On Error GoTo 0
            FileNum_Binary_GetBytes(jpgOpenFileNumber, 1, CInt(jpegImgData_byteCount), jpegImgData_bytes)
        End If

        Return PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, jpgBitsPerPixel, jpgWidth, jpgHeight, jpegImgData_bytes, jpegImgData_bytes.Length, pdfImageID, pdfOpenFileNumber, newColorSpaceID, True, "")

    End Function


    ''' <summary>
    ''' Writes a type 4 PostScript calculator function object and registers it in the function map.
    ''' The ID doubles as the original name for reuse.
    ''' </summary>
    Public Function PDFwrite_AddRes_PostScriptFunction(ByVal pdfFileName As String, ByVal psFunctionDomain As String, ByVal psFunctionRange As String, ByVal psFunctionStream As String, ByVal psFunctionID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim psFuncOrigName As String = psFunctionID

        ' A function already registered under this name is aliased in PDFwrite_FuncResArray
        ' instead of being written again. This check comes before the taken-ID check, so this case
        ' returns True.
        If PDFwrite_IsResourceOriginalNameTaken(psFuncOrigName) Then
            Dim pdfResInfo_OrigName As pdfResourceIDMap
            pdfResInfo_OrigName = PDFwrite_GetResourceIDMapFromOriginalName(psFuncOrigName, PDFwrite_FuncResArray, PDFwrite_FuncResCount)
            PDFwrite_AddFunctionResToArray(pdfResInfo_OrigName.resObjID, pdfResInfo_OrigName.resObjGen, pdfResInfo_OrigName.resObjOffset, psFunctionID, psFuncOrigName)
            Return True
        End If

        ' Missing delimiters are added so callers may pass bare values. Example: "0 1" becomes "[0
        ' 1]", and "dup mul" becomes "{dup mul}", giving a Length of 9.
        If Left(psFunctionDomain, 1) <> "[" Then psFunctionDomain = "[" & psFunctionDomain
        If Right(psFunctionDomain, 1) <> "]" Then psFunctionDomain = psFunctionDomain & "]"
        If Left(psFunctionRange, 1) <> "[" Then psFunctionRange = "[" & psFunctionRange
        If Right(psFunctionRange, 1) <> "]" Then psFunctionRange = psFunctionRange & "]"

        If Left(psFunctionStream, 1) <> "{" Then psFunctionStream = "{" & psFunctionStream
        If Right(psFunctionStream, 1) <> "}" Then psFunctionStream = psFunctionStream & "}"

        Dim newObjID As Integer
        Dim newObjGen As Integer

        newObjID = PDFwrite_NextID
        newObjGen = 0

        If PDFwrite_IsResourceIDTaken(psFunctionID) Then Return False

        Dim psFuncLen As Integer
        psFuncLen = Len(psFunctionStream)

        Dim functionObjDict As String = newObjID & " " & newObjGen & " obj" & vbLf & "<</FunctionType 4/Domain " & psFunctionDomain & "/Range " & psFunctionRange & "/Length " & psFuncLen & ">>stream" & vbLf & psFunctionStream & vbLf & "endstream" & vbLf & "endobj" & vbLf

        Dim writeFlag As Boolean
        Dim functionObjOffset As Long
        functionObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        ' The general resource array records this object under the type "Function". The function
        ' map then ties psFunctionID to the same number and offset.
        writeFlag = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, functionObjOffset, "Function", 0, 0)
        writeFlag = PDFwrite_AddFunctionResToArray(newObjID, newObjGen, functionObjOffset, psFunctionID, psFuncOrigName)
        writeFlag = PDFwrite_WriteString(pdfFileName, functionObjDict, pdfOpenFileNumber, -1)


        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeFlag


    End Function

    ''' <summary>
    ''' Delegates straight to PDFwrite_AddRes_ImgBytes_AnyBitDepth with 8 bits per pixel and the
    ''' caller's color space. jpgBitsPerComponent is not used.
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegBytes_WithNewColorSpace(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal newColorSpaceID As String, ByRef jpegImageBytes() As Byte, ByVal jpegImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        Return PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, 8, jpgWidth, jpgHeight, jpegImageBytes, jpegImageByteCount, pdfImageID, pdfOpenFileNumber, newColorSpaceID, True, "")

    End Function


    ''' <summary>
    ''' Writes only the header of a DCT image object, up to and including "stream". The caller must
    ''' then write the image data, end the stream and object, and write the length object. /Length
    ''' refers to object newObjID + 1, which is the next number PDFwrite_NextID hands out after this
    ''' call.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Jpeg8bit(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal newColorSpaceID As String, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal maskObjStr As String = "", Optional ByVal dataIsDeflated As Boolean = False) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim colorSpaceDef As String
        ' A named color space must already be in the color space map and is referenced by its
        ' object number, so an unknown ID returns False. With no name, the image uses DeviceGray.
        If newColorSpaceID <> "" Then
            Dim pdfResInfo_cspace As pdfResourceIDMap
            pdfResInfo_cspace = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            If pdfResInfo_cspace.resIdentifier <> "" Then
                Dim resCSpace_ObjID As Integer
                Dim resCSpace_ObjGen As Integer
                resCSpace_ObjID = pdfResInfo_cspace.resObjID
                resCSpace_ObjGen = pdfResInfo_cspace.resObjGen
                colorSpaceDef = "/ColorSpace " & resCSpace_ObjID & " " & resCSpace_ObjGen & " R" & vbLf
            Else
                Return False
            End If
        Else
            colorSpaceDef = "/ColorSpace/DeviceGray" & vbLf
        End If


        Dim newObjID As Integer
        Dim newObjGen As Integer

        newObjID = PDFwrite_NextID
        newObjGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        Dim imgOrigName As String
        imgOrigName = pdfImageID

        ' The single requirement slot carries the color space ID, so pages that use the image also
        ' pull in its color space resource.
        Dim resReq_ID(0) As String
        Dim resReq_Type(0) As String

        If newColorSpaceID <> "" Then
            resReq_ID(0) = newColorSpaceID
            resReq_Type(0) = "/ColorSpace"
        End If

        ' The image ID doubles as the original name. A repeat maps the ID to the existing object,
        ' and nothing is written.
        If PDFwrite_IsResourceOriginalNameTaken(imgOrigName) Then
            Dim pdfResInfo_OrigName As pdfResourceIDMap
            pdfResInfo_OrigName = PDFwrite_GetResourceIDMapFromOriginalName(imgOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArrayEX(pdfResInfo_OrigName.resObjID, pdfResInfo_OrigName.resObjGen, pdfResInfo_OrigName.resObjOffset, pdfImageID, imgOrigName, resReq_ID, resReq_Type, 1)
            Return True
        End If

        Dim writeFlag As Boolean


        Dim imgDeflateDecodeStr As String
        Dim imgObjDict As String
        Dim imgObjOffset As Long

        Dim imgMaskObjStr As String
        Dim imgMaskObjID As pdfResourceIDMap
        ' A mask is looked up among image resources. An object number of 0 means it was not found,
        ' and the mask is then silently dropped. Otherwise /Mask points at that object with
        ' generation 0.
        If maskObjStr <> "" Then
            imgMaskObjID = PDFwrite_GetResourceIDMapFromID(maskObjStr, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            If imgMaskObjID.resObjID = 0 Then
                imgMaskObjID = imgMaskObjID
                maskObjStr = ""
            Else
                imgMaskObjStr = "/Mask " & imgMaskObjID.resObjID & " 0 R"
            End If
        End If

        ' Already deflated JPEG data gets FlateDecode ahead of DCTDecode, so readers inflate
        ' before decoding. The two dictionaries are otherwise identical.
        If dataIsDeflated = True Then
            imgDeflateDecodeStr = "[/FlateDecode/DCTDecode]"
            imgObjDict = newObjID & " " & newObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Image/Filter" & imgDeflateDecodeStr & "/BitsPerComponent 8" & colorSpaceDef & "/Width " & jpgWidth & "/Height " & jpgHeight & imgMaskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        Else
            imgDeflateDecodeStr = "/DCTDecode"
            imgObjDict = newObjID & " " & newObjGen & " obj" & vbLf & "<</Type/XObject/Subtype/Image/Filter" & imgDeflateDecodeStr & "/BitsPerComponent 8" & colorSpaceDef & "/Width " & jpgWidth & "/Height " & jpgHeight & imgMaskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        End If


        imgObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        writeFlag = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, imgObjOffset, "/XObject", 0, 0)
        writeFlag = PDFwrite_AddImageResToArrayEX(newObjID, newObjGen, imgObjOffset, pdfImageID, imgOrigName, resReq_ID, resReq_Type, 1)
        writeFlag = PDFwrite_WriteString(pdfFileName, imgObjDict, pdfOpenFileNumber, -1)


        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeFlag


    End Function

#Region "Private Members"

    ''' <summary>
    ''' The function resource map and its entry count are kept apart from the image map.
    ''' PDFwrite_AddRes_PostScriptFunction looks up and adds function IDs and original names here.
    ''' </summary>
    Private PDFwrite_FuncResArray As pdfResourceIDMap()
    Private PDFwrite_FuncResCount As Integer

#End Region

End Class
