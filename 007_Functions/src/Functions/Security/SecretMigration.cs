using System.Collections.Generic;
using System.Linq;

namespace Functions.Security;

/// <summary>
/// Entrada del informe de la migración de secretos.
/// </summary>
public sealed record MigrationEntry(
    string   Folder,    // carpeta de origen
    string   SecFile,   // fichero de origen .sec
    string   Field,     // nombre del campo - nunca el valor
    MigrationOutcome Outcome,
    string   Detail);

/// <summary>
/// Informe de la pasada de migración.
/// </summary>
public sealed class MigrationReport
{
    /// <summary>Entradas de la pasada, en el orden en que se añadieron</summary>
    public IReadOnlyList<MigrationEntry> Entries => _entries;
    private readonly List<MigrationEntry> _entries = [];
    /// <summary>Solo si <em>el propio motor</em> falla - no la migración de los ficheros</summary>
    public string?  FatalError { get; set; }

    /// <summary>Indica si la pasada fue sólo de informe.</summary>
    public bool IsDryRun { get; init; }

    public MigrationScope Scope { get; init; }

    /// <summary>Identificador de la llave vigente</summary>
    public string? TargetKeyId { get; internal set; }

    /// <summary>Identificador de la llave anterior</summary>
    public string? PreviousKeyId { get; internal set; }

    /// <summary>
    /// Entries are never removed or reordered, so the order is the order of Add calls.
    /// </summary>
    internal void Add(MigrationEntry e) => _entries.Add(e);

    public int Total                  => _entries.Count;
    public int Migrated               => Count(MigrationOutcome.Migrated);
    public int MigratedSuspect        => Count(MigrationOutcome.MigratedSuspect);
    public int MigratedFromPlaintext  => Count(MigrationOutcome.MigratedFromPlaintext);
    public int Rekeyed                => Count(MigrationOutcome.Rekeyed);
    public int Orphaned               => Count(MigrationOutcome.Orphaned);
    public int AlreadyCurrent         => Count(MigrationOutcome.AlreadyCurrent);
    public int Deferred               => Count(MigrationOutcome.Deferred);
    public int Failed                 => Count(MigrationOutcome.Failed);

    /// <summary>
    /// Suspect counts only MigratedSuspect entries, so IsClean and the summary read that one
    /// outcome under this name.
    /// </summary>
    public int Suspect                => MigratedSuspect;

    /// <summary>
    /// A run is clean only when no entry is Failed, MigratedSuspect, Deferred or Orphaned and the
    /// engine set no fatal error; Migrated, MigratedFromPlaintext, Rekeyed and AlreadyCurrent never
    /// make it unclean. An empty report with no FatalError counts as clean.
    /// </summary>
    public bool IsClean               => Failed == 0 && Suspect == 0 && Deferred == 0
                                      && Orphaned == 0 && FatalError is null;

    /// <summary>
    /// Each counter walks every entry, so reading all of them or calling ToString scans the list
    /// once per outcome.
    /// </summary>
    private int Count(MigrationOutcome o) => _entries.Count(e => e.Outcome == o);

    /// <summary>
    /// The summary omits Total, FatalError and the key ids; a fatal engine error does not show in
    /// this line.
    /// </summary>
    public override string ToString() =>
        $"migrados={Migrated} desdePlano={MigratedFromPlaintext} reCifrados={Rekeyed} " +
        $"yaAlDia={AlreadyCurrent} sospechosos={Suspect} huérfanos={Orphaned} " +
        $"diferidos={Deferred} fallidos={Failed}";
}
