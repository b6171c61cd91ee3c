' Shows a resizable dialog that lists the application's keyboard shortcuts in Spanish, English,
' French or Portuguese, grouped by category, with a text filter. The constructor picks the
' starting language, builds every control in code, then localizes them. LocalizeStaticUI syncs the
' language combo and calls BuildList, so a language switch or a filter keystroke always ends in a
' full rebuild of the list from the fixed table made by DefaultShortcuts. UI text comes from
' shared dictionaries keyed "lang|key", and shortcut text from per-entry dictionaries keyed by
' language code, with Spanish as the usual fallback.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' Has no designer code: all controls are fields created inline and placed by SetupLayout, so the
''' constructor must run SetupLayout before anything touches them.
''' </summary>
Public Class frmKeyboardShortcuts

    '#######################################################################################################################
    ' Helpers
    '#######################################################################################################################
    Private NotInheritable Class ShortcutEntry
        ''' <summary>
        ''' Key of the category, such as "NAV" or "BATCH". It groups rows in the list, and TrCat
        ''' turns it into a display name through _cats.
        ''' </summary>
        Public CategoryKey As String
        ''' <summary>
        ''' Shortcut text per language code ("es", "en", "fr", "pt"). PickLang reads it with the
        ''' active code.
        ''' </summary>
        Public Keys As Dictionary(Of String, String)
        ''' <summary>
        ''' Action description per language code, with the same keys as Keys.
        ''' </summary>
        Public Actions As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' These controls are built when the form is constructed, before the constructor body runs.
    ''' SetupLayout only sets their properties and adds them to the form.
    ''' </summary>
    Private ReadOnly lstView As New ListView()
    Private ReadOnly txtFilter As New TextBox()
    Private ReadOnly lblFilter As New Label()
    Private ReadOnly lblLang As New Label()
    Private ReadOnly cmbLang As New ComboBox()
    Private ReadOnly pnlTop As New Panel()

    ''' <summary>
    ''' Position matters: index i must match the i-th entry added to cmbLang, because
    ''' CmbLang_SelectedIndexChanged and LocalizeStaticUI convert between combo index and code by
    ''' position.
    ''' </summary>
    Private ReadOnly _langCodes As String() = {"es", "en", "fr", "pt"}
    ''' <summary>
    ''' Active language code. Every lookup in Tr, TrCat and PickLang builds its key from this value.
    ''' </summary>
    Private _lang As String = "es"
    ''' <summary>
    ''' Set only while LocalizeStaticUI moves the combo in code, so the change handler returns early
    ''' instead of localizing and rebuilding the list a second time.
    ''' </summary>
    Private _suppressLangEvent As Boolean = False
    ''' <summary>
    ''' Filled by a field initializer, so the table exists before the constructor body calls
    ''' LocalizeStaticUI and, through it, BuildList.
    ''' </summary>
    Private ReadOnly _shortcuts As List(Of ShortcutEntry) = DefaultShortcuts()

    '=======================================================================================================================
    ' Traducciones estáticas de la interfaz
    '=======================================================================================================================
    Private Shared ReadOnly _ui As New Dictionary(Of String, String) From {
        {"es|title", "Atajos de teclado y navegación"},
        {"en|title", "Keyboard shortcuts and navigation"},
        {"fr|title", "Raccourcis clavier et navigation"},
        {"pt|title", "Atalhos de teclado e navegação"},
        {"es|language", "Idioma:"},
        {"en|language", "Language:"},
        {"fr|language", "Langue :"},
        {"pt|language", "Idioma:"},
        {"es|search", "Buscar:"},
        {"en|search", "Search:"},
        {"fr|search", "Rechercher :"},
        {"pt|search", "Buscar:"},
        {"es|colKey", "Atajo"},
        {"en|colKey", "Shortcut"},
        {"fr|colKey", "Raccourci"},
        {"pt|colKey", "Atalho"},
        {"es|colAction", "Acción"},
        {"en|colAction", "Action"},
        {"fr|colAction", "Action"},
        {"pt|colAction", "Ação"}
    }

    ''' <summary>
    ''' Category display names keyed "lang|CATEGORYKEY". Unlike _ui, lookups here have no Spanish
    ''' fallback, so a missing pair shows the raw key.
    ''' </summary>
    Private Shared ReadOnly _cats As New Dictionary(Of String, String) From {
        {"es|NAV", "Navegación"},          {"en|NAV", "Navigation"},
        {"fr|NAV", "Navigation"},          {"pt|NAV", "Navegação"},
        {"es|PAGES", "Páginas"},           {"en|PAGES", "Pages"},
        {"fr|PAGES", "Pages"},             {"pt|PAGES", "Páginas"},
        {"es|DOCS", "Documentos"},         {"en|DOCS", "Documents"},
        {"fr|DOCS", "Documents"},          {"pt|DOCS", "Documentos"},
        {"es|BATCH", "Lote (Batch)"},      {"en|BATCH", "Batch"},
        {"fr|BATCH", "Lot (Batch)"},       {"pt|BATCH", "Lote (Batch)"},
        {"es|GENERAL", "General"},         {"en|GENERAL", "General"},
        {"fr|GENERAL", "Général"},         {"pt|GENERAL", "Geral"}
    }


    ''' <summary>
    ''' preferredLang may be Nothing, padded or mixed case. ResolveLanguage normalizes it and falls
    ''' back if needed.
    ''' </summary>
    Public Sub New(Optional ByVal preferredLang As String = Nothing)
        ' Idioma preferido del usuario con fallback a es
        _lang = ResolveLanguage(preferredLang)
        ' Must come before LocalizeStaticUI, which needs the two list columns and the combo items
        ' that SetupLayout adds.
        SetupLayout()
        ' Also fills the list for the first time, because LocalizeStaticUI ends by calling
        ' BuildList.
        LocalizeStaticUI()
    End Sub

    '#######################################################################################################################
    ' Layout
    '#######################################################################################################################
    Private Function ResolveLanguage(ByVal c As String) As String
        ' Tried first: an explicit argument wins over the OS culture. For example, "  EN " becomes
        ' "en" and is accepted.
        If (c IsNot Nothing) Then
            c = c.Trim().ToLowerInvariant()
            If (Array.IndexOf(_langCodes, c) >= 0) Then
                Return c
            End If
        End If
        ' Used when the argument is Nothing or not one of the four codes. For example, "de" falls
        ' through to the UI culture, and a French UI yields "fr".
        Dim cult As String = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLowerInvariant()
        If (Array.IndexOf(_langCodes, cult) >= 0) Then
            Return cult
        End If
        ' Reached when neither the argument nor the UI culture is supported, such as a German
        ' argument on a German system.
        Return "es"
    End Function

    Private Sub SetupLayout()
        ' CenterParent takes effect when the form is shown with an owner, for example through
        ' ShowDialog.
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimizeBox = False
        Me.MaximizeBox = True
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(640, 580)
        Me.MinimumSize = New Size(500, 380)
        ' Lets the form see key presses before the focused control does, so the Escape handler
        ' below works even while the filter box or list has focus.
        Me.KeyPreview = True

        ' Fila superior: selector de idioma + buscador
        Me.lblLang.AutoSize = True
        Me.lblLang.Location = New Point(12, 13)

        ' The combo starts at x=100 so it lines up with the filter box, leaving room for the
        ' localized labels on the left.
        Me.cmbLang.Location = New Point(100, 10)
        Me.cmbLang.Width = 180
        ' DropDownList allows only the four listed entries, so SelectedIndex always maps onto
        ' _langCodes or is -1.
        Me.cmbLang.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbLang.Items.AddRange(New Object() {
                "Español",
                "English",
                "Français",
                "Português"
            })
        AddHandler Me.cmbLang.SelectedIndexChanged, AddressOf CmbLang_SelectedIndexChanged

        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New Point(12, 45)

        Me.txtFilter.Location = New Point(100, 42)
        Me.txtFilter.Width = 528
        Me.txtFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Each keystroke rebuilds the whole list. The table is small, so no debounce is used.
        AddHandler Me.txtFilter.TextChanged, Sub() BuildList(txtFilter.Text)

        ' Docks to the top at a fixed height of 74, which fits the two rows placed at y=10 and
        ' y=42.
        Me.pnlTop.Dock = DockStyle.Top
        Me.pnlTop.Size = New Size(640, 74)
        Me.pnlTop.Controls.Add(lblLang)
        Me.pnlTop.Controls.Add(cmbLang)
        Me.pnlTop.Controls.Add(lblFilter)
        Me.pnlTop.Controls.Add(txtFilter)

        ' Fill takes whatever the docked top panel leaves.
        Me.lstView.Dock = DockStyle.Fill
        Me.lstView.View = View.Details
        Me.lstView.FullRowSelect = True
        Me.lstView.GridLines = True
        Me.lstView.MultiSelect = False
        Me.lstView.HideSelection = True
        Me.lstView.ShowGroups = True
        ' Header texts stay empty here and are set by LocalizeStaticUI. The key column keeps its
        ' width of 180.
        Me.lstView.Columns.Add("", 180)
        Me.lstView.Columns.Add("", 420)
        ' Widens the action column to fill the rest of the client area. For example, a client
        ' width of 620 gives 620-180-4 = 436. At a width of 284 or less the column keeps its
        ' previous width.
        AddHandler Me.lstView.Resize, Sub()
                                          ' ajusta la segunda columna al ancho disponible
                                          Dim extra As Integer = lstView.ClientSize.Width - lstView.Columns(0).Width - 4
                                          If extra > 100 Then lstView.Columns(1).Width = extra
                                      End Sub

        ' The panel is added after the list, so WinForms docks it first and the Fill list takes
        ' only the space below it.
        Me.Controls.Add(lstView)
        Me.Controls.Add(pnlTop)

        ' Escape closes the dialog from anywhere in the form. This works because KeyPreview is on.
        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Escape Then Me.Close()
                               End Sub
    End Sub

    Private Sub CmbLang_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' True only while LocalizeStaticUI changes the index itself, where a second localization
        ' pass would be redundant.
        If _suppressLangEvent Then
            Return
        End If

        Dim idx As Integer = cmbLang.SelectedIndex
        ' Guards against -1, the index when nothing is selected, and against any index beyond the
        ' code table.
        If idx >= 0 AndAlso idx < _langCodes.Length Then
            _lang = _langCodes(idx)
            LocalizeStaticUI()
        End If
    End Sub

    '#######################################################################################################################
    ' Localización
    '#######################################################################################################################
    Private Sub LocalizeStaticUI()
        ' Título, etiquetas de la UI (UI, traducimos todo lo que ve el usuario)
        Me.Text = Tr("title")
        ' Tr falls back to Spanish and then to the key itself, so a label never ends up blank.
        Me.lblLang.Text = Tr("language")
        Me.lblFilter.Text = Tr("search")
        ' Checked because the column headers can only be set once SetupLayout has added both
        ' columns.
        If lstView.Columns.Count >= 2 Then
            Me.lstView.Columns(0).Text = Tr("colKey")
            Me.lstView.Columns(1).Text = Tr("colAction")
        End If

        ' Sincronizar combo sin disparar reentrada
        Dim idx As Integer = Array.IndexOf(_langCodes, _lang)
        ' Only moves the combo when it disagrees, so a change that came from the user's own
        ' selection does not trigger another assignment.
        If idx >= 0 AndAlso cmbLang.SelectedIndex <> idx Then
            _suppressLangEvent = True
            cmbLang.SelectedIndex = idx
            _suppressLangEvent = False
        End If

        ' Rebuilds the list with the current filter, so category names, keys and actions switch
        ' language while the search text stays.
        BuildList(txtFilter.Text)
    End Sub

    ''' <summary>
    ''' Looks up UI text in _ui under "lang|k", then "es|k", then returns k itself. For example,
    ''' with _lang = "fr", k = "search" gives "Rechercher :".
    ''' </summary>
    Private Function Tr(k As String) As String

        ' Keys in _ui are the language code, a pipe, then the text id.
        Dim sKey As String = _lang & "|" & k

        If _ui.ContainsKey(sKey) Then Return _ui(sKey)
        sKey = "es|" & k
        If _ui.ContainsKey(sKey) Then Return _ui(sKey)
        Return k
    End Function

    ' Nombre de categoría en el idioma activo
    Private Function TrCat(k As String) As String
        ' Same key scheme as Tr, but without the Spanish step. An unknown category shows its raw
        ' key, such as "NAV".
        Dim sKey As String = _lang & "|" & k
        If _cats.ContainsKey(sKey) Then Return _cats(sKey)
        Return k
    End Function

    ''' <summary>
    ''' Picks the active language's text from one entry's map, then Spanish, then an empty string.
    ''' Entries built by MakeShortcut2 always have all four codes, so the fallbacks matter only for
    ''' maps built some other way.
    ''' </summary>
    Private Function PickLang(map As Dictionary(Of String, String)) As String
        If map.ContainsKey(_lang) Then Return map(_lang)
        If map.ContainsKey("es") Then Return map("es")
        Return String.Empty
    End Function


    '#######################################################################################################################
    ' Lista agrupada por categoría,
    ' teclas y acciones en el idioma activo,
    ' filtrada sobre el texto traducido.
    '#######################################################################################################################
    Private Sub BuildList(filter As String)
        ' BeginUpdate and EndUpdate stop the list from redrawing during the clear-and-refill.
        lstView.BeginUpdate()
        lstView.Items.Clear()
        ' Groups are recreated on each rebuild, so categories with no matches vanish instead of
        ' showing as empty headers.
        lstView.Groups.Clear()

        Dim groupByCat As New Dictionary(Of String, ListViewGroup)()
        ' A Nothing filter is treated as empty. Trimming and lowercasing make " F5 " match "F5".
        Dim f As String = If(filter, "").Trim().ToLowerInvariant()

        For Each sc As ShortcutEntry In _shortcuts
            ' Key en el idioma activo
            Dim keyText As String = PickLang(sc.Keys)
            ' The filter below searches the translated text, so "page" finds English rows but not
            ' Spanish ones.
            Dim actText As String = PickLang(sc.Actions)
            Dim catText As String = TrCat(sc.CategoryKey)

            ' Búsqueda sobre key + action + categoría traducidas
            If f = "" OrElse (keyText & " " & actText & " " & catText).ToLowerInvariant().Contains(f) Then
                Dim grp As ListViewGroup = Nothing
                ' Each group is created when its category first matches, so the order of groups
                ' follows their first appearance in _shortcuts: NAV, PAGES, DOCS, BATCH, GENERAL.
                If Not groupByCat.TryGetValue(sc.CategoryKey, grp) Then
                    grp = New ListViewGroup(sc.CategoryKey, catText)
                    groupByCat.Add(sc.CategoryKey, grp)
                    lstView.Groups.Add(grp)
                End If
                ' The first column holds the key text, and the subitem holds the action, matching
                ' the column headers.
                Dim li As New ListViewItem(keyText, grp)
                li.SubItems.Add(actText)
                lstView.Items.Add(li)
            End If
        Next
        lstView.EndUpdate()
    End Sub

    '#######################################################################################################################
    ' Atajos.Teclas expresadas en los cuatro idiomas. 
    ' Los comandos de idioma y los símbolos se referencian en orden es / en / fr / pt.
    '#######################################################################################################################
    Private Shared Function DefaultShortcuts() As List(Of ShortcutEntry)
        ' The order of this list sets the order of rows inside each group and the order of the
        ' groups. Each category's entries are kept together.
        Return New List(Of ShortcutEntry)() From {
            MakeShortcut2("NAV", "Inicio", "Home", "Début", "Início", "Ir al inicio del documento actual", "Go to the start of the current document", "Aller au début du document actuel", "Ir para o início do documento atual"),
            MakeShortcut2("NAV", "Ctrl + Inicio", "Ctrl + Home", "Ctrl + Début", "Ctrl + Início", "Ir al primer documento del lote", "Go to the first document of the batch", "Aller au premier document du lot", "Ir para o primeiro documento do lote"),
            MakeShortcut2("NAV", "Fin", "End", "Fin", "Fim", "Ir al final del documento actual", "Go to the end of the current document", "Aller à la fin du document actuel", "Ir para o fim do documento atual"),
            MakeShortcut2("NAV", "Ctrl + Fin", "Ctrl + End", "Ctrl + Fin", "Ctrl + Fim", "Ir al último documento del lote", "Go to the last document of the batch", "Aller au dernier document du lot", "Ir para o último documento do lote"),
            MakeShortcut2("NAV", "Re Pág", "Page Up", "Page préc.", "Pg Acima", "Página(s) anterior(es)", "Previous page(s)", "Page(s) précédente(s)", "Página(s) anterior(es)"),
            MakeShortcut2("NAV", "Ctrl + Re Pág", "Ctrl + Page Up", "Ctrl + Page préc.", "Ctrl + Pg Acima", "Documento anterior", "Previous document", "Document précédent", "Documento anterior"),
            MakeShortcut2("NAV", "Av Pág", "Page Down", "Page suiv.", "Pg Abaixo", "Página(s) siguiente(s)", "Next page(s)", "Page(s) suivante(s)", "Próxima(s) página(s)"),
            MakeShortcut2("NAV", "Ctrl + Av Pág", "Ctrl + Page Down", "Ctrl + Page suiv.", "Ctrl + Pg Abaixo", "Documento siguiente", "Next document", "Document suivant", "Próximo documento"),
            MakeShortcut2("NAV", "Flechas Arriba / Abajo", "Arrows Up / Down", "Flèches Haut / Bas", "Setas Cima / Baixo", "Seleccionar miniatura hacia arriba / abajo", "Select thumbnail up / down", "Sélectionner la miniature vers le haut / bas", "Selecionar miniatura para cima / baixo"),
            MakeShortcut2("NAV", "Flechas Izq. / Der.", "Arrows Left / Right", "Flèches Gauche / Droite", "Setas Esq. / Dir.", "Seleccionar miniatura anterior / siguiente", "Select previous / next thumbnail", "Sélectionner la miniature précédente / suivante", "Selecionar miniatura anterior / seguinte"),
            MakeShortcut2("NAV", "Ctrl + Izq. / Der.", "Ctrl + Left / Right", "Ctrl + Gauche / Droite", "Ctrl + Esq. / Dir.", "Mover la página seleccionada de lugar", "Move the selected page", "Déplacer la page sélectionnée", "Mover a página selecionada"),
            MakeShortcut("PAGES", "Ctrl + R", "Rotar 90° las páginas seleccionadas", "Rotate selected pages 90°", "Pivoter les pages sélectionnées de 90°", "Girar 90° as páginas selecionadas"),
            MakeShortcut2("PAGES", "Ctrl + Shift + R", "Ctrl + Shift + R", "Ctrl + Maj + R", "Ctrl + Shift + R", "Rotar 90° todas las páginas", "Rotate all pages 90°", "Pivoter toutes les pages de 90°", "Girar 90° todas as páginas"),
            MakeShortcut2("PAGES", "Ctrl + Shift + C", "Ctrl + Shift + C", "Ctrl + Maj + C", "Ctrl + Shift + C", "Copiar páginas seleccionadas", "Copy selected pages", "Copier les pages sélectionnées", "Copiar páginas selecionadas"),
            MakeShortcut2("PAGES", "Ctrl + Shift + E", "Ctrl + Shift + E", "Ctrl + Maj + E", "Ctrl + Shift + E", "Copiar todas las páginas", "Copy all pages", "Copier toutes les pages", "Copiar todas as páginas"),
            MakeShortcut2("PAGES", "Ctrl + Shift + V", "Ctrl + Shift + V", "Ctrl + Maj + V", "Ctrl + Shift + V", "Pegar páginas", "Paste pages", "Coller les pages", "Colar páginas"),
            MakeShortcut2("PAGES", "Ctrl + Supr", "Ctrl + Del", "Ctrl + Suppr", "Ctrl + Del", "Eliminar páginas seleccionadas", "Delete selected pages", "Supprimer les pages sélectionnées", "Excluir páginas selecionadas"),
            MakeShortcut("DOCS", "Ctrl + X", "Separar documento en la página seleccionada", "Split document at the selected page", "Séparer le document à la page sélectionnée", "Separar documento na página selecionada"),
            MakeShortcut("DOCS", "Ctrl + F", "Separar documento en la página seleccionada (variante)", "Split document at the selected page (variant)", "Séparer le document à la page sélectionnée (variante)", "Separar documento na página selecionada (variante)"),
            MakeShortcut("DOCS", "Ctrl + Z", "Unir (merge) documentos", "Merge documents", "Fusionner les documents", "Unir (merge) documentos"),
            MakeShortcut("DOCS", "F11", "Eliminar el documento actual", "Delete the current document", "Supprimer le document actuel", "Excluir o documento atual"),
            MakeShortcut2("DOCS", "Esc", "Esc", "Échap", "Esc", "Cerrar el documento / cancelar la validación del lote", "Close the document / cancel batch validation", "Fermer le document / annuler la validation du lot", "Fechar o documento / cancelar a validação do lote"),
            MakeShortcut("BATCH", "F1", "Nuevo lote", "New batch", "Nouveau lot", "Novo lote"),
            MakeShortcut("BATCH", "F2", "Importar desde carpeta", "Import from folder", "Importer depuis un dossier", "Importar de pasta"),
            MakeShortcut("BATCH", "F3", "Mostrar la interfaz del escáner", "Show the scanner interface", "Afficher l'interface du scanner", "Mostrar a interface do scanner"),
            MakeShortcut("BATCH", "F4", "Escanear un nuevo lote", "Scan a new batch", "Numériser un nouveau lot", "Digitalizar um novo lote"),
            MakeShortcut("BATCH", "F5", "Importar desde Thumbs", "Import from Thumbs", "Importer depuis Thumbs", "Importar do Thumbs"),
            MakeShortcut("BATCH", "F6", "Importar desde SharePoint", "Import from SharePoint", "Importer depuis SharePoint", "Importar do SharePoint"),
            MakeShortcut("BATCH", "F7", "Publicar / liberar el lote", "Publish / release the batch", "Publier / libérer le lot", "Publicar / liberar o lote"),
            MakeShortcut("BATCH", "F8", "Eliminar el lote", "Delete the batch", "Supprimer le lot", "Excluir o lote"),
            MakeShortcut("BATCH", "F9", "Reconocer el lote (OCR)", "Recognize the batch (OCR)", "Reconnaître le lot (OCR)", "Reconhecer o lote (OCR)"),
            MakeShortcut("BATCH", "F10", "Buscar documento", "Search document", "Rechercher un document", "Buscar documento"),
            MakeShortcut2("BATCH", "Enter", "Enter", "Entrée", "Enter", "Publicar el lote durante la validación de campos", "Publish the batch during field validation", "Publier le lot pendant la validation des champs", "Publicar o lote durante a validação dos campos"),
            MakeShortcut("GENERAL", "F12", "Mostrar esta ventana de atajos", "Show this shortcuts window", "Afficher cette fenêtre de raccourcis", "Mostrar esta janela de atalhos")
        }
    End Function

    ' Atajo estático (misma tecla en todos los idiomas, acciones en 4)
    Private Shared Function MakeShortcut(cat As String, key As String, a1 As String, a2 As String, a3 As String, a4 As String) As ShortcutEntry
        ' Used where the key text reads the same in every language, such as "Ctrl + R" or "F5".
        ' The same text is repeated for all four codes.
        Return MakeShortcut2(cat, key, key, key, key, a1, a2, a3, a4)
    End Function

    ' Atajo traducido (key y action propios de cada idioma)
    Private Shared Function MakeShortcut2(cat As String, k1 As String, k2 As String, k3 As String, k4 As String,
                                      a1 As String, a2 As String, a3 As String, a4 As String) As ShortcutEntry
        ' The argument order es/en/fr/pt maps onto the same codes as _langCodes, so PickLang finds
        ' every language in both maps.
        Return New ShortcutEntry With {
            .CategoryKey = cat,
            .Keys = New Dictionary(Of String, String) From {{"es", k1}, {"en", k2}, {"fr", k3}, {"pt", k4}},
            .Actions = New Dictionary(Of String, String) From {{"es", a1}, {"en", a2}, {"fr", a3}, {"pt", a4}}
        }
    End Function


End Class
