namespace Functions.Security;

/// <summary>Severidad del resultado de un test del .sec.</summary>
public enum SecFileTestSeverity
{
    /// <summary>
    /// Skipped is numbered last, so the numeric order is not a severity order.
    /// </summary>
    Ok = 0,
    Warning = 1,
    Error = 2,
    Skipped = 3
}
