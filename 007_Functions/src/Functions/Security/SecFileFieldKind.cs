namespace Functions.Security;

/// <summary>
/// Control con el que se edita un campo.
/// </summary>
public enum SecFileFieldKind
{
    /// <summary>Inferir el control a partir de la propiedad.</summary>
    Auto = 0,

    /// <summary>Texto libre corto (una línea).</summary>
    Text,

    /// <summary>Secreto enmascarado.</summary>
    Password,

    /// <summary>Combo de opciones cerradas.</summary>
    Combo,

    /// <summary>Booleano.</summary>
    Checkbox,

    /// <summary>Entero.</summary>
    Number,

    /// <summary>Lista de cabeceras <c>Name: Value</c>.</summary>
    Headers
}
