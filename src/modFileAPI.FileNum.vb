' Puts Win32 file handles, in-memory copies of small files and MemoryStreams behind a "file
' number" interface with 1-based offsets, and adds file, folder and size helpers. Most FileNum_
' functions check the number, turn a negative offset into the current position, subtract one and
' pass the zero-based offset to a FileAPI_ call; a failure raises vbObjectError + 513 naming the
' function and its arguments. FileNum_OpenBINARY_ReadOnly can swap a handle for a slot in
' FileAPI_MemFiles, so later calls receive a mem file number instead. Shell file info comes back
' as a raw 352-byte buffer that UDT_GetSHFILEINFO_Info slices into fields, and the Stream_
' functions apply the same offset rules to MemoryStreams.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module modFileAPI

#Region " FileAPI Misc Declarations "

    ''' <summary>
    ''' The count that FileAPI_GetOpenFileCount and FileNum_GetOpenFileCount report.
    ''' </summary>
    Private FileAPI_OpenFileCount As Integer

    ''' <summary>
    ''' Used as the byte index where the display name starts in the SHFILEINFO buffer, just after
    ''' its three 4-byte fields (3 x 4 = 12).
    ''' </summary>
    Private Const SECURITY_ATTRIBUTES_UDTsize As Integer = 12
    ''' <summary>
    ''' The ANSI SHFILEINFO layout: three 4-byte fields, a 260-byte display name and an 80-byte type
    ''' name, 12 + 260 + 80 = 352.
    ''' </summary>
    Private Const SHFILEINFO_UDTsize As Integer = 352
    ''' <summary>
    ''' Size of the zero-filled buffer made by UDT_InitOVERLAPPED.
    ''' </summary>
    Private Const OVERLAPPED_UDTsize As Integer = 20

    ''' <summary>
    ''' The read-access bit for CreateFile; as a VB Integer this hex literal is the negative value
    ''' -2147483648, which still carries the same bit pattern.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000

    ''' <summary>
    ''' Wide form, so a "\\?\" name from FileAPI_GetUNCfileName opens. Failure gives
    ''' INVALID_HANDLE_VALUE (-1), which the FileNum_Open callers reject with their "> 0" test.
    ''' </summary>
    Private Declare Unicode Function CreateFile_NoUDT Lib "kernel32" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    ''' <summary>
    ''' lpBuffer is pinned, so the bytes read land in the caller's array. lpOverlapped is always 0.
    ''' </summary>
    Private Declare Function ReadFile_NoUDT Lib "kernel32" Alias "ReadFile" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    ''' <summary>
    ''' Mirrors ReadFile_NoUDT: the array is pinned during the call and the count actually written
    ''' comes back through lpNumberOfBytesWritten.
    ''' </summary>
    Private Declare Function WriteFile_NoUDT Lib "kernel32" Alias "WriteFile" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
    ''' <summary>
    ''' dwMoveMethod: 0 = from the start, 1 = from the current position, 2 = from the end.
    ''' </summary>
    Private Declare Function SetFilePointerEx Lib "kernel32" (ByVal hFile As IntPtr, ByVal liDistanceToMove As Long, ByRef lpNewFilePointer As UInt64, ByVal dwMoveMethod As Integer) As Integer
    ''' <summary>
    ''' Nonzero return means success; the size in bytes comes back ByRef as a 64-bit value.
    ''' </summary>
    Private Declare Function GetFileSizeEx Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpFileSize As Long) As Integer
    ''' <summary>
    ''' Cuts or extends the file at the current file pointer.
    ''' </summary>
    Private Declare Function SetEndOfFile Lib "kernel32" (ByVal hFile As IntPtr) As Integer
    ''' <summary>
    ''' Releases a handle obtained from CreateFile_NoUDT; nonzero on success.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    ''' <summary>
    ''' ANSI form taking a root path such as "C:\"; the cluster size is BytesPerSector times
    ''' SectorsPerCluster.
    ''' </summary>
    Private Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer
    ''' <summary>
    ''' ANSI form: UDT_GetSHFILEINFO_Info reads one byte per character.
    ''' </summary>
    Private Declare Function SHGetFileInfo_NoUDT Lib "shell32" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByVal psfi As Byte(), ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr

#End Region


#Region " Mem File stuff "

    ''' <summary>
    ''' Mem file numbers are 1 to FileAPI_MemCount - 1; slot 0 is never handed out.
    ''' </summary>
    Private Const FileAPI_MemCount As Integer = 64

    ''' <summary>
    ''' Slots 0 to 63; each holds a file's bytes in fileBytes and its length in fileLength, indexed
    ''' by the mem file number.
    ''' </summary>
    Private FileAPI_MemFiles(FileAPI_MemCount - 1) As FileAPI_MemFile

#End Region


#Region " FileNum_Open Functions (Access files via File Numbers) "

    ''' <summary>
    ''' Opens read-only and raises if the handle is not positive; a file of 1 to 99,999 bytes is
    ''' then copied into a mem slot and retFileNumber is replaced by that slot's number, so the
    ''' handle is already closed when this returns.
    ''' </summary>
    Public Function FileNum_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
        Dim retBool As Boolean = False
        ' Receives the mem file number from FileNum_OpenBINARY_InMemory.
        Dim tLong As Long
        retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)

        retBool = (retFileNumber > 0)
        FileNum_OpenBINARY_ReadOnly = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_OpenBinary_ReadOnly.  FileName=" & theFileName)


        '-----
        'If the file is under 100Kb, then load it into memory and
        ' use the FileNumber for a Mem File instead
        Dim theFileSize As Long = FileNum_GetFileSize(retFileNumber)
        Dim MemFileMax As Integer = 100000
        ' A 0-byte file and any file of 100,000 bytes or more keep the real handle; e.g. 5,000
        ' bytes goes to memory, 250,000 bytes does not.
        If theFileSize < MemFileMax And theFileSize > 0 Then
            ' The size check above keeps the value under 100,000, so it fits an Integer.
            Dim tInt As Integer = theFileSize
            Dim tString As String
            ' The "MEM:\" prefix gives the in-memory copy a name distinct from the disk file's.
            tString = "MEM:\" & theFileName
            tLong = 0
            FileNum_OpenBINARY_InMemory(tString, tLong, tInt)
            '
            ReDim FileAPI_MemFiles(tLong).fileBytes(tInt - 1)

            ' Offset 1 is the first byte in this 1-based scheme, so the whole file (tInt bytes)
            ' lands in the slot's array sized just above.
            FileNum_Binary_GetBytes(retFileNumber, 1, tInt, FileAPI_MemFiles(tLong).fileBytes)
            '
            FileAPI_MemFiles(tLong).fileLength = tInt
            '
            FileNum_Close(retFileNumber)
            retFileNumber = tLong
        End If
    End Function

    ''' <summary>
    ''' Opens without truncating and moves the pointer to end of file so writes are appended.
    ''' </summary>
    Public Function FileNum_OpenOUTPUT_APPEND(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
        Dim retBool As Boolean = False
        Dim theFileSize As Long

        retFileNumber = FileAPI_OpenFile(theFileName, False) '(APPEND MODE)
        retBool = (retFileNumber > 0)

        '----- Set the file pointer to the end of the file
        theFileSize = FileAPI_GetFileSize(retFileNumber)
        ' Size + 1 in 1-based terms is zero-based offset size, one past the last byte; e.g. a
        ' 200-byte file seeks to 201, so the next write starts at byte 200 of the API's count.
        Dim seekOK As Boolean = FileNum_SetCurrentOffset(retFileNumber, theFileSize + 1)

        FileNum_OpenOUTPUT_APPEND = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_OpenOutput_Append.  FileName=" & theFileName)
    End Function

    Public Function FileNum_OpenOUTPUT(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
        Dim retBool As Boolean = False

        ' The True argument here, unlike the False in the append variant, is the only difference
        ' between the two opens.
        retFileNumber = FileAPI_OpenFile(theFileName, True)
        retBool = (retFileNumber > 0)

        FileNum_OpenOUTPUT = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_OpenOutput.  FileName=" & theFileName)
    End Function

    Public Function FileNum_OpenOUTPUT_LockAll(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
        Dim retBool As Boolean = False

        ' Same flow as FileNum_OpenOUTPUT but through FileAPI_OpenFile_LockAll.
        retFileNumber = FileAPI_OpenFile_LockAll(theFileName, True)
        retBool = (retFileNumber > 0)

        FileNum_OpenOUTPUT_LockAll = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_OpenOutput_LockAll.  FileName=" & theFileName)
    End Function

    Public Function FileNum_OpenINPUT(ByVal theFileName As String, ByRef retFileNumber As Long) As Boolean
        Dim retBool As Boolean = False

        ' Same open as FileNum_OpenBINARY_ReadOnly but the handle is always kept, with no
        ' in-memory copy.
        retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)
        retBool = (retFileNumber > 0)

        FileNum_OpenINPUT = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_OpenInput.  FileName=" & theFileName)
    End Function

#End Region


#Region " FileNum_GetBytes Functions (Read data from a file using File Numbers) "

    ''' <summary>
    ''' fileOffset is 1-based; a negative value means "current position". Passing 0 becomes -1 after
    ''' the shift, fails the range test and raises, so valid offsets are 1 and up or negative.
    ''' </summary>
    Public Function FileNum_Binary_GetBytes(ByVal theFileNumber As Long, ByVal fileOffset As Long, ByVal readNumBytes As Integer, ByRef byteArray As Byte()) As Boolean
        ' E.g. with the file pointer at API position 9, FileNum_GetCurrentOffset returns 10, and
        ' the shift below brings it back to 9, so reading continues where it stopped.
        If fileOffset < 0 AndAlso theFileNumber > -1 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

        Dim retBool As Boolean = False
        fileOffset = fileOffset - 1 '(API fn is zero-based)
        If theFileNumber > 0 And fileOffset > -1 Then
            retBool = FileAPI_GetBytes(theFileNumber, fileOffset, readNumBytes, byteArray)
        End If

        FileNum_Binary_GetBytes = retBool

        If Not retBool Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_Binary_GetBytes." & "  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    ''' <summary>
    ''' Copies numBytesToWrite bytes starting at streamPos out of the stream and writes them to the
    ''' file number; the stream's own position is put back afterwards, so callers reading the stream
    ''' are not disturbed.
    ''' </summary>
    Public Function FileNum_Binary_PutStreamBytes(ByVal theFileNumber As Long, ByVal fileOffset As Long, theStream As IO.Stream, streamPos As Long, ByVal numBytesToWrite As Integer) As Boolean
        Dim origStreamPos As Long = theStream.Position
        theStream.Position = streamPos

        Dim bytes As [Byte]() = New [Byte](numBytesToWrite - 1) {}
        ' Stream.Read may return fewer bytes than asked; any unread tail of the array stays zero
        ' and is still written.
        theStream.Read(bytes, 0, bytes.Length)

        theStream.Position = origStreamPos

        Return FileNum_Binary_PutBytes(theFileNumber, fileOffset, bytes)
    End Function

    ''' <summary>
    ''' Writes the whole array; the byte count comes from its bounds, e.g. an array 0 To 9 writes 10
    ''' bytes. Same offset rules as FileNum_Binary_GetBytes.
    ''' </summary>
    Public Function FileNum_Binary_PutBytes(ByVal theFileNumber As Long, ByVal fileOffset As Long, ByRef byteArray As Byte()) As Boolean
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

        Dim retBool As Boolean = False
        fileOffset = fileOffset - 1 '(API fn is zero-based)
        Dim readNumBytes As Integer = -1
        ' UBound minus LBound plus one counts elements for any lower bound.
        readNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retBool = FileAPI_PutBytes(theFileNumber, fileOffset, readNumBytes, byteArray)
        End If

        FileNum_Binary_PutBytes = retBool

        If Not retBool Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_Binary_PutBytes." & "  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

#End Region


#Region " FileNum_PutStrings Functions (Read data from a file using File Numbers) "

    ''' <summary>
    ''' True only when both FileInfo objects are present and FullName, creation time, last write
    ''' time, length and attributes all match; if either is Nothing the result is False, even when
    ''' both are.
    ''' </summary>
    Public Function FileInfo_Compare(fi1 As FileInfo, fi2 As FileInfo) As Boolean
        If IsNothing(fi2) OrElse IsNothing(fi1) Then
            Return False
        End If

        Dim retVal As Boolean = True

        If fi1.FullName <> fi2.FullName Then
            Return False
        ElseIf fi1.CreationTime <> fi2.CreationTime Then
            Return False
        ElseIf fi1.LastWriteTime <> fi2.LastWriteTime Then
            Return False
        ElseIf fi1.Length <> fi2.Length Then
            Return False
        ElseIf fi1.Attributes <> fi2.Attributes Then
            Return False
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Same offset rules as the byte writers; the string's conversion to bytes is left to
    ''' FileAPI_PutString.
    ''' </summary>
    Public Function FileNum_Binary_PutString(ByVal theFileNumber As Long, ByVal fileOffset As Long, ByVal theString As String) As Boolean
        If theFileNumber > -1 AndAlso fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

        Dim retBool As Boolean = False
        fileOffset = fileOffset - 1 '(API fn is zero-based)
        If theFileNumber > 0 And fileOffset > -1 Then
            retBool = FileAPI_PutString(theFileNumber, fileOffset, theString)
        End If

        FileNum_Binary_PutString = retBool

        If Not retBool Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_Binary_PutString." & "  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function


    ''' <summary>
    ''' Like FileNum_Binary_PutString but appends CR LF, so each call writes one text line; e.g.
    ''' "abc" writes 5 bytes. The file number here is an Integer rather than a Long.
    ''' </summary>
    Public Function FileNum_Output_PrintString(ByVal theFileNumber As Integer, ByVal fileOffset As Long, ByVal theString As String) As Boolean
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

        Dim retBool As Boolean = False
        fileOffset = fileOffset - 1 '(API fn is zero-based)
        If theFileNumber > 0 And fileOffset > -1 Then
            retBool = FileAPI_PutString(theFileNumber, fileOffset, theString & Chr(13) & Chr(10))
        End If

        FileNum_Output_PrintString = retBool

        If Not retBool Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_Output_PrintString." & "  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

#End Region


#Region " FileNum_GetStrings Functions (Read data from a file using File Numbers) "

    ''' <summary>
    ''' Reads readNumBytes bytes as a string into retString; same 1-based and negative-offset rules
    ''' as FileNum_Binary_GetBytes.
    ''' </summary>
    Public Function FileNum_Binary_GetString(ByVal theFileNumber As Long, ByVal fileOffset As Long, ByVal readNumBytes As Integer, ByRef retString As String) As Boolean
        If theFileNumber > -1 And fileOffset < 0 Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)

        Dim retBool As Boolean = False
        fileOffset = fileOffset - 1 '(API fn is zero-based)
        If theFileNumber > 0 And fileOffset > -1 Then
            retBool = FileAPI_GetString(theFileNumber, fileOffset, readNumBytes, retString)
        End If

        FileNum_Binary_GetString = retBool

        If Not retBool Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_Binary_GetString." & "  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

#End Region

#Region " FileNum_Close Functions (Close files using File Numbers) "

    ''' <summary>
    ''' No error is raised here, even for a number below 1 or a failed close.
    ''' </summary>
    Public Sub FileNum_Close(ByVal theFileNumber As Long)
        Dim NoErrors As Boolean = False
        NoErrors = FileAPI_CloseFile(theFileNumber)
        If (theFileNumber < 1) Or (NoErrors = False) Then
        End If
    End Sub

#End Region

#Region " File Offset (Get/Set) Functions using FileStreams and File Numbers "


    ''' <summary>
    ''' Setting Position on a FileStream seeks; any exception is turned into a raised error carrying
    ''' the stream's name.
    ''' </summary>
    Public Function FileStream_SetCurrentOffset(ByVal theFileStream As FileStream, ByVal newOffset As Long) As Boolean
        Try
            theFileStream.Position = newOffset
            Return True
        Catch ex As Exception
            FileStream_SetCurrentOffset = False
            Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset.  StreamName=" & theFileStream.Name)
        End Try
    End Function
    ''' <summary>
    ''' Numbers below 1 raise; otherwise the size comes straight from FileAPI_GetFileSize.
    ''' </summary>
    Public Function FileNum_GetFileSize(ByVal theFileNumber As Long) As Long
        Dim retResult As Long = -1
        If theFileNumber < 1 Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_GetFileSize." & "  FileNum=" & theFileNumber)
            Return -1
        Else
            retResult = FileAPI_GetFileSize(theFileNumber)
            Return retResult
        End If
    End Function

    ''' <summary>
    ''' Rounds a byte count up to a whole number of clusters on the drive named by the first
    ''' character of driveLetter.
    ''' </summary>
    Public Function FileAPI_GetFileSizeOnDisk(ByVal theFileSize As Long, ByVal driveLetter As String) As Long

        '-----
        'Get the ClusterSize for the given drive
        driveLetter = UCase(Left(driveLetter, 1)) & ":\"
        Dim SectorsPerCluster As Integer = Nothing
        Dim BytesPerSector As Integer = Nothing
        Dim NumberOfFreeClusters As Integer = Nothing
        Dim TotalNumberOfClusters As Integer = Nothing
        ' The return value is not checked; on failure the outputs stay 0, retBytes is 0 and the
        ' size is returned unchanged.
        GetDiskFreeSpace(driveLetter, SectorsPerCluster, BytesPerSector, NumberOfFreeClusters, TotalNumberOfClusters)
        Dim retBytes As Integer = (BytesPerSector * SectorsPerCluster)

        '----
        'Round up the file size
        If retBytes > 0 AndAlso theFileSize Mod retBytes <> 0 Then
            theFileSize = theFileSize + retBytes - (theFileSize Mod retBytes)
        End If

        FileAPI_GetFileSizeOnDisk = theFileSize

    End Function

    ''' <summary>
    ''' Asks the shell for the type description of a name; with SHGFI_USEFILEATTRIBUTES the shell
    ''' works from the name and the given attributes, so the file does not have to exist.
    ''' </summary>
    Public Function FileAPI_GetFileType(theFileName As String) As String

        ' Adds an explicit terminator to the ANSI string passed to SHGetFileInfoA.
        theFileName = theFileName & Chr(0)

        Dim fi As Byte() = New Byte(0) {}

        ' Replaces the one-byte placeholder with a zeroed 352-byte buffer, the size passed as
        ' cbFileInfo below.
        Call UDT_InitSHFILEINFO(fi)

        Const SHGFI_TYPENAME As Integer = &H400
        Const SHGFI_USEFILEATTRIBUTES As Integer = &H10
        ' The returned value is not examined; if the call fills nothing, the type-name bytes stay
        ' zero and the result is "".
        Dim a As IntPtr = SHGetFileInfo_NoUDT(theFileName, 0, fi, SHFILEINFO_UDTsize, SHGFI_TYPENAME Or SHGFI_USEFILEATTRIBUTES)

        Dim fType As String = ""

        Dim tInt1 As Integer = Nothing
        Dim tInt2 As Integer = Nothing
        Dim tInt3 As Integer = Nothing

        UDT_GetSHFILEINFO_Info(fi, tInt1, tInt2, tInt3, "", fType)

        FileAPI_GetFileType = fType

    End Function


    ''' <summary>
    ''' Position read failures become a raised error naming the stream.
    ''' </summary>
    Public Function FileStream_GetCurrentOffset(ByVal theFileStream As FileStream) As Long
        Try
            Return theFileStream.Position
        Catch ex As Exception
            Err.Raise(vbObjectError + 513, , "Error in FileStream_GetCurrentOffset.  StreamName=" & theFileStream.Name)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Turns the zero-based API position into this module's 1-based offset, e.g. API 0 (start of
    ''' file) gives 1. Numbers below 1 give -1 and raise.
    ''' </summary>
    Public Function FileNum_GetCurrentOffset(ByVal theFileNumber As Long) As Long
        Dim retOffset As Long = -1
        If theFileNumber > 0 Then
            retOffset = FileAPI_GetCurrentOffset(theFileNumber)
            retOffset = retOffset + 1  '(API functions are zero-based)
        End If

        FileNum_GetCurrentOffset = retOffset

        If theFileNumber < 1 Or retOffset < 0 Then
            Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset." & "  FileNum=" & theFileNumber)
        End If
    End Function


    ''' <summary>
    ''' Accepts a 1-based offset, e.g. 1 seeks to the first byte (API offset 0); a failed seek
    ''' raises.
    ''' </summary>
    Public Function FileNum_SetCurrentOffset(ByVal theFileNumber As Long, ByVal newOffset As Long) As Boolean
        Dim retBool As Boolean = False
        newOffset = newOffset - 1 '(API functions are zero-based)
        retBool = FileAPI_SetFileOffset(theFileNumber, newOffset)
        FileNum_SetCurrentOffset = retBool

        If Not retBool Then Err.Raise(vbObjectError + 513, , "Error in FileNum_GetCurrentOffset." & "  FileNum=" & theFileNumber)
    End Function

#End Region

#Region " Get number of open files "

    Public Function FileAPI_GetOpenFileCount() As Integer
        FileAPI_GetOpenFileCount = FileAPI_OpenFileCount
    End Function

#End Region

#Region " FileNum_Get/SetOffset + Get# Functions "

    Public Function FileNum_GetOpenFileCount() As Integer
        FileNum_GetOpenFileCount = FileAPI_GetOpenFileCount()
    End Function

#End Region

#Region " Delete File "

    ''' <summary>
    ''' True when the file is gone after the call, including when it was never there; delete errors
    ''' are swallowed and show up only as a False result.
    ''' </summary>
    Public Function FileAPI_DeleteFile(ByVal theFileName As String) As Boolean
        Try
            If Not (System.IO.File.Exists(theFileName)) Then Return True
        Catch ex As Exception
        End Try

        Try
            System.IO.File.Delete(theFileName)
        Catch ex As Exception
        End Try

        FileAPI_DeleteFile = Not (System.IO.File.Exists(theFileName))
    End Function

    ''' <summary>
    ''' Same as FileAPI_DeleteFile.
    ''' </summary>
    Public Function File_Delete(ByVal theFileName As String) As Boolean
        Return FileAPI_DeleteFile(theFileName)
    End Function

    ''' <summary>
    ''' False for folders and on any error.
    ''' </summary>
    Public Function FileAPI_FileExists(ByVal theFileName As String) As Boolean
        Try
            Return System.IO.File.Exists(theFileName)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Folders + Temp path "

    ''' <summary>
    ''' Creates the folder and any missing parents. True when the folder exists afterwards, so a
    ''' folder that is already there gives True.
    ''' </summary>
    Public Function Dir_Create(ByVal theFolderName As String) As Boolean
        If theFolderName = "" Then Return False
        Try
            Directory.CreateDirectory(theFolderName)
        Catch ex As Exception
        End Try
        Return Directory.Exists(theFolderName)
    End Function

    ''' <summary>
    ''' Deletes every file and every subfolder (with its contents) in the folder, but not the folder
    ''' itself. Errors are swallowed; True when the folder is empty afterwards.
    ''' </summary>
    Public Function Dir_PurgeContents(ByVal theFolderName As String) As Boolean
        Try
            For Each tFile As String In Directory.GetFiles(theFolderName)
                Try
                    File.Delete(tFile)
                Catch ex As Exception
                End Try
            Next
            For Each tDir As String In Directory.GetDirectories(theFolderName)
                Try
                    Directory.Delete(tDir, True)
                Catch ex As Exception
                End Try
            Next
            ' Entries that could not be deleted remain, so the count decides the result; a missing
            ' folder throws in GetFiles and gives False.
            Return Directory.GetFileSystemEntries(theFolderName).Length = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The user's temp folder, with a trailing separator.
    ''' </summary>
    Public Function TempFile_GetTempPath() As String
        Return System.IO.Path.GetTempPath()
    End Function

#End Region

#Region " FileAPI_GetFileSize + FileAPI_Get/SetBytes + FileAPI_Get/SetString Functions "


    ''' <summary>
    ''' Formats a byte count with a unit chosen by powers of 1024, then picks decimals by magnitude:
    ''' under 10 two places, under 100 one, else none. E.g. 1536 gives "1.50 KB", 52,428,800 gives
    ''' "50.0 MB" and 1000 gives "1,000 bytes".
    ''' </summary>
    Public Function FileAPI_GetFileSizeString(ByVal theFileSize As Long) As String
        Dim retVal As String = ""
        Dim tDbl As Double = 0
        Dim tStr As String = ""
        ' Negative sizes also land in this branch and print as bytes.
        If (theFileSize < 1024) Then
            tDbl = theFileSize
            tStr = " bytes"
            retVal = Format(tDbl, "###,##0") & " bytes"
        ElseIf (theFileSize < 1024 * 1024) Then
            tDbl = theFileSize / 1024#
            tStr = " KB"
        ElseIf (theFileSize < 1024L * 1024 * 1024) Then
            tDbl = theFileSize / 1048576.0#
            tStr = " MB"
        ElseIf (theFileSize < 1024L * 1024 * 1024 * 1024) Then
            tDbl = theFileSize / 1073741824.0#
            tStr = " GB"
        ElseIf (theFileSize < 1024L * 1024 * 1024 * 1024 * 1024) Then
            tDbl = theFileSize / 1099511627776.0#
            tStr = " TB"
        End If

        '----
        If (theFileSize < 1024) Then
            retVal = Format(tDbl, "###,##0") & tStr
        ElseIf (tDbl < 10.0#) Then
            retVal = Format(tDbl, "###,##0.00") & tStr
        ElseIf (tDbl < 100.0#) Then
            retVal = Format(tDbl, "###,##0.0") & tStr
        Else
            retVal = Format(tDbl, "###,##0") & tStr
        End If

        FileAPI_GetFileSizeString = retVal
    End Function

#End Region

#Region " SHFILEINFO UDT functions "

    ''' <summary>
    ''' ReDim on the ByRef array replaces the caller's array with a zero-filled one of SHFILEINFO
    ''' size.
    ''' </summary>
    Private Sub UDT_InitSHFILEINFO(ByRef udtBytes As Byte())
        ReDim udtBytes(SHFILEINFO_UDTsize - 1)
    End Sub

    ''' <summary>
    ''' Splits the SHFILEINFO buffer: three 4-byte fields at bytes 0-11, each joined with the
    ''' group's first byte as ByteHigh, then two zero-terminated ANSI strings.
    ''' </summary>
    Private Sub UDT_GetSHFILEINFO_Info(ByRef udtBytes As Byte(), ByRef hIcon As Integer, ByRef idxIcon As Integer, ByRef fAttribs As Integer, ByVal retDispName As String, ByRef retDispType As String)
        hIcon = FileAPI_4BytesToLONG(udtBytes(0), udtBytes(1), udtBytes(2), udtBytes(3), 0, False)
        idxIcon = FileAPI_4BytesToLONG(udtBytes(4), udtBytes(5), udtBytes(6), udtBytes(7), 0, False)
        fAttribs = FileAPI_4BytesToLONG(udtBytes(8), udtBytes(9), udtBytes(10), udtBytes(11), 0, False)

        Dim tIdx As Integer
        Dim tStr As String = ""

        '----- Display name
        For tIdx = SECURITY_ATTRIBUTES_UDTsize To 271
            If udtBytes(tIdx) = 0 Then Exit For
            tStr = tStr & Chr(udtBytes(tIdx))
        Next
        retDispName = tStr

        '----- Type name
        tStr = ""
        ' Bytes 272 to 351 are the 80-byte type name, read the same way; this is the value
        ' FileAPI_GetFileType returns.
        For tIdx = 272 To 351
            If udtBytes(tIdx) = 0 Then Exit For
            tStr = tStr & Chr(udtBytes(tIdx))
        Next
        retDispType = tStr
    End Sub

    ''' <summary>
    ''' Joins 4 bytes into a 32-bit value, ByteHigh first (reverseBytes makes ByteLow the high
    ''' byte), as TIF_4BytesToINT does. NumBitsForSIGN > 0 reads the lowest NumBitsForSIGN bits as
    ''' two's complement; e.g. with 16, 65534 gives -2. Values of 2^31 and more wrap to negative.
    ''' </summary>
    Private Function FileAPI_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte, ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        Dim ByteArray(3) As Byte
        If Not reverseBytes Then
            ByteArray(0) = ByteLow
            ByteArray(1) = ByteMidL
            ByteArray(2) = ByteMidH
            ByteArray(3) = ByteHigh
        Else
            ByteArray(3) = ByteLow
            ByteArray(2) = ByteMidL
            ByteArray(1) = ByteMidH
            ByteArray(0) = ByteHigh
        End If
        ' ToUInt32 reads the four bytes unsigned into a Long, so no sign is applied before the
        ' NumBitsForSIGN step.
        Dim lngVal As Long = BitConverter.ToUInt32(ByteArray, 0)
        If NumBitsForSIGN > 0 AndAlso lngVal >= (1L << (NumBitsForSIGN - 1)) Then
            lngVal = lngVal - (1L << NumBitsForSIGN)
        End If
        ' GetBytes on the Long gives 8 little-endian bytes and ToInt32 keeps the low 4; e.g.
        ' 4294967295 (all bits set) becomes -1.
        Return BitConverter.ToInt32(BitConverter.GetBytes(lngVal), 0)
    End Function

#End Region

#Region " Stream_Binary_PutString function "

    ''' <summary>
    ''' Writes the string's bytes in the system default encoding at a 1-based offset in a
    ''' MemoryStream, leaving Position just after them. A negative offset means the current
    ''' position; only an offset of 0 returns False.
    ''' </summary>
    Public Function Stream_Binary_PutString(ByRef theStream As IO.MemoryStream, fileOffset As Long, ByVal theString As String) As Boolean
        If fileOffset < 0 Then
            ' Adding one here cancels the shift below, so the write starts exactly at Position.
            fileOffset = theStream.Position + 1
        End If

        fileOffset = fileOffset - 1 '(API fn is zero-based)
        Dim tmpBytes As Byte() = System.Text.Encoding.[Default].GetBytes(theString)

        If fileOffset > -1 Then
            ' Grows Capacity by the string's byte count when the write would run past it.
            If tmpBytes.Length + fileOffset > theStream.Capacity Then
                theStream.Capacity = theStream.Capacity + tmpBytes.Length
            End If
            '
            theStream.Position = fileOffset
            ' A MemoryStream zero-fills any gap when Position is beyond its length, so writing
            ' past the end leaves zeros between the old end and the new bytes.
            theStream.Write(tmpBytes, 0, tmpBytes.Length)
            Return True
        Else
            Return False
        End If
    End Function


#End Region

#Region " Input + LineInput Stream functions "

    ''' <summary>
    ''' Reads one CR LF terminated line starting at a 1-based offset (negative means current
    ''' Position) and leaves Position after the terminator. The -1 length makes the reader use the
    ''' whole stream length as its limit.
    ''' </summary>
    Public Function Stream_Input_GetLineString(ByRef theStream As IO.MemoryStream, fileOffset As Long, ByRef retString As String) As Boolean
        If fileOffset < 0 Then
            fileOffset = theStream.Position + 1
        End If
        Dim retBool As Boolean = False

        fileOffset = fileOffset - 1 '(API fn is zero-based)
        If fileOffset > -1 Then
            retBool = Stream_ReadLineFromBinaryFile(theStream, fileOffset, -1, vbCrLf, retString)
        End If

        Stream_Input_GetLineString = retBool
    End Function


    ''' <summary>
    ''' Scans the stream in 4000-byte chunks for EOLstring and returns the text before it; the line
    ''' never includes the terminator. The result is always True.
    ''' </summary>
    Private Function Stream_ReadLineFromBinaryFile(ByRef theStream As IO.MemoryStream, ByVal inpFoffset As Long, ByVal inpFLen As Long, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        'Use vbLf for bin files; use vbCrLf() for text files

        retLineStr = ""

        If inpFoffset < 0 Then inpFoffset = theStream.Position
        If inpFLen < 1 Then inpFLen = theStream.Length

        Dim tStop As Integer
        Dim tStart As Long
        Dim tLen As Integer
        Dim tLoc As Integer

        ' The terminator's length sets both the chunk overlap and how far Position jumps past the
        ' line at the end.
        tStop = Len(EOLstring)

        Dim retBool As Boolean = True

        Dim tBytes As Byte() = New Byte(0) {}
        Dim tStr As String = ""

        tStart = inpFoffset
        tLen = 4000
        Do
            ' Besides the checks below, stops once the start passes the limit; a start exactly at
            ' the end reads an empty chunk and leaves through the last-chunk branch.
            If (tStart > inpFLen) Then Exit Do

            ' Shortens the last chunk so the read stops at the stream's length.
            If (tLen > (theStream.Length - tStart)) Then
                tLen = theStream.Length - tStart
            End If
            ReDim tBytes(tLen - 1)
            theStream.Position = tStart
            theStream.Read(tBytes, 0, tBytes.Length)
            tStr = System.Text.Encoding.[Default].GetString(tBytes)
            tLoc = InStr(1, tStr, EOLstring, vbBinaryCompare)

            ' InStr is 1-based: a terminator found at position 5 means characters 1 to 4 are the
            ' line's tail.
            If tLoc > 1 Then
                ' EOL char is found; concat the complete line; exit
                retLineStr = retLineStr & Left(tStr, tLoc - 1)
                Exit Do
            ElseIf tLoc = 1 Then
                'EOL char is at the very start;
                ' don't add anything; exit
                retLineStr = retLineStr
                Exit Do
            ElseIf tStart + tLen >= theStream.Length Then
                ' Last chunk of the stream with no terminator: keep all of it; exit
                retLineStr = retLineStr & tStr
                Exit Do
            Else
                ' Keeps all but the last tStop - 1 characters; with CR LF (tStop 2) and 4000
                ' bytes, 3999 are kept.
                retLineStr = retLineStr & Left(tStr, tLen - tStop + 1)
            End If

            ' Advancing by tLen - tStop + 1 rereads the last tStop - 1 bytes, so a terminator
            ' split across two chunks is still found in the next one; the kept text and the step
            ' are the same length, so no byte is counted twice.
            tStart = tStart + (tLen - tStop + 1)
        Loop While 1 = 1

        ' E.g. "abc" plus CR LF starting at 0 leaves Position at 0 + 3 + 2 = 5, the start of the
        ' next line. An empty line moves Position past its terminator only.
        theStream.Position = inpFoffset + Len(retLineStr) + tStop

        Return retBool
    End Function


#End Region


#Region " File_Get/SetAttributes, DateTimeModified, SizeInBytes functions + misc "

    ''' <summary>
    ''' Sizes the buffer to 20 zero bytes.
    ''' </summary>
    Private Sub UDT_InitOVERLAPPED(ByRef udtBytes As Byte())
        ReDim udtBytes(OVERLAPPED_UDTsize - 1)
    End Sub

    ''' <summary>
    ''' True when both files have the same length and identical bytes, compared in 128,000-byte
    ''' chunks and stopping at the first difference. A missing file makes the FileStream constructor
    ''' throw, which is not caught here.
    ''' </summary>
    Public Function File_CompareWithFile(ByVal inpFileName1 As String, ByVal inpFileName2 As String) As Boolean
        Using fs1 As New FileStream(inpFileName1, FileMode.Open, FileAccess.Read)
        Using fs2 As New FileStream(inpFileName2, FileMode.Open, FileAccess.Read)

        Dim chunkSize As Integer = 128000
        Dim bytes1 As [Byte]() = New [Byte](chunkSize - 1) {}
        Dim bytes2 As [Byte]() = New [Byte](chunkSize - 1) {}
        Dim filePos As Long = 0

        ' check the file sizes. If they are not the same, the files
        ' are not the same.
        If fs1.Length <> fs2.Length Then
            ' Close the file
            fs1.Close()
            fs1.Dispose()
            fs2.Close()
            fs2.Dispose()

            ' Return false to indicate files are different
            Return False
        End If

        Dim diOffset As Integer = 0
        Dim ix As Integer
        Dim retval As Boolean = True

        Do
            diOffset = diOffset + 1
            ' Every 1001 chunks, DoEvents lets a Windows Forms UI process its messages while a
            ' large comparison runs.
            If diOffset > 1000 Then
                diOffset = 0
                System.Windows.Forms.Application.DoEvents()
            End If
            If Not (fs1.Position < fs1.Length) Then Exit Do
            ' The last, shorter chunk gets arrays sized to exactly the bytes left, so the byte
            ' loop never looks past the data.
            If fs1.Position + chunkSize >= fs1.Length Then
                chunkSize = CInt(fs1.Length - fs1.Position)
                bytes1 = New [Byte](chunkSize - 1) {}
                bytes2 = New [Byte](chunkSize - 1) {}
            End If
            fs1.Read(bytes1, 0, chunkSize)
            ' fs2 has the same length and is read in step, so both buffers cover the same file
            ' positions.
            fs2.Read(bytes2, 0, chunkSize)
            For ix = 0 To chunkSize - 1
                If bytes1(ix) <> bytes2(ix) Then
                    retval = False
                    Exit Do
                End If
            Next
        Loop
        ' Close the files.
        fs1.Close()
        fs1.Dispose()
        fs2.Close()
        fs2.Dispose()

        Return retval
        End Using
        End Using
    End Function

    ''' <summary>
    ''' Formats the UTC last write time as month-day-year, with month and day padded to two digits
    ''' and the year unpadded; any error gives "".
    ''' </summary>
    Public Function File_GetDateModified(ByVal theFileName As String) As String
        Dim fi As FileInfo
        Dim fd As DateTime
        Dim retVal As String = ""
        Try
            fi = New FileInfo(theFileName)
            fd = fi.LastWriteTimeUtc
            retVal = Format(fd.Month, "00") & "-" & Format(fd.Day, "00") & "-" & fd.Year
        Catch ex As Exception

        End Try
        File_GetDateModified = retVal
    End Function

    ''' <summary>
    ''' Formats the UTC last write time as 24-hour HH:MM:SS, e.g. 9:05:03 gives "09:05:03"; any
    ''' error gives "".
    ''' </summary>
    Public Function File_GetTimeModified(ByVal theFileName As String) As String
        Dim fi As FileInfo
        Dim fd As DateTime
        Dim retVal As String = ""
        Try
            fi = New FileInfo(theFileName)
            fd = fi.LastWriteTimeUtc
            retVal = Format(fd.Hour, "00") & ":" & Format(fd.Minute, "00") & ":" & Format(fd.Second, "00")
        Catch ex As Exception

        End Try
        File_GetTimeModified = retVal
    End Function

    ''' <summary>
    ''' A missing file or a folder path makes FileInfo.Length throw, so those give -1.
    ''' </summary>
    Public Function File_GetSize(ByVal theFileName As String) As Long
        Dim fi As FileInfo
        Dim retVal As Long = 0

        Try
            fi = New FileInfo(theFileName)
            retVal = fi.Length
        Catch ex As Exception
            retVal = -1
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Sets each ByRef flag by masking its FileAttributes bit; on an error it returns False and the
    ''' flags keep the values the caller passed in.
    ''' </summary>
    Public Function File_GetAttributes(ByVal theFileName As String, ByRef attrArchive As Boolean, ByRef attrReadOnly As Boolean, ByRef attrSystem As Boolean, ByRef attrHidden As Boolean, ByRef attrDirectory As Boolean) As Boolean
        Dim fi As FileInfo
        Dim fa As FileAttributes

        Try
            fi = New FileInfo(theFileName)
            fa = fi.Attributes
            attrArchive = ((fa And System.IO.FileAttributes.Archive) = System.IO.FileAttributes.Archive)
            attrReadOnly = ((fa And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly)
            attrHidden = ((fa And System.IO.FileAttributes.Hidden) = System.IO.FileAttributes.Hidden)
            attrSystem = ((fa And System.IO.FileAttributes.System) = System.IO.FileAttributes.System)
            attrDirectory = ((fa And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the absolute path from FileInfo.FullName for an existing file, else ""; a folder
    ''' path also gives "".
    ''' </summary>
    Public Function File_GetLongFileName(ByVal theFileName As String) As String
        Dim fi As FileInfo
        If File.Exists(theFileName) Then
            fi = New FileInfo(theFileName)
            File_GetLongFileName = fi.FullName
            fi = Nothing
        Else
            File_GetLongFileName = ""
        End If
    End Function


    ''' <summary>
    ''' Reduces a command line to its program path. E.g. a value of a quoted path followed by a
    ''' quoted "%1" keeps only the text inside the first pair of quotes; "app.exe /open" becomes
    ''' "app.exe".
    ''' </summary>
    Private Function File_GetAssociatedProgram_CleanFileName(ByVal theFileName As String) As String
        ' - Remove any quotes
        ' - Remove any "/switches"
        Dim tInt As Integer = 0

        ' "%1" is removed first, so the trim and quote tests see the text without it.
        theFileName = Trim(Replace(theFileName, "%1", ""))

        '----
        If theFileName.StartsWith("""") Then
            ' Looks for the closing quote from the second character on; with no closing quote the
            ' string is left as it is.
            tInt = InStr(2, theFileName, """")
            If tInt > 0 Then
                theFileName = Trim(Mid(theFileName, 2, tInt - 2))
            End If
        End If

        tInt = InStr(1, theFileName, "/")
        ' A slash at the very first position is kept; only a later one cuts the string.
        If tInt > 1 Then
            theFileName = Left(theFileName, tInt - 1)
        End If

        theFileName = Trim(theFileName)

        Return theFileName
    End Function

#End Region

End Module
