using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using MelnoRo.Localizations;

namespace Functions.Security.UI;

/// <summary>
/// Editor de SecFiles: enumera el catálogo, muestra el formulario del tipo
/// elegido, guarda, duplica y elimina (con copia en papelera), corre la prueba
/// con diagnóstico de un archivo o de todos en lote, migra los formatos
/// heredados y cambia la custodia de la clave de un archivo.
///
/// Es un UserControl y no un form para poder usarlo como editor o, con
/// <see cref="SelectionMode"/>, como selector de un SecFile dentro de otro diálogo.
/// </summary>
[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public sealed class ucSecFilesManager : UserControl
{
    private readonly ToolStrip _tools = new();
    private readonly ToolStripDropDownButton _btnNew = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_New, "Txt.SecFiles_Btn_New"));
    private readonly ToolStripButton _btnSave = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Save, "Txt.SecFiles_Btn_Save"));
    private readonly ToolStripButton _btnRevert = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Revert, "Txt.SecFiles_Btn_Revert"));
    private readonly ToolStripButton _btnTest = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Test, "Txt.SecFiles_Btn_Test"));
    private readonly ToolStripButton _btnTestAll = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_TestAll, "Txt.SecFiles_Btn_TestAll"));
    private readonly ToolStripButton _btnDuplicate = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Duplicate, "Txt.SecFiles_Btn_Duplicate"));
    private readonly ToolStripButton _btnDelete = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Delete, "Txt.SecFiles_Btn_Delete"));
    private readonly ToolStripButton _btnRefresh = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Refresh, "Txt.SecFiles_Btn_Refresh"));
    private readonly ToolStripButton _btnShare = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Share, "Txt.SecFiles_Btn_Share"));
    private readonly ToolStripButton _btnPassphrase = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Passphrase, "Txt.SecFiles_Btn_Passphrase"));
    private readonly ToolStripButton _btnMigrate = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Migrate, "Txt.SecFiles_Btn_Migrate"));
    private readonly ToolStripButton _btnCancel = new(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Cancel, "Txt.SecFiles_Btn_Cancel"));
    private readonly ToolStripTextBox _txtFilter = new();

    private readonly TreeView _tree = new();
    private readonly Label _header = new();
    private readonly Label _subHeader = new();

    /// <summary>Centinela propio para el nodo «no hay archivos»: solo se detecta
    /// que un nodo es el cartel comparando la referencia, sin tocar su texto.</summary>
    private static readonly object EmptyPlaceholderTag = new();
    private readonly SecFileEditorPanel _editor = new();
    private bool _flattened;      // árbol aplanado (un solo tipo visible): los archivos van en la raíz
    private SplitContainer? _mainSplit;
    private SplitContainer? _rightSplit;
    private bool _splittersSet;   // los divisores se fijan en el primer layout con tamaño real
    private readonly ListView _results = new();
    private readonly Label _resultSummary = new();
    private CancellationTokenSource? _cts;

    // --- Modo selección (diálogo reutilizable) ---------------------------------

    /// <summary>Panel inferior con el botón «Usar este». Oculto por defecto: solo
    /// se muestra con <see cref="SelectionMode"/> en true.</summary>
    private readonly Panel _pickBar = new();
    private readonly Button _btnPick = new() { Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Pick_Accept, "Txt.SecFiles_Pick_Accept") };
    private readonly Button _btnPickCancel = new() { Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Pick_CancelBtn, "Txt.SecFiles_Pick_CancelBtn") };
    private readonly Label _pickHint = new();

    private string[]? _typeFilter;
    private bool _selectionMode;

    /// <summary>
    /// Restringe el catálogo a estos <c>typeKey</c> (ej. <c>Api</c>, <c>Ftp</c>,
    /// <c>Bd</c>). Vacío o null = todos. Al asignarlo se rearman el árbol y el menú «Nuevo».
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string[]? TypeFilter
    {
        get => _typeFilter;
        set
        {
            // An empty array is stored as null, so VisibleTypes treats "no filter" and "empty
            // filter" alike and shows every type.
            _typeFilter = value is { Length: > 0 } ? value : null;
            RebuildTree();
        }
    }

    /// <summary>
    /// En true, el control pasa a ser el <b>elegidor</b>: aparece el botón
    /// «Usar este», activarlo devuelve el SecFile escogido por
    /// <see cref="SelectedName"/>/<see cref="SelectedTypeKey"/> y avisa con
    /// <see cref="SelectionConfirmed"/>. En false se usa como editor.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool SelectionMode
    {
        get => _selectionMode;
        set
        {
            _selectionMode = value;
            _pickBar.Visible = value;
            UpdateState();
        }
    }

    /// <summary>Name del SecFile escogido; null si se canceló. Sin extensión.</summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string? SelectedName { get; private set; }

    /// <summary>TypeKey del SecFile escogido (ej. "Api"); null si se canceló.</summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string? SelectedTypeKey { get; private set; }

    /// <summary>Se escogió un SecFile: el host lee SelectedTypeKey/SelectedName y cierra con OK.</summary>
    public event EventHandler? SelectionConfirmed;

    /// <summary>Se canceló el diálogo sin escoger nada.</summary>
    public event EventHandler? SelectionCancelled;

    /// <summary>
    /// Tipos que se muestran, ya filtrados por <see cref="TypeFilter"/> si está
    /// definido. El árbol y el menú «Nuevo» se arman con esta lista.
    /// </summary>
    private IReadOnlyList<SecFileTypeDescriptor> VisibleTypes =>
        _typeFilter is null
            ? SecFileCatalog.Types
            : SecFileCatalog.Types.Where(t => _typeFilter.Any(k => string.Equals(k, t.TypeKey, StringComparison.OrdinalIgnoreCase))).ToList();

    /// <summary>
    /// Raíz de SecFiles, para la papelera del «Eliminar» y el contexto de las
    /// pruebas. Si la propiedad no se asigna, se resuelve por
    /// <see cref="SecFileHooks.ResolveRootPath"/>; se la expone por contrato de
    /// host porque el control mismo no conoce el árbol de directorios de cada aplicación.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string RootPath { get; set; } = ResolveHostRootPath();

    private static string ResolveHostRootPath()
    {
        try { return SecFileHooks.ResolveRootPath() ?? ""; }
        catch (Exception ex) { SecFileHooks.Log(1, "No se pudo resolver el RootPath de SecFiles: " + ex.Message); return ""; }
    }

    public ucSecFilesManager()
    {
        Dock = DockStyle.Fill;
        Font = SystemFonts.MessageBoxFont ?? new Font("Segoe UI", 9f);

        _tools.GripStyle = ToolStripGripStyle.Hidden;
        _tools.Items.AddRange(new ToolStripItem[]
        {
            _btnNew, _btnSave, _btnRevert,
            new ToolStripSeparator(),
            _btnTest, _btnTestAll, _btnCancel,
            new ToolStripSeparator(),
            _btnDuplicate, _btnDelete,
            new ToolStripSeparator(),
            _btnShare, _btnPassphrase, _btnMigrate,
            new ToolStripSeparator(),
            _btnRefresh, new ToolStripLabel(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Lbl_Filter, "Txt.SecFiles_Lbl_Filter")), _txtFilter,
        });
        _btnCancel.Visible = false;

        _pickBar.Dock = DockStyle.Bottom;
        _pickBar.Height = 46;
        _pickBar.Visible = false;
        _pickBar.BackColor = Color.FromArgb(248, 249, 251);
        _btnPick.Size = new Size(110, 28);
        _btnPick.Anchor = AnchorStyles.Right | AnchorStyles.Top;
        _btnPick.FlatStyle = FlatStyle.System;
        _btnPick.Font = new Font(Font, FontStyle.Bold);
        _btnPickCancel.Size = new Size(110, 28);
        _btnPickCancel.Anchor = AnchorStyles.Right | AnchorStyles.Top;
        _btnPickCancel.FlatStyle = FlatStyle.System;
        _pickHint.AutoSize = false;
        _pickHint.Dock = DockStyle.Left;
        _pickHint.Width = 520;
        _pickHint.TextAlign = ContentAlignment.MiddleLeft;
        _pickHint.ForeColor = Color.FromArgb(110, 118, 132);
        _pickHint.Padding = new Padding(12, 0, 0, 0);
        _pickBar.Controls.Add(_btnPick);
        _pickBar.Controls.Add(_btnPickCancel);
        _pickBar.Controls.Add(_pickHint);
        // Los botones se alinean a mano cada vez que cambia el tamaño de la barra.
        _pickBar.Resize += (_, _) => LayoutPickButtons();

        BuildNewMenu();

        _tree.Dock = DockStyle.Fill;
        _tree.HideSelection = false;

        _header.Text = ckLocalizations.SecFiles_Hdr_SelectOne;
        _header.Font = new Font(Font.FontFamily, 11f, FontStyle.Bold);
        _header.Dock = DockStyle.Top;
        _header.Height = 26;
        _header.Padding = new Padding(12, 6, 0, 0);

        _subHeader.Dock = DockStyle.Top;
        _subHeader.Height = 34;
        _subHeader.ForeColor = Color.FromArgb(110, 118, 132);
        _subHeader.Padding = new Padding(12, 0, 0, 0);

        _editor.Dock = DockStyle.Fill;

        _results.Dock = DockStyle.Fill;
        _results.View = View.Details;
        _results.FullRowSelect = true;
        _results.HideSelection = false;
        _results.Columns.Add("", 26);
        _results.Columns.Add(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Col_Step, "Txt.SecFiles_Col_Step"), 230);
        _results.Columns.Add("ms", 60, HorizontalAlignment.Right);
        _results.Columns.Add(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Col_Detail, "Txt.SecFiles_Col_Detail"), 560);

        _resultSummary.Dock = DockStyle.Top;
        _resultSummary.Height = 24;
        _resultSummary.Padding = new Padding(8, 4, 0, 0);
        _resultSummary.Text = ckLocalizations.SecFiles_Msg_NoTestsRun;

        var resultsPanel = new Panel { Dock = DockStyle.Fill };
        resultsPanel.Controls.Add(_results);
        resultsPanel.Controls.Add(_resultSummary);

        // Encabezado + editor forman un área.
        var right = new Panel { Dock = DockStyle.Fill };
        right.Controls.Add(_editor);
        right.Controls.Add(_subHeader);
        right.Controls.Add(_header);

        // Editor arriba y resultados abajo; el árbol a la izquierda.
        _rightSplit = new SplitContainer { Dock = DockStyle.Fill, Orientation = Orientation.Horizontal };
        _rightSplit.Panel1.Controls.Add(right);
        _rightSplit.Panel2.Controls.Add(resultsPanel);

        _mainSplit = new SplitContainer { Dock = DockStyle.Fill };
        _mainSplit.Panel1.Controls.Add(_tree);
        _mainSplit.Panel2.Controls.Add(_rightSplit);
        // Fill primero, Top después: si no, el split tapa la barra de herramientas.
        Controls.Add(_mainSplit);
        // DockStyle.Bottom: lo agregado DESPUÉS se acomoda PRIMERO y el resto
        // se reparte hacia arriba — no tapa la barra de herramientas.
        Controls.Add(_pickBar);
        // Docks opuestos: el orden de agregado no cambia dónde queda cada barra.
        Controls.Add(_tools);

        LayoutPickButtons();

        WireEvents();
        RebuildTree();
    }

    // --- Layout -----------------------------------------------------------------

    protected override void OnLayout(LayoutEventArgs e)
    {
        base.OnLayout(e);
        // The splitters are placed only once. After the first success the operator's own drag is
        // never overridden by later layouts.
        if (_splittersSet || _mainSplit is null || _rightSplit is null) return;
        // Antes del tamaño real SplitterDistance tira InvalidOperationException.
        if (_mainSplit.Width < 500 || _rightSplit.Height < 300) return;

        // SplitterDistance es absoluto: se acota contra el tamaño real del contenedor.
        try
        {
            // For a main split 800 px wide this gives 280. For one 300 px wide the upper bound is
            // 240, so 280 becomes 240.
            _mainSplit.SplitterDistance = Clamp(280, _mainSplit.Width);
            // This aims to give the results pane about 260 px. With a right split 400 px tall, the
            // editor gets 140. With one 300 px tall, 40 is raised to the 60 px minimum.
            _rightSplit.SplitterDistance = Clamp(_rightSplit.Height - 260, _rightSplit.Height);
        }
        catch (InvalidOperationException ex)
        {
            SecFileHooks.Log(5, "SecFiles/ABM: no se pudo fijar el divisor: " + ex.Message);
        }
        // This is set even when the setter threw, so a failed attempt is logged once and not
        // retried on every layout.
        _splittersSet = true;
    }

    /// <summary>
    /// Acota la distancia de un divisor para que ambos paneles conserven al menos 60 px.
    /// </summary>
    private static int Clamp(int desired, int dimension)
    {
        const int minimo = 60; // grip + algo visible
        // The Math.Max keeps the upper bound above the minimum when the container is tiny. A
        // dimension of 100 gives 40, which is lifted to 61, so the result stays within 60..61.
        int maximo = Math.Max(minimo + 1, dimension - 60);
        return Math.Min(Math.Max(desired, minimo), maximo);
    }

    /// <summary>
    /// Alinea los botones del selector a la derecha de la barra y ajusta el
    /// ancho del texto de ayuda al espacio que queda.
    /// </summary>
    private void LayoutPickButtons()
    {
        _btnPick.Top = 9;
        _btnPickCancel.Top = 9;
        // «Cancelar» pegado a la derecha y «Usar este» a su izquierda.
        _btnPickCancel.Left = Math.Max(12, _pickBar.ClientSize.Width - 12 - _btnPickCancel.Width);
        // With a bar 400 px wide, Cancel sits at 278, "Use this" at 160 and the hint gets 148 px.
        // The 12 px floor stops the buttons from running off the left edge.
        _btnPick.Left = Math.Max(12, _btnPickCancel.Left - 8 - _btnPick.Width);
        // The hint never shrinks below 60 px, even if that means it overlaps the buttons on a very
        // narrow bar.
        _pickHint.Width = Math.Max(60, _btnPick.Left - 12);
    }

    // --- Catálogo ---------------------------------------------------------------

    private void BuildNewMenu()
    {
        // This runs on every RebuildTree, so the old items are cleared first. Otherwise each
        // refresh would duplicate the menu.
        _btnNew.DropDownItems.Clear();
        foreach (var type in VisibleTypes)
        {
            var item = new ToolStripMenuItem(type.DisplayName) { Tag = type };
            item.Click += (_, _) => CreateNew(type);
            _btnNew.DropDownItems.Add(item);
        }
        // When no type is visible, a disabled item explains why. It tells an empty catalog apart
        // from a TypeFilter that matches nothing.
        if (_btnNew.DropDownItems.Count == 0)
            _btnNew.DropDownItems.Add(new ToolStripMenuItem(
                SecFileCatalog.Types.Count == 0 ? SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Tree_EmptyCatalog, "Txt.SecFiles_Tree_EmptyCatalog") : SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Tree_NoTypeMatches, "Txt.SecFiles_Tree_NoTypeMatches"))
            { Enabled = false });
    }

    // --- Eventos ----------------------------------------------------------------

    private void WireEvents()
    {
        _tree.AfterSelect += OnTreeSelectionChanged;
        _tree.NodeMouseDoubleClick += OnTreeDoubleClick;
        _btnPick.Click += OnPick;
        _btnPickCancel.Click += OnPickCancel;
        _tree.BeforeSelect += OnTreeBeforeSelect;
        _btnSave.Click += (_, _) => OnSave();
        _btnRevert.Click += (_, _) => LoadSelected(reload: true);
        _btnTest.Click += async (_, _) => await OnTest();
        _btnTestAll.Click += async (_, _) => await OnTestAll();
        // This only requests cancellation. The running test reacts through its token and the
        // finally block in OnTest/OnTestAll clears the busy state.
        _btnCancel.Click += (_, _) => _cts?.Cancel();
        _btnDuplicate.Click += (_, _) => OnDuplicate();
        _btnDelete.Click += (_, _) => OnDelete();
        _btnRefresh.Click += (_, _) => { if (PermitirReconstruir()) RebuildTree(); };
        _btnPassphrase.Click += (_, _) => OnPassphrase();
        _btnShare.Click += async (_, _) => await OnShare();
        _btnMigrate.Click += async (_, _) => await OnMigrate();
        _txtFilter.TextChanged += (_, _) => { if (PermitirReconstruir()) RebuildTree(); };
        _editor.DirtyChanged += (_, _) => UpdateState();
        // Only the field name and the path are logged, never the revealed value.
        _editor.SecretRevealed += (_, name) =>
            SecFileHooks.Log(3, $"SecFiles/ABM: el operador reveló «{name}» de {CurrentNode()?.Path ?? "(nuevo)"}");
    }

    private void OnTreeSelectionChanged(object? sender, TreeViewEventArgs e) => LoadSelected(false);

    private void OnTreeDoubleClick(object? sender, TreeNodeMouseClickEventArgs e)
    {
        // In editor mode a double click keeps the TreeView default of expanding and collapsing,
        // and nothing is picked.
        if (!SelectionMode) return;
        // Solo una HOJA con archivo: el doble click sobre una cabecera o sobre el cartel «sin archivos» no elige nada.
        if (e.Node?.Tag is SecFileEntry) ConfirmSelection();
    }

    private void OnPick(object? sender, EventArgs e) => ConfirmSelection();

    private void OnPickCancel(object? sender, EventArgs e) => SelectionCancelled?.Invoke(this, EventArgs.Empty);

    // --- Árbol ------------------------------------------------------------------

    /// <summary>
    /// Arma el árbol con los tipos visibles y sus archivos, aplicando el filtro
    /// de texto. Con un único tipo visible, los archivos van directo en la raíz.
    /// </summary>
    private void RebuildTree()
    {
        // The filter is trimmed, so a filter of only spaces behaves as no filter.
        string filter = _txtFilter.Text?.Trim() ?? "";
        _tree.BeginUpdate();
        _tree.Nodes.Clear();
        BuildNewMenu();

        var types = VisibleTypes;
        // With exactly one visible type, its branch is dissolved and the files go straight into
        // the root. CreateNew reads _flattened to know where to insert.
        bool flatten = types.Count == 1;
        _flattened = flatten;
        foreach (var type in types)
        {
            var root = new TreeNode(type.DisplayName) { Tag = type };
            List<string>? names;
            // A listing that throws and a listing that returns null both mark the type as
            // unreadable. The type stays in the tree with no children.
            try { names = type.List(); }
            catch (Exception ex)
            {
                SecFileHooks.Log(1, "SecFiles/ABM: fallo listando " + type.Folder + ": " + ex.Message);
                names = null;
            }

            if (names is null)
            {
                root.Text = type.DisplayName + ckLocalizations.SecFiles_Tree_FolderUnreadable;
                root.ForeColor = Color.FromArgb(176, 42, 42);
                _tree.Nodes.Add(root);
                continue;
            }

            // The sort is culture-aware and case-insensitive, the same comparison the filter below
            // uses.
            foreach (var name in names.OrderBy(n => n, StringComparer.CurrentCultureIgnoreCase))
            {
                // This is a case-insensitive substring match. Hidden files are left out of the
                // count shown on the type node.
                if (filter.Length > 0 && name.IndexOf(filter, StringComparison.CurrentCultureIgnoreCase) < 0) continue;
                root.Nodes.Add(new TreeNode(name) { Tag = new SecFileEntry { Descriptor = type, Name = name } });
            }
            // The count is taken after filtering, so "Api (2)" means two files matched, not two
            // exist.
            root.Text = $"{type.DisplayName} ({root.Nodes.Count})";

            if (flatten)
            {
                // The children are copied to a list first, because moving nodes while enumerating
                // root.Nodes would change the collection being walked.
                foreach (var child in root.Nodes.Cast<TreeNode>().ToList())
                {
                    root.Nodes.Remove(child);
                    _tree.Nodes.Add(child);
                }
                continue;
            }

            // With no filter, every type is shown even with 0 files, so the operator sees the full
            // catalog. With a filter, types with no match are hidden.
            if (filter.Length == 0 || root.Nodes.Count > 0) _tree.Nodes.Add(root);
        }

        // The placeholder is added only when nothing else is in the tree. CurrentNode returns null
        // for it, because its Tag is not a SecFileEntry.
        if (_tree.Nodes.Count == 0)
            _tree.Nodes.Add(new TreeNode(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Tree_EmptyPlaceholder, "Txt.SecFiles_Tree_EmptyPlaceholder"))
            { ForeColor = Color.FromArgb(140, 146, 158), Tag = EmptyPlaceholderTag });

        _tree.ExpandAll();
        _tree.EndUpdate();
        UpdateState();
    }

    private void OnTreeBeforeSelect(object? sender, TreeViewCancelEventArgs e)
    {
        // Cancelling BeforeSelect keeps the current node and the unsaved edits. This also applies
        // when code sets SelectedNode, as in SelectByName and CreateNew.
        if (_editor.IsDirty && !PermitirDescartar()) e.Cancel = true;
    }

    /// <summary>
    /// Pregunta al operador si descarta los cambios sin guardar.
    /// </summary>
    private bool PermitirDescartar() =>
        MessageBox.Show(
            SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Confirm_DiscardChanges, "Txt.SecFiles_Confirm_DiscardChanges"),
            "SecFiles", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes;

    private SecFileEntry? CurrentNode() => _tree.SelectedNode?.Tag as SecFileEntry;

    /// <summary>
    /// Pide el descarte antes de rearmar el árbol si hay cambios o un archivo nuevo sin guardar.
    /// </summary>
    private bool PermitirReconstruir() =>
        !(_editor.IsDirty || CurrentNode() is { IsNew: true }) || PermitirDescartar();

    /// <summary>
    /// Todas las hojas con archivo: las de la raíz y las que cuelgan de cada tipo.
    /// </summary>
    private IEnumerable<TreeNode> AllTreeNodes()
    {
        foreach (TreeNode root in _tree.Nodes)
        {
            if (root.Tag is SecFileEntry) yield return root;
            foreach (TreeNode child in root.Nodes)
                if (child.Tag is SecFileEntry) yield return child;
        }
    }

    /// <summary>
    /// Quita el nodo centinela de «no hay archivos» y lo deja fuera del árbol.
    /// Sin esto, después de crear el primero queda colgado arriba y una lista
    /// vacía conviviría con un archivo: el cartel solo tiene que estar cuando
    /// el árbol está realmente vacío.
    /// </summary>
    private void RemoveEmptyPlaceholder()
    {
        // The loop walks backwards, so RemoveAt does not shift indexes that are still to be
        // checked.
        for (int i = _tree.Nodes.Count - 1; i >= 0; i--)
            if (_tree.Nodes[i].Tag == EmptyPlaceholderTag) _tree.Nodes.RemoveAt(i);
    }

    /// <summary>
    /// Carga el archivo del nodo en el editor. <paramref name="reload"/> fuerza la
    /// relectura del disco (Revertir y después de guardar) en vez de usar el
    /// <see cref="SecFileEntry.Model"/> ya cargado.
    /// </summary>
    private void LoadSelected(bool reload = false)
    {
        var node = CurrentNode();
        // Results from a previous test belong to the previous file, so they are cleared on every
        // load, including a failed one.
        ClearResults();
        if (node is null)
        {
            _editor.Clear();
            _header.Text = ckLocalizations.SecFiles_Hdr_SelectOne;
            _subHeader.Text = "";
            UpdateState();
            return;
        }

        try
        {
            // The model is cached on the entry. Changing selection back and forth reuses it, and
            // only reload forces a fresh read from disk.
            if (node.Model is null || reload)
            {
                // A new entry never touches disk. Its file does not exist until the first save.
                node.Model = node.IsNew ? node.Descriptor.Create() : node.Descriptor.Load(node.Name);
                // A null from Load means the file could not be read. The header still names the
                // file, but nothing is bound, so Save and Test stay disabled through hasNode.
                if (node.Model is null)
                {
                    _editor.Clear();
                    _header.Text = node.Descriptor.DisplayName + " — " + node.Name;
                    _subHeader.Text = ckLocalizations.SecFiles_Msg_FileUnreadable;
                    UpdateState();
                    return;
                }
            }

            _editor.Bind(node.Descriptor, node.Model, readOnly: false);
            _header.Text = node.Descriptor.DisplayName + " — " + node.Name;
            _subHeader.Text = node.IsNew
                ? SecFileTxt.Format(ckLocalizations.SecFiles_Msg_NewWillBeCreatedAt, node.Path)
                : node.Path + "   ·   " + Estado(node) + "   ·   " + CustodiaDe(node);

            // El nodo del árbol muestra si el archivo está compartido.
            var treeNode = _tree.SelectedNode;
            // Only existing files get the shared marker. A new entry keeps its plain name until it
            // is saved and the tree is rebuilt.
            if (treeNode != null && !node.IsNew)
            {
                bool compartido = EsCompartido(node);
                treeNode.Text = compartido ? node.Name + "  · compartido" : node.Name;
                treeNode.ForeColor = compartido ? Color.FromArgb(150, 90, 0) : _tree.ForeColor;
            }
        }
        catch (Exception ex)
        {
            _editor.Clear();
            _header.Text = ckLocalizations.SecFiles_Hdr_CannotOpen;
            _subHeader.Text = ex.Message;
            SecFileHooks.Log(1, $"SecFiles/ABM: fallo al cargar {node.Path}: {ex}");
        }

        UpdateState();
    }

    /// <summary>En qué formato están guardados los secretos, sin descifrar nada.</summary>
    private string Estado(SecFileEntry node)
    {
        if (node.Model is null) return "";
        try
        {
            int legacy = 0, current = 0, plain = 0;
            // Only plain secret fields are counted. Fields backed by a list adapter are skipped,
            // and so are empty values.
            foreach (var field in node.Descriptor.FieldMap.Fields.Where(f => f.IsSecret && f.Spec.ListAdapter == null))
            {
                var raw = field.ReadRaw(node.Model);
                if (raw.Length == 0) continue;
                // NeedsMigration is checked before IsProtected, so a value in a legacy format
                // counts only as legacy, never as current as well.
                if (SecFileHooks.NeedsMigration(raw)) legacy++;
                else if (SecFileHooks.IsProtected(raw)) current++;
                else plain++;
            }
            var partes = new List<string>();
            if (current > 0) partes.Add(SecFileTxt.Format(ckLocalizations.SecFiles_Fmt_Current, current));
            if (legacy > 0) partes.Add(SecFileTxt.Format(ckLocalizations.SecFiles_Fmt_Legacy, legacy));
            if (plain > 0) partes.Add(SecFileTxt.Format(ckLocalizations.SecFiles_Fmt_Plain, plain));
            // This returns the "no secrets" text both when the type has no secret fields and when
            // all of them are empty.
            return partes.Count == 0 ? ckLocalizations.SecFiles_Fmt_NoSecrets : string.Join(" · ", partes);
        }
        catch { return ""; }
    }

    /// <summary>
    /// Custodia de la clave del archivo, y de dónde sale la que lee este puesto.
    /// </summary>
    private static string CustodiaDe(SecFileEntry node)
    {
        // Any file that is not Shared, including one whose key class cannot be read, is shown as
        // local to this machine.
        if (!EsCompartido(node)) return "local de esta máquina";
        if (!SecFileKeyResolver.SharedAvailable)
            return "COMPARTIDO entre puestos — ⚠ sin passphrase configurada en este equipo";
        return "COMPARTIDO entre puestos (keyId " + SecFileKeyResolver.GetKeyId(SecFileKeyClass.Shared) + ")";
    }

    /// <summary>Si el archivo abierto está cifrado con la clave compartida.</summary>
    private static bool EsCompartido(SecFileEntry node)
    {
        if (node.Model is null) return false;
        try
        {
            // The key class is read by reflection. If the model has no "keyClass" property, null
            // is passed to ParseKeyClass, and any exception counts as not shared.
            return SecFileFunctions.ParseKeyClass(node.Model.GetType().GetProperty("keyClass")?.GetValue(node.Model) as string)
                == SecFileKeyClass.Shared;
        }
        catch { return false; }
    }

    private void UpdateState()
    {
        // Only the tests set _cts. Migration and the custody change disable _tools and _tree
        // directly, so they do not count as busy here.
        bool busy = _cts is not null;
        var node = CurrentNode();
        bool hasNode = node is not null && node.Model is not null;

        // "New" is gated on the whole catalog, not VisibleTypes. With a TypeFilter that matches
        // nothing it stays enabled, and its menu shows only the disabled explanation.
        _btnNew.Enabled = !busy && SecFileCatalog.Types.Count > 0;
        _btnSave.Enabled = !busy && hasNode && _editor.IsDirty;
        _btnRevert.Enabled = !busy && hasNode && _editor.IsDirty;
        _btnTest.Enabled = !busy && hasNode;
        _btnTestAll.Enabled = !busy;
        _btnDuplicate.Enabled = !busy && node is { IsNew: false };
        _btnDelete.Enabled = !busy && node is { IsNew: false };
        _btnRefresh.Enabled = !busy;
        // Mover la custodia de un archivo solo tiene sentido para uno EXISTENTE y
        // con los cambios ya guardados: no se mezcla edición con re-cifrado.
        bool puedeCustodia = !busy && node is { IsNew: false } && !_editor.IsDirty;
        // Changing the passphrase does not depend on the selection, so it only waits for a test to
        // finish.
        _btnPassphrase.Enabled = !busy;
        // La pasada va sobre archivos ya guardados, así que no se ofrece con la edición
        // a medio terminar.
        _btnMigrate.Enabled = !busy && !_editor.IsDirty;
        _btnShare.Enabled = puedeCustodia;
        // The label depends on the current key class of the open file. A new entry always offers
        // to share, but the button is disabled for it.
        _btnShare.Text = node is null || node.IsNew
            ? "Compartir entre puestos…"
            : EsCompartido(node) ? "Dejar de compartir…" : "Compartir entre puestos…";
        _btnCancel.Visible = busy;

        // Disabling the tree and editor during a test keeps the operator from switching files
        // while the probe runs against the form's contents.
        _tree.Enabled = !busy;
        _editor.Enabled = !busy;

        // El «Usar este» solo se habilita sobre un archivo ya GUARDADO y limpio: es lo que se devuelve al host.
        _btnPick.Enabled = !busy && node is { IsNew: false } && !_editor.IsDirty;
        _btnPickCancel.Enabled = !busy;
        if (_selectionMode)
        {
            // The hint shows the first condition that blocks "Use this": no selection, an unsaved
            // new file, then pending edits.
            _pickHint.Text = node is null
                ? ckLocalizations.SecFiles_Pick_ChooseFromList
                : node.IsNew ? ckLocalizations.SecFiles_Pick_SaveBeforeChoosing
                : _editor.IsDirty ? ckLocalizations.SecFiles_Pick_UnsavedChanges
                : SecFileTxt.Format(ckLocalizations.SecFiles_Pick_WillReturn, node.Name);
        }
    }

    private void ConfirmSelection()
    {
        var node = CurrentNode();
        if (node is null) return;
        // These checks repeat the enablement rules of _btnPick, because a double click reaches
        // this method without passing through the button.
        if (node.IsNew) { MessageBox.Show(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Err_SaveBeforeChoosing, "Txt.SecFiles_Err_SaveBeforeChoosing"), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Information); return; }
        if (_editor.IsDirty) { MessageBox.Show(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Err_SaveOrDiscardBeforeChoosing, "Txt.SecFiles_Err_SaveOrDiscardBeforeChoosing"), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning); return; }

        // Both values are set before the event is raised, so a handler can read them right away.
        SelectedTypeKey = node.Descriptor.TypeKey;
        SelectedName = node.Name;
        SecFileHooks.Log(3, "SecFiles/ABM: elegido " + node.Descriptor.TypeKey + "/" + node.Name);
        SelectionConfirmed?.Invoke(this, EventArgs.Empty);
    }

    // Passphrase -------------------------------------------------------------------

    /// <summary>
    /// Abre la ventana de passphrase y, si cambió algo, recarga lo que está
    /// abierto: la custodia que se muestra depende de ella.
    /// </summary>
    private void OnPassphrase()
    {
        // A change reloads the open file, so pending edits are first confirmed as discarded.
        if (_editor.IsDirty && !PermitirDescartar()) return;
        using var dialog = new frmSecFilePassphrase();
        dialog.ShowDialog(FindForm());
        // The reload happens only when the dialog reports a change. The custody text and the
        // shared marker depend on the passphrase now available.
        if (dialog.CambioAlgo)
        {
            LoadSelected(reload: true);
        }

        UpdateState();
    }

    /// <summary>
    /// Pasada de migración de formatos heredados sobre el catálogo, a pedido y
    /// con el resultado a la vista del operador: primero un simulacro y, si salió
    /// limpio y se confirma, la aplicación.
    /// </summary>
    private async Task OnMigrate()
    {
        // The pass rewrites files on disk. Edits that are discarded here are lost when the tree is
        // rebuilt at the end.
        if (_editor.IsDirty && !PermitirDescartar()) return;

        var confirm = MessageBox.Show(
            "Se va a recorrer TODOS los SecFiles y pasar al formato actual lo que siga en un formato heredado.\r\n\r\n" +
            "Primero corre un simulacro, que no escribe nada. Vas a ver el detalle campo por campo y recién después decidís si se aplica.\r\n\r\n" +
            "Esto no cambia la clave de ningún archivo ni comparte nada.\r\n\r\n" +
            "¿Correr el simulacro?",
            "SecFiles",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question);
        if (confirm != DialogResult.Yes) return;

        // This blocks the UI without _cts, so there is no Cancel button. Once the migration has
        // started, it runs to the end.
        _tools.Enabled = false;
        _tree.Enabled = false;
        UseWaitCursor = true;
        try
        {
            // true asks for a dry run. ConfigureAwait(true) brings execution back to the UI
            // thread, which the report dialog and the controls below need.
            var preview = await Task.Run(() => SecretMigrator.MigrateLegacyFormats(DateTime.Now, true)).ConfigureAwait(true);
            UseWaitCursor = false;

            string simulacro = frmSecFileReport.Describir(preview, "SIMULACRO");
            // The apply button is offered only when the dry run is clean. With anything to review,
            // the report can only be closed.
            bool aplicar = frmSecFileReport.Mostrar(FindForm(),
                "Migración de formatos heredados — simulacro",
                simulacro,
                textoAceptar: preview.IsClean ? $"Aplicar la migración ({preview.Total} campos)" : null);

            // This check comes before aplicar, so an unclean dry run always ends with this
            // warning, whatever the dialog returned.
            if (!preview.IsClean)
            {
                MessageBox.Show("No se aplicó nada. El simulacro encontró campos que hay que revisar —están listados en el reporte— y la migración no debería correr hasta resolverlos.\r\n\r\n" +
                    "Los .cfg con JSON inválido hay que corregirlos a mano; el migrador no los toca a propósito.",
                    "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (!aplicar) return;

            UseWaitCursor = true;
            // The real run is a separate pass. Its result may differ from the dry run if files
            // changed in between, which is why it gets its own report.
            var report = await Task.Run(() => SecretMigrator.MigrateLegacyFormats(DateTime.Now, false)).ConfigureAwait(true);
            UseWaitCursor = false;

            SecFileHooks.Log(1, "SecFiles/ABM: migración de formatos heredados. " + report);
            frmSecFileReport.Mostrar(FindForm(),
                "Migración de formatos heredados — resultado",
                frmSecFileReport.Describir(report, "MIGRACIÓN"),
                null);
            // The rebuild drops every cached Model, so the formats shown after this reflect the
            // rewritten files.
            RebuildTree();
        }
        catch (Exception ex)
        {
            SecFileHooks.Log(1, "SecFiles/ABM: fallo en la migración de formatos: " + ex);
            MessageBox.Show(ex.Message, "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        finally
        {
            UseWaitCursor = false;
            _tree.Enabled = true;
            _tools.Enabled = true;
            UpdateState();
        }
    }

    /// <summary>
    /// Pasa a compartir el archivo abierto o lo vuelve a la clave de este puesto.
    /// Corre primero un simulacro y solo aplica el cambio si salió limpio.
    /// </summary>
    private async Task OnShare()
    {
        var node = CurrentNode();
        // Changing the key class needs a saved file whose model loaded. Its key class is read from
        // that model.
        if (node is null || node.IsNew || node.Model is null) return;

        bool hoyCompartido = EsCompartido(node);
        var destino = hoyCompartido ? SecFileKeyClass.Machine : SecFileKeyClass.Shared;

        // Without a local passphrase there is no shared key to encrypt with. The operator is sent
        // to configure one, and the change itself is not attempted in this call.
        if (destino == SecFileKeyClass.Shared && !SecFileKeyResolver.SharedAvailable)
        {
            var r = MessageBox.Show(
                "Este puesto no tiene passphrase de SecFiles configurada, así que no hay con qué cifrar un archivo compartido.\r\n\r\n¿Configurarla ahora?",
                "SecFiles", MessageBoxButtons.YesNo, MessageBoxIcon.Information);
            if (r == DialogResult.Yes) OnPassphrase();
            return;
        }

        string pregunta = destino == SecFileKeyClass.Shared
            ? $"Se van a re-cifrar los secretos de «{node.Name}» con la passphrase compartida.\r\n\r\n" +
              "A partir de ese momento, CUALQUIER puesto que tenga la misma passphrase y una copia de este archivo puede leer sus credenciales. " +
              "Es una decisión de distribución, no de formato.\r\n\r\nLos otros SecFiles no se tocan.\r\n\r\n¿Continuar?"
            : $"Se van a re-cifrar los secretos de «{node.Name}» con la clave de ESTA máquina.\r\n\r\n" +
              "Después de esto, el archivo deja de poder leerse en los demás puestos. Si alguno lo estaba usando, va a empezar a fallar.\r\n\r\n¿Continuar?";
        if (MessageBox.Show(pregunta, "SecFiles", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) != DialogResult.Yes) return;

        // The folder and name are copied into locals, so the background lambdas never touch the
        // tree entry.
        string folder = node.Descriptor.Folder;
        string name = node.Name;

        _tools.Enabled = false;
        _tree.Enabled = false;
        UseWaitCursor = true;
        try
        {
            // Simulacro primero: si no sale limpio no se toca nada.
            var preview = await Task.Run(() => SecretMigrator.ChangeKeyClass(folder, name, destino, DateTime.Now, true)).ConfigureAwait(true);
            // When the dry run is not clean, the method stops before any write. FatalError is
            // preferred over the report's summary when present.
            if (!preview.IsClean)
            {
                MessageBox.Show("El simulacro no salió limpio, así que NO se cambió nada:\r\n\r\n" + (preview.FatalError ?? preview.ToString()) + "\r\n\r\nRevisá el log de seguridad para el detalle campo por campo.",
                    "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            var report = await Task.Run(() => SecretMigrator.ChangeKeyClass(folder, name, destino, DateTime.Now, false)).ConfigureAwait(true);
            // The cache is invalidated right after the write, so the reload below and other
            // readers see the new key class instead of a cached copy.
            SecFileHooks.InvalidateCache(node.Path);
            SecFileHooks.Log(1, $"SecFiles/ABM: {folder}/{name} pasó a clase {destino}. {report}");
            // A report that is not clean after a clean dry run means part of the change was
            // applied. Execution still falls through to the reload, so the editor shows the file
            // as it is now.
            if (!report.IsClean)
            {
                MessageBox.Show("El cambio se aplicó parcialmente:\r\n\r\n" + (report.FatalError ?? report.ToString()) + "\r\n\r\nSe conservan los backups. Revisá el log de seguridad.",
                    "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            // The reload refreshes the model, the custody line and the shared marker on the node.
            LoadSelected(reload: true);
        }
        catch (Exception ex)
        {
            SecFileHooks.Log(1, $"SecFiles/ABM: fallo cambiando la clase de {folder}/{name}: {ex}");
            MessageBox.Show(ex.Message, "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        finally
        {
            UseWaitCursor = false;
            _tree.Enabled = true;
            _tools.Enabled = true;
            UpdateState();
        }
    }

    // Alta -------------------------------------------------------------------------

    private void CreateNew(SecFileTypeDescriptor type)
    {
        // No se crea un archivo NUEVO encima de unos cambios sin guardar.
        if (_editor.IsDirty && !PermitirDescartar()) return;

        string? name = Prompt(SecFileTxt.Format(ckLocalizations.SecFiles_Prompt_NewName, type.DisplayName), "");
        if (string.IsNullOrWhiteSpace(name)) return;
        name = name.Trim();

        // El nombre termina formando una ruta: un '\', '/' o '..' la sacaría
        // fuera de la carpeta del tipo y el archivo quedaría fuera del catálogo.
        if (!IsValidFileName(name)) return;
        // The existence check happens before the node is created, so two files with the same name
        // cannot coexist. A new name that matches an existing file is rejected here, not at save
        // time.
        if (File.Exists(type.PathOf(name)))
        {
            MessageBox.Show(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Err_NameExists, "Txt.SecFiles_Err_NameExists"), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return;
        }

        // The entry is marked IsNew. Duplicate, Delete, Share and Pick stay disabled for it until
        // it is saved.
        var node = new SecFileEntry { Descriptor = type, Name = name, IsNew = true };
        var treeNode = new TreeNode(name) { Tag = node, ForeColor = Color.FromArgb(30, 100, 60) };

        // Se quita el cartel de «vacío» antes de agregar el nodo.
        RemoveEmptyPlaceholder();

        // Árbol aplanado: el nodo va en la raíz; si no, abajo de la rama del tipo,
        // creándola si todavía no existe.
        if (_flattened)
        {
            _tree.Nodes.Add(treeNode);
        }
        else
        {
            // The type branch is found by descriptor reference. A filter can hide a branch with no
            // matches, so it may need to be created here.
            var root = _tree.Nodes.Cast<TreeNode>().FirstOrDefault(n => n.Tag == type);
            if (root is null)
            {
                root = new TreeNode(type.DisplayName) { Tag = type };
                _tree.Nodes.Add(root);
            }
            root.Nodes.Add(treeNode);
            root.Expand();
        }

        // Setting SelectedNode raises the selection events, and LoadSelected then builds the empty
        // model through Descriptor.Create.
        _tree.SelectedNode = treeNode;
        _editor.FocusFirstEditable();
    }

    private void OnSave()
    {
        var node = CurrentNode();
        if (node?.Model is null) return;

        var errors = _editor.Validate();
        if (errors.Count > 0)
        {
            MessageBox.Show(ckLocalizations.SecFiles_Err_CheckFields + "\n\n• " + string.Join("\n• ", errors), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return;
        }

        try
        {
            // The form is copied into the model before saving. If Save fails, the model keeps the
            // edits and the editor stays dirty, because MarkSaved runs only after success.
            _editor.ApplyToModel();
            var (ok, error) = node.Descriptor.Save(node.Model, node.Name);
            if (!ok)
            {
                MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Err_CannotSave, error), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            _editor.MarkSaved();
            SecFileHooks.Log(3, $"SecFiles/ABM: guardado {node.Path}");
            // A new file is re-listed from disk. That replaces the provisional green node with a
            // regular entry, and the selection is restored by type and name.
            if (node.IsNew) { RebuildTree(); SelectNodeOf(node.Descriptor, node.Name); }
            else LoadSelected(reload: true);
        }
        catch (Exception ex)
        {
            SecFileHooks.Log(1, $"SecFiles/ABM: fallo al guardar {node.Path}: {ex}");
            MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Err_CannotSave, ex.Message), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }

    private void SelectNodeOf(SecFileTypeDescriptor type, string name)
    {
        foreach (var n in AllTreeNodes())
        {
            // The match is by descriptor reference plus a case-insensitive name, so files with the
            // same name under different types are not confused.
            if (n.Tag is SecFileEntry tag && ReferenceEquals(tag.Descriptor, type) && string.Equals(tag.Name, name, StringComparison.OrdinalIgnoreCase))
            { _tree.SelectedNode = n; return; }
        }
    }

    /// <summary>
    /// Selecciona — y por tanto carga en el editor vía <see cref="LoadSelected"/> — el SecFile cuyo
    /// <b>name</b> físico sea el indicado, recorriendo el árbol ya cargado. Devuelve
    /// false si no existe ningún SecFile con ese name en el árbol.
    /// </summary>
    /// <remarks>
    /// Si hay cambios sin guardar en el editor, se pide el mismo descarte que en
    /// cualquier otra selección.
    /// </remarks>
    public bool SelectByName(string name)
    {
        // Blank names are rejected without touching the selection.
        if (string.IsNullOrWhiteSpace(name)) return false;
        foreach (var n in AllTreeNodes())
        {
            // Only the name is compared, so when several types hold the same name, the first in
            // tree order wins.
            if (n.Tag is SecFileEntry tag && string.Equals(tag.Name, name, StringComparison.OrdinalIgnoreCase))
            {
                _tree.SelectedNode = n;
                return true;
            }
        }
        return false;
    }

    // --- Otras acciones ---------------------------------------------------------

    private void OnDuplicate()
    {
        var node = CurrentNode();
        if (node is null || node.IsNew) return;
        // The suggestion is the current name plus the localized copy suffix. The operator can
        // still edit it.
        string suggestion = node.Name + SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Suffix_Copy, "Txt.SecFiles_Suffix_Copy");
        string? name = Prompt(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Prompt_CopyName, "Txt.SecFiles_Prompt_CopyName"), suggestion);
        if (string.IsNullOrWhiteSpace(name)) return;
        name = name.Trim();
        if (!IsValidFileName(name)) return;  // misma razón que en el alta: no fuera de la carpeta del tipo

        var target = node.Descriptor.PathOf(name);
        if (File.Exists(target))
        {
            MessageBox.Show(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Err_AlreadyExists, "Txt.SecFiles_Err_AlreadyExists"), "SecFiles");
            return;
        }

        try
        {
            // The file is copied as stored, keeping its encrypted secrets and key class. Without
            // the overwrite flag, a target that appeared after the check makes this throw, and the
            // catch reports it.
            File.Copy(node.Path, target);
            SecFileHooks.InvalidateCache(target);
            SecFileHooks.Log(3, $"SecFiles/ABM: duplicado {node.Path} → {target}");
            RebuildTree();
            SelectNodeOf(node.Descriptor, name);
        }
        catch (Exception ex)
        {
            MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Err_CannotDuplicate, ex.Message), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }

    private void OnDelete()
    {
        var node = CurrentNode();
        if (node is null || node.IsNew) return;

        string? typed = Prompt(SecFileTxt.Format(ckLocalizations.SecFiles_Prompt_DeleteConfirm, node.Name), "");
        // The operator must retype the file name, case-insensitively, to confirm. Cancelling the
        // prompt returns null and deletes nothing.
        if (typed is null || !string.Equals(typed.Trim(), node.Name, StringComparison.CurrentCultureIgnoreCase))
            return;

        try
        {
            // paso por _papelera/ por las dudas.
            string recyclebinFolderPath = Path.Combine(string.IsNullOrEmpty(RootPath) ? Path.GetDirectoryName(Path.GetDirectoryName(node.Path))! : RootPath, "_papelera", node.Descriptor.Folder);
            Directory.CreateDirectory(recyclebinFolderPath);
            // The time part uses periods because ':' is not allowed in Windows file names. The
            // second-level stamp keeps repeated deletions of one name apart.
            string stamp = DateTime.Now.ToString("yyyy-MM-dd HH.mm.ss");
            // The copy comes before the delete. If the copy throws, even because that stamped name
            // already exists, the original is never deleted.
            File.Copy(node.Path, Path.Combine(recyclebinFolderPath, $"{node.Name}.{stamp}.cfg"), overwrite: false);
            File.Delete(node.Path);
            SecFileHooks.InvalidateCache(node.Path);
            SecFileHooks.Log(1, $"SecFiles/ABM: ELIMINADO {node.Path} (copia en {recyclebinFolderPath})");
            RebuildTree();
        }
        catch (Exception ex)
        {
            SecFileHooks.Log(1, $"SecFiles/ABM: fallo al eliminar {node.Path}: {ex}");
            MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Err_CannotDelete, ex.Message), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }

    // Pruebas ----------------------------------------------------------------------

    private void ClearResults()
    {
        _results.Items.Clear();
        _resultSummary.Text = ckLocalizations.SecFiles_Msg_NoTestsRun;
        _resultSummary.ForeColor = SystemColors.ControlText;
    }

    private async Task OnTest()
    {
        var node = CurrentNode();
        if (node?.Model is null) return;

        // Lo que se PRUEBA es lo que dice el formulario, no lo que hay guardado:
        // así se puede comprobar una URL o unas credenciales ANTES de guardar.
        object probeInstance;
        // The probe is built from the form fields, so a validation or conversion failure is
        // reported here and the test does not start.
        try { probeInstance = _editor.BuildProbeInstance(); }
        catch (Exception ex) { MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Err_CannotBuildTest, ex.Message), "SecFiles"); return; }

        // A type without ISecFileTestable is reported in the summary line and never enters the
        // busy state.
        if (probeInstance is not ISecFileTestable testable)
        {
            ClearResults();
            _resultSummary.Text = SecFileTxt.Format(ckLocalizations.SecFiles_Msg_NotTestable, node.Descriptor.DisplayName);
            _resultSummary.ForeColor = Color.FromArgb(150, 110, 20);
            return;
        }

        ClearResults();
        _resultSummary.Text = ckLocalizations.SecFiles_Msg_Testing + string.Join(" → ", testable.DescribeTest());

        // Creating _cts is what UpdateState reads as busy. It shows Cancel and locks the tree,
        // editor and toolbar actions for the duration.
        _cts = new CancellationTokenSource();
        UpdateState();
        try
        {
            var context = new SecFileTestContext
            {
                RootPath = RootPath,
                Progress = new Progress<SecFileTestStep>(ShowStep),
                Log = SecFileHooks.Log,
                // Se pide un token nuevo: se está probando la credencial que se edita.
                ForceFreshToken = true,
            };
            // The await keeps the UI context, so ShowResult and the finally block run on the UI
            // thread.
            var result = await testable.TestAsync(context, _cts.Token);
            ShowResult(result);
        }
        catch (OperationCanceledException)
        {
            _resultSummary.Text = "Prueba cancelada.";
            _resultSummary.ForeColor = Color.FromArgb(150, 110, 20);
        }
        catch (Exception ex)
        {
            // Una prueba que lanza está fuera de contrato: se registra y se muestra al operador.
            SecFileHooks.Log(1, $"SecFiles/ABM: la prueba lanzó fuera de contrato: {ex}");
            _resultSummary.Text = "La prueba falló de forma inesperada: " + ex.Message;
            _resultSummary.ForeColor = Color.FromArgb(176, 42, 42);
        }
        finally
        {
            // Clearing _cts in finally ends the busy state on every path: success, cancellation or
            // an unexpected exception.
            _cts?.Dispose();
            _cts = null;
            UpdateState();
        }
    }

    private void ShowStep(SecFileTestStep step)
    {
        string icon = step.Severity switch
        {
            SecFileTestSeverity.Ok => "OK",
            SecFileTestSeverity.Warning => "!",
            SecFileTestSeverity.Error => "✕",
            _ => "–",
        };
        // Elapsed time is shown in whole milliseconds; for example 12.6 ms shows as "13".
        var item = new ListViewItem(new[] { icon, step.Name, step.Elapsed.TotalMilliseconds.ToString("F0"), step.Message })
        {
            ForeColor = step.Severity switch
            {
                SecFileTestSeverity.Ok => Color.FromArgb(20, 110, 60),
                SecFileTestSeverity.Warning => Color.FromArgb(150, 110, 20),
                SecFileTestSeverity.Error => Color.FromArgb(176, 42, 42),
                _ => Color.Gray,
            },
        };
        _results.Items.Add(item);
        // EnsureVisible keeps the latest step on screen while the list grows.
        item.EnsureVisible();
    }

    private void ShowResult(SecFileTestResult result)
    {
        _resultSummary.Text = (result.Success ? ckLocalizations.SecFiles_Res_OkPrefix : ckLocalizations.SecFiles_Res_FailedPrefix) + result.Summary +
            (string.IsNullOrEmpty(result.DiagnosticId) ? "" : SecFileTxt.Format(ckLocalizations.SecFiles_Msg_RefDiagnostic, result.DiagnosticId));
        _resultSummary.ForeColor = result.Success ? Color.FromArgb(20, 110, 60) : Color.FromArgb(176, 42, 42);
    }

    private async Task OnTestAll()
    {
        // The batch loads every file from disk and clears the results, so pending edits are first
        // confirmed as discarded.
        if (_editor.IsDirty && !PermitirDescartar()) return;

        if (MessageBox.Show(
                SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Confirm_TestAll, "Txt.SecFiles_Confirm_TestAll"),
                SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_TestAll, "Txt.SecFiles_Btn_TestAll"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
            return;

        // Solo los que implementan ISecFileTestable: los demás no tienen nada que comprobar.
        var items = new List<SecFileTestRunner.BatchItem>();
        int sinTester = 0;
        // The batch covers the whole catalog, ignoring both TypeFilter and the text filter.
        foreach (var type in SecFileCatalog.Types)
        {
            // A null listing skips the type silently. A listing that throws is logged and the type
            // is skipped.
            List<string>? names;
            try { names = type.List(); }
            catch (Exception ex)
            {
                SecFileHooks.Log(1, "SecFiles/ABM: fallo listando " + type.Folder + ": " + ex.Message);
                continue;
            }
            if (names is null) continue;

            foreach (var name in names)
            {
                try
                {
                    // Each file is loaded from disk here, not from the tree's cached models. Files
                    // that fail to load are logged and counted nowhere.
                    object? instance = type.Load(name);
                    if (instance is ISecFileTestable t)
                        items.Add(new SecFileTestRunner.BatchItem { Key = $"{type.TypeKey}/{name}", Target = t });
                    else if (instance is not null)
                        sinTester++;   // SecFile de un tipo sin tester propio: se salta
                }
                catch (Exception ex)
                {
                    SecFileHooks.Log(1, $"SecFiles/ABM: no se pudo cargar {type.Folder}/{name} para el lote: {ex.Message}");
                }
            }
        }

        ClearResults();
        if (items.Count == 0)
        {
            _resultSummary.Text = sinTester > 0
                ? SecFileTxt.Format(ckLocalizations.SecFiles_Msg_NoneTestable, sinTester)
                : ckLocalizations.SecFiles_Msg_NoFilesToTest;
            return;
        }
        _resultSummary.Text = SecFileTxt.Format(ckLocalizations.SecFiles_Msg_TestingCount, items.Count);

        _cts = new CancellationTokenSource();
        UpdateState();

        int done = 0;
        int failed = 0;
        // This Progress is created on the UI thread, so done, failed and the list are updated only
        // there. The counters need no locking even with parallel tests.
        var progress = new Progress<SecFileTestRunner.BatchItem>(item =>
        {
            done++;
            // An item with no Result counts as failed.
            bool ok = item.Result?.Success ?? false;
            if (!ok) failed++;

            var li = new ListViewItem(new[]
            {
                ok ? "OK" : "✕",
                item.Key,
                item.Result is { } r ? r.Elapsed.TotalMilliseconds.ToString("F0") : "",
                item.Result?.Summary ?? "",
            })
            { ForeColor = ok ? Color.FromArgb(20, 110, 60) : Color.FromArgb(176, 42, 42) };
            _results.Items.Add(li);

            _resultSummary.Text = SecFileTxt.Format(ckLocalizations.SecFiles_Msg_TestedProgress, done, items.Count, failed) +
                (sinTester > 0 ? SecFileTxt.Format(ckLocalizations.SecFiles_Msg_WithoutTester, sinTester) : "");
        });

        try
        {
            var context = new SecFileTestContext { RootPath = RootPath, Log = SecFileHooks.Log };
            // At most 4 files are tested at once. Unlike the single test, ForceFreshToken is left
            // at its default here.
            await SecFileTestRunner.RunAsync(items, context, maxParallel: 4, progress: progress, ct: _cts.Token);
            // The text is left as the last progress update wrote it. Only the color is set, from
            // the final failure count.
            _resultSummary.ForeColor = failed == 0 ? Color.FromArgb(20, 110, 60) : Color.FromArgb(176, 42, 42);
        }
        catch (OperationCanceledException)
        {
            _resultSummary.Text = "Pruebas canceladas.";
            _resultSummary.ForeColor = Color.FromArgb(150, 110, 20);
        }
        catch (Exception ex)
        {
            SecFileHooks.Log(1, $"SecFiles/ABM: el lote de pruebas lanzó fuera de contrato: {ex}");
            _resultSummary.Text = "El lote falló de forma inesperada: " + ex.Message;
            _resultSummary.ForeColor = Color.FromArgb(176, 42, 42);
        }
        finally
        {
            _cts?.Dispose();
            _cts = null;
            UpdateState();
        }
    }

    // -------------------------------------------------------------------------

    private static string? Prompt(string prompt, string value)
    {
        using var dialog = new Form
        {
            Text = "SecFiles", FormBorderStyle = FormBorderStyle.FixedDialog,
            StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false,
            ClientSize = new Size(460, 150),
        };
        dialog.Controls.Add(new Label { Text = prompt, Left = 12, Top = 12, Width = 436, Height = 48 });
        dialog.Controls.Add(new TextBox { Text = value, Left = 12, Top = 66, Width = 436 });
        dialog.Controls.Add(new Button { Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Accept, "Txt.SecFiles_Btn_Accept"), DialogResult = DialogResult.OK, Left = 268, Top = 100, Width = 88 });
        dialog.Controls.Add(new Button { Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Btn_Cancel, "Txt.SecFiles_Btn_Cancel"), DialogResult = DialogResult.Cancel, Left = 360, Top = 100, Width = 88 });
        // The indexes follow the order the controls were added: 0 label, 1 text box, 2 accept, 3
        // cancel. Reordering the Add calls breaks these casts.
        dialog.AcceptButton = (IButtonControl)dialog.Controls[2];
        dialog.CancelButton = (IButtonControl)dialog.Controls[3];
        // A null result means the dialog was cancelled. An accepted empty text comes back as "",
        // and each caller rejects it.
        return dialog.ShowDialog() == DialogResult.OK ? ((TextBox)dialog.Controls[1]).Text : null;
    }

    private static bool IsValidFileName(string? name)
    {
        // "." and ".." contain no invalid file name characters, so they are rejected explicitly.
        if (string.IsNullOrWhiteSpace(name) || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || name == "." || name == "..")
        {
            MessageBox.Show(SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Err_InvalidFileName, "Txt.SecFiles_Err_InvalidFileName"), "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return false;
        }
        return true;
    }

    /// <summary>Hoja del árbol: un SecFile de un tipo, cargado o por crear.</summary>
    private sealed class SecFileEntry
    {
        public required SecFileTypeDescriptor Descriptor { get; init; }
        public required string Name { get; init; }
        public bool IsNew { get; init; }
        /// <summary>
        /// Model is filled lazily by LoadSelected, and null means it is not loaded yet or could not
        /// be read.
        /// </summary>
        public object? Model { get; set; }
        /// <summary>
        /// The path is computed from the descriptor on every access, so it always follows the
        /// current name and folder.
        /// </summary>
        public string Path => Descriptor.PathOf(Name);
    }
}
