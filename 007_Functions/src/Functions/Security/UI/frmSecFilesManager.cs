using MelnoRo;
using MelnoRo.Localizations;
using System;
using System.Drawing;
using System.Runtime.Versioning;
using System.Windows.Forms;

namespace Functions.Security.UI
{
    /// <summary>
    /// Resultado de <see cref="frmSecFilesManager.Pick(IWin32Window, string[], string, string)"/>.
    /// Campos del elegido; si se cancela, <see cref="Accepted"/> queda en falso y los demás vacíos.
    /// </summary>
    public sealed class SecFilePickResult
    {
        public bool   Accepted { get; internal init; }
        public string TypeKey  { get; internal init; } = "";
        public string Name     { get; internal init; } = "";

        /// <summary>
        /// Always a new instance, so callers holding one result cannot be affected by another.
        /// </summary>
        internal static SecFilePickResult Cancelled => new();

        public override string ToString() => Accepted ? $"{TypeKey}/{Name}" : ckLocalizations.SecFiles_Pick_Cancelled;
    }

    /// <summary>
    /// Gestor visual de archivos cifrados (SecFiles). Aloja el componente <see cref="ucSecFilesManager"/>.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public sealed class frmSecFilesManager : Form
    {
        public ucSecFilesManager Manager { get; }

        public frmSecFilesManager(string? rootPath = null)
        {
            // Runs before any catalog lookup the manager or Pick performs.
            SecFileHooks.RunBootstrapper();

            Text             = SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Frm_Title, "Txt.SecFiles_Frm_Title");
            StartPosition    = FormStartPosition.CenterParent;
            MinimumSize      = new Size(1000, 640);
            ClientSize       = new Size(1180, 760);
            // MessageBoxFont can be null, hence the fixed fallback.
            Font             = SystemFonts.MessageBoxFont ?? new Font("Segoe UI", 9f);
            // Lets the form see Esc before the hosted control handles it; see OnKeyDown.
            KeyPreview       = true;

            Manager = new ucSecFilesManager { Dock = DockStyle.Fill };
            if (!string.IsNullOrEmpty(rootPath)) Manager.RootPath = rootPath;
            Controls.Add(Manager);
        }

        /// <summary>ABM completo.</summary>
        public static DialogResult ShowModal(IWin32Window? owner = null, string? rootPath = null)
        {
            using var f = new frmSecFilesManager(rootPath);
            return owner == null ? f.ShowDialog() : f.ShowDialog(owner);
        }

        /// <summary>
        /// Modo selección: elige un SecFile del tipo indicado.
        /// </summary>
        public static SecFilePickResult Pick(IWin32Window? owner, string? typeKey, string? preselect = null)
            => Pick(owner, string.IsNullOrWhiteSpace(typeKey) ? null : new[] { typeKey! }, preselect);

        public static SecFilePickResult Pick(IWin32Window? owner, string[]? typeKeys, string? preselect = null,
                                             string? rootPath = null)
        {
            using var f = new frmSecFilesManager(rootPath);
            f.Manager.TypeFilter    = typeKeys;
            f.Manager.SelectionMode = true;

            // The title names the type only when exactly one type is filtered. Several types, or
            // none, get the generic pick title.
            var d = typeKeys != null && typeKeys.Length == 1 ? SecFileCatalog.ByKey(typeKeys[0]) : null;
            f.Text = d == null ? SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Frm_PickTitle, "Txt.SecFiles_Frm_PickTitle")
                               : SecFileTxt.Format(ckLocalizations.SecFiles_Frm_PickTitleOfType, new object[] { d.DisplayName });

            // Applied after TypeFilter and SelectionMode are set, so the name is searched within
            // the filtered list.
            if (!string.IsNullOrWhiteSpace(preselect)) f.Manager.SelectByName(preselect);

            // Setting DialogResult on a modal form closes it, so the control's confirm and cancel
            // events end ShowDialog.
            f.Manager.SelectionConfirmed += (_, _) => f.DialogResult = DialogResult.OK;
            f.Manager.SelectionCancelled += (_, _) => f.DialogResult = DialogResult.Cancel;

            var ok = owner == null ? f.ShowDialog() : f.ShowDialog(owner);
            // An OK with no selected name is still treated as a cancellation, so Accepted is never
            // true with an empty Name.
            if (ok != DialogResult.OK || string.IsNullOrEmpty(f.Manager.SelectedName))
                return SecFilePickResult.Cancelled;

            return new SecFilePickResult { Accepted = true, TypeKey = f.Manager.SelectedTypeKey,
                                           Name = f.Manager.SelectedName };
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Esc closes only in selection mode; in full management mode it is left to the
            // control.
            if (e.KeyCode == Keys.Escape && Manager.SelectionMode)
            {
                DialogResult = DialogResult.Cancel;
                e.Handled    = true;
            }
        }
    }

    /// <summary>
    /// Puente delgado: combo que despliega los SecFiles de un tipo, último ítem "Administrar…",
    /// rellenado bajo demanda y con autoselección del registro recién creado.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static class SecFileCombo
    {
        /// <summary>Texto del ítem "Administrar…". Idioma del proceso.</summary>
        public static string ManageItemText
            => SecFileTxt.TextOrFallback(ckLocalizations.SecFiles_Combo_ManageItem, "Txt.SecFiles_Combo_ManageItem");

        /// <summary>
        /// Ordinal comparison against the text in the current language. A stored value that happens
        /// to match that text is treated as the manage item.
        /// </summary>
        public static bool IsManageItem(string? text) => string.Equals(text, ManageItemText, StringComparison.Ordinal);

        private sealed class AttachedComboState
        {
            public string TypeKey = "";
            public string Prior   = "";
        }

        /// <summary>
        /// ConditionalWeakTable: el combo no queda retenido por el registro de estados.
        /// </summary>
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<ComboBox, AttachedComboState> _attached = new();

        /// <summary>Valor actual, excluyendo el ítem "Administrar…".</summary>
        public static string Value(ComboBox? combo)
        {
            if (combo == null) return "";
            // SelectedItem wins over Text, so a DropDown combo with typed text that is not in the
            // list returns the typed text.
            var t = (combo.SelectedItem != null ? Convert.ToString(combo.SelectedItem) : combo.Text) ?? "";
            return IsManageItem(t) ? "" : t.Trim();
        }

        /// <summary>
        /// Vuelca al combo las claves de un tipo, en orden alfabético (sin distinguir
        /// mayúsculas/minúsculas) y, si el combo está conectado, con el ítem "Administrar…" al final.
        /// Las altas se hacen entre BeginUpdate y EndUpdate; después se vuelve a aplicar el valor.
        /// </summary>
        /// <returns>Cantidad de registros listados (-1 si el tipo no existe o el listado falló).</returns>
        public static int Fill(ComboBox combo, string typeKey, string? preselect = null)
        {
            if (combo == null) throw new ArgumentNullException(nameof(combo));
            SecFileHooks.RunBootstrapper();

            var d = SecFileCatalog.ByKey(typeKey);
            if (d == null)
            {
                SecFileHooks.Log(1, $"SecFileCombo: no hay ningún tipo de SecFile registrado con la clave '{typeKey}'.");
                return -1;
            }

            // Captured before Items.Clear, which would lose the current selection.
            var prev = preselect ?? Value(combo);

            System.Collections.Generic.List<string>? names;
            // A listing failure still clears the combo and returns -1; it does not throw to the
            // caller.
            try { names = d.List(); }
            catch (Exception ex)
            {
                SecFileHooks.Log(1, $"SecFileCombo: fallo listando {d.Folder}: {ex.Message}");
                names = null;
            }

            combo.BeginUpdate();
            try
            {
                combo.Items.Clear();
                if (names != null)
                    foreach (var n in System.Linq.Enumerable.OrderBy(names, s => s, StringComparer.CurrentCultureIgnoreCase))
                        combo.Items.Add(n);

                // The manage item is added only for attached combos, and always last.
                if (_attached.TryGetValue(combo, out _)) combo.Items.Add(ManageItemText);
            }
            finally { combo.EndUpdate(); }

            // Done after EndUpdate, so the selection applies to the final item list.
            ApplyValue(combo, prev);
            return names?.Count ?? -1;
        }

        /// <summary>
        /// Selecciona por valor (ignorando mayúsculas/minúsculas) o, si el combo lo permite, lo deja
        /// como texto libre.
        /// </summary>
        private static void ApplyValue(ComboBox c, string? value)
        {
            value = (value ?? "").Trim();
            if (value.Length > 0)
            {
                for (int i = 0; i < c.Items.Count; i++)
                {
                    string t = Convert.ToString(c.Items[i]) ?? "";
                    // Excluded so a value equal to the manage text never selects it.
                    if (IsManageItem(t)) continue;        // nunca preseleccionarlo
                    if (string.Equals(t, value, StringComparison.CurrentCultureIgnoreCase))
                    {
                        c.SelectedIndex = i;
                        return;
                    }
                }
            }
            // With DropDownList the unmatched value is dropped and the combo is left empty.
            // Editable styles keep it as free text.
            c.SelectedIndex = -1;
            if (c.DropDownStyle != ComboBoxStyle.DropDownList) c.Text = value;
        }

        /// <summary>Abre el gestor filtrado por el tipo y, si se eligió algo, rellena y selecciona.</summary>
        public static SecFilePickResult PickInto(ComboBox combo, string typeKey, IWin32Window? owner = null)
        {
            if (combo == null) throw new ArgumentNullException(nameof(combo));
            // The current value is passed as the preselection, so the manager opens on it.
            var r = frmSecFilesManager.Pick(owner ?? combo.FindForm(), typeKey, Value(combo));
            // Refills even on cancel, because the manager may have created or deleted records.
            Fill(combo, typeKey, r.Accepted ? r.Name : null);
            return r;
        }

        /// <summary>
        /// Conecta un combo a un tipo de SecFile:
        ///  - lo rellena y ordena alfabéticamente;
        ///  - último ítem "Administrar…" que abre el gestor filtrado por ese tipo y selecciona el
        ///    elegido al volver;
        ///  - recién creado, lo deja preseleccionado.
        /// Llamable varias veces (cambiando el tipo): el segundo refresca en vez de duplicar el evento.
        /// </summary>
        public static void Attach(ComboBox combo, string typeKey)
        {
            if (combo == null) throw new ArgumentNullException(nameof(combo));

            // Already attached: only the type and the items change, and handlers are not added
            // twice.
            if (_attached.TryGetValue(combo, out var state))
            {
                state.TypeKey = typeKey;
                Fill(combo, typeKey);
                return;
            }

            state = new AttachedComboState { TypeKey = typeKey };
            // Registered before Fill, so Fill appends the manage item.
            _attached.Add(combo, state);
            Fill(combo, typeKey);
            // Prior starts as the value after filling, which OnChanged restores when the manage
            // item is chosen.
            state.Prior = Value(combo);

            combo.SelectionChangeCommitted += OnChanged;
            // El combo puede morir antes que la ventana (p. ej. dentro de un panel expulsado): al
            // liberarse se quita su estado del registro.
            combo.Disposed += OnDisposed;
        }

        /// <summary>Deshace <see cref="Attach"/>: saca eventos y el ítem "Administrar…".</summary>
        public static void Detach(ComboBox? combo)
        {
            if (combo == null) return;
            combo.SelectionChangeCommitted -= OnChanged;
            combo.Disposed                 -= OnDisposed;
            _attached.Remove(combo);
            // Walks backwards so RemoveAt does not shift indexes still to be visited.
            for (int i = combo.Items.Count - 1; i >= 0; i--)
                if (IsManageItem(Convert.ToString(combo.Items[i]))) combo.Items.RemoveAt(i);
        }

        private static void OnDisposed(object? sender, EventArgs _)
        {
            if (sender is ComboBox c) _attached.Remove(c);
        }

        private static void OnChanged(object? sender, EventArgs _)
        {
            if (sender is not ComboBox combo) return;
            if (!_attached.TryGetValue(combo, out var state)) return;

            string t = Convert.ToString(combo.SelectedItem) ?? "";

            if (!IsManageItem(t))
            {
                // Only real choices update Prior, so choosing manage and then cancelling restores
                // the last real value.
                state.Prior = t;                                    // así un "volver a elegir lo anterior" no reabre
                return;
            }

            // Selecting the manage item never leaves it as the value, even while the manager is
            // open.
            ApplyValue(combo, state.Prior);                         // nada queda seleccionado de verdad

            // Diferido: abrir un modal adentro del evento de selección complica al teclado.
            combo.BeginInvoke(new Action(() =>
            {
                try
                {
                    // The manager and combo refill run on a later message, after the selection
                    // event has returned.
                    var r = PickInto(combo, state.TypeKey, combo.FindForm());
                    if (r.Accepted) state.Prior = r.Name;
                }
                catch (Exception ex)
                {
                    // Errors are reported here because an exception from a BeginInvoke callback
                    // would otherwise reach the UI thread's exception handler.
                    SecFileHooks.Log(1, "SecFileCombo: fallo abriendo el gestor: " + ex);
                    MessageBox.Show(SecFileTxt.Format(ckLocalizations.SecFiles_Combo_CannotOpenManager, new object[] { ex.Message }),
                                    "SecFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }));
        }
    }
}
