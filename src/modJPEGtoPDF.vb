' Fills frmMulti.ListView1 with image files and turns them into PDF or XPS documents, either one
' document for the whole list or one per image page. The add routines accept files, folders, list
' files and CBZ archives, and store each accepted image as an item whose Text is the file name and
' whose Tag is its folder; the four convert routines later rebuild each path as Tag & Text. For
' every list item the converters ask JPEGtoPDF_GetImageNumPages for a page count, and pass each
' page through JPEGtoPDF_ConvertImage into a temporary file; JPEG 2000 pages bound for PDF are the
' exception and go in unconverted. Each page is sized from its pixels and DPI against the form's
' page and margin settings, then placed through the XPSwrite_ routines or a clsPDF writer.
' JPEGtoPDF_InCMDmode is shared state that suppresses some prompts; the remaining routines map
' EXIF orientation codes, split delimited strings, keep sorted string arrays and order pages for
' booklets.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports IxleNix.modDC
Imports IxleNix.modXPS
Imports IxleNix.modPNG
Imports IxleNix.modJPG
Imports IxleNix.modJ2K
Imports IxleNix.modJP2

Module modJPEGtoPDF


    Public JPEGtoPDF_LastPath As String
    ''' <summary>
    ''' When True, a failed load in JPEGtoPDF_AddDroppedFiles is skipped without a message, and the
    ''' overwrite questions in JPEGtoPDF_Convert_SingleXPS and JPEGtoPDF_Convert_SinglePDF are
    ''' answered Yes. The conversion error prompts do not look at it.
    ''' </summary>
    Public JPEGtoPDF_InCMDmode As Boolean = False

    ''' <summary>
    ''' Metric and inch helpers used to turn the form's page sizes and margins into inches or page
    ''' units; for example 210 mm gives about 8.268 in.
    ''' </summary>
    Public Function JPEGtoPDF_mm2cm(ByVal NumMillimeters As Double) As Double
        Return NumMillimeters / 10
    End Function
    Public Function JPEGtoPDF_cm2mm(ByVal NumCentimeters As Double) As Double
        Return NumCentimeters * 10
    End Function
    Public Function JPEGtoPDF_mm2In(ByVal NumMillimeters As Double) As Double
        Return (NumMillimeters / 25.3999998)
    End Function
    Public Function JPEGtoPDF_In2mm(ByVal numInches As Double) As Double
        Return (numInches * 25.3999998)
    End Function
    ''' <summary>
    ''' Divides by 2.53999998, so a 21 cm page width becomes about 8.27 in. The converters also pass
    ''' margins that were already multiplied by 72 or 96 through it, which turns centimetres
    ''' straight into page units.
    ''' </summary>
    Public Function JPEGtoPDF_cm2In(ByVal NumCentimeters As Double) As Double
        Return NumCentimeters / 2.53999998
    End Function
    Public Function JPEGtoPDF_In2cm(ByVal numInches As Double) As Double
        Return numInches * 2.53999998
    End Function
    ''' <summary>
    ''' Adds dropped paths (image files, folders, .TXT/.LST list files and .CBZ archives) to the
    ''' list, recursing into folder contents, list lines and extracted archive pages. Each path is
    ''' split into folder and name and skipped if that pair is already listed. Otherwise it is added
    ''' only when the check for its type passes. The type is decided by the uppercased text from the
    ''' last dot on, and only the first droppedFileCount entries of the array are read.
    ''' </summary>
    Public Sub JPEGtoPDF_AddDroppedFiles(ByRef droppedFiles() As String, ByVal droppedFileCount As Integer)

        Dim tmpItem As ListViewItem
        Dim rightBckSlash As Integer
        Dim FPath As String, fname As String
        Dim blnAdded As Boolean

        Dim w As Integer, h As Integer
        Dim hdpi As Integer, vdpi As Integer
        Dim hasICCprofile As Boolean
        Dim blnOK As Boolean

        Dim f As Integer
        Dim i2 As Integer
        Dim p As String

        For f = 0 To droppedFileCount - 1

            p = droppedFiles(f)
            ' Double quotes are stripped so that paths pasted with surrounding quotes still match
            ' real files and folders.
            p = Replace(p, Chr(34), "")
            If Path.DirectorySeparatorChar = "/"c Then p = Replace(p, "/", "\") ' paths from a Unix host (Mono)
            ' The split keeps the trailing backslash on the folder: "C:\pics\a.jpg" gives FPath
            ' "C:\pics\" and fname "a.jpg". A path with no backslash gives an empty FPath and the
            ' whole text as the name.
            rightBckSlash = InStrRev(p, "\", -1)
            FPath = Left(p, rightBckSlash)
            fname = Mid(p, rightBckSlash + 1)

            ' The duplicate test needs both the item's Tag (folder) and Text (name) to match, so
            ' the same name in two folders is listed twice but the same file is not.
            blnAdded = False
            For i2 = 0 To frmMulti.ListView1.Items.Count - 1
                If frmMulti.ListView1.Items(i2).Tag.ToString = FPath Then
                    If frmMulti.ListView1.Items(i2).Text = fname Then
                        blnAdded = True
                        Exit For
                    End If
                End If
            Next
            If blnAdded = True Then Continue For

            Dim i_exifCode As Integer = 0

            ' Folders are tested before the extension, so a folder whose name contains a dot is
            ' still scanned rather than treated as a file.
            If Directory.Exists(p) = True Then

                'is a path.  check for image files
                Dim subFileNames(0) As String, subFileCount As Integer = 0
                ' Set while a folder is scanned so that files failing to load inside it are
                ' skipped without a message box. Its earlier value comes back once the folder is
                ' done, so a command-line run stays unattended.
                Dim wasInCMDmode As Boolean = JPEGtoPDF_InCMDmode
                JPEGtoPDF_InCMDmode = True
                ' The folder's files are added before its subfolders, each group in the order the
                ' Directory call returns it.
                subFileNames = Directory.GetFiles(p) 'get files in this base folder
                Call JPEGtoPDF_AddDroppedFiles(subFileNames, subFileNames.Length)
                subFileNames = Directory.GetDirectories(p) 'get subfolders
                Call JPEGtoPDF_AddDroppedFiles(subFileNames, subFileNames.Length)
                JPEGtoPDF_InCMDmode = wasInCMDmode

            Else

                ' rightBckSlash is reused here for the last dot; a name with no dot (position 0)
                ' is ignored without any message.
                rightBckSlash = InStrRev(p, ".", -1)
                If rightBckSlash <> 0 Then

                    Dim fileExt As String
                    fileExt = UCase(Mid(p, rightBckSlash))
                    blnOK = False
                    Select Case fileExt
                        Case ".JPG", ".JPEG", ".JPE"
                            ' Width, height and DPI are read only to validate the file; the pixels
                            ' themselves are decoded later, during conversion.
                            blnOK = JPGread_GetImageInfo(p, w, h, hdpi, vdpi, 0, 0, i_exifCode, hasICCprofile, 1, -1)

                        Case ".JP2", ".JPF"
                            blnOK = JP2read_GetImageInfo(p, w, h, hdpi, vdpi, 0, 0, 1)

                        Case ".J2K"
                            blnOK = J2Kread_GetImageInfo(p, w, h, hdpi, vdpi, 0, 0, 1)

                        Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF", ".XPS"
                            ' For these formats the file only has to exist, so a file that cannot
                            ' actually be decoded shows up later as a conversion error.
                            blnOK = FileAPI_FileExists(p)

                        Case ".TXT", ".LST"
                            'a list file
                            Dim listLines() As String
                            ' Each line of the list is fed back in as a full path, so a list can
                            ' name files, folders, other lists or archives. A blank line has no
                            ' dot and is not a folder, so it adds nothing.
                            listLines = System.IO.File.ReadAllLines(p)
                            Call JPEGtoPDF_AddDroppedFiles(listLines, listLines.Length)
                            ' Continue For skips the add-to-list step below, because the list file
                            ' itself is not an image.
                            Continue For

                        Case ".CBZ"
                            'cbz file
                            Dim cbzTempFolder As String, cbzTempContentFolder As String
                            ' Archives are unpacked under the temp path into
                            ' JPEGtoPDForXPS\Temp_CBZ_ followed by the archive's base name; for
                            ' example, "book.cbz" goes into "...\JPEGtoPDForXPS\Temp_CBZ_book".
                            cbzTempFolder = TempFile_GetTempPath()
                            If Right(cbzTempFolder, 1) <> "\" Then cbzTempFolder = cbzTempFolder & "\"
                            cbzTempFolder = cbzTempFolder & "JPEGtoPDForXPS"
                            Try
                                ' A failure to create the parent folder is ignored here; the next
                                ' Try block catches whatever follows from it.
                                If Directory.Exists(cbzTempFolder) = False Then Directory.CreateDirectory(cbzTempFolder)
                            Catch ex As Exception
                            End Try

                            cbzTempContentFolder = cbzTempFolder
                            If Right(cbzTempContentFolder, 1) <> "\" Then cbzTempContentFolder = cbzTempContentFolder & "\"
                            cbzTempContentFolder = cbzTempContentFolder & "Temp_CBZ_" & System.IO.Path.GetFileNameWithoutExtension(p)
                            Try
                                If Directory.Exists(cbzTempContentFolder) = False Then Directory.CreateDirectory(cbzTempContentFolder)
                                Dim cbzImageFiles(0) As String, cbzImageFileCount As Integer
                                ' Full paths of the extracted files come back from the unzip. They
                                ' are sorted before the recursive call, so the archive's pages
                                ' enter the list in name order, not in ZIP entry order. An archive
                                ' with nothing extracted yields a count of 0, and so adds nothing
                                ' and shows no message.
                                blnOK = JPEGtoPDF_UnZipFile(p, cbzTempContentFolder, cbzImageFiles, cbzImageFileCount)

                                Array.Sort(cbzImageFiles)

                                Call JPEGtoPDF_AddDroppedFiles(cbzImageFiles, cbzImageFileCount)
                                ' An exception in this block skips Continue For, and the result
                                ' check below then decides whether the load message appears.
                                Continue For
                            Catch ex As Exception
                            End Try

                        Case Else

                    End Select

                    If blnOK Then
                        If hdpi < 2 Then hdpi = 72
                        If vdpi < 2 Then vdpi = 72
                        ' The item keeps the name as Text and the folder, with a trailing
                        ' backslash or empty, as Tag; the converters join them back as Tag & Text.
                        tmpItem = frmMulti.ListView1.Items.Add(fname)
                        tmpItem.Tag = FPath

                    Else
                        ' During a folder scan the mode is forced on, so this message appears only
                        ' for files that were dropped or listed directly outside a folder.
                        If JPEGtoPDF_InCMDmode = False Then MsgBox("Unable to load image file: " & p, MsgBoxStyle.Exclamation, "Image Error")

                    End If

                End If

            End If

        Next

    End Sub


    ''' <summary>
    ''' Adds theFileCount names from theFileArray, all inside folder theFilePath, using the same
    ''' type rules as JPEGtoPDF_AddDroppedFiles but without folder handling. Validity is checked
    ''' before the duplicate test. The Tag stored is theFilePath with a trailing backslash, or empty
    ''' when the call comes from a list file whose lines are full paths.
    ''' </summary>
    Public Sub JPEGtoPDF_AddFiles(ByVal theFilePath As String, ByRef theFileArray() As String, ByVal theFileCount As Integer)

        Dim i As Integer, lastDotPos As Integer
        Dim blnAdded As Boolean
        Dim r As Integer
        Dim w As Integer, h As Integer
        Dim hdpi As Integer, vdpi As Integer
        Dim hasICCprofile As Boolean
        Dim blnOK As Boolean

        Dim tmpItem As ListViewItem
        Dim theFileExt As String
        Dim p As String

        ' A non-empty folder gets a trailing backslash, so that Tag & Text forms a valid path and
        ' matches the Tags stored by the drop routine; "C:\pics" becomes "C:\pics\".
        If Right(theFilePath, 1) <> "\" And theFilePath <> "" Then theFilePath = theFilePath & "\"

        For i = 0 To theFileCount - 1


            ' The extension comes from the last dot of the name, so "scan.page1.TIF" gives ".TIF".
            lastDotPos = InStrRev(theFileArray(i), ".", -1)
            If lastDotPos <> 0 Then
                theFileExt = UCase(Mid(theFileArray(i), lastDotPos))
                blnOK = False

                Select Case theFileExt
                    Case ".JPG", ".JPEG", ".JPE"
                        blnOK = JPGread_GetImageInfo(theFilePath & theFileArray(i), _
                                                     w, h, hdpi, vdpi, 0, 0, 0, hasICCprofile, 1, -1)

                    Case ".JP2", ".JPF"
                        blnOK = JP2read_GetImageInfo(theFilePath & theFileArray(i), w, h, hdpi, vdpi, 0, 0, 1)

                    Case ".J2K"
                        blnOK = J2Kread_GetImageInfo(theFilePath & theFileArray(i), w, h, hdpi, vdpi, 0, 0, 1)

                    Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF", ".XPS"
                        blnOK = FileAPI_FileExists(theFilePath & theFileArray(i))

                    Case ".TXT", ".LST"
                        'a list file
                        Dim listLines() As String
                        listLines = System.IO.File.ReadAllLines(theFilePath & theFileArray(i))
                        ' The lines are passed with an empty folder, so each line is used as a
                        ' complete path to the file it names.
                        Call JPEGtoPDF_AddFiles("", listLines, listLines.Length)
                        Continue For

                    Case ".CBZ"
                        'cbz file
                        Dim cbzTempFolder As String, cbzTempContentFolder As String
                        cbzTempFolder = TempFile_GetTempPath()
                        If Right(cbzTempFolder, 1) <> "\" Then cbzTempFolder = cbzTempFolder & "\"
                        cbzTempFolder = cbzTempFolder & "JPEGtoPDForXPS"
                        Try
                            If Directory.Exists(cbzTempFolder) = False Then Directory.CreateDirectory(cbzTempFolder)
                        Catch ex As Exception
                        End Try

                        cbzTempContentFolder = cbzTempFolder
                        If Right(cbzTempContentFolder, 1) <> "\" Then cbzTempContentFolder = cbzTempContentFolder & "\"
                        ' The content folder is named after the archive's file name alone, while
                        ' extraction below opens the archive by its full path.
                        cbzTempContentFolder = cbzTempContentFolder & "Temp_CBZ_" & System.IO.Path.GetFileNameWithoutExtension(theFileArray(i))
                        Try
                            If Directory.Exists(cbzTempContentFolder) = False Then Directory.CreateDirectory(cbzTempContentFolder)
                            Dim cbzImageFiles(0) As String, cbzImageFileCount As Integer
                            blnOK = JPEGtoPDF_UnZipFile(theFilePath & theFileArray(i), cbzTempContentFolder, cbzImageFiles, cbzImageFileCount)
                            Dim k As Integer
                            ' The extracted paths are cut down to bare file names, because the
                            ' recursive call receives the content folder separately and stores it
                            ' as the Tag.
                            For k = 0 To cbzImageFileCount - 1
                                cbzImageFiles(k) = Path.GetFileName(cbzImageFiles(k))
                            Next
                            Array.Sort(cbzImageFiles)
                            ' cbzTempContentFolder has no trailing backslash at this point; the
                            ' recursive call adds one before it builds paths.
                            Call JPEGtoPDF_AddFiles(cbzTempContentFolder, cbzImageFiles, cbzImageFileCount)
                            Continue For
                        Catch ex As Exception
                        End Try

                    Case Else

                End Select

                If blnOK Then
                    p = ""
                    If hdpi = 0 Then
                        hdpi = 72
                    End If
                    If vdpi = 0 Then
                        vdpi = 72
                    End If

                    ' This runs only for files that passed validation, and uses the same
                    ' folder/name key as the drop routine.
                    blnAdded = False
                    For r = 0 To frmMulti.ListView1.Items.Count - 1
                        If frmMulti.ListView1.Items(r).Tag.ToString = theFilePath Then
                            If frmMulti.ListView1.Items(r).Text = theFileArray(i) Then
                                blnAdded = True
                                Exit For
                            End If
                        End If
                    Next
                    If blnAdded = False Then
                        tmpItem = frmMulti.ListView1.Items.Add(theFileArray(i))
                        tmpItem.Tag = theFilePath
                    End If

                Else
                    ' This failure message is shown whatever the value of JPEGtoPDF_InCMDmode.
                    MsgBox("Unable to load image file: " & theFileArray(i), MsgBoxStyle.Exclamation, "Image Error")

                End If
            End If

        Next


    End Sub

    ''' <summary>
    ''' Extracts each entry of a ZIP archive into outPath and returns the written files' full paths
    ''' in retFarray, with their number in retFcount. The result is False only when the archive
    ''' cannot be opened. An archive with no extractable entries still returns True with retFcount
    ''' 0. Entries are handled in archive order and each one on its own, so one bad entry does not
    ''' stop the rest.
    ''' </summary>
    Public Function JPEGtoPDF_UnZipFile(ByVal inpZIPfileName As String, ByVal outPath As String, ByRef retFarray() As String, ByRef retFcount As Integer) As Boolean

        Dim entryFullPath As String
        ' The outputs are reset first, so after an open failure the caller still gets a one-slot
        ' array and a count of 0.
        ReDim retFarray(0)
        retFcount = 0

        Dim zFile As ZipArchive = Nothing
        Try
            zFile = System.IO.Compression.ZipFile.OpenRead(inpZIPfileName)
        Catch ex As Exception
            Return False
        End Try

        ' An empty outPath means the current directory. The separator is appended so the prefix
        ' test below cannot accept a sibling folder: with base "C:\T\X\", an entry that resolves
        ' to "C:\T\X2\a.jpg" fails the test.
        Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(outPath), ".", outPath))
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar) Then baseFull = baseFull & Path.DirectorySeparatorChar

        Dim zEntry As ZipArchiveEntry
        For Each zEntry In zFile.Entries

            Try
                ' Entry names are resolved against outPath and normalised, so "..\a.jpg" under
                ' "C:\T\X" becomes "C:\T\a.jpg", fails the prefix test and is skipped. Names that
                ' cannot be resolved at all are skipped as well.
                entryFullPath = Path.GetFullPath(Path.Combine(outPath, zEntry.FullName))
            Catch ex As Exception
                Continue For
            End Try
            If Not entryFullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then Continue For

            Try
                ' An existing file is deleted first; if that delete fails, ExtractToFile with
                ' overwrite True still gets a chance to replace it.
                If File.Exists(entryFullPath) Then File.Delete(entryFullPath)
            Catch ex As Exception
            End Try

            Try
                ' Extraction can throw, for example for a folder entry or when the entry's
                ' subfolder does not exist. Such entries are left out, and the array grows by one
                ' slot only after a successful write.
                zEntry.ExtractToFile(entryFullPath, True)
                ReDim Preserve retFarray(retFcount)
                retFarray(retFcount) = entryFullPath
                retFcount = retFcount + 1
            Catch ex As Exception

            End Try

        Next
        zFile.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' Writes each list item, page by page, into one XPS file named from Text3 in the chosen output
    ''' folder. Sizes are worked in units of 96 per inch. Each page is converted to a temporary JPEG
    ''' and added to the package staged in XPS_Temp under the application folder, then placed on its
    ''' own page. The package is closed into the output file at the end. The function returns True
    ''' with nothing written when the list is empty, and False when the output folder cannot be
    ''' made, an overwrite is declined or the package folders cannot be prepared; otherwise it
    ''' returns the close result.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_SingleXPS() As Boolean

        If frmMulti.ListView1.Items.Count = 0 Then Return True


        ' When writing to a chosen folder, the folder is created if needed and must exist
        ' afterwards; otherwise nothing is written.
        If frmMulti.rdoWriteFilesTo.Checked Then
            Dir_Create(frmMulti.Text1.Text)
            If Directory.Exists(frmMulti.Text1.Text) = False Then
                Return False
            End If
        End If

        Dim strOutpPath As String
        strOutpPath = frmMulti.Text1.Text
        If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"
        ' With the image-folder option the single output file goes into the first list item's
        ' folder.
        If frmMulti.rdoUseImageFolder.Checked Then
            strOutpPath = frmMulti.ListView1.Items(0).Tag.ToString
            ' A list file's line is a whole path under an empty Tag; its folder is used.
            If strOutpPath = "" Then strOutpPath = Path.GetDirectoryName(frmMulti.ListView1.Items(0).Text)
            If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"
        End If

        Dim pdfWidth As Double, pdfHeight As Double
        Dim pdfLmarg As Double, pdfTmarg As Double, pdfRmarg As Double, pdfBmarg As Double

        ' Width and height stay in the entered unit until they are converted to inches below.
        ' Margins are multiplied by 96 first, so after unit conversion they are in 96-per-inch
        ' units; for example, 0.5 in gives 48.
        pdfWidth = Val(frmMulti.Text2.Text)
        pdfHeight = Val(frmMulti.Text4.Text)

        pdfTmarg = Val(frmMulti.Text5.Text) * 96.0#
        pdfBmarg = Val(frmMulti.Text6.Text) * 96.0#
        pdfLmarg = Val(frmMulti.Text7.Text) * 96.0#
        pdfRmarg = Val(frmMulti.Text8.Text) * 96.0#
        ' RadioButton2 means centimetres and RadioButton3 millimetres; with neither checked, the
        ' values are inches. A 2 cm margin becomes 2 × 96 / 2.54 ≈ 75.6 units, and a 21 cm width
        ' becomes about 8.27 in.
        If frmMulti.RadioButton2.Checked = True Then
            pdfWidth = JPEGtoPDF_cm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_cm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_cm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_cm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_cm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_cm2In(pdfRmarg)
        End If
        If frmMulti.RadioButton3.Checked = True Then
            pdfWidth = JPEGtoPDF_mm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_mm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_mm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_mm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_mm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_mm2In(pdfRmarg)
        End If


        ' Integer.MaxValue leaves the DPI limit in JPEGtoPDF_ConvertImage off. When the box is
        ' checked the typed value is used. A typed 0 also skips the limit, but then JPEG sources
        ' are always re-encoded instead of copied.
        Dim maxDPI As Integer
        maxDPI = Integer.MaxValue
        If frmMulti.chkMaxDPI.Checked Then
            maxDPI = Val(frmMulti.txtMaxDPI.Text)
        End If

        Dim xpsJPGquality As Integer
        ' Empty or non-numeric text gives 0, which JPEGtoPDF_ConvertImage treats as 100.
        xpsJPGquality = Val(frmMulti.txtQualityPct.Text)

        Dim makeColorCMYK As Boolean
        makeColorCMYK = frmMulti.chkCMYK.Checked

        Dim imgPgCount As Integer

        Dim pgWpx As Integer, pgHpx As Integer
        Dim ctWpx As Integer, ctHpx As Integer
        Dim theImageFileName As String
        Dim theHwnd As Integer
        theImageFileName = ""
        theHwnd = 0
        theHwnd = frmMulti.Handle
        Dim i As Integer, dotPos As Integer
        Dim fname As String, fext As String, fbase As String
        Dim inpFPATH As String
        Dim ok As Boolean

        'set the path where the compile/scan files will be extracted
        Dim sTempPath As String
        ' Temporary page images go into the folder returned by TempFile_GetTempPath, with a
        ' backslash added for joining.
        sTempPath = TempFile_GetTempPath()
        If Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"

        Dim xpsPageCount As Integer


        Dim fout As String
        fout = strOutpPath & frmMulti.Text3.Text
        ' ".XPS" is appended unless the name already ends with it in any letter case, so "book"
        ' gives "book.XPS" while "book.xps" stays as it is.
        If UCase(Right(fout, 4)) <> ".XPS" Then fout = fout & ".XPS"
        If FileAPI_FileExists(fout) = True Then
            Dim resp As MsgBoxResult
            ' In command-line mode an existing file is replaced without asking.
            If JPEGtoPDF_InCMDmode = False Then
                resp = MsgBox("The XPS file """ & fout & """ already exists.  Replace the file?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Overwrite existing XPS file?")
            Else
                resp = MsgBoxResult.Yes
            End If
            If resp = MsgBoxResult.No Then Return False
        End If

        Dim XPStempPath As String
        XPStempPath = My.Application.Info.DirectoryPath

        Dim XPStempPackagePath As String
        XPStempPackagePath = My.Application.Info.DirectoryPath
        If Right(XPStempPackagePath, 1) <> "\" Then XPStempPackagePath = XPStempPackagePath & "\"
        ' The package is staged in a fixed XPS_Temp folder beside the executable. A creation
        ' failure is ignored here, and XPSwrite_BuildFolders decides whether the run can go on.
        XPStempPackagePath = XPStempPackagePath & "XPS_Temp"
        Try
            Directory.CreateDirectory(XPStempPackagePath)
        Catch ex As Exception
        End Try

        Dim newPage As Boolean
        ' The package folders must be ready before any page is added; if they are not, the run
        ' ends here with False and no output.
        newPage = XPSwrite_BuildFolders(XPStempPackagePath, False)
        If newPage = False Then Return False


        Dim ErrRet As MsgBoxResult
        ' ErrRet starts as Yes and changes only when an error prompt is answered No; every exit
        ' test below compares against Yes.
        ErrRet = MsgBoxResult.Yes


        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgPageNum As Integer
        Dim px As Integer, py As Integer
        Dim dpiX As Integer, dpiY As Integer
        Dim bitsPerPixel As Integer, bitsPerComponent As Integer
        Dim topoffset As Double, leftoffset As Double


        Dim hasICCprofile As Boolean

        imgPgCount = 0
        imgWidth = 0
        imgHeight = 0
        imgPageNum = 0

        For i = 0 To frmMulti.ListView1.Items.Count - 1

            fname = frmMulti.ListView1.Items(i).Text
            inpFPATH = frmMulti.ListView1.Items(i).Tag.ToString
            ' An empty Tag (a list-file entry) stays empty, because the Text then already holds a
            ' full path.
            If Right(inpFPATH, 1) <> "\" And inpFPATH <> "" Then inpFPATH = inpFPATH & "\"

            ' fext runs from the last dot and fbase up to the first dot, so "scan.v2.tif" gives
            ' ".TIF" and "scan".
            dotPos = InStrRev(fname, ".", -1)
            fext = UCase(Mid(fname, dotPos))
            fbase = fname
            dotPos = InStr(fname, ".")
            If dotPos > 0 Then fbase = Left(fname, dotPos - 1)

            ' Multi-page inputs such as TIFF or XPS give one output page per frame. A count of 0
            ' means the file could not be read, and leads to the prompt in the Else branch.
            imgPgCount = JPEGtoPDF_GetImageNumPages(inpFPATH & fname)

            Dim theImageRESName As String = ""

            If imgPgCount > 0 Then
                For imgPageNum = 0 To imgPgCount - 1
                    theImageRESName = ""
                    Dim theImgMemStream As MemoryStream = Nothing
                    Dim imgExifCode As Integer = 0
                    ' With EXIF orientation enabled, a JPEG's orientation code is read and passed
                    ' on. With it disabled the code stays 0, which makes JPEGtoPDF_ConvertImage
                    ' apply no transform and still allows its unmodified-copy shortcut.
                    If frmMulti.cbxUseEXIForient.Checked Then
                        If fext = ".JPG" Or fext = ".JPEG" Or fext = ".JPE" Then
                            ok = JPGread_GetImageInfo(inpFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, imgExifCode, hasICCprofile, 1, -1)
                            If imgExifCode > 1 And imgExifCode <= 8 Then
                                fext = ".EXIF_JPEG"
                            End If

                        End If
                    End If
                    ' The temp name joins list index, page index and the form's handle value,
                    ' giving names such as "3_0_Temp" followed by the handle and ".JPG", so each
                    ' page of a run gets its own file. Any leftover file with that name is deleted
                    ' first.
                    theImageFileName = sTempPath & i & "_" & imgPageNum & "_Temp" & theHwnd & ".JPG"
                    Call FileAPI_DeleteFile(theImageFileName)
                    Dim is1bit As Boolean = False
                    ' The last argument, True, marks XPS output, so JPEGtoPDF_ConvertImage does
                    ' not take its 1-bit PNG path and the temp file holds JPEG data.
                    ok = JPEGtoPDF_ConvertImage(inpFPATH & fname, theImageFileName, imgPageNum, imgExifCode, xpsJPGquality, maxDPI, makeColorCMYK, is1bit, True)

                    If ok = False Then
                        ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                        If ErrRet <> MsgBoxResult.Yes Then
                            Exit For
                        End If

                    Else

                        ' Width, height and DPI are read again from the converted file, because
                        ' rotation and DPI limiting during conversion may have changed them.
                        ok = JPGread_GetImageInfo(theImageFileName, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, imgExifCode, hasICCprofile, 1, -1)

                        If ok = True Then
                            theImageRESName = XPSwrite_AddRes_ImageFile(XPStempPackagePath, theImageFileName, True)
                        Else
                            ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                            If ErrRet <> MsgBoxResult.Yes Then
                                Exit For
                            End If

                        End If

                        FileAPI_DeleteFile(theImageFileName)

                    End If

                    If ErrRet <> MsgBoxResult.Yes Then
                        Exit For
                    End If

                    If ok = True Then 'begin writing page
                        ' Missing or unusable resolutions (below 2) are taken as 96 DPI, so one
                        ' pixel becomes one unit.
                        If dpiX < 2 Then dpiX = 96
                        If dpiY < 2 Then dpiY = 96

                        ' This is the natural size in 96-per-inch units: 2400 px at 300 DPI gives
                        ' 768 units, that is 8 in.
                        imgWidth = px * 96 / dpiX
                        imgHeight = py * 96 / dpiY

                        ' Option2 selects a fixed page size from the entered width and height.
                        ' Otherwise the page is the image's natural size plus the margins, so
                        ' pages can differ in size.
                        If frmMulti.Option2.Checked = True Then
                            'fixed size
                            ctWpx = pdfWidth * 96.0#
                            ctHpx = pdfHeight * 96.0#
                        Else
                            'custom page size - image size determines width
                            ctWpx = (pdfLmarg) + (pdfRmarg) + imgWidth
                            ctHpx = (pdfTmarg) + (pdfBmarg) + imgHeight

                        End If


                        ' BeginPage receives the page size in inches, so 816 × 1056 units become
                        ' 8.5 × 11. The returned stream collects this page's content until
                        ' XPSwrite_EndPage.
                        theImgMemStream = XPSwrite_BeginPage(ctWpx / 96, ctHpx / 96)

                        ' pgWpx and pgHpx are the printable area inside the margins, which the
                        ' fitting and centring below work against.
                        pgWpx = ctWpx - (pdfLmarg) - (pdfRmarg)
                        pgHpx = ctHpx - (pdfTmarg) - (pdfBmarg)


                        ' When Check1 is set, an image larger than the printable area is shrunk to
                        ' the width first and then, if it is still too tall, to the height. The
                        ' aspect ratio comes from the pixel counts py / px. For example, area 720
                        ' × 960 and image 1440 × 960 give 720 × 480.
                        If frmMulti.Check1.CheckState = CheckState.Checked Then
                            If imgWidth > pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                            If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                        End If
                        ' When Check2 is set, a narrower image is widened to the full printable
                        ' width, then shrunk back by height if that made it too tall. For example,
                        ' area 720 × 960 and image 360 × 600 give 720 × 1200, then 576 × 960.
                        If frmMulti.Check2.CheckState = CheckState.Checked Then
                            If imgWidth < pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                            If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                        End If

                        ' Option5 centres the image in the printable area. With a page 816 wide,
                        ' margins of 48 and an image 600 wide, left = 720 / 2 − 300 + 48 = 108.
                        ' Otherwise the image sits at the top-left corner of the margins.
                        If frmMulti.Option5.Checked = True Then
                            'center
                            leftoffset = ((ctWpx - pdfLmarg - pdfRmarg) / 2) - (imgWidth / 2)
                            leftoffset = leftoffset + (pdfLmarg)
                            topoffset = ((ctHpx - pdfTmarg - pdfBmarg) / 2) - (imgHeight / 2)
                            topoffset = topoffset + (pdfTmarg)
                        Else
                            'top, left
                            leftoffset = (pdfLmarg)
                            topoffset = (pdfTmarg)

                        End If

                        ' Position and size are passed in inches (units / 96), together with the
                        ' resource name returned by XPSwrite_AddRes_ImageFile for this page.
                        ok = XPSwrite_AddPageObject_Image(XPStempPackagePath, theImgMemStream, _
                                                          theImageRESName, _
                                                          leftoffset / 96, topoffset / 96, _
                                                          imgWidth / 96, imgHeight / 96, "")

                        ' Pages are numbered across the whole run and named with three digits, so
                        ' the seventh page is "007".
                        xpsPageCount = xpsPageCount + 1

                        ok = XPSwrite_EndPage(XPStempPackagePath, theImgMemStream, Format(xpsPageCount, "000"), True)

                        theImgMemStream.Close()
                        theImgMemStream.Dispose()

                    End If

                Next

            Else
                ' A page count of 0 gets the same prompt as a failed conversion.
                ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                If ErrRet <> MsgBoxResult.Yes Then
                    Exit For
                End If

            End If

            ' After a No answer this leaves the item loop, so the document is closed with the
            ' pages written so far.
            If ErrRet <> MsgBoxResult.Yes Then
                Exit For
            End If

        Next


        ' The package is handed to XPSwrite_CloseFile even after a No answer or failed pages, and
        ' its result becomes the function's result.
        Return XPSwrite_CloseFile(XPStempPackagePath, fout, True)

    End Function

    ''' <summary>
    ''' Writes one XPS file per page of each list item, named from the input's base name. For each
    ''' page the staging package in XPS_Temp is prepared again, the page is converted to a temp JPEG
    ''' and placed, and the package is closed into that page's own file. The function returns False
    ''' if the output folder cannot be made. When a page's package folders cannot be prepared the
    ''' result becomes False but the run goes on. A page whose image cannot be added gets its output
    ''' file deleted.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_MultiXPS() As Boolean

        If frmMulti.ListView1.Items.Count = 0 Then Return True


        If frmMulti.rdoWriteFilesTo.Checked Then
            Dir_Create(frmMulti.Text1.Text)
            If Directory.Exists(frmMulti.Text1.Text) = False Then
                Return False
            End If
        End If

        ' When checked, the source extension joins the name, so "a.jpg" and "a.png" give
        ' "a_JPG.XPS" and "a_PNG.XPS" instead of two files both called "a.XPS".
        Dim useSFI As Boolean : useSFI = frmMulti.cbxIncludeExtension.Checked
        Dim totalInFiles As Integer : totalInFiles = 0
        Dim retOK As Boolean : retOK = True

        'outpath
        Dim strOutpPath As String : strOutpPath = frmMulti.Text1.Text
        If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"

        'pdf page size
        Dim pdfWidth As Double : pdfWidth = Val(frmMulti.Text2.Text)
        Dim pdfHeight As Double : pdfHeight = Val(frmMulti.Text4.Text)
        Dim pdfTmarg As Double : pdfTmarg = Val(frmMulti.Text5.Text) * 96.0#
        Dim pdfBmarg As Double : pdfBmarg = Val(frmMulti.Text6.Text) * 96.0#
        Dim pdfLmarg As Double : pdfLmarg = Val(frmMulti.Text7.Text) * 96.0#
        Dim pdfRmarg As Double : pdfRmarg = Val(frmMulti.Text8.Text) * 96.0#
        If frmMulti.RadioButton2.Checked = True Then    'cm
            pdfWidth = JPEGtoPDF_cm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_cm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_cm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_cm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_cm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_cm2In(pdfRmarg)
        End If
        If frmMulti.RadioButton3.Checked = True Then    'mm
            pdfWidth = JPEGtoPDF_mm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_mm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_mm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_mm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_mm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_mm2In(pdfRmarg)
        End If

        Dim maxDPI As Integer : maxDPI = Integer.MaxValue
        If frmMulti.chkMaxDPI.Checked Then maxDPI = Val(frmMulti.txtMaxDPI.Text)

        Dim xpsJPGquality As Integer : xpsJPGquality = Val(frmMulti.txtQualityPct.Text)

        Dim makeColorCMYK As Boolean : makeColorCMYK = frmMulti.chkCMYK.Checked

        'container width/height
        Dim ctWpx As Integer
        Dim ctHpx As Integer

        Dim imgPgCount As Integer
        Dim pgWpx As Integer, pgHpx As Integer
        Dim i As Integer, ii As Integer
        Dim fname As String, fext As String, fbase As String
        Dim inputImageFPATH As String
        Dim ok As Boolean

        Dim newLine As String : newLine = vbTab & vbTab & vbTab & vbTab & vbTab

        Dim sTempPath As String
        sTempPath = TempFile_GetTempPath()
        If Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"


        Dim XPStempPath As String


        Dim ErrRet As MsgBoxResult
        ErrRet = MsgBoxResult.Yes


        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgPageNum As Integer
        Dim px As Integer, py As Integer
        Dim dpiX As Integer, dpiY As Integer
        Dim bitsPerPixel As Integer, bitsPerComponent As Integer
        Dim topoffset As Double, leftoffset As Double
        Dim exifCode As Integer


        Dim hasICCprofile As Boolean

        imgPgCount = 0
        imgWidth = 0
        imgHeight = 0
        imgPageNum = 0
        exifCode = 0
        For i = 0 To frmMulti.ListView1.Items.Count - 1

            'get input filenames

            fname = frmMulti.ListView1.Items(i).Text
            inputImageFPATH = frmMulti.ListView1.Items(i).Tag.ToString
            If Right(inputImageFPATH, 1) <> "\" And inputImageFPATH <> "" Then inputImageFPATH = inputImageFPATH & "\"

            ii = InStrRev(fname, ".", -1)
            fext = UCase(Mid(fname, ii))
            fbase = fname
            ii = InStr(fname, ".")
            If ii > 0 Then fbase = Left(fname, ii - 1)

            imgPgCount = JPEGtoPDF_GetImageNumPages(inputImageFPATH & fname)

            ' With the image-folder option each output goes beside its source. For a list-file
            ' entry the folder is empty, and fbase then holds the path text before the first dot.
            If frmMulti.rdoUseImageFolder.Checked Then strOutpPath = inputImageFPATH

            If imgPgCount > 0 Then

                'loop for each page
                For imgPageNum = 0 To imgPgCount - 1

                    Dim fout As String

                    If useSFI = True Then
                        If imgPgCount > 1 Then
                            ' For multi-page inputs the page number and count are added: page
                            ' index 1 of a 5-page "scan.tif" gives "scan_2of5_TIF.XPS", or
                            ' "scan_2of5.XPS" without the extension option.
                            fout = strOutpPath & fbase & "_" & imgPageNum + 1 & "of" & imgPgCount & "_" & Mid(fext, 2) & ".XPS"
                        Else
                            fout = strOutpPath & fbase & "_" & Mid(fext, 2) & ".XPS"
                        End If
                    Else

                        If imgPgCount > 1 Then
                            fout = strOutpPath & fbase & "_" & imgPageNum + 1 & "of" & imgPgCount & ".XPS"
                        Else
                            fout = strOutpPath & fbase & ".XPS"
                        End If


                    End If

                    Dim theImgMemStream As MemoryStream = Nothing
                    Dim theImageRESName As String = ""

                    'make sure temp paths are good
                    XPStempPath = My.Application.Info.DirectoryPath
                    If Right(XPStempPath, 1) <> "\" Then XPStempPath = XPStempPath & "\"
                    XPStempPath = XPStempPath & "XPS_Temp"
                    Try
                        Directory.CreateDirectory(XPStempPath)
                    Catch ex As Exception
                    End Try

                    Dim newPage As Boolean
                    newPage = XPSwrite_BuildFolders(XPStempPath, False)
                    If newPage = False Then
                        retOK = False
                        Continue For
                    End If

                    'convert image

                    exifCode = 0
                    ' The orientation code is reset for each page and is read only from JPEG
                    ' sources when the option is on.
                    If frmMulti.cbxUseEXIForient.Checked Then
                        If fext = ".JPG" Or fext = ".JPEG" Or fext = ".JPE" Then
                            ok = JPGread_GetImageInfo(inputImageFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)
                            If exifCode > 1 And exifCode <= 8 Then
                                fext = ".EXIF_JPEG"
                            End If

                        End If
                    End If

                    ' Each page's conversion goes through the same temp name, which is deleted
                    ' before conversion so no stale file is read, and deleted again once the image
                    ' has been added.
                    FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")
                    Dim is1bit As Boolean = False

                    ' The last argument, True, marks XPS output, so the temp file always holds
                    ' JPEG data.
                    ok = JPEGtoPDF_ConvertImage(inputImageFPATH & fname, sTempPath & totalInFiles & "_Temp.JPG", imgPageNum, exifCode, xpsJPGquality, maxDPI, makeColorCMYK, is1bit, True)

                    If ok = False Then

                        ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                        ' On No, the open page and package are closed, and the temp image and the
                        ' partial output file are deleted before leaving the page loop. The
                        ' null-conditional calls cover the stream, which is still Nothing at this
                        ' point.
                        If ErrRet <> MsgBoxResult.Yes Then

                            'end page
                            ok = XPSwrite_EndPage(XPStempPath, theImgMemStream, 1, True)
                            theImgMemStream?.Close()
                            theImgMemStream?.Dispose()

                            'close file
                            ok = XPSwrite_CloseFile(XPStempPath, fout, True)

                            FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")
                            FileAPI_DeleteFile(fout)
                            Exit For

                        End If
                    Else
                        ' The converted file is read again because rotation and DPI limiting may
                        ' have changed its size and resolution.
                        ok = JPGread_GetImageInfo(sTempPath & totalInFiles & "_Temp.JPG", px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)
                        If ok = True Then
                            theImageRESName = XPSwrite_AddRes_ImageFile(XPStempPath, sTempPath & totalInFiles & "_Temp.JPG", True)
                        Else
                            ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                            If ErrRet <> MsgBoxResult.Yes Then
                                Exit For
                            End If

                        End If

                        FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")

                    End If

                    ' A page whose image was not added is not written, and its file is removed.
                    If ok = False Then
                        ok = XPSwrite_CloseFile(XPStempPath, fout, True)
                        FileAPI_DeleteFile(fout)
                        Continue For
                    End If

                    If dpiX < 2 Then dpiX = 96
                    If dpiY < 2 Then dpiY = 96

                    imgWidth = px * 96 / dpiX
                    imgHeight = py * 96 / dpiY

                    ' Natural sizes above 43,200 units (450 in at 96 per inch) are scaled down
                    ' keeping the ratio, so 86,400 × 21,600 becomes 43,200 × 10,800.
                    If imgWidth > (3600 * 12) Then
                        imgHeight = imgHeight * ((3600 * 12) / imgWidth)
                        imgWidth = 3600 * 12
                    End If
                    If imgHeight > (3600 * 12) Then
                        imgWidth = imgWidth * ((3600 * 12) / imgHeight)
                        imgHeight = 3600 * 12
                    End If

                    If frmMulti.Option2.Checked = True Then
                        'fixed size
                        ctWpx = pdfWidth * 96.0#
                        ctHpx = pdfHeight * 96.0#
                    Else
                        'custom page size - image size determines width
                        ctWpx = (pdfLmarg) + (pdfRmarg) + imgWidth
                        ctHpx = (pdfTmarg) + (pdfBmarg) + imgHeight

                    End If


                    theImgMemStream = XPSwrite_BeginPage(ctWpx / 96, ctHpx / 96)

                    pgWpx = ctWpx - (pdfLmarg) - (pdfRmarg)
                    pgHpx = ctHpx - (pdfTmarg) - (pdfBmarg)

                    If frmMulti.Check1.CheckState = CheckState.Checked Then
                        If imgWidth > pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                        If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                    End If
                    If frmMulti.Check2.CheckState = CheckState.Checked Then
                        If imgWidth < pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                        If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                    End If

                    If frmMulti.Option5.Checked = True Then
                        'center
                        leftoffset = ((ctWpx - pdfLmarg - pdfRmarg) / 2) - (imgWidth / 2)
                        leftoffset = leftoffset + (pdfLmarg)
                        topoffset = ((ctHpx - pdfTmarg - pdfBmarg) / 2) - (imgHeight / 2)
                        topoffset = topoffset + (pdfTmarg)
                    Else
                        'top, left
                        leftoffset = (pdfLmarg)
                        topoffset = (pdfTmarg)

                    End If

                    ok = XPSwrite_AddPageObject_Image(XPStempPath, _
                                                      theImgMemStream, _
                                                      theImageRESName, _
                                                      leftoffset / 96, _
                                                      topoffset / 96, _
                                                      imgWidth / 96, _
                                                      imgHeight / 96, _
                                                      "")

                    'end page
                    ok = XPSwrite_EndPage(XPStempPath, theImgMemStream, "1", True)
                    theImgMemStream.Close()
                    theImgMemStream.Dispose()

                    'close file
                    ok = XPSwrite_CloseFile(XPStempPath, fout, True)


                Next

            Else
                'image could not be loaded
                ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                If ErrRet <> MsgBoxResult.Yes Then
                    Exit For
                End If

            End If

            ' A No answer inside the page loop left only that loop; the file loop stops here.
            If ErrRet <> MsgBoxResult.Yes Then
                Exit For
            End If

        Next

        ' retOK becomes False only when a page's package folders could not be prepared; image
        ' failures leave it True.
        Return retOK

    End Function


    ''' <summary>
    ''' Adds one converted image to the PDF as resource pdfImageID through pdfWriter and returns the
    ''' writer's result. With is1bit set, the file is decoded with GDI+, reduced to 1-bit rows and
    ''' added as raw raster bytes. Otherwise the file must have a readable JPEG header, and it is
    ''' passed by name to PDFwrite_AddRes_Jpeg with the width, height and bit depths read from it.
    ''' </summary>
    Private Function JPEGtoPDF_AddSyvoRio(ByVal imgFileName As String, _
                                             ByVal is1bit As Boolean, _
                                             ByVal pdfImageID As String, _
                                             ByVal pdfFNum As Long, _
                                             ByVal pdfWriter As clsPDF) As Boolean

        Dim bmiBytes() As Byte
        Dim strideBytes As Integer, bmCnew As System.Drawing.Bitmap

        Dim jpgWidth As Integer, jpgHeight As Integer, jpgBitsPerPixel As Integer
        Dim jpgHDPI As Integer, jpgVDPI As Integer
        Dim jpgBitsPerComponent As Integer, jpgOrientationFlag As Integer
        Dim jpgContainsICCprofile As Boolean

        Dim bmpImage As System.Drawing.Image
        If is1bit = True Then
            'convert to 1bpp
            Dim p As Integer
            ' Image.FromFile detects the format from the content, so PNG data written under a .JPG
            ' name still loads.
            bmpImage = System.Drawing.Image.FromFile(imgFileName)
            ' Any pixel format other than 24bpp RGB is cloned to 24bpp, so the byte routines below
            ' see three bytes per pixel.
            If bmpImage.PixelFormat <> System.Drawing.Imaging.PixelFormat.Format24bppRgb Then
                bmCnew = CType(bmpImage, Bitmap).Clone(New Rectangle(0, 0, bmpImage.Width, bmpImage.Height), System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Call bmpImage.Dispose()
                bmpImage = bmCnew
            End If
            ReDim bmiBytes(0)
            ' Image_GetBytes fills bmiBytes and returns the stride, which is negative for
            ' bottom-up bitmaps, so its absolute value is used as the row length. Padding is then
            ' removed so rows are exactly width × 3 bytes: a 101-pixel row has a stride of 304 and
            ' 303 data bytes.
            Call modDC.Image_GetBytes(CType(bmpImage, Bitmap), bmiBytes, bmpImage.PixelFormat, strideBytes)
            p = Math.Abs(strideBytes)
            Call ImageBytes_RemoveRowPadding(bmiBytes, 24, bmpImage.Width, p)
            Call ArrayB_24bitTo1bit(bmiBytes, bmpImage.Width, bmpImage.Height, 127, True)
            'not sure why I need to invert it
            Call ArrayB_InvertBits(bmiBytes)
            Dim BcolsCount As Integer
            ' The byte count handed to the writer is the array length after the 1-bit conversion
            ' and the inversion.
            BcolsCount = bmiBytes.Length

            JPEGtoPDF_AddSyvoRio = pdfWriter.PDFwrite_AddRes_RasterBytes_1bit("", bmpImage.Width, bmpImage.Height, bmiBytes, BcolsCount, pdfImageID, pdfFNum)

            ' The bitmap is disposed only after its bytes have been handed to the writer.
            Call bmpImage.Dispose()

        Else
            'keep jpeg format, but make sure it is resized

            JPEGtoPDF_AddSyvoRio = JPGread_GetImageInfo(imgFileName, jpgWidth, jpgHeight,
                                       jpgHDPI, jpgVDPI, jpgBitsPerPixel, jpgBitsPerComponent, jpgOrientationFlag, jpgContainsICCprofile, 1, -1)

            ' The JPEG is added only if its header could be read; otherwise False is returned and
            ' the writer is not called.
            If JPEGtoPDF_AddSyvoRio = True Then
                JPEGtoPDF_AddSyvoRio = pdfWriter.PDFwrite_AddRes_Jpeg("", imgFileName, jpgWidth, jpgHeight, jpgBitsPerComponent, jpgBitsPerPixel, pdfImageID, pdfFNum, -1)
            End If

        End If

    End Function



    ''' <summary>
    ''' Writes each list item, page by page, into one PDF named from Text3, working in units of 72
    ''' per inch (points). JPEG 2000 pages (.JP2, .JPF, .J2K) go in unconverted. All other pages are
    ''' converted to a temp file and added through JPEGtoPDF_AddSyvoRio, then placed on a page sized
    ''' and positioned like the XPS routine. The clsPDF writer and the file number theFNum are
    ''' shared by every call from creation to close. The function returns the close result.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_SinglePDF() As Boolean
        If frmMulti.ListView1.Items.Count = 0 Then Return True


        Dim strOutpPath As String

        If frmMulti.rdoWriteFilesTo.Checked Then
            Dir_Create(frmMulti.Text1.Text)
            If Directory.Exists(frmMulti.Text1.Text) = False Then
                Return False
            End If
        End If

        strOutpPath = frmMulti.Text1.Text
        If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"
        If frmMulti.rdoUseImageFolder.Checked Then
            strOutpPath = frmMulti.ListView1.Items(0).Tag.ToString
            ' A list file's line is a whole path under an empty Tag; its folder is used.
            If strOutpPath = "" Then strOutpPath = Path.GetDirectoryName(frmMulti.ListView1.Items(0).Text)
            If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"
        End If

        Dim pdfWidth As Double, pdfHeight As Double
        Dim pdfLmarg As Double, pdfTmarg As Double, pdfRmarg As Double, pdfBmarg As Double

        pdfWidth = Val(frmMulti.Text2.Text)
        pdfHeight = Val(frmMulti.Text4.Text)

        ' Margins are multiplied by 72 here, so after unit conversion they are in points: 0.5 in
        ' gives 36, and 2 cm gives 2 × 72 / 2.54 ≈ 56.7.
        pdfTmarg = Val(frmMulti.Text5.Text) * 72.0#
        pdfBmarg = Val(frmMulti.Text6.Text) * 72.0#
        pdfLmarg = Val(frmMulti.Text7.Text) * 72.0#
        pdfRmarg = Val(frmMulti.Text8.Text) * 72.0#
        ' With centimetres selected, a 21 × 29.7 cm page becomes about 8.27 × 11.69 in, which is
        ' 595 × 842 points after the × 72 applied below.
        If frmMulti.RadioButton2.Checked = True Then
            pdfWidth = JPEGtoPDF_cm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_cm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_cm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_cm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_cm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_cm2In(pdfRmarg)
        End If
        If frmMulti.RadioButton3.Checked = True Then
            pdfWidth = JPEGtoPDF_mm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_mm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_mm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_mm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_mm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_mm2In(pdfRmarg)
        End If


        Dim maxDPI As Integer
        maxDPI = Integer.MaxValue
        If frmMulti.chkMaxDPI.Checked Then
            maxDPI = Val(frmMulti.txtMaxDPI.Text)
        End If

        Dim pdfJPGquality As Integer
        pdfJPGquality = Val(frmMulti.txtQualityPct.Text)

        Dim makeColorCMYK As Boolean
        makeColorCMYK = frmMulti.chkCMYK.Checked

        Dim imgPgCount As Integer

        Dim pgWpx As Integer, pgHpx As Integer
        Dim ctWpx As Integer, ctHpx As Integer
        Dim theImageFileName As String
        Dim theHwnd As Integer
        theImageFileName = ""
        theHwnd = 0
        theHwnd = frmMulti.Handle
        Dim i As Integer, dotPos As Integer
        Dim fname As String, fext As String, fbase As String
        Dim inpFPATH As String
        Dim ok As Boolean

        'set the path where the compile/scan files will be extracted
        Dim sTempPath As String
        sTempPath = TempFile_GetTempPath()
        If Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"

        Dim PDF As clsPDF
        PDF = New clsPDF


        Dim pdfFout As String
        pdfFout = strOutpPath & frmMulti.Text3.Text
        ' ".PDF" is appended in the same way as ".XPS" in the XPS routine.
        If UCase(Right(pdfFout, 4)) <> ".PDF" Then pdfFout = pdfFout & ".PDF"
        If FileAPI_FileExists(pdfFout) = True Then
            Dim resp As MsgBoxResult
            If JPEGtoPDF_InCMDmode = False Then
                resp = MsgBox("The PDF file """ & pdfFout & """ already exists.  Replace the file?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Overwrite existing PDF?")
            Else
                resp = MsgBoxResult.Yes
            End If
            If resp = MsgBoxResult.No Then Return False
        End If
        ' The file is created first, with "1.5" and 0 as arguments, and then opened below for
        ' binary writes. A creation failure ends the run with False before any image is touched.
        ok = pdf.PDFwrite_CreateFile(pdfFout, "1.5", 0)
        If ok = False Then Return False

        Dim ErrRet As MsgBoxResult
        ErrRet = MsgBoxResult.Yes


        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgPageNum As Integer
        Dim px As Integer, py As Integer
        Dim dpiX As Integer, dpiY As Integer
        Dim bitsPerPixel As Integer, bitsPerComponent As Integer
        Dim exifCode As Integer
        Dim topoffset As Double, leftoffset As Double

        Dim hasICCprofile As Boolean

        Dim theFNum As Long
        ' The number set by FileNum_OpenBINARY goes to each later writer call, and is closed after
        ' PDFwrite_CloseFile.
        Call FileNum_OpenBINARY(pdfFout, theFNum)
        pdf.PDFwrite_AddComment(pdfFout, "SyvoRio written by Sample Author -- www.syvorio.example", theFNum)

        imgPgCount = 0
        imgWidth = 0
        imgHeight = 0
        imgPageNum = 0
        exifCode = 0
        For i = 0 To frmMulti.ListView1.Items.Count - 1

            fname = frmMulti.ListView1.Items(i).Text
            inpFPATH = frmMulti.ListView1.Items(i).Tag.ToString
            If Right(inpFPATH, 1) <> "\" And inpFPATH <> "" Then inpFPATH = inpFPATH & "\"

            dotPos = InStrRev(fname, ".", -1)
            fext = UCase(Mid(fname, dotPos))
            fbase = fname
            dotPos = InStr(fname, ".")
            If dotPos > 0 Then fbase = Left(fname, dotPos - 1)

            imgPgCount = JPEGtoPDF_GetImageNumPages(inpFPATH & fname)

            If imgPgCount > 0 Then
                For imgPageNum = 0 To imgPgCount - 1

                    ' exifCode is reset for each page. Codes 2 to 8 set fext to ".EXIF_JPEG",
                    ' which takes the Case Else path just like a plain JPEG.
                    exifCode = 0
                    If frmMulti.cbxUseEXIForient.Checked Then
                        If fext = ".JPG" Or fext = ".JPEG" Or fext = ".JPE" Then
                            ok = JPGread_GetImageInfo(inpFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)
                            If exifCode > 1 And exifCode <= 8 Then
                                fext = ".EXIF_JPEG"
                            End If

                        End If
                    End If

                    ' JPEG 2000 sources are read only for size and depth and added straight from
                    ' the source file; their EXIF code stays 0 and no temp file is made.
                    Select Case fext
                        Case ".JP2", ".JPF"
                            ok = JP2read_GetImageInfo(inpFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, 1)
                            If ok Then
                                ' The resource id is "I", the list index, "_" and the page index,
                                ' so item 3 page 0 gives "I3_0". Each page of the file gets a
                                ' distinct id, and the page object below refers to it.
                                ok = pdf.PDFwrite_AddRes_Jpeg2000(pdfFout, inpFPATH & fname, px, py, bitsPerComponent, bitsPerPixel, "I" & i & "_" & imgPageNum, theFNum)
                            Else
                                ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    Exit For
                                End If

                            End If
                        Case ".J2K"
                            ok = J2Kread_GetImageInfo(inpFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, 1)
                            If ok Then
                                ok = pdf.PDFwrite_AddRes_Jpeg2000(pdfFout, inpFPATH & fname, px, py, bitsPerComponent, bitsPerPixel, "I" & i & "_" & imgPageNum, theFNum)
                            Else
                                ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    Exit For
                                End If

                            End If

                        Case Else
                            ' Temp files are named as in the single-XPS routine: list index, page
                            ' index and the form's handle value.
                            theImageFileName = sTempPath & i & "_" & imgPageNum & "_Temp" & theHwnd & ".JPG"
                            Call FileAPI_DeleteFile(theImageFileName)
                            Dim is1bit As Boolean = False
                            ' The last argument, False, allows the 1-bit PNG result for
                            ' black-and-white sources, which is reported back through is1bit.
                            ok = JPEGtoPDF_ConvertImage(inpFPATH & fname, theImageFileName, imgPageNum, exifCode, pdfJPGquality, maxDPI, makeColorCMYK, is1bit, False)

                            If ok = False Then
                                ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    Exit For
                                End If

                            Else
                                If is1bit Then
                                    ' When is1bit is set, the temp file holds PNG data despite its
                                    ' .JPG name, so it is read with the PNG reader. bitsPerComponent and
                                    ' bitsPerPixel are then forced to 1 for the 1-bit image reference.
                                    ok = PNGread_GetImageInfo(theImageFileName, px, py, dpiX, dpiY, bitsPerPixel, 1)
                                    bitsPerComponent = 1
                                    bitsPerPixel = 1
                                Else
                                    ok = JPGread_GetImageInfo(theImageFileName, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)

                                End If

                                ' This result replaces ok, so the page is placed only when the
                                ' resource was actually added.
                                ok = JPEGtoPDF_AddSyvoRio(theImageFileName, is1bit, "I" & i & "_" & imgPageNum, theFNum, pdf)

                                If ok = False Then
                                    ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                    If ErrRet <> MsgBoxResult.Yes Then
                                        Exit For
                                    End If

                                End If

                                ' The temp file is removed once the writer has taken it, and also
                                ' after an add failure answered Yes.
                                FileAPI_DeleteFile(theImageFileName)

                            End If

                    End Select 'fext

                    If ErrRet <> MsgBoxResult.Yes Then
                        Exit For
                    End If

                    If ok = True Then 'begin writing page
                        ' Resolutions below 2 are taken as 72 DPI, so one pixel becomes one point;
                        ' 3000 px at 300 DPI gives 720 points (10 in).
                        If dpiX < 2 Then dpiX = 72
                        If dpiY < 2 Then dpiY = 72

                        imgWidth = px * 72 / dpiX
                        imgHeight = py * 72 / dpiY

                        If frmMulti.Option2.Checked = True Then
                            'fixed size
                            ctWpx = pdfWidth * 72.0#
                            ctHpx = pdfHeight * 72.0#
                        Else
                            'custom page size - image size determines width
                            ctWpx = (pdfLmarg) + (pdfRmarg) + imgWidth
                            ctHpx = (pdfTmarg) + (pdfBmarg) + imgHeight

                        End If

                        ' The page size goes to PDFwrite_BeginPage in points, for example 612 ×
                        ' 792 for a fixed 8.5 × 11 in page.
                        ok = pdf.PDFwrite_BeginPage(pdfFout, ctWpx, ctHpx, theFNum, False)

                        pgWpx = ctWpx - (pdfLmarg) - (pdfRmarg)
                        pgHpx = ctHpx - (pdfTmarg) - (pdfBmarg)

                        If frmMulti.Check1.CheckState = CheckState.Checked Then
                            If imgWidth > pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                            If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                        End If
                        If frmMulti.Check2.CheckState = CheckState.Checked Then
                            If imgWidth < pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                            If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                        End If

                        If frmMulti.Option5.Checked = True Then
                            'center
                            leftoffset = ((ctWpx - pdfLmarg - pdfRmarg) / 2) - (imgWidth / 2)
                            leftoffset = leftoffset + (pdfLmarg)
                            topoffset = ((ctHpx - pdfTmarg - pdfBmarg) / 2) - (imgHeight / 2)
                            topoffset = topoffset + (pdfTmarg)
                            ' The offset is turned into a position measured from the bottom edge,
                            ' because PDF page coordinates grow upward: a page 792 high with a top
                            ' offset of 36 gives 756.
                            topoffset = ctHpx - topoffset
                        Else
                            'top, left
                            leftoffset = (pdfLmarg)
                            topoffset = (pdfTmarg)
                            topoffset = ctHpx - topoffset

                        End If

                        ' The image is drawn from the resource added above under the same id;
                        ' bitsPerPixel is 1 on the PNG path.
                        ok = pdf.PDFwrite_AddPageObject_ImageRef(pdfFout, leftoffset, topoffset, imgWidth, imgHeight, 0, "I" & i & "_" & imgPageNum, bitsPerPixel, theFNum)

                        ok = pdf.PDFwrite_EndPage(pdfFout, theFNum)

                    End If

                Next

            Else
                ErrRet = MsgBox("The image '" & inpFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                If ErrRet <> MsgBoxResult.Yes Then
                    Exit For
                End If

            End If

            If ErrRet <> MsgBoxResult.Yes Then
                Exit For
            End If

        Next

        ' The document is closed even after a No answer, keeping the pages already written, and
        ' the close result is returned.
        ok = pdf.PDFwrite_CloseFile(pdfFout, theFNum, False)
        Call FileNum_Close(theFNum)
        pdf = Nothing

        Return ok

    End Function


    ''' <summary>
    ''' Writes one PDF per page of each list item, named as in the multi-file XPS routine but ending
    ''' in ".PDF". One clsPDF object is reused: for each page it creates the file, opens a file
    ''' number, adds the image, places it, and closes the document and the number. A page that fails
    ''' has its file deleted. The result is False when the output folder cannot be made or when any
    ''' file cannot be created.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_MultiPDF() As Boolean

        If frmMulti.ListView1.Items.Count = 0 Then Return True


        If frmMulti.rdoWriteFilesTo.Checked Then
            Dir_Create(frmMulti.Text1.Text)
            If Directory.Exists(frmMulti.Text1.Text) = False Then
                Return False
            End If
        End If

        Dim useSFI As Boolean : useSFI = frmMulti.cbxIncludeExtension.Checked
        Dim totalInFiles As Integer : totalInFiles = 0
        Dim retOK As Boolean : retOK = True

        'outpath
        Dim strOutpPath As String : strOutpPath = frmMulti.Text1.Text
        If Right(strOutpPath, 1) <> "\" Then strOutpPath = strOutpPath & "\"

        'pdf page size
        Dim pdfWidth As Double : pdfWidth = Val(frmMulti.Text2.Text)
        Dim pdfHeight As Double : pdfHeight = Val(frmMulti.Text4.Text)
        Dim pdfTmarg As Double : pdfTmarg = Val(frmMulti.Text5.Text) * 72.0#
        Dim pdfBmarg As Double : pdfBmarg = Val(frmMulti.Text6.Text) * 72.0#
        Dim pdfLmarg As Double : pdfLmarg = Val(frmMulti.Text7.Text) * 72.0#
        Dim pdfRmarg As Double : pdfRmarg = Val(frmMulti.Text8.Text) * 72.0#
        If frmMulti.RadioButton2.Checked = True Then
            'cm
            pdfWidth = JPEGtoPDF_cm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_cm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_cm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_cm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_cm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_cm2In(pdfRmarg)
        End If
        If frmMulti.RadioButton3.Checked = True Then
            'mm
            pdfWidth = JPEGtoPDF_mm2In(pdfWidth)
            pdfHeight = JPEGtoPDF_mm2In(pdfHeight)
            pdfTmarg = JPEGtoPDF_mm2In(pdfTmarg)
            pdfBmarg = JPEGtoPDF_mm2In(pdfBmarg)
            pdfLmarg = JPEGtoPDF_mm2In(pdfLmarg)
            pdfRmarg = JPEGtoPDF_mm2In(pdfRmarg)
        End If

        Dim maxDPI As Integer : maxDPI = Integer.MaxValue
        If frmMulti.chkMaxDPI.Checked Then maxDPI = Val(frmMulti.txtMaxDPI.Text)

        Dim pdfJPGquality As Integer : pdfJPGquality = Val(frmMulti.txtQualityPct.Text)

        Dim makeColorCMYK As Boolean : makeColorCMYK = frmMulti.chkCMYK.Checked

        'container width/height
        Dim ctWpx As Integer
        Dim ctHpx As Integer

        Dim imgPgCount As Integer
        Dim pgWpx As Integer, pgHpx As Integer
        Dim i As Integer, ii As Integer
        Dim fname As String, fext As String, fbase As String
        Dim inputImageFPATH As String
        Dim ok As Boolean

        Dim newLine As String : newLine = vbTab & vbTab & vbTab & vbTab & vbTab

        Dim sTempPath As String
        sTempPath = TempFile_GetTempPath()
        If Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"


        'pdf must be created for each 'input' file
        Dim PDF As clsPDF
        PDF = New clsPDF


        Dim ErrRet As MsgBoxResult
        ErrRet = MsgBoxResult.Yes


        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgPageNum As Integer
        Dim px As Integer, py As Integer
        Dim dpiX As Integer, dpiY As Integer
        Dim bitsPerPixel As Integer, bitsPerComponent As Integer
        Dim topoffset As Double, leftoffset As Double
        Dim exifCode As Integer

        Dim theFNum As Long

        Dim hasICCprofile As Boolean

        imgPgCount = 0
        imgWidth = 0
        imgHeight = 0
        imgPageNum = 0
        exifCode = 0

        For i = 0 To frmMulti.ListView1.Items.Count - 1

            'get input filenames

            fname = frmMulti.ListView1.Items(i).Text
            inputImageFPATH = frmMulti.ListView1.Items(i).Tag.ToString
            If Right(inputImageFPATH, 1) <> "\" And inputImageFPATH <> "" Then inputImageFPATH = inputImageFPATH & "\"

            ii = InStrRev(fname, ".", -1)
            fext = UCase(Mid(fname, ii))
            fbase = fname
            ii = InStr(fname, ".")
            If ii > 0 Then fbase = Left(fname, ii - 1)

            imgPgCount = JPEGtoPDF_GetImageNumPages(inputImageFPATH & fname)

            If frmMulti.rdoUseImageFolder.Checked Then strOutpPath = inputImageFPATH

            If imgPgCount > 0 Then

                'loop for each page
                For imgPageNum = 0 To imgPgCount - 1

                    Dim pdfFout As String

                    ' The names follow the same pattern as the XPS files, for example
                    ' "scan_2of5_TIF.PDF".
                    If useSFI = True Then
                        If imgPgCount > 1 Then
                            pdfFout = strOutpPath & fbase & "_" & imgPageNum + 1 & "of" & imgPgCount & "_" & Mid(fext, 2) & ".PDF"
                        Else
                            pdfFout = strOutpPath & fbase & "_" & Mid(fext, 2) & ".PDF"
                        End If
                    Else

                        If imgPgCount > 1 Then
                            pdfFout = strOutpPath & fbase & "_" & imgPageNum + 1 & "of" & imgPgCount & ".PDF"
                        Else
                            pdfFout = strOutpPath & fbase & ".PDF"
                        End If


                    End If

                    ' A creation failure skips this page before any file number is opened.
                    ok = PDF.PDFwrite_CreateFile(pdfFout, "1.5", 0)
                    If ok = False Then
                        retOK = False
                        Continue For
                    End If

                    FileNum_OpenBINARY(pdfFout, theFNum)
                    PDF.PDFwrite_AddComment(pdfFout, "SyvoRio written by Sample Author -- www.syvorio.example", theFNum)

                    exifCode = 0
                    If frmMulti.cbxUseEXIForient.Checked Then
                        If fext = ".JPG" Or fext = ".JPEG" Or fext = ".JPE" Then
                            ok = JPGread_GetImageInfo(inputImageFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)
                            If exifCode > 1 And exifCode <= 8 Then
                                fext = ".EXIF_JPEG"
                            End If
                        End If
                    End If

                    Select Case fext
                        Case ".JP2", ".JPF"
                            ok = JP2read_GetImageInfo(inputImageFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, 1)
                            If ok Then
                                ok = PDF.PDFwrite_AddRes_Jpeg2000(pdfFout, inputImageFPATH & fname, px, py, bitsPerComponent, bitsPerPixel, "I" & i & "_" & imgPageNum, theFNum)
                            Else
                                ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    ' On No, the file number is closed and the partial PDF deleted
                                    ' before leaving the page loop.
                                    Call FileNum_Close(theFNum)
                                    FileAPI_DeleteFile(pdfFout)
                                    Exit For
                                End If

                            End If
                        Case ".J2K"
                            ok = J2Kread_GetImageInfo(inputImageFPATH & fname, px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, 1)
                            If ok Then
                                ok = PDF.PDFwrite_AddRes_Jpeg2000(pdfFout, inputImageFPATH & fname, px, py, bitsPerComponent, bitsPerPixel, "I" & i & "_" & imgPageNum, theFNum)
                            Else
                                ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    Call FileNum_Close(theFNum)
                                    FileAPI_DeleteFile(pdfFout)
                                    Exit For
                                End If

                            End If

                        Case Else
                            ' Each page goes through the same temp name, which is deleted before
                            ' conversion and again after the image has been added.
                            FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")
                            Dim is1bit As Boolean = False
                            ok = JPEGtoPDF_ConvertImage(inputImageFPATH & fname, sTempPath & totalInFiles & "_Temp.JPG", imgPageNum, exifCode, pdfJPGquality, maxDPI, makeColorCMYK, is1bit, False)


                            If ok = False Then
                                ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                If ErrRet <> MsgBoxResult.Yes Then
                                    'end page
                                    ok = PDF.PDFwrite_EndPage(pdfFout, theFNum)

                                    'close file
                                    ok = PDF.PDFwrite_CloseFile(pdfFout, theFNum, False)
                                    Call FileNum_Close(theFNum)

                                    'remove temp image
                                    FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")

                                    'delete invalid pdf file
                                    FileAPI_DeleteFile(pdfFout)

                                    Exit For
                                End If

                            Else
                                If is1bit Then
                                    ok = PNGread_GetImageInfo(sTempPath & totalInFiles & "_Temp.JPG", px, py, dpiX, dpiY, bitsPerPixel, 1)
                                    bitsPerComponent = 1
                                    bitsPerPixel = 1

                                Else
                                    ' When is1bit is False, the size and bit depths come from the
                                    ' converted JPEG rather than the source, since conversion may
                                    ' have rotated or resampled it.
                                    ok = JPGread_GetImageInfo(sTempPath & totalInFiles & "_Temp.JPG", px, py, dpiX, dpiY, bitsPerPixel, bitsPerComponent, exifCode, hasICCprofile, 1, -1)

                                End If

                                ok = JPEGtoPDF_AddSyvoRio(sTempPath & totalInFiles & "_Temp.JPG", is1bit, "I" & i & "_" & imgPageNum, theFNum, PDF)

                                If ok = False Then
                                    ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                                    If ErrRet <> MsgBoxResult.Yes Then
                                        Call FileNum_Close(theFNum)
                                        FileAPI_DeleteFile(pdfFout)
                                        Exit For
                                    End If

                                End If

                                FileAPI_DeleteFile(sTempPath & totalInFiles & "_Temp.JPG")

                            End If

                    End Select 'file extension

                    ' A page whose image was not added is not written, and its file is removed.
                    If ok = False Then
                        Call FileNum_Close(theFNum)
                        FileAPI_DeleteFile(pdfFout)
                        Continue For
                    End If

                    ' Resolutions below 2 are taken as 72 DPI, so one pixel becomes one point.
                    If dpiX < 2 Then dpiX = 72
                    If dpiY < 2 Then dpiY = 72

                    imgWidth = px * 72 / dpiX
                    imgHeight = py * 72 / dpiY

                    ' Natural sizes above 32,400 points (450 in) are scaled down keeping the
                    ' ratio, so 64,800 × 16,200 becomes 32,400 × 8,100.
                    If imgWidth > (3600 * 9) Then
                        imgHeight = imgHeight * ((3600 * 9) / imgWidth)
                        imgWidth = 3600 * 9
                    End If
                    If imgHeight > (3600 * 9) Then
                        imgWidth = imgWidth * ((3600 * 9) / imgHeight)
                        imgHeight = 3600 * 9
                    End If

                    If frmMulti.Option2.Checked = True Then
                        'fixed size
                        ctWpx = pdfWidth * 72.0#
                        ctHpx = pdfHeight * 72.0#
                    Else
                        'custom page size - image size determines width
                        ctWpx = (pdfLmarg) + (pdfRmarg) + imgWidth
                        ctHpx = (pdfTmarg) + (pdfBmarg) + imgHeight

                    End If

                    ' Each output file gets exactly one page, sized as in the single-PDF routine.
                    ok = PDF.PDFwrite_BeginPage(pdfFout, ctWpx, ctHpx, theFNum, False)

                    pgWpx = ctWpx - (pdfLmarg) - (pdfRmarg)
                    pgHpx = ctHpx - (pdfTmarg) - (pdfBmarg)

                    If frmMulti.Check1.CheckState = CheckState.Checked Then
                        If imgWidth > pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                        If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                    End If
                    If frmMulti.Check2.CheckState = CheckState.Checked Then
                        If imgWidth < pgWpx Then imgWidth = pgWpx : imgHeight = imgWidth * (py / px)
                        If imgHeight > pgHpx Then imgHeight = pgHpx : imgWidth = imgHeight * (px / py)
                    End If

                    If frmMulti.Option5.Checked = True Then
                        'center
                        leftoffset = ((ctWpx - pdfLmarg - pdfRmarg) / 2) - (imgWidth / 2)
                        leftoffset = (leftoffset) + (pdfLmarg)
                        topoffset = ((ctHpx - pdfTmarg - pdfBmarg) / 2) - (imgHeight / 2)
                        topoffset = topoffset + (pdfTmarg)
                        ' The top offset becomes a position from the bottom edge, as in the
                        ' single-PDF routine.
                        topoffset = ctHpx - topoffset
                    Else
                        'top, left
                        leftoffset = (pdfLmarg)
                        topoffset = (pdfTmarg)
                        topoffset = ctHpx - topoffset

                    End If

                    ok = PDF.PDFwrite_AddPageObject_ImageRef(pdfFout, leftoffset, topoffset, imgWidth, imgHeight, 0, "I" & i & "_" & imgPageNum, bitsPerPixel, theFNum)

                    'end page
                    ok = PDF.PDFwrite_EndPage(pdfFout, theFNum)

                    'close file
                    ok = PDF.PDFwrite_CloseFile(pdfFout, theFNum, False)
                    ' Each file's number is closed after PDFwrite_CloseFile, before the next page
                    ' opens its own file.
                    Call FileNum_Close(theFNum)


                Next

            Else
                'image could not be loaded
                ErrRet = MsgBox("The image '" & inputImageFPATH & fname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbNewLine & vbNewLine & "Continue processing?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Error Converting Image")
                If ErrRet <> MsgBoxResult.Yes Then
                    Exit For
                End If

            End If

            ' A No answer inside the page loop left only that loop; the file loop stops here.
            If ErrRet <> MsgBoxResult.Yes Then
                Exit For
            End If

        Next

        PDF = Nothing

        Return retOK

    End Function

    ''' <summary>
    ''' Maps an EXIF orientation code to a clockwise rotation and a horizontal-flip flag, which
    ''' JPEGtoPDF_ConvertImage turns into a single RotateFlip call. Codes outside 1 to 8, including
    ''' 0, leave 0 degrees and no flip.
    ''' </summary>
    Public Sub JPEGtoPDF_ConvertOrientationFlagToDegrees(ByVal exifOrientationFlag As Integer, _
                                                         ByRef retRotationDegsCW As Double, _
                                                         ByRef retHFlip As Boolean)
        retRotationDegsCW = 0.0#
        retHFlip = False
        Select Case exifOrientationFlag
            Case 1
                'upper left


                retRotationDegsCW = 0.0#
                retHFlip = False

            Case 2
                'upper right; flip horizontal

                retRotationDegsCW = 0.0#
                retHFlip = True

            Case 3
                'lower right; 180 CW

                retRotationDegsCW = 180.0#
                retHFlip = False

            ' Code 4 becomes 180 degrees plus a horizontal flip, which together equal the vertical
            ' flip the code describes.
            Case 4
                'lower left; flip vertical


                retRotationDegsCW = 180.0#
                retHFlip = True

            ' Codes 5 and 7 pair 90 and 270 degrees with a horizontal flip; RotateFlipType applies
            ' the rotation first and then the flip.
            Case 5
                'left, upper; transpose
                'left edge appears to be top of image


                retRotationDegsCW = 90.0#
                retHFlip = True


            Case 6
                'right upper; 90 CW
                'right edge appears to be top of image

                retRotationDegsCW = 90.0#
                retHFlip = False

            Case 7
                'right lower; Transverse


                retRotationDegsCW = 270.0#
                retHFlip = True

            Case 8
                'left lower; 270 CW
                'left edge appears to be bottom


                retRotationDegsCW = 270.0#
                retHFlip = False

        End Select

    End Sub


    ''' <summary>
    ''' Returns field number ValueNumber (counting from 1) of StringToScan split on DelimiterString.
    ''' It returns an empty string when there are fewer fields or ValueNumber is below 1. With
    ''' IgnoreDelimiterWithinQuotes, a delimiter preceded by an odd number of double quotes is not
    ''' counted, so quoted fields may contain it; the quotes stay in the returned text.
    ''' </summary>
    Public Function JPEGtoPDF_GetValueFromDelimitedString(ByVal StringToScan As String, _
                                                         ByVal DelimiterString As String, _
                                                         ByVal ValueNumber As Integer, _
                                                         Optional ByVal IgnoreDelimiterWithinQuotes As Boolean = False) As String

        Dim i As Integer, i2 As Integer
        Dim filtercount As Integer
        Dim lastfiltercount As Integer
        Dim DelimiterWidth As Integer

        Dim strRetVal As String

        Dim aCharCount As Integer
        Dim blnOK As Boolean

        strRetVal = ""

        'find where the end of the N value is in the string

        filtercount = 0
        lastfiltercount = 0
        ' A trailing delimiter is appended unless one is already there, so the last field also
        ' ends in a delimiter: "a,b" becomes "a,b,".
        DelimiterWidth = Len(DelimiterString)
        'add a final delimiter to the string
        If Right(StringToScan, DelimiterWidth) <> DelimiterString Then StringToScan = StringToScan & DelimiterString

        Do
            ' i starts at 0, so the first search begins at position 1, and each later search
            ' starts one character past the previous match.
            i = InStr(i + 1, StringToScan, DelimiterString)

            If i < 1 Then
                Exit Do
            End If

            blnOK = True
            If IgnoreDelimiterWithinQuotes = False Then
                filtercount = filtercount + 1

            Else
                aCharCount = 0
                ' Quotes are counted from the start of the string up to the delimiter at each
                ' match, so each check rescans the whole prefix.
                For i2 = 1 To i
                    If Mid(StringToScan, i2, 1) = """" Then
                        aCharCount = aCharCount + 1
                    End If
                Next
                If aCharCount Mod 2 = 0 Then
                    'ok
                    filtercount = filtercount + 1
                Else
                    'special char in quotes
                    blnOK = False

                End If

            End If

            If filtercount = ValueNumber Then
                ' lastfiltercount is the position of the previous delimiter's last character, so
                ' the field runs from the next character up to i − 1. For "a,b,c" and field 2 the
                ' delimiters sit at 2 and 4, and Mid returns "b".
                strRetVal = Mid(StringToScan, lastfiltercount + 1, i - (lastfiltercount + 1))
                Exit Do
            Else
                If blnOK Then
                    ' For a multi-character delimiter the start moves past its whole width: with
                    ' "::" in "a::b::", the first match at 2 sets lastfiltercount to 3, and field
                    ' 2 is Mid(…, 4, 1) = "b". A quoted delimiter leaves the start unchanged, so
                    ' the field spans across it.
                    lastfiltercount = i + (DelimiterWidth - 1)
                End If
            End If

        Loop


        Return strRetVal

    End Function


    ''' <summary>
    ''' Decodes page pageIndex of an image or XPS file, applies the EXIF transform, optionally
    ''' limits the resolution, and writes the result to outImageFileName in the format named by that
    ''' file's extension. When the output is not XPS and the source is black and white, PNG bytes
    ''' are written instead, whatever the output extension, and is1bit comes back True. Returns
    ''' False when decoding fails, the page does not exist or saving throws.
    ''' </summary>
    Public Function JPEGtoPDF_ConvertImage(ByVal inpImageFileName As String, ByVal outImageFileName As String, _
                                               ByVal pageIndex As Integer, _
                                               ByVal exifOrientationFlag As Integer, _
                                               Optional ByVal jpgQualityPct As Integer = -1, _
                                               Optional ByVal jpgMaxDPI As Integer = 0, _
                                               Optional ByVal jpgMakeCMYK As Boolean = False, _
                                               Optional ByRef is1bit As Boolean = False, _
                                               Optional ByVal outFormatIsXPS As Boolean = False) As Boolean

        Dim ImgFormatExt As String : ImgFormatExt = ""
        Dim jpgCodeInfo As ImageCodecInfo = Nothing
        Dim jpgEncoderParams As EncoderParameters = Nothing

        ' is1bit is cleared first, so a caller that reuses its variable does not see a True left
        ' from an earlier call.
        is1bit = False

        ImgFormatExt = ""
        Dim i As Integer : i = 0
        ' The extension is taken without its dot, so "C:\t\0_Temp.JPG" gives "JPG"; it chooses the
        ' writer used at the end.
        i = InStrRev(outImageFileName, ".", -1)
        ImgFormatExt = UCase(Mid(outImageFileName, i + 1))

        'encoding parameters for jpeg quality
        If jpgQualityPct = 0 Then jpgQualityPct = 100
        ' A quality of 0 is treated as 100 before the JPEG encoder parameters are prepared. A
        ' value of −1 is left alone and later selects the default encoder settings.
        Call Image_GetJpegCodec(jpgQualityPct, jpgEncoderParams, jpgCodeInfo)


        Dim newjpg As Bitmap = Nothing
        Dim iResults As Boolean = True
        Dim pgCount As Integer

        If UCase(Right(inpImageFileName, 4)) = ".XPS" Then

            ' XPS pages are rendered to a bitmap with 300 as the argument; other inputs are read
            ' whole into memory and decoded from the bytes.
            iResults = XPSfile_GetPageAsBitmap(inpImageFileName, pageIndex, 300, newjpg)
            ' The rendered page is the bitmap's only frame.
            pageIndex = 0

        Else

            Dim imgBytes As Byte()
            imgBytes = File.ReadAllBytes(inpImageFileName)

            Try
                ' A decode failure is recorded instead of thrown, so the JPEG shortcut below is
                ' skipped and the function returns False after it.
                Call modDC.ArrayB_to_Image(imgBytes, newjpg, 0)

            Catch ex As Exception
                iResults = False
            End Try

            Dim srcImgExt As String
            srcImgExt = Path.GetExtension(inpImageFileName)
            srcImgExt = UCase(srcImgExt)

            If srcImgExt = ".JPG" Or srcImgExt = ".JPEG" Or srcImgExt = ".JPE" Then

                ' A JPEG is copied byte for byte instead of being re-encoded when no orientation
                ' flag was given, quality is default or 100, CMYK is off and both resolutions are
                ' below jpgMaxDPI. The converters pass Integer.MaxValue when the limit is off, so
                ' a 300 DPI JPEG at quality 100 is copied. An orientation flag of 1, or a
                ' jpgMaxDPI of 0, forces re-encoding.
                If exifOrientationFlag = 0 And iResults Then
                    If jpgQualityPct < 1 Or jpgQualityPct = 100 Then
                        If jpgMakeCMYK = False Then
                            If newjpg.VerticalResolution < jpgMaxDPI Then
                                If newjpg.HorizontalResolution < jpgMaxDPI Then
                                    newjpg.Dispose()
                                    System.IO.File.Copy(inpImageFileName, outImageFileName, True)
                                    Return True

                                End If
                            End If
                        End If
                    End If
                End If

            End If

        End If

        If iResults = False Then Return False

        ' GIFs are treated as a single page and are not asked for a page-frame count. Other
        ' bitmaps report their page frames, for example each page of a multi-page TIFF.
        If UCase(Right(inpImageFileName, 4)) = ".GIF" Then
            pgCount = 1
        Else
            pgCount = newjpg.GetFrameCount(FrameDimension.Page)
        End If

        ' A pageIndex at or beyond the frame count returns False with nothing written.
        If pgCount > pageIndex Then
            newjpg.SelectActiveFrame(FrameDimension.Page, pageIndex)
        Else
            'no more pages
            Return False
        End If

        'do exif transform
        Dim rotationDegreesCW As Double : rotationDegreesCW = 0.0#
        Dim retHFlip As Boolean : retHFlip = False
        Call JPEGtoPDF_ConvertOrientationFlagToDegrees(exifOrientationFlag, rotationDegreesCW, retHFlip)

        If retHFlip = False Then
            'rotate cw
            Select Case rotationDegreesCW
                Case 0.0#, 360.0#
                    'no rot


                Case 90.0#, -270.0#
                    'rot 90cw
                    newjpg.RotateFlip(RotateFlipType.Rotate90FlipNone)

                Case 180.0#, -180.0#
                    'rot 180
                    newjpg.RotateFlip(RotateFlipType.Rotate180FlipNone)

                Case 270.0#, -90.0#
                    'rot 270cw
                    newjpg.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End Select

        Else
            'horizontal flip
            Select Case rotationDegreesCW
                ' With a flip and no rotation (code 2), only a mirror is applied.
                Case 0.0#, 360.0#
                    'no rot
                    newjpg.RotateFlip(RotateFlipType.RotateNoneFlipX)

                Case 90.0#, -270.0#
                    'rot 90cw
                    newjpg.RotateFlip(RotateFlipType.Rotate90FlipX)

                Case 180.0#, -180.0#
                    'rot 180
                    newjpg.RotateFlip(RotateFlipType.Rotate180FlipX)

                Case 270.0#, -90.0#
                    'rot 270cw
                    newjpg.RotateFlip(RotateFlipType.Rotate270FlipX)

            End Select

        End If

        Dim fBytes As Byte()

        Dim jpeg_fixedMetadata As BitmapImage

        'copy FROM source
        ReDim fBytes(0)
        ' The source bytes are read again here (for the first time for XPS inputs), this time for
        ' a WPF decode that only tests the pixel format.
        fBytes = File.ReadAllBytes(inpImageFileName)

        'get the bmp source from the bytes of the source image
        ' WPF decodes no XPS, EMF or WMF source; such a page is then not taken as black and white.
        Try
            jpeg_fixedMetadata = BitmapImage_FromBytes(fBytes)
        Catch ex As Exception
            jpeg_fixedMetadata = Nothing
        End Try
        ' A black-and-white source is written as a PNG of the transformed bitmap when the output
        ' is not XPS. The DPI limit and the format choice below do not apply to it.
        If jpeg_fixedMetadata IsNot Nothing AndAlso jpeg_fixedMetadata.Format = PixelFormats.BlackWhite AndAlso outFormatIsXPS = False Then
            'return a 1bpp-png

            Dim newBMPjpeg As BitmapImage
            Dim bmpJpegMem As MemoryStream, b1() As Byte

            newBMPjpeg = modDC.Bitmap2BitmapImage(newjpg)
            bmpJpegMem = BitmapImage2PNGbytes(newBMPjpeg)

            ReDim b1(bmpJpegMem.Length - 1)
            bmpJpegMem.Position = 0
            bmpJpegMem.Read(b1, 0, b1.Length)
            File.WriteAllBytes(outImageFileName, b1)
            bmpJpegMem.Flush()
            bmpJpegMem.Close()
            bmpJpegMem.Dispose()

            ' is1bit tells the caller that the file holds PNG data despite its name.
            is1bit = True
            Return True
        End If

        ' The limit applies when either resolution exceeds jpgMaxDPI, the bitmap is not 1bpp and
        ' the limit is positive. Both dimensions scale by the same factor, taken from the larger
        ' resolution: 3000 × 2400 px at 600 × 600 DPI with a limit of 300 becomes 1500 × 1200 px
        ' at 300 DPI.
        If (newjpg.HorizontalResolution > jpgMaxDPI OrElse newjpg.VerticalResolution > jpgMaxDPI) _
            AndAlso newjpg.PixelFormat <> System.Drawing.Imaging.PixelFormat.Format1bppIndexed _
            AndAlso jpgMaxDPI > 0 Then
            Dim maxRes As Double
            maxRes = newjpg.HorizontalResolution
            If newjpg.VerticalResolution > maxRes Then maxRes = newjpg.VerticalResolution

            Dim newWidthpx As Integer
            Dim newHeightpx As Integer
            newWidthpx = (newjpg.Width * jpgMaxDPI) / maxRes
            newHeightpx = (newjpg.Height * jpgMaxDPI) / maxRes
            newjpg.SetResolution(jpgMaxDPI, jpgMaxDPI)
            ' The resample source is a 24bpp copy. The original is disposed, and Image_Resample
            ' receives newjpg as its destination together with the new size and resolution.
            Dim newjpgR As Bitmap = newjpg.Clone(New Rectangle(0, 0, newjpg.Width, newjpg.Height), System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            newjpg.Dispose()
            Image_Resample(newjpgR, newjpg, newWidthpx, newHeightpx, jpgMaxDPI, jpgMaxDPI)
            newjpgR.Dispose()
        End If


        Try
            'determine the format to write

            Select Case ImgFormatExt
                Case "JPG", "JPEG", "JPE"

                    Dim b1() As Byte

                    ' CMYK output goes through a WPF bitmap converted to Cmyk32 and encoded at
                    ' jpgQualityPct; the encoded bytes are copied out of the stream into the file.
                    If jpgMakeCMYK Then
                        Dim bmiJpeg As BitmapImage
                        bmiJpeg = Bitmap2BitmapImage(newjpg)
                        Dim bmiJpegCMYK As BitmapSource
                        bmiJpegCMYK = BitmapImage2BitmapImage_ChangeFormat(bmiJpeg, PixelFormats.Cmyk32)
                        Dim bmpJpegCMYKmem As MemoryStream
                        bmpJpegCMYKmem = BitmapImage2JPEGbytes(bmiJpegCMYK, jpgQualityPct)

                        ReDim b1(bmpJpegCMYKmem.Length - 1)
                        bmpJpegCMYKmem.Position = 0
                        bmpJpegCMYKmem.Read(b1, 0, b1.Length)
                        Call File.WriteAllBytes(outImageFileName, b1)
                        bmpJpegCMYKmem.Flush()
                        bmpJpegCMYKmem.Close()
                        bmpJpegCMYKmem.Dispose()

                    Else
                        ' −1 selects the encoder's default quality; any other value uses the
                        ' parameters prepared from jpgQualityPct at the start.
                        If jpgQualityPct = -1 Then
                            newjpg.Save(outImageFileName, ImageFormat.Jpeg)
                        Else
                            newjpg.Save(outImageFileName, jpgCodeInfo, jpgEncoderParams)
                        End If

                    End If


                ' The other formats follow the output extension. An extension matching none of
                ' these cases writes nothing, and the result stays True.
                Case "PNG"
                    newjpg.Save(outImageFileName, ImageFormat.Png)
                Case "BMP"
                    newjpg.Save(outImageFileName, ImageFormat.Bmp)
                Case "EMF"
                    newjpg.Save(outImageFileName, ImageFormat.Emf)
                Case "GIF"
                    newjpg.Save(outImageFileName, ImageFormat.Gif)
                Case "WMF"
                    newjpg.Save(outImageFileName, ImageFormat.Wmf)
                Case "TIF"
                    newjpg.Save(outImageFileName, ImageFormat.Tiff)

            End Select

        Catch ex As Exception
            ' Any exception while encoding or writing turns the result to False; the bitmap is
            ' still disposed below.
            iResults = False

        End Try

        newjpg.Dispose()

        Return iResults

    End Function

    ''' <summary>
    ''' Returns how many pages an input has. It gives 1 for JPEG, JPEG 2000 and GIF names without
    ''' opening the file, and the XPS page count for XPS. Otherwise it returns the page-frame count
    ''' that GDI+ reports, for example the number of pages in a multi-page TIFF. It returns 0 when
    ''' the file cannot be opened or decoded, which the converters treat as a failed image.
    ''' </summary>
    Public Function JPEGtoPDF_GetImageNumPages(ByVal inpImageFileName As String) As Integer

        Dim srcImgExt As String
        srcImgExt = Path.GetExtension(inpImageFileName)
        srcImgExt = UCase(srcImgExt)

        If srcImgExt = ".JP2" Or srcImgExt = ".JPF" Or _
                srcImgExt = ".J2K" Or srcImgExt = ".JPEG2000" Or _
                srcImgExt = ".JPG" Or srcImgExt = ".JPEG" Or srcImgExt = ".JPE" Or _
                srcImgExt = ".GIF" Then
            Return 1

        ElseIf srcImgExt = ".XPS" Then
            Return XPSfile_GetPageCount(inpImageFileName)

        End If

        Dim fs As FileStream = Nothing

        Try
            ' An open failure leaves fs as Nothing and returns 0; FileShare.Read lets other
            ' readers keep the file open while it is copied.
            fs = New FileStream(inpImageFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
        End Try
        If fs Is Nothing Then Return 0
        ' The file is copied into memory in chunks of up to 32000 bytes until Read returns 0, and
        ' the image is decoded from that copy.
        Dim m_memstrim As MemoryStream = New MemoryStream(CInt(fs.Length))
        Dim m_readAmount As Integer = 32000
        Dim buffer As Byte() = New Byte(m_readAmount - 1) {}
        Dim tmp_bool As Boolean = True
        Do
            m_readAmount = fs.Read(buffer, 0, m_readAmount)
            If m_readAmount = 0 Then
                Exit Do
            End If
            m_memstrim.Write(buffer, 0, m_readAmount)
        Loop
        m_memstrim.Position = 0
        Dim m_image As Image = Nothing
        Try
            m_image = Bitmap.FromStream(m_memstrim)
        Catch ex As Exception
            tmp_bool = False
        End Try


        If Not tmp_bool Then
            fs.Close()
            m_memstrim.Close()
            fs.Dispose()
            m_memstrim.Dispose()
            Return 0
        End If

        ' Single-page bitmaps such as PNG or BMP report one page frame here.
        Return m_image.GetFrameCount(FrameDimension.Page)

    End Function

    ''' <summary>
    ''' Makes room at index firstItemToShift by moving items firstItemToShift to strArrayItemCount −
    ''' 1 up by one and clearing the freed slot. The array grows by one slot when the used count
    ''' already reaches its upper bound. For example, ("a","c") in a 2-slot array shifted at 1 grows
    ''' to 3 slots and becomes ("a","","c").
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, _
                                       ByVal strArrayItemCount As Integer, _
                                       ByVal firstItemToShift As Integer)

        Dim arrayOffset As Integer : arrayOffset = 0
        Dim arrayMaxUBound As Integer : arrayMaxUBound = -1
        ' LBound and UBound throw on an array that is Nothing. The error handler then leaves the
        ' defaults 0 and −1, and that case is answered with a new one-slot array.
        On Error Resume Next
        arrayOffset = LBound(strArray)
        arrayMaxUBound = UBound(strArray)
        On Error GoTo 0

        If arrayMaxUBound < arrayOffset Then
            ReDim strArray(0)
            Exit Sub
        End If

        'now, shift the items back
        Dim i As Integer
        If (strArrayItemCount - 1 + arrayOffset) >= arrayMaxUBound Then
            ReDim Preserve strArray(arrayMaxUBound + 1)
        End If

        ' The copy runs from the top down, so no item is overwritten before it has been moved.
        For i = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(i + 1) = strArray(i)
        Next

        strArray(firstItemToShift) = ""

    End Sub

    ''' <summary>
    ''' Inserts strItemToAdd into the first dstItemCount items of dstArray in ordinal sorted order
    ''' and returns its index. It returns −1 when NoDupesAllowed is set and an equal item is already
    ''' present. An empty string is not added and 0 is returned, and an unallocated array becomes a
    ''' one-item array.
    ''' </summary>
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, _
                                         ByRef dstItemCount As Integer, _
                                         ByVal strItemToAdd As String, _
                                         ByVal NoDupesAllowed As Boolean) As Integer

        Dim ItemAdded As Integer
        Dim arrayOffset As Integer : arrayOffset = 0
        Dim arrayMaxUBound As Integer : arrayMaxUBound = -1

        On Error Resume Next
        arrayOffset = LBound(dstArray)
        arrayMaxUBound = UBound(dstArray)
        On Error GoTo 0

        If Len(strItemToAdd) = 0 Then
            Return ItemAdded
        End If

        If arrayMaxUBound < arrayOffset Then
            'the array has not been dimensioned yet
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ItemAdded = 0
            Return ItemAdded
        End If

        Dim newItemIndex As Integer
        ' The binary search returns either the index of an equal item or the insert position that
        ' keeps the order.
        newItemIndex = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)

        If NoDupesAllowed Then
            If newItemIndex <= arrayMaxUBound And newItemIndex >= arrayOffset Then
                If StrComp(dstArray(newItemIndex), strItemToAdd) = 0 Then
                    ItemAdded = -1
                    Return ItemAdded
                End If
            End If
        End If

        ' Items from that index on move up by one slot; the new item then fills the gap and the
        ' count grows.
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, newItemIndex)

        dstArray(newItemIndex) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ItemAdded = newItemIndex

        ' After each insert the order is checked again across all used items, and a message box
        ' appears if any item is smaller than the one before it.
        If dstItemCount > 1 Then
            Dim i As Integer
            For i = 1 To dstItemCount - 1
                If dstArray(i) < dstArray(i - 1) Then
                    MsgBox("ERROR")
                End If
            Next
        End If

        Return ItemAdded


    End Function

    ''' <summary>
    ''' Binary search over the first strArrayItemCount items using ordinal StrComp. It returns the
    ''' index of an equal item, or the index at which strToFindPos would be inserted; empty or
    ''' unallocated arrays give 0. In ("b","d"), "c" gives 1, "a" gives 0 and "e" gives 2.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, _
                                              ByVal strArrayItemCount As Integer, _
                                              ByVal strToFindPos As String) As Integer
        Dim strArrayOffset As Integer : strArrayOffset = 0
        Dim strArrayMaxUBound As Integer : strArrayMaxUBound = -1
        On Error Resume Next
        strArrayOffset = LBound(strArray)
        strArrayMaxUBound = UBound(strArray)
        On Error GoTo 0

        If strArrayMaxUBound < strArrayOffset Then
            Return 0
        End If

        If strArrayItemCount < 1 Then
            Return 0
        End If


        Dim last As Integer
        Dim first As Integer
        Dim center As Integer

        first = strArrayOffset
        last = strArrayItemCount - 1 + strArrayOffset

        Dim chk As Integer

        Do
            center = (last + first) \ 2
            chk = StrComp(strToFindPos, strArray(center), CompareMethod.Binary)

            ' A larger key moves first past the centre. Running past last means the key is greater
            ' than every item, so the insert position is the end.
            If chk = 1 Then
                first = center + 1
                If first > last Then
                    center = first
                    Exit Do
                End If
            ElseIf chk = -1 Then
                ' A smaller key keeps the centre in range, since the centre may itself be the
                ' insert position; the loop stops when the range narrows to one slot.
                last = center
                If last = first Then Exit Do
            ElseIf chk = 0 Then
                Exit Do
            End If
        Loop

        Return center

    End Function

    ''' <summary>
    ''' Sorts strCount paths so that files come first and folders after them, each group in ordinal
    ''' order, testing each path with Directory.Exists. The returned array has upper bound strCount
    ''' with its last slot empty. Fewer than two items are left untouched.
    ''' </summary>
    Public Sub JPEGtoPDF_Array_SortFileNames(ByRef strArray() As String, ByVal strCount As Integer)

        If strCount < 2 Then Exit Sub

        Dim dirArray(strCount - 1) As String
        Dim dirC As Integer : dirC = 0

        Dim fileArray(strCount - 1) As String
        Dim fileC As Integer : fileC = 0

        Dim i As Integer

        For i = 0 To strCount - 1
            If Directory.Exists(strArray(i)) Then
                Call ArraySsorted_AddItem(dirArray, dirC, strArray(i), False)
            Else
                Call ArraySsorted_AddItem(fileArray, fileC, strArray(i), False)
            End If
        Next

        ' strArray takes the file array, is resized, and then the folder names are copied in right
        ' after the files.
        strArray = fileArray

        ReDim Preserve strArray(fileC + dirC)
        Array.Copy(dirArray, 0, strArray, fileC, dirC)

    End Sub

    ''' <summary>
    ''' Pads a page list to a multiple of 4 with −1 entries and writes the pages into outArray
    ''' paired from the middle outward. Six pages 0–5 become 0–5, −1, −1, and the output is 3, 4, 2,
    ''' 5, 1, −1, 0, −1. inpArray is ByRef, so the caller's array is padded too.
    ''' </summary>
    Private Sub JPEGtoPDF_Array_SortForBooklet(ByRef inpArray() As Integer, ByRef outArray() As Integer, ByVal inpItemCount As Integer)

        Dim n As Integer
        n = inpItemCount Mod 4
        If n <> 0 Then
            'make it an even multiple of 4 -- this is a number of BLANK pages
            n = 4 - n
            ReDim Preserve inpArray(inpItemCount + n)
            Dim k As Integer
            For k = 0 To n - 1
                inpArray(inpItemCount + k) = -1
            Next
            inpItemCount = inpItemCount + n

        End If


        Dim midIndex As Integer
        midIndex = 0
        If (inpItemCount Mod 2) = 0 Then
            midIndex = inpItemCount \ 2
        Else
            midIndex = (inpItemCount + 1) \ 2
        End If



        ' midIndex is the last index of the first half, for example 3 for eight entries.
        midIndex = midIndex - 1

        Dim outCount As Integer : outCount = 0
        outCount = inpItemCount
        n = outCount Mod 4
        If n <> 0 Then outCount = outCount + (4 - n)

        ReDim outArray(outCount - 1)


        Dim i As Integer : i = 0
        Dim q As Integer : q = 0
        Do
            outArray(q) = inpArray(midIndex - i)
            outArray(q + 1) = inpArray(midIndex + (i + 1))

            q = q + 2
            i = i + 1

            ' Each step takes one entry stepping down from the middle and one stepping up, and the
            ' loop stops once the first entry has been paired.
            If midIndex - i < 0 Then
                Exit Do
            End If
        Loop

    End Sub

End Module
