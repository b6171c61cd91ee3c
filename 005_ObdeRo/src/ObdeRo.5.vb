' Drives the batch and document toolbar of the main scanning form: deleting and recognizing
' batches, deleting documents and pages, moving between documents, rebuilding the secure-file
' combo boxes, and routing toolbar clicks to those actions. Most handlers pass work to the
' thumbnail viewer oThThumbs, which holds the loaded workset, batch and current document, while
' cmbWorkSet and cmbBatches are kept matching it. The document counter textboxes clamp what is
' typed and push the number back into the viewer. Option Compare Text makes string = and <> here
' case-insensitive, so names differing only in case compare equal.
Option Compare Text
Imports ckTwain.TwainScanner
Imports DraviVo
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Data
Imports MelnoRo
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports talvaTia
Imports Functions.Security
Partial Public Class ObdeRo
    Inherits Form


    ''' <summary>
    ''' Returns True only when a batch folder or the loaded batch was removed, or when the early
    ''' jump to the cleanup label is taken. The Finally block re-enables the form and the scan
    ''' toolbar on every exit path, including early Returns.
    ''' </summary>
    Public Function BatchDelete() As Boolean

        Try
            ' With no workset or batch chosen, the method normally stops with a prompt. But if the
            ' configuration loads and its welcome-workbench value is non-empty, control jumps
            ' straight to the cleanup label with no confirmation and no viewer delete.
            If Trim(cmbWorkSet.Text) = "" OrElse Trim(cmbBatches.Text) = "" Then
                Me.Enabled = False
                Dim oConfig As ThDralanexConfig = Nothing
                Dim sConfigError As String = ""
                Dim sWarning As String = ""

                'batch is not selected
                If ThImgOps.ThGdip.DralanexConfigGet(oConfig, sConfigError, sWarning, False) Then
                    If oConfig.VisualCustomizationWellcomeWorkbench = "" Then
                    Else
                        GoTo Noneed2Check
                    End If

                End If


                ShowMsg(Localizations.ckLocalizations.PleaseSelectABatch, 0, "Dralanex Software", 0)
                Return False
            End If

            ' A batch name is typed but no batch is loaded in the thumbnail view, so the batch
            ' folder is removed recursively once the user confirms. The name is then cleared and the list
            ' reloaded, and the delete ends there.
            If oThThumbs.BatchName = "" AndAlso Trim(cmbBatches.Text) <> "" Then
                ' The path is built from the root path plus the workset and batch names, e.g.
                ' root\Batches\WS1\B7. When that folder is absent, the method falls through to the
                ' normal confirm-and-delete path.
                If Directory.Exists(Functions.ckConfig.RootPathGet & "\Batches\" & cmbWorkSet.Text & "\" & cmbBatches.Text) Then
                    If ShowMsg(Localizations.ckLocalizations.TelmerenScanDesktopText1 & cmbBatches.Text & "?" & vbCrLf & Localizations.ckLocalizations.TelmerenScanDesktopText2, 3, "Dralanex Software", 0) <> MsgBoxResult.Yes Then Return False
                    ' The True flag deletes the folder with all its files and subfolders.
                    Directory.Delete(Functions.ckConfig.RootPathGet & "\Batches\" & cmbWorkSet.Text & "\" & cmbBatches.Text, True)
                    cmbBatches.Text = ""
                    RefreshBatchList(True)
                    Return True
                End If
            End If

            Dim sError As String = ""


            ' This is the same confirmation prompt as the folder branch. Any answer other than Yes
            ' ends the method with False.
            If ShowMsg(Localizations.ckLocalizations.TelmerenScanDesktopText1 & cmbBatches.Text & "?" & vbCrLf & Localizations.ckLocalizations.TelmerenScanDesktopText2, 3, "Dralanex Software", 0) = MsgBoxResult.Yes Then
                Me.Enabled = False
                ' The viewer deletes the loaded batch itself. If it fails, the user sees the
                ' failure text and the method returns False.
                If oThThumbs.BatchDelete Then
' Shared cleanup, reached after a successful viewer delete or by the jump above.
Noneed2Check:
                    Dim sBatch As String = cmbBatches.Text
                    Dim sOrigFolder As String = txtInputFolder.Text & "\" & sBatch
                    Try
                        ' When batches come from an input folder, a source folder whose name holds
                        ' @LOCKED in any case is renamed in place. For example, B1@locked becomes
                        ' B1@DELETED. A failed rename is only logged and does not stop the
                        ' cleanup.
                        If chkInputDralanexBatches.Checked AndAlso My.Computer.FileSystem.DirectoryExists(sOrigFolder) AndAlso InStr(sBatch, "@LOCKED", CompareMethod.Text) > 0 Then
                            My.Computer.FileSystem.RenameDirectory(sOrigFolder, Replace(sBatch, "@LOCKED", "@DELETED", CompareMethod.Text))
                        End If
                    Catch ex As Exception
                        ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop.BatchPublish", 1, 1, "Error deleting Dralanex Batch origin folder: " & sOrigFolder)
                    End Try
                    ' The UI is reset before the batch list is reloaded, so the deleted batch is
                    ' no longer displayed.
                    PanelHideAll()
                    oThThumbs.ShowNothing()
                    RefreshBatchList(True)
                    ' When scripting is on, the Desktop_BatchDeleted hook runs with the viewer's
                    ' batch object and this form as named parameters. A script error is shown and
                    ' turns the result into False even though the delete already happened.
                    If chkActivateCodeScript.Checked Then
                        Dim sParamsName As New List(Of String)
                        Dim oParams As New List(Of Object)
                        sParamsName.Add("oDralanexBatch")
                        oParams.Add(oThThumbs.oThBatch)
                        sParamsName.Add("oObdeRo")
                        oParams.Add(Me)

                        If Scripting_Execute(txtCodeScript.Text, "Desktop_BatchDeleted", True, sParamsName, oParams, False, sError, 0, 0) Then

                        Else
                            ShowMsg(sError, MessageBoxButtons.OK, "Dralanex Software", 0)
                            Return False
                        End If
                    End If
                    Return True
                Else
                    ShowMsg(Localizations.ckLocalizations.TelmerenScanDesktopText3, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            ShowMsg("BathDelete: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        Finally
            Me.Enabled = True
            tsScanDocuments.Enabled = True
        End Try
    End Function


    ''' <summary>
    ''' Asks for confirmation, marks every document of the loaded batch AVAILABLE, and then hands
    ''' the batch to the viewer's asynchronous recognition. Any answer but Yes, or an exception,
    ''' leaves the function without a Return, so it yields False.
    ''' </summary>
    Public Function BatchRecognize() As Boolean

        Try
            If Trim(cmbWorkSet.Text) = "" OrElse Trim(cmbBatches.Text) = "" Then
                ShowMsg(Localizations.ckLocalizations.PleaseSelectABatch, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If


            Dim sError As String = ""


            If ShowMsg("Desea reconocer en segundo plano el lote? El mismo volvera a estar disponible una vez finalizado el reconocimiento!", MessageBoxButtons.YesNoCancel, "Dralanex Software", 0) = MsgBoxResult.[Yes] Then

                Dim oDoc As ckDoc
                ' The state is reset before the async call, so recognition starts from AVAILABLE
                ' for every document.
                For Each oDoc In oThThumbs.oThBatch.Documents
                    oDoc.DocumentState = "AVAILABLE"
                Next

                ' On success, only the batch list is refreshed here, because recognition continues
                ' in the background. The error text is appended straight after the fixed prefix.
                If oThThumbs.BatchRecognizeAsync(sError) Then
                    RefreshBatchList(True)
                    Return True
                Else
                    ShowMsg("BatchRecognizeDoc" & sError, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If


            End If
        Catch ex As Exception
            ShowMsg("BatchRecognize: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the viewer's current document after a Yes answer. Nothing happens when no document
    ''' is selected.
    ''' </summary>
    Public Sub DocsDeleteCurrentDoc()
        Dim sError As String = ""
        ' CurrentDocument is 1-based here, so 0 or less means no document is selected.
        If oThThumbs.CurrentDocument > 0 Then
            If ShowMsg(Localizations.ckLocalizations.TelmerenScanDesktopText19 & vbCrLf & Localizations.ckLocalizations.TelmerenScanDesktopText20, MessageBoxButtons.YesNoCancel, Localizations.ckLocalizations.TelmerenScanDesktopText21, 0) = MsgBoxResult.Yes Then
                If oThThumbs.DocumentDelete(sError) Then
                Else
                    ShowMsg(sError, MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the pages selected in the viewer with no confirmation. Only a failure produces a
    ''' message.
    ''' </summary>
    Public Sub PagesDeleteSelected()
        Dim sError As String = ""
        If oThThumbs.PagesDeleteSelected(sError) Then
        Else
            ShowMsg(sError, MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Sub

    ''' <summary>
    ''' Grants access only when secure-file authentication is active, a user is logged in with admin
    ''' rights, and the AllowShowSecrets setting is present. Any exception is tracked and treated as
    ''' a denial.
    ''' </summary>
    Private Function CanRevealSecrets() As Boolean
        Try
            If Not _bSecFilesAuthActive Then Return False

            If oUserCredentials Is Nothing OrElse Not oUserCredentials.bIsAdmin Then Return False

            ' The setting is first checked by its pipe-delimited key. If that check fails, the
            ' flag is passed to a general-settings read of AllowShowSecrets with False as the
            ' default, and the method returns whatever the flag then holds.
            Dim bSettingExists As Boolean = Functions.ckConfig.ConfigGeneralSettingsExists("|AllowShowSecrets|")
            If Not bSettingExists Then
                Functions.ckConfig.ConfigGeneralSettingsGet("AllowShowSecrets", bSettingExists, False)
            End If

            Return bSettingExists

        Catch z As Exception
            Functions.ckConfig.TrackEx(z)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the connection and secure-file combo boxes from the current secure-file lists. Each
    ''' combo keeps the text that was in it before the rebuild, even when that text is no longer a
    ''' list item. Exceptions are tracked and swallowed.
    ''' </summary>
    Public Function UpdateSecFilesFields()
        Try
            ' These are database secure-file names, listed in the SQL combos behind
            ' SQL_SECFILE_PREFIX.
            Dim aSecFileNames As List(Of String) = (New SecFileDatabase).getList
            'updating actual combo values
            Dim sOldData As String = cmbThubanInputMode.Text
            cmbThubanInputMode.Items.Clear()
            cmbThubanInputMode.Items.Add("[Integrated]")
            ' These names feed the Thuban input and publish combos directly. In the SQL combos
            ' they appear as variants of the built-in Thuban modes, e.g. entry X adds ThubanQuery
            ' X and ThubanExecSp X.
            Dim aSecFileThubanNames As List(Of String) = (New SecFileThuban).getList
            For Each sName As String In aSecFileThubanNames
                cmbThubanInputMode.Items.Add(sName)
            Next
            cmbThubanInputMode.Text = sOldData
            'updating actual combo values
            sOldData = txt_SQLSeverType.Text
            txt_SQLSeverType.Items.Clear()
            txt_SQLSeverType.Items.Add("MS SQL Server")
            txt_SQLSeverType.Items.Add("MySQL")
            txt_SQLSeverType.Items.Add("ODBC")
            txt_SQLSeverType.Items.Add("ThubanQuery")
            txt_SQLSeverType.Items.Add("ThubanExecSp")
            For Each sName As String In aSecFileThubanNames
                txt_SQLSeverType.Items.Add("ThubanQuery " & sName)
                txt_SQLSeverType.Items.Add("ThubanExecSp " & sName)
            Next
            For Each sName As String In aSecFileNames
                txt_SQLSeverType.Items.Add(SQL_SECFILE_PREFIX & sName)
            Next
            txt_SQLSeverType.Text = sOldData

            'updating actual combo values
            sOldData = cmbOutputSQLCommand.Text
            cmbOutputSQLCommand.Items.Clear()
            cmbOutputSQLCommand.Items.Add("MS SQL Server")
            cmbOutputSQLCommand.Items.Add("MySQL")
            cmbOutputSQLCommand.Items.Add("ODBC")
            cmbOutputSQLCommand.Items.Add("ThubanExecSp")
            For Each sName As String In aSecFileThubanNames
                cmbOutputSQLCommand.Items.Add("ThubanExecSp " & sName)
            Next
            For Each sName As String In aSecFileNames
                cmbOutputSQLCommand.Items.Add(SQL_SECFILE_PREFIX & sName)
            Next
            cmbOutputSQLCommand.Text = sOldData

            'updating actual combo values
            sOldData = cmbThubanPublishMode.Text
            cmbThubanPublishMode.Items.Clear()
            cmbThubanPublishMode.Items.Add("[Integrated]")
            For Each sName As String In aSecFileThubanNames
                cmbThubanPublishMode.Items.Add(sName)
            Next
            cmbThubanPublishMode.Text = sOldData


            aSecFileNames = (New SecFileDralanex).getList
            aSecFileNames = (New SecFileAmazon).getList
            ' Only the Amazon list reaches a combo here, since it replaces the value assigned just
            ' before it. The same list object then fills the combos that share a provider.
            FillComboBox(cmbOutputAmazonSecFile, aSecFileNames)

            aSecFileNames = (New SecFileSharepoint).getList
            FillComboBox(cmbOutputSharepointSecFile, aSecFileNames)
            FillComboBox(cmbSharepointInputSecFile, aSecFileNames)

            aSecFileNames = (New SecFileAzure).getList
            FillComboBox(cmbEmailInputSecFile, aSecFileNames)
            FillComboBox(cmbOutputEmailSecFile, aSecFileNames)

            aSecFileNames = (New SecFileSftp).getList
            FillComboBox(cmbInputFtpSecFile, aSecFileNames)
            FillComboBox(cmbExportToFTPSecFile, aSecFileNames)

        Catch z As Exception
            Functions.ckConfig.TrackEx(z)
        End Try
    End Function

    ''' <summary>
    ''' Replaces a combo's items with the given names while keeping its current text. A Nothing list
    ''' simply leaves the combo empty.
    ''' </summary>
    Private Function FillComboBox(ccmb As ComboBox, asecFileNames As List(Of String))
        'updating actual combo values
        Dim sOldData As String = ccmb.Text
        ccmb.Items.Clear()
        If Not asecFileNames Is Nothing Then
            For Each sName As String In asecFileNames
                ccmb.Items.Add(sName)
            Next
        End If
        ' Setting Text after Clear restores what the user had, even if that value is not among the
        ' new items.
        ccmb.Text = sOldData
    End Function

    ''' <summary>
    ''' A click on the batch combo scans for batches not yet listed before the drop-down is used.
    ''' </summary>
    Private Sub OnRefreshClick(sender As Object, e As EventArgs) Handles cmbBatches.Click
        AddMissingBatches()
    End Sub

    Private Sub OnNewScanClick(sender As Object, e As EventArgs) Handles btnScanBatch.Click
        Scanning_Start("New")
    End Sub

    ''' <summary>
    ''' After the workset combo gets focus or the scanner closes, focus goes back to the document
    ''' counter so keyboard navigation keeps working.
    ''' </summary>
    Private Sub OnDocCurrentEntered() Handles cmbWorkSet.GotFocus, oThTwain.TwainScannerClosed
        txtDocCurrent.Focus()
    End Sub

    Private Sub OnDocCurrentActivated(sender As Object, e As EventArgs) Handles cmbBatches.GotFocus
        txtDocCurrent.Focus()
    End Sub

    ''' <summary>
    ''' Reacts only when the combos differ from what the viewer holds, or when no batch is chosen.
    ''' It loads and applies the chosen workset configuration, or hides the workset tab when the
    ''' workset is cleared.
    ''' </summary>
    Private Sub OnWorkSetOrBatchChanged(sender As Object, e As EventArgs) Handles cmbWorkSet.SelectedIndexChanged
        Dim sError As String = ""
        If cmbWorkSet.Text <> oThThumbs.WorkSet OrElse cmbBatches.Text <> oThThumbs.BatchName OrElse cmbBatches.Text = "" Then
            If cmbWorkSet.Text <> "" Then
                ' The viewer is added to the form once, just below the toolbar, and the flag stops
                ' it from being added again.
                If Not bThthumbsPlaced Then
                    Me.Controls.Add(oThThumbs)
                    oThThumbs.Top = tsScanDocuments.Height
                    oThThumbs.Left = 0
                    bThthumbsPlaced = True
                End If
                WorksetConfigurationGet(cmbWorkSet.Text, "")
                WorksetConfigurationApply(sError)
                RefreshBatchList(True)
                oThThumbs.ShowNothing()
                ' A workset with exactly one batch has that batch selected automatically, except
                ' in service mode. Setting the text may in turn raise the batch selection handler.
                If cmbBatches.Items.Count = 1 AndAlso Not chkService.Checked Then
                    cmbBatches.Text = CStr(cmbBatches.Items(0))
                End If
                ResizeControls()
                TabConfigWorksetConfig.Enabled = True
                TabConfigWorksetConfig.Visible = True
            Else
                RefreshBatchList(True)
                oThThumbs.ShowNothing()
                TabConfigWorksetConfig.Enabled = False
                TabConfigWorksetConfig.Visible = False
            End If
            txtDocCurrent.Focus()
        End If
    End Sub

    ''' <summary>
    ''' An empty batch selection hides the panels and blanks the viewer. Otherwise the viewer is
    ''' asked to load the chosen batch if it differs from the one already loaded.
    ''' </summary>
    Private Sub OnBatchSelectionChanged(sender As Object, e As EventArgs) Handles cmbBatches.SelectedIndexChanged
        If cmbBatches.Text = "" Then
            PanelHideAll()
            oThThumbs.ShowNothing()
            Exit Sub
        End If
        If cmbBatches.Text <> oThThumbs.BatchName OrElse cmbWorkSet.Text <> oThThumbs.WorkSet Then
            oThThumbs.BatchName = cmbBatches.Text
            ' If loading fails, the viewer's BatchName stays empty, so the combo is cleared to
            ' keep the two in step.
            If oThThumbs.BatchName = "" Then
                cmbBatches.Text = ""
            End If
            PanelHideAll()
        End If
    End Sub

    Private Sub OnPrevDocClick(sender As Object, e As EventArgs) Handles btnDocPrev.Click
        oThThumbs.GotoPrevDoc()
        txtDocCurrent.Focus()
    End Sub

    Private Sub OnNextDocClick(sender As Object, e As EventArgs) Handles btnDocNext.Click
        oThThumbs.GotoNextDoc()
        txtDocCurrent.Focus()
    End Sub

    Private Sub OnBatchPublishClick(sender As Object, e As EventArgs) Handles btnBatchRelease.Click
        BatchPublish(True, False)
    End Sub

    Private Sub OnBatchRecognizeClick(sender As Object, e As EventArgs) Handles btnBatchRecognize.Click
        BatchRecognize()
    End Sub

    Private Sub OnBatchDeleteClick(sender As Object, e As EventArgs) Handles btnBatchDelete.Click
        BatchDelete()
    End Sub

    Private Sub OnBatchImportClick(sender As Object, e As EventArgs) Handles btnBatchImportFromFs.Click
        BatchImportFromDir()
    End Sub

    Private Sub OnBatchNewClick(sender As Object, e As EventArgs) Handles btnBatchNew.Click
        BatchNew("", True)
    End Sub

    Private Sub OnDeleteDocClick(sender As Object, e As EventArgs) Handles btnDocumentDelete.Click
        DocsDeleteCurrentDoc()
    End Sub

    Private Sub OnFirstDocClick(sender As Object, e As EventArgs) Handles btnDocFirst.Click
        ' The viewer numbers documents from 1, so the first document is 1 and the last equals the
        ' batch document count.
        oThThumbs.CurrentDocument = 1
        txtDocCurrent.Focus()
    End Sub

    Private Sub OnLastDocClick(sender As Object, e As EventArgs) Handles btnDocLast.Click
        oThThumbs.CurrentDocument = oThThumbs.BatchDocumentsCount()
        txtDocCurrent.Focus()
    End Sub

    Private Sub OnThumbsViewSecondClick(sender As Object, e As EventArgs) Handles btnPreviewRight.Click
        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.Right
    End Sub

    Private Sub OnThumbsViewFifthClick(sender As Object, e As EventArgs) Handles btnPreviewDown.Click
        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.Down
    End Sub

    Private Sub OnThumbsViewFirstClick(sender As Object, e As EventArgs) Handles btnPreviewHide.Click
        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.Hide
    End Sub

    ''' <summary>
    ''' On losing focus, the counter is normalised. Non-numeric text is reduced with Val (12abc
    ''' gives 12, abc gives 0), values above the document count are capped, and 0 becomes 1, or
    ''' empty text when the batch has no documents. An exception empties the field.
    ''' </summary>
    Private Sub OnDocCurrentValidating(sender As Object, e As EventArgs) Handles txtDocCurrent.LostFocus
        Try
            If Not IsNumeric(txtDocCurrent.Text) Then
                txtDocCurrent.Text = CStr(Val(txtDocCurrent.Text))
            End If
            If Val(txtDocCurrent.Text) > oThThumbs.oThBatch.DocumentsCount() Then
                txtDocCurrent.Text = CStr(oThThumbs.oThBatch.DocumentsCount())
            End If
            If Val(txtDocCurrent.Text) = 0 Then
                If oThThumbs.oThBatch.DocumentsCount() = 0 Then
                    txtDocCurrent.Text = ""
                Else
                    txtDocCurrent.Text = CStr(1)
                End If
            End If
        Catch ex As Exception
            txtDocCurrent.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every text change. It clamps the counter against the total shown beside it, e.g. 9
    ''' with a total of 5 becomes 5 and -2 becomes 1. It then moves the viewer to that document and
    ''' widens the box for long numbers. Errors are swallowed.
    ''' </summary>
    Private Sub OnDocCurrentValidated(sender As Object, e As EventArgs) Handles txtDocCurrent.TextChanged
        Try
            ' Focus is captured first so that the toolbar item can be reselected at the end if the
            ' user was typing.
            Dim bFocused As Boolean = txtDocCurrent.Focused
            If Val(txtDocsTotal.Text) <> 0 Then
                If txtDocsTotal.Text.ToString = "" AndAlso Val(txtDocCurrent.Text) <> 0 Then
                    txtDocCurrent.Text = ""
                Else
                    If Val(txtDocCurrent.Text) < 1 AndAlso Val(txtDocCurrent.Text) <> 1 Then
                        txtDocCurrent.Text = CStr(1)
                    End If
                    If Val(txtDocCurrent.Text) > Val(txtDocsTotal.Text) AndAlso Val(txtDocCurrent.Text) <> Val(txtDocsTotal.Text) Then
                        txtDocCurrent.Text = txtDocsTotal.Text
                    End If
                End If
            Else
                txtDocsTotal.Text = ""
                If txtDocCurrent.Text <> "" Then
                    txtDocCurrent.Text = ""
                End If
            End If
            ' The viewer is only updated when the number really changed, which avoids reloading
            ' the same document on every keystroke.
            If Val(txtDocCurrent.Text) <> oThThumbs.CurrentDocument Then
                oThThumbs.CurrentDocument = CInt(Val(txtDocCurrent.Text))
            End If
            ' The width grows with the digit count: 4 digits give CInt(40*4/3) = 53 pixels and 6
            ' digits give 80, while up to 3 digits stay at 40.
            If txtDocCurrent.TextLength > 3 Then
                txtDocCurrent.AutoSize = False
                txtDocCurrent.Width = CInt(40 * txtDocCurrent.TextLength / 3)
            Else
                txtDocCurrent.Width = 40
                txtDocCurrent.AutoSize = False
            End If
            If bFocused Then
                tsScanDocuments.Items(txtDocCurrent.Name).Select()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same validation on each key release. Calls from another thread are first sent back
    ''' to the UI thread through BeginInvoke.
    ''' </summary>
    Private Sub OnDocCurrentKeyDown(sender As Object, e As KeyEventArgs) Handles txtDocCurrent.KeyUp
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Sub() OnDocCurrentKeyDown(sender, e)))
                Exit Sub
            End If
            OnDocCurrentValidated(sender, e)
            txtDocCurrent.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resizes the total box with the same rule as the counter, 40 pixels up to 3 characters and 40
    ''' per 3 characters beyond. Calls from other threads are first sent to the UI thread.
    ''' </summary>
    Private Sub OnDocsTotalResized(sender As Object, e As EventArgs) Handles txtDocsTotal.TextChanged
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Sub() OnDocsTotalResized(sender, e)))
                Exit Sub
            End If
            If txtDocsTotal.TextLength > 3 Then
                txtDocsTotal.AutoSize = False
                txtDocsTotal.Width = CInt(40 * txtDocsTotal.TextLength / 3)
            Else
                txtDocsTotal.Width = 40
                txtDocsTotal.AutoSize = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnShowLicencesClick(sender As Object, e As EventArgs) Handles lblPurchasePro.Click
        ThCrypto.ShowLicencesForm("", False)
    End Sub

    Private Sub OnOpenWikiClick(sender As Object, e As EventArgs) Handles btnHelp.Click
        Try
            ' The help address is stored encoded in the address book and decoded before it is
            ' opened. Failures, including a missing logged-in user, are ignored.
            Functions.ckConfig.ShellShowExternalURL(oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLDralanexWiki))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the application settings dialog modally while the form is disabled. The dialog is kept
    ''' on top when this form is.
    ''' </summary>
    Private Sub OnConfigAppClick(sender As Object, e As EventArgs) Handles btnConfigApp.Click
        Try
            Me.Enabled = False
            Dim oFrm As New frmConfigApp(Me)
            If Me.TopMost Then
                oFrm.TopMost = True
            End If
            ' The working path is saved before the dialog opens. If it changes, the batch and
            ' workset selections no longer point anywhere, so both are cleared, the workset
            ' configuration is reset, and the workset lists are reloaded.
            Dim sOldWorkingPath As String = Functions.ckConfig.oDralanexConfig.GeneralWorkingPath
            oFrm.ShowDialog()
            If sOldWorkingPath <> Functions.ckConfig.oDralanexConfig.GeneralWorkingPath Then
                cmbBatches.Items.Clear()
                cmbBatches.Text = ""
                OnBatchSelectionChanged(Nothing, Nothing)
                cmbWorkSet.Text = ""
                WorksetConfigurationClear("")
                WorkSetRefreshList(cmbWorkSet)
                WorkSetRefreshList()
            End If
            ' The secure-file combos and visual customization are refreshed after every dialog
            ' close, whether or not anything changed.
            UpdateSecFilesFields()
            Dralanex_VisualCustomization("DralanexDefaultGenerated", Me, Nothing, Nothing, Nothing, Nothing, "")
        Catch ex As Exception
            ShowMsg("ConfigAppShow: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The output resolution and compression controls are editable only while reformatting of
    ''' output is checked.
    ''' </summary>
    Private Sub OnOutputReformatCheckedChanged(sender As Object, e As EventArgs) Handles chk_OutputReformat.CheckedChanged
        nup_OutputResolutionX.Enabled = chk_OutputReformat.Checked
        nup_OutputResolutionY.Enabled = chk_OutputReformat.Checked
        cmb_OutputCompressionType.Enabled = chk_OutputReformat.Checked
    End Sub


End Class
