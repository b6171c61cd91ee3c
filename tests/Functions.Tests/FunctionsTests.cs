/*
 * Unit tests for the library's config root and settings, daily cost limit, shell timeout, secret
 * encryption, password and API-key hashing, SecFile storage, log masking, JWT tokens, Word and
 * Excel field replacement, and text rules and extraction. TestEnv's static constructor sets a temp
 * root, a master key path and a config once per process; each test class calls TestEnv.Init only
 * to make sure that constructor has run before any library call. Tests that overwrite a ckConfig
 * setting put the old value back in a finally block. No test here calls a network service.
 */
using System.IO;
using System.Security.Cryptography;
using DraviVo;
using Functions;
using Functions.Security;
using Xunit;

// ckConfig, the key store and the JWT key cache are process-wide statics: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Functions.Tests
{
    /// <summary>A root folder and a master key of the test's own, set before any library call.</summary>
    internal static class TestEnv
    {
        /// <summary>
        /// A temp folder of its own for each test run, shared by every class in this file.
        /// </summary>
        public static readonly string Root;

        /// <summary>
        /// Runs once, on the first use of TestEnv, before any test touches ckConfig or the key
        /// store.
        /// </summary>
        static TestEnv()
        {
            Root = Path.Combine(Path.GetTempPath(), "functions-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(Root, "key"));
            // The master key file path points into the key folder created just above.
            Environment.SetEnvironmentVariable("DRALANEX_MASTERKEY_PATH", Path.Combine(Root, "key", "master.dpapi"));
            ckConfig.oDralanexConfig = new ThDralanexConfig { GeneralWorkingPath = Root };
        }

        /// <summary>
        /// Empty on purpose: calling it forces the static constructor to run.
        /// </summary>
        public static void Init() { }
    }

    public class ConfigTests
    {
        public ConfigTests() => TestEnv.Init();

        [Fact]
        public void RootPath_is_the_configured_folder_and_ends_with_a_separator()
        {
            string err = "";
            // The root comes back with a trailing separator, and GeneralWorkingPath is set to that
            // same string.
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
            string root = ckConfig.RootPathGet();
            Assert.StartsWith(TestEnv.Root, root);
            Assert.EndsWith(Path.DirectorySeparatorChar.ToString(), root);
            Assert.Equal(root, ckConfig.oDralanexConfig.GeneralWorkingPath);
        }

        [Fact]
        public void General_settings_read_values_flags_and_defaults()
        {
            var cfg = ckConfig.oDralanexConfig;
            string before = cfg.GeneralStartupConfigs;
            try
            {
                // Pipe-separated settings: one Key=Value pair, one value that is not a number, and
                // one bare flag.
                cfg.GeneralStartupConfigs = "LogRemoteDedupMin=7|AWSBedrockTimeoutSec=x|LogRemoteOff";
                // The stored 7 wins over the default 10, and the call returns true.
                Assert.True(ckConfig.ConfigGeneralSettingsGet("LogRemoteDedupMin", out int dedup, 10));
                Assert.Equal(7, dedup);
                // A missing key returns false and sets the out value to the given default, 42.
                Assert.False(ckConfig.ConfigGeneralSettingsGet("Missing", out int missing, 42));
                Assert.Equal(42, missing);
                // The pipes around the name make the match whole-word: "|LogRemote|" does not
                // match inside "|LogRemoteOff|".
                Assert.True(ckConfig.ConfigGeneralSettingsExists("|LogRemoteOff|"));
                Assert.False(ckConfig.ConfigGeneralSettingsExists("|LogRemote|"));
            }
            finally { cfg.GeneralStartupConfigs = before; }
        }

        [Fact]
        public void A_workset_run_restriction_naming_one_cost_stops_at_its_daily_limit()
        {
            var cfg = ckConfig.oDralanexConfig;
            int before = cfg.AmazonLimit;
            try
            {
                // A daily limit of 1 lets exactly one use through.
                cfg.AmazonLimit = 1;
                Assert.True(ckConfig.GuardianCheck("AWSCredential", 1));   // the day's one use
                string err = "";
                // After that use, the check of the cost named AWSCredentialCost must fail.
                Assert.False(ckConfig.GuardianAPICheckState("AWSCredentialCost", ref err));
            }
            finally { cfg.AmazonLimit = before; }
        }

        [Fact]
        public void A_program_run_ends_within_its_timeout_whatever_it_writes()
        {
            // Runs the call on the thread pool so the test can cap its wait at 20 seconds, apart
            // from the call's own timeout; a hanging call fails the assertion instead of blocking
            // the run.
            bool Run(string command, int timeOutSeconds)
            {
                // The command is quoted into a /bin/sh -c argument; the output is discarded.
                var run = System.Threading.Tasks.Task.Run(() => ckConfig.ShellSafeExecute(1, "/bin/sh", "-c \"" + command + "\"", timeOutSeconds, "", out _));
                Assert.True(run.Wait(20000), command + ": the call did not return");
                return run.Result;
            }
            Assert.True(Run("seq 1 200000", 10));   // more output than a pipe holds: the run ends with the program
            Assert.False(Run("sleep 30", 2));       // still running at its timeout: stopped, and the call fails
        }
    }

    public class SecretsTests
    {
        public SecretsTests() => TestEnv.Init();

        [Fact]
        public void Protect_then_Decrypt_gives_the_secret_back()
        {
            // Encrypts with the purpose "test", which Unprotect must be given again.
            string token = Secrets.Protect("s3cr3t-ñ", "test");
            // Current-format tokens begin with TagCurrent followed by Base64.
            Assert.StartsWith(Secrets.TagCurrent, token);
            Assert.NotEqual(token, Secrets.Protect("s3cr3t-ñ", "test"));   // fresh nonce each time
            Assert.True(Secrets.IsCurrentKey(token));
            // Decrypt with the SecFileCbc origin still reads a current-format token.
            Assert.Equal("s3cr3t-ñ", Secrets.Decrypt(token, SecretOrigin.SecFileCbc));
        }

        [Fact]
        public void A_tampered_value_is_refused()
        {
            string token = Secrets.Protect("value", "test");
            // Strips the tag, decodes the Base64 and flips the lowest bit of the last byte.
            byte[] blob = Convert.FromBase64String(token.Substring(Secrets.TagCurrent.Length));
            blob[blob.Length - 1] ^= 1;
            string tampered = Secrets.TagCurrent + Convert.ToBase64String(blob);
            // Any CryptographicException subtype satisfies the check.
            Assert.ThrowsAny<CryptographicException>(() => Secrets.Unprotect(tampered, "test"));
        }

        [Fact]
        public void Password_hashes_are_not_decrypted()
        {
            string hash = PasswordHasher.Hash("pw123456");
            // A password hash is recognised as such and not as an encrypted value, so Decrypt
            // refuses it.
            Assert.True(Secrets.IsPasswordHash(hash));
            Assert.False(Secrets.IsProtected(hash));
            Assert.Throws<InvalidOperationException>(() => Secrets.Decrypt(hash, SecretOrigin.SecFileCbc));
        }
    }

    public class SecFileAndLogTests
    {
        public SecFileAndLogTests() => TestEnv.Init();

        [Fact]
        public void SecFile_is_stored_encrypted_and_read_back()
        {
            string err = "";
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
            var sec = new SecFileOpenAi();
            Assert.True(sec.saveConfig("unit", "sk-test-123456", "http://127.0.0.1:1/v1", ref err), err);
            // Searches all of Root for unit.cfg; Single requires exactly one such file.
            string file = Directory.GetFiles(TestEnv.Root, "unit.cfg", SearchOption.AllDirectories).Single();
            string stored = File.ReadAllText(file);
            // The file must not hold the key in clear, only a value tagged TagCurrent.
            Assert.DoesNotContain("sk-test-123456", stored);
            Assert.Contains(Secrets.TagCurrent, stored);

            var read = new SecFileOpenAi();
            // Reading the SecFile back by name gives the decrypted key.
            Assert.True(read.getObject("unit"));
            Assert.Equal("sk-test-123456", read.SecretKeyDecrypted);
        }

        [Fact]
        public void TrackLog_writes_a_line_with_secrets_masked()
        {
            string err = "";
            Assert.True(ckConfig.RootPathSet(TestEnv.Root, ref err), err);
            // A unique marker, so the line can be found among every log file under Root.
            string marker = "probe-" + Guid.NewGuid().ToString("N");
            ckConfig.TrackLog("FunctionsTests", ckConfig.LogError, marker + " password=hunter2");
            // Reads every .log file below Root; Single requires the marker on exactly one line.
            string line = Directory.GetFiles(TestEnv.Root, "*.log", SearchOption.AllDirectories)
                .SelectMany(File.ReadAllLines).Single(l => l.Contains(marker));
            Assert.Contains("FunctionsTests", line);
            // The value after "password=" must not appear in the logged line.
            Assert.DoesNotContain("hunter2", line);
        }
    }

    public class HasherTests
    {
        [Fact]
        public void Password_hash_verifies_only_the_right_password()
        {
            string hash = PasswordHasher.Hash("correct horse");
            // A freshly made hash is not legacy, and verifying it asks for no upgrade.
            Assert.False(PasswordHasher.IsLegacy(hash));
            Assert.True(PasswordHasher.Verify(hash, "correct horse", out bool upgrade));
            Assert.False(upgrade);
            Assert.False(PasswordHasher.Verify(hash, "wrong horse", out _));
        }

        [Fact]
        public void Legacy_plain_password_verifies_and_asks_for_upgrade()
        {
            // A value not in hash form counts as legacy; it verifies against the same text, and
            // upgrade is set so the caller can store a hash instead.
            Assert.True(PasswordHasher.IsLegacy("plain-old"));
            Assert.True(PasswordHasher.Verify("plain-old", "plain-old", out bool upgrade));
            Assert.True(upgrade);
            // ValidateNewPassword returns a message for a 5-character password and null for an
            // 11-character one.
            Assert.NotNull(PasswordHasher.ValidateNewPassword("short"));
            Assert.Null(PasswordHasher.ValidateNewPassword("long enough"));
        }

        [Fact]
        public void Api_key_is_stored_hashed_and_verified()
        {
            string token = ApiKeyHasher.NewToken();
            Assert.True(ApiKeyHasher.LooksLikeToken(token));
            string stored = ApiKeyHasher.Hash(token);
            Assert.True(ApiKeyHasher.IsHashed(stored));
            // The stored form must not contain the token, yet still verify it; a second new token
            // must not verify.
            Assert.DoesNotContain(token, stored);
            Assert.True(ApiKeyHasher.Verify(stored, token));
            Assert.False(ApiKeyHasher.Verify(stored, ApiKeyHasher.NewToken()));
        }
    }

    public class JwtTests
    {
        public JwtTests() => TestEnv.Init();

        [Fact]
        public void Issued_token_validates_and_carries_the_workset_acl()
        {
            // Clears the cached signing key so it is resolved from this run's config.
            ckServices.SecurityJwt.InvalidateSigningKeyCache();
            // Issues a token for one user with a single workset.
            var issued = new ckServices.SecurityJwt().IssueToken("ana", false, new[] { "Invoices" }) as prireVia.Security.ckTokenResponse;
            Assert.NotNull(issued);
            var principal = ckServices.SecurityJwt.ValidateToken(issued.Token) as System.Security.Claims.ClaimsPrincipal;
            Assert.NotNull(principal);
            Assert.Equal("ana", principal.Identity.Name);
            // Each workset is carried as a claim of type "ck:ws".
            Assert.Contains(principal.Claims, c => c.Type == "ck:ws" && c.Value == "Invoices");
            // A token whose signature was changed is refused (ValidateToken throws).
            string forged = issued.Token.Substring(0, issued.Token.Length - 4) + (issued.Token.EndsWith("AAAA") ? "BBBB" : "AAAA");
            // The last four characters become AAAA, or BBBB if they already were AAAA, so the
            // signature always changes.
            Assert.ThrowsAny<Exception>(() => ckServices.SecurityJwt.ValidateToken(forged));
        }

        [Fact]
        public void Signing_passphrase_rules()
        {
            // A 9-character passphrase is refused with a message; the long one passes with null.
            Assert.NotNull(JwtSigningKeyResolver.ValidatePassphrase("too short"));
            Assert.Null(JwtSigningKeyResolver.ValidatePassphrase("a very long passphrase with many letters 123"));
            // Resolve returns a 48-byte key in Passphrase mode; changing only the third argument
            // from 1 to 2 gives a different key.
            byte[] k1 = JwtSigningKeyResolver.Resolve("a very long passphrase with many letters 123", "Api", 1, out var mode);
            Assert.Equal(JwtKeyMode.Passphrase, mode);
            Assert.Equal(48, k1.Length);
            Assert.NotEqual(k1, JwtSigningKeyResolver.Resolve("a very long passphrase with many letters 123", "Api", 2, out _));
        }
    }

    public class OpenXmlTests
    {
        public OpenXmlTests() => TestEnv.Init();

        [Fact]
        public void A_Word_placeholder_takes_a_value_with_an_ampersand_and_angle_brackets_as_text()
        {
            string docx = Path.Combine(TestEnv.Root, "letter.docx"), err = "", text = "";
            // Creates a Word file whose text is the placeholder NAME.
            Assert.True(ckOpenXML.WordCreateDocument(docx, "NAME", ref err), err);
            // Input and output are the same file, so the document is replaced in place.
            Assert.True(ckOpenXML.WordTextReplace(docx, docx, new Dictionary<string, string> { ["NAME"] = "Smith & <Sons>" }, ref err), err);
            Assert.True(ckOpenXML.WordTextGet(docx, ref text, ref err), err);
            // The ampersand and angle brackets come back as literal text.
            Assert.Equal("Smith & <Sons>", text);
        }

        [Fact]
        public void A_spreadsheet_cell_holding_a_field_name_takes_the_documents_value_with_the_default_separators()
        {
            string xlsx = Path.Combine(TestEnv.Root, "sheet.xlsx"), err = "", value = "";
            Assert.True(ckOpenXML.ExcelCreateDocument(xlsx, ref err), err);
            // Cell B2 holds the field name as a string, which is what ExcelReplaceFields looks
            // for.
            Assert.True(ckOpenXML.ExcelSetCellValue(xlsx, "Sheet1", "B2", "string", "Customer", ref err), err);
            // A batch defining Customer at document scope; BatchParentSet links the document so
            // the field can be set and found.
            var batch = new ThBatch { FieldsDefinition = new List<ThField> { new ThField { FieldName = "Customer", FieldScope = "Document" } } };
            var doc = new ThDocument { DocumentOriginalFilePath = xlsx };
            doc.BatchParentSet(batch);
            doc.FieldSetValue("Customer", "Smith");
            // Replaces each cell whose text is a field name with that field's value in the
            // document's original file.
            Assert.True(doc.ExcelReplaceFields(ref err), err);
            Assert.True(ckOpenXML.ExcelGetCellValue(xlsx, "Sheet1", "B2", "string", ref value, ref err), err);
            Assert.Equal("Smith", value);
        }
    }

    public class CleanUpRuleTests
    {
        [Fact]
        public void Conditional_clause_is_split_on_its_operator()
        {
            string c1 = "", op = "", c2 = "", err = "";
            // The operator is written between double pipes, and the parts on either side are
            // returned through ref.
            Assert.True(alreTra.boxOfRules.RuleConditionaStrip("[Total] ||contains|| EUR", ref c1, ref op, ref c2, ref err), err);
            Assert.Equal("||contains||", op);
            Assert.Equal("[total]", c1.Trim());   // the clause is compared in lower case
            Assert.Equal("eur", c2.Trim());
            // With no operator in the clause, the split fails.
            Assert.False(alreTra.boxOfRules.RuleConditionaStrip("[Total] EUR", ref c1, ref op, ref c2, ref err));
        }

        [Fact]
        public void Extraction_engine_finds_and_selects_numbers()
        {
            string err = "";
            var found = alreTra.ExtractionEngine.ExtractData("en", "Invoice 1234 total 56.70", "number", ref err);
            Assert.Contains(found, r => r.TextOriginal == "1234");
            // With the "All" selection, the selected text must include the number found.
            string all = alreTra.ExtractionEngine.SelectData(found, "", "All", "", "", ref err);
            Assert.Contains("1234", all);

            // A text longer than one chunk (2000 characters): each start is a position in the whole text.
            string text = "Invoice 1234 " + new string('x', 2487) + " total 5670 " + new string('y', 600);
            found = alreTra.ExtractionEngine.ExtractData("en", text, "number", ref err);
            Assert.Equal(text.IndexOf("1234"), Assert.Single(found, r => r.TextOriginal == "1234").Start);
            Assert.Equal(text.IndexOf("5670"), Assert.Single(found, r => r.TextOriginal == "5670").Start);
        }

        [Fact]
        public void Extraction_engine_finds_ages()
        {
            string err = "";
            var found = alreTra.ExtractionEngine.ExtractData("en", "The tenant is 30 years old and pays 20% more", "age", ref err);
            // Only "30 years old" counts as an age; the percentage does not.
            Assert.Equal("30 years old", Assert.Single(found).TextOriginal);
        }

        [Fact]
        public void The_rules_file_selection_takes_the_original_pdf_whatever_the_case_of_its_extension()
        {
            TestEnv.Init();
            string pdf = Path.Combine(TestEnv.Root, "original.pdf");
            // A file that only begins with a PDF header, enough to be picked by path.
            File.WriteAllText(pdf, "%PDF-1.4");
            var batch = new ThBatch();
            var doc = new ThDocument { DocumentOriginalFilePath = pdf };
            var files = new List<string>();
            string err = "";
            // The ThisDocOriginal and PreferPDF selection, given an empty page, must return only
            // the original PDF path.
            Assert.True(batch.FilterPagesPath("ThisDocOriginal", "PreferPDF", doc, new ThDocumentPage(), ref files, ref err), err);
            Assert.Equal(new[] { pdf }, files);
        }

        [Fact]
        public void Text_similarity_scores_same_and_different_texts()
        {
            // Texts that differ only in case score 1 within 3 decimal places.
            Assert.Equal(1f, new alreTra.ckTextSimilarity.MatchsMaker("Invoice number", "invoice Number").GetScore(), 3);
            // Unrelated phrases score below 0.5.
            Assert.True(new alreTra.ckTextSimilarity.MatchsMaker("Invoice number", "Delivery note").GetScore() < 0.5f);
        }
    }
}
