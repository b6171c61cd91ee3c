/*
 * Builds a static, lazily filled catalog of rule definitions that a rule editor uses to look up
 * rules by id or alias and to offer allowed values for each parameter. Each public entry point
 * calls Seed first, and Seed fills the catalog once with the built-in rules through the Rule and P
 * helpers. Seeded rules and later registrations all go through Add, which keeps an ordered list
 * for display and a case-insensitive index that maps both ids and aliases to the same definition.
 * Names the catalog does not know are served as generic definitions whose parameters are edited as
 * free text.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Dralanex.RuleEditor;

/// <summary>
/// Catálogo de reglas conocidas, con los valores permitidos de cada parámetro.
/// Lo que no esté acá igual se puede usar: pasa como texto libre.
/// </summary>
public static class CkRuleCatalog
{
    /// <summary>
    /// Family labels group rules for display. A definition stores one of these strings, and
    /// Families derives the visible groups from whatever the stored rules use.
    /// </summary>
    public const string FamLimpieza = "Limpieza y transformación";
    public const string FamCaptura = "Captura NLP";
    public const string FamLocalizar = "Localización en página";
    public const string FamCandidatos = "Candidatos";
    public const string FamCampos = "Campos Dralanex";
    public const string FamLogica = "Lógicas y control";
    public const string FamCarga = "Carga de texto";
    public const string FamEjecucion = "Ejecuciones";
    public const string FamIA = "IA y servicios";
    public const string FamDatos = "Datos y documentos";
    /// <summary>
    /// No seeded rule uses this family. It only shows up in Families once Register or
    /// RegisterDiscovered adds a rule with it. The generic definitions built by FindOrGeneric also
    /// carry it, but they are never stored.
    /// </summary>
    public const string FamOtras = "Otras";

    /// <summary>
    /// Holds the definitions in insertion order: the seeded rules in the order Seed declares them,
    /// then any registered or discovered ones. Only ids are stored here, so each definition appears
    /// once no matter how many aliases it has.
    /// </summary>
    private static readonly List<CkRuleDef> _all = new();
    /// <summary>
    /// Maps every id and alias to its definition, ignoring case. A rule with three aliases
    /// therefore takes four entries here but only one in _all.
    /// </summary>
    private static readonly Dictionary<string, CkRuleDef> _index =
        new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Guards the one-time fill. Every public member checks it through Seed, so the catalog is
    /// never read before the built-in rules are present.
    /// </summary>
    private static bool _seeded;

    /// <summary>
    /// Returns the backing list itself rather than a copy, after making sure it is seeded.
    /// </summary>
    public static IList<CkRuleDef> All { get { Seed(); return _all; } }
    /// <summary>
    /// A deferred query over _all. Each enumeration recomputes the distinct family labels, so it
    /// picks up rules added after the caller obtained it.
    /// </summary>
    public static IEnumerable<string> Families { get { Seed(); return _all.Select(d => d.Family).Distinct(); } }

    // ---- Tablas de valores permitidos ----
    static readonly string[] SelCriteria = { "First", "All", "AllSolved", "AllComma", "Detail",
        "MostRepeated", "Max", "Min", "TxtLarger", "TxtShorter" };
    /// <summary>
    /// The first entry is the empty string, which matches the empty default that every sFilter
    /// parameter below is given.
    /// </summary>
    static readonly string[] Filters = { "", "Unsolved", "RegEx", "In", "NotIn" };
    static readonly string[] Cultures = { "spa", "eng", "es", "en" };
    static readonly string[] OcrTypes = { "PDFSmartLayerSorted+OCR", "1-OCR", "3-OCR", "11-OCR", "AmazonTextract" };
    /// <summary>
    /// These are kept as strings because parameter values are edited and stored as text. Their
    /// meaning is spelled out only in the help text of ConservarTextoEntre.
    /// </summary>
    static readonly string[] Boundaries = { "0", "1", "2", "3" };
    static readonly string[] IdFilter = { "TODO", "PERSONA", "EMPRESA" };
    static readonly string[] Stages = { "OnCapture", "OnPublish" };
    static readonly string[] Directions = { "R", "L", "U", "D", "Coordinates", "CoordinatesPer" };
    static readonly string[] ObjTypes = { "Word", "Line" };

    /// <summary>
    /// Looks up an id or alias. The lookup ignores case and surrounding spaces, so " keepfrom "
    /// resolves to ConservarDesde. Returns null when nothing matches.
    /// </summary>
    public static CkRuleDef? Find(string idOrAlias)
    {
        Seed();
        // A null argument is turned into an empty string before trimming, so the lookup never
        // receives a null key.
        return _index.TryGetValue((idOrAlias ?? "").Trim(), out var d) ? d : null;
    }

    /// <summary>La regla, o una genérica con tantos parámetros texto como haga falta.</summary>
    public static CkRuleDef FindOrGeneric(string id, int argCount)
    {
        // A catalogued rule always wins, even if its parameter count differs from argCount. The
        // caller gets the stored definition unchanged.
        var d = Find(id);
        if (d != null) return d;
        // Builds the fallback as a new object on every call and never passes it to Add. It stays
        // out of _all and _index, and repeated calls with the same id return different instances.
        var g = new CkRuleDef(id, FamOtras, "Regla no catalogada todavía. Los parámetros se editan como texto.", null, null, CkRuleFlow.Normal);
        // A negative argCount is clamped to zero. For example, argCount 3 adds text parameters
        // named "Parámetro 1", "Parámetro 2" and "Parámetro 3", while -2 adds none.
        for (int i = 0; i < Math.Max(argCount, 0); i++)
            g.Params.Add(new CkParamDef("Parámetro " + (i + 1), CkParamKind.Text, "", "", null, true));
        return g;
    }

    /// <summary>
    /// Seeds first, so the built-in entries are already indexed. A registered rule whose id matches
    /// an existing id or alias is therefore dropped, and the built-in entry is kept.
    /// </summary>
    public static void Register(CkRuleDef d) { Seed(); Add(d); }

    /// <summary>
    /// Central insertion point shared by Seed (through Rule), Register and RegisterDiscovered. It
    /// does not call Seed, so running it while Seed is filling the catalog cannot re-enter the
    /// fill.
    /// </summary>
    static void Add(CkRuleDef d)
    {
        // The first definition to claim a key wins. A new rule whose id is already taken, whether
        // as another rule's id or as an alias, is skipped entirely, aliases included. For example,
        // registering a rule with id "KeepMaskRepeated" adds nothing, because that name is already
        // an alias of ConservarRepetido.
        if (_index.ContainsKey(d.Id)) return;
        _all.Add(d);
        _index[d.Id] = d;
        // Aliases that collide with an existing key are skipped one by one. The rule itself is
        // still added, and its other aliases still resolve to it.
        foreach (var a in d.Aliases)
            if (!_index.ContainsKey(a)) _index[a] = d;
    }

    /// <summary>Reglas encontradas que todavía no están catalogadas acá.</summary>
    public static void RegisterDiscovered(IEnumerable<string> ruleNames, string family = FamOtras)
    {
        // Takes rule names reported by the engine and adds a parameterless placeholder for each
        // name the catalog cannot resolve yet.
        Seed();
        foreach (var n in ruleNames)
        {
            // Blank or whitespace-only names are skipped, so placeholders never get empty ids.
            if (string.IsNullOrWhiteSpace(n)) continue;
            // Checks the trimmed name against both ids and aliases. An engine name that is an
            // alias of a catalogued rule does not create a duplicate. A name repeated in the input
            // is added only the first time, because the first Add indexes it.
            if (_index.ContainsKey(n.Trim())) continue;
            Add(new CkRuleDef(n.Trim(), family, "Descubierta en el motor. Sin metadatos de parámetros todavía.",
                null, null, CkRuleFlow.Normal));
        }
    }

    // ===================================================================
    static void Seed()
    {
        // The flag is set before any rule is added, so a second call while the fill is under way
        // returns at once instead of starting over.
        if (_seeded) return;
        _seeded = true;

        // ----------------- Limpieza y transformación -----------------
        Rule("Capitalizar", FamLimpieza, "Pasa todo el texto a mayúsculas.", null, "Capitalize");
        // From here on, each Rule call passes an id, a family, a help text, an optional parameter
        // array and any aliases. Calls that pass a CkRuleFlow go to the second overload, and all
        // others are stored as CkRuleFlow.Normal.
        Rule("Conservar", FamLimpieza, "Conserva solamente los caracteres indicados.",
          new[] { P("Caracteres", CkParamKind.Chars, "0123456789") }, "Keep");
        Rule("ConservarAlfanumericos", FamLimpieza, "Conserva letras, dígitos, espacio, punto y coma.", null, "KeepAlphanumeric");
        Rule("ConservarNumeros", FamLimpieza, "Conserva dígitos, punto y coma. Ojo: no borra el punto ni la coma.", null, "KeepNumbers");
        Rule("ConservarTexto", FamLimpieza, "Conserva letras y espacios.", null, "KeepText");
        // The two boundary texts accept several alternatives separated by a pipe. The Boundaries
        // value's four options are explained only by this parameter's help string.
        Rule("ConservarTextoEntre", FamLimpieza, "Conserva el texto entre dos cadenas. Las listas de alternativas van separadas por pipe.",
          new[] {
            P("ListaDeTextoDesde", CkParamKind.Text, "", "Texto o alternativas separadas por |"),
            P("ListaDeTextoHasta", CkParamKind.Text, "", "Texto o alternativas separadas por |"),
            P("Boundaries", CkParamKind.Options, "0", "0 ninguno · 1 desde · 2 hasta · 3 ambos", Boundaries),
            P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria),
            P("sFilter", CkParamKind.Options, "", "", Filters),
            P("sFilterParam", CkParamKind.Text)
          }, "KeepTextBetween");
        Rule("ConservarDesde", FamLimpieza, "Conserva lo que sigue después del texto. Si no lo encuentra, deja el campo vacío.",
          new[] { P("Texto", CkParamKind.Text) }, "KeepFrom");
        Rule("ConservarDesdeIncluyendo", FamLimpieza, "Igual que ConservarDesde pero incluye la referencia.",
          new[] { P("Texto", CkParamKind.Text) }, "KeepFromIncluding");
        Rule("ConservarDesdeSaltoLinea", FamLimpieza, "Conserva lo que sigue al primer salto de línea.", null, "KeepFromNewline");
        Rule("ConservarDesdeUltimo", FamLimpieza, "Conserva lo que sigue a la última ocurrencia.",
          new[] { P("Texto", CkParamKind.Text) }, "KeepFromLast");
        Rule("ConservarDesdeUltimoTexto", FamLimpieza, "Conserva lo que sigue al último carácter de texto.", null, "KeepSinceFromText");
        Rule("ConservarDesdePosicion", FamLimpieza, "Corta por posición y largo.",
          new[] { P("PosDesde", CkParamKind.Number, "1"), P("Largo", CkParamKind.Number, "100") }, "KeepFromCharPosition");
        Rule("ConservarDesdePrimerTexto", FamLimpieza, "Conserva desde la primera letra.", null, "KeepFromFirstText");
        Rule("ConservarDesdePrimerNumero", FamLimpieza, "Conserva desde el primer dígito.", null, "KeepFromFirstNumber");
        Rule("ConservarDesdePrimerCaracteresDeLista", FamLimpieza, "Conserva desde el primero de esos caracteres.",
          new[] { P("Caracteres", CkParamKind.Chars) }, "KeepFromFirstCharacterFromList");
        // ConservarHasta and ConservarHastaInicio differ only in whether the reference text is
        // kept. Both leave the text unchanged when the reference is missing, unlike
        // ConservarDesde, which empties it.
        Rule("ConservarHasta", FamLimpieza, "Conserva hasta el texto, INCLUYÉNDOLO. Si no lo encuentra, no toca nada.",
          new[] { P("Texto", CkParamKind.Text) }, "KeepUntil");
        Rule("ConservarHastaInicio", FamLimpieza, "Conserva hasta el texto, SIN incluirlo. Si no lo encuentra, no toca nada.",
          new[] { P("Texto", CkParamKind.Text) }, "KeepUntilStarts");
        Rule("ConservarHastaSaltoDeLinea", FamLimpieza, "Conserva hasta el primer salto de línea o tabulación.", null,
          "KeepUntilNewline", "KeepTillNewline");
        Rule("ConservarHastaLineaNumero", FamLimpieza, "Conserva las primeras N líneas.",
          new[] { P("Numero", CkParamKind.Number, "1") }, "KeepUntilLineNo");
        Rule("ConservarHastaUltimoNumero", FamLimpieza, "Conserva hasta el último dígito.", null, "KeepUntilLastNumber");
        Rule("ConservarHastaUltimoTexto", FamLimpieza, "Conserva hasta el último carácter de texto.", null, "KeepUntilLastText");
        Rule("ConservarHastaUltimoCaracteresDeLista", FamLimpieza, "Conserva hasta el último de esos caracteres.",
          new[] { P("Caracteres", CkParamKind.Chars) }, "KeepUntilLastCharacterInList");
        Rule("ConservarLineaLike", FamLimpieza, "Conserva la primera línea que coincida con la máscara.",
          new[] { P("TextoLike", CkParamKind.Mask, "Fac*:*") }, "KeepLineLike");
        Rule("ConservarLineasLike", FamLimpieza, "Conserva todas las líneas que coincidan.",
          new[] { P("TextoLike", CkParamKind.Mask) }, "KeepLinesLike");
        Rule("ConservarLineasPrimerasN", FamLimpieza, "Conserva las primeras N líneas.",
          new[] { P("Numero", CkParamKind.Number, "1") }, "KeepLinesFirstN");
        Rule("ConservarPalabrasPrimerasN", FamLimpieza, "Conserva las primeras N palabras.",
          new[] { P("Numero", CkParamKind.Number, "1") }, "KeepPalabrasFirstN");
        Rule("ConservarMascara", FamLimpieza, "Conserva lo que respete la máscara Like.",
          new[] { P("TextoLike", CkParamKind.Mask, "NNNNNN") }, "KeepMask");
        // This rule has two aliases, so either of those names, or its id, resolves to this one
        // definition through Find.
        Rule("ConservarRepetido", FamLimpieza, "Conserva el valor más repetido que cumpla la máscara.",
          new[] { P("TextoLike", CkParamKind.Mask, "N") }, "ConservarMascaraRepetida", "KeepMaskRepeated");
        Rule("ConservarMascaraRegEx", FamLimpieza, "Conserva el primer match del RegEx.",
          new[] { P("TextoRegEx", CkParamKind.Regex, @"\d{6}") }, "KeepMaskRegEx");
        // The Min and Max variants are named after the bound that survives, not after what is
        // deleted. With N = 5, "abcd" is removed by ConservarSiCaracteresMin and "abcdef" by
        // ConservarSiCaracteresMax.
        Rule("ConservarSiCaracteresMin", FamLimpieza, "Si el texto es MÁS CORTO que N, lo borra.",
          new[] { P("Numero", CkParamKind.Number, "5") }, "KeepIfHasLessThanCharacters");
        Rule("ConservarSiCaracteresMax", FamLimpieza, "Si el texto es MÁS LARGO que N, lo borra.",
          new[] { P("Numero", CkParamKind.Number, "5") }, "KeepIfHasMoreThanCharacters");
        Rule("ConservarPalabrasAnterioresA", FamLimpieza, "Conserva N palabras antes de la palabra ancla.",
          new[] { P("Texto", CkParamKind.Text), P("Numero", CkParamKind.Number, "1") }, "KeepWordsPriorTo");
        Rule("ConvertirAFecha", FamLimpieza, "Convierte entre formatos de fecha.",
          new[] { P("Cultura", CkParamKind.Text, "es", "Cultura Windows: es, en-US…"), P("FormatoOrigen", CkParamKind.Text, "dd/MM/yyyy"), P("FormatoSalida", CkParamKind.Text, "yyyy-MM-dd") }, "Convert2Date");
        Rule("Eliminar", FamLimpieza, "Elimina esos caracteres.", new[] { P("Caracteres", CkParamKind.Chars) }, "Discard");
        Rule("EliminarCortesDeLinea", FamLimpieza, "Reemplaza los saltos de línea por un espacio.", null, "DiscardLineBreaks");
        Rule("EliminarCortesDeLineaYGuionesSilabicos", FamLimpieza, "Une palabras cortadas con guion y elimina los saltos.", null, "DiscardLineBreaksAndHyphens");
        Rule("EliminarEspaciosDobles", FamLimpieza, "Colapsa dos o más espacios en uno.", null, "DiscardDobleSpaces");
        Rule("EliminarDesde", FamLimpieza, "Elimina desde que encuentra el texto.", new[] { P("Texto", CkParamKind.Text) }, "DiscardFrom");
        Rule("EliminarHasta", FamLimpieza, "Elimina hasta encontrar el texto.", new[] { P("Texto", CkParamKind.Text) }, "DiscardUntil");
        Rule("EliminarNumeros", FamLimpieza, "Elimina dígitos, punto y coma.", null, "DiscardNumbers");
        Rule("EliminarTexto", FamLimpieza, "Elimina letras y espacios.", null, "DiscardText");
        Rule("EliminarLineasVacias", FamLimpieza, "Elimina líneas vacías.", null, "DiscardBlankLines");
        Rule("EliminarLineasConPocosCaracteres", FamLimpieza, "Elimina líneas más cortas que N.",
          new[] { P("NoChars", CkParamKind.Number, "25") }, "DiscardLinesWithFewChars");
        // The help string is the only documentation of the character mapping. The rule itself has
        // no parameters.
        Rule("ForzarANumeros", FamLimpieza, "O→0, S→5, G→6, H→8, Z→2, ?→7, !→1.", null, "ForceToNumbers");
        Rule("ForzarATexto", FamLimpieza, "0→O, 5→S, 6→G, 8→H.", null, "ForceToText");
        Rule("ForzarA", FamLimpieza, "Corrige una palabra parecida. Porcentajes altos sobre textos largos son lentos.",
          new[] { P("TextoObjetivo", CkParamKind.Text), P("PorcentajeAjuste", CkParamKind.Number, "80") }, "ForceTo");
        Rule("Reemplazar", FamLimpieza, "Reemplaza un texto por otro.",
          new[] { P("Texto", CkParamKind.Text), P("TextoNuevo", CkParamKind.Text) }, "Replace");
        // Trim has no aliases, so only the id "Trim" finds it, in any letter case.
        Rule("Trim", FamLimpieza, "Quita espacios al principio y al final.", null);
        Rule("BorrarTodo", FamLimpieza, "Vacía el texto de trabajo.", null, "CleanStream");
        Rule("TextStreamEstablecer", FamLimpieza, "Fija el texto de trabajo a un valor.",
          new[] { P("Valor", CkParamKind.Text) }, "TextStreamSet");

        // ----------------- Captura NLP -----------------
        Rule("CapturarFecha", FamCaptura, "Captura fechas vía NLP. Es cara: conviene acotar el texto antes.",
          new[] {
            P("sCulture", CkParamKind.Options, "spa", "", Cultures),
            P("sType", CkParamKind.Options, "date", "", new[] { "date", "duration", "daterange", "dateAll", "RegexDate" }),
            P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria),
            P("sFilter", CkParamKind.Options, "", "", Filters),
            P("sFilterParam", CkParamKind.Text)
          }, "CaptureDate");
        Rule("CapturarMails", FamCaptura, "Captura direcciones de correo.",
          new[] { P("sCulture", CkParamKind.Options, "en", "", Cultures), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureMails");
        Rule("CapturarURLs", FamCaptura, "Captura URLs.",
          new[] { P("sCulture", CkParamKind.Options, "en", "", Cultures), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureURLS");
        Rule("CapturarCUITCUILArgentino", FamCaptura, "Captura CUIT/CUIL validando el dígito verificador.",
          new[] { P("sCUITCUILFILTER", CkParamKind.Options, "TODO", "", IdFilter), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureCUITCUILArgentino");
        Rule("CapturarRUTChileno", FamCaptura, "Captura RUT chileno validando el DV.",
          new[] { P("sRUTFILTER", CkParamKind.Options, "TODO", "", IdFilter), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureRUTChileno");
        Rule("CapturarRUTChilenoEscrito", FamCaptura, "Captura RUT chileno escrito en palabras.",
          new[] { P("sRUTFILTER", CkParamKind.Options, "TODO", "", IdFilter), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureRUTChilenoWritten");
        Rule("CapturarRFCMexico", FamCaptura, "Captura RFC mexicano.",
          new[] { P("sRFCFILTER", CkParamKind.Options, "TODO", "", IdFilter), P("sSelectionCriteria", CkParamKind.Options, "First", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "CaptureRFCMexico");
        Rule("CapturarJson", FamCaptura, "Extrae un valor de un JSON.",
          new[] { P("Ruta", CkParamKind.Text, "", "JSONPath") }, "CaptureJson");
        Rule("CapturarHtml", FamCaptura, "Extrae contenido de un HTML.",
          new[] { P("Selector", CkParamKind.Text) }, "CaptureHtml");
        Rule("CapturarHtmlTablaACsv", FamCaptura, "Convierte una tabla HTML a CSV.", null, "CaptureHtmlTableToCsv");

        // ----------------- Candidatos -----------------
        Rule("CandidatosAgregarPorMascaraRegEx", FamCandidatos, "Suma a la lista de candidatos todo lo que matchee el RegEx.",
          new[] { P("TextoRegEx", CkParamKind.Regex) }, "CandidatesAddByMaskRegEx");
        // Any non-empty value switches the separator. The empty default keeps commas.
        Rule("CandidatosListar", FamCandidatos, "Devuelve los candidatos separados por coma, o por pipe si se pasa un parámetro.",
          new[] { P("UsarPipe", CkParamKind.Text, "", "Cualquier valor cambia el separador a |") }, "CandidateGetList");
        Rule("CandidatosLimpiar", FamCandidatos, "Vacía la lista de candidatos.", null, "CandidateClear");
        Rule("CandidatoProponer", FamCandidatos, "Propone el texto actual como candidato.", null, "CandidatePropose");
        // The empty default leaves the minimum-vote parameter unset, which the help text describes
        // as electing without a minimum.
        Rule("CandidatoPromover", FamCandidatos, "Elige el candidato más votado. Vacía la lista. Con parámetro exige un mínimo de votos.",
          new[] { P("OcurrenciasMinimas", CkParamKind.Number, "", "") }, "CandidateElect");

        // ----------------- Campos Dralanex -----------------
        Rule("CampoSetear", FamCampos, "Guarda en un campo. Sin segundo parámetro guarda el texto actual; con él, un valor fijo.",
          new[] { P("NombreCampo", CkParamKind.Field), P("ValorCampo", CkParamKind.Text, "", "Vacío = usa el texto actual") }, "FieldSet", "CampoEstablecer");
        Rule("CampoRecuperar", FamCampos, "Carga el valor de un campo como texto de trabajo.",
          new[] { P("NombreCampo", CkParamKind.Field), P("OrdenPagina", CkParamKind.Number, "", "Vacío = página actual") }, "FieldGet");
        Rule("CampoExtraerDatosConTemplate", FamCampos, "Extrae un campo ejecutando un template.",
          new[] { P("sConfigName", CkParamKind.Text), P("sTemplateName", CkParamKind.Text), P("sFieldName", CkParamKind.Field) }, "FieldExtractDataWithTemplate");
        Rule("CamposSetearDesdeJson", FamCampos, "Setea varios campos desde un JSON.",
          new[] { P("Mapeo", CkParamKind.Multiline) }, "FieldsSetFromJson");
        Rule("CamposSetearDesdeSql", FamCampos, "Setea varios campos desde una consulta SQL.",
          new[] { P("Consulta", CkParamKind.Multiline) }, "FieldsSetfromSql");
        Rule("CamposSetearDesdeXml", FamCampos, "Setea varios campos desde un XML.",
          new[] { P("Mapeo", CkParamKind.Multiline) }, "FieldsSetfromXml");
        Rule("CamposResolverVotos", FamCampos, "Resuelve campos por votación.", null, "FieldsResolveVotes");
        Rule("CamposEvaluarSimilarity", FamCampos, "Compara campos por similaridad.", null, "FieldsEvaluateSimilarity");

        // ----------------- Lógicas y control -----------------
        Rule("Si", FamLogica, "Ejecuta lo que sigue solo si se cumple la condición. Cierra con SiFin.",
          new[] { P("Expresion", CkParamKind.Expression, "TextoReconocido=Valor()", "Operadores: = <> ||contains|| ||!contains|| ||startWith|| ||!startWith||") }, CkRuleFlow.BlockOpen, "If");
        Rule("SiError", FamLogica, "Ejecuta lo que sigue solo si la regla anterior falló.", null, CkRuleFlow.BlockOpen, "IfError");
        Rule("SiFin", FamLogica, "Cierra el bloque Si.", null, CkRuleFlow.BlockClose, "IfEnd");
        // Every Finalizar variant and Cancelar is marked Terminates, whatever the condition in its
        // help text, so the flag means the rule can end processing rather than that it always
        // does.
        Rule("Finalizar", FamLogica, "Termina el procesamiento acá.", null, CkRuleFlow.Terminates, "Finalize");
        Rule("FinalizarSiLargo", FamLogica, "Corta si el largo es exactamente N.",
          new[] { P("Numero", CkParamKind.Number, "11") }, CkRuleFlow.Terminates, "FinalizeIfLength");
        Rule("FinalizarSiLargoEntoncesDevolver", FamLogica, "Corta si el largo es N y devuelve un texto fijo.",
          new[] { P("Numero", CkParamKind.Number), P("TextoDevolver", CkParamKind.Text) }, CkRuleFlow.Terminates, "FinalizeIfLengthThenReturn");
        Rule("FinalizarSiLike", FamLogica, "Corta si el texto coincide con la máscara.",
          new[] { P("TextoLike", CkParamKind.Mask) }, CkRuleFlow.Terminates, "FinalizeIfIsLike");
        Rule("FinalizarSiLikeEntoncesDevolver", FamLogica, "Corta si coincide y devuelve un texto fijo.",
          new[] { P("TextoLike", CkParamKind.Mask), P("TextoDevolver", CkParamKind.Text) }, CkRuleFlow.Terminates, "FinalizeIfIsLikeThenReturn");
        Rule("FinalizarSiNoNulo", FamLogica, "Corta si ya hay un valor.", null, CkRuleFlow.Terminates, "FinalizeIfNotNull", "FinalizeIfIsNotNull");
        Rule("FinalizarSiNulo", FamLogica, "Corta si el texto está vacío.", null, CkRuleFlow.Terminates, "FinalizeIfNull", "FinalizeIfIsNull");
        Rule("FinalizarSiCampoNoNulo", FamLogica, "Corta si el campo ya tiene valor, y lo deja como resultado.",
          new[] { P("DralanexFieldName", CkParamKind.Field) }, CkRuleFlow.Terminates, "FinalizeIfFieldIsNotNull");
        Rule("FinalizarSiCampoValorEs", FamLogica, "Corta si el campo tiene ese valor exacto.",
          new[] { P("DralanexFieldName", CkParamKind.Field), P("DralanexFieldValue", CkParamKind.Text) }, CkRuleFlow.Terminates, "FinalizeIfFieldValueIs");
        Rule("Cancelar", FamLogica, "Detiene todo y deja el campo vacío.", null, CkRuleFlow.Terminates, "Cancel");
        // Bool parameters default to "0", stored as text like every other parameter value.
        Rule("ManejoErrores", FamLogica, "Define qué se detiene ante un error: regla, página, documento, lote.",
          new[] { P("DetenerReglas", CkParamKind.Bool, "0"), P("DetenerPagina", CkParamKind.Bool, "0"), P("DetenerDocumento", CkParamKind.Bool, "0"), P("DetenerLote", CkParamKind.Bool, "0") }, "ErrorHandling");
        Rule("TrackeoErrores", FamLogica, "Registra errores en el log y/o en un campo.",
          new[] { P("EnLog", CkParamKind.Bool, "0"), P("EnCampo", CkParamKind.Field) }, "ErrorTracking");

        // ----------------- Carga de texto -----------------
        Rule("CargarTextoPagina", FamCarga, "Recarga el texto de la página. Sin parámetros vuelve al texto inicial.",
          new[] {
            P("OCRTipo", CkParamKind.Options, "", "", OcrTypes),
            P("OCRIdioma", CkParamKind.Options, "", "", Cultures),
            P("Coordenadas", CkParamKind.Coordinates, "", "Per|1|1|10000|10000"),
            P("FiltrosMejora", CkParamKind.Text, "", "Separados por |")
          }, "CargarTodoTextoReconocido", "LoadTextPage");
        // Each call to Ocr3Params builds new parameter objects, so these five rules (and
        // SetearCapaPDFConNuevoOCR) do not share CkParamDef instances even though they declare the
        // same parameters.
        Rule("CargarTextoPaginaProxima", FamCarga, "Carga el texto de la página siguiente.", Ocr3Params(), "LoadTextNextPage");
        Rule("CargarTextoPaginaProximaSumar", FamCarga, "Suma el texto de la página siguiente al actual.", Ocr3Params(), "LoadTextNextPageAdd");
        Rule("CargarTextoPaginaPrevia", FamCarga, "Carga el texto de la página anterior.", Ocr3Params(), "LoadTextPrevPage");
        Rule("CargarTextoPaginaPreviaSumar", FamCarga, "Suma el texto de la página anterior al actual.", Ocr3Params(), "LoadTextPrevPageAdd");
        Rule("CargarTextoPaginaUltima", FamCarga, "Carga el texto de la última página.", Ocr3Params(), "LoadTextLastPage");
        Rule("CargarTextoDocumentoCompleto", FamCarga, "Fusiona el texto de todas las páginas. Puede limitarse por tokens.",
          new[] {
            P("OCRTipo", CkParamKind.Options, "PDFSmartLayerSorted+OCR", "", OcrTypes),
            P("OCRIdioma", CkParamKind.Options, "spa", "", Cultures),
            P("Coordenadas", CkParamKind.Coordinates),
            P("LimiteTokens", CkParamKind.Number, "", "0 = sin límite")
          }, "LoadTextCompleteDocument");
        // The help text warns that replacing the PDF text layer cannot be undone. The catalog only
        // describes the rule and does not enforce that warning.
        Rule("SetearCapaPDFConNuevoOCR", FamCarga, "Reemplaza la capa de texto del PDF por un OCR propio. No se puede revertir.",
          Ocr3Params(), "PDFSmartLayerSetFromOCR");
        Rule("CargarUrlHtml", FamCarga, "Descarga el HTML de una URL.",
          new[] { P("Url", CkParamKind.Text) }, "LoadUrlHtml");

        // ----------------- Localización -----------------
        Rule("LocalizarPalabra", FamLocalizar,
          "Busca una palabra en la página y devuelve el objeto más cercano en la dirección indicada.",
          LocParams(), "LocateWord", "LocalizarPalabraEnArea", "LocateWordInArea", "LocalizarPalabraEnPagina", "LocateWordInPage");
        Rule("LocalizarLinea", FamLocalizar,
          "Busca una línea que coincida y devuelve el objeto más cercano.",
          LocParams(), "LocateLine", "LocalizarLineaLikeEnPagina", "LocateLineLikeInPage", "LocalizarLineaLikeEnArea", "LocateLineLikeInArea");
        // This rule builds its own list instead of using LocParams, because it inserts the extra
        // FiltroLinea mask between the search text and the direction.
        Rule("LocalizarPalabraEnLinea", FamLocalizar,
          "Busca una palabra dentro de una línea que cumpla un segundo filtro.",
          new[] {
            P("TextoABuscar", CkParamKind.Mask, "", "Admite %%textStream%%"),
            P("FiltroLinea", CkParamKind.Mask),
            P("Direccion", CkParamKind.Options, "R", "", Directions),
            P("TipoObjeto", CkParamKind.Options, "Word", "", ObjTypes),
            P("Area", CkParamKind.Coordinates),
            P("OCRTipo", CkParamKind.Options, "", "", OcrTypes),
            P("OCRIdioma", CkParamKind.Options, "", "", Cultures)
          }, "LocateWordInLine", "LocalizarPalabraEnLineaEnPagina", "LocateLineWordLikeInPage");
        Rule("AreaAjustarZona", FamLocalizar, "Reubica la zona de extracción con offsets de coordenadas.",
          new[] { P("CoordenadasOrigen", CkParamKind.Coordinates), P("CoordenadasEnDoc", CkParamKind.Coordinates) }, "AreaRelocate");
        Rule("AreaAjustarZonaConPalabras", FamLocalizar, "Reubica la zona usando palabras de referencia.",
          new[] { P("CoordenadasOrigen", CkParamKind.Coordinates), P("CoordenadasEnDoc", CkParamKind.Coordinates) }, "AreaRelocateWithWords");
        Rule("AreaAjustarZonaConTemplate", FamLocalizar, "Reencuadra la zona comparando con un template de referencia.",
          new[] { P("BatchTemplate", CkParamKind.Text), P("ConfigTemplate", CkParamKind.Text), P("NombreTemplate", CkParamKind.Text) }, "AreaRelocateWithTemplate");
        Rule("PaginaCropear", FamLocalizar, "Recorta la página.", new[] { P("Area", CkParamKind.Coordinates) }, "PageCrop");
        Rule("CodigoBarraLeer", FamLocalizar, "Lee códigos de barras de la zona.", null, "BarcodeRead");
        Rule("OmrLeer", FamLocalizar, "Lee marcas OMR.", null, "OmrRead");

        // ----------------- Ejecuciones -----------------
        Rule("EjecutarReconocimientoDeTemplate", FamEjecucion, "Ejecuta los templates de un set de configuración.",
          new[] { P("NombreSetConfiguracion", CkParamKind.Text) }, "ExecuteRecognitionTemplate");
        Rule("EjecutarReconocimientoDeTemplates", FamEjecucion, "Ejecuta los templates de una etapa.",
          new[] { P("EtapaDeReconocimiento", CkParamKind.Options, "OnPublish", "", Stages), P("ListaExclusionConfiguraciones", CkParamKind.Text, "", "Separadas por |") }, "ExecuteRecognitionTemplates");
        Rule("EjecutarScripting", FamEjecucion, "Ejecuta el scripting del campo con el texto actual.",
          new[] { P("Parametros", CkParamKind.Text) }, "ExecuteScripting");
        Rule("RestApiEjecutar", FamEjecucion, "Llama a un servicio REST.",
          new[] { P("Url", CkParamKind.Text), P("Metodo", CkParamKind.Text), P("Body", CkParamKind.Multiline) }, "RestApiExecute");
        // Like Trim, this rule has no parameters and no aliases, so only its exact id (ignoring
        // case) resolves to it.
        Rule("BatchNavigate", FamEjecucion, "Navega dentro del lote.", null);

        // ----------------- Datos y documentos -----------------
        Rule("SelectFromList", FamDatos, "Busca el texto en una lista traída por SQL, con matcheo exacto o por similaridad.",
          new[] {
            P("TipoConexion", CkParamKind.Text), P("CadenaConexion", CkParamKind.Text), P("SQL", CkParamKind.Multiline, "", "Las comas van como |"),
            P("NivelConfianza", CkParamKind.Number, "70"),
            P("sSelectionCriteria", CkParamKind.Options, "First", "", new[] { "First", "All", "MostConfident", "ConfidentList" }),
            P("sFilter", CkParamKind.Options, "", "", Filters)
          });

        // ----------------- IA y servicios -----------------
        Rule("OpenAIPrompt", FamIA, "Manda el texto a OpenAI. Usá [TextStream] en el prompt para insertarlo.",
          new[] {
            P("Prompt", CkParamKind.Multiline, "", "Usá [TextStream] para insertar el texto actual"),
            P("Modelo", CkParamKind.Text, "gpt-4o"), P("Temperatura", CkParamKind.Decimal, "0"), P("MaxTokens", CkParamKind.Number, "360"),
            P("TopP", CkParamKind.Decimal, "1"), P("FrequencyPenalty", CkParamKind.Decimal, "0"), P("PresencePenalty", CkParamKind.Decimal, "0")
          }, "AzureOpenAIPrompt");
        // Four Textract variants share one definition and one parameter block through aliases, so
        // the editor cannot tell them apart by metadata.
        Rule("AmazonTextract", FamIA, "OCR con Amazon Textract.", TextractParams(),
          "AmazonTextractTables", "AmazonTextractForms", "AmazonTextractTablesForms", "AmazonTextractSignatures");
        Rule("AmazonComprehendSentiment", FamIA, "Detecta el sentimiento del texto.",
          new[] { P("Idioma", CkParamKind.Text, "es"), P("SecFile", CkParamKind.Text) });
        // The key-phrases name is an alias here, so it opens the entity-detection definition with
        // a default selection of Detail.
        Rule("AmazonComprehendDetectEntities", FamIA, "Detecta entidades.",
          new[] { P("Idioma", CkParamKind.Text, "es"), P("SecFile", CkParamKind.Text), P("sSelectionCriteria", CkParamKind.Options, "Detail", "", SelCriteria), P("sFilter", CkParamKind.Options, "", "", Filters), P("sFilterParam", CkParamKind.Text) }, "AmazonComprehendDetectKeyPhrases");
        Rule("AmazonComprehendClassify", FamIA, "Clasifica el texto con un endpoint entrenado.",
          new[] { P("EndpointARN", CkParamKind.Text), P("SecFile", CkParamKind.Text), P("NivelMatch", CkParamKind.Number, "90"), P("FiltroResultado", CkParamKind.Options, "First", "", SelCriteria) });
        Rule("AmazonBedrockConverse", FamIA, "Conversa con un modelo de Bedrock.",
          new[] {
            P("Prompt", CkParamKind.Multiline, "", "Admite [TextStream]"),
            P("ModelId", CkParamKind.Text), P("PaginasExtra", CkParamKind.Text), P("MaxTokens", CkParamKind.Number, "10000"),
            P("Temperatura", CkParamKind.Decimal), P("TopP", CkParamKind.Decimal), P("SecFile", CkParamKind.Text)
          });
        Rule("GoogleAiPrompt", FamIA, "Manda el texto a Google AI.",
          new[] { P("Prompt", CkParamKind.Multiline), P("ModelId", CkParamKind.Text) });
        // The spreadsheet and document rules below are filed under FamDatos even though they sit
        // after the AI section, so Families lists that family once.
        Rule("ExcelDocGetCell", FamDatos, "Lee una celda de un Excel.",
          new[] { P("Archivo", CkParamKind.Text), P("Hoja", CkParamKind.Text), P("Celda", CkParamKind.Text) });
        Rule("ExcelDocSetCell", FamDatos, "Escribe una celda de un Excel.",
          new[] { P("Archivo", CkParamKind.Text), P("Hoja", CkParamKind.Text), P("Celda", CkParamKind.Text), P("Valor", CkParamKind.Text) });
        Rule("WordDocReplaceContentWithFields", FamDatos, "Reemplaza marcadores de un Word con valores de campos.",
          new[] { P("Plantilla", CkParamKind.Text), P("Salida", CkParamKind.Text) });
        Rule("DocumentoCrearDesdeHtml", FamDatos, "Crea un documento a partir de HTML.",
          new[] { P("Html", CkParamKind.Multiline) }, "DocumentCreateFromHtml");
        Rule("MetaWhatsappSendMessage", FamDatos, "Envía un mensaje de WhatsApp.",
          new[] { P("Destino", CkParamKind.Text), P("Mensaje", CkParamKind.Multiline), P("SecFile", CkParamKind.Text) });
    }

    // -------------------- Bloques de parámetros repetidos --------------------
    static CkParamDef[] LocParams() => new[]
    {
        P("TextoABuscar", CkParamKind.Mask, "", "Admite %%textStream%%"),
        P("Direccion", CkParamKind.Options, "R", "R derecha · L izquierda · U arriba · D abajo · Coordinates devuelve la zona", Directions),
        P("TipoObjeto", CkParamKind.Options, "Word", "", ObjTypes),
        P("Area", CkParamKind.Coordinates),
        P("OCRTipo", CkParamKind.Options, "", "", OcrTypes),
        P("OCRIdioma", CkParamKind.Options, "", "", Cultures)
    };

    /// <summary>
    /// Shared by the page-navigation rules and SetearCapaPDFConNuevoOCR. It returns a fresh array
    /// on each call, so editing one rule's parameter objects cannot affect another rule.
    /// </summary>
    static CkParamDef[] Ocr3Params() => new[]
    {
        P("OCRTipo", CkParamKind.Options, "PDFSmartLayerSorted+OCR", "", OcrTypes),
        P("OCRIdioma", CkParamKind.Options, "spa", "", Cultures),
        P("Coordenadas", CkParamKind.Coordinates, "", "Per|1|1|10000|10000")
    };

    /// <summary>
    /// Unlike Ocr3Params, this block has no OCR type choice, and its coordinates have no default
    /// hint.
    /// </summary>
    static CkParamDef[] TextractParams() => new[]
    {
        P("OCRIdioma", CkParamKind.Options, "spa", "", Cultures),
        P("Coordenadas", CkParamKind.Coordinates),
        P("FiltrosMejora", CkParamKind.Text, "", "Separados por |")
    };

    // ---------------------------------------------------------------------
    static CkParamDef P(string name, CkParamKind kind = CkParamKind.Text, string defaultValue = "", string help = "", string[]? options = null)
        => new CkParamDef(name, kind, defaultValue, help, options, true);

    /// <summary>
    /// Short form used by most seeded rules. Positional arguments after the parameter array become
    /// aliases, so Rule(id, fam, help, null, "X") registers "X" as an alias. The parameters it
    /// receives come from the P helper, which builds every one with the same trailing true flag
    /// and, unless told otherwise, as text with empty default and help.
    /// </summary>
    static void Rule(string id, string family, string help, CkParamDef[]? p = null, params string[] aliases)
        => Add(new CkRuleDef(id, family, help, p, aliases, CkRuleFlow.Normal));
    /// <summary>
    /// Chosen whenever a CkRuleFlow value follows the parameter array, because that argument cannot
    /// bind to the string aliases of the first overload. This overload is how BlockOpen, BlockClose
    /// and Terminates rules are declared.
    /// </summary>
    static void Rule(string id, string family, string help, CkParamDef[]? p, CkRuleFlow flow, params string[] aliases)
        => Add(new CkRuleDef(id, family, help, p, aliases, flow));
}
