/*
 * Edits a key/value list in a two-column grid that is filled from the adapter by Load and read
 * back through Items. When the adapter marks values as secret, the value column is drawn as
 * bullets while _masked is true, and editing a non-empty masked value is canceled. The reveal
 * button clears _masked only if SecFileHooks.CanReveal agrees, then raises Revealed, and ReMask
 * puts the mask back. Changed fires on cell edits and deleted rows so the host can track pending
 * changes.
 */
namespace Functions.Security.UI;

/// <summary>Editor de la lista key→value (Headers del transport). Se maneja todo dentro del mismo formulario (sin subventana de proceso hijo).</summary>
[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public sealed class SecFileListEditor : System.Windows.Forms.UserControl
{
    private readonly ISecFileListAdapter          _adapter;
    private readonly System.Windows.Forms.DataGridView _grid   = new();
    /// <summary>Botón "Mostrar/Ocultar" de los valores de TODA la lista.</summary>
    private readonly System.Windows.Forms.Button       _reveal = new();
    private readonly System.Windows.Forms.ToolTip      _tip    = new();
    /// <summary>
    /// Starts true so secret values are bulleted from the first paint; only the reveal click clears
    /// it and only ReMask sets it again.
    /// </summary>
    private bool _masked = true;

    public SecFileListEditor(ISecFileListAdapter adapter, bool readOnly)
    {
        _adapter = adapter;
        Width  = 470;
        Height = 132;

        _grid.Dock = System.Windows.Forms.DockStyle.Top;
        _grid.Height = 104;
        _grid.AllowUserToAddRows     = !readOnly;
        _grid.AllowUserToDeleteRows  = !readOnly;
        _grid.ReadOnly               = readOnly;
        _grid.RowHeadersVisible      = false;
        _grid.AutoSizeColumnsMode    = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
        _grid.EditMode               = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
        _grid.Columns.Add(new System.Windows.Forms.DataGridViewTextBoxColumn { HeaderText = adapter.KeyHeader,   FillWeight = 35f });
        _grid.Columns.Add(new System.Windows.Forms.DataGridViewTextBoxColumn { HeaderText = adapter.ValueHeader, FillWeight = 65f });
        // Changed carries no details; the host reads Items again to get the current list.
        _grid.CellValueChanged += (_, _) => Changed?.Invoke(this, EventArgs.Empty);
        _grid.UserDeletedRow   += (_, _) => Changed?.Invoke(this, EventArgs.Empty);
        // Con la lista enmascarada, la columna del secreto se pinta con bullets (el estado vive
        // en este control; la grilla sólo lo "muestra" vía formatting).
        _grid.CellFormatting   += (_, a) =>
        {
            if (!_adapter.ValueIsSecret || !_masked || a.ColumnIndex != 1) return;
            var raw = System.Convert.ToString(a.Value) ?? "";
            if (raw.Length == 0) return;
            // The bullet count is capped at 16, so a 40-character value shows 16 bullets and a
            // 5-character value shows 5. Empty values returned above and stay blank.
            a.Value = new string('•', System.Math.Min(raw.Length, 16));
            // Marks the bullet text as the final display value so the grid does not format the raw
            // value over it.
            a.FormattingApplied = true;
        };
        // A masked, non-empty secret value cannot be edited: the edit box would start with the
        // bullet text. Show the values first to edit them.
        _grid.CellBeginEdit    += (_, a) =>
        {
            if (_adapter.ValueIsSecret && _masked && a.ColumnIndex == 1
                && !string.IsNullOrEmpty(System.Convert.ToString(_grid.Rows[a.RowIndex].Cells[1].Value)))
                a.Cancel = true;
        };

        _reveal.Text       = SecFileTxt.TextOrFallback(MelnoRo.Localizations.ckLocalizations.SecFiles_Editor_ShowValues,
                                          "Txt.SecFiles_Editor_ShowValues");
        _reveal.Width      = 110;
        _reveal.Height     = 23;
        _reveal.Top        = 106;
        _reveal.FlatStyle  = System.Windows.Forms.FlatStyle.System;
        _reveal.Visible    = adapter.ValueIsSecret;
        // Read once to set up the button; the click handler asks again and disables the button if
        // reveal is refused at that moment.
        bool canRevealAtAll = SecFileHooks.CanReveal();
        _reveal.Enabled    = canRevealAtAll;
        if (!canRevealAtAll)
            _tip.SetToolTip(_reveal, SecFileTxt.TextOrFallback(MelnoRo.Localizations.ckLocalizations.SecFiles_Editor_RevealDisabled,
                                                  "Txt.SecFiles_Editor_RevealDisabled"));
        _reveal.Click += (_, _) =>
        {
            // While revealed, a click always hides, without consulting the hook.
            if (!_masked) { ReMask(); return; }          // ocultar al tiro
            if (!SecFileHooks.CanReveal()) { _reveal.Enabled = false; return; }
            _masked = false;
            _reveal.Text = SecFileTxt.TextOrFallback(MelnoRo.Localizations.ckLocalizations.SecFiles_Editor_HideValues,
                                        "Txt.SecFiles_Editor_HideValues");
            // Repaints so CellFormatting runs again with the new _masked value; otherwise the
            // bullets would remain until the next repaint.
            _grid.Refresh();
            Revealed?.Invoke(this, EventArgs.Empty);
        };

        Controls.Add(_reveal);
        Controls.Add(_grid);
    }

    /// <summary>Reenmascara toda la lista: botón y pintado de bullets del secreto.</summary>
    public void ReMask()
    {
        // Repeated calls do nothing once masked, and the IsDisposed check lets the panel's global
        // remask call this after the grid is gone.
        if (_masked || _grid.IsDisposed) return;   // ya enmascarado / sin destape
        _masked = true;
        _reveal.Text = SecFileTxt.TextOrFallback(MelnoRo.Localizations.ckLocalizations.SecFiles_Editor_ShowValues,
                                    "Txt.SecFiles_Editor_ShowValues");
        _grid.Refresh();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing) _tip.Dispose();
        base.Dispose(disposing);
    }

    public void Load(object model)
    {
        // Clearing first means a second Load replaces the rows instead of appending to them.
        _grid.Rows.Clear();
        foreach (var kv in _adapter.Read(model))
            _grid.Rows.Add(kv.Key, kv.Value);
    }

    public IList<KeyValuePair<string, string>> Items
    {
        get
        {
            // Reads the cell values, not the formatted text, so Items returns real secrets even
            // while the grid shows bullets.
            var list = new List<KeyValuePair<string, string>>();
            foreach (System.Windows.Forms.DataGridViewRow row in _grid.Rows)
            {
                // Skips the empty placeholder row the grid adds when new rows are allowed.
                if (row.IsNewRow) continue;
                var k = System.Convert.ToString(row.Cells[0].Value) ?? "";
                var v = System.Convert.ToString(row.Cells[1].Value) ?? "";
                // Rows with a blank key are dropped, so ("", "x") disappears; empty values and
                // duplicate keys are kept in grid order.
                if (!string.IsNullOrWhiteSpace(k)) list.Add(new(k, v));
            }
            return list;
        }
    }

    public event EventHandler? Changed;
    public event EventHandler? Revealed;
}
