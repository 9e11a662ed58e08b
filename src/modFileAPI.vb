Option Strict Off
Option Explicit On
Imports System.IO

Partial Module modFileAPI

    Public Function FileAPI_GetString(ByVal hFile As System.Int64, ByVal fileOffset As System.Int64, ByVal readNumBytes As Integer, _
    ByRef retString As String) As Boolean

        'PURPOSE:  Given an file handle and byte offset (filePos), fill the String variable with bytes from the file.

        Dim retVal As Boolean
        Dim byteArray() As Byte
        Dim bytesRead As Integer = 0
        Dim bRetVal As Integer = 0
        Dim numBytesToGet As Integer
        Dim n As Integer

        ' A count below 1 means "read as many bytes as retString currently holds", so callers
        ' presize the string, as FileAPI_ReadLineFromBinaryFile does with Space(4000). This must
        ' run before retString is cleared on the next line.
        If readNumBytes < 1 Then readNumBytes = Len(retString)
        retString = ""

        ' A handle below FileAPI_MemCount whose slot has a name is always served from the memory
        ' buffer; any other value goes to the Windows file API. Every function here repeats this
        ' test, so a slot with an empty name is treated as a disk handle.
        If (hFile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hFile).fileName <> "") Then
            If (readNumBytes > 0) Then
                Try
                    ' Clamps to the bytes left; e.g. fileLength 10, offset 7 and count 4000 give
                    ' 3.
                    If (readNumBytes > (FileAPI_MemFiles(hFile).fileLength - fileOffset)) Then readNumBytes = FileAPI_MemFiles(hFile).fileLength - fileOffset
                    PVT_FileAPI_ByteArrayToString(FileAPI_MemFiles(hFile).fileBytes, fileOffset, readNumBytes, retString)
                    FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                    retVal = True
                Catch msg As System.Exception
                    retString = ""
                    retVal = False
                End Try
            Else  'readNumBytes
                ' Reached only with a count of 0 (retString was empty), so this just moves the
                ' position to fileOffset.
                FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                retVal = True
            End If  'readNumBytes
        Else  'NOT in memory

            ' Any negative offset reads from the current file position without seeking.
            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hFile, fileOffset)
            End If

            If (readNumBytes > 0) Then
                ReDim byteArray(readNumBytes - 1)
                bRetVal = ReadFile_NoUDT(hFile, byteArray, readNumBytes, bytesRead, 0)
                ' Only bytesRead bytes are converted, so a read that hits end of file returns a
                ' shorter string.
                PVT_FileAPI_ByteArrayToString(byteArray, 0, bytesRead, retString)
            End If
            ' A zero count leaves bRetVal at 0, so the disk path returns False for it; the memory
            ' path returns True.
            retVal = (bRetVal <> 0)
        End If

        FileAPI_GetString = retVal


    End Function

    Public Function FileAPI_GetBytes(ByVal hFile As System.Int64, ByVal fileOffset As System.Int64, ByVal readNumBytes As Integer, _
    ByRef byteArray() As Byte) As Boolean

        'PURPOSE:  Given an file handle and byte offset (filePos), fill the byte array with bytes from the file.

        Dim retVal As Boolean
        Dim bytesRead As Integer = 0
        Dim bRetVal As Integer = 0

        ' A count below 1 means "as many bytes as byteArray holds", so callers presize the array.
        ' A count larger than the array resizes it to the count.
        If readNumBytes < 1 Then readNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        If IsNothing(byteArray) OrElse byteArray.Length < readNumBytes Then ReDim byteArray(readNumBytes - 1)

        If (hFile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hFile).fileName <> "") Then
            Try
                ' Clamps to the bytes left, as FileAPI_GetString does; the rest of the array is
                ' left as it was.
                If (readNumBytes > (FileAPI_MemFiles(hFile).fileLength - fileOffset)) Then readNumBytes = FileAPI_MemFiles(hFile).fileLength - fileOffset
                Array.Copy(FileAPI_MemFiles(hFile).fileBytes, fileOffset, byteArray, 0, readNumBytes)
                FileAPI_MemFiles(hFile).filePos = fileOffset + readNumBytes
                retVal = True
            Catch msg As System.Exception
                retVal = False
            End Try
        Else  'NOT in memory

            ' Any negative offset reads from the current file position without seeking.
            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hFile, fileOffset)
            End If

            ' A read that hits end of file fills only bytesRead bytes and still returns True.
            bRetVal = ReadFile_NoUDT(hFile, byteArray, readNumBytes, bytesRead, 0)
            retVal = (bRetVal <> 0)
        End If

        FileAPI_GetBytes = retVal

    End Function

    Public Function FileAPI_GetByte(ByVal hfile As System.Int64, ByVal fileOffset As System.Int64, ByRef retByte As Byte) As Boolean

        Dim retLong As Integer
        Dim byteCount As Integer
        Dim retVal As Boolean

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hfile).filePos  'get current position
            If (fileOffset < FileAPI_MemFiles(hfile).fileLength) Then
                retByte = FileAPI_MemFiles(hfile).fileBytes(fileOffset)
                FileAPI_MemFiles(hfile).filePos = fileOffset + 1
                FileAPI_GetByte = True
            Else
                FileAPI_GetByte = False
            End If
        Else

            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hfile, fileOffset)
            End If

            Dim tmpByteArr(0) As Byte
            retLong = ReadFile_NoUDT(hfile, tmpByteArr, 1, byteCount, 0)
            retByte = tmpByteArr(0)

            ' Past the end of the file ReadFile succeeds with no byte read.
            FileAPI_GetByte = (retLong <> 0 AndAlso byteCount = 1)

        End If

    End Function

    Public Function FileAPI_GetINT32(ByVal hfile As System.Int64, ByVal fileOffset As System.Int64, ByRef retInteger As Integer) As Boolean

        ' Little-endian, as VB's Get# reads an Integer.
        Dim tmpByteArr(3) As Byte
        FileAPI_GetINT32 = FileAPI_GetBytes(hfile, fileOffset, 4, tmpByteArr)
        retInteger = BitConverter.ToInt32(tmpByteArr, 0)

    End Function

    Public Function FileAPI_IsEOF(ByVal hfile As System.Int64) As Boolean

        Dim n As Long 'file size
        Dim m As Long 'Current Offset


        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            ' A memory file is at EOF once filePos reaches fileLength, regardless of the buffer's
            ' spare capacity.
            FileAPI_IsEOF = FileAPI_MemFiles(hfile).filePos >= FileAPI_MemFiles(hfile).fileLength
        Else
            n = FileAPI_GetFileSize(hfile)
            m = FileAPI_GetCurrentOffset(hfile)
            FileAPI_IsEOF = (m >= n)
        End If

    End Function

    'Writes an array of binaries to file. The array is of length numbytes, and write
    'begins at the given offset (fileOffset) within the file (fileHandle, HFILE).
    Public Function FileAPI_PutBytes(ByVal hfile As System.Int64, ByVal fileOffset As System.Int64, ByVal writeNumBytes As Integer, ByRef byteArray() As Byte) As Boolean

        Dim retVal As Boolean
        Dim retLong As Long
        Dim byteCount As Integer
        Dim newFilePos As System.UInt64


        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            ' A negative offset means the current position, as on the disk path below.
            If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hfile).filePos  'get current position
            ' fileBytes.Length is the capacity and fileLength the logical size. Growth adds 100000
            ' spare bytes so following writes usually fit without another reallocation; e.g.
            ' capacity 10 and 5 bytes written at offset 8 need index 12, so the buffer becomes
            ' 100013 bytes.
            If (fileOffset + writeNumBytes - 1 >= FileAPI_MemFiles(hfile).fileBytes.Length) Then
                ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(fileOffset + writeNumBytes - 1 + 100000)
            End If
            If (fileOffset + writeNumBytes - 1 < FileAPI_MemFiles(hfile).fileBytes.Length) Then
                Array.Copy(byteArray, 0, FileAPI_MemFiles(hfile).fileBytes, fileOffset, writeNumBytes)
                FileAPI_MemFiles(hfile).filePos = fileOffset + writeNumBytes
                ' fileLength only grows here; overwriting bytes inside the file leaves the size
                ' unchanged.
                If FileAPI_MemFiles(hfile).fileLength < fileOffset + writeNumBytes Then
                    FileAPI_MemFiles(hfile).fileLength = fileOffset + writeNumBytes
                End If
                FileAPI_PutBytes = True
            Else
                FileAPI_PutBytes = False
            End If
        Else

            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hfile, fileOffset)
            End If

            ' On the disk path any count below 1 means the whole array. An empty array gives a
            ' count of 0, leaves retLong at 0, and the call returns False.
            If (writeNumBytes < 1) Then writeNumBytes = -1
            If (writeNumBytes < 1) Then
                writeNumBytes = UBound(byteArray) - LBound(byteArray) + 1
            End If
            If (writeNumBytes > 0) Then
                retLong = WriteFile_NoUDT(hfile, byteArray, writeNumBytes, byteCount, 0)
            End If
            FileAPI_PutBytes = (retLong <> 0)
        End If

    End Function

    Public Function FileAPI_PutByte(ByVal hfile As System.Int64, ByVal fileOffset As System.Int64, ByVal outByte As Byte) As Boolean

        Dim retLong As Integer
        Dim byteCount As Integer
        Dim retVal As Boolean
        Dim newFilePos As Long

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            If (fileOffset < 0) Then fileOffset = FileAPI_MemFiles(hfile).filePos  'get current position
            If (fileOffset > (FileAPI_MemFiles(hfile).fileBytes.Length - 1)) Then
                ' Grows the buffer to fileOffset + 100001 bytes; e.g. writing at offset 50 into a
                ' 10-byte buffer yields 100051 bytes.
                ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(fileOffset + 100000)
            End If
            If (fileOffset < FileAPI_MemFiles(hfile).fileBytes.Length) Then
                FileAPI_MemFiles(hfile).fileBytes(fileOffset) = outByte
                FileAPI_MemFiles(hfile).filePos = fileOffset + 1
                If FileAPI_MemFiles(hfile).fileLength < fileOffset + 1 Then
                    FileAPI_MemFiles(hfile).fileLength = fileOffset + 1
                End If
                FileAPI_PutByte = True
            Else
                FileAPI_PutByte = False
            End If
        Else

            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hfile, fileOffset)
            End If

            Dim tmpByteArr(0) As Byte
            tmpByteArr(0) = outByte
            retLong = WriteFile_NoUDT(hfile, tmpByteArr, 1, byteCount, 0)

            FileAPI_PutByte = (retLong <> 0)

        End If

    End Function

    Public Function FileStream_PutString(ByVal fStream As System.IO.Stream, ByVal fileOffset As System.Int64, ByVal writeString As String) As Boolean

        Dim numBytes As Integer
        Dim outArray(0) As Byte

        ' Only exactly -1 keeps the current position; other negative values are passed to
        ' Position.
        If (fileOffset <> -1) Then
            fStream.Position = fileOffset
        End If

        PVT_FileAPI_StringToByteArray(writeString, outArray, numBytes)

        ' outArray was replaced by the encoder's output, so its Length, not the initial
        ' one-element size, is the byte count.
        fStream.Write(outArray, 0, outArray.Length)
        ' Always True; a failing Write throws instead.
        FileStream_PutString = True

    End Function

    Public Function FileAPI_PutString(ByVal hfile As System.Int64, ByVal fileOffset As System.Int64, ByVal writeString As String) As Boolean

        Dim numBytes As Integer
        Dim outArray(0) As Byte
        Dim retVal As Boolean
        Dim retLong As Integer
        Dim byteCount As Integer


        PVT_FileAPI_StringToByteArray(writeString, outArray, numBytes)
        ' An empty string returns True at once and does not move the file position, even when
        ' fileOffset is given.
        If numBytes = 0 Then
            FileAPI_PutString = True
            Exit Function
        End If

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            ' PutBytes treats a negative offset as the current position, matching the disk branch
            ' below.
            FileAPI_PutString = FileAPI_PutBytes(hfile, fileOffset, numBytes, outArray)
        Else
            If (fileOffset > -1) Then
                retVal = FileAPI_SetFileOffset(hfile, fileOffset)
            Else
                ' nothing  - just write to the current offset
            End If
            retLong = WriteFile_NoUDT(hfile, outArray, numBytes, byteCount, 0)
            FileAPI_PutString = (retLong <> 0)
        End If

    End Function

    Public Function FileAPI_GetCurrentOffset(ByVal hfile As System.Int64) As System.Int64

        Dim retVal As Boolean
        Dim retLong As Long
        Dim newFilePos As System.UInt64

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            FileAPI_GetCurrentOffset = FileAPI_MemFiles(hfile).filePos
        Else
            ' A zero-distance move reports the position without changing it.
            retLong = SetFilePointerEx(hfile, 0, newFilePos, 1)
            FileAPI_GetCurrentOffset = newFilePos
        End If

    End Function

    'Returns a string containing the next binary linestring of text which begins at the
    'given file offset, within the specified file handle (HFILE).
    'Note - the first line of strFile begins at offset=0, not 1.
    'NOTE: the given offset should be a binary read offset (i.e., not a character offset)
    Public Function FileAPI_ReadLineFromBinaryFile(ByVal hfile As System.Int64, ByVal inpFoffset As System.Int64, ByVal inpFLen As System.Int64, _
    ByVal EOLstring As String, ByRef retLineStr As String) As Boolean

        Dim blockString As String
        Dim RetVal As Boolean
        Dim m As Integer 'get character offset (EOL)
        Dim k As Long
        Dim EOLstrLen As Integer

        retLineStr = ""
        If (inpFoffset < 0) Then inpFoffset = FileAPI_GetCurrentOffset(hfile)
        If (inpFLen < 1) Then inpFLen = FileAPI_GetFileSize(hfile)
        EOLstrLen = Len(EOLstring)

        RetVal = True
        ' k is an absolute offset bounded by inpFLen, which is an end position, not a length from
        ' inpFoffset. Afterwards the position is set to inpFoffset + Len(retLineStr) + EOLstrLen;
        ' e.g. offset 100, line "abc" and vbCrLf give 105, which holds only while one character
        ' equals one byte.
        k = inpFoffset
        Do While k <= inpFLen
            '  The following code uses "character offset", not "binary offset".
            '  THIS ONLY WORKS ON ASCII TEXT FILES!
            blockString = Space(4000)
            ' The -1 count reads Len(blockString) = 4000 bytes; near the end of the file the
            ' string comes back shorter.
            FileAPI_GetString(hfile, k, -1, blockString)
            m = InStr(1, blockString, EOLstring, CompareMethod.Binary)
            ' InStr is 1-based: m > 1 means text before the EOL, m = 1 an empty line, 0 no EOL in
            ' this block.
            If (m > 1) Then
                'EOL character is in the middle of line
                retLineStr = retLineStr & Left(blockString, m - 1)
                Exit Do
            ElseIf (m = 1) Then
                'EOL character is in the first byte of line, so return nothing
                retLineStr = retLineStr
                Exit Do
            Else
                ' No EOL in this block. With vbCrLf (length 2) the block keeps 3999 characters and
                ' the next read starts at k + 3999, so the last byte is read again and a CR at the
                ' end of one block still pairs with an LF at the start of the next.
                retLineStr = retLineStr & Left(blockString, 4000 - EOLstrLen + 1)
                'force next block fetch to overlap last block by EOLstrLen
                k = k + 4000 - EOLstrLen + 1
            End If
        Loop

        '  The following code uses "character offset", not "binary offset".
        '  THIS ONLY WORKS ON ASCII TEXT FILES!
        'Update file pointer offset for next line
        FileAPI_SetFileOffset(hfile, inpFoffset + Len(retLineStr) + EOLstrLen)

        FileAPI_ReadLineFromBinaryFile = RetVal

    End Function

    Public Function FileAPI_GetFileSize(ByVal hFile As System.Int64) As System.Int64

        Dim retVal As Boolean
        Dim retLong As System.Int64

        If (hFile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hFile).fileName <> "") Then
            FileAPI_GetFileSize = FileAPI_MemFiles(hFile).fileLength
        Else
            retLong = -1
            retVal = GetFileSizeEx(hFile, retLong)
            FileAPI_GetFileSize = retLong
        End If

    End Function

    Public Function FileMem_CommitToDisk(ByVal hfile As Int32, ByVal theFileName As String) As Boolean


        Dim fileNum As Int64
        Dim flenWrote As Int32
        Dim retVal As Boolean
        Dim retLong As Integer

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            retVal = FileNum_OpenOUTPUT(theFileName, fileNum)
            ' Writes fileLength bytes, not the whole buffer, so spare capacity from growth is not
            ' written. The memory slot stays open afterwards.
            retLong = WriteFile_NoUDT(fileNum, FileAPI_MemFiles(hfile).fileBytes, FileAPI_MemFiles(hfile).fileLength, flenWrote, 0)
            FileNum_Close(fileNum)
            ' Returns True only when the output file opened and the write succeeded.
            FileMem_CommitToDisk = retVal AndAlso (retLong <> 0)
        Else
            FileMem_CommitToDisk = False
        End If

    End Function


    Public Sub FileMem_ZeroFile(ByVal hfile As Integer)

        ' Empties the slot's data; the name and the slot flag are left to FileMem_CloseFile.
        ReDim FileAPI_MemFiles(hfile).fileBytes(0)
        FileAPI_MemFiles(hfile).fileLength = 0
        FileAPI_MemFiles(hfile).filePos = 0
        FileAPI_MemFiles(hfile).fileWindowOffset = 0

    End Sub

    Public Sub FileMem_CloseFile(ByVal hfile As Integer)

        FileMem_ZeroFile(hfile)
        FileAPI_MemFiles(hfile).fileName = ""
        ' The flag is released last, after the buffer and name are cleared, so a thread claiming
        ' this slot in FileMem_OpenFile never sees the previous file's name or data. Clearing the
        ' name also makes this handle number go to the disk path from now on.
        System.Threading.Interlocked.Exchange(FileAPI_MemFiles(hfile).fileActiveFlag, 0)

    End Sub

    Public Function FileMem_OpenFile(ByVal theFileName As String, ByVal maxSizeBytes As UInteger) As Integer

        Dim i As Integer
        Dim chk As Integer
        Dim openFilePos As Integer
        openFilePos = -1

        For i = 1 To FileAPI_MemCount - 1
            ' CompareExchange claims a slot only if its flag is 0, so two threads can never
            ' receive the same slot. The loop starts at 1, so slot 0 is never handed out and a
            ' returned handle is always 1 to FileAPI_MemCount - 1, or -1 when every slot is taken.
            chk = System.Threading.Interlocked.CompareExchange(FileAPI_MemFiles(i).fileActiveFlag, 1, 0)
            If (chk = 0) Then
                'found an open position to use
                FileAPI_MemFiles(i).fileName = theFileName
                openFilePos = i
                ' With maxSizeBytes 0 the buffer, length and position keep whatever the slot last
                ' held.
                If (maxSizeBytes > 0) Then
                    ' Only the capacity is set; fileLength starts at 0, so FileMem_CommitToDisk
                    ' writes nothing until data is put.
                    ReDim FileAPI_MemFiles(i).fileBytes(0 To maxSizeBytes - 1)
                    FileAPI_MemFiles(i).fileLength = 0
                    FileAPI_MemFiles(i).filePos = 0
                End If
                Return openFilePos
            End If
        Next

        Return -1


    End Function

    Public Function FileAPI_OpenFile(ByVal theFileName As String, ByVal createNewFile As Boolean) As System.Int64


        Dim retLong As System.IntPtr
        Dim secAttribut(0 To 0) As Byte
        Dim lngCreationDisposition As Integer
        Dim errMsg As String = ""

        UDT_InitSECURITY_ATTRIBUTES(secAttribut)    'initial the security Attributes variable
        If createNewFile = False Then  'open a existing file
            lngCreationDisposition = 3
        Else                              'create a new file
            lngCreationDisposition = 2
        End If

        theFileName = FileAPI_GetUNCfileName(theFileName)
        retLong = CreateFile_NoUDT(theFileName, _
        &HC0000000, _
        3, _
        IntPtr.Zero, _
        lngCreationDisposition, _
        0, _
        IntPtr.Zero)
        ' FileAPI_OpenFileCount counts every valid handle returned here.
        If (retLong <> IntPtr.Zero AndAlso retLong <> New IntPtr(-1)) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1

        'note: retLong is also called the "file handle"  (HFILE)

        FileAPI_OpenFile = retLong

    End Function

    Public Function FileAPI_OpenFile_READONLY(ByVal theFileName As String, ByVal createNewFile As Boolean) As System.Int64

        'note: based on "CreateFile(..) API call

        Dim retLong As System.IntPtr
        Dim secAttribut(0 To 0) As Byte
        Dim lngCreationDisposition As Integer
        Dim errMsg As String = ""

        UDT_InitSECURITY_ATTRIBUTES(secAttribut)    'initial the security Attributes variable
        If createNewFile = False Then  'open a existing file
            lngCreationDisposition = 3
        Else                              'create a new file
            lngCreationDisposition = 2
        End If

        theFileName = FileAPI_GetUNCfileName(theFileName)
        ' Differs from FileAPI_OpenFile only in requesting GENERIC_READ access.
        retLong = CreateFile_NoUDT(theFileName, _
        GENERIC_READ, _
        3, _
        IntPtr.Zero, _
        lngCreationDisposition, _
        0, _
        IntPtr.Zero)
        If (retLong <> IntPtr.Zero AndAlso retLong <> New IntPtr(-1)) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1

        'note: retLong is also called the "file handle"  (HFILE)

        FileAPI_OpenFile_READONLY = retLong

    End Function

    Public Function FileAPI_OpenFile_LockAll(ByVal theFileName As String, ByVal createNewFile As Boolean) As System.Int64


        Dim retLong As System.IntPtr
        Dim secAttribut(0 To 0) As Byte
        Dim lngCreationDisposition As Integer
        Dim errMsg As String = ""

        UDT_InitSECURITY_ATTRIBUTES(secAttribut)    'initial the security Attributes variable
        If createNewFile = False Then  'open a existing file
            lngCreationDisposition = 3
        Else                              'create a new file
            lngCreationDisposition = 2
        End If

        theFileName = FileAPI_GetUNCfileName(theFileName)
        ' Differs from FileAPI_OpenFile only in passing 0 as the share argument.
        retLong = CreateFile_NoUDT(theFileName, _
        &HC0000000, _
        0, _
        IntPtr.Zero, _
        lngCreationDisposition, _
        0, _
        IntPtr.Zero)
        If (retLong <> IntPtr.Zero AndAlso retLong <> New IntPtr(-1)) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1

        'note: retLong is also called the "file handle"  (HFILE)
        FileAPI_OpenFile_LockAll = retLong

    End Function

    Public Function FileAPI_CloseFile(ByVal hFile As System.Int64) As Boolean

        Dim retLong As Integer

        ' Numbers below 1 (a failed open gives -1) are no file at all.
        If (hFile < 1) Then Return False

        If (hFile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hFile).fileName <> "") Then
            FileMem_CloseFile(hFile)
            FileAPI_CloseFile = True
        Else
            retLong = CloseHandle(hFile)
            If (retLong <> 0) Then FileAPI_OpenFileCount = FileAPI_OpenFileCount - 1
            FileAPI_CloseFile = (retLong <> 0)
        End If

    End Function

    ''' <summary>
    ''' Gives the extended-length form that lets CreateFileW open names over 260 characters:
    ''' "C:\a\b.pdf" becomes "\\?\C:\a\b.pdf" and "\\srv\share\b.pdf" becomes
    ''' "\\?\UNC\srv\share\b.pdf". That form takes no "/", "." or "..", so a drive path is made
    ''' full first. Names already in that form, and any other name, pass through unchanged.
    ''' </summary>
    Private Function FileAPI_GetUNCfileName(ByVal theFileName As String) As String

        If theFileName.StartsWith("\\?\") Then
            Return theFileName
        ElseIf Mid(theFileName, 2, 1) = ":" Then
            Return "\\?\" & Path.GetFullPath(theFileName)
        ElseIf theFileName.StartsWith("\\") Then
            Return "\\?\UNC\" & Mid(theFileName, 3)
        End If
        Return theFileName

    End Function

    Public Function FileAPI_SetFileSize(ByVal hfile As System.Int64, ByVal fileLength As System.Int64) As Boolean

        Dim retLong As Integer
        Dim newFilePos As System.UInt64
        Dim retVal As Boolean
        Dim prevLen As Int64

        If (hfile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hfile).fileName <> "") Then
            If (fileLength = 0) Then
                ' A size of 0 keeps a one-element buffer; fileLength, not the array size, marks
                ' the file as empty. Growing with ReDim Preserve fills the new bytes with zeros.
                ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(0)
            Else
                ReDim Preserve FileAPI_MemFiles(hfile).fileBytes(fileLength - 1)
            End If
            FileAPI_MemFiles(hfile).fileLength = fileLength
            ' The position moves to the new end, where the disk branch also leaves its pointer.
            FileAPI_MemFiles(hfile).filePos = fileLength
            FileAPI_SetFileSize = True
        Else
            retLong = SetFilePointerEx(hfile, fileLength, newFilePos, 0)  'set to fileLength, not 0!
            ' SetEndOfFile cuts or extends the file at the current pointer, so the pointer must be
            ' moved first.
            retLong = SetEndOfFile(hfile)
            FileAPI_SetFileSize = (retLong <> 0)
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_SetFileSize(ByVal theFileNumber As System.Int64, ByVal fileLength As System.Int64) As Boolean

        'wrapper for file pointer move.  Usually this function call is part of Output-Append sequence

        Dim RetVal As Boolean = False
        RetVal = FileAPI_SetFileSize(theFileNumber, fileLength)

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_SetFileSize.  FileNum=" & CStr(theFileNumber) & " NewSize=" & CStr(fileLength))
        End If

        FileNum_SetFileSize = RetVal

    End Function

    Public Function FileAPI_SetFileOffset(ByVal hFile As System.Int64, ByVal fileOffset As System.Int64) As Boolean

        Dim retVal As Boolean
        Dim retLong As Integer
        Dim newFilePos As System.UInt64

        If (hFile < FileAPI_MemCount AndAlso FileAPI_MemFiles(hFile).fileName <> "") Then
            ' Any offset is stored without a bounds check, and the memory path always returns
            ' True.
            FileAPI_MemFiles(hFile).filePos = fileOffset
            If (FileAPI_MemFiles(hFile).filePos > FileAPI_MemFiles(hFile).fileLength + 1) Then
                FileAPI_MemFiles(hFile).filePos = FileAPI_MemFiles(hFile).filePos
            End If
            FileAPI_SetFileOffset = True
        Else
            retLong = SetFilePointerEx(hFile, fileOffset, newFilePos, 0)
            FileAPI_SetFileOffset = (retLong <> 0)
        End If

    End Function

    Private Sub PVT_FileAPI_StringToByteArray(ByVal theString As String, ByRef theByteArray() As Byte, ByRef theByteCount As Integer)

        'creates the byte array, converts the given string to the array, and returns the byte array & byte length

        theByteCount = Len(theString)
        ReDim theByteArray(theByteCount - 1)

        ' Code page 1252 is single-byte, so for text within that code page the byte count equals
        ' Len(theString).
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        theByteArray = encoding.GetBytes(theString)

    End Sub

    Private Sub PVT_FileAPI_ByteArrayToString(ByRef theByteArray() As Byte, ByVal startIdx As Long, ByVal numBytes As Integer, ByRef retString As String)

        'the reverse of PVT_FileAPI_StringToByteArray: one character per byte (code page 1252)

        If numBytes <= 0 Then
            retString = ""
        Else
            ' A range outside the array throws; FileAPI_GetString catches it and returns False.
            retString = System.Text.Encoding.GetEncoding(1252).GetString(theByteArray, startIdx, numBytes)
        End If

    End Sub

    Private Sub UDT_InitSECURITY_ATTRIBUTES(ByRef udtBytes() As Byte)

        ReDim udtBytes(SECURITY_ATTRIBUTES_UDTsize - 1)

        ' The first element is a Byte, so SECURITY_ATTRIBUTES_UDTsize must not exceed 255.
        udtBytes(0) = SECURITY_ATTRIBUTES_UDTsize

    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_Binary_GetLineString(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByRef retString As String) As Boolean

        'note: first file offset is position "1"
        Dim RetVal As Boolean = False

        'calculate the current position if not specified
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        ' Converts the 1-based offset to 0-based; offset 1 reads byte 0. An offset of 0 becomes -1
        ' and fails.
        fileOffset = fileOffset - 1

        If (theFileNumber > 0 And fileOffset > -1) Then
            'Get the next line of text begining at the given offset in the file.
            RetVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, -1, vbCrLf, retString)
        End If
        FileNum_Binary_GetLineString = RetVal

        ' Err.Raise throws, so callers see an exception rather than False.
        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_Input_GetLineString(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByRef retString As String) As Boolean

        'note: first file offset is position "1"
        Dim RetVal As Boolean = False

        'calculate the current position if not specified
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        fileOffset = fileOffset - 1

        If (theFileNumber > 0 And fileOffset > -1) Then
            'Get the next line of text begining at the given offset in the file.
            RetVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, -1, vbCrLf, retString)
        End If
        FileNum_Input_GetLineString = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If

    End Function

    Private Function FileStream_ReadLineFromBinaryFile(ByRef theFileStream As System.IO.FileStream, ByVal inpFoffset As System.Int64, ByVal inpFLen As System.Int64, _
    ByVal EOLstring As String, ByRef retLineStr As String) As Boolean

        'OBSOLETE:  See FileAPI_ReadLineFromBinaryFile - works the same, and is much faster.

        Dim blockString As String = ""
        Dim RetVal As Boolean
        Dim m As Integer 'get character offset (EOL)
        Dim k As Long
        Dim EOLstrLen As Integer
        Dim byteArr(0) As Byte
        Dim blkSize As Integer = 4000

        retLineStr = ""
        If (inpFoffset < 0) Then inpFoffset = FileStream_GetCurrentOffset(theFileStream)
        If (inpFLen < 1) Then inpFLen = theFileStream.Length
        EOLstrLen = Len(EOLstring)

        RetVal = True
        k = inpFoffset
        Do While k <= inpFLen
            '  The following code uses "character offset", not "binary offset".
            '  THIS ONLY WORKS ON ASCII TEXT FILES!
            '  check for EOF on the last block
            If (blkSize > theFileStream.Length - k) Then
                blkSize = theFileStream.Length - k
            End If
            ReDim byteArr(0 To blkSize - 1)
            theFileStream.Position = k   'set at start of next block
            theFileStream.Read(byteArr, 0, byteArr.Length)  'read the current block
            'convert the byte array to a string
            blockString = System.Text.Encoding.Default.GetString(byteArr)

            m = InStr(1, blockString, EOLstring, CompareMethod.Binary)
            If (m > 1) Then
                'EOL character is in the middle of line
                retLineStr = retLineStr & Left(blockString, m - 1)
                Exit Do
            ElseIf (m = 1) Then
                'EOL character is in the first byte of line, so return nothing
                retLineStr = retLineStr
                Exit Do
            ElseIf k + blkSize >= theFileStream.Length Then
                ' Last block of the stream with no terminator: keep all of it; exit
                retLineStr = retLineStr & blockString
                Exit Do
            Else
                retLineStr = retLineStr & Left(blockString, blkSize - EOLstrLen + 1)
                'force next block fetch to overlap last block by EOLstrLen
                k = k + blkSize - EOLstrLen + 1
            End If
        Loop

        '  The following code uses "character offset", not "binary offset".
        '  THIS ONLY WORKS ON ASCII TEXT FILES!
        'Update file pointer offset for next line
        theFileStream.Position = inpFoffset + Len(retLineStr) + EOLstrLen

        FileStream_ReadLineFromBinaryFile = RetVal

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_ReadLineFromBinaryFile(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByVal inpFLen As System.Int64, _
    ByVal EOLstring As String, ByRef retLineStr As String) As Boolean

        ' Unlike the other FileNum wrappers, no range check is made here: a negative fileOffset
        ' stays negative after subtracting 1, so the read starts at the current offset.
        Dim RetVal As Boolean = False

        '1. Get the current input file offsets - convert the  "character offset" to "binary offset"
        fileOffset = fileOffset - 1
        '2. Get the current input line (up to the next EOL marker)
        RetVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, inpFLen, EOLstring, retLineStr)

        FileNum_ReadLineFromBinaryFile = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_ReadLineFromBinaryFile.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_Binary_PutByte(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByVal outByte As Byte) As Boolean

        'note: first file offset is position "1"
        Dim RetVal As Boolean = False

        'calculate the current position if not specified
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        ' 1-based to 0-based, as in FileNum_Binary_GetLineString.
        fileOffset = fileOffset - 1

        If (theFileNumber > 0 And fileOffset > -1) Then RetVal = FileAPI_PutByte(theFileNumber, fileOffset, outByte)
        FileNum_Binary_PutByte = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutByte.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If


    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_Binary_GetByte(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByRef retByte As Byte) As Boolean

        'note: first file offset is position "1"
        Dim RetVal As Boolean = False

        'calculate the current position if not specified
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        fileOffset = fileOffset - 1

        If (theFileNumber > 0 And fileOffset > -1) Then RetVal = FileAPI_GetByte(theFileNumber, fileOffset, retByte)
        FileNum_Binary_GetByte = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetByte.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_Binary_GetINT32(ByVal theFileNumber As System.Int64, ByVal fileOffset As System.Int64, ByRef retInteger As Integer) As Boolean

        'note: first file offset is position "1"
        Dim RetVal As Boolean = False

        'calculate the current position if not specified
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        fileOffset = fileOffset - 1

        If (theFileNumber > 0 And fileOffset > -1) Then RetVal = FileAPI_GetINT32(theFileNumber, fileOffset, retInteger)
        FileNum_Binary_GetINT32 = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetINT32.  FileNum=" & CStr(theFileNumber) & "  Offset=" & CStr(fileOffset))
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_IsEOF(ByVal theFileNumber As System.Int64) As Boolean

        'wrapper for EOF() function
        If (theFileNumber < 1) Then
            ' Any handle below 1 raises here before reaching FileAPI_IsEOF.
            Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  FileNum=" & CStr(theFileNumber))
            Return False
        End If

        FileNum_IsEOF = FileAPI_IsEOF(theFileNumber)

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileStream_IsEOF(ByVal theFileStream As System.IO.FileStream) As Boolean

        'wrapper for EOF() function
        If (IsNothing(theFileStream) = True) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  StreamName=(none)")
            Return False
        End If

        FileStream_IsEOF = (theFileStream.Position >= theFileStream.Length)

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileStream_SetFileSize(ByVal theFileStream As System.IO.FileStream, ByVal fileLength As System.Int64) As Boolean

        Try

            theFileStream.SetLength(fileLength)
            FileStream_SetFileSize = True

        Catch ex As System.Exception

            FileStream_SetFileSize = False
            ' The original exception is replaced by a raised error, so the caller never receives
            ' False.
            Err.Raise(vbObjectError + 513, "Error in FileNum_SetFileSize.  StreamName=" & theFileStream.Name & " NewSize=" & CStr(fileLength))

        End Try

    End Function

    Public Function FileStream_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileStream As FileStream) As Boolean

        Dim retVal As Boolean = False

        Try
            ' Read-only, but other handles may still read and write the file; FileMode.Open
            ' requires the file to exist. Any exception is swallowed and retFileStream is left
            ' unchanged.
            retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            retVal = True
        Catch ex As System.Exception
        End Try

        Return retVal

    End Function

    Public Function FileStream_OpenBINARY(ByVal theFileName As String, ByRef retFileStream As System.IO.FileStream) As Boolean

        Dim retVal As Boolean = False

        Try
            ' Without a FileShare argument this constructor lets others read but not write.
            retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.ReadWrite)
            retVal = True
        Catch ex As System.Exception
        End Try

        Return retVal

    End Function

    Public Function FileStream_OpenBINARY_LockALL(ByVal theFileName As String, ByRef retFileStream As System.IO.FileStream) As Boolean

        Dim retVal As Boolean = False

        Try
            ' FileShare.None keeps any other handle from opening the file until this stream is
            ' closed.
            retFileStream = New FileStream(theFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            retVal = True
        Catch ex As System.Exception
        End Try

        Return retVal

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_OpenBINARY(ByVal theFileName As String, ByRef retFileNumber As System.Int64) As Boolean

        'note: based on "CreateFile(..) API call
        Dim RetVal As Boolean = False

        retFileNumber = FileAPI_OpenFile(theFileName, False)

        ' Zero and negative handles count as failure.
        RetVal = (retFileNumber > 0)
        FileNum_OpenBINARY = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary.  FileName=" & theFileName)
        End If

    End Function

    Public Function FileNum_OpenBINARY_InMemory(ByVal theFileName As String, ByRef retFileNumber As System.Int64, ByVal maxBytes As UInteger) As Boolean

        Dim RetVal As Boolean

        ' Returns False without raising when every slot is taken; handle 0 is never issued, so > 0
        ' separates success.
        retFileNumber = FileMem_OpenFile(theFileName, maxBytes)
        FileNum_OpenBINARY_InMemory = retFileNumber > 0

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function FileNum_OpenBINARY_LockAll(ByVal theFileName As String, ByRef retFileNumber As System.Int64) As Boolean

        'note: based on "CreateFile(..) API call
        Dim RetVal As Boolean = False

        retFileNumber = FileAPI_OpenFile_LockAll(theFileName, False)

        RetVal = (retFileNumber > 0)
        FileNum_OpenBINARY_LockAll = RetVal

        If (RetVal = False) Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary_LockAll.  FileName=" & theFileName)
        End If

    End Function

End Module
