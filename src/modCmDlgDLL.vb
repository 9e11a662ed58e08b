Module modCmDlgDLL
    ''' <summary>
    ''' Returns True only when the user confirms; retColor is set either way.
    ''' </summary>
    Public Function CmDlgDLL_ShowColor(ByVal ownerForm As System.Windows.Forms.Form, ByRef retColor As System.Drawing.Color, Optional ByVal Just256 As Boolean = False, Optional ByVal defaultColorSection As Integer = -1) As Boolean
        ''Show the color dialog box
        ''------------------------------------------------------------------
        Dim result As DialogResult
        Dim dlgColor As ColorDialog = New ColorDialog
        Dim bReturn As Boolean = False
        '
        dlgColor.SolidColorOnly = Just256
        ' FromArgb with one Integer reads it as packed ARGB, so the default -1 (&HFFFFFFFF) is
        ' opaque white. On cancel this same value is returned, not the retColor the caller passed
        ' in.
        dlgColor.Color = System.Drawing.Color.FromArgb(defaultColorSection)
        '
        result = dlgColor.ShowDialog(ownerForm)
        If result = DialogResult.Cancel Then
            retColor = System.Drawing.Color.FromArgb(defaultColorSection)
        Else
            retColor = dlgColor.Color
            bReturn = True
        End If
        dlgColor.Dispose()
        dlgColor = Nothing
        CmDlgDLL_ShowColor = bReturn
    End Function
    Public Function CmDlgDLL_ShowFont(ByVal ownerForm As System.Windows.Forms.Form, ByRef retFontName As String, ByRef retFontSize As Double, ByRef retBold As Boolean, ByRef retItalic As Boolean, ByRef retUnderLine As Boolean, ByRef retStrike As Boolean, ByRef retColor As Integer, Optional ByVal disableStyleSelection As Boolean = False) As Boolean
        ''Show the font dialog box
        ''---------------------------------------------------------------------
        Dim result As DialogResult
        Dim dlgFont As FontDialog = New FontDialog
        Dim bReturn As Boolean = False
        '
        dlgFont.FontMustExist = True
        ' With effects hidden the user cannot pick underline, strikeout or color, so those outputs
        ' come from the dialog's starting font and color.
        dlgFont.ShowEffects = Not disableStyleSelection
        dlgFont.ShowColor = Not disableStyleSelection
        '
        result = dlgFont.ShowDialog(ownerForm)
        ' Any result other than Cancel counts as a choice. On cancel every ByRef output keeps
        ' whatever the caller passed in.
        If result <> DialogResult.Cancel Then
            retFontName = dlgFont.Font.Name
            retFontSize = dlgFont.Font.Size
            retBold = dlgFont.Font.Bold
            retItalic = dlgFont.Font.Italic
            retUnderLine = dlgFont.Font.Underline
            retStrike = dlgFont.Font.Strikeout
            ' ToArgb packs alpha into the high byte, so any opaque color is negative, e.g. opaque
            ' black is -16777216.
            retColor = dlgFont.Color.ToArgb
            bReturn = True
        End If
        dlgFont.Dispose()
        dlgFont = Nothing
        CmDlgDLL_ShowFont = bReturn
    End Function
    Public Function CmDlgDLL_ShowOpen_SingleFile(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As System.Windows.Forms.Form, ByVal sDefaultPath As String, Optional ByVal sDialogTitle As String = "Select a file...") As String
        'function to display the windows common dialog open,
        'returns a string with the full pathname of the file selected
        'NOTE: for a filter like "Word Files (*.doc)|*.doc|All (*.*)|*.*"
        '       sFileType = Word Files
        '       sFilePattern = *.doc
        '-----------------------------------------------------------------
        Dim result As DialogResult
        Dim commonDialog As OpenFileDialog = New OpenFileDialog
        Dim sFilter As String
        Dim sReturn As String
        '
        ''To allow the filter like "(*.jpg,*.png ; *.tif; *.bmp)|*.jpg,*.png;*.tif;*.bmp" ("|" symbol at last)
        ''It is good in Vista, but failed on Windows 95/98/Nt_3.51/Nt_4
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        ''Set file filter and open the dialog box
        sFilter = sFileType & "|" & sFilePattern
        commonDialog.AddExtension = True
        commonDialog.CheckFileExists = True
        commonDialog.CheckPathExists = True
        commonDialog.FilterIndex = 0
        commonDialog.Filter = sFilter
        commonDialog.InitialDirectory = sDefaultPath
        commonDialog.Multiselect = False
        commonDialog.ShowReadOnly = False
        commonDialog.Title = sDialogTitle
        '
        ''Show the dialog box
        result = commonDialog.ShowDialog(ownerForm)
        ' An empty string means the user cancelled, so callers test for "".
        sReturn = ""
        If result <> DialogResult.Cancel Then
            ''Capture file name(s)
            sReturn = commonDialog.FileName
        End If
        commonDialog.Dispose()
        commonDialog = Nothing
        CmDlgDLL_ShowOpen_SingleFile = sReturn
    End Function
    ''' <summary>
    ''' Returns True on confirm, filling the folder, the sorted bare file names and their count.
    ''' </summary>
    Public Function CmDlgDLL_ShowOpen(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As System.Windows.Forms.Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean
        ''Show the windows open dialog
        ''Support selecting multiple files
        ''---------------------------------------------------------------------------------
        Dim result As DialogResult
        Dim commondialog As OpenFileDialog = New OpenFileDialog
        Dim sFilter As String
        Dim iPos As Integer
        Dim bReturn As Boolean
        ''Set retrieve array index
        ReDim retSelFileNames(0)
        retSelFileCount = 0
        '
        ''To allow the filter like "(*.jpg,*.png ; *.tif; *.bmp)|*.jpg,*.png;*.tif;*.bmp" ("|" symbol at last)
        ''It is good in Vista, but failed on Windows 95/98/Nt_3.51/Nt_4
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        ''Set file filter and open the dialog box
        sFilter = sFileType & "|" & sFilePattern
        commondialog.AddExtension = True
        commondialog.CheckFileExists = True
        commondialog.CheckPathExists = True
        commondialog.FilterIndex = 0
        commondialog.Filter = sFilter
        commondialog.InitialDirectory = sDefaultPath
        commondialog.Multiselect = MultiSelect
        commondialog.ShowReadOnly = False
        ''Show dialog box
        result = commondialog.ShowDialog(ownerForm)
        ' retSelPath is only set on success; on cancel it keeps the caller's value.
        If result = DialogResult.Cancel Then
            bReturn = False
        Else
            ''Get return path
            iPos = InStrRev(commondialog.FileName, System.IO.Path.DirectorySeparatorChar)
            retSelPath = Left(commondialog.FileName, iPos - 1)
            If Right(retSelPath, 1) = ":" Then
                retSelPath = retSelPath & "\"
            End If
            ''Capture file name(s)
            retSelFileNames = commondialog.SafeFileNames
            retSelFileCount = commondialog.SafeFileNames.Length
            ''Sort array of file names
            Array.Sort(retSelFileNames)
            bReturn = True
        End If
        commondialog.Dispose()
        CmDlgDLL_ShowOpen = bReturn
    End Function
    Public Function CmDlgDLL_ShowOpenEx_SingleFile(ByRef sFileTypeArray() As String, ByRef sFilePatternArray() As String, ByVal ownerForm As System.Windows.Forms.Form, ByVal sDefaultPath As String) As String
        'function to display the windows common dialog open,
        'returns a string with the full pathname of the file selected
        'NOTE: 
        '   for a filter like "Word Files (*.doc)|*.doc|Excel Files (*.xlsx)|*.xlsx|All (*.*)|*.*"
        '       sFileType = Word Files, Excel Files, All
        '       sFilePattern = "*.doc", "*.xlsx", "*.*"
        '  if sFilePattern = "*.jpg; *.png; *.bmp" then it can show all files with extensions in ( jpg, png, bmp )!
        '-----------------------------------------------------------------
        Dim result As DialogResult
        Dim commonDialog As OpenFileDialog = New OpenFileDialog
        Dim sFilter As String
        Dim sReturn As String
        '
        Dim i As Integer, iPos As Integer
        '
        ''Set file filter and open the dialog box
        sFilter = ""
        ' Both arrays are ByRef and the names are rewritten in place, e.g. "JPEG (*.jpeg)" with
        ' "*.jpg" becomes "JPEG (*.jpg)". Text from "(" on is dropped first, so repeated calls on
        ' the same array give the same label. sFilePatternArray must be at least as long as
        ' sFileTypeArray, and an empty name skips its pattern.
        For i = 0 To sFileTypeArray.Length - 1
            If sFileTypeArray(i) <> "" Then
                ''To prevent user aadding (*.png) for sFileType, so triming from "("
                iPos = InStr(sFileTypeArray(i), "(")
                If iPos > 0 Then
                    ''Get the string on left side of "("
                    sFileTypeArray(i) = Left(sFileTypeArray(i), iPos - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                ''Adding type name with "(*.*)
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                ''Pattern filter as: "jpg Files (*.jpg)|*.jpg|..."
                sFilter = sFilter & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next
        ' Each pair adds a trailing "|". The last one must go because the Filter setter rejects a
        ' string whose "|" pieces don't come in name/pattern pairs. If every name is empty the
        ' filter stays "" and no filter is applied.
        If Right(sFilter, 1) = "|" Then
            sFilter = Left(sFilter, Len(sFilter) - 1)
        End If
        commonDialog.AddExtension = True
        commonDialog.CheckFileExists = True
        commonDialog.CheckPathExists = True
        commonDialog.FilterIndex = 0
        commonDialog.Filter = sFilter
        commonDialog.InitialDirectory = sDefaultPath
        commonDialog.Multiselect = False
        commonDialog.ShowReadOnly = False
        '
        ''Show the dialog box
        result = commonDialog.ShowDialog(ownerForm)
        sReturn = ""
        If result <> DialogResult.Cancel Then
            ''Capture file name(s)
            sReturn = commonDialog.FileName
        End If
        commonDialog.Dispose()
        commonDialog = Nothing
        CmDlgDLL_ShowOpenEx_SingleFile = sReturn
    End Function
    Public Function CmDlgDLL_ShowOpenEx(ByRef sFileTypeArray() As String, ByRef sFilePatternArray() As String, ByVal ownerForm As System.Windows.Forms.Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean
        ''Function to display the windows open dialog with multiple types
        ''Support selecting multiple files
        ''---------------------------------------------------------------------------------
        ''Note:  for a filter like "Word Files (*.doc)|*.doc|Excel Files (*.xlsx)|*.xlsx|All (*.*)|*.*"
        ''    sFileType = Word Files, Excel Files, All
        ''    sFilePattern = "*.doc", "*.xlsx", "*.*"
        ''if sFilePattern = "*.* then it can show all files!
        '-----------------------------------------------------------------
        Dim result As DialogResult
        Dim commondialog As OpenFileDialog = New OpenFileDialog
        Dim sFilter As String
        Dim i As Integer
        Dim iPos As Integer
        Dim bReturn As Boolean
        ''Set retrieve array index
        ReDim retSelFileNames(0)
        retSelFileCount = 0
        ''Set file filter and open the dialog box
        sFilter = ""
        ' Same in-place rewrite of the ByRef name array as in CmDlgDLL_ShowOpenEx_SingleFile; the
        ' pattern array must be at least as long.
        For i = 0 To sFileTypeArray.Length - 1
            If sFileTypeArray(i) <> "" Then
                ''To prevent user adding (*.png) for sFileType, so triming from "("
                iPos = InStr(sFileTypeArray(i), "(")
                If iPos > 0 Then
                    ''Get the string on left side of "("
                    sFileTypeArray(i) = Left(sFileTypeArray(i), iPos - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                ''Adding type name with "(*.*)
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                ''Pattern filter as: "jpg Files (*.jpg)|*.jpg|..."
                sFilter = sFilter & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next
        If Right(sFilter, 1) = "|" Then
            sFilter = Left(sFilter, Len(sFilter) - 1)
        End If
        commondialog.AddExtension = True
        commondialog.CheckFileExists = True
        commondialog.CheckPathExists = True
        commondialog.FilterIndex = 0
        commondialog.Filter = sFilter
        commondialog.InitialDirectory = sDefaultPath
        commondialog.Multiselect = MultiSelect
        commondialog.ShowReadOnly = False

        ''Show dialog box
        result = commondialog.ShowDialog(ownerForm)
        bReturn = False
        If result <> DialogResult.Cancel Then
            ''Get return path
            iPos = InStrRev(commondialog.FileName, "\")
            retSelPath = Left(commondialog.FileName, iPos - 1)
            If Right(retSelPath, 1) = ":" Then
                ''Means drive root only, such as: C:
                retSelPath = retSelPath & "\"
            End If
            ''Capture file name(s)
            retSelFileNames = commondialog.SafeFileNames
            retSelFileCount = commondialog.SafeFileNames.Length
            ''Sort array of file names
            Array.Sort(retSelFileNames)
            '
            bReturn = True
        End If
        commondialog.Dispose()
        CmDlgDLL_ShowOpenEx = bReturn
    End Function
    Public Function CmDlgDLL_ShowOpenFolder(ByVal ownerForm As System.Windows.Forms.Form, ByVal titleText As String, Optional ByVal selectedPath As String = "") As String
        ''Function to display a natvie Windows Common standard Folder Dialog
        '' it support browsing an named folder
        ''Note: like this calling:
        ''       Dim selPath As String
        ''       selPath = modCmDlgDLL.CmDlgDLL_ShowOpenFolder(Me, "Select a Source folder...", CurrentPath)
        '------------------------------------------------------------------
        Dim result As DialogResult
        Dim activeFolderDlg As FolderBrowserDialog
        Dim bReturn As String
        '
        activeFolderDlg = New FolderBrowserDialog
        activeFolderDlg.ShowNewFolderButton = True
        activeFolderDlg.Description = titleText
        activeFolderDlg.SelectedPath = selectedPath
        result = activeFolderDlg.ShowDialog(ownerForm)
        ' "" means cancelled. With selectedPath left as "" the dialog opens at its root folder.
        bReturn = ""
        If result <> DialogResult.Cancel Then
            bReturn = activeFolderDlg.SelectedPath
        End If
        activeFolderDlg.Dispose()
        CmDlgDLL_ShowOpenFolder = bReturn
    End Function
    Public Function CmDlgDLL_ShowSave(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As System.Windows.Forms.Form, ByVal sDefaultPath As String, ByVal sDefaultFileName As String, ByVal showOverwritePrompt As Boolean) As String
        ''Show the save dialog box
        ''---------------------------------------------------
        Dim result As DialogResult
        Dim commonDialog As SaveFileDialog = New SaveFileDialog
        Dim sFilter As String
        Dim sReturn As String
        '
        ''To allow the filter like "(*.jpg,*.png ; *.tif; *.bmp)|*.jpg,*.png;*.tif;*.bmp" ("|" symbol at last)
        ''It is good in Vista, but failed on Windows 95/98/Nt_3.51/Nt_4
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        ''Set file filter and open the dialog box
        sFilter = sFileType & "|" & sFilePattern
        commonDialog.AddExtension = True
        ' There is no CheckFileExists here, since a save target is usually a new file.
        commonDialog.CheckPathExists = True
        commonDialog.FilterIndex = 0
        ' With False, picking an existing file returns it without a warning, and the caller will
        ' overwrite it.
        commonDialog.OverwritePrompt = showOverwritePrompt
        ' Preset before showing so the dialog suggests this name.
        commonDialog.FileName = sDefaultFileName
        commonDialog.Filter = sFilter
        commonDialog.InitialDirectory = sDefaultPath
        ''Show dialog box
        result = commonDialog.ShowDialog(ownerForm)
        sReturn = ""
        If result <> DialogResult.Cancel Then
            ''Capture file name(s)
            sReturn = commonDialog.FileName
        End If
        commonDialog.Dispose()
        commonDialog = Nothing
        CmDlgDLL_ShowSave = sReturn
    End Function

End Module
