/*
 * Draws one rule line as a custom WinForms row: a step number, the rule ID tinted by its family,
 * and one rounded chip per declared parameter, wrapping chips onto extra rows when the width runs
 * out. Palette supplies the shared colours, fonts and family-name lookups the row uses. Callers
 * set Line, Index, Depth and the run-state fields, then size the row with GetPreferredHeight.
 * OnPaint repeats the same chip layout, so painting and hit-testing always use the rectangles from
 * the latest layout. Mouse handlers track the hovered chip and raise StepClicked on any press,
 * plus ChipClicked with the parameter index for a left press on a chip.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Dralanex.RuleEditor;

namespace App.Twain
{
    //  ────────────────────────────────────────────────────────────
    //   1. TOKENS DE DISEÑO
    //  ────────────────────────────────────────────────────────────
    internal static class Palette
    {
        public static readonly Color Ink = Color.FromArgb(20, 32, 42);  // gris muy oscuro (fondos)
        public static readonly Color Chrome = Color.FromArgb(27, 40, 51);  // panel lateral
        public static readonly Color Chrome2 = Color.FromArgb(36, 52, 65);  // superficie en oscuro
        public static readonly Color Paper = Color.FromArgb(251, 250, 246);  // hueso
        public static readonly Color Paper2 = Color.FromArgb(241, 239, 232);  // aire / chips
        public static readonly Color RuleLine = Color.FromArgb(220, 223, 227);   // borde sutil
        public static readonly Color Dim = Color.FromArgb(110, 123, 135);   // apagados
        public static readonly Color DimOnDark = Color.FromArgb(141, 160, 176);
        public static readonly Color Keep = Color.FromArgb(255, 216, 77);   // amarillo "mantiene"
        public static readonly Color KeepSoft = Color.FromArgb(255, 243, 196);
        public static readonly Color Cut = Color.FromArgb(200, 80, 63);    // rojo "corta"
        public static readonly Color CutSoft = Color.FromArgb(247, 222, 217);
        public static readonly Color Teal2 = Color.FromArgb(26, 154, 164);   // acento de edición
        public static readonly Color Amber = Color.FromArgb(196, 132, 22);    // ámbar: reglas sensibles (DictionaryAccess, CallPrompt)
        public static readonly Color ChangedBg = Color.FromArgb(216, 240, 236);

        // Color de cada familia de reglas.
        public static readonly Color FamLimpieza = Color.FromArgb(20, 32, 42);    // Limpieza de texto
        public static readonly Color FamLogica = Color.FromArgb(138, 63, 168);   // Lógicas y control
        public static readonly Color FamCarga = Color.FromArgb(18, 114, 122);   // Carga de texto
        public static readonly Color FamCaptura = Color.FromArgb(31, 111, 178);   // Captura NLP
        public static readonly Color FamCampos = Color.FromArgb(154, 100, 7);    // Campos Dralanex
        public static readonly Color FamCandidato = Color.FromArgb(15, 122, 84);    // Candidatos
        public static readonly Color FamIA = Color.FromArgb(150, 60, 110);   // IA y servicios

        /// <summary>
        /// Matches the family name exactly, case-sensitively. Any other value, null included, gets
        /// FamLimpieza, which is also the colour for the "Ejecuciones" and "Datos y documentos"
        /// families that IsFlaggedFamily marks.
        /// </summary>
        public static Color FamilyColor(string i)
        {
            if (i == "Lógicas y control") return FamLogica;
            if (i == "Carga de texto") return FamCarga;
            if (i == "Captura NLP") return FamCaptura;
            if (i == "Campos Dralanex") return FamCampos;
            if (i == "Candidatos") return FamCandidato;
            if (i == "IA y servicios") return FamIA;
            return FamLimpieza;
        }

        // Reglas sensibles = contexto con salida (Dictionary, OpenAI), no fórmulas puras. El viejo editor las marca con un punto.
        public static bool IsFlaggedFamily(string i) => i == "IA y servicios" || i == "Carga de texto" || i == "Ejecuciones" || i == "Datos y documentos";

        // Tipografía: Segoe UI para la interfaz, Consolas para el fuente/valores.
        public static readonly Font UI = new Font("Segoe UI", 9f);
        /// <summary>
        /// These Font objects are static and shared by every row, so no caller may dispose them.
        /// </summary>
        public static readonly Font UISmall = new Font("Segoe UI", 8f);
        public static readonly Font Mono = new Font("Consolas", 9.5f);
        public static readonly Font MonoB = new Font("Consolas", 9.5f, FontStyle.Bold);
        public static readonly Font MonoS = new Font("Consolas", 8.5f);
        public static readonly Font Head = new Font("Segoe UI", 8f, FontStyle.Bold);
    }

    //  ────────────────────────────────────────────────────────────
    //   2. CONTROL DE LA GRILLA
    //  ────────────────────────────────────────────────────────────
    internal class RuleStepControl : Control
    {
        /// <summary>
        /// When Line is null, the row paints only its background and lays out no chips, so clicks
        /// never hit a chip.
        /// </summary>
        public CkRuleLine Line;
        /// <summary>
        /// Index is zero-based and shown as Index + 1. Depth shifts the ID and chips right by
        /// IndentW per level and draws one dashed guide per level.
        /// </summary>
        public int Index, Depth;
        /// <summary>
        /// The int carries the index of the parameter, which is also the chip's position in
        /// _chipRects.
        /// </summary>
        public event EventHandler<int> ChipClicked;   // índice del parámetro del chip
        /// <summary>
        /// Raised on every mouse press, whatever the button, and before ChipClicked.
        /// </summary>
        public event EventHandler StepClicked;

        // estado de la ejecución (lo asigna el editor al refrescar)
        public bool SelectedStep, RuleEnabled = true, Reached = true;
        public CkStepStatus Status;
        public string ErrMsg = "";
        /// <summary>
        /// HasTrace must be true before Status can undim the row or draw the halted dotted line.
        /// </summary>
        public bool HasTrace, IsRunLimit;

        /// <summary>
        /// Rebuilt on each LayoutChips call, with one rectangle per declared parameter, and read by
        /// the hit-test and GetChipBounds.
        /// </summary>
        private readonly List<Rectangle> _chipRects = new List<Rectangle>();
        /// <summary>
        /// Index of the hovered chip, or -1 when none is hovered.
        /// </summary>
        private int _hotChip = -1;
        /// <summary>
        /// NumW is the left gutter for the step number, IndentW the width of one nesting level, and
        /// PadY the top margin of the first chip row.
        /// </summary>
        private const int NumW = 26, IndentW = 22, PadY = 5;

        public RuleStepControl()
        {
            // The row is double-buffered and fully user-painted, and ResizeRedraw repaints on
            // resize so the chip wrapping is recomputed for the new width.
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            // This is only a starting height; callers are expected to replace it with
            // GetPreferredHeight.
            Height = 24;
        }

        // ------- medición / layout -------

        public int GetPreferredHeight(Graphics g) // alto necesario para esta fila
        {
            // Lays the chips out against the current Width, so Width must already be final or the
            // wrap points and height will differ from what gets painted.
            LayoutChips(g, Width);
            int h = 28;
            if (_chipRects.Count > 0) h = Math.Max(h, _chipRects.Max(r => r.Bottom) + PadY);
            // Adds room for the error line that OnPaint draws at Height - 15. Example: two chip
            // rows have their last bottom at 26 + 18 = 44, so h = 49, or 63 with an error.
            if (!string.IsNullOrEmpty(ErrMsg)) h += 14;
            return h;
        }

        private void LayoutChips(Graphics g, int width)
        {
            _chipRects.Clear();
            if (Line == null) return;
            var def = Line.Def;
            int x = NumW + Depth * IndentW, y = PadY;
            // The rule ID is measured in bold mono because it is drawn that way. The amber dot
            // OnPaint may add after the ID is not counted here.
            x += TextRenderer.MeasureText(g, Line.RuleId, Palette.MonoB, Size.Empty, TextFormatFlags.NoPadding).Width;
            if (def.Params.Count == 0) return;
            x += TextRenderer.MeasureText(g, "(", Palette.Mono, Size.Empty, TextFormatFlags.NoPadding).Width;
            for (int i = 0; i < def.Params.Count; i++)
            {
                string shown = ChipText(i);
                // Each chip is its text width plus 12 px of padding, capped at 240, and the text
                // is clipped with an ellipsis when painted.
                int w = TextRenderer.MeasureText(g, shown, Palette.Mono, Size.Empty, TextFormatFlags.NoPadding).Width + 12;
                w = Math.Min(w, 240);
                // Wraps only when the chip would cross Width - 60 and the row already holds more
                // than 40 px past its start, so a chip directly after a short ID stays on the
                // first row. Example: Width 400, Depth 0, x = 300, w = 120 gives 420 > 340 and 300
                // > 66, so the chip moves to x = 40, y = 26.
                if (x + w > width - 60 && x > NumW + Depth * IndentW + 40) { x = NumW + Depth * IndentW + 14; y += 21; }
                _chipRects.Add(new Rectangle(x, y, w, 18));
                x += w + 8;
            }
        }

        private string ChipText(int i)
        {
            var def = Line.Def;
            // Lines may carry fewer arguments than declared parameters; the missing ones count as
            // empty.
            string raw = i < Line.Args.Count ? Line.Args[i] : "";
            if (string.IsNullOrEmpty(raw)) return def.Params[i].Name.ToLowerInvariant(); // arg vacío → nombre en gris, como el Builder web lo muestra
            string s = CkRuleLine.Display(raw);
            // Example: a 40-character value becomes its first 32 characters plus "…", which is 33
            // characters.
            if (s.Length > 34) s = s.Substring(0, 32) + "…";
            return s;
        }

        // ------- pintado -------

        protected override void OnPaint(PaintEventArgs pe)
        {
            var g = pe.Graphics;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            // A selected row gets a white background and a teal bar 3 px wide on its left edge.
            using (var bg = new SolidBrush(SelectedStep ? Color.White : Palette.Paper)) g.FillRectangle(bg, ClientRectangle);
            if (SelectedStep) using (var bar = new SolidBrush(Palette.Teal2)) g.FillRectangle(bar, 0, 0, 3, Height);

            if (Line == null) return;
            // Layout runs again in every paint so that _chipRects matches what is drawn and what
            // the mouse handlers test against.
            LayoutChips(g, Width);
            var def = Line.Def;
            // The alpha applied to the ID, dot and chips: 255 only when the rule is enabled,
            // reached, traced and not NotExecuted. Otherwise it is 110, so every row stays dimmed
            // until a trace exists.
            int ok = (!RuleEnabled || !Reached || !HasTrace || Status == CkStepStatus.NotExecuted) ? 110 : 255;

            // guías de anidación
            if (Depth > 0)
            {
                using (var guide = new Pen(Color.FromArgb(197, 167, 214)))
                {
                    guide.DashStyle = DashStyle.Dash;
                    for (int d = 0; d < Depth; d++)
                        g.DrawLine(guide, NumW + d * IndentW + 6, 0, NumW + d * IndentW + 6, Height);
                }
            }

            // número de paso
            var numC = Color.FromArgb(154, 166, 176);
            TextRenderer.DrawText(g, (Index + 1).ToString(), Palette.MonoS, new Rectangle(0, 6, NumW - 6, 16), numC, TextFormatFlags.Right | TextFormatFlags.NoPadding);

            // ID de la regla (la barra de color de familia ya indica la familia; sin letra)
            int x = NumW + Depth * IndentW, y = 5;
            var idColor = Color.FromArgb(ok, Palette.FamilyColor(def.Family));
            TextRenderer.DrawText(g, Line.RuleId, Palette.MonoB, new Point(x, y), idColor, TextFormatFlags.NoPadding);
            int idW = TextRenderer.MeasureText(g, Line.RuleId, Palette.MonoB, Size.Empty, TextFormatFlags.NoPadding).Width;
            // A disabled rule gets a half-transparent line drawn through its ID.
            if (!RuleEnabled) using (var strike = new Pen(Color.FromArgb(140, idColor))) g.DrawLine(strike, x, y + 8, x + idW, y + 8);
            x += idW;
            if (Palette.IsFlaggedFamily(def.Family))   // punto ámbar = regla sensible (uso de diccionario / prompt), como el viejo editor
            {
                using (var sv = new SolidBrush(Color.FromArgb(ok, Palette.Amber))) g.FillEllipse(sv, x + 4, y + 5, 5, 5);
                x += 12;
            }

            // chips de parámetros
            if (def.Params.Count > 0 && _chipRects.Count > 0)
            {
                // The "(" is placed from the first chip's position, 8 px to its left, not from the
                // end of the ID.
                TextRenderer.DrawText(g, "(", Palette.Mono, new Point(_chipRects[0].X - 8, y), Color.FromArgb(ok, 154, 166, 176), TextFormatFlags.NoPadding);
                for (int i = 0; i < _chipRects.Count; i++)
                {
                    Rectangle r = _chipRects[i];
                    var p = def.Params[i];
                    // An empty chip shows the lowercased parameter name in grey instead of a
                    // value.
                    bool empty = i >= Line.Args.Count || string.IsNullOrEmpty(Line.Args[i]);
                    Color back = Palette.Paper2, border = Color.FromArgb(201, 207, 213);
                    if (p.Kind == CkParamKind.Field) { back = Color.FromArgb(251, 240, 216); border = Color.FromArgb(226, 203, 146); }
                    else if (p.Kind == CkParamKind.Options) { back = Color.FromArgb(234, 240, 245); border = Color.FromArgb(195, 208, 218); }
                    // The hover colours replace the colours for the parameter kind.
                    if (i == _hotChip) { back = Color.FromArgb(228, 244, 245); border = Palette.Teal2; }   // hover como el editor web
                    using (var b = new SolidBrush(Color.FromArgb(ok, back)))
                    using (var pen = new Pen(Color.FromArgb(ok, border)))
                        RoundRect(g, b, pen, r, 3);
                    var tc = empty ? Color.FromArgb(ok, 166, 174, 182) : Color.FromArgb(ok, Palette.Ink);
                    TextRenderer.DrawText(g, ChipText(i), Palette.Mono, new Rectangle(r.X + 5, r.Y + 1, r.Width - 8, r.Height), tc, TextFormatFlags.Left | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPadding);
                    if (i < _chipRects.Count - 1)
                        TextRenderer.DrawText(g, ",", Palette.Mono, new Point(r.Right + 1, r.Y), Color.FromArgb(ok, 154, 166, 176), TextFormatFlags.NoPadding);
                }
                // The ")" follows the last chip, which after wrapping may sit on a lower row.
                var last = _chipRects[_chipRects.Count - 1];
                TextRenderer.DrawText(g, ")", Palette.Mono, new Point(last.Right + 1, last.Y), Color.FromArgb(ok, 154, 166, 176), TextFormatFlags.NoPadding);
            }

            // error (debajo de los chips, rojo)
            if (!string.IsNullOrEmpty(ErrMsg))
                TextRenderer.DrawText(g, ErrMsg, Palette.UISmall, new Point(NumW + Depth * IndentW, Height - 15), Palette.Cut, TextFormatFlags.Left | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPadding);

            // fila que no corrió (detenido) → línea punteada al pie
            if (HasTrace && Status == CkStepStatus.Halted)
                using (var dash = new Pen(Color.FromArgb(140, Palette.Cut))) { dash.DashStyle = DashStyle.Dot; g.DrawLine(dash, NumW, Height - 1, Width - 12, Height - 1); }

            // pico de simulación: fila hasta la que se corrió
            if (IsRunLimit)
            {
                // The row marked as the run limit gets a solid teal underline and a caption at its
                // right edge, drawn after the halted dotted line so it covers it.
                using (var teal = new Pen(Palette.Teal2, 2f)) g.DrawLine(teal, NumW, Height - 1, Width - 12, Height - 1);
                TextRenderer.DrawText(g, "ejecutado hasta acá", Palette.UISmall, new Point(Width - 128, Height - 15), Palette.Teal2, TextFormatFlags.NoPadding);
            }
        }

        /// <summary>
        /// Builds the outline from four corner arcs going clockwise from the top left, with rad as
        /// the corner radius.
        /// </summary>
        private static void RoundRect(Graphics g, Brush b, Pen p, Rectangle r, int rad)
        {
            using (var path = new GraphicsPath())
            {
                path.AddArc(r.X, r.Y, rad * 2, rad * 2, 180, 90);
                path.AddArc(r.Right - rad * 2, r.Y, rad * 2, rad * 2, 270, 90);
                path.AddArc(r.Right - rad * 2, r.Bottom - rad * 2, rad * 2, rad * 2, 0, 90);
                path.AddArc(r.X, r.Bottom - rad * 2, rad * 2, rad * 2, 90, 90);
                path.CloseFigure();
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.FillPath(b, path);
                g.DrawPath(p, path);
                // Resets to Default rather than to the previous mode, so later lines and text in
                // the same paint are drawn without anti-aliasing.
                g.SmoothingMode = SmoothingMode.Default;
            }
        }

        // ------- interacción -------

        protected override void OnMouseMove(MouseEventArgs e)
        {
            int hot = HitChip(e.Location);
            // Repaints and swaps the cursor only when the hovered chip changes, so moving inside
            // one chip triggers no redraw.
            if (hot != _hotChip) { _hotChip = hot; Cursor = hot >= 0 ? Cursors.Hand : Cursors.Default; Invalidate(); }
            base.OnMouseMove(e);
        }
        protected override void OnMouseLeave(EventArgs e)
        {
            if (_hotChip != -1) { _hotChip = -1; Invalidate(); }
            base.OnMouseLeave(e);
        }
        protected override void OnMouseDown(MouseEventArgs e)
        {
            // Raised before the chip hit-test, so the step gets selected even when the press lands
            // on a chip.
            StepClicked?.Invoke(this, EventArgs.Empty);
            int hit = HitChip(e.Location);
            if (hit >= 0 && e.Button == MouseButtons.Left) ChipClicked?.Invoke(this, hit);
            base.OnMouseDown(e);
        }
        private int HitChip(Point p)
        {
            // Tests against the rectangles from the last layout and returns the first match, or -1
            // when none matches.
            for (int i = 0; i < _chipRects.Count; i++) if (_chipRects[i].Contains(p)) return i;
            return -1;
        }

        /// <summary>
        /// Returns Rectangle.Empty for -1 or any index outside the current layout.
        /// </summary>
        public Rectangle GetChipBounds(int i) => i >= 0 && i < _chipRects.Count ? _chipRects[i] : Rectangle.Empty;
    }
}
