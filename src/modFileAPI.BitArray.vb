Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.IO.Compression
Imports System.IO.Packaging

Partial Module modFileAPI

#Region "Declarations and API"
    Private Structure FileAPI_MemFile
        Dim fileBytes() As Byte
        Dim fileName As String
        Dim filePos As Long
        Dim fileLength As Long
        Dim fileActiveFlag As Integer
        Dim fileWindowOffset As Long
    End Structure

    Public Structure StreamFilterTaskResult
        Dim compressedBytes() As Byte
        Dim compressedByteCount As Integer
        Dim compressedSuccess As Boolean
    End Structure

    ''' <summary>
    ''' BitArray_AppendBytes reads indices 7 down to 0 of this array as bit masks, so it must hold
    ''' at least 8 entries and be assigned before that call.
    ''' </summary>
    Private BitArray_TwoPowersBYTE As Byte()

#End Region

#Region "BYTES API"
    Public Function ArrayB_GetString(ByRef byteArray() As System.Byte, ByVal strStartPos As System.Int32, _
        ByVal strLength As System.Int32) As System.String

        ' Decoding uses the process default encoding, so the same bytes can give different strings
        ' on hosts with different defaults.
        Return System.Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)

    End Function


    ''' <summary>
    ''' Appends one timestamped line to a text file and returns whether or not the write succeeded.
    ''' </summary>
    Public Sub LogFile_AddEntry(ByVal logFN As String, ByVal logText As String)

        Dim logTS As Date = Now()

        ' In Visual Basic Nothing also equals "", so a null name takes this path too: one file per
        ' calendar month, in the application's directory, named after the assembly.
        If logFN = "" Then
            logFN = My.Application.Info.DirectoryPath
            If Not logFN.EndsWith("\") Then logFN &= "\"
            logFN &= "AppLog_" & My.Application.Info.AssemblyName & "_" & _
                Format(logTS.Year, "0000") & "-" & Format(logTS.Month, "00") & ".txt"
        End If

        ' Each entry gets a "yyyy-MM-dd HH:mm:ss " prefix and ends with CRLF, so entries stay one
        ' per line.
        logText = Format(logTS.Year, "0000") & "-" & Format(logTS.Month, "00") & "-" & _
            Format(logTS.Day, "00") & " " & Format(logTS.Hour, "00") & ":" & _
            Format(logTS.Minute, "00") & ":" & Format(logTS.Second, "00") & " " & logText & vbCrLf

        ' Any exception from the append is swallowed, so a failed write loses the entry without
        ' telling the caller.
        Try
            System.IO.File.AppendAllText(logFN, logText)

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "BITS API"

    ''' <summary>
    ''' Overwrites bits idxPos to idxPos + numBitsToWrite - 1 with the first numBitsToWrite bits of
    ''' bitsToAdd, growing bits as needed. A count below 1 means all of bitsToAdd.
    ''' </summary>
    Public Sub BitArray_SetBits(ByRef bits As System.Collections.BitArray, ByRef bitsToAdd As System.Collections.BitArray, _
        ByVal idxPos As System.Int32, Optional ByVal numBitsToWrite As System.Int32 = -1)

        Dim i As System.Int32
        Dim currLen As System.Int32

        If numBitsToWrite < 1 Then numBitsToWrite = bitsToAdd.Length


        If IsNothing(bits) Then
            bits = New System.Collections.BitArray(numBitsToWrite)
        Else
            currLen = bits.Length
        End If

        ' Raising Length fills the new positions with False. So a gap before idxPos reads as
        ' zeros, including when the array was just created.
        If bits.Length < idxPos + numBitsToWrite Then
            bits.Length = idxPos + numBitsToWrite
        End If

        For i = 0 To numBitsToWrite - 1
            bits.Set(idxPos + i, bitsToAdd(i))
        Next i

    End Sub


    ''' <summary>
    ''' Same placement as BitArray_SetBits, but each character "1" sets True and any other character
    ''' sets False, so "1x0" writes True, False, False.
    ''' </summary>
    Public Sub BitArray_SetBitsByString(ByRef bits As System.Collections.BitArray, ByRef bitsToAdd As System.String, _
      ByVal idxPos As System.Int32)

        Dim i As System.Int32
        Dim currLen As System.Int32

        Dim numBitsToWrite As System.Int32 = bitsToAdd.Length

        If IsNothing(bits) Then
            bits = New System.Collections.BitArray(numBitsToWrite)
        Else
            currLen = bits.Length
        End If

        If bits.Length < idxPos + numBitsToWrite Then
            bits.Length = idxPos + numBitsToWrite
        End If


        Dim oneStr As Char = CChar("1")

        For i = 0 To numBitsToWrite - 1
            If bitsToAdd(i) = oneStr Then
                bits.Set(idxPos + i, True)
            Else
                bits.Set(idxPos + i, False)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Converts the pattern to bits at index 0, then compares it against bitsArray from
    ''' bitsStartPos. bitsArray must hold at least bitsStartPos + pattern length bits.
    ''' </summary>
    Public Function BitArray_CompareToString(ByVal bitsArray As System.Collections.BitArray, ByVal bitsStartPos As System.Int32, _
      ByVal compareToString As System.String) As Boolean

        Dim tmpBits As New System.Collections.BitArray(0)
        BitArray_SetBitsByString(tmpBits, compareToString, 0)

        Return BitArray_CompareSection(bitsArray, bitsStartPos, tmpBits, 0, compareToString.Length)

    End Function


    ''' <summary>
    ''' Compares compareLen bits pairwise and stops at the first difference. A compareLen of 0 or
    ''' less returns True.
    ''' </summary>
    Public Function BitArray_CompareSection(ByVal bits1 As System.Collections.BitArray, ByVal bits1startPos As System.Int32, _
        ByVal bits2 As System.Collections.BitArray, ByVal bits2startPos As System.Int32, _
            ByVal compareLen As System.Int32) As Boolean

        Dim i As System.Int32

        For i = 0 To compareLen - 1

            If Not (bits1(bits1startPos + i) = bits2(bits2startPos + i)) Then
                Return False
            End If

        Next i

        'if we make it this far, return True
        Return True
    End Function


    ''' <summary>
    ''' numBitsInArray is the count the shift is based on. Example: 10 bits, start 2, remove 3 gives
    ''' 5 trailing bits; indices 5 to 9 move to 2 to 6, then Length drops by 3.
    ''' </summary>
    Public Sub BitArray_RemoveBits(ByRef bits As System.Collections.BitArray, ByVal numBitsInArray As System.Int32, _
        ByVal rmStartIdx As System.Int32, ByVal rmNumToRemove As System.Int32)

        Dim bitsStartPos As System.Int32 = rmStartIdx
        Dim i As System.Int32
        Dim numOrigAftEnd As System.Int32
        Dim numToMove As System.Int32

        numOrigAftEnd = numBitsInArray - (bitsStartPos + rmNumToRemove)

        ' With no bits after the removed range this is -1, and the copy loop does not run.
        numToMove = numOrigAftEnd - 1

        For i = 0 To numToMove
            bits(rmStartIdx + i) = bits(bitsStartPos + rmNumToRemove + i)
        Next i

        bits.Length = bits.Length - rmNumToRemove

    End Sub

    ''' <summary>
    ''' Appends numBytesToAdd bytes as 8 bits each. The bit for mask index 7 comes first in each
    ''' byte.
    ''' </summary>
    Public Sub BitArray_AppendBytes(ByRef bits As System.Collections.BitArray, ByRef byteArray() As System.Byte, _
      ByVal byteStartIdx As System.Int32, ByVal numBytesToAdd As System.Int32)

        Dim i As System.Int32, j As System.Int32
        Dim currLen As System.Int32
        Dim newLen As System.Int32
        Dim numBitsToAdd As System.Int32

        numBitsToAdd = numBytesToAdd * 8

        If IsNothing(bits) Then
            bits = New System.Collections.BitArray(0)
        Else
            currLen = bits.Length
        End If

        ' currLen stays 0 when bits was Nothing, so the new array holds only the appended bits.
        newLen = currLen + numBitsToAdd
        bits.Length = newLen

        'now, set the bits


        Dim k As Integer = currLen

        For i = 0 To numBytesToAdd - 1

            For j = 7 To 0 Step -1
                If (byteArray(byteStartIdx + i) And BitArray_TwoPowersBYTE(j)) = BitArray_TwoPowersBYTE(j) Then
                    bits(k) = True
                Else
                    bits(k) = False
                End If

                k = k + 1
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Appends one bit per character, with "1" giving True. Mid is 1-based, hence the i - 1 offset.
    ''' </summary>
    Public Sub BitArray_AppendString(ByRef bits As System.Collections.BitArray, ByRef bitsToAdd As System.String)

        Dim i As System.Int32
        Dim currLen As System.Int32
        Dim newLen As System.Int32
        Dim numBitsToAdd As System.Int32

        numBitsToAdd = bitsToAdd.Length

        If IsNothing(bits) Then
            bits = New System.Collections.BitArray(0)
        Else
            currLen = bits.Length
        End If

        newLen = currLen + numBitsToAdd
        bits.Length = newLen


        'now, set the bits
        For i = 1 To numBitsToAdd

            If Mid(bitsToAdd, i, 1) = "1" Then
                bits.Set(currLen + i - 1, True)
            Else
                bits.Set(currLen + i - 1, False)
            End If

        Next i

    End Sub


    ''' <summary>
    ''' Returns the first index at or after startPos whose bit equals valToFind, or -1. With
    ''' findTransition the bit before it must differ. Example: 1 1 0 1, searching True from 1, skips
    ''' index 1 and returns 3.
    ''' </summary>
    Public Function BitArray_Instr(ByVal startPos As System.Int32, ByRef bits As System.Collections.BitArray, _
        ByVal valToFind As Boolean, Optional ByVal findTransition As Boolean = False) As System.Int32

        Dim i As System.Int32
        Dim bitsLen As System.Int32
        Dim startTransition As Boolean = False

        If startPos < 0 Then startPos = 0
        bitsLen = bits.Length


        For i = startPos To bitsLen - 1


            If bits(i) = valToFind Then

                If findTransition = False Then Return i

                If i > 0 Then
                    startTransition = bits(i - 1)
                Else
                    ' Index 0 counts as preceded by False. So True at 0 is a transition, but False
                    ' at 0 is not.
                    startTransition = False
                End If

                If Not startTransition = valToFind Then
                    Return i
                End If
            End If
        Next i

        Return -1
    End Function

    ''' <summary>
    ''' Reads numBits bits, first bit most significant, as an unsigned number in the low bits.
    ''' numBits must be 1 to 64.
    ''' </summary>
    Public Function BitArray_GetLongFromBits(ByVal inpBits As System.Collections.BitArray, ByVal startIdx As System.Int32, _
      ByVal numBits As System.Int32) As System.Int64

        Dim tmpBits As New System.Collections.BitArray(numBits)
        Dim i As System.Int32
        For i = 0 To numBits - 1
            tmpBits(i) = inpBits(startIdx + i)
        Next i
        Dim tmpBytes(0) As System.Byte
        ' Passing 0 makes the converter use the whole temporary array. It packs bits high-first
        ' and pads the last byte with zero low bits.
        BitArray_ConvertToByteArray(tmpBits, 0, tmpBytes)

        ' Right-aligns the bytes in 8 slots, then reverses them. This gives the little-endian
        ' order BitConverter.ToInt64 reads on little-endian hosts.
        Dim tmpBytesPadded(7) As System.Byte
        For i = tmpBytes.Length - 1 To 0 Step -1
            tmpBytesPadded(i + (8 - tmpBytes.Length)) = tmpBytes(i)
        Next i
        System.Array.Reverse(tmpBytesPadded)

        Dim rtn As System.Int64 = System.BitConverter.ToInt64(tmpBytesPadded, 0)
        ' Mod binds tighter than >>, so the shift is the padding count. Example: 3 bits 101 pack
        ' to 160, and 160 >> 5 = 5. A multiple of 8 shifts by 0.
        rtn = rtn >> (8 - (numBits Mod 8)) Mod 8

        Return rtn

    End Function

    ''' <summary>
    ''' Writes inpLong as numBits bits, most significant first, the inverse of
    ''' BitArray_GetLongFromBits. Example: 5 in 3 bits gives 101.
    ''' </summary>
    Public Function BitArray_GetBitsFromLong(ByVal inpLong As System.Int64, ByVal numBits As System.Int32) As System.Collections.BitArray

        Dim tmpBits As New System.Collections.BitArray(numBits)
        Dim i As System.Int32
        Dim j As System.Int32 = 0
        For i = numBits - 1 To 0 Step -1
            Dim pw As System.Int64 = CLng(Math.Pow(2, i))
            ' Greedy subtraction does not wrap: 9 in 3 bits gives 111, and a negative input gives
            ' all False.
            If inpLong >= pw Then
                tmpBits(j) = True
                inpLong -= pw
            Else
                tmpBits(j) = False
            End If
            j += 1
        Next i

        Return tmpBits

    End Function


    ''' <summary>
    ''' A Nothing target becomes a new BitArray built from bitsToAdd, not the same object.
    ''' </summary>
    Public Sub BitArray_Append(ByRef bits As System.Collections.BitArray, ByRef bitsToAdd As System.Collections.BitArray)

        Dim currLen As System.Int32
        Dim bitsLen As System.Int32
        Dim newArrayLen As System.Int32
        Dim i As System.Int32

        If IsNothing(bits) Then
            bits = New System.Collections.BitArray(bitsToAdd)
        Else
            currLen = bits.Length
            bitsLen = bitsToAdd.Length

            newArrayLen = currLen + bitsLen
            bits.Length = newArrayLen

            For i = 0 To bitsLen - 1
                bits.Set(currLen + i, bitsToAdd(i))
            Next i
        End If

    End Sub

    ''' <summary>
    ''' retBytes is replaced by a new array of ceil(numBits / 8) bytes. A numBits below 1 means all
    ''' of bits.
    ''' </summary>
    Public Sub BitArray_ConvertToByteArray(ByVal bits As System.Collections.BitArray, ByVal numBits As System.Int32, ByRef retBytes() As System.Byte)

        'numBits can be less than entire length if not a multiple of 8 (i.e. from getJ2KChunk)
        '      in this case, pad remainder with 0 and record numBits of 0 - 7 so that we can add padding bits later
        Dim i As System.Int32, j As System.Int32, k As System.Int32
        Dim numBytes As System.Int32
        Dim kShift As System.Int32
        Dim tmpDouble As Double
        Dim numBitsRemain As System.Int32

        If numBits < 1 Then numBits = bits.Length

        numBitsRemain = 0 'reset to 0

        'test if number of bits is multiple of 8
        '   if yes, numBytes = numBits \ 8
        '   if no , numBytes = numBits \ 8 + 1
        numBytes = numBits \ 8
        ' Rounds the byte count up. Example: 10 bits give 10 \ 8 = 1, then 1.25 > 1 makes it 2.
        tmpDouble = CDbl(numBits) / 8
        If tmpDouble > numBytes Then
            numBytes = numBytes + 1
        End If

        ReDim retBytes(numBytes - 1)

        k = 0

        For i = 0 To numBytes - 1


            kShift = 0


            For j = 0 To 7
                If j + k < numBits Then
                    'okay, set the byte
                    If bits.Get(j + k) Then
                        ' Bit j of each group becomes value 2^(7 - j), so the group's first bit is
                        ' the byte's high bit.
                        kShift = kShift + CInt(Math.Pow(2, 7 - j))
                    End If
                Else
                    'we are padding with 0, thus nothing to set
                    Exit For
                End If
            Next j

            retBytes(i) = CByte(kShift)

            k = k + 8

        Next i


        'will pad remainder of bits with 0 after calling sub
        '   if numBitsRemain = 0, do not pad
        '   else, remainder =  8 - numBitsRemain

    End Sub

    ''' <summary>
    ''' Returns "0"/"1" text for bits from startIdx. Without numBitsToRead it stops at inpBitsLen -
    ''' 1, not at bits.Length.
    ''' </summary>
    Public Function BitArray_ConvertToString(ByVal bits As System.Collections.BitArray, ByVal inpBitsLen As System.Int32, _
        Optional ByVal startIdx As System.Int32 = 0, Optional ByVal numBitsToRead As System.Int32 = -1) As System.String
        If IsNothing(bits) Then Return ""

        Dim rtnBuilder As New System.Text.StringBuilder
        Dim ii As System.Int32

        Dim endIdx As System.Int32 = inpBitsLen - 1
        If numBitsToRead > -1 Then endIdx = startIdx + numBitsToRead - 1

        For ii = startIdx To endIdx
            If bits(ii) = True Then
                rtnBuilder.Append("1")
            Else
                rtnBuilder.Append("0")
            End If
        Next ii

        Return rtnBuilder.ToString

    End Function


#End Region

End Module
