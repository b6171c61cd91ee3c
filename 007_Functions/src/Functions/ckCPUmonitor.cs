/*
 * Throttles work by CPU load. A background loop samples total processor time into shared static
 * fields, and threadRequest blocks its caller while the latest sample exceeds CPULimit. Start
 * launches the loop lazily, or threadRequest does when state is IDLE. The loop runs until bClose
 * is set, then zeroes the reading and returns state to IDLE so that a later call can restart it.
 */
using Newtonsoft.Json;

namespace Functions {

	public static class ckCPUmonitor
	{
		public static System.Collections.Generic.List<ckThreadRequest> listOfThreadRequest = new System.Collections.Generic.List<Functions.ckThreadRequest>();
		public static string state = "IDLE";

		public static float CPUUssage;
		public static System.DateTime CPUTimeStamp;
		public static bool bClose = false;
		public static int intervalSec = 2000;
		public static int CPULimit = 50;

		public static bool Start(int interval)
		{
			if (state == "IDLE")
			{
				state = "STARTING";
				System.Threading.Tasks.Task.Run(() => Loop(2));
			}
			return true;
		}

		private static bool Loop(int interval)
		{
			System.Diagnostics.PerformanceCounter cpuCounter = new System.Diagnostics.PerformanceCounter("Processor", "% Processor Time", "_Total");
			while (!bClose)
			{
				state = "RUNNING";
				// A newly created counter's first NextValue reads 0, so the first pass never
				// counts as over the limit.
				CPUUssage = cpuCounter.NextValue();
				CPUTimeStamp = System.DateTime.Now;
				if (CPUUssage > CPULimit)
				{
					System.Threading.ThreadPool.GetMaxThreads(out int maxWt, out int maxCp);
					// Busy worker threads are maximum minus available; for example, 1000 max with
					// 990 available logs 10/1000.
					System.Threading.ThreadPool.GetAvailableThreads(out int availWt, out _); int CurrentBP = maxWt - availWt; // net48: no ThreadPool.ThreadCount
					string Msg = "PendingRequest: " + listOfThreadRequest.Count.ToString() + " task holded for hight CPU (" + CPUUssage.ToString() + ") CurrentTaskThread: " + CurrentBP.ToString() + "/" + maxWt.ToString();
					DraviVo.ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "CPUMonitor", 5, 5, Msg);
					System.Threading.Thread.Sleep(2000);
				}
				// The limit is re-read from configuration on every pass, so a changed
				// ServiceCPULimit takes effect within one interval.
				if (ckConfig.oDralanexConfig != null)
					CPULimit = ckConfig.oDralanexConfig.ServiceCPULimit;
				System.Threading.Thread.Sleep(intervalSec);
			}
			CPUUssage = 0;
			state = "IDLE";
			return true;
		}

		public static bool threadRequest(string workset, string TaskDescription, int priority)
		{
			try
			{
				if (state == "IDLE") Start(2000);
				bool tracked = false;
				var request = new ckThreadRequest
				{
					requestIDU = System.Guid.NewGuid().ToString(),
					workset = workset,
					taskDesc = TaskDescription,
					requestTime = System.DateTime.Now,
					requestPriority = priority,
					requestState = "REQUEST"
				};
				// Polls every 2 s against the loop's latest sample and returns at once when the
				// reading is at or below the limit.
				while (CPUUssage > CPULimit)
				{
					if (!tracked)
					{
						try
						{
							tracked = true;
						}
						catch (System.Exception)
						{
							throw;
						}
					}
					System.Threading.Thread.Sleep(2000);
				}
				return true;
			}//try
			catch (System.Exception)
			{
				throw;
			}
		}
	}

	public class ckThreadRequest
	{
		public string requestIDU { get; set; }
		public string workset { get; set; }
		public string taskDesc { get; set; }
		public System.DateTime requestTime { get; set; }
		public int requestPriority { get; set; }
		public string requestState { get; set; }
	}
}
