Partial Friend Class clsPDF
    
    'Variables for PDFWriteFile()
    Private Const PDFwrite_MaxPageContentsCached As Integer = 16
    
    ''' <summary>
    ''' Holds only the most recent character's content and object ID.
    ''' </summary>
    Private PDFwrite_Type3cpIDs_PrevMidStr As String 'For caching
    Private PDFwrite_Type3cpIDs_PrevOID As Integer 'For caching
    
    '============================================================
    '-------------------------------------------------------------
    '           Public Methods
    '-------------------------------------------------------------
    '============================================================
    
    '------------------------------------
    
    'Image Data (AnyBitDepth)
    
    Public Function PDFwrite_AddRes_ImgBytes_AnyBitDepth(ByVal pdfFileName As String, ByVal imgBitDepth As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef imgByteArray() As Byte, ByRef imgByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal newColorSpaceID8bit As String = "", Optional ByVal imgDataIsJPEG As Boolean = False, Optional ByVal maskObjStr As String = "") As Boolean
        'NOTE: any bit depth should have the imgByteArray as device bitmap indexed bytes , i.e. consecutive bytes contain gray scale pixel data or rgb or cmk or indexed color (1 to 8 bits/pix)

        'Get color depth
        Dim sText As String
        Dim pdfColorSpaceNameStr As String = ""
        Dim pdfBitsPerPixelInt As Integer = 8 'Can be 1,2,4,8.
        ' A positive offset means a page stream is open, and resources added now could not be
        ' listed in that page's resource dictionary.
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        ' Any form begun earlier is ended here, so form content cannot continue after a resource
        ' is added.
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        
        ' 16-bit input is declared as 8 bits per component DeviceGray, while the compression step
        ' still receives the original depth. Depths other than 1, 8, 16, 24 and 32 are declared as
        ' RGB.
        Select Case imgBitDepth
        Case 1
            pdfColorSpaceNameStr = ""
            pdfBitsPerPixelInt = 1
        Case 8
            ' An unknown colour space ID fails here, before any object ID is used or anything is
            ' written.
            If (newColorSpaceID8bit) <> "" Then
                Dim objNum As Integer
                Dim objGen As Integer
                Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID8bit, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
                If (pdfResMap.resIdentifier <> "") Then
                    objNum = pdfResMap.resObjID
                    objGen = pdfResMap.resObjGen
                    sText = "/ColorSpace " & objNum & " " & objGen & " R"
                Else
                    Return False
                End If
            Else
                sText = "/ColorSpace/DeviceGray"
            End If
            pdfColorSpaceNameStr = sText
            pdfBitsPerPixelInt = 8
        Case 16
            'Not yet supported by most PDF render engines
            pdfColorSpaceNameStr = "/ColorSpace/DeviceGray"
            pdfBitsPerPixelInt = 8
        Case 24
            'Note: For Greyscale, RGB, and CMYK colorspaces, the PDF Image Resource is a name
            pdfColorSpaceNameStr = "/ColorSpace/DeviceRGB"
            pdfBitsPerPixelInt = 8
        Case 32
            'Note: For Greyscale, RGB, and CMYK colorspaces, the PDF Image Resource is a name
            pdfColorSpaceNameStr = "/ColorSpace/DeviceCMYK"
            pdfBitsPerPixelInt = 8
        Case Else
            'Note: Defaults to 24 bit color
            pdfColorSpaceNameStr = "/ColorSpace/DeviceRGB"
            pdfBitsPerPixelInt = 8
        End Select
        'Get the maskObjRef
        If maskObjStr <> "" Then
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromID(maskObjStr, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            ' When the mask ID is not found, the mask is dropped and the image is written without
            ' one, rather than failing.
            If pdfResMap.resObjID = 0 Then
                pdfResMap = pdfResMap 'breakpoint
                maskObjStr = ""
            Else
                maskObjStr = "/Mask " & pdfResMap.resObjID & " 0 R"
            End If
        End If


        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        ' New objects are always written with generation 0.
        Dim newObjGen As Integer = 0

        'Make sure that this isn't a duplicate resource ID
        '------------------
        '   Variables
        Dim desiredPDFImageID As String
        '------------------
        'Test to see if this resource name is in the pdfImageArray
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False 'pdfImageID is a duplicate resource identifier in the Resources dictionary
        'Assign the original PDFImage ID to the Image Resource ID
        desiredPDFImageID = pdfImageID
        
        'Check to see if a ResArray reference with this name has already been created
        If PDFwrite_IsResourceOriginalNameTaken(desiredPDFImageID) = True Then
            'If there is, then map the pdfImageID to the existing resource object reference
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(desiredPDFImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            ' Aliases the new ID to the object already written under that name. No data is written
            ' and NextID is not advanced.
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, desiredPDFImageID)
            Return True
        End If
        '-----------------------------------
        'Write the object dictionary
        Dim pdfObjStr As String = ""
        Dim pdfFilterName As String = ""
        Dim pdfImagData(0) As Byte
        If imgBitDepth = 1 Then
            pdfFilterName = PDF_GetBestImageCompressionFilter_1bit(imgByteArray, pdfImagData, imgWidth, imgHeight, False)
        Else
            pdfFilterName = PDF_GetBestImageCompressionFilter_GrayOrColor(imgByteArray, pdfImagData, imgWidth, imgHeight, imgBitDepth, imgDataIsJPEG)
        End If

        pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
        "<</Type/XObject/Subtype/Image/BitsPerComponent " & pdfBitsPerPixelInt & "/Width " & imgWidth & "/Height " & imgHeight & "/Length " & pdfImagData.Length
        ' A 1-bit image is written as an image mask. It therefore carries no colour space, which
        ' is why the 1-bit case leaves the colour space string empty.
        If imgBitDepth = 1 Then
            pdfObjStr &= "/ImageMask true"
            ' /Decode[1 0] is added only when the filter text has no /K parameter. A change to the
            ' filter chooser's output text changes which images get inverted.
            If InStr(pdfFilterName, "/K") = 0 Then
                pdfObjStr &= "/Decode[1 0]" 'Makes sure that 1bits are draw, not 0 bits i.e. the printed bits are black, not white.
            End If
        End If
        If InStr(pdfFilterName, "DCTDecode") <> 0 Then
            If newColorSpaceID8bit = "" Then
            End If
        End If
        If maskObjStr <> "" Then
            pdfObjStr = pdfObjStr & maskObjStr
        End If
        ' The colour space and filter strings are appended as they are, so each must be empty or
        ' begin with its own "/" key.
        pdfObjStr = pdfObjStr & pdfColorSpaceNameStr & pdfFilterName & ">>stream" & vbLf

        'Add the new image to the resource array
        Dim pdfImagDataOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 'STARTstream position in file .
        ' Both resource tables are updated before anything is written. Each later call overwrites
        ' result, so the value returned reflects only the final write.
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfImagDataOffset, "/XObject", 0, 0)
        result = PDFwrite_AddImageResToArray(newObjID, newObjGen, pdfImagDataOffset, pdfImageID, desiredPDFImageID)
        'NOTE: Image Resources must be added to the resource array BEFORE the Page Object is created.
        'Write the image object stream header contents to the file
        result = PDFwrite_WriteString(pdfFileName, pdfObjStr, pdfOpenFileNumber, -1)
        'Write the image stream
        result = PDFwrite_WriteBytes(pdfFileName, pdfImagData, pdfOpenFileNumber)
        'Write the image ending
        result = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber, -1)
        '---------------------------------
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function
    
    'Image Data ... 1 bit B&W
    Public Function PDFwrite_AddRes_RasterBytes_1bit(ByVal pdfFileName As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByRef bmpImageBytes() As Byte, ByRef bmpImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0

        'Make sure that this isn't a duplicate resource ID
        '------------------
        '   Variables
        Dim desiredPDFImageID As String
        '------------------
        'Test to see if this resource name is in the pdfImageArray
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False 'pdfImageID is a duplicate resource identifier in the Resources dictionary
        'Assign the original PDFImage ID to the Image Resource ID
        desiredPDFImageID = pdfImageID
        
        'Check to see if a ResArray reference with this name has already been created
        If PDFwrite_IsResourceOriginalNameTaken(desiredPDFImageID) = True Then
            'If there is, then map the pdfImageID to the existing resource object reference
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(desiredPDFImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, desiredPDFImageID)
            Return True
        End If
        '-----------------------------------
        'Write the object dictionary
        Dim pdfObjStr As String
        Dim pdfFilterName As String
        'pdfFilterName can be either "" or "/CCITTFaxDecode" or "/CCITTFaxDecode /K -1" or "/FlateDecode"
        Dim pdfImagData(0) As Byte
        pdfFilterName = PDF_GetBestImageCompressionFilter_1bit(bmpImageBytes, pdfImagData, bmpWidth, bmpHeight, False)
        Dim pdfImagDataOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 'STARTstream position in file .
        ' With no filter, /Decode[1 0] is always written.
        If pdfFilterName = "" Then
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/ImageMask true/BitsPerComponent 1/Width " & bmpWidth & "/Height " & bmpHeight & "/Decode[1 0]" & "/Length " & pdfImagData.Length & ">>stream" & vbLf
        Else
            ' /Decode[1 0] is added with a filter only when the filter text names both FlateDecode
            ' and CCITTFaxDecode. A lone Flate or CCITT filter gets no Decode entry.
            If InStr(1, pdfFilterName, "/FlateDecode") <> 0 AndAlso InStr(1, pdfFilterName, "/CCITTFaxDecode") <> 0 Then
                pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
                "<</Type/XObject/Subtype/Image/ImageMask true/BitsPerComponent 1/Width " & bmpWidth & "/Height " & bmpHeight & "/Decode[1 0]" & pdfFilterName & "/Length " & pdfImagData.Length & ">>stream" & vbLf
            Else
                pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
                "<</Type/XObject/Subtype/Image/ImageMask true/BitsPerComponent 1/Width " & bmpWidth & "/Height " & bmpHeight & pdfFilterName & "/Length " & pdfImagData.Length & ">>stream" & vbLf
            End If
        End If
        
        'Add the new image to the resource array
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfImagDataOffset, "/XObject", 0, 0)
        result = PDFwrite_AddImageResToArray(newObjID, newObjGen, pdfImagDataOffset, pdfImageID, desiredPDFImageID)
        'NOTE: Image Resources must be added to the resource array BEFORE the Page Object is created.
        'Write the image object stream header contents to the file
        result = PDFwrite_WriteString(pdfFileName, pdfObjStr, pdfOpenFileNumber, -1)
        'Write the image stream
        result = PDFwrite_WriteBytes(pdfFileName, pdfImagData, pdfOpenFileNumber)
        'Write the image ending
        result = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber, -1)
        '---------------------------------
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function 'PDFwrite_AddRes_RasterBytes_1bit()
    
    
    '-------------------------------------------------
    'Type 3 Fonts ... These characters are 1 bit/pixel raster bitmaps
    '-------------------------------------------------
    Public Function PDFwrite_AddRes_Type3char_RasterString_1bit(ByVal pdfFileName As String, ByVal fontPtSize As Double, ByVal type3CharVal As Integer, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal charDPIx As Integer, ByVal charDPIy As Integer, ByVal NominalVSize As Double, ByRef bmpImageBytes As String, ByVal bmpCharInc As Double, ByVal bmpCharBLoffset As Double, ByVal bmpCharAspace As Double, ByVal bmpCharAscender As Double, ByVal bmpCharDescender As Double, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal substituteWithCharVal As Integer = -1) As Boolean
        'If substituteWithCharVal is specified, the others can all be zero.
        If substituteWithCharVal <> -1 Then 'No charBitmap is being passed.
            PDFwrite_Type3cpIDs(type3CharVal) = PDFwrite_Type3cpIDs(substituteWithCharVal)
            'Reuse the character bitmap already written to the file
            Return True
        End If
        Dim dpiScaleX As Double 'PDF coordinate units per pixel in X ... the number of points in an inch (72) divided by the pixels per inch
        Dim dpiScaleY As Double 'PDF coordinate units per pixel in Y ... the number of points in an inch (72) divided by the pixels per inch
        Dim t3ScaleX As Double = 1
        ' A zero horizontal DPI selects a fixed scale of 0.12 units per pixel on both axes. In
        ' that case charDPIy and NominalVSize have no effect on the result.
        If charDPIx = 0 Then
            charDPIx = 72
            charDPIy = 72
            dpiScaleX = 72 / charDPIx
            dpiScaleY = 72 / charDPIy
            Dim iLineWidthInTwips As Integer = 600
            t3ScaleX = NominalVSize * iLineWidthInTwips / 72000
            t3ScaleX = 0.001 * (iLineWidthInTwips / 72) * NominalVSize * (iLineWidthInTwips / 72)
            t3ScaleX = 0.12
            dpiScaleX = t3ScaleX
            dpiScaleY = t3ScaleX
        Else
            ' For example, 300 DPI gives 72 / 300 = 0.24 units per pixel. charDPIy must be
            ' non-zero here, because it is only replaced when charDPIx is zero.
            dpiScaleX = 72 / charDPIx
            dpiScaleY = 72 / charDPIy
        End If
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0
        ' The ID is stored before the cache check. On a cache hit it is overwritten, and NextID is
        ' not advanced, so newObjID stays free for the next call.
        PDFwrite_Type3cpIDs(type3CharVal) = newObjID
        ' A zero width or height becomes 1x1, so a character with no bit data still produces a
        ' one-byte mask.
        If (bmpWidth = 0) Or (bmpHeight = 0) Then 'This char has no bit data
            bmpWidth = 1
            bmpHeight = 1
        End If
        ' For a blank character the bitmap is filled with zero bytes, so nothing is painted but
        ' the glyph still occupies its box.
        If bmpImageBytes = "" Then 'This char has no bit data so take up bmpWidth x bmpHeight space with nothing
            Dim byteCount As Integer = bmpWidth
            ' Each row is padded to a whole byte. For example, width 13 pads to 16, giving 2 bytes
            ' per row, and height 10 gives 20 bytes in total.
            If byteCount Mod 8 <> 0 Then byteCount += (8 - byteCount Mod 8) 'Pad to byte boundary
            byteCount = CInt(byteCount / 8) 'convert to bytes
            byteCount = byteCount * bmpHeight 'convert to total
            Dim zeroStr As New String(ChrW(0), byteCount) 'byteCount worth of clear bits
            bmpImageBytes = zeroStr
        End If
        'Adjust to offset from baseline
        Dim nominalVsizeInPDFunits As Double = bmpCharBLoffset - bmpHeight
        Dim imgBytesB(0) As Byte
        Dim filterName As String = ""
        Dim imgBytesCompressed(0) As Byte
        Call ArrayB_FromString(bmpImageBytes, imgBytesB, 0)
        filterName = PDF_GetBestImageCompressionFilter_1bit(imgBytesB, imgBytesCompressed, bmpWidth, bmpHeight, True)
        Dim dataStream As String = ArrayB_GetString(imgBytesCompressed, 0, imgBytesCompressed.Length)
        ' d1 operands are width-x, 0, then the bounding box llx lly urx ury. The bitmap is an
        ' image mask (/IM true) because a d1 glyph may not set its own colour, so it paints in the
        ' text's fill colour.
        Dim midStr As String = _
        PDF_FormatNumber(bmpCharInc * dpiScaleX) & " 0 " & PDF_FormatNumber(bmpCharAspace * dpiScaleX) & " " & _
        PDF_FormatNumber((nominalVsizeInPDFunits) * dpiScaleY) & " " & _
        PDF_FormatNumber(bmpWidth * 1.0#) & " " & PDF_FormatNumber(bmpHeight + (nominalVsizeInPDFunits * 1.0#)) & " d1" & vbLf & _
        PDF_FormatNumber(bmpWidth * dpiScaleX) & " 0 0 " & _
        PDF_FormatNumber(bmpHeight * dpiScaleY) & " " & _
        PDF_FormatNumber(bmpCharAspace * dpiScaleX) & " " & _
        PDF_FormatNumber(nominalVsizeInPDFunits * dpiScaleY) & " cm" & vbLf & _
        "BI" & vbLf & "/IM true/W " & bmpWidth & "/H " & bmpHeight & "/BPC 1" & filterName & " ID" & vbLf & dataStream & "EI" & vbLf
        'Cache this in case we get the same char again
        If midStr = PDFwrite_Type3cpIDs_PrevMidStr Then
            PDFwrite_Type3cpIDs(type3CharVal) = PDFwrite_Type3cpIDs_PrevOID
            Return True
        End If
        PDFwrite_Type3cpIDs_PrevMidStr = midStr
        PDFwrite_Type3cpIDs_PrevOID = newObjID
        'Write the object dictionary
        Dim newObjHdrStr As String = newObjID & " " & newObjGen & " obj" & vbLf & "<</Length " & midStr.Length & ">>stream" & vbLf
        Dim newObjEndStr As String = vbLf & "endstream" & vbLf & "endobj" & vbLf
        'Compress the content stream
        Dim contentStreamLen As Integer = midStr.Length
        Dim sText As String = ""
        ' The /Length below is taken from the compressed text, so the header must be built after
        ' this call.
        Dim contentFilter As String = PDF_GetBestDataCompressionFilter_String(midStr, sText, 0, False)
        midStr = sText
        'Recreate the newObjHdrStr with any compression filter and the final /Length value)
        newObjHdrStr = newObjID & " " & newObjGen & " obj" & vbLf & "<</Length " & midStr.Length & contentFilter & ">>stream" & vbLf

        'Add the new image to the resource array
        Dim pdfObjOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        ' Registered with an empty resource type and not added to the image name table, unlike the
        ' image functions.
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfObjOffset, "", 0, 0)
        'Write the image stream to the pdf file
        result = PDFwrite_WriteString(pdfFileName, newObjHdrStr & midStr & newObjEndStr, pdfOpenFileNumber, -1)
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function 'PDFwrite_AddRes_Type3char_RasterString_1bit()

    
    ''' <summary>
    ''' Writes only the image object header. The caller then writes the raw 1-bit rows, the
    ''' endstream/endobj ending and the length object numbered newObjID + 1.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Raster1bit(ByVal pdfFileName As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal pdfImageID As String, ByVal dataIsDeflated As Boolean, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0

        'Make sure that this isn't a duplicate resource ID
        '------------------
        '   Variables
        Dim desiredPDFImageID As String
        '------------------
        'Test to see if this resource name is in the pdfImageArray
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False 'pdfImageID is a duplicate resource identifier in the Resources dictionary
        'Assign the original PDFImage ID to the Image Resource ID
        desiredPDFImageID = pdfImageID
        
        'Check to see if a ResArray reference with this name has already been created
        If PDFwrite_IsResourceOriginalNameTaken(desiredPDFImageID) = True Then
            'If there is, then map the pdfImageID to the existing resource object reference
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(desiredPDFImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, desiredPDFImageID)
            Return True
        End If
        '-----------------------------------
        'Write the object dictionary
        Dim pdfObjStr As String
        ' FlateDecode is declared only. The caller's bytes must already be deflated when this is
        ' True.
        If dataIsDeflated Then
            ' The /Length is a reference to object newObjID + 1, the next ID handed out, so the
            ' next object written must be this stream's length object. No other resource may be
            ' added before it is written.
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/ImageMask true/BitsPerComponent 1/Width " & bmpWidth & "/Height " & bmpHeight & "/Filter/FlateDecode/Decode[1 0]/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        Else
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/ImageMask true/BitsPerComponent 1/Width " & bmpWidth & "/Height " & bmpHeight & "/Decode[1 0]/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        End If
        
        'Add the new image to the resource array
        Dim pdfImagDataOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 'STARTstream position in file .
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfImagDataOffset, "/XObject", 0, 0)
        result = PDFwrite_AddImageResToArray(newObjID, newObjGen, pdfImagDataOffset, pdfImageID, desiredPDFImageID)
        'NOTE: Image Resources must be added to the resource array BEFORE the Page Object is created.
        'Write the image object stream header contents to the file
        result = PDFwrite_WriteString(pdfFileName, pdfObjStr, pdfOpenFileNumber, -1)
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function

    ''' <summary>
    ''' Writes only the header, like the 1-bit variant. The caller supplies the RGB bytes (already
    ''' deflated if dataIsDeflated), the stream ending and the length object newObjID + 1.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Raster24bit(ByVal pdfFileName As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal pdfImageID As String, ByVal dataIsDeflated As Boolean, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal transColorRGB As Integer = -1, Optional ByVal maskObjStr As String = "") As Boolean
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If

        'Get the color depth
        Dim colorSpaceNameStr As String = "/ColorSpace/DeviceRGB"
        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0

        'Make sure that this isn't a duplicate resource ID
        '------------------
        '   Variables
        Dim desiredPDFImageID As String
        '------------------
        'Test to see if this resource name is in the pdfImageArray
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False 'pdfImageID is a duplicate resource identifier in the Resources dictionary
        'Assign the original PDFImage ID to the Image Resource ID
        desiredPDFImageID = pdfImageID
        Dim filterArr(0) As String
        Dim paramArr(0) As String
        
        'Check to see if a ResArray reference with this name has already been created
        If PDFwrite_IsResourceOriginalNameTaken(desiredPDFImageID) = True Then
            'If there is, then map the pdfImageID to the existing resource object reference
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(desiredPDFImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArrayEX(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, desiredPDFImageID, filterArr, paramArr, 1)
            Return True
        End If
        '-----------------------------------
        If maskObjStr <> "" Then
            Dim pdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromID(maskObjStr, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            ' When the mask ID is not found, the mask is dropped. In that case transColorRGB is
            ' not used either, because the colour key is only considered when no mask ID is given.
            If pdfResMap.resObjID = 0 Then
                pdfResMap = pdfResMap 'breakpoint
                maskObjStr = ""
            Else
                maskObjStr = "/Mask " & pdfResMap.resObjID & " 0 R"
            End If
        Else
            ' A colour-key mask with equal minimum and maximum per component, so only that exact
            ' colour becomes transparent. For example, white gives [255 255 255 255 255 255].
            If transColorRGB <> -1 Then
                Dim R, G, B As Integer
                PDF_Color_Long_2_RGB(transColorRGB, R, G, B)
                maskObjStr = "/Mask" & "[" & R & " " & G & " " & B & " " & R & " " & G & " " & B & "]"
            End If
        End If
        'Write the object dictionary
        Dim pdfObjStr As String
        If dataIsDeflated Then
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/BitsPerComponent 8" & colorSpaceNameStr & "/Filter/FlateDecode/Width " & bmpWidth & "/Height " & bmpHeight & maskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        Else
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/BitsPerComponent 8" & colorSpaceNameStr & "/Width " & bmpWidth & "/Height " & bmpHeight & maskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        End If
        
        'Add the new image to the resource array
        Dim pdfImagDataOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 'STARTstream position in file .
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfImagDataOffset, "/XObject", 0, 0)
        result = PDFwrite_AddImageResToArrayEX(newObjID, newObjGen, pdfImagDataOffset, pdfImageID, desiredPDFImageID, filterArr, paramArr, 1)
        'NOTE: Image Resources must be added to the resource array BEFORE the Page Object is created.
        'Write the image object stream header contents to the file
        result = PDFwrite_WriteString(pdfFileName, pdfObjStr, pdfOpenFileNumber, -1)
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function
    
    ''' <summary>
    ''' Writes only the header. The caller supplies 8-bit samples matching the chosen colour space,
    ''' the stream ending and the length object newObjID + 1.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Raster8bit(ByVal pdfFileName As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal newColorSpaceID As String, ByVal pdfImageID As String, ByVal dataIsDeflated As Boolean, Optional ByVal pdfOpenFileNumber As Long = -1, Optional ByVal maskObjStr As String = "") As Boolean
        'This Function is not used for 1bit/pixel images (monochrome), and not used to embed a raw JPEG, since those require edits before writing to the file.
        If (PDFwrite_PageStreamStartOffset > 0) Then
            'PRIOR to creating a Page Object, Image Resources have to be added to the Resource Array by PDFwrite_AddRes_xxx().
            'AFTER adding image resources, when the page is created, PDFwrite_WritePageObject() puts all the image resource dictionary references
            '          (pdfResourceIDMap()) into the newly created PageStream.
            Return False 'If a Page Object has been created, the resource cannot be added
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If

        'Get color depth
        Dim pdfResMap As pdfResourceIDMap
        Dim objNum As Integer
        Dim objGen As Integer
        Dim colorSpaceNameStr As String
        ' An empty ID means DeviceGray. A named ID must already be in the colour space table,
        ' otherwise the call fails before any object ID is used.
        If (newColorSpaceID) <> "" Then
            pdfResMap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            ' An empty resIdentifier means the lookup found no entry.
            If (pdfResMap.resIdentifier <> "") Then
                objNum = pdfResMap.resObjID
                objGen = pdfResMap.resObjGen
                colorSpaceNameStr = "/ColorSpace " & objNum & " " & objGen & " R"
            Else
                Return False
            End If
        Else
            colorSpaceNameStr = "/ColorSpace/DeviceGray"
        End If
        'Get the next availible object ID for a this image resource
        Dim newObjID As Integer = PDFwrite_NextID
        Dim newObjGen As Integer = 0

        'Make sure that this isn't a duplicate resource ID
        '------------------
        '   Variables
        Dim desiredPDFImageID As String
        '------------------
        'Test to see if this resource name is in the pdfImageArray
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False 'pdfImageID is a duplicate resource identifier in the Resources dictionary
        'Assign the original PDFImage ID to the Image Resource ID
        desiredPDFImageID = pdfImageID
        Dim filterArr(0) As String
        Dim paramArr(0) As String
        
        'Check to see if a ResArray reference with this name has already been created
        If PDFwrite_IsResourceOriginalNameTaken(desiredPDFImageID) = True Then
            'If there is, then map the pdfImageID to the existing resource object reference
            Dim tpdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(desiredPDFImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArrayEX(tpdfResMap.resObjID, tpdfResMap.resObjGen, tpdfResMap.resObjOffset, pdfImageID, desiredPDFImageID, filterArr, paramArr, 1)
            Return True
        End If
        '-----------------------------------
        If maskObjStr <> "" Then
            Dim tpdfResMap As pdfResourceIDMap = PDFwrite_GetResourceIDMapFromID(maskObjStr, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            If tpdfResMap.resObjID = 0 Then
                tpdfResMap = tpdfResMap 'breakpoint
                maskObjStr = ""
            Else
                maskObjStr = "/Mask " & tpdfResMap.resObjID & " 0 R"
            End If
        End If
        'Write the object dictionary
        Dim pdfObjStr As String
        If dataIsDeflated Then
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/BitsPerComponent 8" & colorSpaceNameStr & "/Filter/FlateDecode/Width " & bmpWidth & "/Height " & bmpHeight & maskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        Else
            pdfObjStr = newObjID & " " & newObjGen & " obj" & vbLf & _
            "<</Type/XObject/Subtype/Image/BitsPerComponent 8" & colorSpaceNameStr & "/Width " & bmpWidth & "/Height " & bmpHeight & maskObjStr & "/Length " & newObjID + 1 & " 0 R>>stream" & vbLf
        End If
        
        'Add the new image to the resource array
        Dim pdfImagDataOffset As Long = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 'STARTstream position in file .
        Dim result As Boolean = PDFwrite_AddResToArray(pdfFileName, newObjID, newObjGen, pdfFileName, pdfImagDataOffset, "/XObject", 0, 0)
        result = PDFwrite_AddImageResToArrayEX(newObjID, newObjGen, pdfImagDataOffset, pdfImageID, desiredPDFImageID, filterArr, paramArr, 1)
        'NOTE: Image Resources must be added to the resource array BEFORE the Page Object is created.
        'Write the image object stream header contents to the file
        result = PDFwrite_WriteString(pdfFileName, pdfObjStr, pdfOpenFileNumber, -1)
        'increment the next object ID number
        PDFwrite_NextID += 1
        Return result
    End Function
    
    
    Public Function PDFwrite_AddPageObject_BeginImageData_Raster1bit(ByVal pdfFileName As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal imgXpos As Double, ByVal imgYpos As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRed As Integer, ByVal imgGreen As Integer, ByVal imgBlue As Integer, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        ' This is the opposite of the resource functions: inline images are written into an open
        ' page stream, so one must exist.
        If (PDFwrite_PageStreamStartOffset < 1) Then
            Return False 'A Page Object has NOT been created
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        'Add the pageObject code to the page stream to mark the beginning of the embed data stream
        Dim rgbFGStr As String = ""
        Dim rgbBGStr As String = ""
        ' Colour is set only when a component is non-zero. For pure black, the fill colour already
        ' in effect is used.
        If (imgRed Or imgGreen Or imgBlue) <> 0 Then
            rgbFGStr = PDF_FormatNumber(imgRed / 255) & " " & PDF_FormatNumber(imgGreen / 255) & " " & PDF_FormatNumber(imgBlue / 255) & " rg" & vbLf
            rgbBGStr = "0 0 0 rg" & vbLf
        End If
        ' imgYpos is the top edge. For example, top 700 with height 100 puts the image's
        ' lower-left corner at 600.
        Dim imgYposPDF As Double = imgYpos - imgDrawHeight
        ' Translates, then scales the unit square to imgDrawWidth by imgDrawHeight. The inline
        ' header names no filter, so the caller must write raw rows padded to whole bytes, for
        ' example width 13 giving 2 bytes per row.
        Dim PageObjStr As String = "q" & vbLf & _
        "1 0 0 1 " & PDF_FormatNumber(imgXpos) & " " & PDF_FormatNumber(imgYposPDF) & " cm" & vbLf & _
        PDF_FormatNumber(imgDrawWidth) & " 0 0 " & PDF_FormatNumber(imgDrawHeight) & " 0 0 cm" & vbLf & _
        rgbFGStr & "BI" & vbLf & "/IM true/W " & rasterWidth & "/H " & rasterHeight & "/BPC 1" & vbLf & "/D[1 0] ID" & vbLf
        Return PDFwrite_WriteString(pdfFileName, PageObjStr, pdfOpenFileNumber, -1)
    End Function 'PDFwrite_AddPageObject_BeginImageData_Raster1bit
    
    ''' <summary>
    ''' Must follow PDFwrite_AddPageObject_BeginImageData_Raster1bit and its data. It closes the
    ''' inline image and the q saved by that call.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_EndImageData(ByVal pdfFileName As String, Optional ByVal pdfOpenFileNumber As Long = -1) As Boolean
        'This Function is not used for 8 bit/pixel JPEGs - they require edits before writing to the file.
        If (PDFwrite_PageStreamStartOffset < 1) Then
            Return False 'A Page Object has NOT been created
        End If
        If (PDFwrite_FormStreamStartOffset > 0) Then 'PRIOR to creating a Page Object, Image Resources, Fonts, ExtGState, Shading, Etc. have to be added to the Resource Array by the PDFwrite_AddRes_xxx() functions.
            Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber) 'Closes the form and ends the form object stream caching mode begun with PDFwrite_AddRes_BeginFormXObject().
        End If
        'Add the ending to the page stream to close the embed data stream
        Const EMStr As String = vbLf & "EI" & vbLf & "0 0 0 rg" & vbLf & "Q" & vbLf
        Return PDFwrite_WriteString(pdfFileName, EMStr, pdfOpenFileNumber, -1)
    End Function
    
End Class
