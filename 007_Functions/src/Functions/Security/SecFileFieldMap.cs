using System.Reflection;

namespace Functions.Security;

/// <summary>
/// Mapa de los campos editables de un modelo de SecFile: cada propiedad, su par en
/// claro, y los campos agrupados y ordenados para el ABM.
/// </summary>
public sealed class SecFileFieldMap
{
	/// <summary>
	/// The cache is filled under _lock and never cleared. Maps built by From are not cached.
	/// </summary>
	private static readonly Dictionary<Type, SecFileFieldMap> _attributeCache = new();
	private static readonly object _lock = new();

	public Type ModelType { get; }
	public IReadOnlyList<SecFileField> Fields { get; }
	public IReadOnlyList<(string Group, IReadOnlyList<SecFileField> Fields)> Groups { get; }

	private SecFileFieldMap(Type modelType, List<SecFileField> fields)
	{
		ModelType = modelType;
		Fields = fields;
		// Groups keep the order in which each group is first met among the fields. Within a group,
		// fields sort by Order, then by label in the current culture.
		Groups = fields
			.GroupBy(f => f.Spec.Group)
			.Select(g => (g.Key, (IReadOnlyList<SecFileField>)g
				.OrderBy(f => f.Spec.Order)
				.ThenBy(f => f.Label, StringComparer.CurrentCulture)
				.ToList()))
			.ToList();
	}

	/// <summary>
	/// Construye el mapa desde la declaración. Lanza si la declaración apunta a
	/// una propiedad que no existe: es un error del catálogo, que no debe quedar en
	/// runtime.
	/// </summary>
	public static SecFileFieldMap From(Type modelType, IEnumerable<SecFileFieldSpec> specs)
	{
		var props = modelType.GetProperties(BindingFlags.Instance | BindingFlags.Public);
		var fields = new List<SecFileField>();
		foreach (var spec in specs)
		{
			// Property names must match exactly, case included. A missing name throws here so a
			// bad catalog fails when the map is built.
			var plain = props.FirstOrDefault(p => string.Equals(p.Name, spec.Property, StringComparison.Ordinal))
				?? throw new InvalidOperationException(
					$"{modelType.Name} no tiene la propiedad '{spec.Property}' declarada en el catálogo de SecFiles.");
			fields.Add(new SecFileField { Spec = spec, Plain = plain, Decrypted = TryFindDecrypted(props, plain, spec) });
		}
		return new SecFileFieldMap(modelType, fields);
	}

	/// <summary>
	/// Deriva el mapa por atributos: las propiedades sin <see cref="SecFileFieldAttribute"/>
	/// quedan afuera. Se cachea por tipo; la declaración de una clase no cambia en runtime.
	/// </summary>
	public static SecFileFieldMap For(Type modelType)
	{
		lock (_lock)
		{
			if (_attributeCache.TryGetValue(modelType, out var cached))
				return cached;

			var props = modelType.GetProperties(BindingFlags.Instance | BindingFlags.Public);
			var fields = new List<SecFileField>();
			foreach (var prop in props)
			{
				// Only properties carrying the attribute become fields. Their order follows what
				// GetProperties returns.
				var attr = prop.GetCustomAttribute<SecFileFieldAttribute>();
				if (attr == null)
					continue;
				var spec = attr.ToSpec(prop.Name);
				fields.Add(new SecFileField { Spec = spec, Plain = prop, Decrypted = TryFindDecrypted(props, prop, spec) });
			}
			var result = new SecFileFieldMap(modelType, fields);
			_attributeCache[modelType] = result;
			return result;
		}
	}

	/// <summary>Mapa del modelo, derivado por tipo de runtime. Atajo de <see cref="For(Type)"/>.</summary>
	public static SecFileFieldMap For(object model) => For(model.GetType());

	/// <summary>
	/// Con <c>DecryptedProperty</c> explícito, el par se toma de la declaración y
	/// lanza si no existe. Sin él, se busca la convención <c>&lt;nombre&gt;Decrypted</c>
	/// sin distinguir mayúsculas.
	/// </summary>
	private static PropertyInfo TryFindDecrypted(PropertyInfo[] props, PropertyInfo plain, SecFileFieldSpec spec)
	{
		PropertyInfo found = null;
		if (!string.IsNullOrEmpty(spec.DecryptedProperty))
		{
			found = props.FirstOrDefault(p => string.Equals(p.Name, spec.DecryptedProperty, StringComparison.Ordinal))
				?? throw new InvalidOperationException(
					$"{plain.DeclaringType?.Name} no tiene la propiedad '{spec.DecryptedProperty}' " +
					$"declarada como valor en claro de '{plain.Name}'.");
		}
		else
		{
			var expected = plain.Name + "Decrypted";
			found = props.FirstOrDefault(p => string.Equals(p.Name, expected, StringComparison.OrdinalIgnoreCase));
		}
		// A match that cannot be read is treated as having no pair, even when it was declared
		// explicitly.
		return found != null && found.CanRead ? found : null;
	}
}
