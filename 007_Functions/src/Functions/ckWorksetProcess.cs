/*
 * Keeps two in-memory timestamp tables that stop the same work from being repeated too soon. One
 * maps a workset process name to its last run; WorksetProcessingAdd writes it and
 * WorksetProcessingCheck tests it. The other maps a workset name and origin to its last
 * acceptance; BlackListCheck tests and updates it, and BlackListPurge ages it out. Both tables are
 * guarded by one lock on BlackListItems, and a window of zero seconds turns either check off.
 * Failures are logged and reported as false.
 */
using DraviVo;
using System.Collections;
using System.Net.Http.Headers;
using System;

using System.Linq;



namespace Functions
{
	public static class ckWorksetProcess
	{
		private static readonly System.Collections.Generic.Dictionary<string, System.DateTime> WorksetProcessingLastRun =
		new System.Collections.Generic.Dictionary<string, System.DateTime>();
		private static readonly System.Collections.Generic.Dictionary<string, System.DateTime> BlackListItems =
		new System.Collections.Generic.Dictionary<string, System.DateTime>();

		public static bool WorksetProcessingAdd(string worksetProcessName)
		{
			try
			{
				bool lockTaken = false;
				try
				{
					System.Threading.Monitor.Enter(BlackListItems, ref lockTaken);
					if (!WorksetProcessingLastRun.ContainsKey(worksetProcessName))
						WorksetProcessingLastRun.Add(worksetProcessName, DateTime.Now);
					else
						WorksetProcessingLastRun[worksetProcessName] = DateTime.Now;
				}
				finally
				{
					if (lockTaken) System.Threading.Monitor.Exit(BlackListItems);
				}
				return true;
			}
			catch (System.Exception e)
			{
				ckConfig.TrackLog("WorksetProcessingCheck.Chk", 1, e.Message);
				return false;
			}
		}

		public static bool WorksetProcessingCheck(string worksetProcessName, int reprocessWindowsTimerSec, ref string errMsg)
		{
			try
			{
				if (reprocessWindowsTimerSec == 0) return true;

				lock (BlackListItems)
				{
					// Allowed only once the window has passed: a last run at 10:00:00 with a 60 s
					// window returns false until after 10:01:00, and an unknown name is always
					// allowed.
					if (WorksetProcessingLastRun.ContainsKey(worksetProcessName))
						if (WorksetProcessingLastRun[worksetProcessName].AddSeconds(reprocessWindowsTimerSec) < DateTime.Now)
							return true;
						else
							return false;
					else
						return true;
				}
			}
			catch (System.Exception e)
			{
				errMsg = e.Message;
				ckConfig.TrackLog("WorksetProcessingCheck.Chk", 1, errMsg);
				return false;
			}
		}

		public static bool BlackListCheck(string worksetName, string worksetOrigin, string batchName, int reprocessWindowsTimerSec, bool onlyCheck, ref string errMsg)
		{
			try
			{
				if (reprocessWindowsTimerSec == 0) return true;
				lock (BlackListItems)
				{
					// The key joins name and origin, so "W" and "a.pdf" give "W_a.pdf".
					var blKey = worksetName + "_" + worksetOrigin;

					if (BlackListItems.ContainsKey(blKey))
						if (BlackListItems[blKey].AddSeconds(reprocessWindowsTimerSec) > DateTime.Now)
						{
							errMsg = "BlackList: Item processing blocked by black list: " + blKey + " last processed: " + BlackListItems[blKey].ToString("yyyy-MM-dd HH:mm:ss");
							ckConfig.TrackLog("BlackList", 1, "Workset: " + worksetName + " Batch: " + batchName + " FileName: " + worksetOrigin + " Error: " + errMsg);
							return false;
						}

					// With onlyCheck the item is tested but not stamped, so passing the check does
					// not open a new block window.
					if (!onlyCheck)
					{
						if (!BlackListItems.ContainsKey(blKey))
							BlackListItems.TryAdd(blKey, DateTime.Now);
						else
							BlackListItems[blKey] = DateTime.Now;
					}
					return true;
				}
			}
			catch (System.Exception e)
			{
				ckConfig.TrackEx(e, 1);
				return false;
			}
		}

		public static bool BlackListPurge(int purgeTime)
		{
			try
			{
				lock (BlackListItems)
				{
					System.Collections.Generic.List<string> toDelete = new System.Collections.Generic.List<string>();
					// Keys are gathered first and removed afterwards, since removing from a
					// Dictionary while enumerating it throws; purgeTime 3600, for example, drops
					// entries stamped more than an hour ago.
					foreach (var kvp in ((System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<string, System.DateTime>>)BlackListItems).ToList())
					{
						if (kvp.Value.AddSeconds(purgeTime) < DateTime.Now)
							toDelete.Add(kvp.Key);
					}
					foreach (string key in toDelete)
					{
						BlackListItems.Remove(key);
					}
				}
				return true;
			}
			catch (System.Exception e)
			{
				ckConfig.TrackLog("BlackListCheck.Purge", 1, e.Message);
				return false;
			}
		}
	}
}
