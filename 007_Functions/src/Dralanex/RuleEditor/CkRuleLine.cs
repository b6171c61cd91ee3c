using System;
using System.Collections.Generic;
using System.Text;

namespace Dralanex.RuleEditor
{
    /// <summary>
    /// Una línea del fuente de una regla: `ID (arg1,arg2,...)`.
    /// El "modelo" del editor estructurado. Lo que se ve en pantalla es esto renderizado; escribir en el
    /// TextBox se re-parsea a esto, y al guardar se emite con <see cref="Format"/> (mismo formato que
    /// produce el Builder web, para que el código de las dos herramientas quede idéntico).
    /// </summary>
    public class CkRuleLine
    {
        public string RuleId = "";
        public List<string> Args = new List<string>();

        /// <summary>Definición de la regla: la del catálogo, o una genérica (todo TextBox editable) si no se reconoce el ID.</summary>
        public CkRuleDef Def => CkRuleCatalog.FindOrGeneric(RuleId, Args.Count);

        /// <summary>Parsea una línea del fuente ("ID (a, b/,c)"). Una línea sin paréntesis queda como ID sin argumentos.</summary>
        public static CkRuleLine Parse(string line, string separator = ",")
        {
            var r = new CkRuleLine();
            // A null or blank line yields an empty RuleId with no arguments, never null.
            if (line == null) return r;
            var l = line.Trim();
            if (l.Length == 0) return r;

            int open = l.IndexOf('(');
            if (open < 0) { r.RuleId = l; return r; }
            r.RuleId = l.Substring(0, open).Trim();
            // LastIndexOf lets an argument contain ')' unescaped; with no closing ')' the rest of
            // the line after '(' is taken as the arguments.
            int close = l.LastIndexOf(')');
            string inner = close > open ? l.Substring(open + 1, close - open - 1) : l.Substring(open + 1);

            foreach (var a in SplitRespectingEscape(inner, separator)) r.Args.Add(UnEscapeArg(separator == "," ? a : a.Replace("/" + separator, separator)));
            // The splitter always returns at least one piece, so "ID ()" would otherwise become
            // one empty argument.
            if (r.Args.Count == 1 && r.Args[0].Length == 0) r.Args.Clear();   // "ID ()" = sin argumentos
            return r;
        }

        /// <summary>Emite el texto de la línea: argumentos vacíos al final se omiten más allá de los que la regla declara; sin paréntesis si no queda ninguno con valor.</summary>
        public string Format(string separator = ",")
        {
            var def = Def; // la del catálogo, o la genérica con tantos parámetros como argumentos
            // Work on a copy so trimming trailing empties never changes Args; middle empties and the
            // rule's declared parameters stay, e.g. Replace ["eur",""] emits "Replace (eur,)" (the
            // clean-up engine reads both).
            var parts = new List<string>(Args);
            while (parts.Count > def.Params.Count && string.IsNullOrEmpty(parts[parts.Count - 1])) parts.RemoveAt(parts.Count - 1);
            if (parts.TrueForAll(string.IsNullOrEmpty)) return RuleId;

            var sb = new StringBuilder();
            sb.Append(RuleId).Append(" (");
            for (int i = 0; i < parts.Count; i++)
            {
                if (i > 0) sb.Append(separator);
                sb.Append(EscapeArg(parts[i], separator));
            }
            sb.Append(")");
            return sb.ToString();
        }

        /// <summary>Texto para mostrar en el chip: \n como "\n" literal, tabs como "\t".</summary>
        public static string Display(string value)
        {
            if (string.IsNullOrEmpty(value)) return "";
            return value.Replace("\r\n", "\\n").Replace("\n", "\\n").Replace("\t", "\\t");
        }

        /// <summary>
        /// Splits on sep unless it is preceded by '/'; the '/'+sep pair stays in the piece. An
        /// empty input still yields one empty piece, and "a,b," yields "a", "b", "".
        /// </summary>
        private static IEnumerable<string> SplitRespectingEscape(string s, string sep)
        {
            var sb = new StringBuilder();
            var result = new List<string>();
            int i = 0;
            while (i < s.Length)
            {
                // Requires a character after the separator, so a trailing "/," at the very end is
                // not treated as an escape.
                if (s[i] == '/' && i + sep.Length < s.Length && string.CompareOrdinal(s, i + 1, sep, 0, sep.Length) == 0)
                {
                    sb.Append('/').Append(sep);  // conserva el escape; se deshace toda a la vez al parsear
                    i += 1 + sep.Length;
                    continue;
                }
                // The ordinal compare may cover fewer than sep.Length chars near the end; the
                // length check keeps a partial separator from matching.
                if (string.CompareOrdinal(s, i, sep, 0, Math.Min(sep.Length, s.Length - i)) == 0 && i + sep.Length <= s.Length)
                {
                    result.Add(sb.ToString());
                    sb.Clear();
                    i += sep.Length;
                    continue;
                }
                sb.Append(s[i]);
                i++;
            }
            result.Add(sb.ToString());
            return result;
        }

        private static string UnEscapeArg(string s)
        {
            if (s == null) return "";
            s = s.Trim();
            // Only "/," is unescaped here; with a separator other than "," Parse unescapes "/"+sep
            // before calling this. Trimming happens first, so edge spaces of an argument are lost.
            s = s.Replace("/,", ",").Replace("%%comma%%", ",").Replace("%%bracketStart%%", "(").Replace("%%bracketEnd%%", ")");
            // A value wrapped in double quotes loses exactly one pair, e.g. "\"x\"" becomes "x".
            if (s.Length >= 2 && s.StartsWith("\"") && s.EndsWith("\"")) s = s.Substring(1, s.Length - 2);   // comillas de compatibilidad
            return s;
        }

        private static string EscapeArg(string s, string sep)
        {
            if (string.IsNullOrEmpty(s)) return "";
            // Parentheses become the bracket markers so the outer ')' search in Parse is never
            // confused by an argument.
            s = s.Replace("(", "%%bracketStart%%").Replace(")", "%%bracketEnd%%");  // paréntesis primero, así /, nunca se reemplaza dos veces
            if (s.Contains(sep)) s = s.Replace(sep, "/" + sep);
            return s;
        }
    }

    /// <summary>Resultado de un paso, en la grilla de resultado.</summary>
    public class CkTraceStep
    {
        public CkStepStatus Status;
        public string TextBefore = "";
        public string TextAfter = "";
        public string ErrMsg = "";
    }
}
