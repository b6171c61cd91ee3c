using MelnoRo.Localizations;

namespace Functions.Security;

/// <summary>
/// Adaptador para la lista de cabeceras del modelo de APIs. La pantalla genérica
/// pinta una grilla con dos columnas, así que se traducen cabecera ⇒ valor.
/// </summary>
public sealed class SecFileApiHeadersAdapter : ISecFileListAdapter
{
	public string KeyHeader => "Header";
	public string ValueHeader => "Valor";
	/// <summary>Los valores de las cabeceras se tratan como secretos.</summary>
	public bool ValueIsSecret => true;

	/// <summary>
	/// Rows skip null headers and headers with an empty key, and a missing decrypted value shows as
	/// an empty string, so the grid never holds a null.
	/// </summary>
	public IList<KeyValuePair<string, string>> Read(object model)
	{
		// The cast throws if the adapter is attached to a model that is not a SecFileAPI.
		var secFileAPI = (SecFileAPI)model;
		var rows = new List<KeyValuePair<string, string>>();
		if (secFileAPI.headers == null)
			return rows;

		foreach (var header in secFileAPI.headers)
		{
			if (header == null || string.IsNullOrEmpty(header.key))
				continue;
			rows.Add(new KeyValuePair<string, string>(header.key, secFileAPI.HeaderDecrypted(header.key) ?? ""));
		}
		return rows;
	}

	/// <summary>
	/// Replaces the whole header list. Rows whose key is blank or whitespace are dropped, and
	/// duplicate keys are kept as separate entries.
	/// </summary>
	public void Write(object model, IList<KeyValuePair<string, string>> items)
	{
		var secFileAPI = (SecFileAPI)model;
		var headers = new List<SecFileAPI.headersBase>(items.Count);
		foreach (var item in items)
		{
			if (string.IsNullOrWhiteSpace(item.Key))
				continue;
			headers.Add(new SecFileAPI.headersBase { key = item.Key, value = item.Value });
		}
		secFileAPI.headers = headers;
	}
}
