using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace ckServices
{
    /// <summary>
    /// Validation and normalization helpers for the WEBSCANNER API surface.
    /// Centralizes the limits (names, extensions, path resolution, sync timeout) so that
    /// the API endpoints share a single security perimeter.
    /// </summary>
    public static class ckWorksetValidation
    {
        /// <summary>Default upper bound for /api/Sync/* in seconds, used when no maximum is configured.</summary>
        public const int MaxSyncTimeoutSecondsDefault = 300;

        /// <summary>Default sync wait time when the caller does not specify one.</summary>
        public const int DefaultSyncTimeoutSeconds = 60;

        /// <summary>Extensions accepted by the WEBSCANNER reception endpoints.</summary>
        public static readonly HashSet<string> AllowedExtensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            ".pdf", ".tif", ".tiff", ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".eml", ".msg"
        };

        // Allowed Workset name pattern: alphanumerics and -_. Length 1..64 so it composes safely
        // with GUIDs (36 chars), timestamps and terminal ids without allowing path traversal.
        private static readonly Regex RxWorkset = new Regex(@"^[A-Za-z0-9._\-]{1,64}$",
            RegexOptions.Compiled | RegexOptions.CultureInvariant);

        // Allowed JOB id pattern: alphanumerics and -_. Length 1..160. Characters that could
        // enable path traversal when the id is concatenated into a processing filename are banned.
        private static readonly Regex RxJobId = new Regex(@"^[A-Za-z0-9._\-]{1,160}$",
            RegexOptions.Compiled | RegexOptions.CultureInvariant);

        /// <summary>Validates a Workset name against the safe pattern.</summary>
        public static bool IsValidWorksetName(string worksetName)
        {
            // Null, empty and whitespace-only names are rejected before the regex runs.
            if (string.IsNullOrWhiteSpace(worksetName)) return false;
            return RxWorkset.IsMatch(worksetName);
        }

        /// <summary>Validates a JOB id against the safe pattern. Returns false for empty strings or unsafe characters.</summary>
        public static bool IsValidJobId(string jobId)
        {
            if (string.IsNullOrWhiteSpace(jobId)) return false;
            return RxJobId.IsMatch(jobId);
        }

        /// <summary>
        /// Normalizes an extension ("pdf" → ".PDF") and validates it against the allowed list.
        /// Returns false when the extension is missing or not permitted.
        /// </summary>
        public static bool TryNormalizeExtension(string extension, out string normalized, out string errMsg)
        {
            normalized = null;
            errMsg = null;
            if (string.IsNullOrWhiteSpace(extension))
            {
                errMsg = "Extension is required.";
                return false;
            }
            var ext = extension.Trim();
            // A leading dot is added so "pdf" and ".pdf" both match the set, which ignores case.
            if (!ext.StartsWith(".", StringComparison.Ordinal)) ext = "." + ext;
            if (!AllowedExtensions.Contains(ext))
            {
                errMsg = "Extension not allowed: " + ext;
                return false;
            }
            // The set lookup is case-insensitive, but the returned value is always upper case,
            // e.g. " Tif " becomes ".TIF".
            normalized = ext.ToUpperInvariant();
            return true;
        }

        /// <summary>
        /// Resolves <paramref name="relativeName"/> against <paramref name="rootPath"/> and returns the
        /// canonical full path. Returns false (and <paramref name="errMsg"/>) if the resolved path
        /// escapes the root directory (path traversal).
        /// </summary>
        public static bool TryResolveUnder(string rootPath, string relativeName, out string fullPath, out string errMsg)
        {
            fullPath = null;
            errMsg = null;
            try
            {
                var normRoot = Path.GetFullPath(rootPath);
                // Adding the trailing separator makes the prefix test match whole folder names
                // only: with root "C:\scan", a sibling "C:\scan2\x.pdf" would pass a bare
                // StartsWith, but "C:\scan\" rejects it.
                if (!normRoot.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal)) normRoot += Path.DirectorySeparatorChar;
                // GetFullPath collapses ".." and "." segments before the prefix check, so
                // "a\..\..\x" is judged by where it really lands. If relativeName is rooted,
                // Combine returns it unchanged and the prefix check alone decides.
                var combined = Path.GetFullPath(Path.Combine(normRoot, relativeName));
                // Comparison ignores case, so "c:\SCAN\" and "C:\scan\" count as the same root.
                if (!combined.StartsWith(normRoot, StringComparison.OrdinalIgnoreCase))
                {
                    errMsg = "Invalid path.";
                    Functions.ckConfig.TrackLog("ckWorksetValidation", 1, "PathTraversal rechazado. root=" + normRoot + " name=" + relativeName);
                    return false;
                }
                fullPath = combined;
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "Invalid path.";
                Functions.ckConfig.TrackLog("ckWorksetValidation", 1, "TryResolveUnder " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Resolves a FilePath requested by a caller inside the configured Web API scan folder.
        /// The server must opt in with <c>WebScanAPiCaptureFSPathAllow = true</c> and configure
        /// the allowed base folder.
        /// UNC paths are rejected because they can use network resources/credentials outside
        /// the configured local/server folder boundary.
        /// </summary>
        public static bool TryResolveServerSourcePath(string requestedPath, out string fullPath, out string errMsg)
        {
            fullPath = null;
            errMsg = null;
            if (string.IsNullOrWhiteSpace(requestedPath))
            {
                errMsg = "FilePath is empty.";
                return false;
            }

            bool allowServerPath;
            string baseFolder;
            // Any failure reading the configuration counts as disabled, so server paths stay off
            // unless the settings are readable and enabled.
            try
            {
                allowServerPath = Functions.ckConfig.oDralanexConfig.WebScanAPiCaptureFSPathAllow;
                baseFolder = Functions.ckConfig.oDralanexConfig.WebScanAPiCaptureFSPath ?? "";
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("ckWorksetValidation", 1,
                    "No se pudo leer WebScanAPiCaptureFSPath*: " + ex.Message);
                errMsg = "Server file paths are not enabled.";
                return false;
            }

            if (!allowServerPath)
            {
                errMsg = "Server file paths are not enabled.";
                return false;
            }
            // An enabled flag with no folder rejects every path rather than resolving against the
            // working directory.
            if (string.IsNullOrWhiteSpace(baseFolder))
            {
                errMsg = "Server file paths are enabled but no base folder is configured.";
                Functions.ckConfig.TrackLog("ckWorksetValidation", 1,
                    "WebScanAPiCaptureFSPathAllow=True pero WebScanAPiCaptureFSPath está vacío: se rechazan todas las rutas de servidor.");
                return false;
            }

            var normalizedRequest = requestedPath.Trim();
            // UNC is tested on the raw trimmed string before resolution; both slash styles are
            // checked because either can start a network path.
            if (normalizedRequest.StartsWith("\\\\", StringComparison.Ordinal) ||
                normalizedRequest.StartsWith("//", StringComparison.Ordinal))
            {
                errMsg = "UNC paths are not allowed.";
                Functions.ckConfig.TrackLog("ckWorksetValidation", 1,
                    "Ruta UNC rechazada en JobStart.");
                return false;
            }

            // On failure errMsg and fullPath come back from TryResolveUnder as set there, so a
            // traversal and a malformed path both report "Invalid path.".
            if (!TryResolveUnder(baseFolder, normalizedRequest, out fullPath, out errMsg))
            {
                return false;
            }

            // Only an existing file passes; a directory or missing file clears fullPath so callers
            // never receive a resolved but unusable path.
            if (!File.Exists(fullPath))
            {
                fullPath = null;
                errMsg = "File not found.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Clamps a caller-provided sync wait time to the configured maximum
        /// (APISyncMaxWaitSeconds, falls back to MaxSyncTimeoutSecondsDefault).
        /// </summary>
        public static int ClampSyncTimeout(int requestedSeconds)
        {
            int max = MaxSyncTimeoutSecondsDefault;
            try
            {
                // Zero, negative, a null configuration object or a read failure all keep the 300
                // second default.
                int cfg = Functions.ckConfig.oDralanexConfig?.APISyncMaxWaitSeconds ?? 0;
                if (cfg > 0) max = cfg;
            }
            catch (Exception) { /* keep default */ }

            // Zero or negative means "not given": returns 60, or the configured maximum if that is
            // lower (e.g. max 30 gives 30).
            if (requestedSeconds <= 0) return Math.Min(DefaultSyncTimeoutSeconds, max);
            // Example with max 300: 500 gives 300 and 120 stays 120.
            if (requestedSeconds > max) return max;
            return requestedSeconds;
        }
    }
}
