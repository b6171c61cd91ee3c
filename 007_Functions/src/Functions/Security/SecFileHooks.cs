namespace Functions.Security;

/// <summary>
/// Puntos de contacto del módulo con el host: log, estado de protección, migración,
/// invalidación del caché, ruta raíz y permiso para revelar secretos. Se cablean una
/// vez, al arranque.
/// </summary>
public static class SecFileHooks
{
	/// <summary>Log del módulo. Cablearlo al registrador del proyecto.</summary>
	public static Action<int, string> Log { get; set; } = (_, _) => { };

	/// <summary>Si el archivo necesita migrarse.</summary>
	public static Func<string, bool> NeedsMigration { get; set; } = _ => false;

	/// <summary>Si el archivo está protegido.</summary>
	public static Func<string, bool> IsProtected { get; set; } = _ => false;

	/// <summary>Invalida el caché del archivo tras escribirlo.</summary>
	public static Action<string> InvalidateCache { get; set; } = _ => { };

	/// <summary>Ruta raíz de los SecFiles.</summary>
	public static Func<string> ResolveRootPath { get; set; } = () => "";

	/// <summary>Si el operador puede ver los secretos enmascarados en claro.</summary>
	public static Func<bool> CanRevealSecrets { get; set; } = () => false;

	/// <summary>
	/// Evalúa <see cref="CanRevealSecrets"/>; si falla, se registra y se asume que no.
	/// </summary>
	public static bool CanReveal()
	{
		// A failing permission check must never reveal secrets, so any exception counts as "no".
		try
		{
			return CanRevealSecrets();
		}
		catch (Exception ex)
		{
			Log(1, "CanRevealSecrets falló, se asume que no: " + ex.Message);
			return false;
		}
	}

	/// <summary>Cablea el ABM de SecFiles.</summary>
	public static Action? Bootstrapper { get; set; }

	public static void RunBootstrapper()
	{
		try
		{
			// Without a bootstrapper this does nothing, and a failure while wiring is only logged,
			// never rethrown.
			Bootstrapper?.Invoke();
		}
		catch (Exception ex)
		{
			Log(1, "Fallo cableando el ABM de SecFiles: " + ex.Message);
		}
	}
}
