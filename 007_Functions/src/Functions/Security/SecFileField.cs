using System.Reflection;

namespace Functions.Security;

/// <summary>
/// Declaración de un campo editable de un SecFile: propiedad, etiqueta, grupo,
/// orden y cómo se presenta en el ABM.
/// </summary>
public sealed class SecFileFieldSpec
{
	public required string Property { get; init; }
	public string Label { get; init; }
	public bool Secret { get; init; }
	public bool Required { get; init; }
	public bool Multiline { get; init; }
	public bool ReadOnly { get; init; }
	public string Help { get; init; }
	public string Choices { get; init; }
	public int MinLength { get; init; }
	public SecFileFieldKind Kind { get; init; }
	public string DecryptedProperty { get; init; }
	public ISecFileListAdapter ListAdapter { get; init; }
	/// <summary>
	/// Fields with no declared group fall into "General". Order defaults to 100, so fields given a
	/// lower value come before undeclared ones.
	/// </summary>
	public string Group { get; init; } = "General";
	public int Order { get; init; } = 100;
}

/// <summary>Declara por atributo una propiedad como campo del ABM de SecFiles.</summary>
[AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
public sealed class SecFileFieldAttribute : Attribute
{
	public string Label { get; set; }
	public bool Secret { get; set; }
	public bool Required { get; set; }
	public bool Multiline { get; set; }
	public bool ReadOnly { get; set; }
	public string Help { get; set; }
	public string Choices { get; set; }
	public int MinLength { get; set; }
	public SecFileFieldKind Kind { get; set; }
	public string DecryptedProperty { get; set; }
	public string Group { get; set; } = "General";
	public int Order { get; set; } = 100;

	/// <summary>
	/// Copies every declared setting into a spec bound to the property name. The list adapter is
	/// never set here, so only specs built directly can carry one.
	/// </summary>
	internal SecFileFieldSpec ToSpec(string property) => new()
	{
		Property = property,
		Label = Label,
		Group = Group,
		Order = Order,
		Secret = Secret,
		Required = Required,
		Multiline = Multiline,
		ReadOnly = ReadOnly,
		Help = Help,
		Choices = Choices,
		MinLength = MinLength,
		Kind = Kind,
		DecryptedProperty = DecryptedProperty
	};
}

/// <summary>
/// Un campo del modelo ya resuelto: la propiedad cifrada, su par en claro si lo hay
/// y la declaración que lo describe.
/// </summary>
public sealed class SecFileField
{
	public required SecFileFieldSpec Spec { get; init; }
	public required PropertyInfo Plain { get; init; }
	public PropertyInfo Decrypted { get; init; }

	public string Name => Plain.Name;

	/// <summary>
	/// A blank or whitespace label falls back to the property name.
	/// </summary>
	public string Label => !string.IsNullOrWhiteSpace(Spec.Label) ? Spec.Label : Plain.Name;

	public bool IsSecret => Spec.Secret;

	/// <summary>
	/// El tipo de control declarado o, si no se declaró, el que se deduce de las
	/// opciones, el tipo de la propiedad y si es secreto.
	/// </summary>
	public SecFileFieldKind EffectiveKind
	{
		get
		{
			// A declared kind always wins. The checks below run in priority order, so a bool with
			// Choices becomes a Combo, and a multiline secret stays Text instead of Password.
			if (Spec.Kind != default)
				return Spec.Kind;
			var type = Nullable.GetUnderlyingType(Plain.PropertyType) ?? Plain.PropertyType;
			if (!string.IsNullOrEmpty(Spec.Choices))
				return SecFileFieldKind.Combo;
			if (type == typeof(bool))
				return SecFileFieldKind.Checkbox;
			if (type == typeof(int) || type == typeof(long))
				return SecFileFieldKind.Number;
			if (Spec.Secret && !Spec.Multiline)
				return SecFileFieldKind.Password;
			return SecFileFieldKind.Text;
		}
	}

	/// <summary>Lee el valor en claro; si no hay par en claro, el de la propiedad.</summary>
	public bool TryReadPlain(object model, out string value, out string error)
	{
		error = null;
		value = "";
		// The plain-text pair is preferred. Without one, the stored value of the property is shown
		// as is.
		var prop = Decrypted ?? Plain;
		try
		{
			value = Convert.ToString(prop.GetValue(model)) ?? "";
			return true;
		}
		catch (TargetInvocationException ex)
		{
			// Reflection wraps getter failures in TargetInvocationException, so the inner message
			// is the useful one to report.
			error = ex.InnerException?.Message ?? ex.Message;
			return false;
		}
		catch (Exception ex)
		{
			error = ex.Message;
			return false;
		}
	}

	/// <summary>Lee el valor tal como está guardado, sin descifrar.</summary>
	public string ReadRaw(object model)
	{
		try
		{
			return Convert.ToString(Plain.GetValue(model)) ?? "";
		}
		catch
		{
			// Any failure reads as an empty string, so the caller cannot tell an unreadable value
			// from an empty one.
			return "";
		}
	}

	/// <summary>Escribe el valor convirtiéndolo al tipo de la propiedad.</summary>
	public void WritePlain(object model, string value)
	{
		if (!Plain.CanWrite)
			throw new InvalidOperationException(Plain.DeclaringType?.Name + "." + Plain.Name + " no tiene setter.");

		object converted = value;
		var type = Nullable.GetUnderlyingType(Plain.PropertyType) ?? Plain.PropertyType;
		if (type != typeof(string))
		{
			// Blank input on a value type writes its default, for example 0 or false. On other
			// non-string types it writes null. Parse failures are not caught, so malformed input
			// throws to the caller.
			if (string.IsNullOrWhiteSpace(value))
				converted = type.IsValueType ? Activator.CreateInstance(type) : null;
			else if (type == typeof(bool))
				converted = bool.Parse(value);
			else if (type == typeof(int))
				converted = int.Parse(value);
			else if (type == typeof(long))
				converted = long.Parse(value);
			else if (type.IsEnum)
				converted = Enum.Parse(type, value, true);
			else
				converted = Convert.ChangeType(value, type);
		}
		Plain.SetValue(model, converted);
	}

	/// <summary>
	/// Opciones del combo: separadas por <c>|</c>, cada una <c>valor=texto</c> o solo
	/// <c>valor</c>.
	/// </summary>
	public IReadOnlyList<(string, string)> ChoiceList()
	{
		if (string.IsNullOrEmpty(Spec.Choices))
			return Array.Empty<(string, string)>();
		// "a=Uno|b||c" yields (a, Uno), (b, b), (c, c). Empty entries are dropped, and only the
		// first '=' splits, so "k=x=y" yields (k, x=y).
		return Spec.Choices.Split('|', StringSplitOptions.RemoveEmptyEntries)
			.Select(ParseChoice)
			.ToList();
	}

	private static (string, string) ParseChoice(string choice)
	{
		var separator = choice.IndexOf('=');
		if (separator >= 0)
			return (choice.Substring(0, separator), choice.Substring(separator + 1));
		return (choice, choice);
	}
}
