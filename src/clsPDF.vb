Option Strict Off
Option Explicit On

Partial Friend Class clsPDF

    ''' <summary>
    ''' Each resource array is paired with the count declared after it, and lookups pass both
    ''' together.
    ''' </summary>
    Private PDFwrite_FontResArray() As pdfResourceIDMap
    Private PDFwrite_FontResCount As Integer
    Private PDFwrite_ImageResArray() As pdfResourceIDMap
    Private PDFwrite_ImageResCount As Integer
    Private PDFwrite_PatternResArray() As pdfResourceIDMap
    Private PDFwrite_PatternResCount As Integer
    Private PDFwrite_CSpaceResArray() As pdfResourceIDMap
    Private PDFwrite_CSpaceResCount As Integer
    Private PDFwrite_GStateResArray() As pdfResourceIDMap
    Private PDFwrite_GStateResCount As Integer

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildCharProcsString(ByVal objID As Integer, ByVal objGen As Integer, ByRef cpObjIDs() As Integer, ByVal fontFirstCharVal As Integer, ByVal fontLastCharVal As Integer, ByVal fontDefaultCharVal As Integer) As String
        '  Returns a String representing a CharProcs object definition
        ' Format:   <</chnn nnnn 0 R/chnn nnnn 0 R/chnn nnnn 0 R ... >>
        '    Where chnn is "/ch" & [two hex digits 00 to FF]
        '      and each chnn has a letter shape resource.
        '      and the Font Encoding object defines the text-char to /chnn mapping
        ' Example:   <</ch5A 8176 0 R/ch5B 8177 0 R/ch5C 8178 0 R/ch5D 8179 0 R/ch5E 8180 0 R/ch5F 8181 0 R >>
        ' Arguments:
        '       cpObjIDs  -- array of Object IDs for each character of the font.
        '                        Element value of "0" indicates character is unused.
        ' Returns: the String containing the object definition.
        '-------------------------------------------------------------------------------

        Dim index As Integer
        Dim sOutput As New System.Text.StringBuilder ' output String
        Dim cpCharPrefix As String

        ' write the start of the CharProcs object
        sOutput.Append(objID & " " & objGen & " obj" & vbLf & "<<")    ' begin the object
        ' This loop runs from fontFirstCharVal to fontLastCharVal inclusive.
        For index = fontFirstCharVal To fontLastCharVal
            ' cpObjIDs is indexed directly by character code, so it must cover fontFirstCharVal to
            ' fontLastCharVal. A zero entry writes no name. Every reference uses generation 0.
            If (cpObjIDs(index) <> 0) Then

                ' output the charProc reference and ID
                If (index < 16) Then
                    ' Codes below 16 get a leading "0", so every name has two hex digits. For
                    ' example, 10 gives /0A and 200 gives /C8.
                    cpCharPrefix = "/0" & Hex(index)
                Else
                    cpCharPrefix = "/" & Hex(index)
                End If
                sOutput.Append(cpCharPrefix & " " & cpObjIDs(index) & " 0 R")
            Else
                ' no character for this encoding value.
            End If
        Next index
        sOutput = sOutput.Append(">>" & vbLf & "endobj" & vbLf) ' end the object

        PDF_BuildCharProcsString = sOutput.ToString ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildType3EncodingString( _
                        ByVal objID As Integer, ByVal objGen As Integer, _
                        ByRef cpObjIDs() As Integer, _
                        ByVal cpObjID As Integer, _
                        ByVal fontFirstCharVal As Integer, _
                        ByVal fontLastCharVal As Integer, _
                        Optional ByVal fontSpaceCharVal As Integer = Asc(" ") _
                        ) As String
        'Returns a String for a Font Type3 Encoding object definition

        ' The CharProcs object format for each of the object:        <</chA1/ch 8176 0 R/chA2/ch 8177 0 R... >>
        ' The corresponding Font Type3 encoding object:             <</Type/Encoding/Differences[32 0 R/chA1 8176 0 R/chA2 8177 0 R...]>>
        ' Where there are 256 chnnn entries, one per character code.

        ' Font Encoding definition format:
        '      <</Type/Encoding/Differences[32 R/<charname> 4521 0 R/<charname> 4522 0 R ... ]>>
        '    Where <charname> is a valid character name (dependent upon font type and character code value).
        '      and the CharProc objects are one for each charname.

        ' Arguments:
        '       cpObjIDs  -- array of Object IDs for each character of the font.
        '       cpObjID -- object ID for the first CharProc object

        Dim lCount As Integer
        Dim index As Integer
        Dim sOutput As New System.Text.StringBuilder ' output String
        Dim encObjPrefix As String
        Dim encObjSuffix As String

        Dim cpCharPrefix As String

        ' write the start of the encoding object
        encObjPrefix = objID & " " & objGen & " obj" & vbLf     ' begin the object
        encObjSuffix = "endobj" & vbLf              ' end the object

        ' The Differences array starts at code fontFirstCharVal. Each following name is assigned
        ' to the next consecutive code.
        sOutput.Append("<</Type/Encoding/Differences[" & fontFirstCharVal & " ") ' default is Not set dictionary, Postscript Differences array starting at offset fontFirstCharVal
        index = 0
        For lCount = fontFirstCharVal To fontLastCharVal
            If (cpObjIDs(index) <> 0) Then


                ' output the charProc reference and ID
                If (lCount < 16) Then
                    ' Codes below 16 get a leading "0" so the names match those written by
                    ' PDF_BuildCharProcsString; 5 gives /05.
                    cpCharPrefix = "/0" & Hex(lCount)
                Else
                    cpCharPrefix = "/" & Hex(lCount)
                End If
                ' Both branches append the same two-hex-digit name. The Differences array
                ' therefore lists one name for every code from fontFirstCharVal to
                ' fontLastCharVal, whether used or not.
                sOutput.Append(cpCharPrefix)
                index = index + 1 ' next CharProc ID
            Else
                ' Text character is unused by this font, so do nothing

                ' continue ALL the character GlyphID values.
                If (lCount < 16) Then
                    cpCharPrefix = "/0" & Hex(lCount)
                Else
                    cpCharPrefix = "/" & Hex(lCount)
                End If
                sOutput.Append(cpCharPrefix)
            End If
        Next lCount
        sOutput.Append("]" & vbLf & ">>" & vbLf) ' end the object

        ' The header and "endobj" are added around the dictionary text only at this point.
        PDF_BuildType3EncodingString = encObjPrefix & sOutput.ToString & encObjSuffix ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDFwrite_ConvertObjectToObjStm(ByVal newObjStmID As Integer, _
                            ByVal objID As Integer, ByVal objString As String, Optional ByVal dataCompressionWidth As Integer = 0 _
                            ) As String
        ' assumes that the first line of the object is "objID 0 obj"
        ' (Actually no longer true.)
        ' Converts the general object text in objString into either
        ' an ObjStm or general Object Number within an ObjStm()
        ' Returns the entire output text.

        Dim objHdrLine As String
        Dim objIDHdr As String
        objIDHdr = objID & " " & 0 & " obj"
        '  if the first line is already formatted by a starting PDF comment, then
        If (objString.StartsWith(objIDHdr)) Then
            ' When objString already starts with "objID 0 obj", the header and the one character
            ' after it are dropped. For objID 12 the header is 8 characters, so Mid starts at 10
            ' and skips 9.
            objString = Mid(objString, Len(objIDHdr) + 1 + 1) ' assumes newline char is one char longer than vbLf.
        End If

        '  if trailing text has "endobj\nendobj...", then gobble one of them. (Drop one.  Should not happen.)
        Dim trailingEndobj As Integer
        ' Only the last 10 characters are searched for "endobj". If it is found, everything from
        ' that "endobj" onward is cut off. For a 100-character string with a match at position 5
        ' of the tail, 100 - 10 + 5 - 1 = 94 characters are kept.
        trailingEndobj = InStrRev(Right(objString, 10), "endobj", , CompareMethod.Binary)
        If (trailingEndobj > 0) Then
            objString = Left(objString, Len(objString) - 10 + trailingEndobj - 1)
            objString = objString
        End If

        ' An object stream begins with "objectNumber offset" pairs. This header declares one
        ' object, objID, at offset 0 from /First.
        objHdrLine = objID & " " & 0 & vbLf
        Dim objHdrLen As Integer
        objHdrLen = Len(objHdrLine)
        objString = objHdrLine & objString


        Dim dataStr As String = ""
        Dim compFilter As String
        compFilter = PDF_GetBestDataCompressionFilter_String(objString, dataStr, dataCompressionWidth, False)

        Dim objContentsPrefix As String ' text preceeding the Data Stream text
        ' /First is the header length measured before compression, since it is an offset into the
        ' decoded data. For objID 12 the header "12 0" plus LF gives /First 5. /Length is the
        ' compressed length of dataStr, and /N is 1 because exactly one object is packed.
        objContentsPrefix = newObjStmID & " " & 0 & " obj" & vbLf & "<<" & compFilter & "/First " & objHdrLen & "/Length " & dataStr.Length & "/N 1/Type/ObjStm>>stream" & vbLf

        Dim objContentsSuffix As String  ' text after the Data Stream 
        objContentsSuffix = vbLf & "endstream" & vbLf & "endobj" & vbLf
        ' The returned text defines the object stream newObjStmID. The original objID now lives
        ' inside it.
        PDFwrite_ConvertObjectToObjStm = objContentsPrefix & dataStr & objContentsSuffix
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildFontString_Type3(ByVal objID As Integer, ByVal objGen As Integer, _
                        ByVal fontPtSize As Double, ByVal fontFirstChar As Integer, _
                        ByVal fontLastChar As Integer, _
                        ByRef fontCharWidths() As Integer, _
                        ByRef fontCharIsValid() As Boolean, _
                        ByVal fontCharProcsObjID As Integer, _
                        ByVal fontCharProcsObjGen As Integer, _
                        ByVal fontEncodingObjID As Integer, _
                        ByVal fontEncodingObjGen As Integer, _
                        ByVal fontDPIx As Integer, _
                        ByVal fontDPIy As Integer, _
                        ByVal fontMaxWidth As Double, ByVal fontMaxHeight As Double, ByVal fontMaxDescender As Double, _
                        Optional ByVal fontToUnicodeObjID As Integer = -1, _
                        Optional ByVal fontName As String = "" _
                        ) As String
        ' Returns a String representing all of a Type 3 Font object
        ' Example: <</Type/Font/Subtype/Type3/FirstChar 114/LastChar 114/Widths[520]/ToUnicode 4437 0 R ... >>
        '                  fontDPIx and fontDPIy must be defined (1 or higher)

        ' fontFirstChar and fontLastChar define the first and last char codes in the arrays that are defined (and can be used)
        ' fontCharWidths() contains a width value (in EMs) for each character code
        '                    from fontFirstChar to fontLastChar.
        ' fontMaxDescender  is the maximum value.  fontMaxWidth a maximum value of the character widths.

        If (fontDPIx = Nothing) Then fontDPIx = 72 ' assume 72 pixels per inch if no value.
        If (fontDPIy = Nothing) Then fontDPIy = 72

        Dim inch_per_dpi_x As Double
        Dim inch_per_dpi_y As Double
        inch_per_dpi_x = 72 / fontDPIx
        inch_per_dpi_y = 72 / fontDPIy
        ' The FontMatrix scales both axes by 1/fontPtSize; for a 12 pt font that is 0.0833.
        inch_per_dpi_x = 1 / fontPtSize
        inch_per_dpi_y = 1 / fontPtSize

        Dim fontMaxMyDescender As Double
        ' Pixel measures are converted to points by multiplying by 72/DPI. A 10-pixel descender at
        ' 144 DPI becomes 5.
        fontMaxMyDescender = fontMaxDescender * 72 / fontDPIy
        Dim fontMaxMyWidth As Double
        fontMaxMyWidth = fontMaxWidth * 72 / fontDPIx
        Dim fontMaxMyHeight As Double
        fontMaxMyHeight = fontMaxHeight * 72 / fontDPIy

        Dim sFontString As New System.Text.StringBuilder
        Dim charIndex As Integer

        Dim fontNameRef As String
        fontNameRef = ""
        If (fontName <> "") Then
            ' A name given without a leading slash gets one, so "F1" and "/F1" both produce /Name
            ' /F1.
            If (fontName.StartsWith("/") = False) Then
                fontName = "/" & fontName
            End If
            fontNameRef = "/Name " & fontName
        End If


        Dim toUnicodeString As String
        toUnicodeString = ""
        ' The default of -1, like any value below 1, leaves /ToUnicode out.
        If (fontToUnicodeObjID > 0) Then
            toUnicodeString = "/ToUnicode " & fontToUnicodeObjID & " 0 R"
        End If
        ' The FontBBox runs from -descender to height minus that offset. With a 5-point descender
        ' and a 30-point height, the box is [0 -5 width 25]. The /ToUnicode and /Name entries
        ' appear only when they were set above.
        sFontString.Append(objID & " " & objGen & " obj" & vbLf & "<</Type/Font/Subtype/Type3/FontBBox[0 " & PDF_FormatNumber(-fontMaxMyDescender) & " " & PDF_FormatNumber(fontMaxMyWidth) & " " & PDF_FormatNumber(fontMaxMyHeight - fontMaxMyDescender) & "]" & vbLf & "/FontMatrix[" & PDF_FormatNumber(inch_per_dpi_x) & " 0 0 " & PDF_FormatNumber(inch_per_dpi_y) & " 0 0]" & vbLf & "/FirstChar " & fontFirstChar & "/LastChar " & fontLastChar & "/Encoding " & fontEncodingObjID & " " & fontEncodingObjGen & " R" & vbLf & "/CharProcs " & fontCharProcsObjID & " " & fontCharProcsObjGen & " R" & vbLf & toUnicodeString & fontNameRef & vbLf & "/Widths[")

        For charIndex = fontFirstChar To fontLastChar ' index char values correspond to character code values.
            ' fontCharWidths is indexed by character code, so it must extend to fontLastChar. A
            ' width of 50 pixels at 144 DPI is written as 25.
            sFontString.Append(PDF_FormatNumber((fontCharWidths(charIndex - 0) * 72) / fontDPIx) & vbLf)

        Next charIndex
        sFontString.Append("]" & vbLf & ">>" & vbLf & "endobj" & vbLf)

        PDF_BuildFontString_Type3 = sFontString.ToString
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildFontString_Type1(ByVal objID As Integer, ByVal objGen As Integer, ByVal pdfBaseFontName As String) As String
        ' Returns a String representing a (standard, not embedded) Type 1 Font object
        ' Example: 12 0 obj
        '          <</Type/Font/Subtype/Type1/BaseFont/Helvetica/Encoding/WinAnsiEncoding>>
        '          endobj

        If Left(pdfBaseFontName, 1) = "/" Then pdfBaseFontName = Mid(pdfBaseFontName, 2)

        Return PDF_BuildValueResourceString(objID, objGen, "<</Type/Font/Subtype/Type1/BaseFont/" & pdfBaseFontName & "/Encoding/WinAnsiEncoding>>")
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildFontString_TrueType(ByVal objID As Integer, ByVal objGen As Integer, ByVal ttfPSname As String, _
                        ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer, _
                        ByRef fontCharWidths() As Integer, _
                        ByVal fontDescriptorObjID As Integer, ByVal fontDescriptorObjGen As Integer) As String
        ' Returns a String representing a TrueType Font object
        ' Example: 14 0 obj
        '          <</Type/Font/Subtype/TrueType/BaseFont/Arial-BoldMT/FirstChar 32/LastChar 126
        '          /Widths[278 333 ...]
        '          /FontDescriptor 13 0 R/Encoding/WinAnsiEncoding>>
        '          endobj
        ' fontCharWidths() is indexed by character code (fontFirstChar to fontLastChar), widths in 1/1000 em.

        If Left(ttfPSname, 1) = "/" Then ttfPSname = Mid(ttfPSname, 2)

        Dim sFontString As New System.Text.StringBuilder
        Dim charIndex As Integer

        sFontString.Append(objID & " " & objGen & " obj" & vbLf & "<</Type/Font/Subtype/TrueType/BaseFont/" & ttfPSname & "/FirstChar " & fontFirstChar & "/LastChar " & fontLastChar & vbLf & "/Widths[")
        For charIndex = fontFirstChar To fontLastChar
            sFontString.Append(fontCharWidths(charIndex) & " ")
        Next charIndex
        sFontString.Append("]" & vbLf & "/FontDescriptor " & fontDescriptorObjID & " " & fontDescriptorObjGen & " R/Encoding/WinAnsiEncoding>>" & vbLf & "endobj" & vbLf)

        PDF_BuildFontString_TrueType = sFontString.ToString
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildFontDescriptorString(ByVal objID As Integer, ByVal objGen As Integer, ByVal ttfPSname As String, _
                        ByVal ttfBBoxX As Integer, ByVal ttfBBoxY As Integer, ByVal ttfBBoxWidth As Integer, ByVal ttfBBoxHeight As Integer, _
                        ByVal ttfItalicAngle As Integer, ByVal ttfAscent As Integer, ByVal ttfDescent As Integer, _
                        ByVal ttfCapHeight As Integer, ByVal ttfStemV As Integer, ByVal ttfFlags As Integer, _
                        ByVal ttfMaxWidth As Integer, ByVal ttfAvgWidth As Integer, ByVal ttfMissingWidth As Integer, _
                        ByVal fontFileObjID As Integer, ByVal fontFileObjGen As Integer, _
                        ByVal ttfFamilyName As String, ByVal ttfWeightClass As Integer, ByVal ttfWidthClass As Integer) As String
        ' Returns a String representing the FontDescriptor object of an embedded TrueType font (/FontFile2)
        ' Example: 13 0 obj
        '          <</Type/FontDescriptor/FontName/Arial-BoldMT/FontFamily(Arial)/Flags 32/FontBBox[-628 -376 2000 1010]
        '          /ItalicAngle 0/Ascent 905/Descent -212/CapHeight 716/StemV 80/MaxWidth 2000/AvgWidth 479/MissingWidth 750
        '          /FontWeight 700/FontStretch/Normal/FontFile2 12 0 R>>
        '          endobj
        ' The BBox is passed as x, y, width, height. /FontFamily, /FontWeight and /FontStretch
        ' (usWidthClass 1 to 9) are left out when not known.

        If Left(ttfPSname, 1) = "/" Then ttfPSname = Mid(ttfPSname, 2)

        Dim stretchNames() As String = {"UltraCondensed", "ExtraCondensed", "Condensed", "SemiCondensed", "Normal", _
                                        "SemiExpanded", "Expanded", "ExtraExpanded", "UltraExpanded"}

        Dim familyStr As String = ""
        If ttfFamilyName <> "" Then familyStr = "/FontFamily(" & PDF_FormatText(ttfFamilyName, Len(ttfFamilyName)) & ")"
        Dim weightStr As String = ""
        If ttfWeightClass > 0 Then weightStr = "/FontWeight " & ttfWeightClass
        Dim stretchStr As String = ""
        If ttfWidthClass >= 1 And ttfWidthClass <= 9 Then stretchStr = "/FontStretch/" & stretchNames(ttfWidthClass - 1)

        Return PDF_BuildValueResourceString(objID, objGen, "<</Type/FontDescriptor/FontName/" & ttfPSname & familyStr & "/Flags " & ttfFlags & _
            "/FontBBox[" & ttfBBoxX & " " & ttfBBoxY & " " & (ttfBBoxX + ttfBBoxWidth) & " " & (ttfBBoxY + ttfBBoxHeight) & "]" & vbLf & _
            "/ItalicAngle " & ttfItalicAngle & "/Ascent " & ttfAscent & "/Descent " & ttfDescent & "/CapHeight " & ttfCapHeight & "/StemV " & ttfStemV & _
            "/MaxWidth " & ttfMaxWidth & "/AvgWidth " & ttfAvgWidth & "/MissingWidth " & ttfMissingWidth & vbLf & _
            weightStr & stretchStr & "/FontFile2 " & fontFileObjID & " " & fontFileObjGen & " R>>")
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildPageAnnotsString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pdfAnnotIDArray() As String, ByVal pdfAnnotCount As Integer) As String
        '  Returns a String representing a Page's annotation array object definition
        ' Format:   [/XYZ423 nnnn 0 R/XYZ555 mmmm 0 R ...]
        ' Example:  4441 0 obj
        '           [8176 0 R/8177 0 R/8178 0 R/8179 0 R/8180 0 R/8181 0 R ]
        '           endobj
        ' Returns: the String containing the object definition.
        '-------------------------------------------------------------------------------

        Dim annotIndex As Integer
        annotIndex = 0
        Dim sOutput As New System.Text.StringBuilder ' output String
        sOutput.Append(objID & " " & objGen & " obj" & vbLf & "[")   ' begin the object
        Dim pdfAnnot As pdfResourceIDMap
        ' The annotation IDs are looked up in the image resource array. Each reference is followed
        ' by a space, and a count of 0 writes "[]".
        For annotIndex = 0 To pdfAnnotCount - 1
            ' look in img Resource ID array
            pdfAnnot = PDFwrite_GetResourceIDMapFromID(pdfAnnotIDArray(annotIndex), _
                                                   PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            sOutput.Append(pdfAnnot.resObjID & " " & pdfAnnot.resObjGen & " R ")


        Next annotIndex
        sOutput.Append("]" & vbLf & "endobj" & vbLf)
        PDF_BuildPageAnnotsString = sOutput.ToString ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildAnnotationString_WebLink(ByVal objID As Integer, ByVal objGen As Integer, _
                        ByVal annotX1 As Double, ByVal annotY1 As Double, ByVal annotX2 As Double, ByVal annotY2 As Double, _
                        ByVal annotURL As String) As String
        '  Returns a String representing a Link annotation that opens a web address
        ' Example:  4442 0 obj
        '           <</Type/Annot/Subtype/Link/Rect[72 700 200 720]/Border[0 0 0]/A<</S/URI/URI(http://www.example.com)>>>>
        '           endobj

        Return PDF_BuildValueResourceString(objID, objGen, "<</Type/Annot/Subtype/Link/Rect[" & _
            PDF_FormatNumber(annotX1) & " " & PDF_FormatNumber(annotY1) & " " & PDF_FormatNumber(annotX2) & " " & PDF_FormatNumber(annotY2) & _
            "]/Border[0 0 0]/A<</S/URI/URI(" & PDF_FormatText(annotURL, Len(annotURL)) & ")>>>>")
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildPageResourcesString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pdfProcArray() As String, ByVal pdfProcCount As Integer, _
                        ByRef pdfFontIDArray() As String, ByVal pdfFontIDcount As Integer, _
                        ByRef pdfXObjectIDarray() As String, ByVal pdfXobjectIDcount As Integer, _
                        ByRef pdfPatternIDarray() As String, ByVal pdfPatternIDcount As Integer, _
                        ByRef pdfCSpaceIDarray() As String, ByVal pdfCSpaceIDcount As Integer, _
                        ByRef pdfGStateIDarray() As String, _
                        ByVal pdfGStateIDcount As Integer) As String
        '  Returns a String representing a Page or FormXObject's Resources object definition
        ' Format:   nnnn 0 obj<</ProcSet[/PDF /Text]  
        '                      /Font<< /Fnnn XXX 

        Dim sOutput As New System.Text.StringBuilder ' output String

        sOutput.Append(objID & " " & objGen & " obj" & vbLf)   ' begin the object
        ' The ProcSet is always the same full list, whatever resources follow.
        sOutput.Append("<</ProcSet[/PDF/Text/ImageC/ImageB/ImageI]" & vbLf)

        '
        ' Output the procedures (fonts, etc.) references:    Fnnnn XXX 0 R
        ' e.g.:   /F1 123 0 R
        ' If no elements are available, then leave off this entry.

        ' Output the fonts.  If no fonts, then don't output the Font token and reference. 
        Dim fontIndex As Integer
        Dim resFont As pdfResourceIDMap

        ' Each resource category is written only when its count is above 0. Empty IDs inside a
        ' category are skipped, but the category's dictionary is still written even if every ID is
        ' empty.
        If (pdfFontIDcount > 0) Then
            sOutput.Append("/Font<<")
            For fontIndex = 0 To pdfFontIDcount - 1
                If Len(pdfFontIDArray(fontIndex)) > 0 Then
                    ' output the font ID and reference to the font object
                    resFont = PDFwrite_GetResourceIDMapFromID(pdfFontIDArray(fontIndex), _
                                                           PDFwrite_FontResArray, PDFwrite_FontResCount)
                    sOutput.Append("/" & pdfFontIDArray(fontIndex) & " " & resFont.resObjID & " " & resFont.resObjGen & " R")
                End If
            Next fontIndex
            sOutput.Append(">>" & vbLf)
        End If

        ' Output the image resources references "/x1m 4545 0 R".  If no images at this resolution, no image entry.
        If (pdfXobjectIDcount > 0) Then
            ' You can not have a /XObject<</x1i..>> or /XObject<</x1m..>>,
            ' only a /XObject<</x1..>>
            ' Do not break up the images into sections as was done for the fonts

            sOutput.Append("/XObject<<")
            Dim imageIndex As Integer
            Dim resImage As pdfResourceIDMap

            For imageIndex = 0 To pdfXobjectIDcount - 1
                If Len(pdfXObjectIDarray(imageIndex)) > 0 Then
                    ' Bug: could be image or XObject (for caching)
                    ' look in img Resource ID array
                    resImage = PDFwrite_GetResourceIDMapFromID(pdfXObjectIDarray(imageIndex), _
                                                           PDFwrite_ImageResArray, PDFwrite_ImageResCount)
                    sOutput.Append("/" & pdfXObjectIDarray(imageIndex) & " " & resImage.resObjID & " " & resImage.resObjGen & " R")
                End If
            Next imageIndex
            sOutput = sOutput.Append(">>" & vbLf)
        End If

        If (pdfPatternIDcount > 0) Then
            sOutput.Append("/Pattern<<")
            Dim patternIndex As Integer
            Dim resPattern As pdfResourceIDMap

            For patternIndex = 0 To pdfPatternIDcount - 1
                If Len(pdfPatternIDarray(patternIndex)) > 0 Then
                    ' look in pattern Resource ID array
                    resPattern = PDFwrite_GetResourceIDMapFromID(pdfPatternIDarray(patternIndex), _
                                                           PDFwrite_PatternResArray, PDFwrite_PatternResCount)
                    sOutput.Append("/" & pdfPatternIDarray(patternIndex) & " " & resPattern.resObjID & " " & resPattern.resObjGen & " R")
                End If
            Next patternIndex
            sOutput.Append(">>" & vbLf)
        End If

        ' Output the color space resources references.
        If (pdfCSpaceIDcount > 0) Then

            sOutput.Append("/ColorSpace<<")
            Dim cspaceIndex As Integer
            Dim resCSpace As pdfResourceIDMap

            For cspaceIndex = 0 To pdfCSpaceIDcount - 1
                If Len(pdfCSpaceIDarray(cspaceIndex)) > 0 Then
                    ' look in color space Resource ID array
                    resCSpace = PDFwrite_GetResourceIDMapFromID(pdfCSpaceIDarray(cspaceIndex), _
                                                           PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
                    sOutput.Append("/" & pdfCSpaceIDarray(cspaceIndex) & " " & resCSpace.resObjID & " " & resCSpace.resObjGen & " R")
                End If
            Next cspaceIndex
            sOutput.Append(">>" & vbLf)
        End If

        ' Output the graphic state resources references.
        If (pdfGStateIDcount > 0) Then

            sOutput.Append("/ExtGState<<")
            Dim gstateIndex As Integer
            Dim resGState As pdfResourceIDMap

            For gstateIndex = 0 To pdfGStateIDcount - 1
                If Len(pdfGStateIDarray(gstateIndex)) > 0 Then
                    ' look in graphic state Resource ID array
                    resGState = PDFwrite_GetResourceIDMapFromID(pdfGStateIDarray(gstateIndex), _
                                                           PDFwrite_GStateResArray, PDFwrite_GStateResCount)
                    sOutput.Append("/" & pdfGStateIDarray(gstateIndex) & " " & resGState.resObjID & " " & resGState.resObjGen & " R")
                End If
            Next gstateIndex
            sOutput.Append(">>" & vbLf)
        End If

        'End the Resources object definition
        sOutput.Append(">>" & vbLf & "endobj" & vbLf)
        PDF_BuildPageResourcesString = sOutput.ToString ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildOutlineItemString( _
                        ByVal objID As Integer, ByVal objGen As Integer, _
                        ByVal idParent As Integer, ByVal genParent As Integer, _
                        ByVal idNext As Integer, ByVal genNext As Integer, _
                        ByVal idPrev As Integer, ByVal genPrev As Integer, _
                        ByVal idPage As Integer, ByVal genPage As Integer, _
                        ByVal bookmarkTitle As String _
                        ) As String
        '  Returns a String representing a PDF Outline object definition, for an Outline Item
        ' (Does not include hierarchy formation)
        ' Format:   nnnn 0 obj<</PPPP xxxx 0 R
        'Example: 243453 0 obj<</Parent 3432 0 R/Next 268574 0 R/Title(Introduction)/Dest[6532 0 R/XYZ 100 200 0]>>'Prev 234734 0 R
        ' Format example: 243453 0 obj<</Parent 3432 0 R/Next 268574 0 R/Title(Introduction)/Dest[...]>>'Prev 234734 0 R

        Dim sOutput As String ' output String
        Dim bookmarkText As String

        ' A Nothing title becomes an empty string, so .Length below does not fail.
        If (IsNothing(bookmarkTitle)) Then bookmarkTitle = ""
        bookmarkText = PDF_FormatText(bookmarkTitle, bookmarkTitle.Length)

        sOutput = ""
        sOutput = sOutput & objID & " " & objGen & " obj" & vbLf     ' begin the object
        ' IDs below 1 mean there is no sibling. The four branches differ only in whether /Prev and
        ' /Next are written.
        If (idNext < 1) And (idPrev < 1) Then
            'only one Outline entry in the object
            sOutput = sOutput & "<</Parent " & idParent & " " _
                       & genParent & " R /A<</S/GoTo/D[" & idPage & " " & genPage & " R/Fit]>>/Title(" + bookmarkText + ") >>" & vbLf
        ElseIf (idNext < 1) Then
            'this is the last entry in the object
            sOutput = sOutput & "<</Parent " & idParent & " " _
                       & genParent & " R/Prev " & idPrev & " " & genPrev & " R/A<</S/GoTo/D[" & idPage & " " & genPage & " R/Fit]>>/Title(" + bookmarkText + ") >>" & vbLf
        ElseIf (idPrev < 1) Then
            'this is the first entry in the object
            sOutput = sOutput & "<</Parent " & idParent & " " _
                       & genParent & " R/Next " & idNext & " " & genNext & " R/A<</S/GoTo/D[" & idPage & " " & genPage & " R/Fit]>>/Title(" + bookmarkText + ") >>" & vbLf
        Else
            ' this is in the middle of the entries
            sOutput = sOutput & "<</Parent " & idParent & " " _
                       & genParent & " R/Prev " & idPrev & " " & genPrev & " R/Next " & idNext & " " & genNext & " R/A<</S/GoTo/D[" & idPage & " " & genPage & " R/Fit]>>/Title(" + bookmarkText + ") >>" & vbLf
        End If
        'End the object definition.
        sOutput = sOutput & "endobj" & vbLf
        PDF_BuildOutlineItemString = sOutput ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildOutlinesString(ByVal objID As Integer, ByVal objGen As Integer, _
                    ByVal idFirst As Integer, ByVal genFirst As Integer, _
                    ByVal idLast As Integer, ByVal genLast As Integer, _
                    ByVal entryCount As Integer _
                    ) As String
        '  Returns a String representing a PDF Outlines object definition
        ' Format:   nnnn 0 obj<</Type/Outlines/First mmmm 0 R/Last ppppp 0 R/Count qqqqq>> endobj
        'Example: 243453 0 obj<</Type/Outlines/First 123 0 R/Last 234 0 R/Count 83>>
        '         endobj
        ' Each value can be referenced.
        ' Returns: the String containing the object definition.
        '-------------------------------------------------------------------------------

        Dim sOutput As String ' output String

        sOutput = ""
        sOutput = sOutput & objID & " " & objGen & " obj" & vbLf     ' begin the object
        ' /Count is written as given by the caller. It is not derived from the First and Last
        ' items.
        sOutput = sOutput & "<</Type/Outlines/First " & idFirst & " " & genFirst & " R/Last " & idLast & " " _
                       & genLast & " R/Count " & entryCount & ">>" & vbLf
        'End the Outlines object definition.
        sOutput = sOutput & "endobj" & vbLf
        PDF_BuildOutlinesString = sOutput ' successful completion
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildPagesString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pageIDarray() As Integer, ByRef pageGenArray() As Integer) As String

        'returns false on failure
        Dim pageCount As Integer ' one based count
        Dim pageIndex As Integer ' zero based array index and loop var.
        pageCount = -1
        ' UBound raises an error for an unallocated array. The error is swallowed, so pageCount
        ' stays -1.
        On Error Resume Next
        pageCount = UBound(pageIDarray)
        On Error GoTo 0

        ' -1 covers both an unallocated array and a zero-length one.
        If (pageCount = -1) Then
            PDF_BuildPagesString = False
            Exit Function
        End If
        Dim actualCount As Integer
        actualCount = 0
        Dim pdfProduced As System.Text.StringBuilder ' output String
        pdfProduced = New System.Text.StringBuilder
        pdfProduced.Append(objID & " " & objGen & " obj" & vbLf)
        pdfProduced.Append("<<" & "/Type/Pages")
        pdfProduced.Append("/Kids" & "[")

        ' The loop is inclusive of UBound. pageGenArray must have at least the same upper bound.
        For pageIndex = 0 To pageCount
            ' For an Integer, Nothing is 0, so page IDs of 0 are skipped. /Count counts only the
            ' IDs that were written.
            If pageIDarray(pageIndex) <> Nothing Then
                pdfProduced.Append(pageIDarray(pageIndex) & " " & pageGenArray(pageIndex) & " R ")
                actualCount += 1
            End If
        Next pageIndex
        pdfProduced.Append("]")
        pdfProduced.Append("/Count " & actualCount)
        pdfProduced.Append(">>" & vbLf)

        pdfProduced.Append("endobj" & vbLf)

        PDF_BuildPagesString = pdfProduced.ToString

    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildColoredTilePatternString_1bit( _
                        ByVal objID As Integer, ByVal objGen As Integer, ByRef rasterBytes() As Byte, ByVal rasterByteCount As Integer, _
                        ByVal rasterColumns As Integer, ByVal rasterRows As Integer, _
                        ByRef patternWidth As Double, ByVal patternHeight As Double, ByVal patternXinc As Double, ByVal patternYinc As Double, _
                        ByVal patRed As Integer, ByVal patGreen As Integer, ByVal patBlue As Integer, _
                        Optional ByVal tileOriginX As Double = 0, Optional ByVal tileOriginY As Double = 0) As String
        ' Returns a String for a Type 1, Colored, Type Tiling pattern (1 color palette index, 1 bit per pixel
        ' Example: 4441 0 obj<</Type/Pattern/PatternType 1/TilingType 3/Length 55>>s...

        ' Colors:    Pat = palette color entries (e.g.: 1 bit sample values 0 or 1 are 2 entries)

        ' Format: n 0 obj<</Type/Pattern/PatternType 1/TilingType 3/Length xxxxx>>streamdata\nendstream\nendobj\n
        ' Example: 2224 0 obj<</Type/Pattern/PatternType 1/TilingType 3/Length 55>>streamdata\nendstream\nendobj\n
        Dim objContentsPrefix As String ' text preceeding the Data Stream text 
        Dim objContentsSuffix As String  ' text after the Data Stream
        Dim myContentsLen As Integer

        Dim colorSpaceStr As String
        Dim patWidthStr As String, patHeightStr As String
        Dim tPrefix As String, tSuffix As String
        colorSpaceStr = ""
        tSuffix = ""

        ' This is an integer bitwise Or. Any nonzero component sets the fill colour, and a reset
        ' to black fill is added after the image. When all components are zero, the current fill
        ' colour is left as it is.
        If patRed Or patGreen Or patBlue Then
            colorSpaceStr = PDF_FormatNumber(CDbl(patRed) / 255) & " " & PDF_FormatNumber(CDbl(patGreen) / 255) & " " & PDF_FormatNumber(CDbl(patBlue) / 255) & " rg" & vbLf
            tSuffix = "0 0 0 rg" & vbLf
        End If

        patWidthStr = PDF_FormatNumber(patternWidth)
        patHeightStr = PDF_FormatNumber(patternHeight)
        ' Use 0 0 0 rg for 1 bit mask, 
        tPrefix = "q" & vbLf & patWidthStr & " 0 0 " & patHeightStr & " 0 0 cm" & vbLf & colorSpaceStr & _
            "BI" & vbLf & "/IM true" & "/W " & rasterColumns & "/H " & rasterRows & "/BPC 1" & _
            "/D[1 0]" & " ID" & vbLf
        tSuffix = vbLf & "EI" & vbLf & tSuffix & "Q" & vbLf
        objContentsPrefix = tPrefix
        objContentsSuffix = tSuffix

        ' /Length counts the raster as rasterByteCount characters. The string from
        ' ArrayB_GetString must therefore hold exactly one character per byte.
        myContentsLen = Len(objContentsPrefix) + rasterByteCount + Len(objContentsSuffix)

        Dim resultobj As String
        Dim dataStr As String
        dataStr = ArrayB_GetString(rasterBytes, 0, rasterByteCount)
        ' TilingType 3 is used. /Matrix only translates the tile to tileOriginX and tileOriginY,
        ' and /Resources is empty because the content uses only an inline image.
        resultobj = objID & " " & objGen & " obj" & vbLf _
                    & "<</Type/Pattern/PatternType 1/PaintType 1/TilingType 3" _
                    & "/BBox[0 0 " & patWidthStr & " " & patHeightStr & "]/XStep " & PDF_FormatNumber(patternXinc) & "/YStep " & PDF_FormatNumber(patternYinc) _
                    & "/Matrix[1 0 0 1 " & PDF_FormatNumber(tileOriginX) & " " & PDF_FormatNumber(tileOriginY) & "]/Resources << >>" _
                    & "/Length " & myContentsLen & ">>" & "stream" & vbLf _
                    & objContentsPrefix & CStr(dataStr) & objContentsSuffix _
                    & vbLf & "endstream" & vbLf & "endobj" & vbLf

        PDF_BuildColoredTilePatternString_1bit = resultobj ' return the entire object data string
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildColoredTilePatternString_8bitGrey( _
                    ByVal objID As Integer, ByVal objGen As Integer, _
                    ByRef rasterBytes() As Byte, ByVal rasterByteCount As Integer, _
                    ByVal rasterColumns As Integer, ByVal rasterRows As Integer, _
                    ByRef patternWidth As Double, ByVal patternHeight As Double, ByVal patternXinc As Double, ByVal patternYinc As Double, _
                    Optional ByVal tileOriginX As Double = 0, Optional ByVal tileOriginY As Double = 0) As String
        ' Returns a String for a Type 1, Colored, Type Tiling pattern (8 bits per sample, 1 sample per pixel)
        ' Example: 4441 0 obj<</Type/Pattern/PatternType 1/TilingType 3/Length 55>>s...

        ' Format: n 0 obj<</Type/Pattern/PatternType 1/PaintType 1/TilingType 3/Length xxxxx>> / BBox[ 0 0 291.631 87.396]/XStep 291.631/YStep 87.396/Resources<<>>/Matrix[11.9442 0 0 11.4361 227.755 -78681]
        '          stream q 291.631 0 0 87.396 0 0 cm BI    % 93% 7%... EI Q   endstream  endobj 
        ' Example: 2471 0 obj<</Type/Pattern/PatternType 1/PaintType 1/TilingType 3
        '/BBox[0 0 291.63 87.4]/XStep 291.6/YStep 87.4/Resources<< >>
        '/Matrix[11.94 0 0 11.44 227.8 -78681]/Length 17776>>
        'stream
        'q
        '291.631 0 0 87.396 0 0 cm
        'BI
        '/W 583/H 656/BPC 8/CS/G/IM[8 0] ID
        '{raster data... }
        'EI
        'endstream
        'endobj

        Dim objContentsPrefix As String ' text preceeding the Data Stream text
        Dim objContentsSuffix As String  ' text after the Data Stream

        Dim patWidthStr As String, patHeightStr As String
        Dim tPrefix As String, tSuffix As String

        ' Self contained pattern (prepended to expanded PDF Objects)
        patWidthStr = PDF_FormatNumber(patternWidth)
        patHeightStr = PDF_FormatNumber(patternHeight)
        ' /CS G selects DeviceGray with 8 bits per sample; the image fills the patternWidth by
        ' patternHeight box set by cm.
        tPrefix = "q" & vbLf & patWidthStr & " 0 0 " & patHeightStr & " 0 0 cm" & vbLf & "BI" & vbLf & vbLf & "/W " & rasterColumns & "/H " & rasterRows & _
                    "/CS G/BPC 8/D[255 0]" & vbLf & "ID" & vbLf
        tSuffix = vbLf & "EI" & vbLf & "Q" & vbLf
        objContentsPrefix = tPrefix
        objContentsSuffix = tSuffix

        Dim myContentsLen As Integer
        ' /Length counts the raster as rasterByteCount characters between the prefix and suffix.
        myContentsLen = Len(objContentsPrefix) + rasterByteCount + Len(objContentsSuffix)

        Dim resultobj As String
        Dim dataStr As String
        dataStr = ArrayB_GetString(rasterBytes, 0, rasterByteCount)
        resultobj = objID & " " & objGen & " obj" & vbLf _
                    & "<</Type/Pattern/PatternType 1/PaintType 1/TilingType 3" _
                    & "/BBox[0 0 " & patWidthStr & " " & patHeightStr & "]/XStep " & PDF_FormatNumber(patternXinc) & "/YStep " & PDF_FormatNumber(patternYinc) _
                    & "/Matrix[1 0 0 1 " & PDF_FormatNumber(tileOriginX) & " " & PDF_FormatNumber(tileOriginY) & "]/Resources << >>" & vbLf _
                    & "/Length " & myContentsLen & ">>stream" & vbLf _
                    & objContentsPrefix & CStr(dataStr) & objContentsSuffix _
                    & "endstream" & vbLf & "endobj" & vbLf

        PDF_BuildColoredTilePatternString_8bitGrey = resultobj ' return the entire object data string
    End Function

    '-------------------------------------------------------------------------------------------

    Private Function PDF_BuildStreamEntry_Line_RGB( _
                        ByVal lineX1 As Double, _
                        ByVal lineY1 As Double, _
                        ByVal lineX2 As Double, _
                        ByVal lineY2 As Double, _
                        ByVal lineWidth As Double, _
                        Optional ByVal lineRed As Integer = 0, Optional ByVal lineGreen As Integer = 0, Optional ByVal lineBlue As Integer = 0 _
                        ) As String

        ' Returns a String for a Stream Entry drawing a line into a page, FormXObject or Pattern.
        ' draws a line from the given X, Y point to the given X, Y point, with the given linewidth, 
        ' linecap, and RGB colors specified.
        ' If colors are all zero, then no color is set.
        ' Example:  "-0.4 w" + vbLf + "0 J" + vbLf + "21.6 453.2 m" + vbLf + ... ' draw line from (0; 21.6, 453.2 ) to (-21.6, 453.2)
        ' lineX1 etc. is relative left/bottom for transformation matrix.
        ' lineWidth is in user space units (derived from transformation matrix).
        ' Returns: the string containing the stream entry.
        '-------------------------------------------------------------------------------


        Dim sOutput As String ' output String
        Dim strokeColorProfileLine As String = "" ' output String
        Dim fillColorProfileColor As String = "" ' output String

        ' Any nonzero component writes a colour first and a reset to black stroke afterwards. When
        ' all components are zero, the current colour stays in effect.
        If (lineRed Or lineGreen Or lineBlue) Then
            strokeColorProfileLine = PDF_FormatNumber(CDbl(lineRed) / 255) & " " & PDF_FormatNumber(CDbl(lineGreen) / 255) & " " & PDF_FormatNumber(CDbl(lineBlue) / 255) & " RG" & vbLf
            fillColorProfileColor = "0 0 0 RG" & vbLf
        End If
        ' "0 J" sets butt line caps, so the line ends exactly at the given points.
        sOutput = strokeColorProfileLine & PDF_FormatNumber(lineWidth) & " w" & vbLf + "0 J" + vbLf + _
                PDF_FormatNumber(lineX1) + " " + PDF_FormatNumber(lineY1) + " m" + vbLf + _
                PDF_FormatNumber(lineX2) + " " + PDF_FormatNumber(lineY2) + " l" + vbLf + _
                "S" + vbLf + fillColorProfileColor

        PDF_BuildStreamEntry_Line_RGB = sOutput ' successful completion
    End Function


    Public Function PDF_BuildStreamEntryEx_Text_AddRect( _
                    ByVal rectX As Double, _
                    ByVal rectY As Double, _
                    ByVal rectWidth As Double, _
                    ByVal rectHeight As Double, _
                    ByVal rectRed As Integer, ByVal rectGreen As Integer, ByVal rectBlue As Integer _
                    ) As String

        ' rectY is the top edge, while "re" takes the lower-left corner; y 700 with height 20 is
        ' drawn from 680. The rectangle is filled at once with the current fill colour.
        PDF_BuildStreamEntryEx_Text_AddRect = PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & "f" & vbLf
    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_MoveTo( _
                        ByVal posX As Double, ByVal posY As Double _
                        ) As String
        ' Returns a String representing a MoveTo command for paths.

        PDF_BuildStreamEntryEx_Path_MoveTo = PDF_FormatNumber(posX) & " " & PDF_FormatNumber(posY) & " " & "m" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_LineTo( _
                        ByVal posX As Double, ByVal posY As Double _
                        ) As String
        ' Returns a String representing a LineTo command for paths.

        PDF_BuildStreamEntryEx_Path_LineTo = PDF_FormatNumber(posX) & " " & PDF_FormatNumber(posY) & " " & "l" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_CloseFigure() As String
        ' Returns a String representing a command to close the current subpath.

        PDF_BuildStreamEntryEx_Path_CloseFigure = "h" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_Stroke() As String
        ' Returns a String representing a command to stroke the path.

        PDF_BuildStreamEntryEx_Path_Stroke = "S" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_StrokeAndFill() As String
        ' Returns a String representing a command to fill and stroke the path.

        PDF_BuildStreamEntryEx_Path_StrokeAndFill = "B" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetLineWidth( _
                        ByVal lineWidth As Double _
                        ) As String
        ' Returns a String representing a command to SetLineWidth for paths.

        PDF_BuildStreamEntryEx_Path_SetLineWidth = PDF_FormatNumber(lineWidth) & " w" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetDashPattern_Solid() As String
        ' Returns a String representing a command to set a solid line dash pattern for paths.

        PDF_BuildStreamEntryEx_Path_SetDashPattern_Solid = "[] 0 d" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetDashPattern( _
                    ByRef onCountOffCountArray() As Double, _
                    ByVal arrayCount As Integer, _
                    Optional ByVal dashStartPhase As Integer = 0 _
                    ) As String
        ' Returns a String representing a command to set the dash pattern for paths.
        ' e.g.: "[5 2] 0 d"

        Dim pdfLine As String
        Dim lineIndex As Integer
        pdfLine = "["
        ' Every element is followed by a space, so {5, 2} gives "[5 2 ] 0 d". An arrayCount of 0
        ' gives "[] 0 d", which is a solid line.
        For lineIndex = 0 To arrayCount - 1
            pdfLine = pdfLine & PDF_FormatNumber(onCountOffCountArray(lineIndex)) & " "
        Next
        ' dashStartPhase is the distance into the pattern at which the dash begins.
        pdfLine = pdfLine & "] " & dashStartPhase & " d" & vbLf

        PDF_BuildStreamEntryEx_Path_SetDashPattern = pdfLine

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetLineColor( _
                        ByVal txtRed As Double, ByVal txtGreen As Double, ByVal txtBlue As Double _
                        ) As String

        ' "RG" sets the stroking colour from 0 to 255 inputs; 255 0 0 gives "1 0 0 RG".
        PDF_BuildStreamEntryEx_Path_SetLineColor = PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " RG" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetLineColor_RGBtoCMYK( _
                    ByVal txtRed As Double, ByVal txtGreen As Double, ByVal txtBlue As Double _
                    ) As String
        Dim txtCyan As Double, txtMagenta As Double, txtYellow As Double, txtBlack As Double
        PDF_Color_RGB_2_CMYK100(txtRed, txtGreen, txtBlue, txtCyan, txtMagenta, txtYellow, txtBlack)
        ' The values from PDF_Color_RGB_2_CMYK100 are scaled by 255/100 here and divided by 255
        ' again in the CMYK builder. The net effect is division by 100, so 50 becomes 0.5.
        txtCyan = txtCyan * 255 / 100
        txtMagenta = txtMagenta * 255 / 100
        txtYellow = txtYellow * 255 / 100
        txtBlack = txtBlack * 255 / 100
        PDF_BuildStreamEntryEx_Path_SetLineColor_RGBtoCMYK = PDF_BuildStreamEntryEx_Path_SetLineColor_CMYK(txtCyan, txtMagenta, txtYellow, txtBlack)
    End Function

    ' ---------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetLineColor_CMYK( _
                        ByVal txtCyan As Double, ByVal txtMagenta As Double, ByVal txtYellow As Double, ByVal txtBlack As Double _
                        ) As String

        ' "K" sets the stroking CMYK colour. Each input is 0 to 255 and is written as 0 to 1.
        PDF_BuildStreamEntryEx_Path_SetLineColor_CMYK = PDF_FormatNumber(txtCyan / 255) & " " & PDF_FormatNumber(txtMagenta / 255) & " " & PDF_FormatNumber(txtYellow / 255) & " " & PDF_FormatNumber(txtBlack / 255) & " K" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetFillColor( _
                        ByVal txtRed As Double, ByVal txtGreen As Double, ByVal txtBlue As Double _
                        ) As String

        ' "rg" sets the non-stroking (fill) colour; 128 becomes about 0.502.
        PDF_BuildStreamEntryEx_Path_SetFillColor = PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " rg" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetFillColor_RGBtoCMYK( _
                    ByVal txtRed As Double, ByVal txtGreen As Double, ByVal txtBlue As Double _
                    ) As String
        Dim txtCyan As Double, txtMagenta As Double, txtYellow As Double, txtBlack As Double
        PDF_Color_RGB_2_CMYK100(txtRed, txtGreen, txtBlue, txtCyan, txtMagenta, txtYellow, txtBlack)
        ' As in the stroke version, scaling by 255/100 and then dividing by 255 divides by 100
        ' overall; 50 ends as 0.5.
        txtCyan = txtCyan * 255 / 100
        txtMagenta = txtMagenta * 255 / 100
        txtYellow = txtYellow * 255 / 100
        txtBlack = txtBlack * 255 / 100
        PDF_BuildStreamEntryEx_Path_SetFillColor_RGBtoCMYK = PDF_BuildStreamEntryEx_Path_SetFillColor_CMYK(txtCyan, txtMagenta, txtYellow, txtBlack)
    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_SetFillColor_CMYK( _
                    ByVal txtCyan As Double, ByVal txtMagenta As Double, ByVal txtYellow As Double, ByVal txtBlack As Double _
                    ) As String

        ' "k" sets the fill CMYK colour. Each input is 0 to 255 and is written as 0 to 1.
        PDF_BuildStreamEntryEx_Path_SetFillColor_CMYK = PDF_FormatNumber(txtCyan / 255) & " " & PDF_FormatNumber(txtMagenta / 255) & " " & PDF_FormatNumber(txtYellow / 255) & " " & PDF_FormatNumber(txtBlack / 255) & " k" & vbLf
    End Function

    '-------------------------------------------------------------------------------------------

    Public Function PDF_BuildStreamEntryEx_Path_Fill() As String
        ' Returns a String representing a command to fill the path.

        PDF_BuildStreamEntryEx_Path_Fill = "f" & vbLf

    End Function

    '-------------------------------------------------------------------------------------------

End Class
