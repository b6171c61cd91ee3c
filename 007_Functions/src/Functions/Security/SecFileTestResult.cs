using MelnoRo.Localizations;

namespace Functions.Security;

public sealed class SecFileTestStep
{
	public string Name { get; init; } = "";
	public SecFileTestSeverity Severity { get; init; }
	public string Message { get; init; } = "";
	public TimeSpan Elapsed { get; init; }

	/// <summary>
	/// For example "[Warning] Conexión (1234 ms) texto", with the time rounded to whole
	/// milliseconds.
	/// </summary>
	public override string ToString() => $"[{Severity}] {Name} ({Elapsed.TotalMilliseconds:F0} ms) {Message}";
}

/// <summary>
/// Salida de una prueba de conexión: resultado, resumen, pasos y tiempo.
/// <see cref="NotSupported"/> cubre el caso de una prueba que no se puede correr.
/// </summary>
public sealed class SecFileTestResult
{
	public bool Success { get; init; }
	public string Summary { get; init; } = "";
	public IReadOnlyList<SecFileTestStep> Steps { get; init; } = Array.Empty<SecFileTestStep>();
	public TimeSpan Elapsed { get; init; }
	public string DiagnosticId { get; init; } = "";

	/// <summary>
	/// Elapsed stays zero, and the reason appears both as the summary and as the message of the
	/// single warning step.
	/// </summary>
	public static SecFileTestResult NotSupported(string reason) => new()
	{
		Success = false,
		Summary = reason,
		DiagnosticId = "",
		Steps = new[]
		{
			new SecFileTestStep { Name = ckLocalizations.SecFiles_Test_NotAvailable, Severity = SecFileTestSeverity.Warning, Message = reason }
		}
	};
}

/// <summary>
/// Entrada uniforme de cualquier prueba de conexión: ruta raíz, tiempo por paso,
/// progreso y log. El cliente HTTP es compartido por el proceso.
/// </summary>
public sealed class SecFileTestContext
{
	public string RootPath { get; init; } = "";
	/// <summary>
	/// Steps get 20 s each, while the shared client gives up on a whole request after 30 s.
	/// </summary>
	public TimeSpan StepTimeout { get; init; } = TimeSpan.FromSeconds(20);
	public bool ForceFreshToken { get; init; } = true;
	public IProgress<SecFileTestStep> Progress { get; init; }
	public Action<int, string> Log { get; init; }
	/// <summary>
	/// Every context that does not supply its own client shares one, which is created on first use.
	/// </summary>
	public System.Net.Http.HttpClient Http { get; init; } = SharedHttp.Value;

	private static readonly Lazy<System.Net.Http.HttpClient> SharedHttp = new(() =>
	{
		var client = new System.Net.Http.HttpClient(new System.Net.Http.HttpClientHandler
		{
			AllowAutoRedirect = true,
			UseDefaultCredentials = false,
			UseProxy = true
		})
		{
			Timeout = TimeSpan.FromSeconds(30)
		};
		return client;
	});

	public static SecFileTestContext Default(string rootPath, Action<int, string> log = null) => new()
	{
		RootPath = rootPath ?? "",
		Log = log
	};
}
