namespace Functions.Security;

/// <summary>
/// Adapter que mapea una lista-serie a un modal genérico de edición.
/// </summary>
public interface ISecFileListAdapter
{
    /// <summary>Encabezado de la columna de la clave/índice, ej. "Hash/ID".</summary>
    string KeyHeader { get; }

    /// <summary>Encabezado de la columna del valor, ej. "Nivel de Certidumbre".</summary>
    string ValueHeader { get; }

    /// <summary>True cuando el valor es un secreto.</summary>
    bool ValueIsSecret { get; }

    /// <summary>Extrae los pares (clave, valor) del modelo abierto en el editor.</summary>
    IList<KeyValuePair<string, string>> Read(object model);

    /// <summary>Escribe de vuelta los pares del editor al modelo.</summary>
    void Write(object model, IList<KeyValuePair<string, string>> items);
}
