namespace Functions.Security;

/// <summary>Origen de los secretos.</summary>
public enum SecretOrigin
{
    /// <summary>Secretos cifrados en CBC.</summary>
    SecFileCbc,

    /// <summary>Secretos Thuban cifrados en ECB.</summary>
    ThubanEcb,

    /// <summary>Secretos de workset cifrados en ECB.</summary>
    WorksetEcb,

    /// <summary>Password de usuario interno.</summary>
    InternalUserPassword,

    /// <summary>Licencias de aplicación.</summary>
    License
}
