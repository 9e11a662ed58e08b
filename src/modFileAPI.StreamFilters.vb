' Decodes and encodes byte buffers for stream filters: zlib-style Deflate data is inflated, LZW
' data is packed into or read from variable-width codes, and PNG row predictors are undone or, for
' types 0 to 2, applied. Every routine takes its input as a byte array and returns results through
' ByRef arrays and counts, resizing the caller's arrays as needed. The LZW compressor and
' decompressor share one code layout: 0 to 255 are single bytes, 256 clears the table, 257 ends
' the data, and widths start at 9 bits and grow toward maxBits. Bits move through the module's
' BitArray_ helpers.
Imports System.Math
Imports System.IO

Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO.Compression
Imports System.Text

Partial Module modFileAPI

#Region "Imports.."


#End Region
#Region "Constants.."

#End Region
#Region "General Declarations(files)"

#End Region
#Region "General Declarations(folders)"

#End Region
#Region "File API.."

#Region "Filters"
#Region "Deflate"

    ''' <summary>
    ''' Inflates a buffer by dropping its first two bytes and feeding the rest to DeflateStream,
    ''' which reads raw deflate data without a two-byte zlib header. The output array is grown chunk
    ''' by chunk with ReDim Preserve. Once at least one byte has been inflated, it holds exactly the
    ''' decompressed bytes and decompressedByteCount equals its length. No checksum after the
    ''' deflate data is read or checked. Bad data surfaces as an exception from DeflateStream; the
    ''' function itself only ever returns True.
    ''' </summary>
    Function StreamFilter_Deflate_DecompressBytes(ByRef compressedBytes() As Byte,
                    ByVal compressedByteCount As Integer, ByRef decompressedBytes() As Byte, ByRef decompressedByteCount As Integer) As Boolean


        Dim compressedMS As IO.MemoryStream
        Dim deflStream As DeflateStream
        Dim ioBytesRead As Integer
        Dim ioByteBuffer() As Byte


        decompressedByteCount = 0
        ' compressedByteCount must be at least 2: a smaller value gives MemoryStream a negative
        ' capacity, and it throws.
        compressedMS = New IO.MemoryStream(compressedByteCount - 2)  'need to skip first two bytes

        'Copy bytes from inpBytes() to memory stream
        compressedMS.Position = 0
        ' Copies compressedByteCount - 2 bytes starting at index 2. For a 10-byte input that is 8
        ' bytes, indexes 2 to 9, so the array must be at least compressedByteCount long.
        compressedMS.Write(compressedBytes, 2, compressedByteCount - 2)
        compressedMS.Flush()

        'Create DeflateStream that wraps MemoryStream
        compressedMS.Position = 0
        ' Position has to be back at 0 before wrapping, or the inflater would start at the end of
        ' what was just written. Passing False for leaveOpen makes closing deflStream also close
        ' compressedMS.
        deflStream =
            New DeflateStream(compressedMS, CompressionMode.Decompress, False)
        deflStream.Flush()

        'read entire DeflateStream into decompressedBytes
        ReDim ioByteBuffer(1000)
        decompressedByteCount = 0
        ' Reads in chunks of up to 1001 bytes, because ReDim(1000) gives indexes 0 to 1000, until
        ' Read returns 0. Each chunk extends decompressedBytes to exactly the bytes seen so far. A
        ' first read of 1001 sets the upper bound to 1000 and the count to 1001; a second read of
        ' 300 raises the bound to 1300 and copies at index 1001.
        While True

            ioBytesRead = deflStream.Read(ioByteBuffer, 0, ioByteBuffer.Length)
            If ioBytesRead < 1 Then Exit While

            ReDim Preserve decompressedBytes(decompressedByteCount - 1 + ioBytesRead)
            Array.Copy(ioByteBuffer, 0, decompressedBytes, decompressedByteCount, ioBytesRead)
            decompressedByteCount += ioBytesRead
        End While
        ' Once any chunk has been read, this equals the running count, because each ReDim Preserve
        ' sized the array exactly.
        decompressedByteCount = decompressedBytes.Length

        'clean up 
        compressedMS.Close()
        compressedMS.Dispose()

        deflStream.Close()
        deflStream.Dispose()

        ' Always True; any failure leaves the function as an exception rather than a False result.
        Return True

    End Function

#End Region
#Region "Lempel-Ziv-Welch"

    ''' <summary>
    ''' Gives entryString the next free code, which is the current entry count, so after ClearDict
    ''' the first learned string gets 258. Hashtable.Add throws on a key that is already present, so
    ''' callers add only strings that FindMatchInDict has just reported missing.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_AddTableEntry(ByRef theDict As Hashtable, entryString As String)

        Dim i As Integer
        Dim count As Integer

        count = theDict.Count
        theDict.Add(entryString, theDict.Count)
    End Sub

    ''' <summary>
    ''' Resets the compressor dictionary to the state the decoder expects after a clear code: codes
    ''' 0 to 255 for the one-character strings Chr(0) to Chr(255), then two placeholder entries.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_ClearDict(ByRef theDict As Hashtable)

        Dim i As Integer

        theDict.Clear()
        For i = 0 To 255
            theDict.Add(CStr(Chr(i)), theDict.Count)
        Next

        ' Each New Object is a distinct key that no string lookup can equal. Codes 256 and 257 are
        ' therefore counted but never returned as matches, and the next string added gets 258.
        theDict.Add(New Object, theDict.Count)      'reserving code 256 for clear dictionary
        theDict.Add(New Object, theDict.Count)      'reserving code 257 for EOD
    End Sub

    ''' <summary>
    ''' Returns the code for a string, or -1 when it has none. A single character is never looked
    ''' up: its code is its Asc value, which relies on Asc undoing the Chr used to build the
    ''' strings, so 0 to 255 always match. Longer strings, and the empty string, go through the
    ''' Hashtable, and an exception during lookup is also reported as -1.
    ''' </summary>
    Function StreamFilter_LZW_CompressBytes_FindMatchInDict(ByRef theDict As Hashtable, inpChars As String) As Integer

        Dim i As Integer
        Dim idxObj As Object
        Dim idxInt As Integer


        If inpChars.Length = 1 Then           'check for single character match
            Return Asc(inpChars)
        Else                                  'check for multicharacter match
            idxObj = Nothing

            Try
                If theDict.ContainsKey(inpChars) Then
                    idxObj = theDict(inpChars)
                    If IsNothing(idxObj) Then
                        Return -1
                    End If
                Else
                    Return -1
                End If
            Catch ex As Exception
                Return -1
            End Try
            ' The stored value is the Integer count taken when the entry was added.
            idxInt = CType(idxObj, Integer)
            Return idxInt
        End If

    End Function

    ''' <summary>
    ''' Greedy LZW. theInpChars holds the longest prefix known to the dictionary, and each input
    ''' byte is appended to it as a trial string. On a miss, the prefix's code is written, the trial
    ''' string becomes a new entry, and the prefix restarts with that byte. Bytes are carried as
    ''' Chars made by Chr, so strings double as byte sequences. The stream starts with a clear code
    ''' and ends with 257. The loops bound on inpBytes.Length, so inpNumBytes does not limit the
    ''' input.
    ''' </summary>
    Public Function StreamFilter_LZW_CompressBytes(ByRef inpBytes() As Byte, inpNumBytes As Integer, ByRef retBytes() As Byte,
         ByRef retNumBytes As Integer,
           Optional maxBits As Integer = 12, Optional flagEarlyChange As Boolean = True) As Boolean


        Dim dict As New Hashtable
        Dim numBits As Integer
        Dim theBitArray As BitArray
        Dim bitArrayIdx As Integer
        Dim ioByteIdx As Integer
        Dim theInpChars As StringBuilder
        Dim workingString As String
        Dim codeWord As Integer
        Dim currByte As Byte
        Dim theChar As Char
        Dim totalBitsWrittenOut As Integer
        Dim numMatchBits As Integer
        Dim numInputBits As Integer
        Dim currCompressionRatio As Double


        StreamFilter_LZW_CompressBytes_ClearDict(dict)
        numBits = 9
        ' A first guess of 6 bits per input byte. The output helpers extend it when a code may not
        ' fit, and it is cut to the bits written before conversion.
        theBitArray = New BitArray(inpBytes.Length * 6)    'not sure what to initially size this to
        bitArrayIdx = 0

        'start out with Clear Dictionary code
        StreamFilter_LZW_CompressBytes_OutputSpecialCode(256, numBits,
            theBitArray, bitArrayIdx)
        ioByteIdx = 0
        ' Reads inpBytes(0) unconditionally, so the input must hold at least one byte; an empty
        ' array throws IndexOutOfRangeException.
        theInpChars = New StringBuilder(CStr(Chr(inpBytes(ioByteIdx))))
        ioByteIdx += 1
        workingString = ""
        numInputBits = 8
        totalBitsWrittenOut = 0
        currCompressionRatio = 1.0
        If (totalBitsWrittenOut > 0) Then
            If (numBits > 11) Then
                currCompressionRatio = numInputBits / totalBitsWrittenOut
            End If
        End If

        codeWord = -1

        ' Tracing "ABAB": prefix A. AB misses, so 65 is written, AB becomes 258, prefix B. BA
        ' misses, so 66 is written, BA becomes 259, prefix A. AB hits, prefix AB. Input ends, and
        ' the flush writes 258, then 257. With the leading clear, the output is 256, 65, 66, 258,
        ' 257, each 9 bits.
        While (ioByteIdx < inpBytes.Length)

            theChar = Chr(inpBytes(ioByteIdx))
            workingString = theInpChars.ToString() & theChar
            codeWord = StreamFilter_LZW_CompressBytes_FindMatchInDict(dict, workingString)
            ' -1 means the trial string is new, so the current prefix, which is in the dictionary,
            ' is emitted.
            If codeWord = -1 Then
                StreamFilter_LZW_CompressBytes_OutputCodeWord(theInpChars.ToString(),
                       dict, numBits, theBitArray, bitArrayIdx)
                totalBitsWrittenOut += numBits
                StreamFilter_LZW_CompressBytes_AddTableEntry(dict, workingString)
                ' The prefix restarts as just the byte that caused the miss; setting Chars(0) and
                ' then Length = 1 reuses the builder.
                theInpChars.Chars(0) = theChar
                theInpChars.Length = 1
            Else
                theInpChars.Append(theChar)
            End If
            ioByteIdx += 1

            ' Leaving here on the last byte skips the table-full and width checks, so they run
            ' only while more input remains. The pending prefix is written after the loop.
            If ioByteIdx >= inpBytes.Length Then
                Exit While
            End If

            ' With maxBits 12, this fires when the dictionary reaches 4094 entries. The clear code
            ' is written at the current width, then the dictionary and width return to their
            ' starting state, as the decompressor's do when it reads 256.
            If dict.Count >= (2 ^ maxBits) - 2 Then
                StreamFilter_LZW_CompressBytes_OutputSpecialCode(256, numBits,
                   theBitArray, bitArrayIdx)
                StreamFilter_LZW_CompressBytes_ClearDict(dict)
                numBits = 9
                totalBitsWrittenOut = 0
                numInputBits = 8
            End If

            ' The width grows once the entry count reaches 2^numBits (512 for 9 bits) with
            ' flagEarlyChange, or exceeds it (513) without. The decompressor adds each entry one
            ' code later than this loop, so its thresholds sit one lower, at 511 and 512. The flag
            ' must match on both sides, or the code widths drift apart.
            If flagEarlyChange Then      'this is similar to Adoby Acrobat PDFwriter, but does not match PDF Spec
                If dict.Count >= (2 ^ numBits) - 0 Then numBits += 1
            Else                         'this is LZW as specified in PDF Spec
                If dict.Count > (2 ^ numBits) - 0 Then numBits += 1
            End If

        End While                       'ioByteIdx < inpbytes.Length

        'flush out partial codeword - off end of loop
        If (theInpChars.Length > 0) Then
            ' Writes the pending prefix. A single leftover character always matches through Asc.
            codeWord = StreamFilter_LZW_CompressBytes_FindMatchInDict(dict, theInpChars.ToString)
            If (codeWord = -1) Then
                StreamFilter_LZW_CompressBytes_AddTableEntry(dict, theInpChars.ToString)
                theInpChars.Length -= 1
                StreamFilter_LZW_CompressBytes_OutputCodeWord(theInpChars.ToString,
                        dict, numBits, theBitArray, bitArrayIdx)
                totalBitsWrittenOut += numBits
            Else
                StreamFilter_LZW_CompressBytes_OutputCodeWord(theInpChars.ToString,
                        dict, numBits, theBitArray, bitArrayIdx)
                totalBitsWrittenOut += numBits
            End If
        End If

        'write out EOF
        StreamFilter_LZW_CompressBytes_OutputSpecialCode(257, numBits,
          theBitArray, bitArrayIdx)

        ' Cuts the bit array to the bits actually written, dropping unused growth space, so only
        ' real codes are packed into retBytes.
        theBitArray.Length = bitArrayIdx
        BitArray_ConvertToByteArray(theBitArray, 0, retBytes)
        retNumBytes = retBytes.Length

        Return True


    End Function

    ''' <summary>
    ''' Writes the code of codewordInpChars at the current width into outBitArray at outBitIdx and
    ''' advances the index, so successive calls pack codes back to back across byte boundaries.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_OutputCodeWord(codewordInpChars As String, ByRef theDict As Hashtable, numBits As Integer, ByRef outBitArray As BitArray, ByRef outBitIdx As Integer)

        Dim codeVal As Integer
        Dim tmpBitArray As BitArray
        Dim i As Integer

        codeVal = StreamFilter_LZW_CompressBytes_FindMatchInDict(theDict, codewordInpChars)

        ' Strings never map to 256 or 257, since single characters give 0 to 255 and learned
        ' strings start at 258. The message box only reports it, and the code is still written.
        If (codeVal = 256) Or (codeVal = 257) Then
            MsgBox("LZWcompress - generated reserved code " & codeVal)
        End If

        tmpBitArray = BitArray_GetBitsFromLong(codeVal, numBits)

        ' Extends the array by 10000 bits when the write position nears its end, so the
        ' compressor's starting size is only a guess.
        If (outBitArray.Length < outBitIdx + numBits - 1) Then
            outBitArray.Length = outBitArray.Length + 10000
        End If
        BitArray_SetBits(outBitArray, tmpBitArray, outBitIdx, numBits)
        outBitIdx += numBits

    End Sub

    ''' <summary>
    ''' Writes a clear or end code the same way, at whatever width is current, so the decoder must
    ''' read it at that width too. Growth here is 1000 bits.
    ''' </summary>
    Private Sub StreamFilter_LZW_CompressBytes_OutputSpecialCode(codeVal As Integer, numBits As Integer, ByRef outBitArray As BitArray, ByRef outBitIdx As Integer)

        Dim newCodeVal As Integer
        Dim tmpBitArray As BitArray
        Dim i As Integer

        newCodeVal = codeVal
        tmpBitArray = BitArray_GetBitsFromLong(newCodeVal, numBits)

        If (outBitArray.Length < outBitIdx + numBits - 1) Then
            outBitArray.Length = outBitArray.Length + 1000
        End If
        BitArray_SetBits(outBitArray, tmpBitArray, outBitIdx, numBits)
        outBitIdx += numBits

    End Sub

    ''' <summary>
    ''' Decompressor table reset. Entries 0 to 255 are filled only on the first call, detected by
    ''' entry 1 not yet being Chr(1). Later clears keep them and just set the count back to 258, so
    ''' entries from 258 up are overwritten as new ones are learned. Slots 256 and 257 are never
    ''' filled.
    ''' </summary>
    Private Sub StreamFilter_LZW_DecompressBytes_ClearTable(ByRef dictTable() As String, ByRef dictTableEntryCount As Integer)

        Dim i As Integer

        If (dictTable(1) <> Chr(1)) Then
            For i = 0 To 255
                dictTable(i) = Chr(i)
            Next
        End If
        dictTableEntryCount = 258      'now contains indexes 0 through 257

    End Sub

    ''' <summary>
    ''' Appends at dictTableEntryCount. Once all 2^maxBits slots are used, further entries are
    ''' silently dropped.
    ''' </summary>
    Private Sub StreamFilter_LZW_DecompressBytes_AddTableEntry(ByRef dictTable() As String, ByRef dictTableEntryCount As Integer, entryString As String)

        If (dictTableEntryCount = dictTable.Length) Then
            Exit Sub
        End If

        dictTable(dictTableEntryCount) = entryString
        dictTableEntryCount += 1

    End Sub

    ''' <summary>
    ''' Reads codes from the bit stream, starting at 9 bits, and rebuilds the output by the usual
    ''' LZW rule: each code after the first adds an entry made of the previous string plus the first
    ''' character of the current one. Clear codes reset the table and width; the end code 257 stops
    ''' decoding. Characters are turned back into bytes with Asc. The whole inpBytes array is read
    ''' regardless of inpNumBytes.
    ''' </summary>
    Public Function StreamFilter_LZW_DecompressBytes(ByRef inpBytes() As Byte, inpNumBytes As Integer,
            ByRef retBytes() As Byte, ByRef retNumBytes As Integer,
            Optional maxBits As Integer = 12, Optional flagEarlyChange As Boolean = True) As Boolean


        ' One slot per possible code: 4096 strings for the default maxBits of 12.
        Dim dictTable(CInt(Pow(2, maxBits)) - 1) As String
        Dim dictTableEntryCount As Integer = 0
        Dim theBitArray As BitArray
        Dim bitArrayIdx As Integer
        Dim i As Integer
        Dim j As Integer
        Dim tmpBitArray As BitArray
        Dim prevString As String
        Dim currString As String
        Dim retStr As StringBuilder
        Dim prevCode As Integer
        Dim inpCode As Integer
        Dim numBits As Integer
        Dim flagFirstTime As Boolean
        Dim outStr As String


        StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictTableEntryCount)
        theBitArray = New BitArray(inpBytes.Length * 8)    'not sure what to initially size this to
        bitArrayIdx = 0
        ' Unpacks every input byte into 8 bits; the bit order within each byte is whatever
        ' BitArray_GetBitsFromLong produces.
        For i = 0 To inpBytes.Length - 1
            tmpBitArray = BitArray_GetBitsFromLong(inpBytes(i), 8)
            For j = 0 To 7
                theBitArray(i * 8 + j) = tmpBitArray(j)
            Next
        Next

        retStr = New StringBuilder
        numBits = 9
        ' A stream may begin with a clear code. If the first 9-bit code is 256 it is skipped;
        ' otherwise the same code is read again below. Either way, the first real code is output
        ' as-is and adds no entry.
        prevCode = BitArray_GetLongFromBits(theBitArray, bitArrayIdx, numBits)
        prevString = dictTable(prevCode)
        If (prevCode = 256) Then
            bitArrayIdx += numBits
        End If
        prevCode = BitArray_GetLongFromBits(theBitArray, bitArrayIdx, numBits)
        prevString = dictTable(prevCode)
        retStr.Append(prevString)
        bitArrayIdx += numBits

        flagFirstTime = False
        inpCode = 0
        currString = ""
        ' Continues while more than numBits bits remain, so padding in the last byte is not read
        ' as a code. Normally the end code 257 stops the loop first.
        While bitArrayIdx + numBits < theBitArray.Length

            inpCode = BitArray_GetLongFromBits(theBitArray, bitArrayIdx, numBits)
            ' Read before the code is checked. For a code equal to the next free slot, this entry
            ' is not set yet, and it is replaced after the entry is added.
            currString = dictTable(inpCode)
            bitArrayIdx += numBits
            flagFirstTime = False

            ' Setting prevCode to 256 makes the next code output-only, as the first code of the
            ' stream is, because the compressor adds no entry before its first code after a clear.
            If (inpCode = 256) Then
                StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictTableEntryCount)
                numBits = 9
                prevCode = 256
            ElseIf (inpCode = 257) Then
                Exit While
            Else

                If (inpCode > dictTableEntryCount) Then
                End If

                If (prevCode = 256) Then
                    ' First code after a clear: output it without adding an entry.
                    retStr.Append(currString)
                ElseIf (inpCode = dictTableEntryCount) Then
                    StreamFilter_LZW_DecompressBytes_AddTableEntry(dictTable,
                             dictTableEntryCount, prevString + Left(prevString, 1))
                    retStr.Append(prevString + Left(prevString, 1))
                    ' Re-reads the slot just filled, so prevString for the next step is the full
                    ' new string.
                    currString = dictTable(inpCode)
                Else
                    ' Normal case: rebuilds the entry the compressor made one step earlier from
                    ' the previous string plus the first character of this one.
                    StreamFilter_LZW_DecompressBytes_AddTableEntry(dictTable,
                              dictTableEntryCount, prevString + Left(currString, 1))
                    retStr.Append(currString)
                End If
                prevCode = inpCode
                prevString = currString

                ' With flagEarlyChange, the next code is read at 10 bits once the table holds 511
                ' entries, otherwise once it holds 512. These sit one below the compressor's 512
                ' and 513 because this table trails the compressor's by one entry.
                If flagEarlyChange Then      'this is similar to Adoby Acrobat PDFwriter, but does not match PDF Spec
                    If dictTableEntryCount >= ((1 << numBits) - 1) Then numBits += 1
                Else                         'this is LZW as specified in PDF Spec
                    If dictTableEntryCount >= ((1 << numBits) - 0) Then numBits += 1
                End If
                ' Reached when the stream goes past the largest width without a clear code; the
                ' message box reports it and the table is reset here.
                If (numBits > maxBits) Then
                    MsgBox("LZW Decompress - Table is full.")
                    StreamFilter_LZW_DecompressBytes_ClearTable(dictTable, dictTableEntryCount)
                    numBits = 9
                End If
            End If                  'If inpCode = 256

        End While

        outStr = retStr.ToString
        ' Converts each character back to a byte with Asc. An empty result gives ReDim
        ' retBytes(-1), a zero-length array.
        ReDim retBytes(retStr.Length - 1)
        For i = 0 To retStr.Length - 1
            retBytes(i) = Asc(retStr.Chars(i))
        Next
        retNumBytes = retBytes.Length

        Return True

    End Function
#End Region
#End Region


#Region "file compression...."

#End Region
#Region "File Filters.."
#End Region
#Region "Misc File API code"

    ''' <summary>
    ''' PNG filter type 0 reversal: the row is copied unchanged, so outRowBytes always has the
    ''' length of currRowBytes. numColumns and bitsPerPixel do not affect the result.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG0_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte,
            numColumns As Integer, bitsPerPixel As Integer)

        Dim currRowByteCount As Integer


        currRowByteCount = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length - 1)
        System.Array.Copy(currRowBytes, 0, outRowBytes, 0, outRowBytes.Length)

    End Sub
    ''' <summary>
    ''' PNG filter type 1 reversal. outRowBytes is sized to the row before ArrayB_DeDifference_Horz
    ''' fills it.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG1_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte,
               numColumns As Integer, bitsPerPixel As Integer)

        Dim currRowByteCount As Integer

        currRowByteCount = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length - 1)

        ArrayB_DeDifference_Horz(currRowBytes, outRowBytes, numColumns, bitsPerPixel)

    End Sub
    ''' <summary>
    ''' PNG filter type 2 reversal: each byte gets the byte directly above added, modulo 256, so
    ''' prevRowBytes should be the reconstructed previous row, at least as long as currRowBytes.
    ''' Each Case handles one pixel, advancing j inside it while the For adds the last step. A row
    ''' length that is not a multiple of the pixel size reads past the end. A bitsPerPixel other
    ''' than 8, 16, 24 or 32 matches no Case and leaves the row all zeros.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG2_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte,
           ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)

        Dim currByte As Integer
        Dim priorRowByte1, priorRowByte2, priorRowByte3, priorRowByte4 As Byte
        Dim outByte As Integer
        Dim j As Integer

        priorRowByte1 = 0
        priorRowByte2 = 0
        priorRowByte3 = 0
        priorRowByte4 = 0
        ReDim outRowBytes(currRowBytes.Length - 1)

        For j = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    priorRowByte1 = prevRowBytes(j)
                    ' Example: 200 + 100 = 300, which wraps to 44.
                    outByte = CInt(currRowBytes(j)) + priorRowByte1
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                Case 16
                    priorRowByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte1
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte2 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte2
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                Case 24
                    priorRowByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte1
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte2 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte2
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte3 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte3
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                Case 32
                    priorRowByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte1
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte2 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte2
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte3 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte3
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
                    j += 1
                    priorRowByte4 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) + priorRowByte4
                    If (outByte > 255) Then
                        outByte = outByte - 256
                    End If
                    outRowBytes(j) = outByte
            End Select
        Next

    End Sub
    ''' <summary>
    ''' PNG filter type 3 reversal: each byte adds the floor of the average of its left and up
    ''' neighbours. Left is kept per byte position within the pixel (prevLeftByte1 to 4), holding
    ''' the reconstructed byte one pixel back and starting at 0, so the first pixel of a row
    ''' averages with 0. The row-length and bitsPerPixel rules of the type 2 reversal apply here
    ''' too.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG3_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte,
         ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)

        Dim prevUpByte, prevLeftByte1, prevLeftByte2, prevLeftByte3, prevLeftByte4 As Byte
        Dim j As Integer

        prevUpByte = 0
        prevLeftByte1 = 0
        prevLeftByte2 = 0
        prevLeftByte3 = 0
        prevLeftByte4 = 0
        ReDim outRowBytes(currRowBytes.Length - 1)

        For j = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte)
                    ' Keeps the reconstructed value, not the filtered one, as the next pixel's
                    ' left neighbour.
                    prevLeftByte1 = outRowBytes(j)
                Case 16
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte)
                    prevLeftByte2 = outRowBytes(j)
                Case 24
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte)
                    prevLeftByte2 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte3, prevUpByte)
                    prevLeftByte3 = outRowBytes(j)
                Case 32
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte)
                    prevLeftByte2 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte3, prevUpByte)
                    prevLeftByte3 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    outRowBytes(j) = ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte4, prevUpByte)
                    prevLeftByte4 = outRowBytes(j)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' PNG filter type 4 reversal using the Paeth predictor. Up-left is the byte numBytesPerPixel
    ''' back in prevRowBytes, or 0 within the first pixel. Left is the reconstructed byte one pixel
    ''' back in the same lane, also 0 at the row start. Each Case handles one pixel and advances j
    ''' itself, as in the other reversals.
    ''' </summary>
    Public Sub ArrayB_DeDifference_PNG4_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte,
          ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)

        Dim prevUpByte, prevUpLeftByte As Byte
        Dim prevLeftByte1, prevLeftByte2, prevLeftByte3, prevLeftByte4 As Byte
        Dim numBytesPerPixel As Integer
        Dim j As Integer

        prevUpByte = 0
        prevLeftByte1 = 0
        prevLeftByte2 = 0
        prevLeftByte3 = 0
        prevLeftByte4 = 0
        prevUpLeftByte = 0
        ReDim outRowBytes(currRowBytes.Length - 1)
        numBytesPerPixel = (bitsPerPixel \ 8)

        For j = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    prevUpByte = prevRowBytes(j)
                    ' The first pixel has no column to its left, so up-left counts as 0, matching
                    ' the left value's start of 0.
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte, prevUpLeftByte)
                    prevLeftByte1 = outRowBytes(j)
                Case 16
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte, prevUpLeftByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte, prevUpLeftByte)
                    prevLeftByte2 = outRowBytes(j)
                Case 24
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte, prevUpLeftByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte, prevUpLeftByte)
                    prevLeftByte2 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte3, prevUpByte, prevUpLeftByte)
                    prevLeftByte3 = outRowBytes(j)
                Case 32
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte1, prevUpByte, prevUpLeftByte)
                    prevLeftByte1 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte2, prevUpByte, prevUpLeftByte)
                    prevLeftByte2 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte3, prevUpByte, prevUpLeftByte)
                    prevLeftByte3 = outRowBytes(j)
                    j += 1
                    prevUpByte = prevRowBytes(j)
                    If j < numBytesPerPixel Then
                        prevUpLeftByte = 0
                    Else
                        prevUpLeftByte = prevRowBytes(j - numBytesPerPixel)
                    End If
                    outRowBytes(j) = ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currRowBytes(j), prevLeftByte4, prevUpByte, prevUpLeftByte)
                    prevLeftByte4 = outRowBytes(j)
            End Select
        Next

    End Sub


    ''' <summary>
    ''' Average predictor byte: floor((left + up) / 2) is added to currByte with wraparound. Both
    ''' inputs are 0 to 255, so the sum is at most 510 and the average at most 255. Example: left 10
    ''' and up 21 give 31, average 15; a filtered byte of 250 becomes 265, which wraps to 9.
    ''' </summary>
    Public Function ArrayB_DeDifference_PNG3_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer,
          prevVbyte As Integer) As Byte

        Dim avgVal, avgVal2 As Integer
        Dim avgVal1 As Double
        Dim outByte As Integer

        avgVal = prevHbyte + prevVbyte
        avgVal1 = avgVal / 2
        avgVal2 = avgVal \ 2
        If avgVal2 > avgVal1 Then
            avgVal2 -= 1
        End If
        avgVal2 = avgVal2 Mod 256

        outByte = currByte + avgVal2
        If (outByte > 255) Then
            outByte = outByte - 256
        End If
        Return outByte

    End Function

    ''' <summary>
    ''' Paeth predictor byte: p = left + up - upLeft, and whichever of left, up or upLeft is closest
    ''' to p is added to currByte modulo 256. By the order of tests, ties go to left first, then up.
    ''' Example: left 50, up 60, upLeft 40 give p 70 and distances 20, 10, 30, so up (60) is chosen,
    ''' and a filtered 200 becomes 260, wrapping to 4.
    ''' </summary>
    Public Function ArrayB_DeDifference_PNG4_GetRowBytes_GetByte(currByte As Integer, prevHbyte As Integer,
           prevVbyte As Integer, prevVbyteLeft As Integer) As Byte

        Dim baseByte, pA, pB, pC, baseVal As Integer
        Dim outByte As Integer

        baseByte = prevHbyte + prevVbyte - prevVbyteLeft
        pA = Abs(baseByte - prevHbyte)
        pB = Abs(baseByte - prevVbyte)
        pC = Abs(baseByte - prevVbyteLeft)
        baseVal = 0
        If (pA <= pB) And (pA <= pC) Then
            baseVal = prevHbyte
        ElseIf pB <= pC Then
            baseVal = prevVbyte
        Else
            baseVal = prevVbyteLeft
        End If

        outByte = currByte + baseVal
        If (outByte > 255) Then
            outByte = outByte - 256
        End If
        Return outByte

    End Function

#Region "Bitmap specific.."

    ''' <summary>
    ''' PNG filter type 0 encoding: the output row is one byte longer, with the filter type 0 in
    ''' front and the row bytes copied after it unchanged.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG0_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte,
            numColumns As Integer, bitsPerPixel As Integer)

        Dim currRowByteCount As Integer


        currRowByteCount = numColumns * (bitsPerPixel \ 8)
        ReDim outRowBytes(currRowBytes.Length + 1 - 1)
        outRowBytes(0) = 0
        System.Array.Copy(currRowBytes, 0, outRowBytes, 1, currRowBytes.Length)

    End Sub
    ''' <summary>
    ''' PNG filter type 1 encoding: each byte minus the raw byte one pixel to its left, modulo 256,
    ''' written one place later, behind the type byte 1. Left values come from currRowBytes itself,
    ''' per byte lane, starting at 0, so the decoder can rebuild them from left to right. Example:
    ''' 10 then 5 in the same lane give 10, then 5 - 10 = -5, stored as 251. Other bitsPerPixel
    ''' values leave only the type byte and zeros.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG1_GetRowBytes(ByRef currRowBytes() As Byte, ByRef outRowBytes() As Byte,
           numColumns As Integer, bitsPerPixel As Integer)

        Dim priorRowHByte1, priorRowHByte2, priorRowHByte3, priorRowHByte4 As Byte
        Dim outByte As Integer
        Dim j As Integer


        priorRowHByte1 = 0
        priorRowHByte2 = 0
        priorRowHByte3 = 0
        priorRowHByte4 = 0
        ReDim outRowBytes(currRowBytes.Length + 1 - 1)
        outRowBytes(0) = 1

        For j = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    outByte = CInt(currRowBytes(j)) - priorRowHByte1
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte1 = currRowBytes(j)
                Case 16
                    outByte = CInt(currRowBytes(j)) - priorRowHByte1
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte1 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte2
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte2 = currRowBytes(j)
                Case 24
                    outByte = CInt(currRowBytes(j)) - priorRowHByte1
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte1 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte2
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte2 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte3
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte3 = currRowBytes(j)
                Case 32
                    outByte = CInt(currRowBytes(j)) - priorRowHByte1
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte1 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte2
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte2 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte3
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte3 = currRowBytes(j)
                    j += 1
                    outByte = CInt(currRowBytes(j)) - priorRowHByte4
                    If outByte < 0 Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    priorRowHByte4 = currRowBytes(j)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' PNG filter type 2 encoding: each byte minus the byte directly above in prevRowBytes, modulo
    ''' 256, behind the type byte 2. prevLeftByte1 to 3 here also take bytes from prevRowBytes, so
    ''' every lane subtracts the byte above. With the unfiltered previous row passed in, the type 2
    ''' reversal restores the original: 44 - 100 wraps to 200, and 200 + 100 wraps back to 44.
    ''' </summary>
    Public Sub ArrayB_PerformDifferencing_PNG2_GetRowBytes(ByRef currRowBytes() As Byte, ByRef prevRowBytes() As Byte,
           ByRef outRowBytes() As Byte, numColumns As Integer, bitsPerPixel As Integer)

        Dim prevUpByte, prevLeftByte1, prevLeftByte2, prevLeftByte3 As Byte
        Dim outByte As Integer
        Dim j As Integer

        prevUpByte = 0
        prevLeftByte1 = 0
        prevLeftByte2 = 0
        prevLeftByte3 = 0
        ReDim outRowBytes(currRowBytes.Length + 1 - 1)
        outRowBytes(0) = 2

        For j = 0 To currRowBytes.Length - 1
            Select Case bitsPerPixel
                Case 8
                    prevUpByte = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevUpByte
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                Case 16
                    prevUpByte = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevUpByte
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte1
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                Case 24
                    prevUpByte = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevUpByte
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte1
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte2 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte2
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                Case 32
                    prevUpByte = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevUpByte
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte1 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte1
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte2 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte2
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
                    j += 1
                    prevLeftByte3 = prevRowBytes(j)
                    outByte = CInt(currRowBytes(j)) - prevLeftByte3
                    If (outByte < 0) Then
                        outByte = 256 + outByte
                    End If
                    outRowBytes(j + 1) = outByte
            End Select
        Next

    End Sub

#End Region
#End Region
#End Region
End Module
