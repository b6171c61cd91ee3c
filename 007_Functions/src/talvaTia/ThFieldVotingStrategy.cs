namespace talvaTia;

/// <summary>
/// Politica de votacion de campos.
/// </summary>
public enum ThFieldVotingStrategy
{
    /// <summary>
    /// No explicit values, so reordering members changes their numbers.
    /// </summary>
    WeightedConsensus,
    HighestConfidence,
    MajorityVote
}

/// <summary>
/// Resultado de la votacion de un campo.
/// </summary>
public enum ThFieldVoteStatus
{
    /// <summary>
    /// NoProposals is separate from BelowThreshold: nothing was proposed, versus proposals that
    /// fell short.
    /// </summary>
    NoProposals,
    Accepted,
    BelowThreshold
}

/// <summary>
/// Politica de comparacion de valores durante el voto.
/// </summary>
public enum ThFieldValueMatch
{
    /// <summary>
    /// Ordered from loosest to strictest comparison.
    /// </summary>
    TrimCaseInsensitive,
    Trim,
    Exact
}
