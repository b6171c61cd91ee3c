/*
 * Holds one rule's definition, with its id, aliases, family, description, ordered parameters, flow
 * kind and deprecated flag.
 */
using System.Collections.Generic;

namespace Dralanex.RuleEditor
{
    /// <summary>
    /// A single rule's definition: identity, display description, and an ordered list of parameters.
    /// </summary>
    public class CkRuleDef
    {
        public string             Id;
        public string[]           Aliases;        // extra lookup keys
        public string             Family;
        public string             Description = "";
        public List<CkParamDef>   Params      = new List<CkParamDef>();
        public CkRuleFlow         Flow;
        public bool               Deprecated;

        public CkRuleDef(string id, string family, string description, CkParamDef[] pars = null,
                         string[] aliases = null, CkRuleFlow flow = CkRuleFlow.Normal)
        {
            Id = id; Family = family; Description = description;
            // Aliases is never null; a null argument becomes an empty array.
            Aliases = aliases ?? new string[0];
            // Parameters are appended to the list the field already holds, in the given order;
            // null leaves it empty.
            if (pars != null) Params.AddRange(pars);
            Flow = flow;
        }

        /// <summary>
        /// Lists and debug views show the rule by its Id alone.
        /// </summary>
        public override string ToString() { return Id; }
    }
}
