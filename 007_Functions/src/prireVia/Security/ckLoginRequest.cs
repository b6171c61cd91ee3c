/*
 * Login input with user name and password, the token reply with its expiry as a Unix time, and a
 * user info reply mirroring ckApiUserContext's properties.
 */
using System.Collections.Generic;

namespace prireVia.Security
{
    public class ckLoginRequest
    {
        public string UserName { get; set; }
        public string UserPass { get; set; }
    }

    public class ckTokenResponse
    {
        public string Token { get; set; }
        public long ExpirationInUnixTime { get; set; }
    }

    public class ckUserInfoResponse
    {
        public string UserName { get; set; }
        public bool IsAdmin { get; set; }
        public bool AllWorksets { get; set; }
        public IReadOnlyCollection<string> Worksets { get; set; }
    }
}
