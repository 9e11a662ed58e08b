Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Friend Class clsPDF

#Region "Private Variables:  Writing PDF Data"

#End Region

    ''' <summary>
    ''' Begins an 8-bit LZW image stream by writing only its header. The caller writes the data and
    ''' then calls PDFwrite_AddRes_EndImageData.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_LZW8bit(ByVal pdfFileName As String, ByVal lzwWidth As Integer, ByVal lzwHeight As Integer, ByVal newColorSpaceID As String, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal maskObjStr As String = "") As Boolean
        ' Resources cannot be appended once the page content stream has started, so nothing is
        ' written and False is returned.
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        ' An open form XObject stream is closed first so the new object is not written inside it.
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        Dim colorSpaceResMap As pdfResourceIDMap
        Dim csID As Integer
        Dim csGen As Integer
        Dim csStr As String

        'Find the colorspace resource ID, or add a new colorspace resource
        If newColorSpaceID <> "" Then
            'Find the existing Color Space resource mapping
            colorSpaceResMap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            ' An empty resIdentifier means no colour space was registered under newColorSpaceID,
            ' so the call fails rather than writing a dangling reference.
            If colorSpaceResMap.resIdentifier <> "" Then
                'Color Space resource mapping was found.
                csID = colorSpaceResMap.resObjID
                csGen = colorSpaceResMap.resObjGen
                'Add the colorspace reference to the image header
                csStr = "/ColorSpace " & csID & " " & csGen & " R" & vbLf
            Else
                'Unknown cspace resource ID
                Return False
            End If
        Else
            'No Color Space resource passed (assume DeviceGray)
            csStr = "/ColorSpace/DeviceGray" & vbLf
        End If

        'Write the Begin Image Data to the PDF
        Dim newImageObjID As Integer = PDFwrite_NextID
        Dim newImageObjGen As Integer = 0
        'Make sure the pdfImageID is not already taken
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False
        Dim imageResOrigName As String = pdfImageID

        'Build the optional ColorSpace reference for the image
        Dim csCopyArray(0) As String 'ResourceCopy Function uses a special Array type (string instead of pdfResourceIDMap)
        Dim resTypeArray(0) As String
        If newColorSpaceID <> "" Then csCopyArray(0) = newColorSpaceID
        If newColorSpaceID <> "" Then resTypeArray(0) = "/ColorSpace"

        ' Reuse path: no object is written and PDFwrite_NextID is not changed. Only a new resource
        ' mapping to the existing object is added.
        If PDFwrite_IsResourceOriginalNameTaken(imageResOrigName) Then
            'The resource has already been added to the document.
            Dim imageResMap As pdfResourceIDMap
            imageResMap = PDFwrite_GetResourceIDMapFromOriginalName(imageResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing XObject and its dependent resource references to another page or form XObject resource.
            PDFwrite_AddImageResToArrayEX(imageResMap.resObjID, imageResMap.resObjGen, imageResMap.resObjOffset, pdfImageID, imageResOrigName, csCopyArray, resTypeArray, 1)
            Return True
        End If

        Dim tmpLng As Long
        Dim tmpBool As Boolean

        'Mask Object Reference
        Dim resmapMask As pdfResourceIDMap
        ' An unknown mask ID (object ID 0) is dropped silently and the image is written without
        ' /Mask. A found mask is always referenced with generation 0.
        If maskObjStr <> "" Then
            resmapMask = PDFwrite_GetResourceIDMapFromID(maskObjStr, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            If resmapMask.resObjID = 0 Then
                resmapMask = resmapMask
                maskObjStr = ""
            Else
                maskObjStr = "/Mask " & resmapMask.resObjID & " 0 R"
            End If
        End If

        Dim tmpStr As String
        'Build the object header
        tmpStr = CStr(newImageObjID) & " " & newImageObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/Filter/LZWDecode/DecodeParms<</Predictor 2/Colors 1/BitsPerComponent 8" & _
            "/Columns " & CStr(lzwWidth) & ">>/BitsPerComponent 8" & csStr & _
            "/Width " & CStr(lzwWidth) & "/Height " & CStr(lzwHeight) & _
            "/Length " & CStr(newImageObjID + 1) & " 0 R" & _
            maskObjStr & ">>stream" & vbLf

        ' The offset is taken before the header is written, so it marks where "N 0 obj" begins.
        ' This position is what gets recorded for the object.
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the image name to the list of image resources and its object # and offset in the PDF file
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newImageObjID, newImageObjGen, pdfFileName, tmpLng, "/XObject")
        'Add the image resource ID to the list of XObjects
        tmpBool = PDFwrite_AddImageResToArrayEX(newImageObjID, newImageObjGen, tmpLng, pdfImageID, imageResOrigName, csCopyArray, resTypeArray, 1)

        'Write the object header
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        ' PDFwrite_NextID is advanced only once, so the following ID stays reserved for the length
        ' object written by PDFwrite_AddRes_EndImageData.
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    Public Function PDFwrite_AddRes_ColorSpace_Separation(ByVal pdfFileName As String, ByVal colorSpaceID As String, ByVal colorComponentName As String, ByVal outColorSpaceName As String, ByVal psFunctionID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        'Add Separation Colorspace to the page resource dictionary
        'Desc: The tint transformation function (psFunctionID) must map a color value from (0 to 1) to an equivalent color in (ALT Color Space).
        'The tint transformation function must include the current gamma and matrix settings
        'pdfFileName = Filename of output PDF file
        'colorSpaceID = unique identifier for this resource (same ID used in PDFwrite_AddResourceContent_Set_CSpace)
        'colorComponentName = The name of the separation component
        'outColorSpaceName = Must be "/DeviceCMYK" or "/DeviceRGB" or "/DeviceGray"
        'psFunctionID = unique identifier for the required PostScript (sampled/stitching/exponential) function resource

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'If the page content stream has been started, you cannot use this function

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'Verify proper display CMYK name is used.
        If Strings.Left(outColorSpaceName, 1) <> "/" Then outColorSpaceName = "/" & outColorSpaceName

        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0
        Dim tmpStr As String


        'Make sure the psFunctionID is not already taken
        If PDFwrite_IsResourceIDTaken(psFunctionID) Then Return False

        Dim resOrigName As String = colorSpaceID
        ' On reuse, only a colour space mapping to the existing object is added, nothing is
        ' written, and True is returned.
        If PDFwrite_IsResourceOriginalNameTaken(resOrigName) Then
            'The resource has already been added to the document.
            Dim resmap As pdfResourceIDMap
            'Find the existing resource mapping (xobjects)
            resmap = PDFwrite_GetResourceIDMapFromOriginalName(resOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing resource definition with a different resource ID to a page or form xobject resource.
            Dim tmpBool3 As Boolean
            tmpBool3 = PDFwrite_AddColorSpaceResToArray(resmap.resObjID, resmap.resObjGen, resmap.resObjOffset, colorSpaceID, resOrigName)
            Return True
        End If

        Dim tmpMap As pdfResourceIDMap
        'ps function mapping
        tmpMap = PDFwrite_GetResourceIDMapFromOriginalName(psFunctionID, PDFwrite_FuncResArray, PDFwrite_FuncResCount)

        'Build the ColorSpace array and write it to the PDF
        Dim tmpLng As Long
        Dim tmpBool As Boolean
        tmpStr = CStr(newObjID) & " " & newObjGen & " obj" & vbLf & _
            "[/Separation/" & colorComponentName & vbLf & _
            outColorSpaceName & vbLf & _
            tmpMap.resObjID & " " & tmpMap.resObjGen & " R]" & vbLf & _
            "endobj" & vbLf
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, tmpLng, "ColorSpace")
        tmpBool = PDFwrite_AddColorSpaceResToArray(newObjID, newObjGen, tmpLng, colorSpaceID, resOrigName)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    Public Function PDFwrite_AddRes_ColorSpace_ICC(ByVal pdfFileName As String, ByVal colorSpaceID As String, ByRef iccByteArray() As Byte, ByRef iccByteCount As Integer, ByRef iccNumComponents As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        'Add ICC-based Colorspace to the page resource dictionary
        'pdfFileName = Filename of output PDF file
        'colorSpaceID = unique identifier for this resource (same ID used in PDFwrite_AddResourceContent_Set_CSpace)
        'iccByteArray() = Byte Array containing the ICC profile data
        'iccByteCount = the size of the iccByteArray().
        'iccNumComponents = number of color components in the ICC profile (1, 3 or 4)

        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'ColorSpace ID string is already mapped, return true
        Dim resOrigName As String = colorSpaceID
        ' Reuse path: no profile or array is written and PDFwrite_NextID is unchanged.
        If PDFwrite_IsResourceOriginalNameTaken(resOrigName) Then
            'The resource has already been added to the document.
            Dim resmap As pdfResourceIDMap
            'Find the existing resource mapping
            resmap = PDFwrite_GetResourceIDMapFromOriginalName(resOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing resource definition with a different resource ID to a page or form xobject resource.
            Dim tmpBool3 As Boolean
            tmpBool3 = PDFwrite_AddColorSpaceResToArray(resmap.resObjID, resmap.resObjGen, resmap.resObjOffset, colorSpaceID, resOrigName)
            Return True
        End If

        'Write the ICC Color Profile Stream to the PDF
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0
        Dim tmpStr As String = ""
        tmpStr = PDF_BuildColorProfileStream_ICC_String(newObjID, newObjGen, iccByteArray, iccByteCount, iccNumComponents)

        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        Dim tmpBool As Boolean
        ' The profile stream is recorded only in the object table. The colour space resource
        ' mapping points at the array object written next.
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, tmpLng)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1

        'Write the ColorSpace Array to the PDF
        Dim newCSObjID As Integer = PDFwrite_NextID
        Dim newCSObjGen As Integer = 0
        tmpStr = PDF_BuildColorSpace_ICC_String(newCSObjID, newCSObjGen, newObjID, newObjGen)
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newCSObjID, newCSObjGen, pdfFileName, tmpLng, "ColorSpace")
        tmpBool = PDFwrite_AddColorSpaceResToArray(newCSObjID, newCSObjGen, tmpLng, colorSpaceID, resOrigName)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        'Increment the PDFwrite_NextID to insure that it has the correct value for the next object
        PDFwrite_NextID += 1

        Return tmpBool
    End Function

    ''' <summary>
    ''' Writes the lookup table stream, then an Indexed colour space on DeviceCMYK that refers to
    ''' it.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColorSpace_IndexedCMYK(ByVal pdfFileName As String, ByVal colorSpaceID As String, ByRef cmykValueArray_0to1023() As Byte, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal compressStream As Boolean = False) As Boolean
        'Add an Indexed Colorspace using the DeviceCMYK ColorSpace as its base to a page resource dictionary
        'Desc: The caller must add an indexed 1024 byte array for the CMYK colorspace values
        'pdfFileName = Filename of output PDF file
        'colorSpaceID = unique identifier for this resource (same ID used in PDFwrite_AddResourceContent_Set_CSpace)

        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'ColorSpace ID string is already mapped, return true
        Dim resOrigName As String = colorSpaceID
        ' Reuse path: no lookup table or colour space is written and PDFwrite_NextID is unchanged.
        If PDFwrite_IsResourceOriginalNameTaken(resOrigName) Then
            'The resource has already been added to the document.
            Dim resmap As pdfResourceIDMap
            'Find the existing resource mapping
            resmap = PDFwrite_GetResourceIDMapFromOriginalName(resOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing resource definition with a different resource ID to a page or form xobject resource.
            Dim tmpBool3 As Boolean
            tmpBool3 = PDFwrite_AddColorSpaceResToArray(resmap.resObjID, resmap.resObjGen, resmap.resObjOffset, colorSpaceID, resOrigName)
            Return True
        End If

        'Write the indexed Lookup table to the PDF
        Dim newTblObjID As Integer = PDFwrite_NextID
        Dim newTblObjGen As Integer = 0
        Dim tmpStr As String
        ' 1024 bytes are 256 palette entries of 4 CMYK components each.
        Dim tmpStr_Lookup As String = ArrayB_GetString(cmykValueArray_0to1023, 0, 1024) 'read the entire 1024 byte array into a string
        Dim tmpStr_Lookup_Len As Integer = tmpStr_Lookup.Length

        Dim tmpStr_CompressedLookup As String = ""
        Dim tmpStr_CompressedLookupLen As Integer

        Dim tmpCompressFilterStr As String = ""
        ' Compression is always attempted. The result is used only when compressStream is set and
        ' the compressed data plus its filter text is smaller than the raw table. For example, 600
        ' compressed bytes plus a 20-character filter string gives 620, which is below 1024, so
        ' the compressed form is used.
        tmpCompressFilterStr = PDF_GetBestDataCompressionFilter_String(tmpStr_Lookup, tmpStr_CompressedLookup, 32, False)
        tmpStr_CompressedLookupLen = tmpStr_CompressedLookup.Length

        If compressStream AndAlso (tmpStr_CompressedLookupLen + Len(tmpCompressFilterStr) < tmpStr_Lookup_Len) Then
            tmpStr = CStr(newTblObjID) & " " & newTblObjGen & " obj" & vbLf & "<</Length " & CStr(tmpStr_CompressedLookupLen) & tmpCompressFilterStr & ">>stream" & vbLf & tmpStr_CompressedLookup & vbLf & "endstream" & vbLf & "endobj" & vbLf
        Else
            ' The length is written as 1024 whatever tmpStr_Lookup_Len is, so the lookup string
            ' must hold exactly 1024 characters.
            tmpStr = CStr(newTblObjID) & " " & newTblObjGen & " obj" & vbLf & "<</Length 1024>>stream" & vbLf & tmpStr_Lookup & vbLf & "endstream" & vbLf & "endobj" & vbLf
        End If

        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        Dim tmpBool As Boolean
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newTblObjID, newTblObjGen, pdfFileName, tmpLng)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1

        'Write the Indexed ColorSpace to the PDF
        Dim newCSObjID As Integer = PDFwrite_NextID
        Dim newCSObjGen As Integer = 0
        tmpStr = PDF_BuildColorSpace_Indexed8bitCMYK_String(newCSObjID, newCSObjGen, newTblObjID, newTblObjGen)
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newCSObjID, newCSObjGen, pdfFileName, tmpLng, "ColorSpace")
        tmpBool = PDFwrite_AddColorSpaceResToArray(newCSObjID, newCSObjGen, tmpLng, colorSpaceID, resOrigName)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)

        'Increment the PDFwrite_NextID to insure that it has the correct value for the next object
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    ''' <summary>
    ''' Writes a complete CCITT image mask object from TIF strips or tiles in one call, with a
    ''' direct /Length.
    ''' </summary>
    Public Function PDFwrite_AddRes_TIFfile_Group3or4(ByVal pdfFileName As String, ByVal tifFileName As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByRef tifChunkOffsetArray() As Long, ByRef tifChunkSizeArray() As Integer, ByVal tifChunkCount As Integer, ByVal tifRowsPerChunk As Integer, ByVal ccittFlags As Integer, ByVal ccittGroupNumber As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal tifOpenFileNumber As Long = -1) As Boolean
        'Write Tif image data to a file (using byte data from "tifFileName")
        'Write a PDF ImageMask stream (using CCITTFaxDecode) for Black and White Tif images (Compression Codes 2, 3 or 4)
        'pdfFileName = name of the PDF file to be modified
        'tifFileName = name of the Tif file containing the image data
        'tifWidth = width of the image
        'tifHeight = height of the image
        'tifChunkOffsetArray() as long = An array containing the File Offset of all of the strips or tiles contained in the Tif
        'tifChunkSizeArray() as integer = An array containing the Size (bytes) of all of the strips or tiles contained in the Tif
        'tifChunkCount = The number of chunks in the Tif
        'tifRowsPerChunk = The # of rows per chunk (strip or tile) for the Tif
        'ccittFlags = CCITT flags for the CCITTFaxDecode filter
        'ccittGroupNumber = The CCITT group number for the FaxDecode filter (2,3 or 4)
        'pdfImageID = A unique ID to be used for the new image
        'pdfOpenFileNumber = (Optional) An open file number for the PDF file to be modified.
        'tifOpenFileNumber = (Optional) An open file number for the TIF file containing the image data.

        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'Write the image stream object
        Dim newImageObjID As Integer = PDFwrite_NextID
        Dim newImageObjGen As Integer = 0
        'Make sure the pdfImageID is not already taken
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        ' The reuse key is the TIF file name followed by the first chunk offset, for example
        ' "a.tif" & 8 gives "a.tif8". The same image in the same file is therefore written once
        ' and shared. tifChunkOffsetArray must hold at least one element.
        Dim imageResOrigName As String = tifFileName & tifChunkOffsetArray(0)
        If PDFwrite_IsResourceOriginalNameTaken(imageResOrigName) Then
            'The resource has already been added to the document.
            Dim imageResMap As pdfResourceIDMap
            imageResMap = PDFwrite_GetResourceIDMapFromOriginalName(imageResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing XObject and its dependent resource references to another page or form XObject resource.
            PDFwrite_AddImageResToArray(imageResMap.resObjID, imageResMap.resObjGen, imageResMap.resObjOffset, pdfImageID, imageResOrigName)
            Return True
        End If

        'imgLen = length of all bytes required to build the Image.
        Dim tmpInt As Integer
        ' The sum stops at the lower of the array's upper bound and tifChunkCount - 1. For
        ' example, with a count of 3 and sizes {100, 200, 300}, imgLen is 600.
        Dim tmpInt2 As Integer = ArrayL_GetUBound(tifChunkSizeArray)
        If (tifChunkCount - 1) < tmpInt2 Then tmpInt2 = tifChunkCount - 1

        'Get the entire image byte length
        Dim imgLen As Integer = 0
        For tmpInt = 0 To tmpInt2
            imgLen += tifChunkSizeArray(tmpInt)
        Next tmpInt

        Dim K As String
        ' CCITTFaxDecode K: K = 0 is Group 3 one-dimensional and K = 1 is Group 3 mixed, chosen by
        ' bit 0 of ccittFlags. Any group number other than 3 is treated as Group 4 (K = -1).
        If ccittGroupNumber = 3 Then
            'Group 3
            If ccittFlags Mod 2 = 0 Then
                K = "0"
            Else
                K = "1"
            End If
        Else
            'Group 4
            K = "-1"
        End If

        'If the file is truncated, return false
        If imgLen < 1 Then Return False

        Dim tmpStr As String
        'Build the object header and Length reference
        tmpStr = CStr(newImageObjID) & " " & newImageObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/ImageMask true/Filter/CCITTFaxDecode/DecodeParms<</K " _
            & K & "/Columns " & tifWidth & ">>/BitsPerComponent 1/Width " & CStr(tifWidth) & "/Height " & CStr(tifHeight) & _
            "/Length " & CStr(imgLen) & ">>stream" & vbLf

        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        Dim tmpBool As Boolean
        'Add the image name to the list of image resources and its object # and offset in the PDF file
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newImageObjID, newImageObjGen, pdfFileName, tmpLng, "/XObject")
        'Add the image resource ID to the list of XObjects
        tmpBool = PDFwrite_AddImageResToArray(newImageObjID, newImageObjGen, tmpLng, pdfImageID, imageResOrigName)
        'Write the object header
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        Dim tmpLng2 As Long

        'For i = loop through all Chunks with their file offsets and sizes.
        For tmpInt = 0 To tifChunkCount - 1
            tmpBool = PDFwrite_WriteBytesFromFile(pdfFileName, tifFileName, tifChunkOffsetArray(tmpInt), tifChunkSizeArray(tmpInt), pdfOpenFileNumber, tifOpenFileNumber)
        Next tmpInt

        'Write the end image stream data tag
        tmpStr = vbLf & "endstream" & vbLf & "endobj" & vbLf
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    ''' <summary>
    ''' Writes a complete Group 4 image mask from bytes in memory, adding Flate compression when it
    ''' pays.
    ''' </summary>
    Public Function PDFwrite_AddRes_CCITTbytes_Group4(ByVal pdfFileName As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByRef tifImageBytes() As Byte, ByRef tifImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'Write the image stream object
        Dim newImageObjID As Integer = PDFwrite_NextID
        Dim newImageObjGen As Integer = 0
        'Make sure the pdfImageID is not already taken
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        Dim imageResOrigName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(imageResOrigName) Then
            'The resource has already been added to the document.
            Dim imageResMap As pdfResourceIDMap
            imageResMap = PDFwrite_GetResourceIDMapFromOriginalName(imageResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing XObject and its dependent resource references to another page or form XObject resource.
            PDFwrite_AddImageResToArray(imageResMap.resObjID, imageResMap.resObjGen, imageResMap.resObjOffset, pdfImageID, imageResOrigName)
            Return True
        End If

        Dim tmpBool As Boolean
        Dim tmpStr As String

        Dim tmpCompressedBytes() As Byte = {0}
        Dim tmpCompressedLen As Integer

        StreamFilter_Deflate_CompressBytes(tifImageBytes, tifImageByteCount, tmpCompressedBytes, tmpCompressedLen)
        ' The extra Flate layer is kept only if it saves more than 25 bytes. For example, 1000
        ' bytes compressing to 970 passes (970 + 25 < 1000), but compressing to 980 does not.
        If tmpCompressedBytes.Length + 25 < tifImageByteCount Then
            ' The caller's ByRef array and count are replaced by the compressed data. The caller
            ' sees them changed after this call.
            tifImageBytes = tmpCompressedBytes 'tmpCompressedBytes is a resized byte array; use the Length property for the byte count
            tifImageByteCount = tmpCompressedBytes.Length
            'Build the object header and Length reference
            tmpStr = CStr(newImageObjID) & " " & newImageObjGen & " obj" & vbLf & _
                "<</Type/XObject/Subtype/Image/ImageMask true/Filter[/FlateDecode/CCITTFaxDecode]/DecodeParms[<<>> " & _
                "<</K -1/Columns " & tifWidth & ">>]/BitsPerComponent 1/Width " & CStr(tifWidth) & "/Height " & CStr(tifHeight) & _
                "/Length " & CStr(tifImageByteCount) & ">>stream" & vbLf
        Else
            'Build the object header and Length reference
            tmpStr = CStr(newImageObjID) & " " & newImageObjGen & " obj" & vbLf & _
                "<</Type/XObject/Subtype/Image/ImageMask true/Filter/CCITTFaxDecode/DecodeParms<</K -1" & _
                "/Columns " & tifWidth & ">>/BitsPerComponent 1/Width " & CStr(tifWidth) & "/Height " & CStr(tifHeight) & _
                "/Length " & CStr(tifImageByteCount) & ">>stream" & vbLf
        End If

        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the image name to the list of image resources and its object # and offset in the PDF file
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newImageObjID, newImageObjGen, pdfFileName, tmpLng, "/XObject")
        'Add the image resource ID to the list of XObjects
        tmpBool = PDFwrite_AddImageResToArray(newImageObjID, newImageObjGen, tmpLng, pdfImageID, imageResOrigName)
        'Write the object header
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        ' The bytes written are either the compressed or the original data, matching the /Length
        ' set above.
        tmpBool = PDFwrite_WriteBytes(pdfFileName, tifImageBytes, pdfOpenFileNumber)
        'Write the end image stream data tag
        tmpStr = vbLf & "endstream" & vbLf & "endobj" & vbLf
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    ''' <summary>
    ''' Begins a Group 4 image mask stream whose data the caller writes and then closes with
    ''' PDFwrite_AddRes_EndImageData.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_TiffGroup4(ByVal pdfFileName As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByVal pdfImageID As String, ByVal EncodedByteAlign As Boolean, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'Write the image stream object
        Dim newImageObjID As Integer = PDFwrite_NextID
        Dim newImageObjGen As Integer = 0
        'Make sure the pdfImageID is not already taken
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        Dim imageResOrigName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(imageResOrigName) Then
            'The resource has already been added to the document.
            Dim imageResMap As pdfResourceIDMap
            imageResMap = PDFwrite_GetResourceIDMapFromOriginalName(imageResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            'Copy the existing XObject and its dependent resource references to another page or form XObject resource.
            PDFwrite_AddImageResToArray(imageResMap.resObjID, imageResMap.resObjGen, imageResMap.resObjOffset, pdfImageID, imageResOrigName)
            Return True
        End If

        Dim tmpBool As Boolean
        Dim byteAlignStr As String = ""
        ' The trailing space separates this key from the ">>" that closes DecodeParms.
        If EncodedByteAlign Then byteAlignStr = "/EncodedByteAlign true "

        Dim tmpStr As String

        'Build the object header and Length reference
        tmpStr = CStr(newImageObjID) & " " & newImageObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/ImageMask true/Filter/CCITTFaxDecode/DecodeParms<</K -1" & _
            "/Columns " & tifWidth & byteAlignStr & ">>/BitsPerComponent 1/Width " & CStr(tifWidth) & "/Height " & CStr(tifHeight) & _
            "/Length " & CStr(newImageObjID + 1) & " 0 R>>stream" & vbLf
        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the image name to the list of image resources and its object # and offset in the PDF file
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newImageObjID, newImageObjGen, pdfFileName, tmpLng, "/XObject")
        'Add the image resource ID to the list of XObjects
        tmpBool = PDFwrite_AddImageResToArray(newImageObjID, newImageObjGen, tmpLng, pdfImageID, imageResOrigName)
        'Write the object header
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        'Increment the PDFwrite_NextID to insure that it has the correct value for the next object
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    ''' <summary>
    ''' Closes a stream opened by PDFwrite_AddRes_BeginImageData_LZW8bit or
    ''' PDFwrite_AddRes_BeginImageData_TiffGroup4. The length object takes the current
    ''' PDFwrite_NextID, which must equal the Begin call's image object ID + 1, because that is the
    ''' ID its /Length reference names. The two IDs only match if no other object is added between
    ''' the Begin and End calls. imageDataLength must be the exact number of stream bytes written
    ''' after the header, not counting the line feed written before "endstream".
    ''' </summary>
    Public Function PDFwrite_AddRes_EndImageData(ByVal pdfFileName As String, ByVal imageDataLength As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean

        If PDFwrite_PageStreamStartOffset > 0 Then Return False

        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        'Write the end image stream data tag
        Dim tmpBool As Boolean
        Dim newLenObjID As Integer = PDFwrite_NextID
        Dim newLenObjGen As Integer = 0
        Dim tmpStr As String
        tmpStr = vbLf & "endstream" & vbLf & "endobj" & vbLf
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)

        tmpStr = CStr(newLenObjID) & " " & newLenObjGen & " obj" & vbLf & CStr(imageDataLength) & vbLf & "endobj" & vbLf
        Dim tmpLng As Long
        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        tmpBool = PDFwrite_AddResToArray(pdfFileName, newLenObjID, newLenObjGen, pdfFileName, tmpLng)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)
        PDFwrite_NextID += 1
        Return tmpBool
    End Function

    ''' <summary>
    ''' Closes an open form XObject stream. Nothing opens one: PDFwrite_FormStreamStartOffset is only
    ''' ever set to 0, and its opener PDFwrite_AddRes_BeginFormXObject exists only in comments, so
    ''' there is never a form to close.
    ''' </summary>
    Public Function PDFwrite_AddRes_EndFormXObject(ByVal pdfFileName As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        If PDFwrite_FormStreamStartOffset < 1 Then Return True
        PDFwrite_FormStreamStartOffset = 0
        Return False
    End Function

    ''' <summary>
    ''' Writes the reserved CharProcs and Encoding objects for a Type 3 font, each optionally inside
    ''' an object stream.
    ''' </summary>
    Public Function PDFwrite_AddRes_EndType3Font(ByVal pdfFileName As String, ByVal fontFirstCharVal As Integer, ByVal fontLastCharVal As Integer, ByVal defaultCharVal As Integer, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal useObjectStreamCompression As Boolean = True) As Boolean
        'Write the CharProcs Dictionary and Encoding Dictionary for a Type 3 Font
        'Both of these objects must be added to the document (and have object id mappings for each) before this function is called.
        'The CharProcs and Encoding objectIDs are stored in the private PDFwrite_Type3cpObjID and PDFwrite_Type3encObjID respectively
        'These variables are set to Zero after this function is called.
        'pdfFileName = the PDF file being written to
        'fontFirstCharVal and fontLastCharVal = the first and last character values used (i.e. 32 and 65 for A-Z if only capital letters are used).
        'defaultCharVal = The character which is used for all undefined characters (space if unknown)
        'pdfOpenFileNumber = (Optional) file number of an open file stream.
        'useObjectStreamCompression = (Optional) set to true to compress the character procedure and encoding objects (default is True)

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'If the page content stream has been started, you cannot use this function
        'Close the current form xobject stream, if not already closed
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        ' Both the CharProcs and Encoding object IDs must have been reserved and set before this
        ' call.
        If PDFwrite_Type3cpObjID < 1 Or PDFwrite_Type3encObjID < 1 Then Return False
        'The Object ID for the CharProcs and Encoding Dictionary MUST be set, PDFwrite_Type3cpObjID and PDFwrite_Type3encObjID

        Dim tmpBool As Boolean

        Dim newObjID As Integer = 0
        Dim newObjGen As Integer
        Dim tmpStr As String = ""
        Dim tmpContentStreamID As Integer

        tmpContentStreamID = PDFwrite_Type3cpObjID
        newObjGen = 0

        'Build the character procs array and build the object

        Dim tmpLng As Long

        tmpStr = PDF_BuildCharProcsString(PDFwrite_Type3cpObjID, 0, PDFwrite_Type3cpIDs, fontFirstCharVal, fontLastCharVal, defaultCharVal)

        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Determine if object streams are to be used, and if so, use them.
        newObjID = PDFwrite_NextID

        ' The object is wrapped into an object stream with a new ID. The wrapped form is used only
        ' if it is shorter and compression is enabled. PDFwrite_NextID is advanced only in that
        ' case, because the CharProcs ID itself was reserved earlier.
        Dim tmpStmStr As String = PDFwrite_ConvertObjectToObjStm(newObjID, tmpContentStreamID, tmpStr)
        If tmpStmStr.Length < tmpStr.Length And (useObjectStreamCompression = True) Then
            PDFwrite_NextID += 1
            ' The original object ID, which the font dictionary references, is recorded against
            ' the containing stream newObjID. The stream object itself is then recorded at the
            ' same file offset.
            tmpBool = PDFwrite_AddResToArray(pdfFileName, tmpContentStreamID, 0, pdfFileName, tmpLng, "", newObjID, 0)
            tmpContentStreamID = newObjID
            tmpStr = tmpStmStr
        End If

        tmpBool = PDFwrite_AddResToArray(pdfFileName, tmpContentStreamID, newObjGen, pdfFileName, tmpLng)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)

        ' Reset after writing, so a second call fails at the ID check until new IDs are set.
        PDFwrite_Type3cpObjID = 0

        tmpContentStreamID = PDFwrite_Type3encObjID
        newObjGen = 0
        'build the type3 encoding object
        tmpStr = PDF_BuildType3EncodingString(PDFwrite_Type3encObjID, 0, PDFwrite_Type3cpIDs, PDFwrite_Type3encObjID, fontFirstCharVal, fontLastCharVal)

        tmpLng = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        newObjID = PDFwrite_NextID
        tmpStmStr = PDFwrite_ConvertObjectToObjStm(newObjID, tmpContentStreamID, tmpStr)
        If tmpStmStr.Length < tmpStr.Length And useObjectStreamCompression = True Then
            PDFwrite_NextID += 1
            tmpBool = PDFwrite_AddResToArray(pdfFileName, tmpContentStreamID, 0, pdfFileName, tmpLng, "", newObjID, 0)
            tmpContentStreamID = newObjID
            tmpStr = tmpStmStr
        End If

        tmpBool = PDFwrite_AddResToArray(pdfFileName, tmpContentStreamID, newObjGen, pdfFileName, tmpLng)
        tmpBool = PDFwrite_WriteString(pdfFileName, tmpStr, pdfOpenFileNumber)

        ' Reset for the same reason as the CharProcs ID, so that each Type 3 font needs fresh IDs.
        PDFwrite_Type3encObjID = 0
        Return tmpBool
    End Function

    Public Function PDFwrite_AddRes_ImgBytes_AnyBitDepth(ByVal pdfFileName As String, ByVal imgBitDepth As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgByteStream As System.IO.Stream, ByRef imgByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal newColorSpaceID8bit As String = "", Optional ByVal imgDataIsJPEG As Boolean = False, Optional ByVal maskObjStr As String = "") As Boolean

        ' The whole stream is read from position 0, whatever its current position. imgByteCount is
        ' passed through unchanged and is not taken from the stream length.
        Dim tmpByteArray(CInt(imgByteStream.Length - 1)) As Byte
        imgByteStream.Position = 0
        imgByteStream.Read(tmpByteArray, 0, tmpByteArray.Length)

        Return Me.PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, imgBitDepth, imgWidth, imgHeight, tmpByteArray, imgByteCount, pdfImageID, pdfOpenFileNumber, newColorSpaceID8bit, imgDataIsJPEG, maskObjStr)

    End Function

    ''' <summary>
    ''' Writes an image, optionally reduced by outScaleFactor and stored as either JPEG or lossless
    ''' data, whichever is smaller by the margin below.
    ''' </summary>
    Public Sub PDFwrite_AddRes_ImgBytes_AnyBitDepth_Resample(ByVal pdfFileName As String, ByVal imgBitDepth As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef imgByteArray() As Byte, ByRef imgByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal newColorSpaceID8bit As String = "", Optional ByVal imgDataIsJPEG As Boolean = False, Optional ByVal maskObjStr As String = "", Optional ByVal outScaleFactor As Double = 1.0)
        ' Only downscaling is done. A factor of 1 or more writes the original bytes unchanged.
        If outScaleFactor < 1.0# Then
            Dim tmpBMP As Bitmap = Nothing
            If imgDataIsJPEG Then
                ArrayB_to_Image(imgByteArray, tmpBMP, 0)
            Else
                ' Non-JPEG input is treated as RGB pixel data of imgWidth x imgHeight.
                ArrayRGB_ToImage(imgByteArray, imgWidth, imgHeight, tmpBMP)
            End If

            ' CInt rounds half to even. For example, 1001 * 0.5 = 500.5 gives 500, and 2000 x 1500
            ' at 0.5 gives 1000 x 750.
            Dim tmpOutWidth = CInt(imgWidth * outScaleFactor)
            Dim tmpOutHeight = CInt(imgHeight * outScaleFactor)
            Dim tmpImgResampled As Image = Nothing
            ' The image is resampled to the scaled pixel size at 96 dpi.
            Image_Resample(tmpBMP, tmpImgResampled, tmpOutWidth, tmpOutHeight, 96, 96)

            Dim tmpByteArray() As Byte = {0}
            Dim tmpStrideDirection As Integer
            Image_GetBytes(tmpImgResampled, tmpByteArray, tmpImgResampled.PixelFormat, tmpStrideDirection)
            ' GDI+ rows are padded to a multiple of 4 bytes. For example, a width of 1001 at 24
            ' bits is 3003 bytes, padded to a stride of 3004. The padding is removed so rows are
            ' packed as PDF expects. A negative stride only signals bottom-up order, hence
            ' Math.Abs.
            ImageBytes_RemoveRowPadding(tmpByteArray, System.Drawing.Image.GetPixelFormatSize(tmpImgResampled.PixelFormat), tmpOutWidth, Math.Abs(tmpStrideDirection))

            ' GDI+ stores 24-bit pixels as BGR, and PDF DeviceRGB needs RGB order.
            ArrayB_BGRtoRGB(tmpByteArray)

            Dim tmpOrigLen As Integer = tmpByteArray.Length
            Dim tmpSmallestArr1() As Byte = {0}
            Dim tmpFormat1 As String

            ' The best lossless filter for the raw 24-bit RGB pixels is chosen, giving the size
            ' the JPEG candidate is compared against.
            tmpFormat1 = PDF_GetBestImageCompressionFilter(tmpByteArray, tmpSmallestArr1, tmpOutWidth, tmpOutHeight, 24, False, False)

            Dim myEncoderParameters As New Imaging.EncoderParameters
            Dim myJpgCodec As System.Drawing.Imaging.ImageCodecInfo = Nothing
            Image_GetJpegCodec(18, myEncoderParameters, myJpgCodec)

            'Image.Save(byteStream As Stream, format As ImageCodecInfo, encoderParams As EncoderParameters)'
            Dim tmpStream As System.IO.MemoryStream
            tmpStream = New System.IO.MemoryStream()
            tmpImgResampled.Save(tmpStream, myJpgCodec, myEncoderParameters)
            Dim tmpByteArray_JPEG(CInt(tmpStream.Length - 1)) As Byte
            tmpStream.Position = 0
            tmpStream.Read(tmpByteArray_JPEG, 0, tmpByteArray_JPEG.Length)
            tmpStream.Dispose()
            tmpImgResampled.Dispose()
            If tmpBMP IsNot Nothing Then tmpBMP.Dispose()

            imgDataIsJPEG = True

            Dim tmpSmallestArr2() As Byte = {0}
            Dim tmpFormat2 As String

            tmpFormat2 = PDF_GetBestImageCompressionFilter(tmpByteArray_JPEG, tmpSmallestArr2, tmpOutWidth, tmpOutHeight, 24, True, False)

            ' JPEG is chosen only when it beats the best lossless result by more than 2000 bytes.
            ' For example, lossless 50,000 against JPEG 47,000 picks JPEG (47,000 < 48,000), while
            ' JPEG 48,500 keeps the lossless image.
            If tmpSmallestArr2.Length < tmpSmallestArr1.Length - 2000 Then
                'Choose the Jpeg Image
                PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, imgBitDepth, tmpOutWidth, tmpOutHeight, tmpByteArray_JPEG, tmpByteArray_JPEG.Length, pdfImageID, pdfOpenFileNumber, newColorSpaceID8bit, True, maskObjStr)
            Else
                'Choose the Normal Image
                PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, imgBitDepth, tmpOutWidth, tmpOutHeight, tmpByteArray, tmpByteArray.Length, pdfImageID, pdfOpenFileNumber, newColorSpaceID8bit, False, maskObjStr)
            End If

        Else
            'The image does not need resizing
            PDFwrite_AddRes_ImgBytes_AnyBitDepth(pdfFileName, imgBitDepth, imgWidth, imgHeight, imgByteArray, imgByteCount, pdfImageID, pdfOpenFileNumber, newColorSpaceID8bit, imgDataIsJPEG, maskObjStr)
        End If
    End Sub


End Class
