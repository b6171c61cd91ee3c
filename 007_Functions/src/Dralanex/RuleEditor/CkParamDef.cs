namespace Dralanex.RuleEditor
{
    /// <summary>One named parameter of a rule, with its value kind, default and options.</summary>
    public class CkParamDef
    {
        public string      Name;
        public CkParamKind Kind;
        public string      Default = "";
        public string      Hint    = "";
        public string[]    Options;
        /// <summary>
        /// Parameters are optional unless a caller passes false.
        /// </summary>
        public bool        Optional = true;

        public CkParamDef(string name, CkParamKind kind = CkParamKind.Text, string def = "",
                          string hint = "", string[] options = null, bool optional = true)
        {
            // Options stays null when none are given, unlike Default and Hint which start empty;
            // readers must allow for null.
            Name = name; Kind = kind; Default = def; Hint = hint; Options = options; Optional = optional;
        }
    }
}
