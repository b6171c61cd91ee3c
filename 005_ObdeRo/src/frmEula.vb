Option Compare Text

Public Class frmEula
    ''' <summary>
    ''' Supplies the agreement text, its current language code and loading in another language.
    ''' Every text getter below reads its code, so all labels follow whatever language it last
    ''' loaded.
    ''' </summary>
    Private oEula As ThEulaManager
    ''' <summary>
    ''' Set once the end of the text has been seen. It gates the acceptance box and is cleared again
    ''' on every language change.
    ''' </summary>
    Private bReachedBottom As Boolean = False
    ''' <summary>
    ''' Stays False while InitializeForm runs, because selecting the first dropdown entry raises
    ''' SelectedIndexChanged before the other controls have been created.
    ''' </summary>
    Private bUiReady As Boolean = False

    ''' <summary>
    ''' Item1 is the code compared with the manager's LanguageCode and Item2 the name shown in the
    ''' dropdown. Dropdown indexes match list indexes, and the English fallback in
    ''' SelectLanguageInDropdown relies on "en" sitting at index 1.
    ''' </summary>
    Private ReadOnly SUPPORTED_LANGUAGES As New List(Of Tuple(Of String, String)) From {
        Tuple.Create("es", "Español"),
        Tuple.Create("en", "English"),
        Tuple.Create("pt", "Português"),
        Tuple.Create("de", "Deutsch"),
        Tuple.Create("it", "Italiano"),
        Tuple.Create("zh-Hans", "中文")
    }

    ''' <summary>
    ''' The manager is stored before InitializeForm because the title and every control text are
    ''' read from its current language.
    ''' </summary>
    Public Sub New(eula As ThEulaManager)
        MyBase.New()
        oEula = eula
        Me.InitializeForm()
    End Sub

    Private Sub InitializeForm()
        Me.Text = GetEulaTitle()
        Me.Size = New Size(900, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(700, 500)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = True
        ' With no control box there is no close button, so the dialog ends only through Accept,
        ' Decline (Esc is routed to it below) or a load error.
        Me.ControlBox = False

        ' Language selector dropdown (top-right corner)
        cmbLanguage = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(Me.ClientSize.Width - 130, 10),
            .Size = New Size(115, 25),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        ' Items are added in list order so that a dropdown index can be used directly as an index
        ' into SUPPORTED_LANGUAGES.
        For Each lang In SUPPORTED_LANGUAGES
            cmbLanguage.Items.Add(lang.Item2)
        Next
        ' Runs while bUiReady is still False, so the change event this selection raises is
        ' ignored.
        SelectLanguageInDropdown()
        Me.Controls.Add(cmbLanguage)

        ' RichTextBox for EULA content
        rtbContent = New RichTextBox With {
            .Location = New Point(10, 45),
            .Size = New Size(Me.ClientSize.Width - 20, Me.ClientSize.Height - 145),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .ReadOnly = True,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.Fixed3D,
            .ScrollBars = RichTextBoxScrollBars.Vertical,
            .WordWrap = True,
            .DetectUrls = True,
            .HideSelection = True,
            .Font = New Font("Segoe UI", 10)
        }
        Me.Controls.Add(rtbContent)

        ' Scroll hint label
        lblScrollHint = New Label With {
            .Text = GetScrollHintText(),
            .Location = New Point(10, Me.ClientSize.Height - 95),
            .Size = New Size(Me.ClientSize.Width - 20, 20),
            .ForeColor = Color.DarkOrange,
            .Font = New Font("Segoe UI", 9, FontStyle.Italic),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(lblScrollHint)

        ' Acceptance checkbox (disabled until scrolled to bottom)
        chkAccept = New CheckBox With {
            .Text = GetAcceptText(),
            .Location = New Point(15, Me.ClientSize.Height - 70),
            .Size = New Size(Me.ClientSize.Width - 30, 25),
            .Enabled = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font("Segoe UI", 10)
        }
        Me.Controls.Add(chkAccept)

        ' Accept button (disabled until checkbox is checked)
        btnAccept = New Button With {
            .Text = GetAcceptButtonText(),
            .Location = New Point(Me.ClientSize.Width - 200, Me.ClientSize.Height - 40),
            .Size = New Size(90, 30),
            .Enabled = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .DialogResult = DialogResult.None
        }
        Me.Controls.Add(btnAccept)

        ' Decline button (closes the dialog after confirmation)
        btnDecline = New Button With {
            .Text = GetDeclineButtonText(),
            .Location = New Point(Me.ClientSize.Width - 105, Me.ClientSize.Height - 40),
            .Size = New Size(90, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .DialogResult = DialogResult.None
        }
        Me.Controls.Add(btnDecline)

        ' Enter and Esc are routed to these buttons, so Esc still goes through the decline
        ' confirmation instead of closing at once.
        Me.AcceptButton = btnAccept
        Me.CancelButton = btnDecline

        ' Mark UI as ready for language changes
        bUiReady = True
    End Sub

    ''' <summary>
    ''' Compares the manager's code with each list entry; under Option Compare Text the comparison
    ''' ignores case. A code not in the list selects English. Setting SelectedIndex can raise
    ''' SelectedIndexChanged, which stops early when the code equals the loaded one.
    ''' </summary>
    Private Sub SelectLanguageInDropdown()
        For i = 0 To SUPPORTED_LANGUAGES.Count - 1
            If SUPPORTED_LANGUAGES(i).Item1 = oEula.LanguageCode Then
                cmbLanguage.SelectedIndex = i
                Return
            End If
        Next
        ' Default to English (index 1)
        cmbLanguage.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Content is loaded here rather than in the constructor, so a failure can show a message and
    ''' close the form with a Cancel result.
    ''' </summary>
    Private Sub frmEula_Load(_sender As Object, _e As EventArgs) Handles MyBase.Load
        Try
            LoadEulaContent()
            CheckIfAlreadyAtBottom()
        Catch ex As Exception
            MessageBox.Show($"Error loading EULA: {ex.Message}", "Captika", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Set before Close so the code that showed the dialog sees Cancel, not an acceptance.
            DialogResult = DialogResult.Cancel
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Text that starts with "{\rtf" once leading whitespace is trimmed is loaded as RTF, and
    ''' anything else as plain text. Null or empty content shows a fixed placeholder.
    ''' </summary>
    Private Sub LoadEulaContent()
        Dim rtfContent As String = oEula.RtfContent

        If String.IsNullOrEmpty(rtfContent) Then
            rtbContent.Text = "EULA content not available."
            ' Leaves before the scroll reset below, since the placeholder needs no repositioning.
            Exit Sub
        End If

        If rtfContent.TrimStart().StartsWith("{\rtf") Then
            rtbContent.Rtf = rtfContent
        Else
            rtbContent.Text = rtfContent
        End If

        ' Scroll to top
        rtbContent.SelectionStart = 0
        rtbContent.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Queued with BeginInvoke, so it runs later on the UI thread after Load or the language change
    ''' handler has returned.
    ''' </summary>
    Private Sub CheckIfAlreadyAtBottom()
        BeginInvoke(New Action(Sub()
            Try
                rtbContent.SelectionStart = rtbContent.TextLength
                rtbContent.ScrollToCaret()
                ' After the caret is moved to the end, the last character's Y is compared with the
                ' visible height. The view is then moved back to the top whatever the outcome.
                Dim lastCharPos As Point = rtbContent.GetPositionFromCharIndex(rtbContent.TextLength)
                If lastCharPos.Y <= rtbContent.ClientSize.Height Then
                    OnReachedBottom()
                End If
                rtbContent.SelectionStart = 0
                rtbContent.ScrollToCaret()
            Catch ' Ignore any issues with scrolling check
            End Try
        End Sub))
    End Sub

    ''' <summary>
    ''' Runs on every vertical scroll until the bottom is reached. After that the flag skips the
    ''' work.
    ''' </summary>
    Private Sub rtbContent_VScroll(sender As Object, e As EventArgs) Handles rtbContent.VScroll
        If Not bReachedBottom Then
            Try
                ' Check if the last visible character is near the end
                Dim lastVisibleChar As Integer = rtbContent.GetCharIndexFromPosition(
                    New Point(rtbContent.ClientSize.Width - 5, rtbContent.ClientSize.Height - 5))
                Dim totalLength As Integer = rtbContent.TextLength
                ' Takes the later of two cut-offs. For 10000 characters, Max(9900, 9500) = 9900,
                ' so the last 100 characters decide. For 1000 characters, Max(900, 950) = 950, so
                ' the last 5% decides. The two are equal at 2000 characters.
                Dim threshold As Integer = Math.Max(totalLength - 100, CInt(totalLength * 0.95)) ' last 100 chars or 5%

                If lastVisibleChar >= threshold Then
                    OnReachedBottom()
                End If
            Catch ' Ignore scroll position errors
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shared by the scroll handler and the initial bottom check. The guard makes repeat calls
    ''' harmless, so the hint changes once per loaded text.
    ''' </summary>
    Private Sub OnReachedBottom()
        If bReachedBottom Then Exit Sub

        bReachedBottom = True
        ' Only the box is unlocked here; Accept stays disabled until the box is ticked.
        chkAccept.Enabled = True
        lblScrollHint.Text = GetAcceptAvailableText()
        lblScrollHint.ForeColor = Color.DarkGreen
    End Sub

    Private Sub chkAccept_CheckedChanged(sender As Object, e As EventArgs) Handles chkAccept.CheckedChanged
        ' Unticking disables Accept again, so the button is enabled exactly while the box is
        ' ticked.
        btnAccept.Enabled = chkAccept.Checked
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        ' The result is set before Close so the dialog returns OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnDecline_Click(sender As Object, e As EventArgs) Handles btnDecline.Click
        ' The second button (No) is the default, so pressing Enter on the prompt keeps the
        ' agreement open.
        Dim response = MessageBox.Show(Me, GetDeclineConfirmationText(),
            "Captika", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If response = DialogResult.Yes Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

    Private Sub cmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLanguage.SelectedIndexChanged
        ' Ignores events raised while the form is still being built, and any index outside the
        ' language list.
        If Not bUiReady OrElse cmbLanguage.SelectedIndex < 0 OrElse cmbLanguage.SelectedIndex >= SUPPORTED_LANGUAGES.Count Then
            Exit Sub
        End If

        Dim selectedCode = SUPPORTED_LANGUAGES(cmbLanguage.SelectedIndex).Item1
        ' Picking the language already loaded stops here. This includes the re-selection done
        ' below after a failed or substituted load, so no reload loop starts.
        If selectedCode = oEula.LanguageCode Then
            Exit Sub
        End If

        ' Load EULA in new language
        Dim errMsg As String = ""
        ' The manager is asked first, and form state is reset only after a successful load. On
        ' failure the current text, tick and unlocked state are kept.
        If Not oEula.Load(selectedCode, errMsg) Then
            MessageBox.Show(Me, $"Could not load EULA in the selected language: {errMsg}",
                "Captika", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Puts the dropdown back on the language that is still loaded.
            SelectLanguageInDropdown()
            Exit Sub
        End If

        ' If requested language was not available, the manager fell back to a default language
        If oEula.LanguageCode <> selectedCode Then
            ' The manager reported success but loaded another language. The dropdown is moved to
            ' that language, and the reset below still runs.
            MessageBox.Show(Me, $"EULA content not available in the selected language. Showing default ({oEula.LanguageCode}) instead.",
                "Captika", MessageBoxButtons.OK, MessageBoxIcon.Information)
            SelectLanguageInDropdown()
        End If

        ' Reset form state for new language
        bReachedBottom = False
        ' If the box was ticked, this raises CheckedChanged, which also disables Accept.
        chkAccept.Checked = False
        chkAccept.Enabled = False
        btnAccept.Enabled = False
        ' Texts are rebuilt from the manager's current code, which may be the fallback rather than
        ' the language picked.
        Me.Text = GetEulaTitle()
        lblScrollHint.Text = GetScrollHintText()
        lblScrollHint.ForeColor = Color.DarkOrange

        ' Update UI control texts for the new language
        chkAccept.Text = GetAcceptText()
        btnAccept.Text = GetAcceptButtonText()
        btnDecline.Text = GetDeclineButtonText()

        ' The reached-bottom flag was cleared above, so the new text must be scrolled to the end
        ' again before acceptance unlocks.
        LoadEulaContent()
        CheckIfAlreadyAtBottom()
    End Sub

    ''' <summary>
    ''' Each text getter switches on the manager's code and returns English for any code not listed.
    ''' Under Option Compare Text these Case matches ignore case.
    ''' </summary>
    Private Function GetEulaTitle() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "Contrato de Licencia - Captika"
            Case "pt" : Return "Contrato de Licença - Captika"
            Case "de" : Return "Lizenzvereinbarung - Captika"
            Case "it" : Return "Contratto di Licenza - Captika"
            Case "zh-Hans" : Return "许可协议 - Captika"
            Case Else : Return "License Agreement - Captika"
        End Select
    End Function

    ''' <summary>
    ''' Shown in orange at start-up and again after every language change, until the end of the text
    ''' is reached.
    ''' </summary>
    Private Function GetScrollHintText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "▼ Desplácese hasta el final del contrato para poder aceptarlo"
            Case "pt" : Return "▼ Role até o final do contrato para poder aceitá-lo"
            Case "de" : Return "▼ Bitte scrollen Sie bis zum Ende der Vereinbarung, um sie zu akzeptieren"
            Case "it" : Return "▼ Scorrere fino alla fine del contratto per poterlo accettare"
            Case "zh-Hans" : Return "▼ 请滚动至协议末尾以启用接受选项"
            Case Else : Return "▼ Please scroll to the end of the agreement to enable acceptance"
        End Select
    End Function

    ''' <summary>
    ''' Replaces the scroll hint, in green, once the end of the text has been reached.
    ''' </summary>
    Private Function GetAcceptAvailableText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "Puede tildar la casilla de aceptación"
            Case "pt" : Return "Você pode marcar a caixa de aceitação"
            Case "de" : Return "Sie können nun das Kontrollkästchen ankreuzen"
            Case "it" : Return "Ora è possibile selezionare la casella di accettazione"
            Case "zh-Hans" : Return "您现在可以勾选接受框"
            Case Else : Return "You may now check the acceptance box"
        End Select
    End Function

    ''' <summary>
    ''' Label for the acceptance box, which only becomes clickable after the end is reached.
    ''' </summary>
    Private Function GetAcceptText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "He leído y acepto los términos del Contrato de Licencia"
            Case "pt" : Return "Li e aceito os termos do Contrato de Licença"
            Case "de" : Return "Ich habe die Bedingungen der Lizenzvereinbarung gelesen und akzeptiere sie"
            Case "it" : Return "Ho letto e accetto i termini del Contratto di Licenza"
            Case "zh-Hans" : Return "我已阅读并接受许可协议的条款"
            Case Else : Return "I have read and accept the terms of the License Agreement"
        End Select
    End Function

    ''' <summary>
    ''' Caption for the button that closes the dialog with OK.
    ''' </summary>
    Private Function GetAcceptButtonText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "Aceptar"
            Case "pt" : Return "Aceitar"
            Case "de" : Return "Akzeptieren"
            Case "it" : Return "Accetta"
            Case "zh-Hans" : Return "接受"
            Case Else : Return "Accept"
        End Select
    End Function

    ''' <summary>
    ''' Caption for the button that opens the decline confirmation rather than closing directly.
    ''' </summary>
    Private Function GetDeclineButtonText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "Rechazar"
            Case "pt" : Return "Recusar"
            Case "de" : Return "Ablehnen"
            Case "it" : Return "Rifiuta"
            Case "zh-Hans" : Return "拒绝"
            Case Else : Return "Decline"
        End Select
    End Function

    ''' <summary>
    ''' Two line breaks separate the consequence from the question, which is answered with the Yes
    ''' and No buttons of the prompt.
    ''' </summary>
    Private Function GetDeclineConfirmationText() As String
        Select Case oEula.LanguageCode
            Case "es" : Return "Si rechaza el contrato de licencia, Captika se cerrará y no podrá utilizarse." & vbCrLf & vbCrLf & "¿Desea rechazar el contrato?"
            Case "pt" : Return "Se você recusar o contrato de licença, o Captika será fechado e não poderá ser utilizado." & vbCrLf & vbCrLf & "Deseja recusar o contrato?"
            Case "de" : Return "Wenn Sie die Lizenzvereinbarung ablehnen, wird Captika geschlossen und kann nicht verwendet werden." & vbCrLf & vbCrLf & "Möchten Sie die Vereinbarung ablehnen?"
            Case "it" : Return "Se si rifiuta il contratto di licenza, Captika verrà chiuso e non potrà essere utilizzato." & vbCrLf & vbCrLf & "Si desidera rifiutare il contratto?"
            Case "zh-Hans" : Return "如果您拒绝许可协议,Captika 将关闭且无法使用。" & vbCrLf & vbCrLf & "您确定要拒绝此协议吗?"
            Case Else : Return "If you decline the License Agreement, Captika will close and cannot be used." & vbCrLf & vbCrLf & "Do you want to decline the agreement?"
        End Select
    End Function
End Class
