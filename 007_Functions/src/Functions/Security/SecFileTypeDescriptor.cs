using DraviVo;
using System.Linq;
using Formatting = Newtonsoft.Json.Formatting;

namespace Functions.Security
{
	/// <summary>
	/// Describes ONE generic/metadata JSON file type: typed object, on-disk folder, field map, load/save.
	///
	/// 'TypeKey'    = stable id of the type
	/// 'Create'     = new empty object of the type
	/// 'Load'       = typed object from the on-disk JSON file
	/// 'Save'       = write a typed object back to the on-disk file
	/// 'List'       = file name(s) in the type's folder
	/// 'PathOf'     = full on-disk path of one file name
	/// </summary>
	public sealed class SecFileTypeDescriptor
	{
		/// <summary>
		/// Matched case-insensitively by ByKey and Register.
		/// </summary>
		public required string TypeKey { get; init; }
		public required string DisplayName { get; init; }
		public required System.Type ModelType { get; init; }
		public required string Folder { get; init; }

		/// <summary>Builds the masked-field map once. If 'Fields' is non-empty it is used; otherwise the map
		/// is derived from the model type.</summary>
		public SecFileFieldMap FieldMap => _map ?? (_map = Fields.Count > 0
			? SecFileFieldMap.From(ModelType, Fields)
			: SecFileFieldMap.For(ModelType));

		public required System.Func<object> Create { get; init; }
		public required System.Func<string, object> Load { get; init; }
		public required System.Func<object, string, (bool ok, string fileName)> Save { get; init; }
		/// <summary>Masked-field list. Empty = derived from the model type.</summary>
		public System.Collections.Generic.IReadOnlyList<SecFileFieldSpec> Fields { get; init; } = System.Array.Empty<SecFileFieldSpec>();
		private SecFileFieldMap _map;
		public required System.Func<System.Collections.Generic.List<string>> List { get; init; }
		public required System.Func<string, string> PathOf { get; init; }
	}

	/// <summary>
	/// Registry of file type descriptors; each TypeKey appears at most once, compared ignoring
	/// case.
	/// </summary>
	public static class SecFileCatalog
	{
		static readonly System.Collections.Generic.List<SecFileTypeDescriptor> _types = new();
		static readonly object _lock = new object();

		public static System.Collections.Generic.IReadOnlyList<SecFileTypeDescriptor> Types
		{
			// Returns a copy so callers can enumerate without holding the lock while Register or
			// Clear run.
			get { lock (_lock) return _types.ToArray(); }
		}

		public static SecFileTypeDescriptor ByKey(string typeKey) =>
			Types.FirstOrDefault(d => string.Equals(d.TypeKey, typeKey, System.StringComparison.OrdinalIgnoreCase));

		public static SecFileTypeDescriptor ByModel(object model)
		{
			// First registered descriptor whose model type accepts the object wins, so a base type
			// registered earlier hides its subtypes.
			return Types.FirstOrDefault(d => d.ModelType.IsInstanceOfType(model));
		}

		public static void Register(SecFileTypeDescriptor d)
		{
			lock (_lock)
			{
				// replace a previous registration of the same typeKey
				_types.RemoveAll(p => string.Equals(p.TypeKey, d.TypeKey, System.StringComparison.OrdinalIgnoreCase));
				_types.Add(d);
			}
		}

		public static void Clear()
		{
			lock (_lock) _types.Clear();
		}
	}
}
