using System.Collections.Generic;

namespace Dralanex.RuleEditor
{
    /// <summary>Editor kind of a rule parameter (CkParamDef.Kind): picks the editor in ParamEditorDialog.</summary>
    public enum CkParamKind
    {
        Text, Chars, Options, Number, Decimal, Bool, Mask, Regex, Field, Multiline, Expression, Coordinates
    }

    /// <summary>How a rule moves the pipeline: plain step, opens or closes a block, or ends the run.</summary>
    public enum CkRuleFlow
    {
        Normal, BlockOpen, BlockClose, Terminates
    }

    /// <summary>Result of one step of a trace run. Err is the host's name for Error.</summary>
    public enum CkStepStatus
    {
        NotExecuted, Executed, Disabled, Error, Err = Error, Halted, Finalized
    }

    /// <summary>Host callback that runs the rules on the sample text and returns one trace step per rule.</summary>
    public delegate IList<CkTraceStep> CkTraceRunner(IList<string> rules, string sampleText);
}
