using App.ConcurrencyDemo;

namespace Functions.Security;

/// <summary>
/// Cablea los hooks de SecFiles hacia el host y registra el catálogo del ABM.
/// Al cargarse el módulo se deja como <see cref="SecFileHooks.Bootstrapper"/>.
/// </summary>
public static class SecFilesBootstrap
{
	private const string Ctx = "SecFiles/ABM";
	private static readonly object _lock = new();
	private static bool _wired;

	/// <summary>Registra <see cref="EnsureWired"/> como bootstrapper al cargar el módulo.</summary>
	[System.Runtime.CompilerServices.ModuleInitializer]
	internal static void Initialize()
	{
		// Runs when the module loads, so the hooks can be wired lazily through RunBootstrapper
		// without the host naming this class.
		SecFileHooks.Bootstrapper = EnsureWired;
	}

	/// <summary>Cablea los hooks hacia el host y registra el catálogo. Idempotente.</summary>
	public static void EnsureWired()
	{
		lock (_lock)
		{
			if (_wired)
				return;
			// Set before wiring, so if a step throws, later calls do not retry the wiring.
			_wired = true;

			SecFileHooks.Log = (level, message) =>
			{
				try
				{
					// Levels 0–1 go to the exception log, 2–3 to warnings, and the rest to info.
					// Logging errors are swallowed so a log call never throws.
					if (level <= 1) SecurityLog.LogException(Ctx, null, message);
					else if (level <= 3) SecurityLog.LogWarn(Ctx, message);
					else SecurityLog.LogInfo(Ctx, message);
				}
				catch { }
			};

			SecFileHooks.IsProtected = path =>
			{
				// If the check throws, the file is treated as not protected, and likewise as not
				// needing migration below.
				try { return Secrets.IsProtected(path); }
				catch { return false; }
			};

			SecFileHooks.NeedsMigration = path =>
			{
				try { return Secrets.NeedsMigration(path); }
				catch { return false; }
			};

			SecFileHooks.InvalidateCache = path =>
			{
				try { ckConfig.ConfigFileSerializationInvalidate(path); }
				catch (Exception ex) { SecurityLog.LogWarn(Ctx, "No se pudo invalidar el caché de '" + path + "': " + ex.Message); }
			};

			SecFileHooks.ResolveRootPath = () =>
			{
				try { return SecFileFunctions.RootPath; }
				catch { return ""; }
			};

			// Runs after the hooks are wired, so registration can already log through them.
			SecFileCatalogRegistration.RegisterAll();

			// Solo evalúa: sin clave maestra el ABM abre igual.
			try { Secrets.EnsureAvailable(null); }
			catch (Exception ex)
			{
				// A missing master key is logged but does not stop startup. Protected values will
				// then show as unreadable.
				SecurityLog.LogException(Ctx, ex, "La clave maestra no está disponible. El ABM abre igual, pero los valores protegidos van a aparecer como ilegibles.");
			}

			SecurityLog.LogInfo(Ctx, "ABM de SecFiles inicializado. RootPath = " + SecFileHooks.ResolveRootPath());
		}
	}
}
