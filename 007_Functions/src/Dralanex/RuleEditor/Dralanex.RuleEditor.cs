/*
 * A modal WinForms dialog for editing an ordered list of cleanup rule strings, with a test run of
 * the rules over a sample text. Edit loads the non-blank strings into Rules. On Load each string
 * is parsed into a CkRuleLine and paired with an enabled flag. Guardar writes only the enabled
 * lines back. Every edit (catalog double-click, the add box and its suggestions, step menus,
 * parameter chips, shortcuts, the raw text view) changes _lines and _enabled at the same index and
 * then ends in MarkStale or RenderTrace, which rebuild the trace cards and the step list. Execute
 * sends the text from BuildLines and SampleText to TraceRunner, and BuildLines also fills
 * _traceMap so each step can find its own trace entry.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using App.Twain;

namespace Dralanex.RuleEditor
{
    /// <summary>
    /// _lines and _enabled are parallel lists, and every insert, remove and move touches both at
    /// the same index. StateFor, BuildLines, Relayout and RefreshRunButtons all read _enabled[i]
    /// for the line _lines[i], so the two lists must keep the same length.
    /// </summary>
    public class CkRuleEditorForm : Form
    {
        /// <summary>
        /// This list is the input when the dialog opens and the output after Guardar. Reload reads
        /// it on Load, and Collect replaces it with the formatted enabled lines.
        /// </summary>
        public List<string> Rules = new List<string>();
        /// <summary>
        /// These names are only handed on to ParamEditorDialog when a parameter chip is edited.
        /// </summary>
        public string[] AvailableFields = new string[0];
        public string FieldName = "";
        public string SampleText = "";
        /// <summary>
        /// The same separator is used for every CkRuleLine.Parse and Format call, so text written
        /// by Format can be parsed back with it.
        /// </summary>
        public string ParamSeparator = ",";
        /// <summary>
        /// When this is null, nothing can run: the run buttons stay disabled, StateFor reports
        /// NotRun and the footer says no trace engine is connected.
        /// </summary>
        public CkTraceRunner TraceRunner;

        private SplitContainer _scMain;
        private SplitContainer _scRight;
        private TextBox _txtSearch;
        private TreeView _tvCatalog;
        private Panel _pnlSteps;
        private RichTextBox _rtRaw;
        private Panel _pnlTrace;
        private Label _lblFinal;
        private Label _lblFinalCap;
        private Label _lblMeta;
        private Label _lblField;
        private Label _lblStale;
        private Button _btnRunAll;
        private Button _btnRunTo;
        private TextBox _txtAdd;
        private ListBox _lstAuto;
        private ToolStripButton _btnVisual;
        private ToolStripButton _btnRaw;

        private readonly List<CkRuleLine> _lines = new List<CkRuleLine>();
        private readonly List<bool> _enabled = new List<bool>();
        /// <summary>
        /// This holds the steps returned by the last run. It is null before any run, while a run is
        /// in progress, after a failed run, and when nothing was sent.
        /// </summary>
        private IList<CkTraceStep> _trace;
        /// <summary>
        /// For each index in _lines, this holds its position in the list last sent to the runner,
        /// or -1 for a line that was disabled or past the run limit. Only BuildLines calls without
        /// a live step replace it.
        /// </summary>
        private int[] _traceMap = new int[0];
        /// <summary>
        /// This starts true and is set back to true by every edit through MarkStale. Only Execute
        /// clears it, and while it is true the current _trace is never shown against the steps.
        /// </summary>
        private bool _traceStale = true;
        /// <summary>
        /// This is -1 for a run of the whole pipeline, otherwise the index of the last rule that
        /// was run. It is only used while the trace is fresh.
        /// </summary>
        private int _traceUpTo = -1;
        private int _sel = -1;
        private bool _rawMode;
        /// <summary>
        /// Relayout is wired to _pnlSteps.Resize, and rebuilding the panel's children can raise
        /// that event again. The flag makes such a nested call return at once.
        /// </summary>
        private bool _relayouting;

        // ------------------------------------------------------------------
        // estático
        // ------------------------------------------------------------------

        public static List<string> Edit(IWin32Window owner, IEnumerable<string> rules, string fieldName,
            string[] availableFields, string sampleText, CkTraceRunner runner)
        {
            // The form is disposed when Edit returns, after Rules has been read.
            using var f = new CkRuleEditorForm();
            // Null, empty and whitespace-only entries are dropped, so a null rules argument leaves
            // Rules as an empty list.
            if (rules != null) f.Rules = rules.Where(x => !string.IsNullOrEmpty(x) && x.Trim().Length > 0).ToList();
            f.FieldName = fieldName ?? "";
            f.AvailableFields = availableFields ?? new string[0];
            f.SampleText = sampleText ?? "";
            f.TraceRunner = runner;
            // Cancel gives null, while Guardar with every rule removed or disabled gives an empty
            // list, so the caller can tell the two apart.
            return f.ShowDialog(owner) == DialogResult.OK ? f.Rules : null;
        }

        public CkRuleEditorForm()
        {
            Text = "Dralanex · Editor de reglas de limpieza";
            StartPosition = FormStartPosition.CenterScreen;
            Width = 1280; Height = 800;
            MinimumSize = new Size(940, 560);
            BackColor = Palette.Ink;
            KeyPreview = true;

            // Toolbar must run first, because it creates _scMain and _scRight, and Catalog, Steps
            // and Trace place their panels inside those.
            Toolbar();
            Catalog();
            Steps();
            Trace();
            AddBar();
            // The lines are parsed on Load rather than in the constructor, so the Rules, FieldName
            // and other values that Edit sets after construction are the ones used.
            Load += (s, e) => Reload();

            // WinForms docks children from the back of the z-order forward. Bringing the Fill
            // container to the front makes it take only the space left by the top toolbar and the
            // bottom add bar. _lstAuto is brought forward so the suggestion list draws over
            // everything.
            _scMain.BringToFront();
            _lstAuto.BringToFront();
            // Splitter distances are set only once the form has its real size. SplitterDistance
            // throws when the value is outside the allowed range, and that is swallowed here. For
            // example, with _scRight 1000 px wide, Max(420, 560) gives 560 px for the steps and
            // leaves about 440 px for the trace.
            Shown += (s, e) =>
            {
                try
                {
                    _scMain.SplitterDistance = 260;
                    _scRight.SplitterDistance = Math.Max(420, _scRight.Width - 440);
                }
                catch { }
            };
        }

        // ------------------------------------------------------------------
        // chrome
        // ------------------------------------------------------------------

        private void Toolbar()
        {
            // FixedPanel.Panel1 keeps the catalog column at its width when the window is resized,
            // and the extra width goes to the steps and the trace.
            _scMain = new SplitContainer { Dock = DockStyle.Fill, FixedPanel = FixedPanel.Panel1, BackColor = Palette.Ink, SplitterWidth = 1 };
            _scRight = new SplitContainer { Dock = DockStyle.Fill, BackColor = Palette.RuleLine, SplitterWidth = 1 };
            _scMain.Panel2.Controls.Add(_scRight);
            Controls.Add(_scMain);

            var bar = new Panel { Dock = DockStyle.Top, Height = 44, BackColor = Palette.Chrome };
            bar.Controls.Add(new Label { Text = "dralanex · reglas", Font = new Font("Segoe UI", 11f, FontStyle.Bold), ForeColor = Color.White, Location = new Point(14, 12), AutoSize = true });
            _lblMeta = new Label { Font = Palette.UISmall, ForeColor = Palette.DimOnDark, Location = new Point(160, 15), AutoSize = true };
            bar.Controls.Add(_lblMeta);

            var ts = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, BackColor = Palette.Chrome2, AutoSize = true, Dock = DockStyle.None, LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow };
            _btnVisual = new ToolStripButton("Visual") { ForeColor = Color.White };
            _btnRaw = new ToolStripButton("Texto") { ForeColor = Palette.DimOnDark };
            _btnVisual.Click += (s, e) => SetMode(false);
            _btnRaw.Click += (s, e) => SetMode(true);
            ts.Items.Add(_btnVisual); ts.Items.Add(_btnRaw);
            bar.Controls.Add(ts);
            // The view toggle stays 200 px from the right edge of the bar, but never further left
            // than x = 200, so it does not cover the title and meta labels on narrow windows.
            bar.Resize += (s, e) => ts.Location = new Point(Math.Max(200, bar.Width - 200), 9);
            Controls.Add(bar);
        }

        private void Catalog()
        {
            var side = new Panel { Dock = DockStyle.Fill, BackColor = Palette.Chrome };
            _tvCatalog = new TreeView
            {
                Dock = DockStyle.Fill, BackColor = Palette.Chrome,
                ForeColor = Color.FromArgb(203, 216, 225), BorderStyle = BorderStyle.None,
                Font = Palette.Mono, ShowLines = false, ShowRootLines = false,
                HideSelection = false, ItemHeight = 20, FullRowSelect = true,
                ShowNodeToolTips = true
            };
            // Only rule nodes carry a CkRuleDef in Tag, so double-clicking a family header does
            // nothing.
            _tvCatalog.NodeMouseDoubleClick += (s, e) =>
            {
                if (e.Node.Tag is CkRuleDef rule) InsertRule(rule);
            };

            _txtSearch = new TextBox { Dock = DockStyle.Top, Font = Palette.UI, BackColor = Palette.Chrome2, ForeColor = Color.White, BorderStyle = BorderStyle.FixedSingle };
            // The whole tree is rebuilt on every keystroke in the search box.
            _txtSearch.TextChanged += (s, e) => LoadCatalog(_txtSearch.Text);

            var head = new Label
            {
                Text = "CATÁLOGO DE REGLAS", Dock = DockStyle.Top, Height = 28, Font = Palette.Head,
                ForeColor = Palette.DimOnDark, Padding = new Padding(12, 10, 0, 0)
            };
            // The tree is added first and the header last. Docking runs from the end of the
            // collection backwards, so the header takes the top, the search box sits below it and
            // the tree fills the rest. The same order is used in Steps and Trace.
            side.Controls.Add(_tvCatalog);
            side.Controls.Add(_txtSearch);
            side.Controls.Add(head);

            _scMain.Panel1.Controls.Add(side);
            LoadCatalog("");
        }

        /// <summary>
        /// The tree is rebuilt from the catalog, one node per family that has at least one match. A
        /// rule matches when the trimmed filter is a case-insensitive substring of its Id, its
        /// Description or any alias. An empty or whitespace-only filter shows every rule.
        /// </summary>
        private void LoadCatalog(string filter)
        {
            _tvCatalog.BeginUpdate();
            _tvCatalog.Nodes.Clear();
            filter = (filter ?? "").Trim();
            bool filtering = filter.Length > 0;

            // The families are iterated from a snapshot copy taken with ToList().
            foreach (var fam in CkRuleCatalog.Families.ToList())
            {
                var rules = CkRuleCatalog.All.Where(r => r.Family == fam)
                    .Where(r => !filtering || r.Id.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0
                                        || r.Description.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0
                                        || r.Aliases.Any(a => a.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0))
                    .OrderBy(r => r.Id).ToList();
                if (rules.Count == 0) continue;
                // The family label carries its match count, for example "LIMPIEZA   (7)".
                var famNode = new TreeNode(fam.ToUpperInvariant() + "   (" + rules.Count + ")")
                {
                    ForeColor = Color.FromArgb(182, 198, 210), NodeFont = Palette.Head
                };
                foreach (var r in rules)
                {
                    // A rule with parameters shows its parameter count, for example "Id (2)".
                    // Rules in families flagged by Palette get an extra warning in the tooltip.
                    var child = new TreeNode(r.Id + (r.Params.Count > 0 ? " (" + r.Params.Count + ")" : ""))
                    {
                        Tag = r,
                        ToolTipText = r.Description + (Palette.IsFlaggedFamily(r.Family) ? "\n\n⚠ Esta regla consume tokens o hace OCR." : "")
                    };
                    famNode.Nodes.Add(child);
                }
                _tvCatalog.Nodes.Add(famNode);
                // While filtering, every family that remains is expanded. Otherwise only the
                // FamLimpieza family opens by default.
                if (filtering || fam == CkRuleCatalog.FamLimpieza) famNode.Expand();
            }
            _tvCatalog.EndUpdate();
        }

        private void Steps()
        {
            var mid = new Panel { Dock = DockStyle.Fill, BackColor = Palette.Paper };
            var head = new Panel { Dock = DockStyle.Top, Height = 38, BackColor = Color.White };
            _lblField = new Label { Font = new Font("Segoe UI", 12f, FontStyle.Bold), ForeColor = Palette.Ink, Location = new Point(16, 9), AutoSize = true, Text = "Reglas de limpieza" };
            head.Controls.Add(_lblField);
            // This draws a 1 px separator along the bottom edge of the header.
            head.Paint += (s, e) => { using (var pen = new Pen(Palette.RuleLine)) e.Graphics.DrawLine(pen, 0, head.Height - 1, head.Width, head.Height - 1); };

            _pnlSteps = new Panel { Dock = DockStyle.Fill, AutoScroll = true, BackColor = Palette.Paper };
            // Every resize of the step panel rebuilds all step controls so their widths follow the
            // panel.
            _pnlSteps.Resize += (s, e) => Relayout();

            // The raw editor shares the fill area with _pnlSteps, and SetMode and ApplyRaw swap
            // which of the two is visible. It starts hidden because visual mode is the default.
            _rtRaw = new RichTextBox
            {
                Dock = DockStyle.Fill, Font = Palette.Mono, BorderStyle = BorderStyle.None, Visible = false,
                BackColor = Color.White, WordWrap = false, AcceptsTab = true
            };

            mid.Controls.Add(_pnlSteps);
            mid.Controls.Add(_rtRaw);
            mid.Controls.Add(head);
            _scRight.Panel1.Controls.Add(mid);
        }

        private void Trace()
        {
            var panel = new Panel { Dock = DockStyle.Fill, BackColor = Palette.Paper2 };
            var head = new Panel { Dock = DockStyle.Top, Height = 74, BackColor = Color.White };
            head.Controls.Add(new Label { Text = "TRAZA SOBRE EL TEXTO DE LA ZONA", Font = Palette.Head, ForeColor = Palette.Dim, Location = new Point(12, 10), AutoSize = true });
            _lblStale = new Label { Text = "el pipeline cambió — volvé a ejecutar", Font = Palette.UISmall, ForeColor = Palette.Amber, Location = new Point(12, 26), AutoSize = true, Visible = false };
            head.Controls.Add(_lblStale);

            _btnRunAll = new Button { Text = "Ejecutar todo   F5", Height = 27, FlatStyle = FlatStyle.Flat, BackColor = Palette.Teal2, ForeColor = Color.White, Font = Palette.UI };
            _btnRunAll.FlatAppearance.BorderSize = 0;
            // -1 asks Execute for the whole pipeline.
            _btnRunAll.Click += (s, e) => Execute(-1);
            _btnRunTo = new Button { Text = "Hasta la regla seleccionada   Mayús+F5", Height = 27, FlatStyle = FlatStyle.Flat, ForeColor = Palette.Ink, Font = Palette.UI, BackColor = Color.White };
            _btnRunTo.FlatAppearance.BorderColor = Palette.Teal2;
            // _sel is read at click time, so the run stops at whichever step is selected then.
            _btnRunTo.Click += (s, e) => Execute(_sel);
            head.Controls.Add(_btnRunAll);
            head.Controls.Add(_btnRunTo);
            head.Resize += (s, e) =>
            {
                // The run-all button takes 36% of the usable width, and the other button takes the
                // rest after an 8 px gap. For example, a 424 px header gives w = 400, a run-all
                // button 144 px wide, and a second button starting at x = 164 with a width of 248.
                int w = Math.Max(120, head.Width - 24);
                _btnRunAll.SetBounds(12, 44, (int)(w * 0.36), 27);
                _btnRunTo.SetBounds(12 + (int)(w * 0.36) + 8, 44, w - (int)(w * 0.36) - 8, 27);
            };

            _pnlTrace = new Panel { Dock = DockStyle.Fill, AutoScroll = true, BackColor = Palette.Paper2 };

            var foot = new Panel { Dock = DockStyle.Bottom, Height = 62, BackColor = Color.White };
            _lblFinalCap = new Label { Text = "VALOR FINAL DEL CAMPO", Font = Palette.Head, ForeColor = Palette.Dim, Location = new Point(12, 8), AutoSize = true };
            foot.Controls.Add(_lblFinalCap);
            // The final value label has a fixed height and ends in an ellipsis, so long results do
            // not grow the footer. Its width follows the footer's resize.
            _lblFinal = new Label { Font = new Font("Consolas", 12f, FontStyle.Bold), ForeColor = Palette.Ink, Location = new Point(12, 26), AutoSize = false, Height = 28, AutoEllipsis = true };
            foot.Controls.Add(_lblFinal);
            foot.Resize += (s, e) => _lblFinal.Width = Math.Max(50, foot.Width - 24);
            foot.Paint += (s, e) => { using (var pen = new Pen(Palette.Ink, 2f)) e.Graphics.DrawLine(pen, 0, 1, foot.Width, 1); };

            panel.Controls.Add(_pnlTrace);
            panel.Controls.Add(foot);
            panel.Controls.Add(head);
            _scRight.Panel2.Controls.Add(panel);
        }

        private void AddBar()
        {
            var bar = new Panel { Dock = DockStyle.Bottom, Height = 52, BackColor = Palette.Paper };
            _txtAdd = new TextBox { Font = Palette.Mono, Location = new Point(16, 15), BorderStyle = BorderStyle.FixedSingle };
            _txtAdd.KeyDown += OnAddKeyDown;
            _txtAdd.TextChanged += (s, e) => OnAddTextChanged();
            // IntegralHeight is off so the list keeps exactly 150 px instead of snapping to whole
            // rows. That fixed height is used when the list is placed above the add box.
            _lstAuto = new ListBox { Font = Palette.Mono, Visible = false, Height = 150, BorderStyle = BorderStyle.FixedSingle, IntegralHeight = false };
            _lstAuto.DoubleClick += (s, e) => InsertAuto();
            // Guardar has no DialogResult of its own. Collect sets OK only after building the
            // result list.
            var ok = new Button { Text = "Guardar", Width = 96, Height = 28, FlatStyle = FlatStyle.Flat, BackColor = Palette.Ink, ForeColor = Color.White, Font = Palette.UI };
            ok.FlatAppearance.BorderSize = 0;
            ok.Click += (s, e) => Collect();
            var cancel = new Button { Text = "Cancelar", Width = 88, Height = 28, FlatStyle = FlatStyle.Flat, ForeColor = Palette.Dim, Font = Palette.UI, DialogResult = DialogResult.Cancel };
            cancel.FlatAppearance.BorderColor = Palette.RuleLine;
            bar.Controls.Add(_txtAdd);
            bar.Controls.Add(ok);
            bar.Controls.Add(cancel);
            // For example, a 1000 px bar gives a 760 px add box starting at 16, Cancelar at 792
            // and Guardar at 888.
            bar.Resize += (s, e) =>
            {
                _txtAdd.Width = Math.Max(120, bar.Width - 240);
                ok.Location = new Point(bar.Width - 112, 12);
                cancel.Location = new Point(bar.Width - 208, 12);
            };
            Controls.Add(bar);
            // The suggestion list belongs to the form, not the add bar, so it can open upward over
            // the step list. OnAddTextChanged converts the add box position into form coordinates
            // for it.
            Controls.Add(_lstAuto);
            CancelButton = cancel;
        }

        // ------------------------------------------------------------------
        // pipeline ↔ texto
        // ------------------------------------------------------------------

        private void Reload()
        {
            // Enabled flags are not part of Rules: every loaded rule starts enabled, and Collect
            // leaves disabled lines out of its result.
            _lines.Clear(); _enabled.Clear();
            foreach (var text in Rules)
            {
                _lines.Add(CkRuleLine.Parse(text, ParamSeparator));
                _enabled.Add(true);
            }
            _lblField.Text = string.IsNullOrEmpty(FieldName) ? "Reglas de limpieza" : FieldName;
            // This also performs the first full render of the step list and trace cards.
            MarkStale();
        }

        private void Collect()
        {
            // Pending edits in the raw view are applied first, so text typed there is what gets
            // saved.
            if (_rawMode) SetMode(false);
            var list = new List<string>();
            for (int i = 0; i < _lines.Count; i++)
                if (_enabled[i]) list.Add(_lines[i].Format(ParamSeparator));
            Rules = list;
            DialogResult = DialogResult.OK;
            Close();
        }

        // ------------------------------------------------------------------
        // ejecución / traza
        // ------------------------------------------------------------------

        /// <summary>-1 = todo el pipeline. upTo = índice de la última regla a ejecutar.</summary>
        private void Execute(int upTo)
        {
            if (_rawMode) SetMode(false);
            // A partial run needs the selected step to exist and be enabled. Otherwise the user is
            // told to pick an active rule and nothing changes.
            if (upTo >= 0 && (upTo >= _lines.Count || !_enabled[upTo]))
            {
                MessageBox.Show(this, "Elegí una regla activa del pipeline para ejecutar hasta ahí.", "Dralanex", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            // The old trace is dropped before the call, so a failed or skipped run leaves no
            // results from an earlier run on screen.
            _trace = null;
            _traceUpTo = upTo;

            int traceAt;
            string runError = null;
            // BuildLines also replaces _traceMap here, so the map matches the exact list sent to
            // the runner.
            var lines = BuildLines(out traceAt, -1, -1, null, upTo);
            // With no runner, or no enabled lines to send, no call is made. The trace then counts
            // as fresh but empty, and the footer shows "sin ejecutar".
            if (TraceRunner != null && lines.Count > 0)
            {
                Cursor = Cursors.WaitCursor;
                // The runner is called synchronously on the UI thread. The buttons are disabled so
                // a second run cannot start from queued clicks while it works.
                _btnRunAll.Enabled = _btnRunTo.Enabled = false;
                try
                {
                    _trace = TraceRunner(lines, SampleText);
                }
                catch (Exception ex)
                {
                    // After an error _trace stays null. The error text is shown after RenderTrace
                    // has run, so UpdateFinalBar does not replace it.
                    _trace = null;
                    runError = "error al ejecutar: " + ex.Message;
                }
                finally
                {
                    Cursor = Cursors.Default;
                    _btnRunAll.Enabled = _btnRunTo.Enabled = true;
                }
            }
            // The trace counts as fresh even when the call failed or was skipped, since it
            // reflects the pipeline as it is now.
            _traceStale = false;
            RenderTrace();
            if (runError != null)
            {
                _lblFinal.Text = runError;
                _lblFinal.ForeColor = Palette.Cut;
            }
        }

        /// <summary>
        /// Every edit path ends here or in RenderTrace. _trace is kept, so StateFor can show Stale
        /// rather than NotRun for the old results.
        /// </summary>
        private void MarkStale()
        {
            _traceStale = true;
            RenderTrace();
        }

        private void RenderTrace()
        {
            int ignoredTrace;
            // Only the side effect is needed: _traceMap is rebuilt for the current lines, with the
            // run limit applied only while the trace is fresh.
            var lines = BuildLines(out ignoredTrace, -1, -1, null, _traceStale ? -1 : _traceUpTo);
            _pnlTrace.SuspendLayout();
            // The old cards are disposed as well as removed, so their handles and handlers are
            // released.
            foreach (var old in _pnlTrace.Controls.OfType<Control>().ToList()) old.Dispose();
            _pnlTrace.Controls.Clear();
            for (int i = _lines.Count - 1; i >= 0; i--)
            {
                var card = new RuleStepCard
                {
                    Width = Math.Max(200, _pnlTrace.ClientSize.Width)
                };
                card.ShowStep(i, _lines[i], TraceFor(i), StateFor(i));
                card.SetHighlight(i == _sel);
                // C# for-loop variables are shared by all closures, so each card keeps its own
                // copy of the index.
                int captured = i;
                card.CardClicked += (s, e) => SelectStep(captured);
                _pnlTrace.Controls.Add(card);
            }
            _pnlTrace.ResumeLayout();
            RefreshRunButtons();
            UpdateFinalBar();
            Relayout();
        }

        /// <summary>
        /// The checks run in order of precedence. A disabled step is Disabled even after a run. For
        /// example, after running up to step 3, an enabled step 5 is OutOfScope and step 2 is
        /// Traced.
        /// </summary>
        private TraceStatus StateFor(int idx)
        {
            if (!_enabled[idx]) return TraceStatus.Disabled;
            if (TraceRunner == null) return TraceStatus.NotRun;
            if (_traceStale) return _trace != null ? TraceStatus.Stale : TraceStatus.NotRun;
            if (_trace == null) return TraceStatus.NotRun;
            if (_traceUpTo >= 0 && idx > _traceUpTo) return TraceStatus.OutOfScope;
            return TraceStatus.Traced;
        }

        private void RefreshRunButtons()
        {
            bool hasRunner = TraceRunner != null;
            _btnRunAll.Enabled = hasRunner && _lines.Count > 0;
            // Run-to needs a valid selection that is enabled, the same condition Execute checks
            // before a partial run.
            _btnRunTo.Enabled = hasRunner && _sel >= 0 && _sel < _lines.Count && _enabled[_sel];
            _btnRunAll.BackColor = _traceStale && hasRunner ? Palette.Amber : Palette.Teal2;
            _btnRunAll.ForeColor = Color.White;
            _btnRunTo.Text = _sel >= 0 && _sel < _lines.Count
                ? "Hasta la regla " + (_sel + 1) + "   Mayús+F5"
                : "Hasta la regla seleccionada   Mayús+F5";
            // This counts enabled rules in flagged families, which Palette.IsFlaggedFamily
            // decides, so the stale notice can warn that a rerun has a per-run cost.
            int costly = 0;
            for (int i = 0; i < _lines.Count; i++)
                if (_enabled[i] && Palette.IsFlaggedFamily(_lines[i].Def.Family)) costly++;
            _lblStale.Visible = _traceStale && hasRunner;
            _lblStale.Text = costly > 0
                ? "el pipeline cambió — " + costly + " regla" + (costly > 1 ? "s" : "") + " con costo por ejecución"
                : "el pipeline cambió — volvé a ejecutar";
        }

        private void UpdateFinalBar()
        {
            if (TraceRunner == null)
            {
                _lblFinalCap.Text = "VALOR FINAL DEL CAMPO";
                _lblFinal.Text = "sin motor de traza conectado";
                _lblFinal.ForeColor = Palette.Dim;
                return;
            }
            if (_trace == null || _traceStale)
            {
                _lblFinalCap.Text = "VALOR FINAL DEL CAMPO";
                _lblFinal.Text = _trace == null ? "sin ejecutar" : "desactualizado";
                _lblFinal.ForeColor = _trace == null ? Palette.Dim : Palette.Amber;
                return;
            }
            _lblFinalCap.Text = _traceUpTo >= 0 ? "VALOR EN LA REGLA " + (_traceUpTo + 1) : "VALOR FINAL DEL CAMPO";
            // The shown value is the output of the last step that actually ran, so steps the
            // runner marked NotExecuted after a halt are skipped. With no such step the value is
            // empty.
            var last = _trace.LastOrDefault(t => t.Status != CkStepStatus.NotExecuted);
            string value = last != null ? (last.TextAfter ?? "") : "";
            if (value.Length == 0)
            {
                _lblFinal.Text = "∅  el campo queda vacío";
                _lblFinal.ForeColor = Palette.Cut;
            }
            else
            {
                // "\r\n" is replaced first so that Windows line breaks become a single ⏎ rather
                // than two. For example, "A\r\nB" is shown as "A ⏎ B".
                _lblFinal.Text = value.Replace("\r\n", " ⏎ ").Replace("\n", " ⏎ ");
                _lblFinal.ForeColor = Palette.Ink;
            }
        }

        private CkTraceStep TraceFor(int idx)
        {
            // A stale trace is never shown, since its indices refer to the pipeline as it was
            // before the edit.
            if (_trace == null || _traceStale) return null;
            // Both lookups are bounds-checked, because _traceMap may come from an earlier
            // BuildLines call and _trace may hold fewer steps than were sent.
            if (idx < 0 || idx >= _traceMap.Length) return null;
            int traceIdx = _traceMap[idx];
            if (traceIdx < 0 || traceIdx >= _trace.Count) return null;
            return _trace[traceIdx];
        }

        // ------------------------------------------------------------------
        // layout del pipeline
        // ------------------------------------------------------------------

        private void Relayout()
        {
            if (_relayouting) return;
            _relayouting = true;
            try
            {
                _pnlSteps.SuspendLayout();
                foreach (var old in _pnlSteps.Controls.OfType<Control>().ToList()) old.Dispose();
                _pnlSteps.Controls.Clear();

                // depth sets the indentation. A BlockClose line moves out before it is drawn and a
                // BlockOpen line moves in after it is drawn, so the closer lines up with its
                // opener. For example, Si, X, SiFin are drawn at depths 0, 1, 0. Unbalanced
                // closers never go below 0.
                int y = 6, depth = 0;
                // Once a traced step reports Halted, every later step is drawn as not reached.
                bool reached = true;
                int runLimit = _traceStale ? -1 : _traceUpTo;
                // A Graphics object from the form is used to measure each step's preferred height,
                // and it is disposed after the loop.
                using (var g = CreateGraphics())
                {
                    for (int i = 0; i < _lines.Count; i++)
                    {
                        var line = _lines[i];
                        var def = line.Def;
                        if (def.Flow == CkRuleFlow.BlockClose) depth = Math.Max(0, depth - 1);

                        var trace = TraceFor(i);
                        var step = new RuleStepControl
                        {
                            Line = line, Index = i, Depth = depth,
                            RuleEnabled = _enabled[i], SelectedStep = (i == _sel),
                            Reached = reached, HasTrace = trace != null,
                            IsRunLimit = runLimit >= 0 && i == runLimit,
                            Left = 0, Width = Math.Max(300, _pnlSteps.ClientSize.Width - 4)
                        };
                        if (trace != null)
                        {
                            step.Status = trace.Status;
                            if (trace.Status == CkStepStatus.Error) step.ErrMsg = trace.ErrMsg;
                        }
                        step.Top = y;
                        step.Height = step.GetPreferredHeight(g);
                        int cap = i;
                        // Each step control captures its own index, as the chip and click handlers
                        // run long after the loop.
                        step.ChipClicked += (s, idx) => OnChipClicked(cap, idx);
                        step.StepClicked += (s, e) => SelectStep(cap);
                        // A fresh context menu is built for each step on every relayout, so its
                        // labels, such as Activar or Desactivar, match the current state.
                        step.ContextMenuStrip = StepMenu(cap);
                        _pnlSteps.Controls.Add(step);
                        y += step.Height;

                        if (def.Flow == CkRuleFlow.BlockOpen) depth++;
                        if (trace != null && trace.Status == CkStepStatus.Halted) reached = false;
                    }
                }
                _pnlSteps.ResumeLayout();

                int costly = 0;
                for (int i = 0; i < _lines.Count; i++)
                    if (_enabled[i] && Palette.IsFlaggedFamily(_lines[i].Def.Family)) costly++;
                // For example, 3 lines with 1 flagged rule enabled give "3 reglas   ·   1 con
                // costo por ejecución   ·   se ejecutan de arriba hacia abajo".
                _lblMeta.Text = _lines.Count + (_lines.Count == 1 ? " regla" : " reglas")
                    + (costly > 0 ? "   ·   " + costly + " con costo por ejecución" : "")
                    + "   ·   se ejecutan de arriba hacia abajo";
            }
            finally { _relayouting = false; }
        }

        private ContextMenuStrip StepMenu(int i)
        {
            var menu = new ContextMenuStrip();
            // The step is selected first so the highlight matches the partial run.
            menu.Items.Add("Ejecutar hasta acá", null, (s, e) => { SelectStep(i); Execute(i); });
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Subir   (Ctrl+Arriba)", null, (s, e) => MoveStep(i, -1));
            menu.Items.Add("Bajar   (Ctrl+Abajo)", null, (s, e) => MoveStep(i, 1));
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add(_enabled[i] ? "Desactivar" : "Activar", null, (s, e) => { _enabled[i] = !_enabled[i]; MarkStale(); });
            menu.Items.Add("Duplicar", null, (s, e) =>
            {
                // Formatting and reparsing gives a separate line object, so editing the copy's
                // arguments leaves the original unchanged. The copy is always enabled, even when
                // the original is disabled.
                var copy = CkRuleLine.Parse(_lines[i].Format(ParamSeparator), ParamSeparator);
                _lines.Insert(i + 1, copy); _enabled.Insert(i + 1, true);
                _sel = i + 1; MarkStale();
            });
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Quitar   (Del)", null, (s, e) => RemoveStep(i));
            return menu;
        }

        /// <summary>
        /// Only the highlight changes and the trace card is scrolled into view; no controls are
        /// rebuilt, so this is cheap on every click.
        /// </summary>
        private void SelectStep(int i)
        {
            _sel = i;
            foreach (var st in _pnlSteps.Controls.OfType<RuleStepControl>())
            { st.SelectedStep = (st.Index == i); st.Invalidate(); }
            foreach (var c in _pnlTrace.Controls.OfType<RuleStepCard>()) c.SetHighlight(c.Index == i);
            var card = _pnlTrace.Controls.OfType<RuleStepCard>().FirstOrDefault(c => c.Index == i);
            if (card != null) _pnlTrace.ScrollControlIntoView(card);
            RefreshRunButtons();
        }

        private void RemoveStep(int i)
        {
            if (i < 0 || i >= _lines.Count) return;
            _lines.RemoveAt(i); _enabled.RemoveAt(i);
            _sel = Math.Min(_sel, _lines.Count - 1);
            MarkStale();
        }

        private void MoveStep(int i, int delta)
        {
            int j = i + delta;
            if (i < 0 || i >= _lines.Count || j < 0 || j >= _lines.Count) return;
            var l = _lines[i]; _lines.RemoveAt(i); _lines.Insert(j, l);
            var en = _enabled[i]; _enabled.RemoveAt(i); _enabled.Insert(j, en);
            // The selection follows the moved line, so repeated Ctrl+Up keeps moving the same
            // rule.
            _sel = j;
            MarkStale();
        }

        // ------------------------------------------------------------------
        // parámetros
        // ------------------------------------------------------------------

        private void OnChipClicked(int stepIx, int paramIx)
        {
            if (stepIx < 0 || stepIx >= _lines.Count) return;
            var line = _lines[stepIx];
            var def = line.Def;
            // Clicks on chips beyond the rule definition's parameters are ignored.
            if (paramIx >= def.Params.Count) return;
            while (line.Args.Count <= paramIx) line.Args.Add("");
            var prm = def.Params[paramIx];
            string before = line.Args[paramIx];

            using (var editor = new ParamEditorDialog(def, prm, before, AvailableFields))
            {
                // A live preview is offered only when a runner exists and the step is enabled,
                // because a disabled step is not in the list BuildLines sends.
                if (TraceRunner != null && _enabled[stepIx])
                {
                    editor.PreviewFor = candidate =>
                    {
                        int previewTrace;
                        // The pipeline is built up to and including this step, with the candidate
                        // value in place of the current argument. A live step keeps _traceMap
                        // unchanged, and previewTrace gives this step's position in the preview
                        // list.
                        var previewLines = BuildLines(out previewTrace, stepIx, paramIx, candidate, stepIx);
                        if (previewTrace < 0) return null;
                        var trace = TraceRunner(previewLines, SampleText);
                        // The preview shows what this step outputs with the candidate value. It
                        // gives null when the runner returns too few steps.
                        if (trace == null || previewTrace >= trace.Count) return null;
                        return trace[previewTrace].TextAfter ?? "";
                    };
                }
                var chip = _pnlSteps.Controls.OfType<RuleStepControl>().FirstOrDefault(s => s.Index == stepIx);
                var pt = Cursor.Position;
                if (chip != null)
                {
                    // The dialog opens just below the clicked chip when its bounds are known,
                    // otherwise at the mouse cursor.
                    var r = chip.GetChipBounds(paramIx);
                    if (r != Rectangle.Empty) pt = chip.PointToScreen(new Point(r.X, r.Bottom + 4));
                }
                var wa = Screen.FromPoint(pt).WorkingArea;
                // The position is clamped to the screen's working area: at least 6 px from the
                // left and top edges and 10 px from the right and bottom, so the whole dialog
                // stays visible.
                editor.Location = new Point(Math.Max(wa.Left + 6, Math.Min(pt.X, wa.Right - editor.Width - 10)),
                                            Math.Max(wa.Top + 6, Math.Min(pt.Y, wa.Bottom - editor.Height - 10)));
                if (editor.ShowDialog(this) == DialogResult.OK)
                {
                    line.Args[paramIx] = editor.Value;
                    // An unchanged value keeps the current trace valid, so the step list is only
                    // redrawn.
                    if (editor.Value != before) MarkStale(); else RenderTrace();
                }
                else
                {
                    // On cancel the argument is left as before, and the step list is redrawn with
                    // the trace status unchanged.
                    RenderTrace();
                }
            }
        }

        /// <summary>
        /// Lines past upTo and disabled lines are skipped and mapped to -1. The others are
        /// formatted in order and mapped to their position in the list. For example, [A, B
        /// disabled, C] gives the list [A, C] and the map [0, -1, 1].
        /// </summary>
        private List<string> BuildLines(out int traceIndex, int liveStep, int liveParam, string liveValue, int upTo)
        {
            var list = new List<string>();
            var map = new int[_lines.Count];
            traceIndex = -1;
            int depth = 0;
            for (int i = 0; i < _lines.Count; i++)
            {
                if (upTo >= 0 && i > upTo) { map[i] = -1; continue; }
                if (!_enabled[i]) { map[i] = -1; continue; }
                var f = _lines[i].Def.Flow;
                // Only enabled, in-range lines count toward depth, matching what is actually sent.
                if (f == CkRuleFlow.BlockOpen) depth++;
                else if (f == CkRuleFlow.BlockClose) depth = Math.Max(0, depth - 1);
                map[i] = list.Count;
                if (i == liveStep)
                {
                    traceIndex = list.Count;
                    if (liveParam >= 0)
                    {
                        // The live value goes into a reparsed copy, so previews never change the
                        // real line.
                        var copy = CkRuleLine.Parse(_lines[i].Format(ParamSeparator), ParamSeparator);
                        while (copy.Args.Count <= liveParam) copy.Args.Add("");
                        copy.Args[liveParam] = liveValue ?? "";
                        list.Add(copy.Format(ParamSeparator));
                        continue;
                    }
                }
                list.Add(_lines[i].Format(ParamSeparator));
            }
            // Each block left open, for example by running up to a line between an opener and its
            // closer, gets a "SiFin" line at the end, so the runner receives balanced blocks.
            for (int i = 0; i < depth; i++) list.Add("SiFin");
            // Preview builds leave _traceMap as it is, since their indices do not match the
            // displayed trace.
            if (liveStep < 0) _traceMap = map;
            return list;
        }

        // ------------------------------------------------------------------
        // alta de reglas
        // ------------------------------------------------------------------

        private void InsertRule(CkRuleDef rule)
        {
            var line = new CkRuleLine { RuleId = rule.Id };
            // Every parameter starts at its catalog default, or "" when there is none.
            foreach (var p in rule.Params) line.Args.Add(p.Default ?? "");
            // The new rule goes right after the selected step, or at the end when nothing is
            // selected.
            int at = (_sel >= 0 && _sel < _lines.Count) ? _sel + 1 : _lines.Count;
            _lines.Insert(at, line); _enabled.Insert(at, true);
            // A block opener is inserted together with a closing "SiFin" line directly after it,
            // so the new block starts balanced.
            if (rule.Flow == CkRuleFlow.BlockOpen)
            {
                _lines.Insert(at + 1, new CkRuleLine { RuleId = "SiFin" });
                _enabled.Insert(at + 1, true);
            }
            _sel = at;
            MarkStale();
            // This lookup runs after MarkStale has rebuilt the step controls, so the control for
            // the new index exists.
            var step = _pnlSteps.Controls.OfType<RuleStepControl>().FirstOrDefault(s => s.Index == at);
            if (step != null) _pnlSteps.ScrollControlIntoView(step);
        }

        private void OnAddKeyDown(object sender, KeyEventArgs e)
        {
            // While suggestions are shown, Up and Down move through them without leaving the ends
            // of the list, and the key is kept from the text box.
            if (_lstAuto.Visible && (e.KeyCode == Keys.Down || e.KeyCode == Keys.Up))
            {
                int d = e.KeyCode == Keys.Down ? 1 : -1;
                int n = _lstAuto.SelectedIndex + d;
                if (n >= 0 && n < _lstAuto.Items.Count) _lstAuto.SelectedIndex = n;
                e.Handled = e.SuppressKeyPress = true;
                return;
            }
            if (e.KeyCode == Keys.Escape) { _lstAuto.Visible = false; return; }
            if (e.KeyCode != Keys.Enter) return;
            e.Handled = e.SuppressKeyPress = true;
            // Enter takes the highlighted suggestion only until "(" is typed. After that the text
            // is parsed as a full rule with arguments.
            if (_lstAuto.Visible && _lstAuto.SelectedItem != null && !_txtAdd.Text.Contains("("))
            {
                InsertAuto();
                return;
            }
            var line = CkRuleLine.Parse(_txtAdd.Text, ParamSeparator);
            var rule = string.IsNullOrEmpty(line.RuleId) ? null : CkRuleCatalog.Find(line.RuleId);
            // An unknown rule name tints the box for 800 ms. The one-shot timer stops and disposes
            // itself on its first tick.
            if (rule == null)
            {
                _txtAdd.BackColor = Palette.CutSoft;
                var t = new System.Windows.Forms.Timer { Interval = 800 };
                t.Tick += (s, ev) => { _txtAdd.BackColor = Color.White; t.Stop(); t.Dispose(); };
                t.Start();
                return;
            }
            var newLine = new CkRuleLine { RuleId = rule.Id };
            for (int i = 0; i < rule.Params.Count; i++)
                newLine.Args.Add(i < line.Args.Count ? line.Args[i] : (rule.Params[i].Default ?? ""));
            int at = (_sel >= 0 && _sel < _lines.Count) ? _sel + 1 : _lines.Count;
            _lines.Insert(at, newLine); _enabled.Insert(at, true); _sel = at;
            if (rule.Flow == CkRuleFlow.BlockOpen)
            {
                _lines.Insert(at + 1, new CkRuleLine { RuleId = "SiFin" });
                _enabled.Insert(at + 1, true);
            }
            _txtAdd.Clear(); _lstAuto.Visible = false;
            MarkStale();
        }

        private void OnAddTextChanged()
        {
            // Suggestions need at least two characters before any "(" and are hidden once "(" is
            // typed.
            string head = _txtAdd.Text.Split('(')[0].Trim();
            if (head.Length < 2 || _txtAdd.Text.Contains("("))
            {
                _lstAuto.Visible = false;
                return;
            }
            // A rule matches when the typed text is a substring of its Id or of an alias. Prefix
            // matches on the Id come first, then the rest by Id, and at most 10 are shown.
            var matches = CkRuleCatalog.All
                .Where(r => r.Id.IndexOf(head, StringComparison.OrdinalIgnoreCase) >= 0
                         || r.Aliases.Any(a => a.IndexOf(head, StringComparison.OrdinalIgnoreCase) >= 0))
                .OrderBy(r => r.Id.StartsWith(head, StringComparison.OrdinalIgnoreCase) ? 0 : 1)
                .ThenBy(r => r.Id).Take(10).ToList();
            if (matches.Count == 0) { _lstAuto.Visible = false; return; }
            _lstAuto.BeginUpdate();
            _lstAuto.Items.Clear();
            foreach (var r in matches)
                _lstAuto.Items.Add(r.Id + (r.Params.Count > 0 ? " (" + string.Join(", ", r.Params.Select(p => p.Name).ToArray()) + ")" : ""));
            _lstAuto.EndUpdate();
            // The match list is kept in Tag so InsertAuto can map the selected row back to its
            // CkRuleDef.
            _lstAuto.Tag = matches;
            _lstAuto.SelectedIndex = 0;
            _lstAuto.Width = Math.Max(380, _txtAdd.Width);
            var pt = _txtAdd.Parent.PointToScreen(_txtAdd.Location);
            var rel = PointToClient(pt);
            // The list opens above the add box, because the box sits at the bottom of the form.
            _lstAuto.Location = new Point(rel.X, rel.Y - _lstAuto.Height - 2);
            _lstAuto.Visible = true;
            _lstAuto.BringToFront();
        }

        private void InsertAuto()
        {
            if (!(_lstAuto.Tag is List<CkRuleDef> matches)) return;
            if (_lstAuto.SelectedIndex < 0 || _lstAuto.SelectedIndex >= matches.Count) return;
            var rule = matches[_lstAuto.SelectedIndex];
            _lstAuto.Visible = false;
            // Clearing the box raises TextChanged with an empty head, which also keeps the list
            // hidden.
            _txtAdd.Clear();
            InsertRule(rule);
        }

        // ------------------------------------------------------------------
        // crudo ↔ visual
        // ------------------------------------------------------------------

        private void SetMode(bool raw)
        {
            if (raw == _rawMode) return;
            if (raw)
            {
                // Every line is written, disabled ones included, because the text form has no
                // enabled flag.
                _rtRaw.Text = string.Join(Environment.NewLine, _lines.Select(Fmt).ToArray());
                _rtRaw.Visible = true;
                _pnlSteps.Visible = false;
                _rawMode = true;
            }
            else
            {
                // Formatted text and enable flags are compared before and after so that switching
                // back without changes keeps the trace valid.
                string beforeValue = string.Join("\n", _lines.Select(Fmt).ToArray());
                var beforeEnabled = _enabled.ToList();
                ApplyRaw();
                string afterValue = string.Join("\n", _lines.Select(Fmt).ToArray());
                if (afterValue != beforeValue || !_enabled.SequenceEqual(beforeEnabled)) MarkStale(); else RenderTrace();
            }
            _btnVisual.ForeColor = raw ? Palette.DimOnDark : Color.White;
            _btnRaw.ForeColor = raw ? Color.White : Palette.DimOnDark;
        }

        private void ApplyRaw()
        {
            // Blank lines and lines that parse to no rule id are dropped.
            var parsed = _rtRaw.Lines.Where(t => !string.IsNullOrWhiteSpace(t)).Select(t => CkRuleLine.Parse(t, ParamSeparator)).Where(l => !string.IsNullOrEmpty(l.RuleId)).ToList();
            // When some text remains but none of it parses, the current lines are kept and the raw
            // edits are discarded. An empty text clears the pipeline. Every parsed line comes back
            // enabled, and the selection is cleared.
            if (parsed.Count > 0 || _rtRaw.Text.Trim().Length == 0)
            {
                _lines.Clear(); _enabled.Clear();
                foreach (var l in parsed) { _lines.Add(l); _enabled.Add(true); }
                _sel = -1;
            }
            _rtRaw.Visible = false;
            _pnlSteps.Visible = true;
            _rawMode = false;
        }

        private string Fmt(CkRuleLine l) => l.Format(ParamSeparator);

        // ------------------------------------------------------------------
        // atajos
        // ------------------------------------------------------------------

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // F5 and Shift+F5 work in either view, since Execute leaves raw mode first. With
            // nothing selected, _sel is -1, so Shift+F5 runs the whole pipeline.
            if (keyData == Keys.F5) { Execute(-1); return true; }
            if (keyData == (Keys.F5 | Keys.Shift)) { Execute(_sel); return true; }
            if (!_rawMode && _sel >= 0 && _sel < _lines.Count)
            {
                if (keyData == (Keys.Control | Keys.Up)) { MoveStep(_sel, -1); return true; }
                if (keyData == (Keys.Control | Keys.Down)) { MoveStep(_sel, 1); return true; }
                // Delete removes the step only when neither text box has focus, so it still
                // deletes characters while typing.
                if (keyData == Keys.Delete && !_txtAdd.Focused && !_txtSearch.Focused) { RemoveStep(_sel); return true; }
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
    }
}
