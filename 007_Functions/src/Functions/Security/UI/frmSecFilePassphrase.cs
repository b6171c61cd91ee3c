/*
 * Lets the operator set, replace or remove the portable SecFiles passphrase, and re-encrypt the
 * shared files to the new key. Aplicar validates the input and asks once. On a worker thread it
 * then sets the new passphrase and runs a dry-run rekey. If the dry run is clean and a second
 * confirmation with Resumen's summary is accepted, the same rekey runs for real. _revertirA, the
 * Revertir button and CambioAlgo record whether the passphrase is now configured without the
 * matching rewrite. Every action ends in SetBusy(false) and Refrescar, which re-read the key state
 * from SecFileKeyResolver and update the controls.
 */
using System;
using System.Drawing;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Functions.Security.UI
{
    /// <summary>
    /// Configura — o reemplaza — la passphrase portable de SecFiles y re-cifra los archivos compartidos a la clave nueva.
    ///
    /// FLUJO DE DOS PASOS:
    ///
    /// 1) «Aplicar» configura la passphrase nueva (y la anterior, si había una) y CORRE EL SIMULACRO:
    ///    measure en vez de apply, y no escribe nada en disco. El operador ve el resultado COMPLETO
    ///    y recién después confirma. Aborta si el simulacro no salió limpio.
    ///
    /// 2) Una SEGUNDA confirmación muestra el resumen, porque ahora sí toca el disco. Recién ahí corre
    ///    el apply real.
    ///
    /// Si el operador no confirma, no se reescribió ningún archivo y puede revertir la passphrase.
    /// </summary>
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public sealed class frmSecFilePassphrase : Form
    {
        /// <summary>
        /// All user-visible text lives in these constants so that the layout code and the flow
        /// methods only reference names.
        /// </summary>
        private const string T_Titulo = "Passphrase de SecFiles";
        private const string T_Explicacion =
            "La clave que cifra los SecFiles es POR MÁQUINA, así que dos puestos no se leen los mismos "
            + "archivos. La passphrase es la forma de compartirlos: los puestos que tengan la MISMA "
            + "passphrase pueden leer los SecFiles marcados como compartidos.\r\n"
            + "No es más segura que la clave por máquina. Es portable, que es otra cosa: quien tenga la "
            + "passphrase y una copia del archivo, tiene la credencial.";

        private const string T_LblNueva = "Passphrase nueva:";
        private const string T_LblAnterior = "Passphrase anterior:";
        private const string T_HintAnterior =
            "Hace falta para poder leer lo que ya está cifrado y volver a cifrarlo con la nueva. Si no la "
            + "tenés, los valores quedan ilegibles y hay que reingresar cada credencial.";

        private const string T_BtnGenerar = "Generar";
        private const string T_BtnVer = "Ver";
        private const string T_BtnOcultar = "Ocultar";
        private const string T_BtnAplicar = "Aplicar con simulacro previo…";
        private const string T_BtnQuitar = "Quitar passphrase…";
        private const string T_BtnCerrar = "Cerrar";

        private const string T_EstadoMaquina = "Modo actual: clave por máquina (sin passphrase).";
        private const string T_EstadoPassphrase = "Modo actual: passphrase compartida.";
        private const string T_CompararKeyId =
            "El keyId compartido tiene que ser IDÉNTICO en todos los puestos que compartan SecFiles. "
            + "Si difiere, no comparten nada.";

        private const string T_ConfirmAplicar =
            "Se va a configurar la passphrase nueva y correr un SIMULACRO, que no escribe nada en disco. "
            + "Después vas a ver el resultado completo y recién ahí se aplica de verdad.\r\n\r\n"
            + "Este pase re-cifra ÚNICAMENTE lo que cambia de clave. No migra formatos heredados "
            + "—eso es «Migrar formatos heredados», en la barra del ABM— y no comparte nada: los "
            + "SecFiles siguen siendo locales de esta máquina hasta que marques uno con «Compartir "
            + "entre puestos».\r\n\r\n"
            + "Si este puesto todavía no tiene ningún archivo compartido, el simulacro va a salir "
            + "vacío. Es lo esperable, no un error.\r\n\r\n"
            + "¿Seguimos?";

        private const string T_ConfirmQuitar =
            "Quitar la passphrase deja ILEGIBLES en este puesto todos los SecFiles marcados como "
            + "compartidos.\r\n\r\n"
            + "No se re-cifra nada: los archivos quedan como están, y vuelven a leerse si se configura de "
            + "nuevo la MISMA passphrase.\r\n\r\n¿Quitarla?";

        private const string T_BtnRevertir       = "Revertir passphrase";
        private const string T_FaltaAnterior =
            "Este puesto ya tiene una passphrase configurada. Para cambiarla hay que escribir la "
            + "ANTERIOR: sin ella no se puede leer lo que está cifrado y el re-cifrado no tiene forma de "
            + "correr.";
        private const string T_Trabajando        = "Trabajando… (la derivación de clave tarda unos segundos)";

        /// <summary>True si el diálogo cambió la configuración de la passphrase (aunque el re-cifrado no haya corrido).</summary>
        public bool CambioAlgo { get; private set; }

        private readonly Label _estado    = new Label();
        private readonly TextBox _nueva   = new TextBox();
        private readonly TextBox _anterior= new TextBox();
        private readonly Button _btnGenerar = new Button();
        private readonly Button _btnVer   = new Button();
        private readonly Button _btnAplicar = new Button();
        private readonly Button _btnQuitar  = new Button();
        private readonly Button _btnCerrar  = new Button();
        private readonly Label _hintAnterior = new Label();
        private readonly TextBox _salida  = new TextBox();
        private readonly Button _btnRevertir = new Button();
        /// <summary>
        /// Null means nothing to revert, and RevertirAsync returns at once. It is set only on the
        /// paths where AplicarAsync left a new passphrase configured but rewrote no file. It is
        /// cleared after a real rekey or a successful revert.
        /// </summary>
        private string? _revertirA; // la passphrase a la que volver; si ni siquiera había una, “”

        /// <summary>
        /// Builds the whole layout by hand at absolute coordinates. Anchors let the output box grow
        /// and keep the action buttons pinned to the bottom edge when the form is resized or
        /// maximized.
        /// </summary>
        public frmSecFilePassphrase()
        {
            Text = T_Titulo;
            FormBorderStyle = FormBorderStyle.Sizable;
            // El resultado del pase puede ser largo (una línea por archivo). Mínimo generoso + maximizable,
            // para que entre sin tener que scrollear a ciegas.
            MaximizeBox = true;
            MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(660, 560);
            MinimumSize = new Size(600, 480);

            // A running vertical cursor: each block adds its own height plus an 8-pixel gap. For
            // example, the explanation label is 60 high, so y += 68, and the output box is 230
            // high, so y += 238.
            int y = 12;
            Controls.Add(new Label
            {
                Text = T_Explicacion,
                Location = new Point(12, y), Size = new Size(636, 60),
                Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right,
                ForeColor = Color.FromArgb(70, 78, 92)
            });
            y += 68;

            _estado.Location = new Point(12, y); _estado.Size = new Size(636, 62);
            _estado.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right;
            // A monospaced font keeps the "máquina" and "compartida" keyId lines built in
            // Refrescar aligned in columns.
            _estado.Font = new Font(FontFamily.GenericMonospace, 8.5f);
            Controls.Add(_estado);
            y += 70;

            Controls.Add(new Label { Text = T_LblNueva, Location = new Point(12, y + 3), AutoSize = true });
            // The text is masked by default. GenerarNueva and AlternarVer are the only places that
            // unmask it.
            _nueva.Location = new Point(140, y); _nueva.Width = 340; _nueva.UseSystemPasswordChar = true;
            Controls.Add(_nueva);
            _btnGenerar.Text = T_BtnGenerar; _btnGenerar.Location = new Point(488, y - 1); _btnGenerar.Size = new Size(76, 24);
            Controls.Add(_btnGenerar);
            _btnVer.Text = T_BtnVer; _btnVer.Location = new Point(570, y - 1); _btnVer.Size = new Size(76, 24);
            Controls.Add(_btnVer);
            y += 34;

            Controls.Add(new Label { Text = T_LblAnterior, Location = new Point(12, y + 3), AutoSize = true });
            _anterior.Location = new Point(140, y); _anterior.Width = 340; _anterior.UseSystemPasswordChar = true;
            Controls.Add(_anterior);
            y += 28;

            _hintAnterior.Text = T_HintAnterior;
            _hintAnterior.Location = new Point(140, y); _hintAnterior.Size = new Size(506, 34);
            _hintAnterior.ForeColor = Color.FromArgb(120, 128, 142);
            Controls.Add(_hintAnterior);
            y += 42;

            _salida.Location = new Point(12, y); _salida.Size = new Size(636, 230);
            _salida.Multiline = true; _salida.ReadOnly = true; _salida.ScrollBars = ScrollBars.Both;
            // Wrapping is off with both scroll bars on because the report has one line per file,
            // and wrapped long paths would be hard to read.
            _salida.WordWrap = false; _salida.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right | AnchorStyles.Bottom;
            _salida.Font = new Font(FontFamily.GenericMonospace, 8.5f);
            Controls.Add(_salida);
            y += 238;

            _btnAplicar.Text = T_BtnAplicar; _btnAplicar.Location = new Point(12, y); _btnAplicar.Size = new Size(210, 26);
            _btnAplicar.Anchor = AnchorStyles.Left | AnchorStyles.Bottom;
            Controls.Add(_btnAplicar);
            _btnQuitar.Text = T_BtnQuitar; _btnQuitar.Location = new Point(230, y); _btnQuitar.Size = new Size(150, 26);
            _btnQuitar.Anchor = AnchorStyles.Left | AnchorStyles.Bottom;
            Controls.Add(_btnQuitar);
            _btnRevertir.Text = T_BtnRevertir; _btnRevertir.Location = new Point(388, y); _btnRevertir.Size = new Size(150, 26);
            _btnRevertir.Anchor = AnchorStyles.Left | AnchorStyles.Bottom;
            _btnRevertir.Visible = false; // sólo aparece cuando la passphrase nueva quedó configurada sin re-cifrar
            Controls.Add(_btnRevertir);
            _btnCerrar.Text = T_BtnCerrar; _btnCerrar.Location = new Point(566, y); _btnCerrar.Size = new Size(82, 26);
            // Combined with CancelButton below, Esc or Cerrar closes the dialog with
            // DialogResult.Cancel. Callers should read CambioAlgo rather than the dialog result to
            // learn whether the configuration changed.
            _btnCerrar.Anchor = AnchorStyles.Right | AnchorStyles.Bottom; _btnCerrar.DialogResult = DialogResult.Cancel;
            Controls.Add(_btnCerrar);

            CancelButton = _btnCerrar;
            _btnGenerar.Click += (_, __) => GenerarNueva();
            _btnVer.Click     += (_, __) => AlternarVer();
            // The async lambdas make these handlers async void. Each target method catches
            // exceptions inside its own try, so failures end in _salida and a message box and do
            // not escape the event.
            _btnAplicar.Click += async (_, __) => await AplicarAsync();
            _btnQuitar.Click  += async (_, __) => await QuitarAsync();
            _btnRevertir.Click += async (_, __) => await RevertirAsync();

            // Sets the initial enabled state and the key display before the form is shown.
            Refrescar();
        }

        /// <summary>
        /// KeyFileExists is the only test this dialog uses for "passphrase mode". It enables the
        /// previous-passphrase field, its hint and the remove button. In machine-key mode, Aplicar
        /// needs no previous passphrase.
        /// </summary>
        private void Refrescar()
        {
            bool hay = SecFileKeyResolver.KeyFileExists();
            _anterior.Enabled = hay;
            _hintAnterior.Visible = hay;
            _btnQuitar.Enabled = hay;

            // Los keyId se muestran para la comparación entre puestos: el compartido tiene que ser
            // idéntico en todos, y el de la clave por máquina siempre difiere.
            try
            {
                string lMachine = "  máquina    : keyId "
                    + SecFileKeyResolver.GetKeyId(SecFileKeyClass.Machine)
                    + "   (SIEMPRE distinto en cada equipo, y está bien que lo sea)";
                // The shared keyId and fingerprint are only requested when SharedAvailable is
                // true. Otherwise the line simply reports that nothing is configured.
                string lShared = SecFileKeyResolver.SharedAvailable
                    ? $"  compartida : keyId {SecFileKeyResolver.GetKeyId(SecFileKeyClass.Shared)}"
                      + $"   huella {SecFileKeyResolver.GetFingerprint(SecFileKeyClass.Shared)}"
                    : "  compartida : no configurada en este puesto";

                // The cross-machine comparison warning is appended only in passphrase mode,
                // because without a shared key there is nothing to compare.
                _estado.Text = (hay ? T_EstadoPassphrase : T_EstadoMaquina) + "\r\n"
                               + lMachine + "\r\n" + lShared + "\r\n"
                               + (hay ? T_CompararKeyId : "");
            }
            catch (Exception lEx)
            {
                // On failure the label turns red and shows the exception message in place of the
                // key lines, so the rest of the form stays usable.
                _estado.ForeColor = Color.FromArgb(176, 42, 42);
                _estado.Text = "No se pudieron resolver las claves de contenido:\r\n" + lEx.Message;
            }
        }

        /// <summary>
        /// Only fills the text box. Nothing is configured until Aplicar runs, so a generated value
        /// that is never applied is simply lost when the dialog closes.
        /// </summary>
        private void GenerarNueva()
        {
            _nueva.Text = SecFileKeyResolver.NewPassphrase();
            _nueva.UseSystemPasswordChar = false; // generada queda visible para poder copiarla
            _btnVer.Text = T_BtnOcultar;
            _salida.Text =
                "Passphrase generada: 32 bytes aleatorios en Base64Url.\r\n"
                + "Copiala AHORA y configurala igual en los demás puestos. No queda guardada en ningún "
                + "lado en claro: después de aplicar, sólo existe cifrada con DPAPI en este equipo.\r\n\r\n"
                + "⚠ Si la mandás por mail o por chat, la credencial viaja con ella: cualquiera que "
                + "tenga la passphrase y una copia de un .cfg compartido tiene el secreto.";
        }

        /// <summary>
        /// Both fields follow the masking state read from _nueva, so they are always masked or
        /// unmasked together, and the button caption flips to match.
        /// </summary>
        private void AlternarVer()
        {
            bool lOcultas = _nueva.UseSystemPasswordChar;
            _nueva.UseSystemPasswordChar = !lOcultas;
            _anterior.UseSystemPasswordChar = !lOcultas;
            _btnVer.Text = lOcultas ? T_BtnOcultar : T_BtnVer;
            // Only the hidden-to-visible transition is logged, at level 3. Hiding again writes
            // nothing.
            if (lOcultas) // pasó de oculta a visible: el operador está mirando el secreto
            {
                SecFileHooks.Log.Invoke(3, "SecFiles/ABM: el operador reveló la passphrase de SecFiles.");
            }
        }

        /// <summary>
        /// Quitar and the previous-passphrase field re-check KeyFileExists rather than simply
        /// re-enabling. This way, leaving busy state yields the same states Refrescar would set.
        /// </summary>
        private void SetBusy(bool pBusy)
        {
            _btnAplicar.Enabled = !pBusy;
            _btnRevertir.Enabled = !pBusy;
            _btnQuitar.Enabled = !pBusy && SecFileKeyResolver.KeyFileExists();
            _btnGenerar.Enabled = !pBusy;
            _nueva.Enabled = !pBusy;
            _anterior.Enabled = !pBusy && SecFileKeyResolver.KeyFileExists();
            UseWaitCursor = pBusy;
            // Entering busy state overwrites the output with the working message, so callers must
            // write their result text after the await, never before SetBusy(true).
            if (pBusy)
            {
                _salida.Text = T_Trabajando;
            }
        }

        /// <summary>
        /// The key derivation and the file passes run inside Task.Run so the form stays responsive.
        /// The continuations after each await return to the UI thread, where _salida and the
        /// buttons are touched.
        /// </summary>
        private async Task AplicarAsync()
        {
            // Holds the passphrase to return to, but only while a new passphrase is set and the
            // real rewrite has not started. The catch block uses it to decide whether to offer
            // Revertir.
            string? lRevertirSiFalla = null;
            try
            {
                // Both inputs are normalized before any check, so the empty test and the
                // comparison with the stored key use the same form of the text.
                string lNueva = SecFileKeyResolver.NormalizePassphrase(_nueva.Text);
                string lAnterior = SecFileKeyResolver.NormalizePassphrase(_anterior.Text);

                string? lFaltante = SecFileKeyResolver.ValidatePassphrase(lNueva);
                // An empty passphrase always gets this specific message, whatever
                // ValidatePassphrase returned, and it points to Quitar as the intended way back to
                // machine-key mode.
                if (lNueva.Length == 0)
                {
                    lFaltante = "Escribí una passphrase, o usá «Quitar passphrase» para volver al modo de "
                      + "clave por máquina.";
                }
                if (lFaltante != null)
                {
                    MessageBox.Show(lFaltante, T_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // Read on the UI thread before anything changes. It chooses both the rekey variant
                // and the revert target. For example, with no key file: RekeyFromMasterKey, and a
                // revert to "" (machine-key mode).
                bool lHabiaPassphrase = SecFileKeyResolver.KeyFileExists();
                // Replacing an existing passphrase is refused without the old one, because Rekey
                // needs it to read what is currently encrypted.
                if (lHabiaPassphrase && lAnterior.Length == 0)
                {
                    MessageBox.Show(T_FaltaAnterior, T_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // El primer «Aplicar» NO aplica: configura la nueva, corre el simulacro y se lo
                // muestra entero al operador. Recién con la segunda confirmación se escribe en disco.
                if (MessageBox.Show(T_ConfirmAplicar, T_Titulo, MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning) != DialogResult.Yes)
                {
                    return;
                }

                // Controls are disabled before the background work starts, so a second click
                // cannot begin a concurrent set or rekey.
                SetBusy(true);
                (MigrationReport lReporte, string lSimulacro) = await Task.Run(() =>
                {
                    // The passphrase is set before the dry run, so even the simulation leaves the
                    // new passphrase configured. That is why the non-clean and cancelled branches
                    // below offer a revert.
                    SecFileKeyResolver.SetPassphrase(lNueva);
                    // Assigned only after SetPassphrase returns. If setting the passphrase itself
                    // throws, the catch finds null and offers no revert.
                    lRevertirSiFalla = lHabiaPassphrase ? lAnterior : "";
                    MigrationReport lMigracion = lHabiaPassphrase
                        ? SecretMigrator.Rekey(DateTime.Now, lAnterior, dryRun: true)
                        : SecretMigrator.RekeyFromMasterKey(DateTime.Now, dryRun: true);
                    // The report text is built on the worker thread and returned as a tuple
                    // together with the raw report. IsClean and Resumen need the report; _salida
                    // needs the text.
                    return (lMigracion, frmSecFileReport.Describir(lMigracion, "SIMULACRO"));
                });
                _salida.Text = lSimulacro;

                // A dry run that is not clean stops here without a second confirmation. The new
                // passphrase stays set, and Revertir is offered with the same target the catch
                // block would use.
                if (!lReporte.IsClean)
                {
                    // No se aplicó NADA: el operador sigue parado donde estaba y eso hay que decirlo.
                    CambioAlgo = true;
                    _revertirA = lHabiaPassphrase ? lAnterior : "";
                    _btnRevertir.Visible = true;
                    _salida.Text += "\r\n\r\n"
                      + "── NO SE APLICÓ NADA ──\r\n"
                      + "El simulacro no salió limpio, así que ningún archivo se reescribió. Leé el "
                      + "detalle de arriba y después decidí:\r\n"
                      + "  · «Revertir passphrase» deja este puesto exactamente como estaba.\r\n"
                      + "  · Si la dejás configurada, corregí lo que falló y volvé a apretar Aplicar.\r\n\r\n"
                      + (lHabiaPassphrase
                          ? "⚠ Estás REEMPLAZANDO una passphrase que ya existía y el re-cifrado no corrió, "
                              + "así que los valores cifrados con la anterior no se leen con la nueva. "
                              + "Hasta que el re-cifrado termine bien, revertir es lo más seguro."
                          : "Este puesto no tenía passphrase antes, así que NADA quedó ilegible: los valores "
                              + "siguen como estaban y se leen igual que siempre. La passphrase nueva está "
                              + "configurada y todavía no la usa ningún archivo — recién la va a usar el "
                              + "primero que marques como compartido.");
                    return;
                }

                // Segunda confirmación, con el resumen delante: esta sí es la que toca el disco.
                if (MessageBox.Show(frmSecFilePassphrase.Resumen(lReporte, lHabiaPassphrase),
                        T_Titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) != DialogResult.Yes)
                {
                    // Configurada pero SIN re-cifrar: ningún archivo se reescribió, lo que hay en disco
                    // sigue siendo todo lo que había antes. La passphrase nueva queda puesta.
                    CambioAlgo = true;
                    _revertirA = lHabiaPassphrase ? lAnterior : "";
                    _btnRevertir.Visible = true;
                    _salida.Text += "\r\n\r\n"
                      + "── CANCELADO ──\r\n"
                      + "No se reescribió ningún archivo. La passphrase nueva quedó configurada; si querés "
                      + "deshacerlo, «Revertir passphrase».";
                    return;
                }

                // The real pass takes the same branch and the same previous passphrase as the dry
                // run, so it writes what the operator just reviewed. Only measure changes. From here
                // files may be rewritten, so a failure offers no revert.
                lRevertirSiFalla = null;
                // Set before the real pass. If the pass throws, the caller still learns that the
                // configuration changed, even though the catch offers no revert.
                CambioAlgo = true;
                // Uses the same lHabiaPassphrase and lAnterior captured for the dry run, with only
                // dryRun flipped.
                MigrationReport lEjecutado = await Task.Run(() => lHabiaPassphrase
                    ? SecretMigrator.Rekey(DateTime.Now, lAnterior, dryRun: false)
                    : SecretMigrator.RekeyFromMasterKey(DateTime.Now, dryRun: false));

                CambioAlgo = true;
                _salida.Text = frmSecFileReport.Describir(lEjecutado, "RE-CIFRADO");
                // After a real rewrite a revert is no longer offered, and any pending one from an
                // earlier attempt is dropped.
                _revertirA = null;
                _btnRevertir.Visible = false;
                // The report is concatenated into the log line, so what gets logged is whatever
                // MigrationReport's string form produces.
                SecFileHooks.Log.Invoke(1, "SecFiles/ABM: se cambió la passphrase de SecFiles y se re-cifraron los archivos. " + lEjecutado);
            }
            catch (Exception lEx)
            {
                // The full exception goes to the log at level 1, while the form and the message
                // box show only its Message.
                _salida.Text = "Falló la operación:\r\n" + lEx.Message;
                SecFileHooks.Log.Invoke(1, "SecFiles/ABM: fallo configurando la passphrase: " + lEx);
                // Non-null only if the failure happened after SetPassphrase succeeded and before
                // the real pass began, that is, while no file could have been rewritten.
                if (lRevertirSiFalla != null)
                {
                    CambioAlgo = true;
                    _revertirA = lRevertirSiFalla;
                    _btnRevertir.Visible = true;
                }
                MessageBox.Show(lEx.Message, T_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // SetBusy(false) runs first, then Refrescar. Refrescar re-applies the
                // key-file-dependent states and redraws the keyIds after whatever changed.
                SetBusy(false);
                Refrescar();
            }
        }

        /// <summary>
        /// Deja la passphrase como estaba antes del intento — o, si no había ninguna, vuelve al modo de
        /// clave por máquina. No re-cifra nada: sólo se ofrece cuando ningún archivo se reescribió.
        /// </summary>
        private async Task RevertirAsync()
        {
            // Guards against a click when no revert is pending. The button is normally hidden in
            // that case.
            if (_revertirA == null)
            {
                return;
            }

            // Captura la passphrase a revertir en un local ANTES del Task.Run.
            string lDestino = _revertirA;
            try
            {
                SetBusy(true);
                // An empty target returns to machine-key mode. A non-empty target restores the
                // previous passphrase captured in AplicarAsync. No file is re-encrypted either
                // way.
                await Task.Run(() => SecFileKeyResolver.SetPassphrase(lDestino));

                _revertirA = null;
                _btnRevertir.Visible = false;
                // Appends to the existing output instead of replacing it, so the dry-run report
                // that led to the revert stays visible above.
                _salida.Text += "\r\n\r\n" + (lDestino.Length == 0
                    ? "Se quitó la passphrase: el puesto volvió al modo de clave por máquina, que es como estaba antes "
                      + "de este intento."
                    : "Se restauró la passphrase anterior.");
                SecFileHooks.Log.Invoke(3, "SecFiles/ABM: se revirtió el cambio de passphrase.");
            }
            catch (Exception lEx)
            {
                _salida.Text += "\r\n\r\nNo se pudo revertir: " + lEx.Message;
                SecFileHooks.Log.Invoke(1, "SecFiles/ABM: fallo revirtiendo la passphrase: " + lEx);
                MessageBox.Show(lEx.Message, T_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                SetBusy(false);
                Refrescar();
            }
        }

        /// <summary>
        /// Removal only clears the configured passphrase: no rekey runs and no revert is offered.
        /// Files shared under it stay as they are and can be read again once the same passphrase is
        /// set.
        /// </summary>
        private async Task QuitarAsync()
        {
            try
            {
                if (MessageBox.Show(T_ConfirmQuitar, T_Titulo, MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning) != DialogResult.Yes)
                {
                    return;
                }

                SetBusy(true);
                // The empty string is the same value RevertirAsync passes to return to machine-key
                // mode.
                await Task.Run(() => SecFileKeyResolver.SetPassphrase(""));

                // Set only after SetPassphrase succeeds. A cancelled confirmation or a failure
                // leaves CambioAlgo untouched.
                CambioAlgo = true;
                _salida.Text = "Se quitó la passphrase. Este puesto vuelve al modo de clave por máquina.\r\n"
                               + "Los SecFiles marcados como compartidos quedan ilegibles acá hasta que se "
                               + "configure de nuevo la MISMA passphrase. No se tocó ningún archivo.";
                SecFileHooks.Log.Invoke(1, "SecFiles/ABM: se quitó la passphrase de SecFiles de este puesto.");
            }
            catch (Exception lEx)
            {
                _salida.Text = "Falló la operación:\r\n" + lEx.Message;
                SecFileHooks.Log.Invoke(1, "SecFiles/ABM: fallo quitando la passphrase: " + lEx);
                MessageBox.Show(lEx.Message, T_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                SetBusy(false);
                Refrescar();
            }
        }

        /// <summary>Resumen de lo que se va a tocar, para la confirmación previa al apply real.</summary>
        private static string Resumen(MigrationReport pReporte, bool pReemplazaPassphraseAnterior)
        {
            // Counts every value the real pass would rewrite, leaving out AlreadyCurrent. For
            // example, Rekeyed 3, Migrated 1, MigratedSuspect 0 and MigratedFromPlaintext 2 give
            // lCambia = 6, while 5 AlreadyCurrent would be listed separately as untouched.
            int lCambia = pReporte.Rekeyed + pReporte.Migrated + pReporte.MigratedSuspect + pReporte.MigratedFromPlaintext;

            StringBuilder lSb = new();
            lSb.AppendLine("El simulacro salió limpio.");
            lSb.AppendLine();

            // Zero changes is still a clean dry run, so Aplicar stays available. Accepting it only
            // keeps the new passphrase configured.
            if (lCambia == 0)
            {
                // El caso de un ambiente sin nada marcado como compartido todavía: no hay nada por pasar.
                lSb.AppendLine("No hay ningún valor que cambie de clave: no hay archivos compartidos en este puesto, o los que hay ya "
                  + "están cifrados con la clave que les corresponde.");
                lSb.AppendLine();
                lSb.AppendLine("⚠ Esto NO dice nada sobre la migración de formatos heredados: este pase ni la mira. "
                  + "Para eso está «Migrar formatos heredados» en la barra del ABM.");
                lSb.AppendLine();
                lSb.AppendLine("Aplicar deja la passphrase configurada y lista para compartir archivos de a uno, con «Compartir entre puestos».");
            }
            else
            {
                lSb.AppendLine("Se van a modificar " + lCambia + " valor(es):");
                if (pReporte.Rekeyed > 0)
                {
                    lSb.AppendLine("  · " + pReporte.Rekeyed + " pasan a otra clave (archivos compartidos).");
                }
                // Both legacy-migration counters are reported as one line, because this pass
                // treats them the same way: as pending migration work rather than a result of the
                // passphrase change.
                if (pReporte.Migrated + pReporte.MigratedSuspect > 0)
                {
                    lSb.AppendLine("  · " + (pReporte.Migrated + pReporte.MigratedSuspect) + " migran desde un formato "
                      + "heredado. Es trabajo pendiente de la migración, no del cambio de passphrase.");
                }
                if (pReporte.MigratedFromPlaintext > 0)
                {
                    lSb.AppendLine("  · " + pReporte.MigratedFromPlaintext + " estaban en TEXTO PLANO y se "
                      + "protegen ahora.");
                }
                // AlreadyCurrent is listed only when something else changes. In the zero-change
                // branch it is not mentioned.
                if (pReporte.AlreadyCurrent > 0)
                {
                    lSb.AppendLine("  · " + pReporte.AlreadyCurrent + " ya están correctos y no se tocan.");
                }
                lSb.AppendLine();
                lSb.AppendLine("Se hace backup de cada archivo antes de reescribirlo.");
            }

            // The replacement warning is added in both branches, even when no value changes key,
            // because the other workstations still need the same new passphrase.
            if (pReemplazaPassphraseAnterior)
            {
                lSb.AppendLine();
                lSb.AppendLine("⚠ Estás REEMPLAZANDO una passphrase existente. La anterior no la puede reconstruir "
                  + "nadie: si algún valor quedó cifrado con ella y no se re-cifra ahora, la credencial hay "
                  + "que reingresarla a mano.");
                lSb.AppendLine();
                lSb.AppendLine("Y acordate de configurar la MISMA passphrase nueva en los demás puestos: hasta que lo "
                  + "hagas, no van a poder leer los archivos compartidos.");
            }

            lSb.AppendLine();
            // Append rather than AppendLine, so the text ends on the question shown next to the
            // Yes/No buttons.
            lSb.Append("¿Aplicar?");
            return lSb.ToString();
        }
    }
}
