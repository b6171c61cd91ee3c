/*
 * Opens a SharePoint site through the client object model and proves the sign-in works by reading
 * the site title. It retries each failure with no pause between attempts. The SecFile overload
 * reads and decrypts the stored settings, then hands them to the numeric overload. In mode 3, that
 * overload first gets a bearer token from AcquireToken. Once a ClientContext has connected,
 * CommonFunctions can use it to upload a file into a library.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Runtime.InteropServices;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json.Linq;

namespace Functions
{
    /// <summary>
    /// Opens a SharePoint site (client object model) with the sign-in of its connection mode (DraviVo
    /// ThSharepointConnectionMode: 0 integrated Windows, 1 forms, 2 user/password, 3 OAuth2 token, 4 record center
    /// with user/password) and checks it answers; retries up to noRetries times.
    /// </summary>
    public class ckSharepoint
    {
        public bool Connect(int connectionMode, string tokenEndpoint, string appId, string siteUrl, string userName, string userPass,
            ref ClientContext clientContext, int noRetries, ref string errMsg)
        {
            errMsg = "";
            // An empty or blank URL fails at once, without any attempt or log entry.
            if (string.IsNullOrWhiteSpace(siteUrl)) { errMsg = "ckSharepoint.Connect: falta la URL del sitio."; return false; }
            // A noRetries of 0 or below still makes one attempt; a value of 3 makes three
            // attempts, one right after another.
            for (int attempt = 1; attempt <= Math.Max(1, noRetries); attempt++)
            {
                // This is declared outside the try so that the catch can dispose a context that
                // was built but then failed.
                ClientContext ctx = null;
                try
                {
                    ctx = new ClientContext(siteUrl.Trim());
                    switch (connectionMode)
                    {
                        case 0:
                            ctx.Credentials = CredentialCache.DefaultNetworkCredentials;
                            break;
                        case 1:
                            ctx.AuthenticationMode = ClientAuthenticationMode.FormsAuthentication;
                            ctx.FormsAuthenticationLoginInfo = new FormsAuthenticationLoginInfo(userName, userPass);
                            break;
                        case 3:
                            // A fresh token is requested on each attempt; if AcquireToken throws,
                            // the catch takes it and that attempt counts as used.
                            string token = AcquireToken(tokenEndpoint, appId, userName, userPass, siteUrl);
                            // The handler captures this token string and adds it to every request
                            // this context sends from now on.
                            ctx.ExecutingWebRequest += (s, e) => e.WebRequestExecutor.RequestHeaders["Authorization"] = "Bearer " + token;
                            break;
                        // Modes 2 and 4, and any unlisted value, send plain network credentials.
                        default:
                            ctx.Credentials = new NetworkCredential(userName, userPass);
                            break;
                    }
                    // Loading only the title keeps the ExecuteQuery round trip small, yet a bad
                    // URL or bad sign-in still makes it throw.
                    ctx.Load(ctx.Web, w => w.Title);
                    ctx.ExecuteQuery();
                    // The caller's clientContext is replaced only on success, and the caller then
                    // owns this context.
                    clientContext = ctx;
                    return true;
                }
                catch (Exception ex)
                {
                    // Each failed attempt overwrites errMsg, so after all attempts fail it holds
                    // the last error.
                    errMsg = "ckSharepoint.Connect: " + ex.Message;
                    ckConfig.TrackLog("ckSharepoint.Connect", ckConfig.LogWarn, $"Intento {attempt}: {ex.Message}");
                    ctx?.Dispose();
                }
            }
            return false;
        }

        /// <summary>Connects with the SecFile's settings; its connection mode and site come back in connectionMode and siteUrl
        /// (optional for VB callers, as is noRetries).</summary>
        public bool Connect(string secFileName, ref ClientContext clientContext, [Optional, DefaultParameterValue(1)] int noRetries, ref string errMsg,
            [Optional] ref int connectionMode, [Optional] ref string siteUrl)
        {
            var sec = new Security.SecFileSharepoint();
            if (!sec.getObject(secFileName))
            {
                errMsg = "ckSharepoint.Connect: no se pudo leer el SecFile " + secFileName;
                return false;
            }
            // These are set before connecting, so the caller gets the mode and site even when the
            // connection fails.
            connectionMode = sec.connType;
            siteUrl = sec.siteEndpoint;
            return Connect(sec.connType, sec.tokenEndpoint, sec.DefaultAADAppIdDecrypted, sec.siteEndpoint, sec.UserIdDecrypted, sec.UserPwdDecrypted,
                ref clientContext, noRetries, ref errMsg);
        }

        /// <summary>OAuth2 password grant at the SecFile's token endpoint, for the site's resource.</summary>
        private static string AcquireToken(string tokenEndpoint, string appId, string user, string pass, string siteUrl)
        {
            if (string.IsNullOrWhiteSpace(tokenEndpoint)) throw new InvalidOperationException("falta el endpoint de token.");
            var origin = new Uri(siteUrl).GetLeftPart(UriPartial.Authority);
            using var http = new HttpClient { Timeout = TimeSpan.FromSeconds(60) };
            var form = new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["grant_type"] = "password", ["client_id"] = appId ?? "", ["username"] = user ?? "", ["password"] = pass ?? "",
                ["scope"] = origin + "/.default", ["resource"] = origin
            });
            // The call blocks until the POST finishes or the 60-second timeout ends.
            var resp = http.PostAsync(tokenEndpoint, form).ConfigureAwait(false).GetAwaiter().GetResult();
            var body = resp.Content.ReadAsStringAsync().ConfigureAwait(false).GetAwaiter().GetResult();
            // The error message carries the HTTP status and the response body.
            if (!resp.IsSuccessStatusCode) throw new InvalidOperationException($"token HTTP {(int)resp.StatusCode}: {body}");
            // A response with no access_token throws; in Connect this becomes a failed attempt.
            return (string)JObject.Parse(body)["access_token"] ?? throw new InvalidOperationException("la respuesta no trae access_token.");
        }

        public class CommonFunctions
        {
            /// <summary>Uploads a file as a stream into the library's root folder and returns the new document.</summary>
            public Microsoft.SharePoint.Client.File UploadDocumentContentStream(ClientContext clientContext, string libraryName, string filePath, string fileName, bool overwrite)
            {
                // The stream stays open until the method returns, so ExecuteQuery can still read
                // it.
                using var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read);
                var info = new FileCreationInformation { ContentStream = fs, Url = fileName, Overwrite = overwrite };
                // The library is found by its title, and the new file name is relative to the root
                // folder; if overwrite is false and the file already exists, ExecuteQuery fails.
                var file = clientContext.Web.Lists.GetByTitle(libraryName).RootFolder.Files.Add(info);
                clientContext.Load(file);
                clientContext.ExecuteQuery();
                return file;
            }
        }
    }
}
