/*
 * Tests the master-key start-up and SecretMigrator against the SecFiles folder under the test
 * root. The constructor initialises TestEnv and sets the root; WriteCfg writes .cfg files as JSON,
 * and Stored reads a single raw field back to tell whether a value was rewritten or left as it
 * was. Tests that touch process-wide state, such as the passphrase, the master-key path cache and
 * an environment variable, restore it in finally blocks, and migration tests delete the files they
 * create so other runs do not count them.
 */
using System.IO;
using Functions.Security;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Functions.Tests
{
    /// <summary>The key store start-up the hosts run, and SecretMigrator as the SecFiles manager runs it.</summary>
    public class KeyStoreTests
    {
        public KeyStoreTests()
        {
            TestEnv.Init();
            string err = "";
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
        }

        /// <summary>
        /// Builds a path under &lt;root&gt;\SecFiles; with no parts it is the folder itself.
        /// </summary>
        private static string SecFiles(params string[] parts) => Path.Combine(new[] { TestEnv.Root, "SecFiles" }.Concat(parts).ToArray());

        /// <summary>
        /// Reads one top-level field of name.cfg as a string, e.g. Stored("Internal", "shr",
        /// "Value") gives the raw stored text, still encrypted if it was protected.
        /// </summary>
        private static string Stored(string folder, string name, string field) => (string)JObject.Parse(File.ReadAllText(SecFiles(folder, name + ".cfg")))[field];

        private static void WriteCfg(string folder, string name, object content)
        {
            Directory.CreateDirectory(SecFiles(folder));
            File.WriteAllText(SecFiles(folder, name + ".cfg"), JObject.FromObject(content).ToString());
        }

        /// <summary>
        /// Running EnsureAvailable twice checks that a second start succeeds with the marker file
        /// already present.
        /// </summary>
        [Fact]
        public void Start_up_creates_the_master_key_checks_itself_and_marks_the_folder()
        {
            Directory.CreateDirectory(SecFiles());
            Secrets.EnsureAvailable(SecFiles());
            Secrets.EnsureAvailable(SecFiles());   // second start: the marker is replaced

            Assert.True(File.Exists(Path.Combine(TestEnv.Root, "key", "master.dpapi")));
            // The marker must name the current default key id.
            Assert.Contains(SecFileKeyResolver.GetDefaultKeyId(), File.ReadAllText(SecFiles("_clave-maestra.txt")));
            Assert.True(Secrets.VerifyInstallation());
            Assert.True(Secrets.SelfTest());
            // Here surrounding spaces and case in the key name do not change the signing key,
            // while different version numbers do.
            Assert.Equal(Secrets.JwtSigningKey("Api"), Secrets.JwtSigningKey(" API "));
            Assert.NotEqual(Secrets.JwtSigningKey("Api", 1), Secrets.JwtSigningKey("Api", 2));
        }

        /// <summary>
        /// Reaches the private KeyStore by reflection and clears its cached path and the
        /// environment override, so the pointer file beside the test binary is the only source;
        /// that file is then locked so reading it fails.
        /// </summary>
        [Fact]
        public void A_redirect_file_that_cannot_be_read_stops_the_key_path_instead_of_falling_back_to_the_default()
        {
            var store = typeof(Secrets).Assembly.GetType("App.ConcurrencyDemo.KeyStore");
            var resolved = store.GetField("_resolvedPath", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
            object keptPath = resolved.GetValue(null);
            string keptEnv = Environment.GetEnvironmentVariable("DRALANEX_MASTERKEY_PATH");
            string pointer = Path.Combine(AppContext.BaseDirectory, "Dralanex.masterkeypath");
            File.WriteAllText(pointer, Path.Combine(TestEnv.Root, "key", "master.dpapi"));
            try
            {
                resolved.SetValue(null, null);
                Environment.SetEnvironmentVariable("DRALANEX_MASTERKEY_PATH", null);
                // FileShare.None makes every other open of the pointer file fail with an
                // IOException while this stream is held.
                using (new FileStream(pointer, FileMode.Open, FileAccess.Read, FileShare.None))   // held open by another program
                {
                    // The getter is invoked through reflection, so the IOException arrives wrapped
                    // as the inner exception.
                    var ex = Assert.ThrowsAny<Exception>(() => store.GetProperty("KeyFilePath", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null));
                    Assert.IsType<IOException>(ex.InnerException);
                }
            }
            finally
            {
                // The cache and the variable are static, process-wide state, so they are restored
                // even when an assertion fails.
                File.Delete(pointer);
                Environment.SetEnvironmentVariable("DRALANEX_MASTERKEY_PATH", keptEnv);
                resolved.SetValue(null, keptPath);
            }
        }

        [Fact]
        public void Migration_protects_plain_values_once_keeps_a_backup_and_leaves_unreadable_ones()
        {
            WriteCfg("Internal", "mig-plain", new { Value = "plain-secret" });
            WriteCfg("Internal", "mig-enc2", new { Value = "|Enc2|AAAA" });   // cipher this build cannot read
            WriteCfg("Custom", "stray", new { Value = "x" });                // folder the migrator has no route for
            // The stamp fixes the backup folder name, formatted as yyyyMMdd-HHmmss after
            // _migration-.
            var stamp = new DateTime(2026, 1, 2, 3, 4, 5);
            string backup = SecFiles("_migration-20260102-030405");

            // DryRun counts the plain value it would migrate but leaves the file unchanged and
            // creates no backup.
            var dry = SecretMigrator.DryRun(stamp);
            Assert.Equal(1, dry.MigratedFromPlaintext);
            Assert.Equal("plain-secret", Stored("Internal", "mig-plain", "Value"));
            Assert.False(Directory.Exists(backup));

            var run = SecretMigrator.MigrateLegacyFormats(stamp);
            Assert.Equal(1, run.MigratedFromPlaintext);
            Assert.Equal(2, run.Failed);          // the |Enc2| value and the unrouted folder
            Assert.False(run.IsClean);
            Assert.Equal("|Enc2|AAAA", Stored("Internal", "mig-enc2", "Value"));   // left intact
            // The stored value now starts with the current tag yet still reads back as the plain
            // text, and the backup keeps the pre-migration plain value beside a _REVISAR.txt file.
            Assert.StartsWith(Secrets.TagCurrent, Stored("Internal", "mig-plain", "Value"));
            Assert.Equal("plain-secret", SecFileInternal.ReadValue("mig-plain"));
            Assert.Equal("plain-secret", (string)JObject.Parse(File.ReadAllText(Path.Combine(backup, "Internal", "mig-plain.cfg")))["Value"]);
            Assert.True(File.Exists(Path.Combine(backup, "_REVISAR.txt")));

            // A second run a minute later finds the value already current, so nothing is migrated
            // again.
            var again = SecretMigrator.Run(stamp.AddMinutes(1));
            Assert.Equal(0, again.MigratedFromPlaintext);
            Assert.Contains(again.Entries, e => e.Outcome == MigrationOutcome.AlreadyCurrent);

            // Removes the files this test created so other tests' migration counts are not
            // affected.
            foreach (string f in new[] { "mig-plain", "mig-enc2" }) File.Delete(SecFiles("Internal", f + ".cfg"));
            Directory.Delete(SecFiles("Custom"), true);
        }

        /// <summary>
        /// Values saved under a shared passphrase become orphaned when it changes: Run leaves them
        /// untouched, Rekey with a wrong previous passphrase still reports them orphaned, and Rekey
        /// with the old passphrase rewrites them under the new shared key.
        /// </summary>
        [Fact]
        public void Passphrase_change_orphans_shared_values_until_rekeyed_with_the_previous_one()
        {
            const string p1 = "first shared passphrase 2026", p2 = "second shared passphrase 2026";
            string err = "";
            try
            {
                SecFileKeyResolver.SetPassphrase(p1);
                Assert.True(new SecFileInternal { keyClass = "shared" }.saveConfig("shr", "shared-secret", "", ref err), err);
                string underP1 = Stored("Internal", "shr", "Value");

                SecFileKeyResolver.SetPassphrase(p2);
                var orphan = SecretMigrator.Run(new DateTime(2026, 2, 1, 0, 0, 0));
                Assert.Equal(1, orphan.Orphaned);
                Assert.Equal(underP1, Stored("Internal", "shr", "Value"));
                Assert.NotNull(SecretMigrator.Rekey(DateTime.Now, "wrong passphrase 123456").Entries.SingleOrDefault(e => e.Outcome == MigrationOutcome.Orphaned));

                var rekey = SecretMigrator.Rekey(new DateTime(2026, 2, 1, 0, 1, 0), p1);
                Assert.Equal(1, rekey.Rekeyed);
                Assert.True(Secrets.IsCorrectKeyFor(Stored("Internal", "shr", "Value"), SecFileKeyClass.Shared));
                Assert.Equal("shared-secret", SecFileInternal.ReadValue("shr"));

                // Un-share the file: it moves to this machine's key and keeps reading after the passphrase is gone.
                var local = SecretMigrator.ChangeKeyClass("Internal", "shr", SecFileKeyClass.Machine, new DateTime(2026, 2, 1, 0, 2, 0));
                Assert.Equal(1, local.Rekeyed);
                Assert.Equal("machine", Stored("Internal", "shr", "keyClass"));
                SecFileKeyResolver.SetPassphrase("");
                Assert.Equal("shared-secret", SecFileInternal.ReadValue("shr"));
                Assert.NotNull(SecretMigrator.ChangeKeyClass("Internal", "shr", SecFileKeyClass.Shared, DateTime.Now).FatalError);
            }
            finally
            {
                // The passphrase is process-wide, so it is cleared even when an assertion fails.
                SecFileKeyResolver.SetPassphrase("");
                File.Delete(SecFiles("Internal", "shr.cfg"));
            }
        }
    }
}
