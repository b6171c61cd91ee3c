using System.Drawing;
using System.Windows.Forms;
using MelnoRo.Localizations;

namespace Functions.Security.UI;

/// <summary>
/// Formulario auto-generado a partir de un <see cref="SecFileTypeDescriptor"/> + el modelo
/// real: etiquetas, combos, casillas, textos y el botón Mostrar del campo secreto, cableados
/// por los campos del descriptor. El mismo código sirve para cualquier tipo de archivo.
/// </summary>
[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public sealed class SecFileEditorPanel : UserControl
{
    // ------------------------------------------------------------------ wiring de contexto

    private const int LabelWidth = 190;
    /// <summary>
    /// Inputs start just right of the 190-pixel label column, leaving a 6-pixel gap. The reveal
    /// button and row notes are placed from this same offset.
    /// </summary>
    private const int InputLeft = 196;

    /// <summary>Si se supera, se reenmascaran TODOS los campos revelados.</summary>
    private const int ReMaskSeconds = 20;

    private const string ReenterOrKeepHint = "Si lo dejás vacío se conserva el valor original; si escribís algo, se reemplaza.";

    // ------------------------------------------------------------------ estado

    private readonly FlowLayoutPanel _flow;
    private SecFileTypeDescriptor? _descriptor;
    private object? _model;
    private bool _loading;

    public bool IsDirty { get; private set; }
    public object? Model => _model;
    public SecFileTypeDescriptor? Descriptor => _descriptor;

    public event EventHandler<string>? SecretRevealed;
    public event EventHandler? DirtyChanged;

    /// <summary>Campo editable + su control de entrada, en el orden del descriptor.</summary>
    private readonly List<EditorRow> _rows = new();
    /// <summary>
    /// One tooltip is shared by every disabled reveal button in the panel. It is disposed with the
    /// panel, not per row.
    /// </summary>
    private readonly ToolTip _revealTip = new();
    /// <summary>Acciones que reenmascaran cada campo revelado.</summary>
    private readonly List<Action> _reMaskers = new();
    /// <summary>Re-enmascarar TODOS los campos revelados al cumplirse el tiempo.</summary>
    private readonly System.Windows.Forms.Timer _reMaskTimer = new();
    // ------------------------------------------------------------------ UI

    public SecFileEditorPanel()
    {
        _flow = new FlowLayoutPanel
        {
            Dock = DockStyle.Fill,
            FlowDirection = FlowDirection.TopDown,
            WrapContents = false,
            AutoScroll = true,
            Padding = new Padding(12, 8, 12, 12),
        };
        Controls.Add(_flow);
        // Reenmascarado por tiempo: sólo corre mientras hay algo destapado.
        _reMaskTimer.Interval = ReMaskSeconds * 1000;
        // The timer is one-shot. It stops itself before re-masking, so it only runs again after
        // the next reveal rearms it.
        _reMaskTimer.Tick += (_, _) => { _reMaskTimer.Stop(); ReMaskAll(); };
    }

    /// <summary>(Re)arranca la cuenta del reenmascarado único: 20 s desde el ÚLTIMO destape.</summary>
    private void ReArmReMaskTimer()
    {
        // Stop then Start restarts the full interval. A second reveal at 15 s pushes re-masking to
        // 35 s rather than 20 s.
        _reMaskTimer.Stop();
        _reMaskTimer.Start();
    }

    /// <summary>Reenmascara todos los campos revelados: punto único tanto para el
    /// tiempo de espera como para quien lo pida desde fuera.</summary>
    public void ReMaskAll()
    {
        // A failing re-masker must not keep the rest from hiding their values, so each is
        // isolated. Re-maskers whose controls were already disposed return early on their own.
        foreach (var r in _reMaskers)
            try { r(); } catch { }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            _reMaskTimer.Dispose();
            _revealTip.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>Vacía el panel y olvida lo ligado.</summary>
    public void Clear()
    {
        _flow.SuspendLayout();
        // The snapshot via ToList is needed because removing controls while enumerating the live
        // collection would throw.
        foreach (var c in _flow.Controls.Cast<Control>().ToList())
        {
            _flow.Controls.Remove(c);
            c.Dispose();
        }
        _rows.Clear();
        // Los botones 👁 desaparecen con el flow al vaciarlo: este control no queda destapado.
        _reMaskTimer.Stop();
        _reMaskers.Clear();
        _descriptor = null;
        _model = null;
        // Clearing forces IsDirty false and raises DirtyChanged if it was set, even though nothing
        // was saved.
        SetDirty(false);
        _flow.ResumeLayout();
    }

    /// <summary>Construye el formulario del tipo sobre el modelo dado y lo vuelca (desencriptado).</summary>
    public void Bind(SecFileTypeDescriptor descriptor, object model, bool readOnly = false)
    {
        Clear();
        _descriptor = descriptor;
        _model = model;
        // While this flag is set, OnModelTouched ignores the events raised by filling the inputs.
        // The combo SelectedIndex and checkbox Checked assignments would otherwise mark the panel
        // dirty.
        _loading = true;
        _flow.SuspendLayout();
        foreach (var (group, fields) in descriptor.FieldMap.Groups)
        {
            _flow.Controls.Add(GroupLabel(group));
            foreach (var field in fields)
                _flow.Controls.Add(AddRow(field, model, readOnly));
        }
        _flow.ResumeLayout();
        _loading = false;        // el vaciado inicial no cuenta como cambio del usuario
        SetDirty(false);
    }

    /// <summary>
    /// Passing null text gives an empty label instead of throwing.
    /// </summary>
    private Label GroupLabel(string text) => new()
    {
        Text = (text ?? "").ToUpperInvariant(),
        Font = new Font(Font.FontFamily, 8f, FontStyle.Bold),
        ForeColor = Color.FromArgb(90, 98, 112),
        AutoSize = false,
        Height = 26,
        Width = 660,
        TextAlign = ContentAlignment.BottomLeft,
        Margin = new Padding(0, 10, 0, 2),
    };

    /// <summary>Una línea: etiqueta + input + ayuda.</summary>
    private Control AddRow(SecFileField f, object model, bool readOnly)
    {
        var row = new Panel { Width = 680, AutoSize = true, Margin = new Padding(0, 2, 0, 6) };

        // A field is read-only when the caller asks, when the spec says so, or when its plain
        // member has no setter. ApplyTo skips members with no setter anyway.
        bool ro = readOnly || f.Spec.ReadOnly || !f.Plain.CanWrite;

        // Etiqueta.
        row.Controls.Add(new Label
        {
            Text = f.Label + (f.Spec.Required ? " *" : ""),
            AutoSize = false,
            Width = LabelWidth,
            Height = 22,
            TextAlign = ContentAlignment.MiddleLeft,
            Location = new Point(0, 3),
        });

        // Input (por defecto por el TIPO del miembro; Kind explícito — p.ej. ComboBox para un
        // string plano de provider — puede forzarlo).
        var kind = f.EffectiveKind;

        // --- Caso especial: campo = lista de {key,value} (Headers del transport) ---
        if (kind == SecFileFieldKind.Headers && f.Spec.ListAdapter != null)
        {
            var editor = new SecFileListEditor(f.Spec.ListAdapter, ro);
            editor.Location = new Point(InputLeft, 0);
            editor.Changed += (_, _) => OnModelTouched();
            editor.Revealed += (_, _) =>
            {
                SecretRevealed?.Invoke(this, f.Name + " (lista completa)");
                ReArmReMaskTimer();
            };
            // The list editor joins the same re-mask list as the password boxes, so one timeout or
            // ReMaskAll call hides both.
            _reMaskers.Add(editor.ReMask);       // va detrás del ojo global

            var r2 = new EditorRow { Field = f, Input = editor };
            // The note is placed from editor.Bottom before the editor is added to the row. Its
            // Location is already set in the constructor, so the value is known here.
            var listNote = RowNote(f, editor.Bottom);
            row.Controls.Add(editor);
            if (listNote != null) row.Controls.Add(listNote);
            _rows.Add(r2);

            // If the list cannot be read, the row is marked Unreadable and disabled. ApplyTo then
            // never writes it back, so the stored list stays as it was.
            try { editor.Load(model); }
            catch (Exception ex)
            {
                r2.Unreadable = true;
                editor.Enabled = false;
                if (listNote != null)
                {
                    listNote.ForeColor = Color.FromArgb(176, 42, 42);
                    listNote.Text = SecFileTxt.Format(ckLocalizations.SecFiles_Editor_HeadersUndecryptable,
                                             SummarizeForDisplay(ex.Message));
                }
            }

            return row;
        }

        // Password inputs are 60 pixels narrower to leave room for the 62-pixel reveal button
        // beside them.
        int inputWidth = kind == SecFileFieldKind.Password ? 380 : 440;

        Control input = kind switch
        {
            SecFileFieldKind.Combo => MakeCombo(f, inputWidth, ro),
            SecFileFieldKind.Checkbox => MakeCheckbox(inputWidth, ro),
            _ => MakeTextBox(f, kind, inputWidth, ro),
        };
        input.Location = new Point(InputLeft, kind == SecFileFieldKind.Checkbox ? 2 : 0);
        row.Controls.Add(input);

        // Botón "Mostrar" en el password.
        if (kind == SecFileFieldKind.Password)
        {
            var tb = input as TextBox;
            if (tb != null)
            {
                // Reveal permission is checked once here to set the initial state, and again on
                // every click. A permission lost after the form is built disables the button then.
                bool canRevealAtAll = SecFileHooks.CanReveal();
                var reveal = new Button
                {
                    Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Editor_Show, "Txt.SecFiles_Editor_Show"),
                    Width = 62,
                    Height = 23,
                    Location = new Point(InputLeft + inputWidth + 6, 0),
                    FlatStyle = FlatStyle.System,
                    Enabled = canRevealAtAll,
                };
                if (!canRevealAtAll)
                    _revealTip.SetToolTip(reveal, SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Editor_RevealDisabled,
                                                               "Txt.SecFiles_Editor_RevealDisabled"));

                // TextBox único con la máscara por tiempo.
                void ReMask()
                {
                    // The check skips disposed boxes and boxes already masked, so calling this
                    // repeatedly from the global timer is harmless.
                    if (tb.IsDisposed || tb.UseSystemPasswordChar) return;
                    tb.UseSystemPasswordChar = true;
                    reveal.Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Editor_Show, "Txt.SecFiles_Editor_Show");
                }

                _reMaskers.Add(ReMask); // queda suscrito al reenmascarado global
                reveal.Click += (_, _) =>
                {
                    // A click while revealed hides at once without touching the timer. Any timer
                    // left running later finds this box already masked.
                    if (!tb.UseSystemPasswordChar) { ReMask(); return; }   // ocultar al tiro
                    if (!SecFileHooks.CanReveal()) { reveal.Enabled = false; return; }
                    tb.UseSystemPasswordChar = false;
                    reveal.Text = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Editor_Hide, "Txt.SecFiles_Editor_Hide");
                    SecretRevealed?.Invoke(this, f.Name);
                    ReArmReMaskTimer();
                };
                row.Controls.Add(reveal);
            }
        }

        // Offset by one pixel below the input. For a Multiline box, 64 high, the note starts at
        // 65.
        var note = RowNote(f, input.Bottom + 1);
        if (note != null) row.Controls.Add(note);

        var r = new EditorRow { Field = f, Input = input, Note = note };
        _rows.Add(r);

        // Volcado del valor actual (desencriptado). Si justo el de este campo está
        // cifrado-otra-PC se deja vacío y se avisa; no se degrada a texto plano.
        if (f.TryReadPlain(model, out var plain, out var failure))
        {
            SetInputValue(input, plain);
        }
        else
        {
            r.Unreadable = true;
            switch (input)
            {
                case ComboBox uc: uc.SelectedIndexChanged += (_, _) => { if (!_loading) r.Edited = true; }; break;
                case CheckBox uk: uk.CheckedChanged += (_, _) => { if (!_loading) r.Edited = true; }; break;
            }
            SetInputValue(input, "");
            if (note != null)
            {
                note.ForeColor = Color.FromArgb(176, 42, 42);
                note.Text = SecFileTxt.Format(ckLocalizations.SecFiles_Editor_ValueUndecryptable,
                                         SummarizeForDisplay(failure))
                          + " " + ReenterOrKeepHint;
            }
        }

        return row;
    }

    /// <summary>Un mensaje largo se recorta a 90 caracteres para mostrarlo; nunca se omite en silencio.</summary>
    private static string SummarizeForDisplay(string? s)
    {
        if (string.IsNullOrEmpty(s)) return "";
        // For example, a 200-character message becomes its first 90 characters plus an ellipsis,
        // 91 characters in total.
        return s.Length <= 90 ? s : s[..90] + "…";
    }

    private Label? RowNote(SecFileField f, int top)
    {
        return new Label
        {
            AutoSize = false,
            Width = 470,
            Height = 30,
            Location = new Point(InputLeft, top),
            ForeColor = Color.FromArgb(120, 128, 142),
            Font = new Font(Font.FontFamily, 7.5f),
            Text = f.Spec.Help ?? "",
        };
    }

    // ------------------------------------------------------------------ creación de input

    private Control MakeTextBox(SecFileField f, SecFileFieldKind kind, int width, bool ro)
    {
        var tb = new TextBox
        {
            Width = width,
            Multiline = f.Spec.Multiline,
            Height = f.Spec.Multiline ? 64 : 22,
            ScrollBars = f.Spec.Multiline ? ScrollBars.Vertical : ScrollBars.None,
            ReadOnly = ro,
            UseSystemPasswordChar = kind == SecFileFieldKind.Password,
        };
        return tb;
    }

    private Control MakeCombo(SecFileField f, int width, bool ro)
    {
        var cb = new ComboBox
        {
            Width = width,
            DropDownStyle = ComboBoxStyle.DropDownList,
            Enabled = !ro,
        };
        foreach (var (v, label) in f.ChoiceList())
            cb.Items.Add(new ChoiceItem(v, label));
        cb.SelectedIndexChanged += (_, _) => OnModelTouched();
        return cb;
    }

    private Control MakeCheckbox(int width, bool ro)
    {
        var cb = new CheckBox { Width = width, Enabled = !ro };
        cb.CheckedChanged += (_, _) => OnModelTouched();
        return cb;
    }

    private void SetInputValue(Control input, string value)
    {
        switch (input)
        {
            case TextBox tb:
                tb.Text = value;
                // The handler is removed before it is added, so it is attached at most once per
                // box. Text is set before attaching, so the initial fill does not fire it; the
                // _loading flag also covers this.
                tb.TextChanged -= OnInputTouched;
                tb.TextChanged += OnInputTouched;
                break;
            case CheckBox cb:
                // Only a case-insensitive "True" checks the box. Any other value, including empty,
                // leaves it unchecked.
                cb.Checked = string.Equals(value, bool.TrueString, StringComparison.OrdinalIgnoreCase);
                break;
            case ComboBox cb:
                // Matchea por Value (el wire); si no está y es string, se agrega tal cual persistido.
                for (int i = 0; i < cb.Items.Count; i++)
                    if (cb.Items[i] is ChoiceItem ci && string.Equals(ci.Value, value, StringComparison.OrdinalIgnoreCase))
                    { cb.SelectedIndex = i; return; }
                // A stored value that is not among the choices is added as its own item, so it
                // survives a round trip unchanged. An empty value selects the first choice
                // instead.
                if (!string.IsNullOrEmpty(value))
                    cb.SelectedIndex = cb.Items.Add(new ChoiceItem(value, value));
                else if (cb.Items.Count > 0 && cb.SelectedIndex < 0)
                    cb.SelectedIndex = 0;
                break;
        }
    }

    private void OnInputTouched(object? sender, EventArgs e) => OnModelTouched();

    private static string ReadInputText(Control input) => input switch
    {
        TextBox tb => tb.Text,
        CheckBox cb => cb.Checked.ToString(),
        ComboBox cb => cb.SelectedItem is ChoiceItem ci ? ci.Value : (Convert.ToString(cb.SelectedItem) ?? ""),
        _ => ""
    };

    private void OnModelTouched()
    {
        if (_loading) return;
        SetDirty(true);
    }

    private void SetDirty(bool v)
    {
        if (IsDirty == v) return;
        IsDirty = v;
        DirtyChanged?.Invoke(this, EventArgs.Empty);
    }

    // ------------------------------------------------------------------ validación

    /// <summary>Validación per-campo: requeridos y longitud mínima, con rótulo del campo.</summary>
    public IReadOnlyList<string> Validate()
    {
        var issues = new List<string>();
        foreach (var r in _rows)
        {
            if (r.Input is SecFileListEditor) continue;   // se valida al re-cifrar
            string v = ReadInputText(r.Input);
            // An unreadable field left empty is treated as "keep original", so it is exempt from
            // the Required check.
            if (r.Unreadable && string.IsNullOrEmpty(v)) continue;   // campo dejado vacío a propósito
            if (r.Field.Spec.Required && string.IsNullOrWhiteSpace(v))
                issues.Add(SecFileTxt.Format(ckLocalizations.SecFiles_Editor_Required, r.Field.Label));
            else if (r.Field.Spec.MinLength > 0 && !string.IsNullOrEmpty(v) && v.Length < r.Field.Spec.MinLength)
                issues.Add(SecFileTxt.Format(ckLocalizations.SecFiles_Editor_MinLength, r.Field.Label, r.Field.Spec.MinLength));
        }
        return issues;
    }

    // ------------------------------------------------------------------ volcado al modelo

    /// <summary>
    /// Vuelca cada input a su par <c>Plain</c> del modelo (en memoria; el cifrado es al guardar).
    /// Un campo irrecuperable (otra PC) sólo se vuelca si quien edita escribió algo nuevo — si lo
    /// dejó vacío, se conserva el valor cifrado original del archivo tal cual está.
    /// </summary>
    public void ApplyToModel() => ApplyTo(_model!);

    private void ApplyTo(object model)
    {
        foreach (var r in _rows)
        {
            // Unreadable lists are never written. Unreadable scalars are written only if the user
            // typed something (or changed the combo or checkbox), so leaving them untouched keeps
            // the original encrypted value.
            if (r.Unreadable && (r.Input is SecFileListEditor || (r.Input is ComboBox or CheckBox && !r.Edited)
                                 || string.IsNullOrEmpty(ReadInputText(r.Input))))
                continue;             // ver comentario de la firma: no se degrada a nada
            if (r.Input is SecFileListEditor list)
            {
                r.Field.Spec.ListAdapter!.Write(model, list.Items);
                continue;
            }
            if (!r.Field.Plain.CanWrite) continue;   // solo-lectura (no debería darse: ahí no hay par)
            r.Field.WritePlain(model, ReadInputText(r.Input));
        }
    }

    /// <summary>Tras el guardado real, el modelo en memoria pasa a ser el estado guardado: se
    /// limpia la marca de cambios (<see cref="IsDirty"/>).</summary>
    public void MarkSaved() => SetDirty(false);

    /// <summary>Instancia del tipo con los campos actuales aplicados (probe) — no persiste nada.</summary>
    public object BuildProbeInstance()
    {
        if (_descriptor == null) throw new InvalidOperationException("No hay nada ligado.");
        var probe = _descriptor.Create();
        // Copia los campos simples legibles del modelo original, para que la probe arranque del
        // estado guardado. Miembros de lista (ListAdapter) quedan fuera de este paso.
        if (_model != null)
            foreach (var f in _descriptor.FieldMap.Fields)
            {
                if (f.Spec.ListAdapter != null || !f.Plain.CanWrite) continue;
                if (!f.TryReadPlain(_model, out var v, out _)) continue;
                // Copy failures are swallowed per field, so the probe keeps the type's default for
                // that member and continues. ApplyTo then overwrites it with current input.
                try { f.WritePlain(probe, v); } catch { }
            }
        ApplyTo(probe);
        return probe;
    }

    /// <summary>
    /// Focus goes to the first enabled input. Read-only text boxes stay enabled and can be chosen;
    /// disabled combos, checkboxes and unreadable lists are skipped.
    /// </summary>
    public void FocusFirstEditable() => _rows.FirstOrDefault(r => r.Input.Enabled)?.Input.Focus();

    private sealed class EditorRow
    {
        public required SecFileField Field { get; init; }
        public required Control Input { get; init; }
        public Label? Note { get; init; }
        public bool Unreadable { get; set; }
        public bool Edited { get; set; }
    }

    private sealed record ChoiceItem(string Value, string Label)
    {
        /// <summary>
        /// The combo displays Label, while Value is what is matched and written back.
        /// </summary>
        public override string ToString() => Label;
    }
}
