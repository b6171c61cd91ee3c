namespace prireVia.Api.V1;

/// <summary>
/// Estados de <c>jobStatus</c> en la Job Table.
/// </summary>
/// <remarks>
/// <code>
/// queued → processing → { completed | failed }
/// </code>
/// </remarks>
public static class JobStates
{
    /// <summary>
    /// These strings are the stored jobStatus values; they are lowercase and must match exactly.
    /// </summary>
    public const string Queued = "queued";
    public const string Processing = "processing";
    public const string Completed = "completed";
    /// <summary>
    /// Completed and Failed are final states with no transition out of them.
    /// </summary>
    public const string Failed = "failed";
}
