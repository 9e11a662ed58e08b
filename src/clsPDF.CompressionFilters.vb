Option Strict On
Option Explicit On

Imports System.Drawing.Imaging
Imports System.IO

Partial Friend Class clsPDF


    Private Structure pdfResourceIDMap
        Dim resObjID As Integer
        Dim resObjGen As Integer
        Dim resObjOffset As Long

        Dim resIdentifier As String
        Dim resOriginalName As String

        Dim resRequirements() As PDFResourceRequirement
        Dim resRequirementCount As Integer

        Dim resPageNumber As Integer


    End Structure
    Private Structure PDFwrite_CachedContentInfo
        Dim contentLength As Integer
        Dim contentBytes() As Byte
        Dim contentOffset As Long
        Dim contentObjID As Integer
        Dim contentObjGen As Integer

        Dim streamBytes() As Byte
        Dim streamLength As Integer

        Dim annotsObjID As Integer
        Dim resourcesObjID As Integer

        Dim contentHash As Long
    End Structure

    Private Structure PDFResourceRequirement
        Dim resIdentifier As String
        Dim resType As String 'used ONLY for those not in PDF 1.0 name format (e.g. external state)
    End Structure


    Private Structure PDFResource
        Dim resObjID As Integer
        Dim resObjGen As Integer
        Dim resOffset As Long
        Dim resType As String
        Dim resFileName As String

        Dim streamContainerObjID As Integer
        Dim streamContainerObjIndex As Integer

    End Structure

    ''' <summary>
    ''' Picks the smallest encoding of a 1-bit raster. It returns the PDF filter text, or "" when
    ''' the bytes are kept unfiltered, and sets compressedBytes to the matching bytes. With
    ''' returnInlineCode the filter text uses the inline-image abbreviations (/F, /DP, /Fl, /CCF,
    ''' /RL), and those shorter names also change the size comparison.
    ''' </summary>
    Private Function PDF_GetBestImageCompressionFilter_1bit(ByRef imgRasterBytes() As Byte, ByRef compressedBytes() As Byte, ByVal imgWidth As Integer,
                                                            ByVal imgHeight As Integer, ByVal returnInlineCode As Boolean) As String
        'works on a mono raster array

        'assume that the JPEG filter has already been attempted and that the bytes are not JPEG bytes


        Dim allowDefaultDeflate As Boolean = True
        Dim allowDefaultCCITT As Boolean = True
        Dim allowDefaultRunLength As Boolean = True
        ' Starts False and is never set True here, so LZW is not a candidate for 1-bit rasters.
        Dim allowDefaultLZW As Boolean = False

        ' Starts False and is never set True here, so the Flate+RunLength pair stays out of the
        ' comparison.
        Dim allowDeflateRunLength As Boolean = False

        Dim allowCalcs As Boolean = True

        If returnInlineCode Then
            'for inline images, the 10 byte limit is rather larger than normal.
            If imgRasterBytes.Length < 60 Then allowCalcs = False

        End If

        Dim rawLength As Integer = imgRasterBytes.Length

        ' A bit-inverted copy is made before any early return. The raw, Flate, RunLength and LZW
        ' candidates all encode this copy, not imgRasterBytes.
        Dim rasterInvertedBytes(imgRasterBytes.Length - 1) As Byte
        Array.Copy(imgRasterBytes, 0, rasterInvertedBytes, 0, imgRasterBytes.Length)
        ArrayB_InvertBits(rasterInvertedBytes)

        ' Under 10 bytes, the inverted raster is returned with an empty filter and no encoder
        ' runs.
        If imgRasterBytes.Length < 10 Then
            'too small for any filter to help
            ReDim compressedBytes(rawLength - 1)
            Array.Copy(rasterInvertedBytes, 0, compressedBytes, 0, rawLength)
            Return ""
        End If
        '******
        'do tests only if length suggests they might be smaller than other tests
        'as a general rule, a compressed stream must be at least 10 bytes larger
        '     than the Length key value (to account for the move to a separate line, and 3 bytes in length)

        '1. Deflate(CCITT) - if perform current tests, then use only current test

        Dim defaultDeflateCCITTFilter As String = "/Filter/CCITTFaxDecode/DecodeParms<</K -1/Columns " & imgWidth & ">>"
        If returnInlineCode Then
            defaultDeflateCCITTFilter = "/F/CCF/DP<</K -1/Columns " & imgWidth & ">>"
        End If
        Dim defaultCCITTBytes(0) As Byte
        Dim dftCCITTLength As Integer = Len(defaultDeflateCCITTFilter)

        ' Plain CCITT is tried only when the raster is longer than its filter text plus 3. For
        ' example, at width 100 the non-inline text is 55 characters, so rasters of 58 bytes or
        ' fewer skip CCITT. This also clears allowCalcs, so Flate+CCITT never runs without CCITT
        ' having run.
        If rawLength <= dftCCITTLength + 3 Then
            allowDefaultCCITT = False
            allowCalcs = False
        End If

        If allowDefaultCCITT Then
            CCITT_RasterBytes1bitToGroup4(imgRasterBytes, imgWidth, imgHeight, 1, defaultCCITTBytes, True)
        End If
        Dim defaultCCITTFilterLength As Integer = defaultCCITTBytes.Length

        Dim deflateCCITTFilter As String = "/Filter[/FlateDecode/CCITTFaxDecode]/DecodeParms[<<>> <</K -1/Columns " & imgWidth & ">>]"
        If returnInlineCode Then
            deflateCCITTFilter = "/F[/Fl/CCF]/DP[<<>> <</K -1/Columns " & imgWidth & ">>]"
        End If

        Dim deflateCCITTBytes(0) As Byte
        Dim deflateCCITTFilterLength As Integer
        Dim dftDeflateCCITTLength As Integer = Len(deflateCCITTFilter)

        ' Flate+CCITT needs the raster to exceed that filter's text length plus 10.
        If rawLength <= dftDeflateCCITTLength + 10 Then
            allowCalcs = False
        End If

        If allowCalcs Then
            ' The inline path deflates defaultCCITTBytes. That array is filled here because
            ' allowCalcs can only still be True when allowDefaultCCITT is True.
            If returnInlineCode Then
                StreamFilter_Deflate_CompressBytes(defaultCCITTBytes, defaultCCITTBytes.Length, deflateCCITTBytes, deflateCCITTFilterLength)
            Else
                'most deflate tests perform a calculation for every count value.
                'since we can't find the value any other way except to perform all the calculations
                'whether 'inline' or 'normal, we'll need to generate an array of bytes to get the proper count
                Dim invCCITTBytes(0) As Byte
                ' The non-inline path encodes the inverted raster to Group 4 again and deflates
                ' that result, rather than reusing defaultCCITTBytes.
                CCITT_RasterBytes1bitToGroup4(rasterInvertedBytes, imgWidth, imgHeight, 1, invCCITTBytes, True)

                StreamFilter_Deflate_CompressBytes(invCCITTBytes, invCCITTBytes.Length, deflateCCITTBytes, deflateCCITTFilterLength)
            End If

        End If
        '*****

        '2. Deflate
        '   Combine Deflate tests, since calculations aren't performed at this point.

        Dim defaultDeflateFilter As String = "/Filter/FlateDecode"
        If returnInlineCode Then
            defaultDeflateFilter = "/F/Fl"
        End If

        Dim defaultDeflateBytes(0) As Byte
        Dim defaultDeflateFilterLength As Integer
        Dim dftDeflateLength As Integer = Len(defaultDeflateFilter)

        ' Each single filter is tried only when the raster is longer than that filter's own text.
        If rawLength <= dftDeflateLength Then
            allowDefaultDeflate = False
        End If

        If allowDefaultDeflate Then
            StreamFilter_Deflate_CompressBytes(rasterInvertedBytes, rasterInvertedBytes.Length, defaultDeflateBytes, defaultDeflateFilterLength)
        End If

        '*******
        '3. Run Length
        '   RunLength test only for those containing a few strings of identical bytes - not a normal characteristic in 'photo' images

        Dim defaultRunLengthFilter As String = "/Filter/RunLengthDecode"
        If returnInlineCode Then
            defaultRunLengthFilter = "/F/RL"
        End If

        Dim defaultRunLengthBytes(0) As Byte
        Dim defaultRunLengthFilterLength As Integer
        Dim dftRunLengthLength As Integer = Len(defaultRunLengthFilter)

        If rawLength <= dftRunLengthLength Then
            allowDefaultRunLength = False
        End If

        If allowDefaultRunLength Then
            StreamFilter_RunLength_CompressBytes(rasterInvertedBytes, rasterInvertedBytes.Length, defaultRunLengthBytes, defaultRunLengthFilterLength)
        End If

        Dim deflateRunLengthFilter As String = "/Filter[/FlateDecode/RunLengthDecode]"
        If returnInlineCode Then
            deflateRunLengthFilter = "/F[/Fl/RL]"
        End If

        Dim deflateRunLengthBytes(0) As Byte
        Dim deflateRunLengthFilterLength As Integer
        Dim dftDeflateRunLengthLength As Integer = Len(deflateRunLengthFilter)

        If rawLength <= dftDeflateRunLengthLength Then
            allowDeflateRunLength = False
        End If

        If allowDeflateRunLength Then
            StreamFilter_Deflate_CompressBytes(defaultRunLengthBytes, defaultRunLengthBytes.Length, deflateRunLengthBytes, deflateRunLengthFilterLength)
        End If
        '*********
        '4. LZW

        Dim defaultLZWFilter As String = "/Filter/LZWDecode"
        If returnInlineCode Then
            defaultLZWFilter = "/F/LZW"
        End If
        Dim defaultLZWBytes(0) As Byte
        Dim defaultLZWFilterLength As Integer
        Dim dftLZWLength As Integer = Len(defaultLZWFilter)

        If rawLength <= dftLZWLength Then
            allowDefaultLZW = False
        End If

        If allowDefaultLZW Then
            StreamFilter_LZW_CompressBytes(rasterInvertedBytes, rasterInvertedBytes.Length, defaultLZWBytes, defaultLZWFilterLength, 12, True)
        End If

        '******
        '5. none
        defaultDeflateFilterLength += dftDeflateLength
        defaultRunLengthFilterLength += dftRunLengthLength
        deflateRunLengthFilterLength += dftDeflateRunLengthLength
        defaultCCITTFilterLength += dftCCITTLength
        deflateCCITTFilterLength += dftDeflateCCITTLength
        defaultLZWFilterLength += dftLZWLength

        'the CCITT and RunLength filters don't allow deflate, except as a separate filter
        If allowDefaultDeflate = False Then defaultDeflateFilterLength = Integer.MaxValue
        ' Integer.MaxValue marks a candidate that was never computed, so it cannot be the lowest.
        ' Its byte count is 0 before this, so the additions above cannot overflow.
        If allowDefaultCCITT = False Then defaultCCITTFilterLength = Integer.MaxValue
        If allowCalcs = False Then deflateCCITTFilterLength = Integer.MaxValue
        If allowDefaultRunLength = False Then defaultRunLengthFilterLength = Integer.MaxValue
        If allowDeflateRunLength = False Then deflateRunLengthFilterLength = Integer.MaxValue
        If allowDefaultLZW = False Then defaultLZWFilterLength = Integer.MaxValue

        Dim returnFilter As String = ""

        ' Each entry is encoded bytes plus filter text, except index 0, which is the raw length
        ' with no filter text. The indices must stay in step with the Case numbers below.
        Dim arr(6) As Integer
        arr(0) = rawLength
        arr(1) = defaultCCITTFilterLength
        arr(2) = deflateCCITTFilterLength
        arr(3) = defaultDeflateFilterLength
        arr(4) = defaultRunLengthFilterLength
        arr(5) = deflateRunLengthFilterLength
        arr(6) = defaultLZWFilterLength


        Select Case ArrayINT_GetLowestValueIndex(arr)

            ' The raw choice returns the inverted copy with an empty filter.
            Case 0
                'no compression is best
                ReDim compressedBytes(rasterInvertedBytes.Length - 1)
                Array.Copy(rasterInvertedBytes, 0, compressedBytes, 0, rasterInvertedBytes.Length)
            Case 1
                returnFilter = defaultDeflateCCITTFilter
                ' compressedBytes takes the candidate array itself; no copy is made.
                compressedBytes = defaultCCITTBytes
            Case 2
                returnFilter = deflateCCITTFilter
                compressedBytes = deflateCCITTBytes
            Case 3
                returnFilter = defaultDeflateFilter
                compressedBytes = defaultDeflateBytes
            Case 4
                returnFilter = defaultRunLengthFilter
                compressedBytes = defaultRunLengthBytes
            Case 5
                returnFilter = deflateRunLengthFilter
                compressedBytes = deflateRunLengthBytes
            Case 6
                returnFilter = defaultLZWFilter
                compressedBytes = defaultLZWBytes
        End Select

        Return returnFilter

    End Function

    ''' <summary>
    ''' String wrapper over PDF_GetBestDataCompressionFilter_Bytes. The string is converted to a
    ''' byte array, and the chosen bytes are converted back to a string.
    ''' </summary>
    Private Function PDF_GetBestDataCompressionFilter_String(ByVal dataBytes As String, ByRef compressedBytes As String, Optional ByVal dataWidth As Integer = 0,
                                                             Optional ByVal forceLZW As Boolean = False) As String
        'data that compresses well can be a varied data structure, pure text, or some structure with intact numeric binary values
        'non-compressing data will be high resolution images.
        Dim tempb() As Byte
        ReDim tempb(dataBytes.Length - 1)
        ArrayB_FromString(dataBytes, tempb, 0)
        Dim cBytes() As Byte
        ReDim cBytes(0)

        Dim retResult As String = PDF_GetBestDataCompressionFilter_Bytes(tempb, cBytes, dataWidth, forceLZW)
        compressedBytes = ArrayB_GetString(cBytes, 0, cBytes.Length)
        Return retResult

    End Function

    ''' <summary>
    ''' Picks the smallest encoding of a general data stream and returns its filter text, or "" for
    ''' raw. dataBytes is ByRef and may be resized during the tests; it is cut back to its original
    ''' length before the result is chosen.
    ''' </summary>
    Private Function PDF_GetBestDataCompressionFilter_Bytes(ByRef dataBytes() As Byte, ByRef compressedBytes() As Byte, Optional ByVal dataWidth As Integer = 0,
                                                            Optional ByVal forceLZW As Boolean = False) As String
        'the next difficult task is to try to see which of the filters will result in the smallest stream
        'with varying data structures for Paths, Texts, Ink, etc, the mix can be quite varried
        'it only makes since to test the ones that have the best chance of compressing at all -
        'Default, Deflate, and Deflate Differential

        Dim allowDefaultDeflate As Boolean = True
        ' Both predictor candidates start False and are only ever set False below. So only raw,
        ' default Flate and (with forceLZW) LZW can win, although the predictor buffers are still
        ' built.
        Dim allowDeflateDifferential As Boolean = False
        Dim allowDeflateLinear As Boolean = False

        Dim allowDefaultLZW As Boolean = False
        If forceLZW Then allowDefaultLZW = True


        Dim rawLength As Integer = dataBytes.Length

        'do tests only if length suggests they might be smaller than other tests

        '1. Default
        Dim defaultDeflateFilter As String = "/Filter/FlateDecode"
        Dim defaultDeflateBytes(0) As Byte
        Dim defaultDeflateFilterLength As Integer
        Dim dftFlateLength As Integer = Len(defaultDeflateFilter)

        ' "/Filter/FlateDecode" is 19 characters, so data of 25 bytes or fewer is never deflated.
        If rawLength <= dftFlateLength + 6 Then allowDefaultDeflate = False

        If allowDefaultDeflate Then
            StreamFilter_Deflate_CompressBytes(dataBytes, dataBytes.Length, defaultDeflateBytes, defaultDeflateFilterLength)
        End If

        '2.  LZW

        Dim defaultLZWFilter As String = "/Filter/LZWDecode"
        Dim defaultLZWBytes(0) As Byte
        Dim defaultLZWFilterLength As Integer
        Dim dftLZWLength As Integer = Len(defaultLZWFilter)

        ' "/Filter/LZWDecode" is 17 characters, so forceLZW has no effect on 17 bytes or fewer.
        If rawLength <= dftLZWLength Then allowDefaultLZW = False

        If allowDefaultLZW Then
            StreamFilter_LZW_CompressBytes(dataBytes, dataBytes.Length, defaultLZWBytes, defaultLZWFilterLength, 12, True)
        End If


        '********
        '3.  Deflate Differential
        'used only for images or known numeric data
        Dim usesSquare As Boolean = False

        ' A dataWidth that is zero or does not divide the length is replaced. It becomes the full
        ' length (one row) unless the length is a perfect square. For example, 400 bytes gives 20
        ' columns, while 401 bytes keeps 401 columns.
        If dataWidth = 0 OrElse dataBytes.Length Mod dataWidth <> 0 Then
            'if a dataWidth parameter is not defined,
            'try guessing if data is in a rough 2-D reordering, and fix if so...
            'otherwise, make the data 'wide' which is possible row to row matching (albeit in just one row)
            'the result is that the viewer may be able to render the pixel elements
            '    for covered areas - hints of a closeup in reflections and distant images
            dataWidth = dataBytes.Length

            Dim dataLenSqrt As Double = Math.Sqrt(dataBytes.Length)
            Dim dataLenSqrtInt As Integer = CInt(Math.Sqrt(dataBytes.Length))

            ' usesSquare is False, so this branch runs only for exact squares. In that case no
            ' padding bytes are added.
            If usesSquare Or dataLenSqrtInt = dataLenSqrt Then

                If dataLenSqrt > dataLenSqrtInt Then
                    'must be a whole number, not the float
                    dataLenSqrtInt += 1
                End If

                Dim totalExpectedLength As Integer = dataLenSqrtInt * dataLenSqrtInt
                Dim bytesToAdd As Integer = 0

                bytesToAdd = totalExpectedLength - dataBytes.Length
                'append nulls to the bytes for carriage returns to fit a 'square' - the columns and rows should be equal
                ReDim Preserve dataBytes(rawLength - 1 + bytesToAdd)

                For i As Integer = rawLength To dataBytes.Length - 1
                    ' Padding bytes are set to 32.
                    dataBytes(i) = 32
                Next

                dataWidth = dataLenSqrtInt
            Else
                allowDeflateLinear = False
                allowDeflateDifferential = False

            End If
        Else
            'ok - width is as wide as datawidth allows; do nothing here
        End If

        ' Built after dataWidth is settled, so /Columns matches the width used for differencing.
        Dim deflateDifferentialFilter As String = "/Filter/FlateDecode/DecodeParms<</Columns " & dataWidth & "/Predictor 2>>"
        Dim deflateDifferentialBytes0(0) As Byte
        Dim deflateDifferentialBytes(0) As Byte
        Dim deflateDifferentialFilterLength As Integer
        Dim dftDiffLength As Integer = Len(deflateDifferentialFilter)

        If rawLength <= dftDiffLength Then allowDeflateDifferential = False

        If allowDeflateDifferential Then
            'deflate differential 2-D
            ArrayB_PerformDifferencing_Horz(dataBytes, deflateDifferentialBytes0, dataWidth, 8)

            StreamFilter_Deflate_CompressBytes(deflateDifferentialBytes0, deflateDifferentialBytes0.Length,
                                               deflateDifferentialBytes, deflateDifferentialFilterLength)
        End If

        '********
        '4.  Deflate Linear
        'used only for determined in-row locality of data, such as repeating coordinates or numeric iterations
        Dim deflateLinearFilter As String = "/Filter/FlateDecode/DecodeParms<</Columns " & dataWidth & "/Predictor 15>>"
        Dim deflateLinearBytes0(0) As Byte
        Dim deflateLinearBytes(0) As Byte
        Dim deflateLinearFilterLength As Integer
        Dim dftLinearLength As Integer = Len(deflateLinearFilter)

        If rawLength <= dftLinearLength Then allowDeflateLinear = False

        If allowDeflateLinear Then
            'deflate differential 2-D
            ArrayB_PerformDifferencing_PNG(dataBytes, deflateLinearBytes0, dataWidth, 8)

            ' A single-row width gets no Linear encoding. The length is set to MaxValue minus the
            ' filter text so the later addition lands exactly on Integer.MaxValue instead of
            ' overflowing.
            If dataWidth = 0 Or dataWidth = rawLength Then
                deflateLinearFilterLength = Integer.MaxValue - dftLinearLength
            Else
                StreamFilter_Deflate_CompressBytes(deflateLinearBytes0, deflateLinearBytes0.Length,
                                                       deflateLinearBytes, deflateLinearFilterLength)
            End If
        End If
        '********
        '5.  add to tests


        ReDim Preserve dataBytes(rawLength - 1)

        ' From here each length includes its filter text, so a short stream with a long filter can
        ' lose to raw.
        defaultDeflateFilterLength += dftFlateLength
        deflateDifferentialFilterLength += dftDiffLength
        deflateLinearFilterLength += dftLinearLength
        defaultLZWFilterLength += dftLZWLength

        'if we didn't allow a filter in tests above,
        '  don't allow it now either
        If allowDefaultDeflate = False Then defaultDeflateFilterLength = Integer.MaxValue
        ' Candidates not allowed above are excluded by setting them to Integer.MaxValue.
        If allowDeflateDifferential = False Then deflateDifferentialFilterLength = Integer.MaxValue
        If allowDeflateLinear = False Then deflateLinearFilterLength = Integer.MaxValue
        If allowDefaultLZW = False Then defaultLZWFilterLength = Integer.MaxValue

        Dim returnFilter As String = ""

        Dim arr(4) As Integer
        arr(0) = rawLength
        arr(1) = defaultDeflateFilterLength
        arr(2) = deflateDifferentialFilterLength
        arr(3) = deflateLinearFilterLength
        arr(4) = defaultLZWFilterLength

        Dim iSelect As Integer = ArrayINT_GetLowestValueIndex(arr)

        ' forceLZW overrides the size comparison, but only when LZW was actually run.
        If forceLZW Then
            If allowDefaultLZW Then iSelect = 4
        End If

        Select Case iSelect

            Case 0
                'no compression is best
                ReDim compressedBytes(dataBytes.Length - 1)
                Array.Copy(dataBytes, 0, compressedBytes, 0, dataBytes.Length)
            Case 1
                returnFilter = defaultDeflateFilter
                compressedBytes = defaultDeflateBytes
            Case 2
                returnFilter = deflateDifferentialFilter
                compressedBytes = deflateDifferentialBytes
            Case 3
                returnFilter = deflateLinearFilter
                compressedBytes = deflateLinearBytes
            Case 4
                returnFilter = defaultLZWFilter
                compressedBytes = defaultLZWBytes

        End Select

        Return returnFilter

    End Function

    ''' <summary>
    ''' Picks the smallest encoding of a gray or color image and returns its filter text. For JPEG
    ''' input deeper than 8 bits it returns early with either DCT or Flate+DCT. For other JPEG input
    ''' the raw choice means keeping the JPEG bytes under /Filter/DCTDecode.
    ''' </summary>
    Private Function PDF_GetBestImageCompressionFilter_GrayOrColor(ByRef imgBytes() As Byte, ByRef compressedBytes() As Byte,
                                                                   ByVal imgWidth As Integer, ByVal imgHeight As Integer,
                                                                   ByVal imgBPP As Integer, ByVal imgDataIsJPEG As Boolean) As String
        'try Flate.Default, RunLength, and see which is best

        Dim allowDefaultDeflate As Boolean = True
        Dim allowDeflateDifferential As Boolean = True
        ' The PNG-style predictor needs a positive width.
        Dim allowDeflateLinear As Boolean = (imgWidth > 0)
        ' RunLength and LZW candidates start False and nothing in this method sets them True. The
        ' block below clears them again for depths over 8 bits.
        Dim allowDefaultRunLength As Boolean = False
        Dim allowDeflateRunLength As Boolean = False
        Dim allowJPX As Boolean = False
        Dim allowDeflateJPX As Boolean = False
        Dim allowDefaultLZW As Boolean = False
        Dim allowDefaultDeflateDifferentialLZW As Boolean = False

        If imgBPP > 8 Then
            allowDefaultRunLength = False
            allowDeflateRunLength = False
            allowDefaultLZW = False
            allowDefaultDeflateDifferentialLZW = False
        End If

        ' Predictors apply to pixel rows, not to JPEG bytes, so they are turned off for JPEG
        ' input.
        If imgDataIsJPEG Then
            allowDeflateDifferential = False
            allowDeflateLinear = False
            allowDefaultDeflateDifferentialLZW = False
        End If

        Dim rawLength As Integer = imgBytes.Length

        'do tests only if length suggests they might be smaller than other tests

        'raw pixel bytes to be tested by each filter
        Dim imgRawBytes(0) As Byte

        '1a. DCT (JPEG)
        Dim dctFilter As String = "/Filter/DCTDecode"
        Dim dftDCTLength As Integer = Len(dctFilter)
        '1b. JPX (JPEG 2000)
        Dim jpxFilter As String = "/Filter/JPXDecode"
        Dim jpxBytes(0) As Byte
        Dim jpxFilterLength As Integer
        Dim dftJPXLength As Integer = Len(jpxFilter)
        '1c. Deflate(JPX)
        Dim deflateJPXFilter As String = "/Filter[/FlateDecode/JPXDecode]"
        Dim deflateJPXBytes(0) As Byte
        Dim deflateJPXFilterLength As Integer
        Dim dftDeflateJPXLength As Integer = Len(deflateJPXFilter)
        '1d. Deflate(DCT)
        Dim deflateDCTFilter As String = "/Filter[/FlateDecode/DCTDecode]"
        ' For 32-bit images the Decode array inverts each of the four components.
        If imgBPP = 32 Then deflateDCTFilter &= "/Decode[1 0 1 0 1 0 1 0]"
        Dim deflateDCTBytes(0) As Byte
        Dim deflateDCTFilterLength As Integer
        Dim dftDeflateDCTLength As Integer = Len(deflateDCTFilter)

        '2a.  LZW
        Dim defaultLZWFilter As String = "/Filter/LZWDecode"
        Dim defaultLZWBytes(0) As Byte
        Dim defaultLZWFilterLength As Integer
        Dim dftLZWLength As Integer = Len(defaultLZWFilter)
        '2b.  LZW - differential (for images)
        Dim defaultLZWDifferentialFilter As String = "/Filter/LZWDecode/DecodeParms<</Columns " & imgWidth & "/Predictor 2/Colors " & (imgBPP \ 8) & ">>"
        Dim defaultLZWDifferentialBytes0(0) As Byte
        Dim defaultLZWDifferentialBytes(0) As Byte
        Dim defaultLZWDifferentialFilterLength As Integer
        Dim dftLZWDifferentialLength As Integer = Len(defaultLZWDifferentialFilter)

        '3a. Deflate
        Dim defaultDeflateFilter As String = "/Filter/FlateDecode"
        Dim defaultDeflateBytes(0) As Byte
        Dim defaultDeflateFilterLength As Integer
        Dim dftDeflateLength As Integer = Len(defaultDeflateFilter)
        '3b. Deflate - differential (for images)
        Dim deflateDifferentialFilter As String = "/Filter/FlateDecode/DecodeParms<</Columns " & imgWidth & "/Predictor 2/Colors " & (imgBPP \ 8) & ">>"
        Dim deflateDifferentialBytes0(0) As Byte
        Dim deflateDifferentialBytes(0) As Byte
        Dim deflateDifferentialFilterLength As Integer
        Dim dftDiffLength As Integer = Len(deflateDifferentialFilter)
        '3c. Deflate - linear (for images)
        Dim deflateLinearFilter As String = "/Filter/FlateDecode/DecodeParms<</Columns " & imgWidth & "/Predictor 15/Colors " & (imgBPP \ 8) & ">>"
        Dim deflateLinearBytes0(0) As Byte
        Dim deflateLinearBytes(0) As Byte
        Dim deflateLinearFilterLength As Integer
        Dim dftLinearLength As Integer = Len(deflateLinearFilter)
        '4.  Run Length
        Dim defaultRunLengthFilter As String = "/Filter/RunLengthDecode"
        Dim defaultRunLengthBytes(0) As Byte
        Dim defaultRunLengthFilterLength As Integer
        Dim dftRunLengthLength As Integer = Len(defaultRunLengthFilter)

        Dim deflateRunLengthFilter As String = "/Filter[/FlateDecode/RunLengthDecode]"
        Dim deflateRunLengthBytes(0) As Byte
        Dim deflateRunLengthFilterLength As Integer
        Dim dftDeflateRunLengthLength As Integer = Len(deflateRunLengthFilter)


        '5. none
        'No Filter bytes at all, needed
        '6. JPEG


        If imgDataIsJPEG Then
            'need to retrieve the raw bytes to compress IF the bytes are bigger for compressed than not compressed
            'if jpeg can be compressed, then use it; otherwise examine further tests
            StreamFilter_Deflate_CompressBytes(imgBytes, imgBytes.Length, deflateDCTBytes, deflateDCTFilterLength)

            ' Above 8 bits the choice is made here. Both sides include their filter text, and a
            ' tie keeps plain DCT.
            If imgBPP > 8 Then
                If deflateDCTFilterLength + dftDeflateDCTLength < imgBytes.Length + dftDCTLength Then
                    compressedBytes = deflateDCTBytes
                    Return deflateDCTFilter

                Else
                    ReDim compressedBytes(imgBytes.Length - 1)
                    Array.Copy(imgBytes, 0, compressedBytes, 0, imgBytes.Length)

                    Return "/Filter/DCTDecode"
                End If
            Else
                'the image retrieved might not have the same padding - won't compare
                Dim msImg As MemoryStream = New MemoryStream(imgBytes)
                msImg.Position = 0
                msImg.Write(imgBytes, 0, imgBytes.Length)
                msImg.Position = 0

                Dim tmpImage As System.Drawing.Image = Drawing.Image.FromStream(msImg)
                Dim imgFormat As Drawing.Imaging.PixelFormat = tmpImage.PixelFormat
                Dim btmImg As Bitmap = CType(tmpImage, Bitmap)

                Dim bytesPP As Integer
                Image_GetBytes(btmImg, imgRawBytes, imgFormat, bytesPP)
                ' Abs keeps the row length positive.
                Dim bytesPerRow As Integer = Math.Abs(bytesPP)
                ' Rows are packed tightly so the pixel data matches the /Columns value in the
                ' predictor filters.
                ImageBytes_RemoveRowPadding(imgRawBytes, Image.GetPixelFormatSize(imgFormat), tmpImage.Width, bytesPerRow)

                ' 24-bit GDI+ pixels are in BGR order, and PDF expects RGB.
                If Image.GetPixelFormatSize(imgFormat) = 24 Then
                    ArrayB_BGRtoRGB(imgRawBytes)
                Else
                    'do nothing
                End If

                ' JPX is never produced. MaxValue minus the filter text keeps the later addition
                ' from overflowing.
                jpxFilterLength = Integer.MaxValue - dftJPXLength
                deflateJPXFilterLength = Integer.MaxValue - dftDeflateJPXLength

                ' tmpImage and btmImg are the same object, so one Dispose covers both. The pixels
                ' were already copied into imgRawBytes.
                btmImg.Dispose()
                msImg.Dispose()

                ' The raw entry now stands for the JPEG bytes plus the DCT filter text, which Case
                ' 0 writes back.
                rawLength += dftDCTLength
            End If
        Else
            ReDim imgRawBytes(imgBytes.Length - 1)
            Array.Copy(imgBytes, 0, imgRawBytes, 0, imgBytes.Length)

            ' Without JPEG input the DCT and JPX candidates are parked just below Integer.MaxValue
            ' so the additions below end exactly at it.
            deflateDCTFilterLength = Integer.MaxValue - dftDeflateDCTLength
            jpxFilterLength = Integer.MaxValue - dftJPXLength
            deflateJPXFilterLength = Integer.MaxValue - dftDeflateJPXLength
        End If

        '2a.  LZW
        If allowDefaultLZW Then StreamFilter_LZW_CompressBytes(imgRawBytes, imgRawBytes.Length,
                                                                  defaultLZWBytes, defaultLZWFilterLength, 12, True)
        '2b.  LZW - differential (for images)
        If allowDefaultDeflateDifferentialLZW Then
            'deflate differential 2-D
            ArrayB_PerformDifferencing_Horz(imgRawBytes, defaultLZWDifferentialBytes0, imgWidth, imgBPP)

            'deflate differential 2-D
            StreamFilter_LZW_CompressBytes(defaultLZWDifferentialBytes0, defaultLZWDifferentialBytes0.Length,
                                               defaultLZWDifferentialBytes, defaultLZWDifferentialFilterLength, 12, True)
        End If

        '3a. Deflate
        If allowDefaultDeflate Then StreamFilter_Deflate_CompressBytes(imgRawBytes, imgRawBytes.Length, defaultDeflateBytes, defaultDeflateFilterLength)
        '3b. Deflate - differential (for images)
        If allowDeflateDifferential Then
            'deflate differential 2-D
            ArrayB_PerformDifferencing_Horz(imgRawBytes, deflateDifferentialBytes0, imgWidth, imgBPP)

            'deflate differential 2-D
            StreamFilter_Deflate_CompressBytes(deflateDifferentialBytes0, deflateDifferentialBytes0.Length,
                                               deflateDifferentialBytes, deflateDifferentialFilterLength)
        End If
        '3c. Deflate - linear (for images)
        If allowDeflateLinear Then
            'deflate differential 2-D
            ArrayB_PerformDifferencing_PNG(imgRawBytes, deflateLinearBytes0, imgWidth, imgBPP)

            'deflate differential 2-D
            StreamFilter_Deflate_CompressBytes(deflateLinearBytes0, deflateLinearBytes0.Length,
                                               deflateLinearBytes, deflateLinearFilterLength)
        End If
        '4.  RunLength
        If allowDefaultRunLength Then StreamFilter_RunLength_CompressBytes(imgRawBytes, imgRawBytes.Length,
                                                                           defaultRunLengthBytes, defaultRunLengthFilterLength)
        ' Deflates the RunLength output, so it depends on the RunLength step above having run
        ' first.
        If allowDeflateRunLength Then StreamFilter_Deflate_CompressBytes(defaultRunLengthBytes, defaultRunLengthBytes.Length,
                                                                         deflateRunLengthBytes, deflateRunLengthFilterLength)

        '5. - none


        '6.  add filter bytes to tests

        defaultDeflateFilterLength += dftDeflateLength
        ' Every candidate gets its filter text added, matching the early JPEG comparison.
        deflateDifferentialFilterLength += dftDiffLength
        defaultRunLengthFilterLength += dftRunLengthLength
        deflateRunLengthFilterLength += dftDeflateRunLengthLength
        deflateDCTFilterLength += dftDeflateDCTLength
        deflateLinearFilterLength += dftLinearLength
        jpxFilterLength += dftJPXLength
        deflateJPXFilterLength += dftDeflateJPXLength

        defaultLZWFilterLength += dftLZWLength
        defaultLZWDifferentialFilterLength += dftLZWDifferentialLength

        'if filter will not be allowed, don't count it's count of bytes
        If allowDefaultDeflate = False Then defaultDeflateFilterLength = Integer.MaxValue
        ' Disallowed candidates are forced to Integer.MaxValue whatever was computed.
        If allowDeflateDifferential = False Then deflateDifferentialFilterLength = Integer.MaxValue
        If allowDeflateLinear = False Then deflateLinearFilterLength = Integer.MaxValue
        If allowDefaultRunLength = False Then defaultRunLengthFilterLength = Integer.MaxValue
        If allowDeflateRunLength = False Then deflateRunLengthFilterLength = Integer.MaxValue
        If allowJPX = False Then jpxFilterLength = Integer.MaxValue
        If allowDeflateJPX = False Then deflateJPXFilterLength = Integer.MaxValue

        If allowDefaultLZW = False Then defaultLZWFilterLength = Integer.MaxValue
        If allowDefaultDeflateDifferentialLZW = False Then defaultLZWDifferentialFilterLength = Integer.MaxValue

        Dim returnFilter As String = ""

        Dim arr(10) As Integer
        ' The indices must stay in step with the Case numbers below.
        arr(0) = rawLength
        arr(1) = defaultDeflateFilterLength
        arr(2) = deflateDifferentialFilterLength
        arr(3) = deflateLinearFilterLength
        arr(4) = defaultRunLengthFilterLength
        arr(5) = deflateRunLengthFilterLength
        arr(6) = deflateDCTFilterLength
        arr(7) = jpxFilterLength
        arr(8) = deflateJPXFilterLength
        arr(9) = defaultLZWFilterLength
        arr(10) = defaultLZWDifferentialFilterLength

        Select Case ArrayINT_GetLowestValueIndex(arr)

            Case 0
                'no compression is best
                ReDim compressedBytes(imgBytes.Length - 1)
                Array.Copy(imgBytes, 0, compressedBytes, 0, imgBytes.Length)
                ' Raw for JPEG input means the original JPEG stream, which still needs its DCT
                ' filter.
                If imgDataIsJPEG Then
                    returnFilter = "/Filter/DCTDecode"
                End If
            Case 1
                returnFilter = defaultDeflateFilter
                compressedBytes = defaultDeflateBytes
            Case 2
                returnFilter = deflateDifferentialFilter
                compressedBytes = deflateDifferentialBytes
            Case 3
                returnFilter = deflateLinearFilter
                compressedBytes = deflateLinearBytes
            Case 4
                returnFilter = defaultRunLengthFilter
                compressedBytes = defaultRunLengthBytes
            Case 5
                returnFilter = deflateRunLengthFilter
                compressedBytes = deflateRunLengthBytes
            Case 6
                returnFilter = deflateDCTFilter
                compressedBytes = deflateDCTBytes
            Case 7
                returnFilter = jpxFilter
                compressedBytes = jpxBytes
            Case 8
                returnFilter = deflateJPXFilter
                compressedBytes = deflateJPXBytes
            Case 9
                returnFilter = defaultLZWFilter
                compressedBytes = defaultLZWBytes
            Case 10
                returnFilter = defaultLZWDifferentialFilter
                compressedBytes = defaultLZWDifferentialBytes

        End Select

        Return returnFilter

    End Function


    ''' <summary>
    ''' Index of the smallest value, scanning upward, so on a tie the lower index (raw, index 0, in
    ''' the compression choosers) wins. An empty or unallocated array gives 0.
    ''' </summary>
    Private Function ArrayINT_GetLowestValueIndex(ByRef intArray() As Integer) As Integer
        If intArray Is Nothing OrElse intArray.Length = 0 Then Return 0
        Dim lowestIndex As Integer = LBound(intArray)
        For i As Integer = LBound(intArray) + 1 To UBound(intArray)
            If intArray(i) < intArray(lowestIndex) Then lowestIndex = i
        Next
        Return lowestIndex
    End Function


End Class
