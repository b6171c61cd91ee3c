/*
 * Turns an authenticated ClaimsPrincipal, or the built-in system identity, into an immutable
 * snapshot and answers which worksets it may use. The admin role or the all-worksets claim grants
 * every workset. Otherwise access comes from the per-workset claims, compared case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;

namespace prireVia.Security
{
    /// <summary>
    /// Snapshot of the authenticated API user used to authorize workset access.
    /// </summary>
    public sealed class ckApiUserContext
    {
        /// <summary>
        /// Claim type names read from the principal: repeated ck:ws claims list the allowed
        /// worksets, and ck:wsall set to 1 grants all of them.
        /// </summary>
        public const string ClaimWorkset = "ck:ws";
        public const string ClaimWorksetAll = "ck:wsall";
        public const string RoleAdmin = "admin";
        public const string RoleUser = "user";

        private readonly HashSet<string> _worksets;

        private ckApiUserContext(string userName, bool isAdmin, bool allWorksets, IEnumerable<string> worksets)
        {
            UserName = userName ?? "";
            IsAdmin = isAdmin;
            AllWorksets = allWorksets;
            // OrdinalIgnoreCase makes "Sales" and "SALES" one entry, and duplicate claims
            // collapse.
            _worksets = new HashSet<string>(worksets ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
        }

        public string UserName { get; }
        public bool IsAdmin { get; }
        public bool AllWorksets { get; }
        public IReadOnlyCollection<string> Worksets => _worksets;

        public static ckApiUserContext System()
        {
            // Admin and all-worksets are both on, so every non-blank name passes CanUseWorkset.
            return new ckApiUserContext("(system)", isAdmin: true, allWorksets: true, worksets: null);
        }

        public static ckApiUserContext FromPrincipal(ClaimsPrincipal principal)
        {
            // An unauthenticated or missing identity yields null, so callers must check the result
            // before use.
            if (principal?.Identity == null || !principal.Identity.IsAuthenticated)
                return null;

            string userName = principal.FindFirst(ClaimTypes.Name)?.Value
                              ?? principal.FindFirst(ClaimTypes.NameIdentifier)?.Value
                              ?? "";
            bool isAdmin = principal.IsInRole(RoleAdmin);
            // Only the exact text "1" enables all worksets; values such as "true" do not.
            bool allWorksets = string.Equals(principal.FindFirst(ClaimWorksetAll)?.Value, "1", StringComparison.Ordinal);
            IEnumerable<string> worksets = principal.FindAll(ClaimWorkset)
                                                    .Select(c => c.Value)
                                                    .Where(v => !string.IsNullOrWhiteSpace(v));
            return new ckApiUserContext(userName, isAdmin, allWorksets, worksets);
        }

        public bool CanUseWorkset(string worksetName)
        {
            if (string.IsNullOrWhiteSpace(worksetName)) return false;
            if (IsAdmin || AllWorksets) return true;
            // The query is trimmed but stored claim values are not. So " sales " matches a claim
            // "Sales", while a claim " Sales" never matches.
            return _worksets.Contains(worksetName.Trim());
        }

        public List<string> FilterWorksets(IEnumerable<string> worksetNames)
        {
            if (worksetNames == null) return new List<string>();
            // Unlike the filtered path, this returns every input unchanged, including null or
            // blank names.
            if (IsAdmin || AllWorksets) return worksetNames.ToList();
            return worksetNames.Where(CanUseWorkset).ToList();
        }
    }
}
