' Imports files from the file system into the batch. A single file is routed by extension to
' image, PDF, ZIP or envelope handling. A directory scan feeds each accepted file into that same
' single-file path, and a ZIP is extracted to a temp folder whose files re-enter it. After pages
' are added, each newly created document gets field values from the file name, path, index file or
' owner, then a scripting event. Option Compare Text makes the extension cases below and the "="
' string tests case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports MelnoRo.Localizations
Imports DralanexOCR
Imports System.IO.Compression
Imports Functions

Partial Public Class ThBatch
	Inherits talvaTia.ckBatch

	''' <summary>
	''' Depth of nested AddImagesFromDir calls, kept out of serialization. The Finally block clears
	''' bCaptureHalt only when this drops back to zero, so a halt raised inside a subfolder stops
	''' every level before it is reset.
	''' </summary>
	<NonSerialized> Private iAddDirDepth As Integer

	''' <summary>
	''' Capture ckBatch from file in file system
	''' </summary>
	''' <param name="filePath"></param>
	''' <param name="iInsertIntoDoc"></param>
	''' <param name="iSeparateEachNPages"></param>
	''' <returns></returns>
	Public Overloads Function AddFile(filePath As String, iInsertIntoDoc As Integer, dCheckBlankPage As Decimal,
									   iSeparateEachNPages As Integer, sPdfRenderizationFormat As String,
									   bInputEnableNested As Boolean, sSetFieldFromFileName As String,
									   SetFieldUsingPath As String, sInputFieldNameSeparatorList As String, sInputFieldNameSeparatorOrder As List(Of String),
									   bInputFieldsFromIndexFile As Boolean, SetFieldwithFileOwner As String, bInputDeleteOnImport As Boolean,
									   bInputCutEachDocument As Boolean, sInputAcceptedFiles As List(Of String), bInputFSCriteriaAccess As Boolean,
									   iInputFSCriteriaSize As Integer, iInputFSCriteriaAging As Integer, sInputFSCriteriaFlag As String, ByRef errMsg As String) As Boolean
		Dim bResult As Boolean
		Dim sIndexFilePath As String = ""
		Dim bZipWasOpened As Boolean = False
		Try
			Dim sExtension As String = ""
			' AddFileCheckExtension also fills sExtension, which selects the import branch below;
			' on failure errMsg holds its message.
			If AddFileCheckExtension(filePath, sInputAcceptedFiles, sExtension, errMsg) = False Then
				Return False
			End If

			If ThImgOps.ThGdip.FileCheckAvailability(filePath, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag) = False Then
				errMsg = "Document not available to processs: " & filePath
				Return False
			End If

			' Documents numbered above this count are the ones this file creates. With 3 existing
			' documents and an import that makes two, the field loop visits 4 and 5 and stops when
			' DocumentGet returns Nothing. Pages appended to an existing document get no field
			' values.
			Dim iDocsNo As Integer = Me.DocumentsCount()
			Dim iIndex As Integer

			' The dot is stripped and the case labels match regardless of letter case, so ".tif"
			' and ".TIF" both reach the image branch.
			Select Case Replace(sExtension, ".", "")
				Case "TIF", "JPG", "BMP", "GIF", "PNG", "JPEG"
					If AddImagesFromMultiTif(filePath, iInsertIntoDoc, bInputCutEachDocument, Nothing, iSeparateEachNPages, True, dCheckBlankPage, True, True, errMsg) = False Then
						Return False
					End If
				Case "PDF"
					If AddImagesFromPDF(filePath, iInsertIntoDoc, sPdfRenderizationFormat, bInputCutEachDocument, Nothing, iSeparateEachNPages, True, dCheckBlankPage, True, True, errMsg) = False Then
						Return False
					End If

				Case "ZIP"
					' Each extracted entry runs through AddFile with the same options, so entries
					' get their own fields there. This branch returns early and skips the field
					' loop and SetOriginName for the archive itself.
					If AddImagesFromZIP(filePath, iInsertIntoDoc, dCheckBlankPage, iSeparateEachNPages, sPdfRenderizationFormat, bInputEnableNested, sSetFieldFromFileName, SetFieldUsingPath, sInputFieldNameSeparatorList, sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile, SetFieldwithFileOwner, bInputDeleteOnImport, bInputCutEachDocument, sInputAcceptedFiles, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) = False Then
						Return False
					End If

					If bInputDeleteOnImport Then
						' The batch is saved before the source is deleted, so the imported pages
						' are persisted before the input file disappears.
						Me.BatchSave(False)
						File.Delete(filePath)
					End If

					Return True

				Case Else
					' Any other accepted extension is loaded as an envelope. The flag set
					' afterwards triggers the recognition pass once fields are assigned.
					If AddImagesFromFileAsEnvelope(filePath, errMsg) = False Then
						Return False
					End If

					bZipWasOpened = True
			End Select

			iIndex = 1
			Do While Not Me.DocumentGet(iDocsNo + iIndex) Is Nothing
				Dim oDoc As ThDocument = Me.DocumentGet(iDocsNo + iIndex)
				Dim sValue As String = Path.GetFileNameWithoutExtension(filePath)
				' Reads as "not empty". Brackets are stripped so "[Client]" names field Client.
				If sSetFieldFromFileName = "" = False Then
					sSetFieldFromFileName = Replace(sSetFieldFromFileName, "]", "", , , CompareMethod.Text)
					sSetFieldFromFileName = Replace(sSetFieldFromFileName, "[", "", , , CompareMethod.Text)
					oDoc.FieldSetValue(sSetFieldFromFileName, sValue, enuFieldSetAnnotation.Warning, True)
				End If

				' Splits the file name on the whole separator string and assigns words by
				' position. For "INV_2020_ACME" with separator "_" and order {"Type","","Client"},
				' Type gets "INV", the empty entry skips "2020" but still advances the index, and
				' Client gets "ACME". Order entries beyond the word count are ignored.
				If (Not sInputFieldNameSeparatorOrder Is Nothing AndAlso sInputFieldNameSeparatorOrder.Count > 0 AndAlso sInputFieldNameSeparatorList = "" = False) Then
					Dim words() As String = Split(sValue, sInputFieldNameSeparatorList)
					Dim iWIndex As Integer = 0
					For Each sFieldCode In sInputFieldNameSeparatorOrder
						If sFieldCode = "" = False AndAlso iWIndex < words.Length Then
							oDoc.FieldSetValue(sFieldCode, words(iWIndex), enuFieldSetAnnotation.Warning, True)
						End If
						iWIndex += 1
					Next
				End If

				If SetFieldUsingPath = "" = False Then
					' sValue now holds the full path. It is reset to the bare file name at the top
					' of each loop pass.
					sValue = Path.GetFullPath(filePath)
					SetFieldUsingPath = Replace(SetFieldUsingPath, "]", "", , , CompareMethod.Text)
					SetFieldUsingPath = Replace(SetFieldUsingPath, "[", "", , , CompareMethod.Text)
					oDoc.FieldSetValue(SetFieldUsingPath, sValue, enuFieldSetAnnotation.Warning, True)
				End If

				' Looks for a sidecar with the same base name. First it tries "name.txt", holding
				' "Field=Value" pieces separated by "|". For example "Client=ACME|Ref=A=1" sets
				' Client to "ACME" and Ref to "A=1", since only the first "=" splits. No trimming
				' is done, so line breaks stay in names and values. Only when no .txt exists is a
				' same-named .xml read into a dictionary.
				If bInputFieldsFromIndexFile Then
					sIndexFilePath = Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & ".txt"
					If File.Exists(sIndexFilePath) Then
						Dim sIndexContent As String = File.ReadAllText(sIndexFilePath)
						Dim sIndexLines() As String = Split(sIndexContent, "|")
						Dim sFieldName As String = ""
						For Each sIndexLine In sIndexLines
							If InStr(sIndexLine, "=") > 0 Then
								sFieldName = Mid(sIndexLine, 1, InStr(sIndexLine, "=") - 1)
								sValue = Mid(sIndexLine, InStr(sIndexLine, "=") + 1)
								oDoc.FieldSetValue(sFieldName, sValue, enuFieldSetAnnotation.Warning, True)
							End If
						Next
					Else
						If File.Exists(Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & ".xml") Then
							sIndexFilePath = Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & ".xml"
							Dim dFields As New Dictionary(Of String, String)
							If Functions.ckConfig.ConfigXMLGet(Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & ".xml", dFields, errMsg) Then
								For Each oKvImport In dFields
									oDoc.FieldSetValue(oKvImport.Key, oKvImport.Value, enuFieldSetAnnotation.Warning, True)
								Next
							Else
								' A failed XML read is only logged; the import of this file
								' continues.
								Me.TrackLog("DRALANEX", "ckBatch.XMLFieldSet", 1, 1, String.Format("Error XML fields data capture {0}", errMsg))
							End If
						End If
					End If
				End If

				If SetFieldwithFileOwner = "" = False Then
					sValue = ThImgOps.ThGdip.FileGetOwner(filePath)
					oDoc.FieldSetValue(SetFieldwithFileOwner, sValue, enuFieldSetAnnotation.Warning, True)
				End If

				' The script runs once per new document after its fields are set. A False result
				' aborts this file, but documents already added stay in the batch.
				If ScriptingFire("Batch_DocumentFileAdded", oDoc, Nothing, False, errMsg, 0, 0, "") = False Then
					Return False
				End If
				iIndex += 1
			Loop

			' Recognition runs here only for envelope imports, after every new document has its
			' fields.
			If bZipWasOpened Then
				iIndex = 1
				Do While Not Me.DocumentGet(iDocsNo + iIndex) Is Nothing
					Me.DocumentGet(iDocsNo + iIndex).RecognizePages("OnCapture", errMsg)
					iIndex += 1
				Loop
			End If
			' sIndexFilePath is set only when a sidecar was found, so the sidecar is removed
			' together with its source file.
			If bInputDeleteOnImport Then
				Me.BatchSave(False)
				File.Delete(filePath)
				If File.Exists(sIndexFilePath) Then
					File.Delete(sIndexFilePath)
				End If
			End If

			' Records the source as a file-system origin for the batch.
			SetOriginName(filePath, "FS")

			bResult = True
		Catch ex As Exception
			errMsg = "Error adding file: " & filePath & " Err: " & ex.Message
			TrackLog("DRALANEX", "ckBatch.AddFile", 1, 1, errMsg)
			bResult = False
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Wrapper with fixed defaults: it accepts JPG, TIF, PNG and PDF, sets no fields and does not
	''' nest or delete. It applies no availability criteria, renders PDFs as "PNG200", puts no limit
	''' on file count, and discards the captured path.
	''' </summary>
	Public Function AddImagesFromDirSimple(sDirectoryPath As String, Optional ByRef cutEachDocument As Boolean = True,
										  Optional ByRef errMsg As String = "") As Boolean
		Dim sInputAcceptedFiles As New List(Of String)
		sInputAcceptedFiles.Add(".JPG")
		sInputAcceptedFiles.Add(".TIF")
		sInputAcceptedFiles.Add(".PNG")
		sInputAcceptedFiles.Add(".PDF")

		Dim dCheckBlankPage As Decimal = Decimal.Zero
		Dim iSeparateEachNPages As Integer = 0
		Dim sPdfRenderizationFormat As String = "PNG200"
		Dim bInputEnableNested As Boolean = False
		Dim sSetFieldFromFileName As String = ""
		Dim SetFieldUsingPath As String = ""
		Dim sInputFieldNameSeparatorList As String = ""
		Dim sInputFieldNameSeparatorOrder As New List(Of String)
		Dim bInputFieldsFromIndexFile As Boolean = False
		Dim SetFieldwithFileOwner As String = ""
		Dim bInputDeleteOnImport As Boolean = False
		Dim bInputCutEachDocument As Boolean = cutEachDocument
		Dim cs As String = ""

		Return Me.AddImagesFromDir(sDirectoryPath, 0, 0, dCheckBlankPage, iSeparateEachNPages, sPdfRenderizationFormat,
								   bInputEnableNested, sSetFieldFromFileName, SetFieldUsingPath, sInputFieldNameSeparatorList,
								   sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile, SetFieldwithFileOwner, bInputDeleteOnImport,
								   bInputCutEachDocument, sInputAcceptedFiles, False, 0, 0, "", cs, errMsg)
	End Function

	''' <summary>
	''' Adds and images from directory path
	''' </summary>
	''' <param name="sDirectory">The firectory path to loop</param>
	''' <param name="iNoFiles">Max number of files to import</param>
	''' <param name="iInsertIntoDoc">If adding into doc 0 every file added in new doc, -1 adds new doc.</param>
	''' <param name="iSeparateEachNPages"></param>
	''' <param name="errMsg">Error logging</param>
	''' <returns></returns>
	Public Function AddImagesFromDir(sDirectory As String, iNoFiles As Integer,
									 iInsertIntoDoc As Integer, dCheckBlankPage As Decimal,
									 iSeparateEachNPages As Integer, sPdfRenderizationFormat As String,
									 bInputEnableNested As Boolean, sSetFieldFromFileName As String,
									 setFieldUsingPath As String, sInputFieldNameSeparatorList As String,
									 sInputFieldNameSeparatorOrder As List(Of String), bInputFieldsFromIndexFile As Boolean,
									 sSetFieldwithFileOwner As String, bInputDeleteOnImport As Boolean, bInputCutEachDocument As Boolean,
									 sInputAcceptedFiles As List(Of String), bInputFSCriteriaAccess As Boolean,
									 iInputFSCriteriaSize As Integer, iInputFSCriteriaAging As Integer, sInputFSCriteriaFlag As String, ByRef capturedFilePath As String, ByRef errMsg As String) As Boolean
		' Counts files imported by this call only. Each recursion level has its own count, so
		' iNoFiles limits files per folder.
		Dim iFilesCount As Integer
		Dim sExtension As String = ""
		Dim fileContinue As Boolean = False
		Dim sFilePath As String = ""
		' Incremented before Try so the Finally decrement matches on every exit, early returns
		' included.
		iAddDirDepth += 1
		Try
			' %DralanexBatches% in the configured path is expanded to the root path.
			sDirectory = Replace(sDirectory, "%DralanexBatches%", ckConfig.RootPathGet())
			If Directory.Exists(sDirectory) = False Then
				errMsg = "CkBatch.CaptureFromFileSystem: Directory " & sDirectory & " not found"
				Return False
			End If
			' When only one file is requested, deletion of the source is switched off for this
			' call and passed down to subfolders.
			If iNoFiles = 1 AndAlso fileContinue = False Then
				bInputDeleteOnImport = False
			End If
			For Each imagePath As String In Directory.GetFiles(sDirectory)
				' A limit of zero or less means every file is processed.
				If iNoFiles > 0 AndAlso iFilesCount >= iNoFiles Then
					Return True
				End If

				' errMsg is cleared so a message from an earlier file is not reported for this
				' one.
				errMsg = ""
				' Files rejected by extension or availability are logged and skipped without
				' failing the scan.
				If AddFileCheckExtension(imagePath, sInputAcceptedFiles, sExtension, errMsg) = False OrElse ThImgOps.ThGdip.FileCheckAvailability(imagePath, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag) = False Then
					If errMsg = "" Then : errMsg = "File not available" : End If
					Me.TrackLog("DRALANEX", "ckBatch.AddImagesFromDir", 4, 4, errMsg & ": " & imagePath)
					Continue For
				End If

				sFilePath = imagePath
				' Set before AddFile so the caller learns which file was being processed even when
				' it fails.
				capturedFilePath = sFilePath

				If AddFile(imagePath, iInsertIntoDoc, dCheckBlankPage,
										  iSeparateEachNPages, sPdfRenderizationFormat,
										  bInputEnableNested, sSetFieldFromFileName,
										  setFieldUsingPath, sInputFieldNameSeparatorList,
										  sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile,
										  sSetFieldwithFileOwner, bInputDeleteOnImport,
										  bInputCutEachDocument, sInputAcceptedFiles, bInputFSCriteriaAccess,
										  iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) = False Then
					' In service mode a failed file ends the scan with False. Interactively,
					' answering Yes continues and still counts the file; No or Cancel ends the
					' scan with False.
					If ckConfig.runningAsService = True OrElse fileContinue = True Then
						Return False
					End If
					Dim sQuestion As String = ckLocalizations.ThThumbs_ErrorImportingImage & vbNewLine & vbNewLine & "File: " & imagePath & vbNewLine & errMsg
					If Me.ShowMessageModal(sQuestion, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0) <> Windows.Forms.DialogResult.Yes Then
						Return False
					End If
				End If
				iFilesCount += 1
				capturedFilePath = imagePath
				' Pumping UI messages lets a halt request set bCaptureHalt between files. A halt
				' returns True, since the partial import is not an error.
				Application.DoEvents()
				If Me.bCaptureHalt Then
					Return True
				End If
			Next

			' Files in this folder are handled before subfolders, and reaching the limit prevents
			' descending.
			If iNoFiles > 0 AndAlso iFilesCount >= iNoFiles Then
				Return True
			End If
			If bInputEnableNested = True Then
				' capturedFilePath and errMsg are shared by reference with the recursive call, and
				' a failing subfolder aborts the whole scan.
				For Each directoryPath As String In Directory.GetDirectories(sDirectory)
					If Me.AddImagesFromDir(directoryPath, iNoFiles, iInsertIntoDoc, dCheckBlankPage,
						iSeparateEachNPages, sPdfRenderizationFormat,
						bInputEnableNested, sSetFieldFromFileName, setFieldUsingPath,
						sInputFieldNameSeparatorList, sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile, sSetFieldwithFileOwner,
						bInputDeleteOnImport, bInputCutEachDocument, sInputAcceptedFiles, bInputFSCriteriaAccess,
						iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, capturedFilePath, errMsg) = False Then
						Return False
					End If
					If Me.bCaptureHalt Then
						Return True
					End If
					' In single-file mode, the scan stops as soon as a captured path has been
					' recorded.
					If iNoFiles = 1 AndAlso capturedFilePath <> "" Then
						Return True
					End If
				Next
			End If
			Return True
		Catch ex As Exception
			errMsg = "Error adding file: " & sFilePath & " Err: " & ex.Message
			TrackLog("DRALANEX", "ckBatch.AddFileFromDir", 1, 1, errMsg)
			Return False
		Finally
			iAddDirDepth -= 1
			' Only the outermost call resets the halt flag.
			If iAddDirDepth = 0 Then
				Me.bCaptureHalt = False
			End If
		End Try
	End Function

	''' <summary>
	''' Adds and imagen from ZIP file path
	''' </summary>
	''' <param name="imagePath">The file path</param>
	''' <param name="iInsertIntoDoc">If adding into doc 0 every file added in new doc, -1 adds new doc.</param>
	''' <param name="iSeparateEachNPages"></param>
	''' <param name="errMsg">Error logging</param>
	''' <returns></returns>
	Public Function AddImagesFromZIP(imagePath As String, iInsertIntoDoc As Integer, dCheckBlankPage As Decimal,
									 iSeparateEachNPages As Integer, sPdfRenderizationFormat As String,
									 bInputEnableNested As Boolean, sSetFieldFromFileName As String, SetFieldUsingPath As String,
									 sInputFieldNameSeparatorList As String, sInputFieldNameSeparatorOrder As List(Of String),
									 bInputFieldsFromIndexFile As Boolean,
									 SetFieldwithFileOwner As String, bInputDeleteOnImport As Boolean, bInputCutEachDocument As Boolean,
									 sInputAcceptedFiles As List(Of String), bInputFSCriteriaAccess As Boolean,
									 iInputFSCriteriaSize As Integer, iInputFSCriteriaAging As Integer, sInputFSCriteriaFlag As String, ByRef errMsg As String) As Boolean

		' A unique folder per archive keeps concurrent imports apart. The Finally block schedules
		' its deletion whatever the outcome.
		Dim tempDir As String = ckConfig.RootPathGet & "Temp\ImportZIP" & Guid.NewGuid.ToString() & "\"
		Try
			If Directory.Exists(tempDir) Then
				Directory.Delete(tempDir, True)
			End If
			Directory.CreateDirectory(tempDir)
			ZipFile.ExtractToDirectory(imagePath, tempDir)

			' Only files at the top of the extracted tree are listed. The first failing entry
			' stops the rest, while entries already added remain.
			For Each imagexFilePath As String In Directory.GetFiles(tempDir)
				If Me.AddFile(imagexFilePath, iInsertIntoDoc, dCheckBlankPage, iSeparateEachNPages, sPdfRenderizationFormat,
									  bInputEnableNested, sSetFieldFromFileName, SetFieldUsingPath, sInputFieldNameSeparatorList,
									  sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile,
									  SetFieldwithFileOwner, bInputDeleteOnImport, bInputCutEachDocument, sInputAcceptedFiles,
									  bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) = False Then
					Return False
				End If
			Next

			Return True
		Catch ex As Exception
			errMsg = "Error adding PDF: " & ex.Message
			Me.TrackLog("DRALANEX", "ckBatch.AddPDF", 1, 1, "AddImagesFromPDF:" & errMsg)
			Return False

		Finally
			ckConfig.DirectoryDeleteAsync(tempDir)
		End Try

		Return True
	End Function

	''' <summary>
	''' Adds and imagen from PDF file path
	''' </summary>
	''' <param name="imagePath">The file path</param>
	''' <returns></returns>
	Public Function AddImagesFromPDF(ByVal imagePath As String, ByVal iInsertInDoc As Integer, sPdfRenderizationFormat As String,
									 ByVal createNewDoc As Boolean, ByRef oThDocumentPage As ThDocumentPage,
									 iSeparateEachNPages As Integer, bSeparateByBarcode As Boolean, dCheckBlankPages As Decimal,
									 bCalculateImagefingerprints As Boolean, bRecognizeImages As Boolean, ByRef errMsg As String) As Boolean
		Dim tempDir As String
		Try
			' Extracted page images for this PDF go to a fresh, uniquely named temp folder.
			tempDir = ckConfig.RootPathGet & "Temp" & Path.DirectorySeparatorChar & "ImportPFD" & Guid.NewGuid.ToString() & Path.DirectorySeparatorChar
			If Directory.Exists(tempDir) = True Then Directory.Delete(tempDir, True)
			Directory.CreateDirectory(tempDir)

			Dim resultInfo As PDFExtractionResult = Nothing
			' Fills resultInfo with the page list and, when checked, the signature count.
			If DllLibPDFBox.ExtractAllPagesAndThumbsFromPDF(imagePath, tempDir, sPdfRenderizationFormat, resultInfo, errMsg) = False Then
				Return False
			End If

			Dim iNewDoc As Integer = 0
			' createNewDoc or an empty batch makes a new document numbered count+1, remembered in
			' iNewDoc. Otherwise iInsertInDoc 0 means append to the last document, which is
			' refused for a PDF known to be signed; e.g. with 4 documents, pages go to document 4.
			' Any other number is used as given.
			If createNewDoc = True OrElse DocumentsCount() = 0 Then
				iInsertInDoc = DocumentsCount() + 1
				iNewDoc = iInsertInDoc
			Else
				If iInsertInDoc = 0 Then
					If resultInfo.bSignaturesChecked = True AndAlso resultInfo.iSignatures > 0 Then
						errMsg = "ckBatch.AddPDF Document signed cannot be merged to existing document: " & imagePath
						Return False
					Else
						iInsertInDoc = Me.DocumentsCount
					End If
				End If
			End If

			For Each resultImage In resultInfo.PDFPages
				Dim oNewPage As New ThDocumentPage
				' A page whose file exists but fails to load is retried, 500 ms apart. After the
				' third failed load of an extracted image, the page is rendered from the PDF
				' instead ("SMART|" prefix stripped from the format) and loaded a fourth time. If
				' that fails too, iRetryNum is 4 and the import stops with an error.
				Dim iRetryNum As Integer = 1
newion:
				Using bmpPage As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(resultImage.ImagePath, "FromFile")
					If bmpPage Is Nothing AndAlso File.Exists(resultImage.ImagePath) = True Then
						If iRetryNum < 3 Then
							iRetryNum += 1
							Thread.Sleep(500)
							GoTo newion
						ElseIf iRetryNum = 3 AndAlso resultImage.ImageOrigin = "EXTRACTION" Then
							Dim sFormat As String = ""
							If sPdfRenderizationFormat.StartsWith("SMART|") Then
								sFormat = sPdfRenderizationFormat.Substring(6)
							Else
								sFormat = sPdfRenderizationFormat
							End If
							Dim newImagePage As String = Path.Combine(ckConfig.RootPathGet(), "Temp\", Guid.NewGuid().ToString() & "-RENDER.png")
							If DllLibPDFBox.RenderizePageFromPDF(sFormat, resultImage.PagePath, newImagePage, errMsg) = False Then
								errMsg = "ckBatch.AddPDF Renderizing image " & resultImage.ImagePath & " Err:" & errMsg
								Return False
							End If
							resultImage.ImagePath = newImagePage
							resultImage.ImageOrigin = "RENDER_" & sFormat

							iRetryNum += 1
							Thread.Sleep(500)
							GoTo newion
						Else
							errMsg = "ckBatch.AddPDF Error loading image: " & resultImage.ImagePath
							Return False
						End If
					End If
					' oThDocumentPage is returned by reference and used after the loop to reach
					' the document that received the pages.
					If AddPageFromBitmapParams(resultImage.ImageOrigin, bmpPage, "", resultImage, createNewDoc, False,
						iSeparateEachNPages, bSeparateByBarcode, Me.WorksetName, oThBatchReleaseInstructions.FieldsList, iInsertInDoc, 0,
					   oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, False, bCalculateImagefingerprints, bRecognizeImages, oThDocumentPage, errMsg) = False Then
						Return False
					End If
					' Only the first page receives createNewDoc as passed in.
					createNewDoc = False
				End Using
			Next

			Dim iSignatures As Integer = 0
			' This branch applies when the PDF produced exactly one new document that is still the
			' last one. For example, with 2 documents before, new document 3 and a count of 3
			' afterwards. The original PDF is then copied beside the batch and linked to it, and
			' any signature, or a failed signature check, marks it protected.
			If iNewDoc > 0 AndAlso iNewDoc = DocumentsCount() Then
				Dim sSourcePath As String = WorkingPath() & "Original-" & DocumentsCount() & "-" & Guid.NewGuid.ToString() & ".PDF"
				File.Copy(imagePath, sSourcePath)
				oThDocumentPage.DocumentParentGet.DocumentOriginalFilePath = sSourcePath

				If resultInfo.bSignaturesChecked = True Then
					iSignatures = resultInfo.iSignatures
				Else
					If oThDocumentPage.DocumentParentGet.DocumentSignGet(iSignatures, errMsg) = False Then
						errMsg = "ckBatch.AddPDF: could not check for signatures. Err: " & errMsg
						Me.TrackLog("DRALANEX", "ckBatch.AddPDF", 2, 1, errMsg & " Document protected to prevent data lost!")
						oThDocumentPage.DocumentParentGet.DocumentProtected = True
					End If
				End If

				If iSignatures > 0 Then 'the document could not be split
					oThDocumentPage.DocumentParentGet.DocumentProtected = True
				End If
			Else
				' Here the pages were merged into an existing document or spread over several.
				' Signatures are read from the extraction result or from a copy via TextLayerGet;
				' an unparsable count is logged and left at 0.
				If resultInfo.bSignaturesChecked = True Then
					iSignatures = resultInfo.iSignatures
				Else
					Dim sDocOriginalPath As String = WorkingPath() & "Original-" & DocumentsCount() & "-" & Guid.NewGuid.ToString() & ".PDF"
					File.Copy(imagePath, sDocOriginalPath)

					Dim iSigns As String = ""
					If DllLibPDFBox.TextLayerGet(sDocOriginalPath, "PDFReadSignatures", Nothing, iSigns, errMsg) = True Then
						Try
							iSignatures = CInt(iSigns)
						Catch ex As Exception
							errMsg = "ckBatch.AddPDF: could not check for signatures. Err: " & errMsg
							ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkBatch.AddImagesFromPDF", 3, 3, errMsg & " Document protected to prevent data lost!")
						End Try
					End If
				End If
				' A signed PDF must not be merged, so the receiving document is protected, flagged
				' changed, and the import fails.
				If iSignatures > 0 Then
					errMsg = "ckBatch.AddPDF: document with signature addded to other document page!"
					oThDocumentPage.DocumentParentGet().DocumentProtected = True
					oThDocumentPage.DocumentParentGet().DocumentChanged = True
					Return False
				End If
			End If

			Return True
		Catch ex As Exception
			' The Catch does not return a value, so the function ends and returns False.
			errMsg = "Error adding PDF: " & ex.Message
			Me.TrackLog("DRALANEX", "ckBatch.AddPDF", 1, 1, "AddImagesFromPDF:" & errMsg)

		Finally
			' The temp folder is deleted on a background task so the caller does not wait. Only
			' errors raised while starting that task are logged here.
			Try
				If Directory.Exists(tempDir) Then
					Dim tasks As New TaskFactory()
					tasks.StartNew(Sub()
									   Directory.Delete(tempDir, True)
								   End Sub)
				End If
			Catch ex As Exception
				Me.TrackLog("DRALANEX", "ckBatch.AddPDF", 1, 1, "CleanTempDir: " & ex.Message)
			End Try
		End Try
	End Function

End Class
