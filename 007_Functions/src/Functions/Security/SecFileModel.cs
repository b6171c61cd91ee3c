namespace Functions.Security;

/// <summary>Clase criptográfica de una clave del .sec.</summary>
public enum SecFileKeyClass
{
    /// <summary>
    /// Explicit numeric values; keep them stable if stored in the file.
    /// </summary>
    Machine = 0,
    Shared = 1
}

/// <summary>Modo de obtención de la clave.</summary>
public enum SecFileKeyMode
{
    MasterKeyDerived = 0,
    Passphrase = 1
}
