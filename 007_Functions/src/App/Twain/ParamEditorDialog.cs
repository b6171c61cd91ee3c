/*
 * Shows a borderless popup for editing one rule parameter, with a hint and a preview label stacked
 * under the input. The input is chosen by parameter kind: an editable combo for fields or options,
 * a 0/1 drop-down for Bool, a multi-line text box, or a plain text box. Whoever opens it may
 * assign PreviewFor before it is shown. The Test button, F5 or Ctrl+Enter in multi-line mode pass
 * the current text to PreviewFor and show the result, error or empty outcome below. Apply stores
 * the text in _captured before closing with OK, and losing focus to another window closes it as
 * Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Dralanex.RuleEditor;

namespace App.Twain;

/// <summary>
/// El parámetro va arriba, el preview va DEBAJO: así no se tapa cuando escribís.
/// Enter o Ctrl+Enter aplica · F5 prueba (en texto largo también Ctrl+Enter) · Esc cancela.
/// </summary>
internal class ParamEditorDialog : Form
{
    /// <summary>
    /// Holds whichever ComboBox or TextBox was chosen for the kind; GetCurrent reads it, and the
    /// TextChanged and KeyDown handlers are attached to it whatever its type.
    /// </summary>
    private readonly Control _input;
    private readonly Label _preview;
    private readonly Button _btnTest;
    /// <summary>
    /// Set by Apply and by the Deactivate cancel; once true, Value returns _captured and Deactivate
    /// does nothing more.
    /// </summary>
    private bool _closing;
    private string _captured = "";

    /// <summary>
    /// Corre el pipeline hasta esta regla y devuelve lo guardado en el campo.
    /// null si la regla no llega a ejecutarse.
    /// </summary>
    public Func<string, string?>? PreviewFor;

    public ParamEditorDialog(CkRuleDef rule, CkParamDef p, string? current, string[]? fields)
    {
        _captured = "";
        // Without a border, OnPaint draws the 1 px frame, and Padding(1) keeps the docked panels
        // from covering it.
        FormBorderStyle   = FormBorderStyle.None;
        // Manual start position means the form never places itself; its Location must be set from
        // outside before showing.
        StartPosition     = FormStartPosition.Manual;
        ShowInTaskbar     = false;
        BackColor         = Color.White;
        Width             = 360;
        Padding           = new Padding(1);

        // ── Encabezado ──
        var head = new Panel { Dock = DockStyle.Top, Height = 40, BackColor = Palette.Paper };
        head.Controls.Add(new Label {
            Text = p.Name, Font = Palette.MonoB, ForeColor = Palette.Ink,
            Location = new Point(12, 6), AutoSize = true
        });
        head.Controls.Add(new Label {
            Text = TipoTexto(p), Font = Palette.UISmall, ForeColor = Palette.Dim,
            Location = new Point(12, 22), AutoSize = true
        });

        // ── Cuerpo: parámetro arriba · preview debajo ──
        var body = new Panel { Dock = DockStyle.Fill, Padding = new Padding(12, 10, 12, 6) };

        Label preview;

        // Field combo starts with an empty item so the parameter can be cleared; with null fields
        // that empty item is the only one, and because Text is assigned, a current value missing
        // from the list still shows.
        if (p.Kind == CkParamKind.Field) {
            var cb = new ComboBox { DropDownStyle = ComboBoxStyle.DropDown, Font = Palette.Mono, Dock = DockStyle.Top };
            cb.Items.Add("");
            if (fields != null) cb.Items.AddRange(fields);
            cb.Text = current ?? "";
            _input = cb;
        }
        else if (p.Kind == CkParamKind.Options && p.Options != null) {
            var cb = new ComboBox { DropDownStyle = ComboBoxStyle.DropDown, Font = Palette.Mono, Dock = DockStyle.Top };
            cb.Items.AddRange(p.Options);
            cb.Text = current ?? "";
            _input = cb;
        }
        else if (p.Kind == CkParamKind.Bool) {
            // Bool: "0"/"1", nunca vacío.
            var cb = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Font = Palette.Mono, Dock = DockStyle.Top };
            cb.Items.AddRange(new object[] { "0", "1" });
            // Any current value other than exactly "1", including null, selects "0".
            cb.SelectedItem = current == "1" ? "1" : "0";
            _input = cb;
        }
        else if (p.Kind == CkParamKind.Multiline) {
            // Texto largo: scroll interno.
            var tb = new TextBox {
                Multiline = true, Height = 90, Font = Palette.Mono,
                Dock = DockStyle.Top, Text = current ?? "",
                ScrollBars = ScrollBars.Vertical, AcceptsReturn = true
            };
            _input = tb;
            // Multi-line gets a wider form here and a taller one (320) further down.
            Width = 480;
        }
        else {
            _input = new TextBox { Font = Palette.Mono, Dock = DockStyle.Top, Text = current ?? "" };
        }

        // Hint pegado al input, descripción de la regla + preview debajo.
        var hint = new Label {
            Text      = string.IsNullOrEmpty(p.Hint) ? rule.Description : p.Hint,
            Font      = Palette.UISmall, ForeColor = Palette.Dim,
            Dock      = DockStyle.Top, Height = 36,
            Padding   = new Padding(0, 8, 0, 0)
        };

        // AutoEllipsis cuts off results that do not fit the 56 px label.
        preview = new Label {
            Font      = Palette.UISmall, ForeColor = Palette.Dim,
            Dock      = DockStyle.Top, Height = 56,
            Padding   = new Padding(0, 6, 0, 0),
            AutoEllipsis = true
        };
        _preview = preview;

        // Docking handles the last-added control first, so adding preview, hint, input in this
        // order stacks them input, hint, preview from the top.
        body.Controls.Add(preview);
        body.Controls.Add(hint);
        body.Controls.Add(_input);

        // ── Botones ──
        var foot = new Panel { Dock = DockStyle.Bottom, Height = 42, BackColor = Palette.Paper };

        // Probar sólo tiene sentido si sabe correr el pipeline hasta esta regla.
        _btnTest = new Button {
            Text = "Probar  (F5)", Width = 104, Height = 26,
            FlatStyle = FlatStyle.Flat, BackColor = Palette.Teal2, ForeColor = Color.White,
            Font = Palette.UI
        };
        _btnTest.FlatAppearance.BorderSize = 0;
        _btnTest.Click += (_, _) => RunPreview();

        var ok = new Button {
            Text = "Aplicar", Width = 84, Height = 26,
            FlatStyle = FlatStyle.Flat, BackColor = Palette.Ink, ForeColor = Color.White,
            Font = Palette.UI
        };
        ok.FlatAppearance.BorderSize = 0;
        // The text is captured and _closing set before DialogResult, because setting DialogResult
        // closes the form and Deactivate must not turn that close into Cancel.
        ok.Click += (_, _) => { _captured = GetCurrent(); _closing = true; DialogResult = DialogResult.OK; };

        // Cancel closes through its own DialogResult without capturing, so Value then reads the
        // live input text.
        var cancel = new Button {
            Text = "Cancelar", Width = 84, Height = 26,
            FlatStyle = FlatStyle.Flat, ForeColor = Palette.Dim,
            Font = Palette.UI, DialogResult = DialogResult.Cancel
        };
        cancel.FlatAppearance.BorderColor = Palette.RuleLine;

        foot.Controls.Add(_btnTest);
        foot.Controls.Add(ok);
        foot.Controls.Add(cancel);
        // Apply sits 12 px from the right edge and Cancel 8 px to its left; with a 358 px footer
        // Apply lands at x 262 and Cancel at 170.
        foot.Resize += (_, _) => {
            _btnTest.Location = new Point(12, 8);
            ok.Location       = new Point(foot.Width - 96 , 8);
            cancel.Location   = new Point(foot.Width - 188, 8);
        };

        // Foot is added last so it docks first at the bottom, head takes the top, and body, added
        // first, fills what remains.
        Controls.Add(body);
        Controls.Add(head);
        Controls.Add(foot);

        // AcceptButton makes Enter in single-line inputs click Apply; the multi-line box has
        // AcceptsReturn, so Enter there inserts a newline instead.
        AcceptButton = ok;
        CancelButton = cancel;
        Height = p.Kind == CkParamKind.Multiline ? 320 : 250;

        _multiline = p.Kind == CkParamKind.Multiline;

        // Every edit resets the preview to the prompt, so an old result never stays next to
        // changed text; the pipeline runs only on an explicit test.
        _input.TextChanged += (_, _) => RunPreviewForDest();

        // F5 prueba sin cerrar el diálogo.
        // Enter de un Multiline es un salto de línea: para él Ctrl+Enter prueba.
        _input.KeyDown += (_, e) => {
            if (e.KeyCode == Keys.F5) { RunPreview(); e.Handled = true; return; }
            // Outside multi-line, Ctrl+Enter applies like Enter; SuppressKeyPress keeps the key
            // from also inserting a newline.
            if (e.Control && e.KeyCode == Keys.Enter) {
                if (_multiline) RunPreview();
                else ok.PerformClick();
                e.SuppressKeyPress = true;
            }
        };

        // Button visibility is decided here, not in the constructor, because PreviewFor is a
        // public field that can be assigned after construction.
        Shown      += (_, _) => { _input.Focus(); _btnTest.Visible = PreviewFor != null; RunPreviewForDest(); };
        Deactivate += (_, _) => {
            if (_closing || !Visible) return;
            // Si el foco sigue dentro del diálogo (p. ej. el botón "Probar"), no se cierra.
            // Si se va a otra ventana, es Cancel.
            if (ContainsFocus) return;
            // Reached only when focus went to another window; the dialog closes as Cancel without
            // capturing.
            _closing = true; DialogResult = DialogResult.Cancel;
        };
    }

    /// <summary>
    /// While the dialog is open this is the live text; once closing it is the Apply snapshot, or
    /// the live text again after a Deactivate cancel.
    /// </summary>
    public string Value => _closing ? _captured : GetCurrent();

    // ═══════════════════════════════════════════════════════════════════
    //  Prueba en vivo
    // ═══════════════════════════════════════════════════════════════════

    private string GetCurrent()
        => _input is ComboBox cb ? cb.Text : _input.Text;

    /// <summary>
    /// Sin PreviewFor el preview se oculta; si no, indica cómo probar.
    /// </summary>
    private void RunPreviewForDest()
    {
        // With no PreviewFor the label is hidden and takes no space in the docked stack.
        if (PreviewFor == null) {
            _preview.Visible = false;
            return;
        }
        _preview.Visible = true;
        _preview.Font = Palette.UISmall;
        _preview.Text = "Probá para ejecutar el pipeline hasta esta regla.";
        _preview.ForeColor = Palette.Dim;
        _preview.BackColor = Color.Transparent;
    }

    private void RunPreview()
    {
        if (PreviewFor == null) { _preview.Visible = false; return; }

        _preview.Font      = Palette.UISmall;
        _preview.Text      = "Ejecutando…";
        _preview.ForeColor = Palette.Dim;
        _preview.BackColor = Color.Transparent;
        // The button is disabled during the synchronous run and re-enabled in finally, even when
        // PreviewFor throws.
        _btnTest.Enabled   = false;
        _preview.Refresh();
        // Refresh paints the running message before the call blocks the UI thread; DoEvents also
        // processes any other queued messages at this point.
        Application.DoEvents();   // que el usuario vea que está corriendo

        string? result = null;
        string? error  = null;
        try   { result = PreviewFor(GetCurrent()); }
        catch (Exception ex) { error = ex.Message; }
        finally { _btnTest.Enabled = true; }

        if (error != null) {
            _preview.Text      = "error: " + error;
            _preview.ForeColor = Palette.Cut;
            return;
        }
        // A null result is read as the rule never being reached.
        if (result == null) {
            _preview.Text      = "sin resultado (¿la regla no llega a ejecutarse?)";
            _preview.ForeColor = Palette.Cut;
            return;
        }
        if (result.Length == 0) {
            _preview.Text      = "∅  el campo queda vacío";
            _preview.ForeColor = Palette.Cut;
            _preview.BackColor = Color.Transparent;
            return;
        }

        // Verde = el texto tal cual quedaría en el campo.
        _preview.Font      = Palette.Mono;
        // CRLF is replaced before LF so no lone carriage return is left; "a\r\nb" becomes "a ⏎ b"
        // on one label line.
        _preview.Text      = result.Replace("\r\n", " ⏎ ").Replace("\n", " ⏎ ");
        _preview.ForeColor = Palette.Ink;
        _preview.BackColor = Palette.KeepSoft;
    }

    private bool _multiline;

    /// <summary>
    /// Builds the subtitle under the parameter name; kinds not listed show as plain text.
    /// </summary>
    private static string TipoTexto(CkParamDef p) => p.Kind switch {
        CkParamKind.Chars      => "conjunto de caracteres",
        CkParamKind.Number     => "número entero",
        CkParamKind.Decimal    => "número decimal",
        CkParamKind.Mask       => "máscara Like    ? un carácter · * cualquier cosa · N un dígito",
        CkParamKind.Regex      => "expresión regular",
        CkParamKind.Field      => "campo Captika",
        CkParamKind.Options    => "valor de una lista",
        CkParamKind.Coordinates => "coordenadas    Per|x|y|ancho|alto",
        CkParamKind.Expression => "condición",
        CkParamKind.Multiline  => "texto largo    ( Ctrl+Enter para probar )",
        CkParamKind.Bool       => "0 = no · 1 = sí",
        _                      => "texto"
    };

    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);
        using var pen = new Pen(Color.FromArgb(180, 190, 200));
        // Width - 1 and Height - 1 keep the right and bottom edges of the frame inside the form.
        e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
    }
}
