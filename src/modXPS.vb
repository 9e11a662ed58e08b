' Reads XPS documents through WPF and writes new ones. On the read side it counts pages or renders
' one page to a GDI+ bitmap. On the write side it builds the package as loose files in a working
' folder and zips that folder at the end. Writing runs in order: XPSwrite_BuildFolders lays out
' folders and fixed parts, the AddRes functions copy resources in and return package URIs,
' XPSwrite_BeginPage opens a page stream, the AddPageObject functions append markup,
' XPSwrite_EndPage saves the page and its relationships, and XPSwrite_CloseFile lists the pages
' and packs the folder. The current page's image and font lists are module-level state, reset by
' BeginPage, filled as objects are added and read by EndPage, so only one page can be under
' construction at a time. Positions and sizes are taken in inches and written multiplied by 96,
' the XPS unit being 1/96 inch.
Imports System.Drawing.Imaging
Imports System.Drawing.Imaging.ImageFormat
Imports System.IO
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Documents
Imports System.Windows.Xps

Module modXPS

	''' <summary>
	''' Opens the file read-only and reads the page total from the sequence's paginator.
	''' ComputePageCount runs before PageCount is read so the value is the final total. Both happen
	''' before End Using closes the package the paginator reads from.
	''' </summary>
	Public Function XPSfile_GetPageCount(ByVal xpsFileName As String) As Integer

		Dim fixedDocumentSeq As FixedDocumentSequence
		Dim docPaginator As DocumentPaginator
		Dim pgCount As Integer

		Using xpsDoc = New XpsDocument(xpsFileName, FileAccess.Read)
			fixedDocumentSeq = xpsDoc.GetFixedDocumentSequence()

		docPaginator = fixedDocumentSeq.DocumentPaginator
		docPaginator.ComputePageCount()
		pgCount = docPaginator.PageCount
		End Using

		' Return the result
		XPSfile_GetPageCount = pgCount

	End Function

	''' <summary>
	''' Renders page xpsPageIdx, zero-based as DocumentPaginator.GetPage takes it, at outResolution
	''' dots per inch. Returns True with retImage set, or False with retImage Nothing when
	''' rendering, encoding or decoding fails. Errors while opening the file or fetching the page
	''' are outside the inner Try and reach the caller.
	''' </summary>
	Public Function XPSfile_GetPageAsBitmap(ByVal xpsFileName As String,
											ByVal xpsPageIdx As Integer,
											ByVal outResolution As Integer,
											ByRef retImage As System.Drawing.Bitmap) As Boolean
		''2019.04.18

		retImage = Nothing

		Dim fixedDocumentSeq As FixedDocumentSequence
		Dim docPaginator As DocumentPaginator
		Dim pgContent As DocumentPage
		Dim visual As System.Windows.Media.Visual
		Dim pageCapture As FrameworkElement
		Dim scaleFactor As Double
		Dim sourceBitmap As RenderTargetBitmap
		Dim pngEncoder As PngBitmapEncoder
		Dim pageBitmap As MemoryStream

		Using xpsDoc = New XpsDocument(xpsFileName, FileAccess.Read)
			fixedDocumentSeq = xpsDoc.GetFixedDocumentSequence()

		Try

		Catch ex As Exception

		End Try
		docPaginator = fixedDocumentSeq.DocumentPaginator
		pgContent = docPaginator.GetPage(xpsPageIdx)
		visual = pgContent.Visual
		' DirectCast needs the page visual to be a FrameworkElement, whose ActualWidth and
		' ActualHeight give the page size in 1/96-inch units.
		pageCapture = DirectCast(visual, FrameworkElement)

		' Save image to a memory stream
		scaleFactor = outResolution / 96.0
		' Pixel size is page size times outResolution/96, so at 300 dpi an 816 by 1056 page (8.5
		' by 11 inches) becomes 2550 by 3300 pixels, with CInt rounding fractions. Giving
		' outResolution as the bitmap DPI makes the rendered content fill that larger bitmap.
		' Pbgra32 is the pixel format RenderTargetBitmap accepts.
		sourceBitmap = New RenderTargetBitmap(CInt(pageCapture.ActualWidth * scaleFactor), CInt(pageCapture.ActualHeight * scaleFactor), outResolution, outResolution, PixelFormats.Pbgra32)
		pngEncoder = New PngBitmapEncoder
		pageBitmap = Nothing

		pageBitmap = New MemoryStream
		Try
			sourceBitmap.Render(pageCapture)
			pngEncoder.Frames.Add(BitmapFrame.Create(sourceBitmap))
			pngEncoder.Save(pageBitmap)
			' Rewound so the GDI+ Bitmap decodes the PNG from its first byte.
			pageBitmap.Position = 0
			' A Bitmap loaded from a stream needs that stream kept open for its lifetime, so the
			' decoded image is copied into a Bitmap that owns its pixels, and the stream can be
			' closed below. SetResolution carries the decoded DPI onto the copy.
			Using tmpImg As New System.Drawing.Bitmap(pageBitmap)
				retImage = New System.Drawing.Bitmap(tmpImg)
				retImage.SetResolution(tmpImg.HorizontalResolution, tmpImg.VerticalResolution)
			End Using
		Catch ex As Exception
		End Try
		End Using

		' Closed only after End Using; retImage no longer depends on it because it is an
		' independent copy.
		pageBitmap.Close()
		pageBitmap.Dispose()

		If IsNothing(retImage) Then Return False

		Return True

	End Function

	''' <summary>
	''' Same rendering path as XPSfile_GetPageAsBitmap, returning the result through a
	''' System.Drawing.Image parameter, so a change to the rendering usually belongs in both
	''' functions.
	''' </summary>
	Public Function XPSfile_GetPageAsImage(ByVal xpsFileName As String,
											ByVal xpsPageIdx As Integer,
											ByVal outResolution As Integer,
											ByRef retImage As System.Drawing.Image) As Boolean
		''2019.04.18

		retImage = Nothing

		Dim fixedDocumentSeq As FixedDocumentSequence
		Dim docPaginator As DocumentPaginator
		Dim pgContent As DocumentPage
		Dim visual As System.Windows.Media.Visual
		Dim pageCapture As FrameworkElement
		Dim scaleFactor As Double
		Dim sourceBitmap As RenderTargetBitmap
		Dim pngEncoder As PngBitmapEncoder
		Dim pageBitmap As MemoryStream

		Using xpsDoc = New XpsDocument(xpsFileName, FileAccess.Read)
			fixedDocumentSeq = xpsDoc.GetFixedDocumentSequence()

		Try

		Catch ex As Exception

		End Try
		docPaginator = fixedDocumentSeq.DocumentPaginator
		pgContent = docPaginator.GetPage(xpsPageIdx)
		visual = pgContent.Visual
		pageCapture = DirectCast(visual, FrameworkElement)

		' Save image to a memory stream
		scaleFactor = outResolution / 96.0
		sourceBitmap = New RenderTargetBitmap(CInt(pageCapture.ActualWidth * scaleFactor), CInt(pageCapture.ActualHeight * scaleFactor), outResolution, outResolution, PixelFormats.Pbgra32)
		pngEncoder = New PngBitmapEncoder
		pageBitmap = Nothing

		pageBitmap = New MemoryStream
		Try
			sourceBitmap.Render(pageCapture)
			pngEncoder.Frames.Add(BitmapFrame.Create(sourceBitmap))
			pngEncoder.Save(pageBitmap)
			pageBitmap.Position = 0
			Using tmpImg As New System.Drawing.Bitmap(pageBitmap)
				' The copy is finished in a local and assigned last, so retImage is set only once
				' SetResolution has succeeded.
				Dim copyImg As New System.Drawing.Bitmap(tmpImg)
				copyImg.SetResolution(tmpImg.HorizontalResolution, tmpImg.VerticalResolution)
				retImage = copyImg
			End Using
		Catch ex As Exception
		End Try
		End Using

		pageBitmap.Close()
		pageBitmap.Dispose()

		If IsNothing(retImage) Then Return False

		Return True

	End Function

	''' <summary>
	''' Creates the folder tree an XPS package needs under xpsRootFolder, adding a trailing
	''' backslash when missing. It then writes FixedDocSeq.fdseq, optionally [Content_Types].xml,
	''' and _rels\.rels. It returns False at the first folder that cannot be created, before any
	''' file is written; file write errors are not caught and reach the caller.
	''' </summary>
	Public Function XPSwrite_BuildFolders(ByVal xpsRootFolder As String,
										ByVal doContentTypes As Boolean) As Boolean
		'2019.04.18

		If Right(xpsRootFolder, 1) <> "\" Then xpsRootFolder = xpsRootFolder & "\"

		Dim outBool As Boolean
		Dim outStr As String

		'create folder structure for XPS doc
		outBool = modFileAPI.Dir_Create(xpsRootFolder)

		'create root folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder)
		If (outBool = False) Then Return False

		'create _rels folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "_rels")
		If (outBool = False) Then Return False

		'create docProps folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "docProps")
		If (outBool = False) Then Return False

		'create Documents folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Documents")
		If (outBool = False) Then Return False

		'create Documents\1 folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Documents\1")
		If (outBool = False) Then Return False

		'create Documents\1\_rels folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Documents\1\_rels")
		If (outBool = False) Then Return False

		'create Documents\1\Pages folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Documents\1\Pages")
		If (outBool = False) Then Return False

		'create Documents\1\Pages\_rels folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Documents\1\Pages\_rels")
		If (outBool = False) Then Return False

		'create Resources folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Resources")
		If (outBool = False) Then Return False

		'create Resources\Images folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Resources\Images")
		If (outBool = False) Then Return False

		'create Resources\Fonts folder
		outBool = modFileAPI.Dir_Create(xpsRootFolder & "Resources\Fonts")
		If (outBool = False) Then Return False

		'create FixedDocSeq.fdseq file
		outStr = ""
		' These three characters become the UTF-8 byte order mark when XPSwrite_StringToByteArray
		' encodes the text.
		outStr = outStr & Chr(239) & Chr(187) & Chr(191)
		outStr = outStr & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
		outStr = outStr & "<FixedDocumentSequence xmlns=""http://schemas.microsoft.com/xps/2005/06"">" & vbLf
		' This path must match where XPSwrite_CloseFile writes FixedDoc.fdoc; the sequence names a
		' single document, so every page lives under Documents/1.
		outStr = outStr & "<DocumentReference Source=""Documents/1/FixedDoc.fdoc""/>" & vbLf
		outStr = outStr & "</FixedDocumentSequence>" & vbLf
		' outByte and strLen are overwritten by every XPSwrite_StringToByteArray call, so one
		' buffer serves all three files.
		Dim outByte(0) As Byte
		Dim strLen As Int32
		XPSwrite_StringToByteArray(outStr, outByte, strLen)
		File.WriteAllBytes(xpsRootFolder & "FixedDocSeq.fdseq", outByte)

		If (doContentTypes) Then
			'create [Content_Types].xml file
			outStr = ""
			outStr = outStr & Chr(239) & Chr(187) & Chr(191)
			outStr = outStr & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
			outStr = outStr & "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" & vbLf
			' The extension-to-type pairs listed here are the same ones Packaging_AddFileToZip
			' assigns part by part.
			outStr = outStr & "<Default ContentType=""image/png"" Extension=""png""/>" & vbLf
			outStr = outStr & "<Default ContentType=""image/jpeg"" Extension=""jpe""/>" & vbLf
			outStr = outStr & "<Default ContentType=""image/jpeg"" Extension=""jpeg""/>" & vbLf
			outStr = outStr & "<Default ContentType=""image/jpeg"" Extension=""jpg""/>" & vbLf
			outStr = outStr & "<Default ContentType=""image/tiff"" Extension=""tif""/>" & vbLf
			outStr = outStr & "<Default ContentType=""image/tiff"" Extension=""tiff""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/xml"" Extension=""xml""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.openxmlformats-package.relationships+xml"" Extension=""rels""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.xps-fixeddocumentsequence+xml"" Extension=""fdseq""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.xps-fixedpage+xml"" Extension=""fpage""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.xps-documentstructure+xml"" Extension=""struct""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.xps-storyfragments+xml"" Extension=""frag""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.xps-fixeddocument+xml"" Extension=""fdoc""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/vnd.ms-package.obfuscated-opentype"" Extension=""odttf""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/x-font-truetype"" Extension=""ttf""/>" & vbLf
			outStr = outStr & "<Default ContentType=""application/x-font-opentype"" Extension=""otf""/>" & vbLf
			outStr = outStr & "</Types>" & vbLf
			XPSwrite_StringToByteArray(outStr, outByte, strLen)
			File.WriteAllBytes(xpsRootFolder & "[Content_Types].xml", outByte)
		End If

		'create _rels\.rels file
		outStr = ""
		outStr = outStr & Chr(239) & Chr(187) & Chr(191)
		outStr = outStr & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
		outStr = outStr & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & vbCrLf
		' The root relationship rId1 is what leads a reader from the package to the fixed document
		' sequence.
		outStr = outStr & "<Relationship Target=""FixedDocSeq.fdseq"" Type=""http://schemas.microsoft.com/xps/2005/06/fixedrepresentation"" Id=""rId1""/>" & vbCrLf
		outStr = outStr & "</Relationships>" & vbCrLf
		XPSwrite_StringToByteArray(outStr, outByte, strLen)
		File.WriteAllBytes(xpsRootFolder & "_rels\.rels", outByte)

		' Return the result
		XPSwrite_BuildFolders = outBool

	End Function

	''' <summary>
	''' Copies an image into Resources\Images and returns its package URI with forward slashes and a
	''' leading slash, such as /Resources/Images/photo.jpg, for XPSwrite_AddPageObject_Image. PNG,
	''' JPEG and TIFF files are copied unchanged; GIF, BMP, WMF, EMF, J2K and JP2 are decoded and
	''' saved as PNG. An empty string comes back for any other extension, when the target exists and
	''' replaceExisting is False, or when copying or converting fails.
	''' </summary>
	Public Function XPSwrite_AddRes_ImageFile(ByVal xpsRoot As String,
											ByVal imgFileName As String,
											ByVal replaceExisting As Boolean) As String
		'2019.04.18

		Dim fileExtFromFileName As String = UCase(Path.GetExtension(imgFileName))
		fileExtFromFileName = Replace(fileExtFromFileName, ".", "")

		Dim retStr As String = ""

		If (Right(xpsRoot, 1) <> "\") Then xpsRoot = xpsRoot & "\"

		Select Case fileExtFromFileName
			Case "PNG", "JPG", "JPEG", "TIF", "TIFF"
				Dim fileName As String = Path.GetFileName(imgFileName)

				Try

					If modFileAPI.FileAPI_FileExists(xpsRoot & "Resources\Images\" & fileName) = True Then
						If replaceExisting Then
							modFileAPI.File_Delete(xpsRoot & "Resources\Images\" & fileName)
						Else
							Return ""
						End If
					End If

					' Overwrite is False because any existing copy was deleted just above; a copy
					' that fails lands in the Catch and leaves retStr empty.
					File.Copy(imgFileName, xpsRoot & "Resources\Images\" & fileName, False)
					retStr = "Resources\Images\" & fileName

				Catch ex As Exception
					'failed to save the file
				End Try

			Case "GIF", "BMP", "WMF", "EMF", "J2K", "JP2"
				'load the image, then save it as png
				Dim imgObj As Bitmap = Nothing
				' Example: C:\in\chart.gif is stored as Resources\Images\chart.PNG;
				' Packaging_AddFileToZip upper-cases extensions, so the .PNG name still gets the
				' image/png type.
				Dim newFileName As String = Path.GetFileNameWithoutExtension(imgFileName) & ".PNG"

				Try

					If modFileAPI.FileAPI_FileExists(xpsRoot & "Resources\Images\" & newFileName) = True Then
						If replaceExisting Then
							modFileAPI.File_Delete(xpsRoot & "Resources\Images\" & newFileName)
						Else
							Return ""
						End If
					End If

					' If GDI+ cannot decode the source, the exception lands in the Catch and the
					' function returns an empty string.
					imgObj = New Bitmap(imgFileName)
					imgObj.Save(xpsRoot & "Resources\Images\" & newFileName, Png)
					' Disposing releases the hold GDI+ keeps on the source file while the Bitmap
					' exists.
					imgObj.Dispose()
					retStr = "Resources\Images\" & newFileName

				Catch ex As Exception

				End Try

			Case Else
				'unknown file type

		End Select

		' The leading slash makes the URI start at the package root; a failure stays an empty
		' string, which callers test for.
		If retStr <> "" Then retStr = "\" & retStr

		retStr = Replace(retStr, "\", "/")

		Return retStr

	End Function

	Public Function XPSwrite_AddRes_FontFile(ByVal xpsRoot As String,
										ByVal fontFileName As String,
										ByVal replaceExisting As Boolean,
										Optional ByVal obfuscateFont As Boolean = True
										) As String
		'2019.04.18

		Dim fileName As String = Path.GetFileName(fontFileName)

		If (Right(xpsRoot, 1) <> "\") Then xpsRoot = xpsRoot & "\"

		Dim retStr As String = ""

		Try

			If modFileAPI.FileAPI_FileExists(xpsRoot & "Resources\Fonts\" & fileName) = True Then
				If replaceExisting Then
					modFileAPI.File_Delete(xpsRoot & "Resources\Fonts\" & fileName)
				Else
					Return ""
				End If
			End If

			If (obfuscateFont = True) Then
				'font is obfuscated to its GUID

				Dim fontNewGuid As System.Guid
				fontNewGuid = Guid.NewGuid
				' The Font Guid is used to obfuscate the file on the XPS file.
				Dim guidArr(0) As Byte
				guidArr = fontNewGuid.ToByteArray
				fileName = fontNewGuid.ToString & ".ODTTF"

				Dim idxA As Int32
				Dim idxB As Int32
				fileName = ""
				' The loops lay out the GUID bytes as its standard string form does: the first
				' three groups from ToByteArray come out in reverse byte order and the last two in
				' order. This gives the hex digits of Guid.ToString in uppercase, so the file name
				' spells out the key that masks the font.
				For idxA = 3 To 0 Step -1
					fileName = fileName & Right("00" & Hex(guidArr(idxA)), 2)
				Next
				fileName = fileName & "-"
				For idxA = 5 To 4 Step -1
					fileName = fileName & Right("00" & Hex(guidArr(idxA)), 2)
				Next
				fileName = fileName & "-"
				For idxA = 7 To 6 Step -1
					fileName = fileName & Right("00" & Hex(guidArr(idxA)), 2)
				Next
				fileName = fileName & "-"
				For idxA = 8 To 9 Step 1
					fileName = fileName & Right("00" & Hex(guidArr(idxA)), 2)
				Next
				fileName = fileName & "-"
				For idxA = 10 To 15 Step 1
					fileName = fileName & Right("00" & Hex(guidArr(idxA)), 2)
				Next
				fileName = fileName & ".ODTTF"

				'This does the following to obfuscate the file on the XPS file:
				'   1.) Open the file
				'   2.) Read the first 32 bytes XOR with the Font Guid
				'   3.) Save the file.

				Dim fontStream As FileStream = Nothing

				' FileShare.ReadWrite lets a font that another process has open still be read; the
				' whole file is read into memory by one Read call.
				fontStream = New FileStream(fontFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

				Dim fontBytes(0) As Byte
				fontBytes = New Byte((fontStream.Length - 1)) {}
				fontStream.Position = 0
				fontStream.Read(fontBytes, 0, fontBytes.Length)
				fontStream.Close()
				fontStream.Dispose()

				' Prepare to obfuscate and write out the font file
				' We are replacing the first 32 bytes with the XOR'ed chars

				Dim outStream As New FileStream(xpsRoot & "Resources\Fonts\" & fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
				' The plain bytes are written first and the first 32 are then masked in place, so
				' everything after byte 31 is identical to the source.
				outStream.Position = 0
				outStream.Write(fontBytes, 0, fontBytes.Length)

				Dim xorResult As Int32
				' idxMap chooses the GUID byte for each position: byte n of each 16-byte block is
				' XORed with guidArr(idxMap(n)). The outer loop runs twice, so positions 0-15 and
				' 16-31 use the same key order.
				Dim idxMap(15) As Int32
				idxMap(0) = 15
				idxMap(1) = 14
				idxMap(2) = 13
				idxMap(3) = 12
				idxMap(4) = 11
				idxMap(5) = 10
				idxMap(6) = 9
				idxMap(7) = 8
				idxMap(8) = 6
				idxMap(9) = 7
				idxMap(10) = 4
				idxMap(11) = 5
				idxMap(12) = 0
				idxMap(13) = 1
				idxMap(14) = 2
				idxMap(15) = 3

				Dim x As Int64 = 0
				For idxA = 0 To 1
					For idxB = 0 To 15
						' Each byte is read back, XORed and written over itself; Position is set
						' again before the write because ReadByte advanced it. x runs from 0 to 31
						' across both passes.
						outStream.Position = x
						xorResult = outStream.ReadByte

						' XOR the byte read from the font file with GUID idx
						xorResult = xorResult Xor guidArr(idxMap(idxB))

						' Write the obfuscated byte to the new font file
						outStream.Position = x
						outStream.WriteByte(xorResult)

						x = x + 1
					Next idxB
				Next idxA

				outStream.Flush()
				outStream.Close()
				outStream.Dispose()
				outStream = Nothing

			Else
				'font is copied to the destination as-is
				File.Copy(fontFileName, xpsRoot & "Resources\Fonts\" & fileName, False)
			End If

			retStr = "Resources\Fonts\" & fileName

		Catch ex As Exception
			' Any failure while reading, writing or copying returns an empty string rather than
			' throwing.
			retStr = ""
		End Try

		If retStr <> "" Then retStr = "\" & retStr

		retStr = Replace(retStr, "\", "/")

		' Return the result
		XPSwrite_AddRes_FontFile = retStr

	End Function

	''' <summary>
	''' Starts a page by clearing the per-page image and font counts and returning a memory stream
	''' that already holds the opening FixedPage tag. The caller appends objects to this stream and
	''' passes it to XPSwrite_EndPage. Inches become 1/96-inch units rounded by CInt, so an 8.5 by
	''' 11 inch page is written as Width="816" Height="1056".
	''' </summary>
	Public Function XPSwrite_BeginPage(ByVal pgWidthInches As Double,
									ByVal pgHeightInches As Double) As MemoryStream
		'2019.04.20

		XPSwrite_CurrPageImageCount = 0
		XPSwrite_CurrPageFontCount = 0

		Dim pageWidth As Int32 = CInt(pgWidthInches * 96)
		Dim pageHeight As Int32 = CInt(pgHeightInches * 96)

		Dim pgStream As New MemoryStream

		Dim pgStr As String = ""
		pgStr = pgStr & "<FixedPage Width=""" & pageWidth & """ Height=""" & pageHeight & """ xmlns=""http://schemas.microsoft.com/xps/2005/06"" xml:lang=""und"">" & vbLf
		Dim pgByte(0) As Byte
		Dim strLen As Int32
		XPSwrite_StringToByteArray(pgStr, pgByte, strLen)
		pgStream.Write(pgByte, 0, strLen)

		' Return the result
		XPSwrite_BeginPage = pgStream

	End Function

	''' <summary>
	''' Closes the page markup and writes Documents\1\Pages\&lt;pgNumber&gt;.fpage. It also writes a
	''' matching .rels part under Pages\_rels listing every font and image the page registered.
	''' Returns False for a missing or empty stream, for an existing page when replaceExisting is
	''' False, or when writing the page fails; in those cases no relationships file is written.
	''' </summary>
	Public Function XPSwrite_EndPage(ByVal xpsRoot As String,
									ByVal pgStream As Stream,
									ByVal pgNumber As String,
									ByVal replaceExisting As Boolean) As Boolean
		''2019.04.20
		''pgNumber should be "000" thru "999"

		If IsNothing(pgStream) Then Return False

		Dim strLen As Int64 = pgStream.Length
		' An empty stream never received the FixedPage start tag from XPSwrite_BeginPage, so
		' closing it would not form a page.
		If strLen = 0 Then Return False

		Dim pgStr As String = ""
		pgStr = pgStr & "</FixedPage>" & vbLf
		Dim pgByte(0) As Byte
		Dim strLen2 As Int32
		XPSwrite_StringToByteArray(pgStr, pgByte, strLen2)
		' Written at the current position, which after the page's appends is the end of the
		' stream.
		pgStream.Write(pgByte, 0, strLen2)

		Dim outFileName As String
		' Length is read again so the byte copy below includes the closing tag.
		strLen = pgStream.Length
		If Right(xpsRoot, 1) <> "\" Then xpsRoot = xpsRoot & "\"

		'******** create the fpage file ********

		outFileName = xpsRoot & "Documents\1\Pages\" & pgNumber & ".fpage"
		If (FileAPI_FileExists(outFileName) = True) Then
			If (replaceExisting = True) Then
				File_Delete(outFileName)
			Else
				Return False
			End If
		End If

		' The stream is rewound first because the writes left Position at its end.
		Dim pgBytes(strLen - 1) As Byte
		pgStream.Position = 0
		pgStream.Read(pgBytes, 0, pgBytes.Length)
		Dim success As Boolean = False
		Try
			File.WriteAllBytes(outFileName, pgBytes)
		Catch ex As Exception
			Return False
		End Try

		'******** create the fpage.rels file ********
		pgStr = ""
		pgByte = New Byte(0) {}
		pgStr = pgStr & "<?xml version=""1.0"" encoding=""utf-8"" standalone=""yes""?>" & vbCrLf
		pgStr = pgStr & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & vbCrLf
		For i As Int32 = 0 To XPSwrite_CurrPageFontCount - 1
			' Targets are "../../.." plus the resource URI, climbing from Documents/1/Pages to the
			' package root, so /Resources/Fonts/A.ODTTF becomes ../../../Resources/Fonts/A.ODTTF.
			' The f and i prefixes keep font and image Ids distinct within the part.
			pgStr = pgStr & "<Relationship Target=""../../.." & XPSwrite_CurrPageFonts(i) & """ Type=""http://schemas.microsoft.com/xps/2005/06/required-resource"" Id=""f" & i & """/>" & vbCrLf
		Next
		For i As Int32 = 0 To XPSwrite_CurrPageImageCount - 1
			pgStr = pgStr & "<Relationship Target=""../../.." & XPSwrite_CurrPageImages(i) & """ Type=""http://schemas.microsoft.com/xps/2005/06/required-resource"" Id=""i" & i & """/>" & vbCrLf
		Next
		pgStr = pgStr & "</Relationships>" & vbCrLf
		XPSwrite_StringToByteArray(pgStr, pgByte, strLen2)
		' WriteAllBytes replaces any existing .rels; replaceExisting was already applied to the
		' page file.
		File.WriteAllBytes(xpsRoot & "Documents\1\Pages\_rels\" & pgNumber & ".fpage.rels", pgByte)

		' Return the result
		XPSwrite_EndPage = True

	End Function

	''' <summary>
	''' Registers the image for the page's relationships, reads its pixel size and DPI to get its
	''' natural size in inches, and appends a rectangle Path filled with an ImageBrush that
	''' stretches the image into the requested box. Returns False without writing when no file
	''' exists at xpsRoot plus imageURI.
	''' </summary>
	Public Function XPSwrite_AddPageObject_Image(ByVal xpsRoot As String,
											ByVal pgStream As Stream,
											ByVal imageURI As String,
											ByVal posXinches As Double,
											ByVal posYinches As Double,
											ByVal imgDrawWidthInches As Double,
											ByVal imgDrawHeightInches As Double,
											ByVal helpText As String) As Boolean

		' Add the image file info to the header array
		If XPSwrite_CurrPageImages_Add(xpsRoot, imageURI) = False Then Return False

		Dim pg As String = ""

		' The URI from XPSwrite_AddRes_ImageFile is turned back into a file path under xpsRoot so
		' the image can be opened for its dimensions.
		Dim fullImageFile As String = xpsRoot & Replace(imageURI.ToString, "/", "\")
		Dim img As New Bitmap(fullImageFile)
		' Natural size is pixels over DPI: 300 by 150 pixels at 150 dpi is 2 by 1 inches.
		Dim imgWidthInches As Double = CDbl(img.Width / img.HorizontalResolution)
		Dim imgHeightInches As Double = CDbl(img.Height / img.VerticalResolution)
		img.Dispose()

		Dim scaleHorz As Double = (imgDrawWidthInches) / imgWidthInches
		Dim scaleVert As Double = (imgDrawHeightInches) / imgHeightInches
		If (scaleHorz = 0) Then scaleHorz = 1
		If (scaleVert = 0) Then scaleVert = 1

		' The image is drawn as a rectangular Path filled with an ImageBrush.
		' The Viewbox is the original image size at 96 dpi, the Viewport is the drawn size,
		' and the MatrixTransform moves the brush to the position of the rectangle.
		pg = pg & "<Path AutomationProperties.HelpText=""" & System.Security.SecurityElement.Escape(helpText) & """ Data=""M " & XPSwrite_NumStr(posXinches * 96) & "," & XPSwrite_NumStr(posYinches * 96) & " L " & XPSwrite_NumStr((posXinches + imgDrawWidthInches) * 96) & "," & XPSwrite_NumStr(posYinches * 96) & " L " & XPSwrite_NumStr((posXinches + imgDrawWidthInches) * 96) & "," & XPSwrite_NumStr((posYinches + imgDrawHeightInches) * 96) & " L " & XPSwrite_NumStr((posXinches * 96)) & "," & XPSwrite_NumStr((posYinches + imgDrawHeightInches) * 96) & " Z"">" & vbLf
		pg = pg & "<Path.Fill>" & vbLf
		' Example: that 2 by 1 inch image drawn 4 by 2 inches at (1, 1) gives Data M 96,96 L
		' 480,96 L 480,288 L 96,288 Z, Viewbox 0,0,192,96, Viewport 0,0,384,192 and a transform
		' offset of 96,96, scaling the image by 2 each way.
		pg = pg & "<ImageBrush Viewport=""0,0," & XPSwrite_NumStr(imgDrawWidthInches * 96) & "," & XPSwrite_NumStr(imgDrawHeightInches * 96) & """ ViewportUnits=""Absolute"" ViewboxUnits=""Absolute"" TileMode=""None"" Viewbox=""0,0," & XPSwrite_NumStr(imgWidthInches * 96) & "," & XPSwrite_NumStr(imgHeightInches * 96) & """ ImageSource=""" & imageURI & """>" & vbLf
		pg = pg & "<ImageBrush.Transform>" & vbLf
		pg = pg & "<MatrixTransform Matrix="" 1,0,0,1," & XPSwrite_NumStr(posXinches * 96) & "," & XPSwrite_NumStr(posYinches * 96) & """/>" & vbLf
		pg = pg & "</ImageBrush.Transform>"
		pg = pg & "</ImageBrush>" & vbLf
		pg = pg & "</Path.Fill>" & vbLf
		pg = pg & "</Path>" & vbLf

		Dim pgStr(0) As Byte
		' The literal 0 goes into the ByRef count parameter as a temporary, so the written length
		' is taken from pgStr.Length instead.
		XPSwrite_StringToByteArray(pg, pgStr, 0)
		pgStream.Write(pgStr, 0, pgStr.Length)

		' Return the result
		XPSwrite_AddPageObject_Image = True

	End Function

	''' <summary>
	''' Registers the font for the page's relationships and appends one Glyphs element for outText
	''' at the given position. Returns False without writing when the font file behind fontURI is
	''' missing. Bold and italic are requested as style simulations on the single font file.
	''' fontSize goes into FontRenderingEmSize without the inch conversion used for positions, so it
	''' is already in 1/96-inch page units.
	''' </summary>
	Public Function XPSwrite_AddPageObject_Text(ByVal xpsRoot As String,
												ByVal pgStream As Stream,
												ByVal outText As String,
												ByVal posXinches As Double,
												ByVal posYinches As Double,
												ByVal fontURI As String,
												ByVal fontSize As Double,
												ByVal fontBold As Boolean,
												ByVal fontItalic As Boolean,
												ByVal fontColor As System.Drawing.Color,
												ByVal txtRotation As Double
												) As Boolean

		' Add the font file info to the header array
		If XPSwrite_CurrPageFonts_Add(xpsRoot, fontURI) = False Then Return False

		Dim pg As String = ""

		Dim fontEmulation As String = ""
		If (fontBold = True) And (fontItalic = True) Then
			fontEmulation = " StyleSimulations=""BoldItalicSimulation"""
		ElseIf (fontBold = True) Then
			fontEmulation = " StyleSimulations=""BoldSimulation"""
		ElseIf (fontItalic = True) Then
			fontEmulation = " StyleSimulations=""ItalicSimulation"""
		Else
			fontEmulation = " StyleSimulations=""None"""
		End If

		' Color codes have the following constraints:
		' Alpha value comes first, such as #FF00FFC0
		' Where the 0 pct transparency color starts with FF at the beginning.
		Dim colorHex As String = XPSwrite_GetColorHexStr(fontColor)

		' SecurityElement.Escape replaces <, >, &, quotes and apostrophes with entities so the
		' text stays inside its attribute; OriginX of 1.5 inches is written as 144.
		pg = ""
		' OriginX and OriginY use the lower-left points.
		pg = pg & "<Glyphs UnicodeString=""" & System.Security.SecurityElement.Escape(outText) & """ OriginX=""" & XPSwrite_NumStr(posXinches * 96) & """ OriginY=""" & XPSwrite_NumStr(posYinches * 96) & """ FontRenderingEmSize=""" & XPSwrite_NumStr(fontSize) & """" & fontEmulation & " Fill=""" & colorHex & """ FontUri=""" & fontURI & """ > </Glyphs>" & vbLf

		Dim pgStr(0) As Byte
		XPSwrite_StringToByteArray(pg, pgStr, 0)
		pgStream.Write(pgStr, 0, pgStr.Length)
		XPSwrite_AddPageObject_Text = True

	End Function

	''' <summary>
	''' Appends a straight line from (X1, Y1) to (X2, Y2) as an open PathFigure with a single
	''' PolyLineSegment point. When lineWidthInches is zero or less no Stroke is written, so the
	''' Path carries its help text but draws nothing visible.
	''' </summary>
	Public Function XPSwrite_AddPageObject_Line(ByVal xpsRoot As String,
											ByVal pgStream As Stream,
											ByVal posX1inches As Double,
											ByVal posY1inches As Double,
											ByVal posX2inches As Double,
											ByVal posY2inches As Double,
											ByVal lineColor As System.Drawing.Color,
											ByVal lineWidthInches As Double,
											ByVal helpText As String) As Boolean

		' Color codes have the following constraints:
		' Alpha value comes first, such as #FF00FFC0
		' Where the 0 pct transparency color starts with FF at the beginning.
		Dim lineColorHex As String = XPSwrite_GetColorHexStr(lineColor)

		Dim pg As String = ""

		If (lineWidthInches > 0) Then
			' Thickness is converted like positions, so 0.01 inch becomes 0.96.
			pg = pg & "<Path Stroke=""" & lineColorHex & """ StrokeThickness=""" & XPSwrite_NumStr(lineWidthInches * 96) & """ AutomationProperties.HelpText=""" & System.Security.SecurityElement.Escape(helpText) & """ >" & vbLf
		Else
			pg = pg & "<Path  AutomationProperties.HelpText=""" & System.Security.SecurityElement.Escape(helpText) & """ >" & vbLf
		End If
		pg = pg & "<Path.Data>" & vbLf

		pg = pg & "<PathGeometry>" & vbLf
		pg = pg & "<PathFigure StartPoint=""" & XPSwrite_NumStr(posX1inches * 96) & "," & XPSwrite_NumStr(posY1inches * 96) & """ IsClosed=""false"">" & vbLf
		pg = pg & "<PolyLineSegment Points=""" & XPSwrite_NumStr(posX2inches * 96) & "," & XPSwrite_NumStr(posY2inches * 96) & """ />"
		pg = pg & "</PathFigure>" & vbLf
		pg = pg & "</PathGeometry>" & vbLf

		pg = pg & "</Path.Data>" & vbLf
		pg = pg & "</Path>" & vbLf

		Dim pgStr(0) As Byte
		XPSwrite_StringToByteArray(pg, pgStr, 0)
		pgStream.Write(pgStr, 0, pgStr.Length)
		XPSwrite_AddPageObject_Line = True

	End Function

	''' <summary>
	''' Appends a rectangle with corners (X1, Y1) and (X2, Y2) as a closed four-point figure filled
	''' with fillColor, outlined with lineColor when lineWidthInches is above zero. The other
	''' corners follow as (X2, Y1), (X2, Y2), (X1, Y2), so the two given corners may be in any
	''' order.
	''' </summary>
	Public Function XPSwrite_AddPageObject_Rect(ByVal xpsRoot As String,
											ByVal pgStream As Stream,
											ByVal posX1inches As Double,
											ByVal posY1inches As Double,
											ByVal posX2inches As Double,
											ByVal posY2inches As Double,
											ByVal fillColor As System.Drawing.Color,
											ByVal lineColor As System.Drawing.Color,
											ByVal lineWidthInches As Double,
											ByVal helpText As String
											) As Boolean

		' Color codes have the following constraints:
		' Alpha value comes first, such as #FF00FFC0
		' Where the 0 pct transparency color starts with FF at the beginning.
		Dim fillColorHex As String = XPSwrite_GetColorHexStr(fillColor)
		Dim lineColorHex As String = XPSwrite_GetColorHexStr(lineColor)

		Dim pg As String = ""

		If (lineWidthInches > 0) Then
			pg = pg & "<Path Stroke=""" & lineColorHex & """ StrokeThickness=""" & XPSwrite_NumStr(lineWidthInches * 96) & """ AutomationProperties.HelpText=""" & System.Security.SecurityElement.Escape(helpText) & """ >" & vbLf
		Else
			pg = pg & "<Path>" & vbLf
		End If
		pg = pg & "<Path.Fill>" & vbLf
		pg = pg & "<SolidColorBrush Color=""" & fillColorHex & """ />" & vbLf
		pg = pg & "</Path.Fill>" & vbLf

		pg = pg & "<Path.Data>" & vbLf
		pg = pg & "<PathGeometry>" & vbLf
		pg = pg & "<PathFigure StartPoint=""" & XPSwrite_NumStr(posX1inches * 96) & "," & XPSwrite_NumStr(posY1inches * 96) & """ IsClosed=""true"">" & vbLf
		' Example: corners (1, 1) and (3, 2) inches give StartPoint 96,96 and Points 288,96
		' 288,192 96,192.
		pg = pg & "<PolyLineSegment Points=""" & XPSwrite_NumStr(posX2inches * 96) & "," & XPSwrite_NumStr(posY1inches * 96) & " " & XPSwrite_NumStr(posX2inches * 96) & "," & XPSwrite_NumStr(posY2inches * 96) & " " & XPSwrite_NumStr(posX1inches * 96) & "," & XPSwrite_NumStr(posY2inches * 96) & """ />"
		pg = pg & "</PathFigure>" & vbLf
		pg = pg & "</PathGeometry>" & vbLf
		pg = pg & "</Path.Data>" & vbLf

		pg = pg & "</Path>" & vbLf

		Dim pgStr(0) As Byte
		XPSwrite_StringToByteArray(pg, pgStr, 0)
		pgStream.Write(pgStr, 0, pgStr.Length)
		XPSwrite_AddPageObject_Rect = True
	End Function

	''' <summary>
	''' Finishes a package by writing Documents\1\FixedDoc.fdoc, which lists every .fpage in the
	''' Pages folder. It then deletes any file at xpsDocFinalFileName, zips the working folder into
	''' that name and, by default, removes the folder. The return value only reports whether
	''' FixedDoc.fdoc was written; zipping runs regardless.
	''' </summary>
	Public Function XPSwrite_CloseFile(ByVal xpsRoot As String,
										ByVal xpsDocFinalFileName As String,
										Optional ByVal removeTempFiles As Boolean = True
										) As Boolean
		''2019.04.21

		Dim retBool As Boolean = False

		If (Right(xpsRoot, 1) <> "\") Then xpsRoot = xpsRoot & "\"

		Dim foundPages(0) As String
		' Pages are found on disk, so every page saved by XPSwrite_EndPage is included, and
		' PageContent entries follow the order Directory.GetFiles returns them.
		foundPages = Directory.GetFiles(xpsRoot & "Documents\1\Pages", "*.fpage")

		Dim outStr As String = ""
		Dim outByte(0) As Byte
		outStr = outStr & Chr(239) & Chr(187) & Chr(191)
		outStr = outStr & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
		outStr = outStr & "<FixedDocument xmlns=""http://schemas.microsoft.com/xps/2005/06"">" & vbLf

		For Each nextPage In foundPages
			' Source is relative to the fdoc's folder, so page 001 is referenced as
			' Pages/001.fpage.
			outStr = outStr & "<PageContent Source=""Pages/" & Path.GetFileName(nextPage) & """> </PageContent>" & vbLf
		Next

		outStr = outStr & "</FixedDocument>" & vbLf

		Dim fixedDocFile As String = xpsRoot & "Documents\1\FixedDoc.fdoc"

		Dim strLen As Int32
		Try
			If File.Exists(fixedDocFile) Then File.Delete(fixedDocFile)

			XPSwrite_StringToByteArray(outStr, outByte, strLen)
			File.WriteAllBytes(fixedDocFile, outByte)
			retBool = True
		Catch ex As Exception
		End Try

		Try
			' Deleted first because Packaging_AddFileToZip opens with OpenOrCreate and would
			' otherwise add parts into the old package.
			If File.Exists(xpsDocFinalFileName) Then File_Delete(xpsDocFinalFileName)
		Catch ex As Exception
		End Try

		Packaging_AddFolderToZip(xpsDocFinalFileName, xpsRoot)

		If (removeTempFiles = True) Then
			' Directory.Delete without the recursive flag removes only an empty folder, so it
			' succeeds only if xpsRoot is empty after Dir_PurgeContents; otherwise the exception
			' is ignored.
			Dir_PurgeContents(xpsRoot)
			Try
				Directory.Delete(xpsRoot)
			Catch ex As Exception
			End Try
		End If

		Return retBool

	End Function

	Private Sub XPSwrite_StringToByteArray(ByVal theString As String, ByRef theByteArray() As Byte, ByRef theByteCount As Int32)
		' A leading Chr(239) & Chr(187) & Chr(191) is written as the UTF-8 byte order mark; the
		' rest is encoded as UTF-8. An empty string gives an empty array and a count of 0.
		Dim bomStr As String = Chr(239) & Chr(187) & Chr(191)
		' Encoding Chr(239), Chr(187) and Chr(191) directly would give each its own multi-byte
		' UTF-8 sequence, so they are swapped for U+FEFF, whose UTF-8 form is the three-byte mark.
		If theString.StartsWith(bomStr, StringComparison.Ordinal) Then theString = ChrW(&HFEFF) & theString.Substring(bomStr.Length)
		theByteArray = System.Text.Encoding.UTF8.GetBytes(theString)
		theByteCount = theByteArray.Length
	End Sub

	''' <summary>
	''' Adds every file below folderContentsToAdd to the package under its folder path relative to
	''' that root, in sorted path order. The root must end with a backslash, as XPSwrite_CloseFile
	''' passes it, because the relative path is the file's folder plus a backslash with the root
	''' removed. With root C:\w\, C:\w\Documents\1\Pages\001.fpage gets Documents\1\Pages\ and
	''' C:\w\FixedDocSeq.fdseq gets an empty path.
	''' </summary>
	Private Sub Packaging_AddFolderToZip(ByVal zipFilename As String, ByVal folderContentsToAdd As String)

		Dim fileList(0) As String
		fileList = Directory.GetFiles(folderContentsToAdd, "*.*", SearchOption.AllDirectories)
		Array.Sort(fileList)

		Dim bool As Boolean
		Dim tmpStr As String = ""
		Dim i As Int32
		For i = 0 To fileList.Length - 1
			tmpStr = Path.GetDirectoryName(fileList(i))
			If (Right(tmpStr, 1) <> "\") Then tmpStr = tmpStr & "\"
			tmpStr = Replace(tmpStr, folderContentsToAdd, "")
			bool = Packaging_AddFileToZip(zipFilename, fileList(i), tmpStr)
		Next

	End Sub

	''' <summary>
	''' Opens the package, removes any part with the same URI, creates a part typed by file
	''' extension with normal compression, and streams the file into it. The package is opened and
	''' closed once per file, so each part is committed before the next call.
	''' </summary>
	Private Function Packaging_AddFileToZip(ByVal zipFilename As String, ByVal fileToAdd As String, Optional internalPath As String = "") As Boolean
		' Error checking
		Try
			If (File.Exists(fileToAdd) = False) Then Return False
		Catch ex As Exception
		End Try
		If (internalPath <> "") Then
			' Normalised to no leading and exactly one trailing backslash so it joins the file
			' name cleanly.
			If (Left(internalPath, 1) = "\") Then internalPath = Mid(internalPath, 2)
			If (Right(internalPath, 1) <> "\") Then internalPath = internalPath & "\"
		End If
		' Ready the destination zip file
		Using zip As Package = Package.Open(zipFilename, FileMode.OpenOrCreate)
			' Add the file to the Zip archive
			Dim zipUriStr As String = ".\" & internalPath & Path.GetFileName(fileToAdd)
			Dim zipUri As Uri = PackUriHelper.CreatePartUri(New Uri(zipUriStr, UriKind.Relative))
			' The old part is deleted first because CreatePart throws when a part with that URI
			' already exists.
			If zip.PartExists(zipUri) Then
				zip.DeletePart(zipUri)
			End If

			Dim strMimetype As String = ""
			Select Case UCase(Path.GetExtension(fileToAdd))
				Case ".PNG"
					strMimetype = "image/png"
				Case ".JPG", ".JPEG", ".JPE"
					strMimetype = "image/jpeg"
				Case ".TIF", ".TIFF"
					strMimetype = "image/tiff"
				Case ".XML"
					strMimetype = "application/xml"
				Case ".RELS"
					strMimetype = "application/vnd.openxmlformats-package.relationships+xml"
				Case ".FDSEQ"
					strMimetype = "application/vnd.ms-package.xps-fixeddocumentsequence+xml"
				Case ".FPAGE"
					strMimetype = "application/vnd.ms-package.xps-fixedpage+xml"
				Case ".STRUCT"
					strMimetype = "application/vnd.ms-package.xps-documentstructure+xml"
				Case ".FRAG"
					strMimetype = "application/vnd.ms-package.xps-storyfragments+xml"
				Case ".FDOC"
					strMimetype = "application/vnd.ms-package.xps-fixeddocument+xml"
				Case ".ODTTF"
					strMimetype = "application/vnd.ms-package.obfuscated-opentype"
				Case ".OTF"
					strMimetype = "application/x-font-opentype"
				Case ".TTF"
					strMimetype = "application/x-font-truetype"
				Case Else
					strMimetype = ""
			End Select
			Dim zipPart As PackagePart = zip.CreatePart(zipUri, strMimetype, CompressionOption.Normal)
			Using srcStream As FileStream = New FileStream(fileToAdd, FileMode.Open, FileAccess.Read)
				Using dest As Stream = zipPart.GetStream()
					Packaging_CopyStream(srcStream, dest)
				End Using
			End Using
		End Using
	End Function

	Private Sub Packaging_CopyStream(ByVal inputStream As FileStream, ByVal outputStream As Stream)
		' A buffer is created one time; each pass writes only the number of bytes read into the output stream.
		Dim len As Integer
		Dim bufferSize As Integer = 32000
		' The buffer is the smaller of the file length and 32000 bytes, so a 10000-byte file is
		' copied in one write and a 70000-byte file in reads of 32000, 32000 and 6000. A
		' zero-length file gets an empty buffer, Read returns 0 and nothing is written.
		Dim bufferLen As Long = IIf(inputStream.Length < bufferSize, inputStream.Length, bufferSize)
		Dim buffer(bufferLen - 1) As Byte
		len = -1
		Dim readSize As Int64 = 0
		While (len <> 0)
			len = inputStream.Read(buffer, 0, buffer.Length)
			If len = 0 Then Exit Sub
			outputStream.Write(buffer, 0, len)
			readSize = readSize + bufferLen
		End While
	End Sub

	Public Sub XPSwrite_Test()

	End Sub

	''' <summary>
	''' Invariant culture always uses a dot as the decimal separator, so 1.5 is written as 1.5 even
	''' where the system culture uses a comma, which would split XPS coordinate pairs.
	''' </summary>
	Private Function XPSwrite_NumStr(ByVal numVal As Double) As String
		Return numVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
	End Function

	''' <summary>
	''' Builds the XPS #AARRGGBB form from the Color's A, R, G and B properties, two uppercase hex
	''' digits each. Color.FromArgb(128, 255, 0, 192) gives #80FF00C0, and an opaque color starts
	''' with FF.
	''' </summary>
	Private Function XPSwrite_GetColorHexStr(ByVal inpColor As System.Drawing.Color) As String
		''2019.03.05

		Dim colorInt As Integer = inpColor.ToArgb

		Dim byteArray(3) As Byte
		byteArray = BitConverter.GetBytes(colorInt)
		Dim byteVal3, byteVal2, byteVal1, byteVal0 As Int32
		byteVal3 = CType(byteArray(3), Int32)
		byteVal2 = CType(byteArray(2), Int32)
		byteVal1 = CType(byteArray(1), Int32)
		byteVal0 = CType(byteArray(0), Int32)

		Dim retStr As String = "#"

		retStr = retStr & Microsoft.VisualBasic.Right("00" & Hex(inpColor.A), 2)
		retStr = retStr & Microsoft.VisualBasic.Right("00" & Hex(inpColor.R), 2)
		retStr = retStr & Microsoft.VisualBasic.Right("00" & Hex(inpColor.G), 2)
		retStr = retStr & Microsoft.VisualBasic.Right("00" & Hex(inpColor.B), 2)

		XPSwrite_GetColorHexStr = retStr

	End Function

	''' <summary>
	''' Confirms the font exists at xpsRoot plus fontURI and adds the URI to the current page's list
	''' once; a repeat URI returns True without adding, so XPSwrite_EndPage writes one relationship
	''' per distinct font. A trailing backslash on xpsRoot is dropped because the URI begins with a
	''' slash.
	''' </summary>
	Private Function XPSwrite_CurrPageFonts_Add(ByVal xpsRoot As String,
												ByVal fontURI As String
												) As Boolean
		''2019.04.20

		Dim outFile As String = xpsRoot

		If (Right(outFile, 1) = "\") Then
			outFile = Left(xpsRoot, (Len(xpsRoot) - 1))
		End If

		outFile = outFile & Replace(fontURI, "/", "\")

		Dim fileExists As Boolean = False
		If (File.Exists(outFile) = True) Then fileExists = True

		'first, make sure that this file exists
		If (fileExists = False) Then Return False

		'second, add the file to the array

		Dim found As Boolean = False
		Dim i As Int32

		For i = 0 To XPSwrite_CurrPageFontCount - 1
			If XPSwrite_CurrPageFonts(i) = fontURI Then found = True
		Next

		If (found = True) Then Return True

		'add the item
		ReDim Preserve XPSwrite_CurrPageFonts(XPSwrite_CurrPageFontCount)
		XPSwrite_CurrPageFonts(XPSwrite_CurrPageFontCount) = fontURI
		XPSwrite_CurrPageFontCount = XPSwrite_CurrPageFontCount + 1

		Return True

	End Function

	''' <summary>
	''' Same bookkeeping as XPSwrite_CurrPageFonts_Add, applied to images: an existence check, then
	''' the URI is recorded once per page.
	''' </summary>
	Private Function XPSwrite_CurrPageImages_Add(ByVal xpsRoot As String,
												ByVal imageURI As String
												) As Boolean
		''2019.04.20

		Dim outFile As String = xpsRoot

		If (Right(outFile, 1) = "\") Then
			outFile = Left(xpsRoot, (Len(xpsRoot) - 1))
		End If

		outFile = outFile & Replace(imageURI, "/", "\")

		Dim fileExists As Boolean = False
		If (File.Exists(outFile) = True) Then fileExists = True

		'first, make sure that this file exists
		If (fileExists = False) Then Return False

		'second, add the file to the array

		Dim found As Boolean = False
		Dim i As Int32

		For i = 0 To XPSwrite_CurrPageImageCount - 1
			If XPSwrite_CurrPageImages(i) = imageURI Then found = True
		Next

		If (found = True) Then Return True

		'add the item
		ReDim Preserve XPSwrite_CurrPageImages(XPSwrite_CurrPageImageCount)
		XPSwrite_CurrPageImages(XPSwrite_CurrPageImageCount) = imageURI
		XPSwrite_CurrPageImageCount = XPSwrite_CurrPageImageCount + 1

		Return True

	End Function

	''' <summary>
	''' Resource URIs for the page being built. XPSwrite_BeginPage resets the counts, the two _Add
	''' functions fill them and XPSwrite_EndPage reads them; only the first Count entries of each
	''' array belong to the current page.
	''' </summary>
	Private XPSwrite_CurrPageImages(0) As String
	Private XPSwrite_CurrPageImageCount As Integer = 0
	Private XPSwrite_CurrPageFonts(0) As String
	Private XPSwrite_CurrPageFontCount As Integer = 0
End Module
