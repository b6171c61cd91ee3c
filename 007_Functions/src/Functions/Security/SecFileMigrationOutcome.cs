namespace Functions.Security;

/// <summary>
/// Ámbito de una migración.
/// </summary>
public enum MigrationScope
{
    /// <summary>Migra solo las claves.</summary>
    SoloClaves = 1,

    /// <summary>Migración completa.</summary>
    Completa = 0
}

/// <summary>
/// Resultado de la migración de una clave en un cofre.
/// </summary>
public enum MigrationOutcome
{
    /// <summary>Ya estaba al día: se dejó intacta.</summary>
    AlreadyCurrent = 0,

    /// <summary>Migrada.</summary>
    Migrated,

    /// <summary>Migrada, pero el resultado es sospechoso; revisar.</summary>
    MigratedSuspect,

    /// <summary>Migrada desde secretos en claro.</summary>
    MigratedFromPlaintext,

    /// <summary>Rehecha con una clave nueva.</summary>
    Rekeyed,

    /// <summary>Huérfana.</summary>
    Orphaned,

    /// <summary>Aplazada para otra pasada.</summary>
    Deferred,

    /// <summary>Error de procesado.</summary>
    Failed
}
