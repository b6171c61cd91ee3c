using System.Collections.Generic;
using System.Linq;

namespace talvaTia
{
    #region Configuration and data

    /// <summary>
    /// Configures how the voting engine resolves a final value from multiple proposals for a
    /// field, including thresholds for accepting the winning value.
    /// </summary>
    [System.Serializable]
    public class ThFieldVotingOptions
    {
        /// <summary>
        /// Decision strategy used to pick the winner.
        /// </summary>
        public ThFieldVotingStrategy Strategy { get; set; }

        /// <summary>
        /// How values are compared when grouping proposals.
        /// </summary>
        public ThFieldValueMatch ValueMatch { get; set; }

        /// <summary>
        /// Minimum share (0-100) of total weight the winner must hold to be accepted as consensus.
        /// </summary>
        public decimal MinConsensusShare { get; set; } = 0M;

        /// <summary>
        /// Minimum confidence (0-100) the winning value must have to be accepted.
        /// </summary>
        public decimal MinConfidenceThreshold { get; set; } = 70M;

        /// <summary>
        /// Minimum margin of the winner over the runner-up (in the strategy score space).
        /// </summary>
        public decimal MinMarginOverRunnerUp { get; set; } = 0M;

        /// <summary>
        /// When true, success-rate is folded into confidence before voting.
        /// </summary>
        public bool CombineSuccessAndAccuracy { get; set; } = true;

        /// <summary>
        /// When true, the winning value is set automatically once accepted.
        /// </summary>
        public bool AutoSetOnAccept { get; set; } = true;

        /// <summary>
        /// Prefix used when auto-setting the accepted value.
        /// </summary>
        public string SetSourcePrefix { get; set; } = "VOTE";

        /// <summary>
        /// When true, proposals are removed after resolution.
        /// </summary>
        public bool ClearProposalsAfterResolve { get; set; } = false;
    }

    /// <summary>
    /// A single proposed value for a field from one source.
    /// </summary>
    [System.Serializable]
    public class ThFieldProposal
    {
        /// <summary>
        /// Field name this proposal is for.
        /// </summary>
        public string FieldName { get; set; } = "";

        /// <summary>
        /// Page on which the field exists (1-based).
        /// </summary>
        public int FieldPage { get; set; } = 1;

        /// <summary>
        /// Proposed value of the field.
        /// </summary>
        public string ProposedValue { get; set; } = "";

        /// <summary>
        /// Source name of the proposing source.
        /// </summary>
        public string Source { get; set; } = "";

        /// <summary>
        /// Confidence the source reported for this proposal (0-100).
        /// </summary>
        public decimal Confidence { get; set; }

        /// <summary>
        /// Success rate (0-100) for this proposal.
        /// </summary>
        public decimal Success { get; set; }

        /// <summary>
        /// Optional bounding box in source space in the form "X,Y,Width,Height".
        /// </summary>
        public string SourceCoordinates { get; set; } = "";

        /// <summary>
        /// Timestamp when this proposal was received.
        /// </summary>
        public System.DateTime ProposedAtUtc { get; set; } = System.DateTime.UtcNow;

        /// <summary>
        /// Returns a readable representation of this proposal.
        /// </summary>
        public override string ToString()
        {
            // Uses the format "0.#", so at most one decimal is shown and a trailing ".0" is
            // dropped. For example, 87.25 prints as "87.3" and 90 prints as "90". The percent sign
            // is a literal character and does not scale the value. A confidence of 0.87 therefore
            // prints as "0.9%", not "87%", so callers must store both values already on the 0-100
            // scale. Source and ProposedValue are inserted as they stand. A null Source or value
            // shows as an empty text, and a value containing a quote shows without escaping. The
            // output is meant for logs and display only. Do not parse it back, because the quoting
            // gives no safe way to recover the original value.
            return $"{Source}: '{ProposedValue}' (acc {Confidence:0.#}%, succ {Success:0.#}%)";
        }
    }

    /// <summary>
    /// Result of resolving the proposals for a single field.
    /// </summary>
    [System.Serializable]
    public class ThFieldVoteResult
    {
        /// <summary>
        /// Field name this result belongs to.
        /// </summary>
        public string FieldName { get; set; } = "";

        /// <summary>
        /// Page the field belongs to (1-based).
        /// </summary>
        public int FieldPage { get; set; } = 1;

        /// <summary>
        /// Outcome status of this resolution.
        /// </summary>
        public ThFieldVoteStatus Status { get; set; }

        /// <summary>
        /// The winning proposed value, or empty when unresolved.
        /// </summary>
        public string WinningValue { get; set; } = "";

        /// <summary>
        /// Confidence of the winning value (0-100).
        /// </summary>
        public decimal Confidence { get; set; } = 0M;

        /// <summary>
        /// Share (0-100) of the total weight the winning value received.
        /// </summary>
        public decimal ConsensusShare { get; set; } = 0M;

        /// <summary>
        /// Margin of the winning value over the runner-up in the strategy score space.
        /// </summary>
        public decimal MarginOverRunnerUp { get; set; } = 0M;

        /// <summary>
        /// Distinct source names that proposed the winning value.
        /// </summary>
        public List<string> Contributors { get; set; } = new List<string>();

        /// <summary>
        /// Bounding box for the winning proposal in the form "X,Y,Width,Height" (or empty).
        /// </summary>
        public string SourceCoordinates { get; set; } = "";

        /// <summary>
        /// True when the winning value met the thresholds.
        /// </summary>
        public bool Accepted { get; set; } = false;

        /// <summary>
        /// True when the field value was set.
        /// </summary>
        public bool ValueWasSet { get; set; } = false;

        /// <summary>
        /// Total number of proposals considered for this field.
        /// </summary>
        public int TotalProposals { get; set; } = 0;

        /// <summary>
        /// Number of distinct proposed values considered.
        /// </summary>
        public int DistinctValues { get; set; } = 0;

        /// <summary>
        /// Returns a readable summary of the resolution outcome.
        /// </summary>
        public override string ToString()
        {
            // The "0.#" format shows Confidence and ConsensusShare rounded to one decimal. For
            // example, a share of 66.666 prints as "66.7%", while the stored value keeps full
            // precision. Any acceptance check must compare the stored decimals rather than this
            // text. Contributors are joined with "+", so two sources "A" and "B" print as "by
            // A+B". An empty list prints as "by " with nothing after it, which happens when no
            // value won. A source name that itself contains "+" makes the list ambiguous to read.
            // FieldPage follows the "#" and is 1-based, so the first page prints as "#1". Status
            // prints through the enum's own name. Renaming an enum member therefore changes this
            // text, and anything that matches on the logged line has to change with it.
            return $"[{FieldName}#{FieldPage}] {Status}: '{WinningValue}' conf {Confidence:0.#}% share {ConsensusShare:0.#}% by {string.Join("+", Contributors)}";
        }
    }

    #endregion
}
