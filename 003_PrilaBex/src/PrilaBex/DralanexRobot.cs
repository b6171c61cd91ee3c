/*
 * Runs a hosted background worker that waits 30 seconds, cleans working directories once, then
 * repeatedly processes worksets until the host's stopping token fires. ExecuteAsync starts two
 * companion loops on a token linked to the host's: one drains a file-system API job queue every
 * second, the other cleans directories and config serialization hourly. Each loop uses its own
 * ThUserCredentials and backs off five minutes while IsAvailable fails. The main loop also syncs
 * configuration, checks its own private memory against a configured limit and, under a Windows
 * service, restarts the service through PowerShell. On exit it waits up to about 60 seconds for
 * the API loop.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using DraviVo;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace PrilaBex;

/// <summary>
/// Hosted worker whose ExecuteAsync drives the main loop and owns the linked token shared by the
/// API and clean-up loops.
/// </summary>
public class DralanexRobot(
	ILoggerFactory loggerFactory) : BackgroundService
{
	public ILogger Logger { get; } = loggerFactory.CreateLogger<DralanexRobot>();

	protected override async Task ExecuteAsync(CancellationToken stoppingToken)
	{
		string Version = "";
		string pRootPath = "";
		bool memLimitWarned = false;

		try
		{
			// Reads the file version of the running assembly; any failure replaces it with fixed
			// text so the start log line is still written.
			string exePath = System.Reflection.Assembly.GetExecutingAssembly().Location;
			var info = System.Diagnostics.FileVersionInfo.GetVersionInfo(exePath);
			Version = info.FileVersion;
		}
		catch
		{
			Version = "Error retrieving versionNo";
		}

		Logger.LogInformation("DralanexRobot is starting.");
		Functions.ckConfig.TrackLog("PrilaBex", 1, $"DralanexRobot has started. Version {Version}");
		stoppingToken.Register(OnRobotStopping);

		// Uses the host token, so a stop during this startup wait throws out of ExecuteAsync
		// before the companion loops start.
		await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
		ThUserCredentials UC_Global = new();

		string paRootPath = "";
		// Passing true here is the one-time startup clean; the hourly loop passes false, and the
		// path it fills feeds AppStartup.
		UC_Global.WorksetCleanDirs(true, ref paRootPath);
		Functions.ckConfig.AppStartup(paRootPath);

		//---------------------------------------------------------------

		using var internalToken = CancellationTokenSource.CreateLinkedTokenSource(stoppingToken);
		// Both loops start at once but each waits its own 30 seconds first; cancelling
		// internalToken stops them together with this loop.
		Task apiTask = taskProcessAPIs(internalToken.Token);
		Task cleanDirsTask = taskCleanDirs(internalToken.Token);

		// Inner loop process all the time until stop request cancel the job.
		while (!internalToken.IsCancellationRequested)
		{
			// Every failure is caught inside the loop, so one bad cycle only delays the next by
			// one or two seconds.
			try {
				// Wait till the database is available
				if (!UC_Global.IsAvailable(ref pRootPath)) {
					// retry after 5 minutes if db is not available
					await Task.Delay(TimeSpan.FromSeconds(300), internalToken.Token); 
					// Going back through the while condition lets a stop request end the loop
					// after the back-off.
					continue; 
				}

				//  Check if recently processed
				if (Functions.ckWorksetProcess.WorksetProcessingCheck("%%DralanexConfigSync%%", 600, ref pRootPath))
				{
					//  process DralanexConfigSync
					if (!DraviVo.ThImgOps.ThGdip.DralanexConfigSyncronize(ref pRootPath, false, null)) {
						Functions.ckConfig.TrackLog("PrilaBex", 1, $"ConfigUpdate failed: {pRootPath}");	
					}
					// update the process control: wait 10 minutes	
					Functions.ckWorksetProcess.WorksetProcessingAdd("%%DralanexConfigSync%%");
				}

				// refresh the local config for this cycle
				ThDralanexConfig localConfig = new();
				string configPath = "";
				// A failed refresh is only logged; the cycle still runs with a default
				// ThDralanexConfig and its limits.
				if (!DraviVo.ThImgOps.ThGdip.DralanexConfigGet(ref localConfig, ref configPath, ref pRootPath, true)) {
					Functions.ckConfig.TrackLog("PrilaBex", 1, $"ConfigRefresh failed: {pRootPath}");
				}

				// Local copies — constant within this cycle
				long memLimit = localConfig.ServiceHealthMemRestart;
				int restartInterval = localConfig.ServiceRestartInterval;

				if (!UC_Global.WorksetProcessAll(ref pRootPath)) {
					Logger.LogInformation($"DralanexRobot Err:{pRootPath}");
					// Fall through — do NOT continue, so MonPerf below runs every cycle
				} else {
					Logger.LogInformation("DralanexRobot working");
				}

				// Cheap monitoring: our own private memory.
				System.Diagnostics.Process myProcess = System.Diagnostics.Process.GetCurrentProcess();
				long memUsed = myProcess.PrivateMemorySize64;
				if (Functions.ckConfig.GetLogLevel() >= 5) Functions.ckConfig.TrackLog("PrilaBex", 5, $"MonPerf Memory: {memUsed} MemLimit: {memLimit}");

				// With memLimit 500000000 and memUsed 600000000 the restart path runs; with
				// memLimit 0 it never does.
				if ((memLimit != 0) && (memUsed > memLimit))
				{
					// RestartService kills the process - pointless and
					// destructive when NOT running as a Windows service (e.g.
					// under the debugger). It only acts under
					// WindowsServiceHelpers.IsWindowsService(); elsewhere it
					// logs once and keeps working.
					if (!Microsoft.Extensions.Hosting.WindowsServices.WindowsServiceHelpers.IsWindowsService())
					{
						// memLimitWarned is local to this ExecuteAsync run, so outside a service
						// the warning is logged once per run, not once per cycle.
						if (!memLimitWarned) {
							memLimitWarned = true;
							Functions.ckConfig.TrackLog("PrilaBex", 1,
								$"MemLimit superado ({memUsed} > {memLimit}) pero el proceso NO corre como servicio de Windows: no se reinicia y el robot SIGUE procesando. Bajo el depurador esto es normal. Subir ServiceHealthMemRestart si molesta.");
						}
					}
					else
					{
						// RestartService blocks this thread for about 15 seconds while the restart
						// is expected to end the process.
						RestartService("DralanexServiceHealth");
						// The above process will kill our process.
						internalToken.Cancel();
						break;
					}
				}

				// CancellationToken.None keeps this pause from throwing on stop; the while
				// condition then sees cancellation within a second.
				await Task.Delay(TimeSpan.FromSeconds(1), CancellationToken.None);
			}
			catch (OperationCanceledException e)
			{
				// Reached mainly when the five-minute availability back-off is cut short by a stop
				// request.
				Functions.ckConfig.TrackLog("PrilaBex", 5, $"MainPoolingCancelEx: {e.Message}");
				await Task.Delay(TimeSpan.FromSeconds(1), CancellationToken.None);
			}
			catch (Exception e)
			{
				Functions.ckConfig.TrackLog("PrilaBex", 1, $"MainPoolingWorkErr: {e.Message}");
				await Task.Delay(TimeSpan.FromSeconds(2), CancellationToken.None);
			}
		}

		// Let the API job finish its current cycle before shutting down
		try
		{
			DateTime drainStart = DateTime.Now;
			// Polls every 5 seconds and stops waiting after 60, so shutdown is delayed by roughly
			// 65 seconds at most; IsCanceled is checked as well because the API loop's delays use
			// the cancelled token.
			while (!apiTask.IsCompleted && !apiTask.IsCanceled)
			{
				if ((DateTime.Now - drainStart).TotalSeconds > 60)
				{
					Functions.ckConfig.TrackLog("PrilaBex", 1, "ApiJob drain timeout - proceeding with shutdown");
					break;
				}
				Functions.ckConfig.TrackLog("PrilaBex", 1, "ApiJob waiting to finish cycle...");
				await Task.Delay(TimeSpan.FromSeconds(5), CancellationToken.None);
			}
		}
		catch (Exception ex)
		{
			Functions.ckConfig.TrackLog("PrilaBex", 1, $"Drain error: {ex.Message}");
		}

		Functions.ckConfig.TrackLog("PrilaBex", 1, $"DralanexRobot has stopped.");
		Logger.LogInformation($"DralanexRobot has stopped.");
	}

	/// <summary>
	/// Loop that processes queued API jobs from a folder every second until the linked token is
	/// cancelled.
	/// </summary>
	protected async Task taskProcessAPIs(CancellationToken stoppingToken)
	{
		stoppingToken.Register(OnApiStopping);
		Functions.ckConfig.TrackLog("PrilaBex", 3, "DralanexAPI has started");

		await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
		ThUserCredentials UC_API = new();

		while (!stoppingToken.IsCancellationRequested)
		{
			try
			{
				// 2. Wait till the database is available
				string pRootPath = "";
				if (!UC_API.IsAvailable(ref pRootPath)) {
					await Task.Delay(TimeSpan.FromSeconds(300), stoppingToken);
					continue;
				}

				//  process APIs
				string locationDBxFS_Workset = Functions.ckConfig.RootPathGet() + "JobsAPIQueue" + System.IO.Path.DirectorySeparatorChar;
				UC_API.WorksetProcessAsyncFileSystem("[JobAPI]", 1000, ref pRootPath, locationDBxFS_Workset, true);

				await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken);
			}
			catch (OperationCanceledException e)
			{
				Functions.ckConfig.TrackLog("PrilaBex", 5, $"ApiPoolingWorkCancelEx: {e.Message}");		            
				await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken);
			}
			catch (Exception e)
			{
				Functions.ckConfig.TrackLog("PrilaBex", 5, $"ApiPoolingApiWorkErr: {e.Message}");
				await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken);
			}
		}
		Functions.ckConfig.TrackLog("PrilaBex", 3, $"DralanexAPI has stopped.");
	}

	/// <summary>
	/// Clean-up loop; the one-hour delay comes before the work, so the first clean runs about an
	/// hour and 30 seconds after start.
	/// </summary>
	protected async Task taskCleanDirs(CancellationToken stoppingToken)
	{
		stoppingToken.Register(OnCleanDirsStopping);

		await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
		ThUserCredentials UC_API = new();

		while (!stoppingToken.IsCancellationRequested)
		{
			try
			{
				// Run this job only once in a hour of time
				await Task.Delay(TimeSpan.FromHours(1), stoppingToken);
				Functions.ckConfig.TrackLog("CleanDirJob", 5, "Dralanex is cleaning temp directories...");

				// clean working dirs: when it returns we wait for one hour to the next clean up
				string pRootPath = "";
				string locationS_Workset = Functions.ckConfig.RootPathGet();
				// false selects the routine clean, unlike the startup call in ExecuteAsync.
				UC_API.WorksetCleanDirs(false, ref pRootPath);

				// Call the maintenance routine, passing 30 days
				Functions.ckConfig.ConfigFileSerializationMaintenance(true, true, 30);
			}
			catch (OperationCanceledException e)
			{
				Functions.ckConfig.TrackLog("PrilaBex", 5, $"CleanPoolingCancelEx: {e.Message}");		            
				await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken);
			}
			catch (Exception e)
			{
				Functions.ckConfig.TrackLog("CleanDirJob", 5, $"CleanPoolingErr:{e.Message}");
				await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken);
			}
		}
	}

	/// <summary>
	/// Starts ExecuteAsync without awaiting it, so a caller outside the host can run the worker;
	/// the method returns at once.
	/// </summary>
	public async Task TestService(CancellationToken stoppingToken)
	{
	    _ = ExecuteAsync(stoppingToken);
	}

	/// <summary>
	/// Launches a hidden PowerShell Restart-Service -Force for this process's own service, then
	/// sleeps 15 seconds so the restart can stop the process before control returns; errors are
	/// only logged.
	/// </summary>
	public void RestartService(string RestartMotive)
	{
		try 
		{
			string serviceName = GetOwnServiceName();
			Functions.ckConfig.TrackLog(
				"PrilaBex", 1,
				$"ServiceRestart: requested restart of service: {serviceName} reason: {RestartMotive}");

			DateTime start = DateTime.Now;

			// Single quotes are doubled because the name sits inside a PowerShell single-quoted
			// string, so a'b becomes a''b.
			string quotedServiceName = serviceName?.Replace("'", "''");
			var psi = new System.Diagnostics.ProcessStartInfo {
				FileName = "powershell",
				Arguments = $"-command \"Restart-Service '{quotedServiceName}' -Force\"",
				UseShellExecute = true,
				WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden,
				CreateNoWindow = true
			};
			var process = new System.Diagnostics.Process { StartInfo = psi };
			process.Start();

			// Logs and sleeps 5 seconds per pass, giving three passes before 15 seconds elapse.
			while ((DateTime.Now - start).TotalSeconds < 15)
			{
				Functions.ckConfig.TrackLog("PrilaBex", 3, "ServiceRestart: waiting shutdown...");
				Thread.Sleep(5000);
			}
		}
		catch (Exception e)
		{
			Functions.ckConfig.TrackLog(
				"PrilaBex", 5,
				$"ServiceRestart: {e.Message}");
		}
	}

	/// <summary>
	/// Resolves this process's own Windows service name via WMI
	/// (Name FROM Win32_Service WHERE ProcessId = own pid).
	/// Falls back to "PrilaBex". Never throws.
	/// </summary>
	private string GetOwnServiceName()
	{
		try
		{
			int pid = System.Diagnostics.Process.GetCurrentProcess().Id;
			using var s = new System.Management.ManagementObjectSearcher(
				$"SELECT Name FROM Win32_Service WHERE ProcessId = {pid}");
			// Returns the Name of the first service matching this process id.
			foreach (System.Management.ManagementBaseObject mo in s.Get())
			{
				return mo["Name"]?.ToString();
			}
		}
		catch (Exception ex)
		{
			Functions.ckConfig.TrackLog(
				"PrilaBex", 1,
				$"GetOwnServiceName failed: {ex.Message}");
		}
		// Used when no service matches, as when not running as a service, or when the WMI query
		// fails.
		return "PrilaBex";
	}

	/// <summary>
	/// These callbacks registered on the tokens only log that the matching loop is stopping.
	/// </summary>
	private void OnRobotStopping()
	{
		Logger.LogInformation("DralanexRobot is stopping.");
	}

	private void OnApiStopping()
	{
		Logger.LogInformation("DralanexAPI is stopping.");
	}

	private void OnCleanDirsStopping()
	{
		Logger.LogInformation("DralanexAPI is stopping.");
	}
}
