/*
 * Builds and shows a resizable modal dialog with read-only monospace text, a copy button, and
 * either one close button or a cancel/action pair. Mostrar creates the form, shows it and reports
 * whether the action button closed it. Describir turns a MigrationReport into plain text, so it
 * can also be written to a log: a header, the report's own summary, scope and fatal-error notes, a
 * line per entry that is not already current, and a closing warning when the report is not clean.
 */
using MelnoRo;
using System;
using System.Drawing;
using System.Runtime.Versioning;
using System.Windows.Forms;

namespace Functions.Security.UI
{
    /// <summary>
    /// Formulario presentado "antes de decidir": describe qué va a pasar y deja elegir.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public sealed class frmSecFileReport : Form
    {
        /// <summary>
        /// textoAceptar decides the buttons: null gives a single "Cerrar" button that returns
        /// Cancel, while any value adds an action button with that text returning OK and relabels
        /// the other one "Cancelar".
        /// </summary>
        private frmSecFileReport(string titulo, string texto, string? textoAceptar)
        {
            this.Text            = titulo;
            FormBorderStyle      = FormBorderStyle.Sizable;
            MaximizeBox          = true;
            MinimizeBox          = false;
            ShowInTaskbar        = false;
            StartPosition        = FormStartPosition.CenterParent;
            ClientSize           = new Size(820, 560);
            MinimumSize          = new Size(520, 320);

            // With word wrap off and both scrollbars, long report lines stay intact; anchoring to
            // all four sides lets the box grow with the form.
            var salida = new TextBox
            {
                Multiline  = true,
                ReadOnly   = true,
                ScrollBars = ScrollBars.Both,
                WordWrap   = false,
                Font       = new Font(FontFamily.GenericMonospace, 8.5f),
                Location   = new Point(12, 12),
                Size       = new Size(796, 500),
                Anchor     = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                Text       = texto
            };
            this.Controls.Add(salida);

            var copiar = new Button
            {
                Text     = "Copiar",
                Location = new Point(12, 522), Size = new Size(90, 26),
                Anchor   = AnchorStyles.Bottom | AnchorStyles.Left
            };
            copiar.Click += (_, _) =>
            {
                // An empty text skips the call, and clipboard errors are caught and logged, so a
                // failed copy leaves the dialog open.
                try { if (salida.Text.Length > 0) Clipboard.SetText(salida.Text); }
                catch (Exception ex) { SecFileHooks.Log(5, "SecFiles/ABM: no se pudo copiar el reporte: " + ex.Message); }
            };
            this.Controls.Add(copiar);

            var aceptar = new Button
            {
                Text         = textoAceptar == null ? "Cerrar" : "Cancelar",
                Location     = new Point(726, 522), Size = new Size(82, 26),
                Anchor       = AnchorStyles.Bottom | AnchorStyles.Right,
                DialogResult = DialogResult.Cancel
            };
            this.Controls.Add(aceptar);
            // Escape presses this button, so a keyboard close gives Cancel and Mostrar returns
            // false.
            CancelButton = aceptar;

            if (textoAceptar != null)
            {
                // Setting DialogResult to OK on the button closes the modal form when it is
                // clicked, with no click handler needed.
                var accionar = new Button
                {
                    Text         = textoAceptar, Location = new Point(516, 522), Size = new Size(204, 26),
                    Anchor       = AnchorStyles.Bottom | AnchorStyles.Right,
                    DialogResult = DialogResult.OK
                };
                this.Controls.Add(accionar);
            }
        }

        /// <summary>Muestra y devuelve true si el usuario pulsó el botón de aceptar.</summary>
        public static bool Mostrar(IWin32Window? owner, string titulo, string texto, string? textoAceptar = null)
        {
            using var f = new frmSecFileReport(titulo, texto, textoAceptar);
            // Any close other than the action button, including the title bar's X, gives false;
            // the using disposes the form afterwards.
            return f.ShowDialog(owner) == DialogResult.OK;
        }

        /// <summary>
        /// Arma el texto de un informe de migración. Agnóstico a la GUI: los forms de ABM lo muestran
        /// con Mostrar, pero también sirve para volcarlo a un log.
        /// </summary>
        public static string Describir(MigrationReport r, string encabezado)
        {
            var sb = new System.Text.StringBuilder();
            sb.AppendLine($"── {encabezado} ──");
            sb.AppendLine(r.ToString());

            if (r.Scope == MigrationScope.SoloClaves)
                sb.AppendLine("Alcance: SÓLO cambios de clave. Los formatos heredados no se miraron.");
            if (r.FatalError != null) { sb.AppendLine(); sb.AppendLine("ERROR GENERAL: " + r.FatalError); }
            // With a total of zero, a note worded by scope is added, and the entry loop still runs
            // afterwards.
            if (r.Total == 0)
            {
                sb.AppendLine();
                sb.AppendLine(r.Scope == MigrationScope.SoloClaves
                    ? "No había ningún valor que cambiara de clave."
                    : "No había nada que migrar.");
            }

            foreach (var e in r.Entries)
            {
                // Entries already current are skipped, so ten entries with eight current produce
                // only two lines.
                if (e.Outcome == MigrationOutcome.AlreadyCurrent) continue;
                sb.AppendLine($"  [{e.Outcome}] {e.Folder}/{e.SecFile}.{e.Field}" +
                              (string.IsNullOrEmpty(e.Detail) ? "" : "  — " + e.Detail));
            }

            // The warning depends only on IsClean, not on whether any entry lines were printed
            // above.
            if (!r.IsClean)
            {
                sb.AppendLine();
                sb.AppendLine("⚠ NO está limpio. Los HUÉRFANOS son valores cifrados con una clave " +
                              "que este puesto no tiene: no se arreglan reintentando, hay que " +
                              "aportar la passphrase con la que se cifraron o reingresar la " +
                              "credencial. Los backups de la corrida se conservan.");
            }
            return sb.ToString();
        }
    }
}
