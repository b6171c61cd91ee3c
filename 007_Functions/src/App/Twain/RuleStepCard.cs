/*
 * Shows one pipeline step as a card: a header with the 1-based number, the rule id, its non-empty
 * arguments and a status suffix, and a read-only rich text body with the step outcome. ShowStep
 * clears the body and appends coloured runs through Text, then AutoSizeBody sets the card height
 * for up to seven lines. Clicking the panel, the header or the body raises CardClicked with the
 * card as sender, and Index keeps the index last passed to ShowStep.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Dralanex.RuleEditor;

namespace App.Twain;

/// <summary>
/// Una carta del pipeline: encabezado con la regla y su estado,
/// debajo el resultado del paso marcado con color y fuente.
/// </summary>
internal class RuleStepCard : Panel
{
    public int Index;
    public event EventHandler? CardClicked;

    private readonly Label _head = new();
    private readonly RichTextBox _body = new();

    public RuleStepCard()
    {
        Dock      = DockStyle.Top;
        BackColor = Palette.Paper2;
        Padding   = new Padding(12, 6, 12, 8);

        _head.Dock      = DockStyle.Top;
        _head.Height    = 16;
        _head.Font      = Palette.MonoS;
        _head.ForeColor = Palette.Dim;
        _head.AutoEllipsis = true;

        _body.Dock        = DockStyle.Fill;
        _body.BorderStyle = BorderStyle.None;
        _body.ReadOnly    = true;
        _body.Font        = Palette.Mono;
        _body.BackColor   = Palette.Paper2;
        _body.ScrollBars  = RichTextBoxScrollBars.None;
        _body.TabStop     = false;
        _body.Cursor      = Cursors.Hand;

        // The body is added before the header so the header docks first at the top and the Fill
        // body takes the rest.
        Controls.Add(_body);
        Controls.Add(_head);

        // Child controls receive their own clicks, so the one handler is attached to all three to
        // make the whole card clickable.
        EventHandler onClick = (_, _) => CardClicked?.Invoke(this, EventArgs.Empty);
        Click        += onClick;
        _head.Click  += onClick;
        _body.Click  += onClick;
    }

    public void SetHighlight(bool selected)
    {
        BackColor       = selected ? Color.White : Palette.Paper2;
        // The body is repainted to match the card's new background.
        _body.BackColor = BackColor;
    }

    public void ShowStep(int index, CkRuleLine line, CkTraceStep? step, TraceStatus st)
    {
        Index = index;

        // ── Encabezado: número · RULE<nombre> · parámetros ──
        var pars   = line.Args.Where(a => !string.IsNullOrEmpty(a)).Select(CkRuleLine.Display).ToArray();
        var parStr = pars.Length > 0 ? "(" + string.Join(",", pars) + ")" : "";
        var state  = "";
        // Trace status takes precedence, and the step's own status is consulted only when the
        // trace status is none of these four and a step exists.
        if      (st == TraceStatus.Disabled)   state = "   ·  DESACTIVADA";
        else if (st == TraceStatus.OutOfScope) state = "   ·  FUERA DEL ALCANCE";
        else if (st == TraceStatus.Stale)      state = "   ·  desactualizada";
        else if (st == TraceStatus.NotRun)     state = "   ·  sin ejecutar";
        else if (step != null) {
            if      (step.Status == CkStepStatus.NotExecuted) state = "   ·  NO SE EJECUTA";
            else if (step.Status == CkStepStatus.Error)       state = "   ·  ERROR";
            else if (step.Status == CkStepStatus.Halted)      state = "   ·  CORTA ACÁ";
        }

        // The stored index is zero-based; the header shows it plus one.
        _head.Text = $"{index+1}   {line.RuleId}{parStr}{state}";

        // Text always appends at the end, so the body must be cleared first.
        _body.Clear();
        switch (st) {
            case TraceStatus.Disabled:
                Text("No se ejecuta: está desactivada.", Palette.Dim, Color.Transparent, Palette.UISmall);
                break;
            case TraceStatus.OutOfScope:
                Text("La última ejecución no llegó hasta acá.", Palette.Dim, Color.Transparent, Palette.UISmall);
                break;
            case TraceStatus.Stale:
                Text("El pipeline cambió desde la última ejecución.", Palette.Amber, Color.Transparent, Palette.UISmall);
                break;
            case TraceStatus.NotRun:
                Text("Ejecutá la traza para ver el resultado de este paso.", Palette.Dim, Color.Transparent, Palette.UISmall);
                break;
            default:
                if (step == null) {
                    Text("Sin datos para este paso.", Palette.Dim, Color.Transparent, Palette.UISmall);
                } else if (step.Status == CkStepStatus.Error) {
                    Text(step.ErrMsg, Palette.Cut, Color.Transparent, Palette.UISmall);
                } else if (step.Status == CkStepStatus.NotExecuted) {
                    Text("Saltada por la condición anterior.", Palette.Dim, Color.Transparent, Palette.UISmall);
                } else if (string.IsNullOrEmpty(step.TextAfter)) {
                    Text("∅  vacío", Palette.Cut, Color.Transparent, Palette.UISmall);
                } else {
                    // A null before or after is treated as an empty string.
                    RenderDiff(step.TextBefore ?? "", step.TextAfter ?? "");
                }
                break;
        }

        AutoSizeBody();
    }

    /// <summary>
    /// Si el resultado es un recorte del texto previo, lo descartado va en gris tachado
    /// y lo que queda sobre fondo Keep. Si no cambió, va sin fondo;
    /// si cambió de otra forma, sobre fondo ChangedBg.
    /// </summary>
    private void RenderDiff(string before, string after)
    {
        // Empty after yields -1, so an empty result is never shown as a cut. For before "ABC123XY"
        // and after "123", idx is 3.
        var idx = after.Length > 0 ? before.IndexOf(after, StringComparison.Ordinal) : -1;

        // Containment at the same length means the texts are equal, which goes to the unchanged
        // branch. In the example, "ABC" is struck out, "123" goes on Keep, and end 6 < 8 strikes
        // out "XY".
        if (idx >= 0 && before.Length != after.Length)
        {
            if (idx > 0)
                Text(before.Substring(0, idx), Color.FromArgb(185, 175, 172), Color.Transparent, Palette.Mono, strikeout: true);
            Text(after, Palette.Ink, Palette.Keep, Palette.Mono);
            var end = idx + after.Length;
            if (end < before.Length)
                Text(before.Substring(end), Color.FromArgb(185, 175, 172), Color.Transparent, Palette.Mono, strikeout: true);
        }
        else if (before == after)
        {
            Text(after, Palette.Ink, Color.Transparent, Palette.Mono);
        }
        else
        {
            // El "después" manda: es el texto que queda y el que usan los pasos
            // siguientes.
            Text(after, Palette.Ink, Palette.ChangedBg, Palette.Mono);
        }
    }

    private void Text(string txt, Color fore, Color back, Font font, bool strikeout = false)
    {
        if (string.IsNullOrEmpty(txt)) return;
        // Placing a zero-length selection at the end makes the colour and font settings apply to
        // the text appended next.
        _body.SelectionStart  = _body.TextLength;
        _body.SelectionLength = 0;
        _body.SelectionColor  = fore;
        // Transparent is mapped to the card's current BackColor so the run matches the card.
        _body.SelectionBackColor = back == Color.Transparent ? BackColor : back;
        _body.SelectionFont = strikeout ? new Font(font, FontStyle.Strikeout) : font;
        // CRLF becomes LF before appending, matching the RichTextBox's own line breaks.
        _body.AppendText(txt.Replace("\r\n", "\n"));
    }

    private void AutoSizeBody()
    {
        int lines = 1;
        // The line index of the last character plus one gives the line count; if the lookup
        // throws, it stays at 1.
        try { lines = Math.Max(1, _body.GetLineFromCharIndex(_body.TextLength) + 1); } catch { }
        lines = Math.Min(lines, 7);
        var lineH = TextRenderer.MeasureText("Wg", Palette.Mono).Height + 1;
        // The padding adds 14 px (6 top, 8 bottom); three lines give header 16 + 3 line heights +
        // 14 + 2.
        Height = _head.Height + lines * lineH + Padding.Vertical + 2;
    }
}
