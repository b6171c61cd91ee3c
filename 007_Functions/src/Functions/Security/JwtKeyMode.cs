namespace Functions.Security;

/// <summary>Modo de claves del archivo JWT.</summary>
public enum JwtKeyMode
{
    /// <summary>Clave derivada de la Master Key.</summary>
    MasterKeyDerived = 0,

    /// <summary>Clave derivada de una frase de paso.</summary>
    Passphrase = 2
}
