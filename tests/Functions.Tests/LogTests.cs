/*
 * Exercises ckConfig.TrackLog against the test root folder, then reads the app's log file back as
 * tab-separated lines. The constructor points the configuration at TestEnv.Root. WithLogSetting
 * swaps the GeneralLog2Elvenix setting and clears the delegate sinks again after each body. The
 * first test covers the level filter and the stored-procedure sink, whose calls are checked once
 * the body returns. The second covers the remote sink, which sends in the background and drops
 * repeats. The third covers archiving an oversized log before the next write. The sinks live on
 * ckConfig and are shared by every test, which is why they are reset in a finally block.
 */
using System.Collections.Concurrent;
using System.IO;
using Xunit;

namespace Functions.Tests
{
    /// <summary>TrackLog levels, rotation and the sinks a host registers (the remote stores themselves are the host's).</summary>
    public class LogTests
    {
        public LogTests()
        {
            TestEnv.Init();
            string err = "";
            // RootPathSet reports failure through its return value and the ref error text, which
            // the assertion shows as its message.
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
        }

        /// <summary>
        /// For example, app "LogLvl" gives Root/Logs/LogLvl.log, the file TrackLog writes for that
        /// app name.
        /// </summary>
        private static string LogFile(string app) => Path.Combine(TestEnv.Root, "Logs", app + ".log");

        /// <summary>
        /// An absent file yields an empty array, so assertions on lines that were never written
        /// fail on content instead of throwing.
        /// </summary>
        private static string[] Lines(string app) => File.Exists(LogFile(app)) ? File.ReadAllLines(LogFile(app)) : new string[0];

        /// <summary>Runs body with GeneralLog2Elvenix set to setting, restoring it and the sinks afterwards.</summary>
        private static void WithLogSetting(string setting, Action body)
        {
            var cfg = ckConfig.oDralanexConfig;
            string before = cfg.GeneralLog2Elvenix;
            cfg.GeneralLog2Elvenix = setting;
            // The finally block restores the setting and removes both sinks even when an assertion
            // inside body throws, so no later test inherits them.
            try { body(); }
            finally
            {
                cfg.GeneralLog2Elvenix = before;
                ckConfig.ThubanLogSink = null;
                ckConfig.ThubanSpLogSink = null;
            }
        }

        [Fact]
        public void Level_filter_and_stored_procedure_sink_by_SecFile_name()
        {
            var calls = new List<string>();
            // The leading 3 is the level GetLogLevel reports, and the text after the colon,
            // LogSec, is the target the sink receives, as the expected calls show.
            WithLogSetting("3-DralanexDBThuban:LogSec", () =>
            {
                Assert.Equal(3, ckConfig.GetLogLevel());
                Assert.False(ckConfig.IsLogEnabled(ckConfig.LogInfo));
                ckConfig.ThubanSpLogSink = (string target, string app, string module, int lvl, int state, string desc, ref string err) =>
                {
                    calls.Add(target + "|" + app + "|" + module + "|" + lvl + "|" + desc);
                    // A description starting with "fail" makes the sink report an error containing
                    // a pwd= value, so the test can check how a failing sink is logged.
                    if (desc.StartsWith("fail")) { err = "login failed pwd=hunter2"; return false; }
                    return true;
                };

                ckConfig.TrackLog("LogLvl", "Mod", ckConfig.LogInfo, 1, "too detailed");
                ckConfig.TrackLog("LogLvl", "Mod", ckConfig.LogWarn, 1, "a warning");
                // Level 10 passes the filter and also reaches the stored-procedure sink here,
                // unlike the remote queue in the next test.
                ckConfig.TrackLog("LogLvl", "Mod", 10, 1, "always");
                ckConfig.TrackLog("LogLvl", "Mod", ckConfig.LogError, 1, "fail once");
            });

            // The Info entry is absent, while LogWarn arrives as level 3 and LogError as 1, both
            // within the configured level 3.
            Assert.Equal(new[] { "LogSec|LogLvl|Mod|3|a warning", "LogSec|LogLvl|Mod|10|always", "LogSec|LogLvl|Mod|1|fail once" }, calls);
            string[] lines = Lines("LogLvl");
            Assert.DoesNotContain(lines, l => l.Contains("too detailed"));
            // Each file line ends with module, the caller's managed thread id, level and
            // description, separated by tabs.
            Assert.Contains(lines, l => l.EndsWith("\tMod\t" + Thread.CurrentThread.ManagedThreadId + "\t3\ta warning"));
            Assert.Contains(lines, l => l.Contains("\t10\talways"));
            // The sink's error is written as an extra line, masked.
            string sinkErr = Assert.Single(lines, l => l.Contains("\tDralanexLogs\t"));
            Assert.Contains("DralanexDBThuban:LogSec Err: login failed", sinkErr);
            Assert.DoesNotContain("hunter2", sinkErr);
        }

        [Fact]
        public void Remote_queue_sends_in_the_background_and_drops_repeats()
        {
            var sent = new BlockingCollection<string>();
            // Level 5 admits LogInfo entries, and the target Thuban is the first field of every
            // sent string.
            WithLogSetting("5 Thuban", () =>
            {
                ckConfig.ThubanLogSink = (string target, string app, string module, int lvl, int state, string desc, ref string err) =>
                {
                    sent.Add(target + "|" + module + "|" + desc);
                    return true;
                };
                ckConfig.TrackLog("LogRemote", "Scan", ckConfig.LogInfo, 1, "page 12 failed");
                ckConfig.TrackLog("LogRemote", "Scan", ckConfig.LogInfo, 1, "page 13 failed");   // same shape within the window
                ckConfig.TrackLog("LogRemote", "Scan", 10, 1, "always, never remote");
                ckConfig.TrackLog("LogRemote", "Scan", ckConfig.LogInfo, 1, "scanner closed");

                // The 5-second waits allow for the background sender; BlockingCollection lets this
                // thread block until an item arrives.
                Assert.True(sent.TryTake(out string first, 5000));
                Assert.True(sent.TryTake(out string second, 5000));
                // The second entry differs from the first only in its page number and is not sent,
                // while the level-10 entry is not sent at all.
                Assert.Equal(new[] { "Thuban|Scan|page 12 failed", "Thuban|Scan|scanner closed" }, new[] { first, second });
                // A 300 ms wait with nothing taken shows no third item was queued.
                Assert.False(sent.TryTake(out _, 300));
            });
            Assert.Equal(4, Lines("LogRemote").Count(l => l.Contains("\tScan\t")));   // the file gets every entry
        }

        [Fact]
        public void Log_above_the_size_limit_is_archived_before_the_next_line()
        {
            // The first write creates LogRotate.log so its length can be forced below.
            ckConfig.TrackLog("LogRotate", "Mod", ckConfig.LogError, 1, "first");
            // 10 * 1024 * 1000 + 1 = 10,240,001 bytes, one byte past the size the assertions treat
            // as the limit.
            using (var fs = new FileStream(LogFile("LogRotate"), FileMode.Open)) fs.SetLength(10 * 1024 * 1000L + 1);

            // This write finds the file oversized, moves it to an archive name, and starts a new
            // file holding only this line.
            ckConfig.TrackLog("LogRotate", "Mod", ckConfig.LogError, 1, "after rotation");

            Assert.Equal("after rotation", Assert.Single(Lines("LogRotate")).Split('\t').Last());
            // Exactly one archive matches LogRotate_*.log, so one rotation happened, and its
            // length shows it is the padded file.
            string archived = Assert.Single(Directory.GetFiles(Path.Combine(TestEnv.Root, "Logs"), "LogRotate_*.log"));
            Assert.True(new FileInfo(archived).Length > 10 * 1024 * 1000L);
        }
    }
}
