/*
 * Connects the capture program to Azure sign-in through MSAL, to Microsoft Graph mail and to a
 * computer-vision OCR API. GetCredentials resolves an Azure SecFile, decrypts its settings and
 * gets a token by one of three MSAL flows. Tokens are kept in a static, lock-guarded cache that
 * later calls reuse until they near expiry. MailProcess runs the mail path in a fixed order:
 * credentials, then MailDownload, which saves unread messages of one folder as .eml files and
 * deletes them or marks them read, then MailCaptureFromFileSystem, which turns every .eml in the
 * download folder into batch documents through MailEML2Batch and AddFieldAndData.
 * CognitiveServiceComputerVision posts a file to the OCR API and rebuilds the returned words as
 * page, line and word boxes scaled to 0..10000.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Dralanex.Capture;

namespace Functions
{
    public static class ckAzure
    {
        /// <summary>
        /// Token cache shared by every caller of this static class. Each key is a whole MSAL
        /// result, so its ExpiresOn stays at hand, and each value is the SecFile name it was
        /// obtained for. TokenGet and TokenAdd lock on this dictionary.
        /// </summary>
        private static Dictionary<Microsoft.Identity.Client.AuthenticationResult, string> listOftokens = new Dictionary<Microsoft.Identity.Client.AuthenticationResult, string>();

        /// <summary>Graph host; the general setting AzureGraphUrl (e.g. a stand-in on this machine) replaces it.</summary>
        private static string GraphUrl { get { ckConfig.ConfigGeneralSettingsGet("AzureGraphUrl", out string url, "https://graph.microsoft.com"); return url.TrimEnd('/'); } }
        /// <summary>Sign-in host; the general setting AzureLoginUrl (an https stand-in on this machine) replaces it, and then MSAL asks no instance discovery.</summary>
        private static string LoginUrl { get { ckConfig.ConfigGeneralSettingsGet("AzureLoginUrl", out string url, "https://login.microsoftonline.com"); return url.TrimEnd('/'); } }

        /// <summary>
        /// Makes a value fit into the '|'-separated field list built by MailEML2Batch. '|' becomes
        /// a space, CR is dropped, LF becomes a space, and square brackets become parentheses. A
        /// null or empty input yields "".
        /// </summary>
        internal static string SanitizeForLog(string sIn)
        {
            if (string.IsNullOrEmpty(sIn))
                return "";
            // Example: "a|b\r\n[MAIL_TO]" becomes "a b (MAIL_TO)". Brackets are rewritten because
            // MailEML2Batch substitutes placeholders one after another on the same string. A
            // subject that contained "[MAIL_DATE]" would otherwise be replaced by a later step.
            return sIn.Replace("|", " ")
                      .Replace("\r", "")
                      .Replace("\n", " ")
                      .Replace("[", "(")
                      .Replace("]", ")");
        }


        /// <summary>
        /// Looks up a cached access token for secFile and purges entries that are expired or close
        /// to expiry in the same pass. The name is compared exactly as the caller passes it.
        /// </summary>
        public static bool TokenGet(string secFile, ref string token)
        {
            lock (listOftokens)
            {
                // Stale keys are only collected here. Removing them while the foreach runs would
                // make the dictionary enumerator throw InvalidOperationException.
                var removeExpiredEntries = new List<Microsoft.Identity.Client.AuthenticationResult>();

                try
                {
                    foreach (var entry in listOftokens)
                    {
                        // An entry is dropped once its expiry lies less than two minutes ahead,
                        // so a token that has expired or is about to expire is never returned.
                        // The scan runs over every entry, and when several match secFile the last
                        // one in enumeration order is returned.
                        if (entry.Key.ExpiresOn < DateTime.UtcNow.AddMinutes(2))
                        {
                            removeExpiredEntries.Add(entry.Key);
                        }
                        else if (entry.Value == secFile)
                        {
                            token = entry.Key.AccessToken.ToString();
                        }
                    }

                    // The result depends only on whether token is non-empty after the scan. A
                    // caller therefore has to pass an empty token to learn whether a match was
                    // found.
                    if (string.IsNullOrEmpty(token))
                        return false;
                    return true;
                }
                catch (Exception ex)
                {
                    ckConfig.TrackEx(ex, 1, "", "TokenGet");
                    return false;
                }
                finally
                {
                    // The purge runs in finally, after enumeration has finished, so stale entries
                    // are removed on the success path and on the exception path alike.
                    foreach (var guid in removeExpiredEntries)
                    {
                        try
                        {
                            listOftokens.Remove(guid);
                        }
                        catch (Exception ex)
                        {
                            ckConfig.TrackEx(ex, 1, "", "TokenGet");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Dictionary.Add throws on a key that is already present. That exception is logged and
        /// turned into false, which is why GetCredentials checks ContainsKey first.
        /// </summary>
        public static bool TokenAdd(Microsoft.Identity.Client.AuthenticationResult tokenResult, string secFile)
        {
            try
            {
                lock (listOftokens)
                {
                    listOftokens.Add(tokenResult, secFile);
                }
                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "TokenAdd");
                return false;
            }
        }

        /// <summary>
        /// Returns a Graph access token for a SecFile and reports problems through errMsg. It tries
        /// the cache first. On a miss it loads Root\SecFiles\Azure\&lt;name&gt;.cfg, decrypts the
        /// tenant, app and method-specific secrets, and runs the MSAL flow the file names. Any
        /// token obtained is cached in finally.
        /// </summary>
        public static bool GetCredentials(string secFile, ref string token, ref string errMsg)
        {
            Microsoft.Identity.Client.AuthenticationResult azureToken = null;
            try
            {
                // The cache is checked with the name exactly as given, before the "[SecFile]:"
                // prefix is stripped or a default file is chosen.
                if (TokenGet(secFile, ref token))
                    return true;

                // Accepts both "[SecFile]:Name" and "Name". The surrounding whitespace is trimmed
                // as well.
                secFile = secFile.Replace("[SecFile]:", "").Trim();

                Functions.Security.SecFileAzure azureSecFile = new Functions.Security.SecFileAzure();

                // An empty name falls back to the first SecFile that getList returns. An empty
                // list is reported as an error and no token is requested.
                if (string.IsNullOrEmpty(secFile))
                {
                    var list = azureSecFile.getList();

                    if (list.Count > 0)
                        secFile = list[0];
                    else
                    {
                        errMsg = "Azure: no SecFile configured!";
                        return false;
                    }
                        
                }

                // Only the existence of the .cfg file is checked here. Reading and decrypting it
                // happen below, and any exception they raise goes to the outer catch.
                if (!File.Exists(ckConfig.RootPathGet() + @"\SecFiles\Azure\" + secFile + ".cfg"))
                {
                    errMsg = "SecFile not found: " + secFile;
                    return false;
                }

                azureSecFile.getObject(secFile, true);

                // Every SecFile field is stored encrypted. Each one is decrypted just before use,
                // and only the fields that the chosen method needs are decrypted at all.
                string tenantId = Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.tenantId);
                string appId = Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.appId);

                // The method string must match one of the three case labels exactly. Any other
                // value, including a different letter case, ends with the "Invalid method" error.
                switch (azureSecFile.method)
                {
                    case "AcquireTokenForClient":
                        if (!AcquireTokenForClient(tenantId, appId, Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.clientSecret), ref azureToken, ref errMsg))
                            return false;

                        break;

                    case "AcquireTokenByUsernamePassword":
                        if (!AcquireTokenByUsernamePassword(tenantId, appId, Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.redirectUri), Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.userID), Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.userPass), ref azureToken, ref errMsg))
                            return false;

                        break;

                    case "GetClientAppTokenUserInteractive":
                        if (!GetClientAppTokenUserInteractive(tenantId, appId, Functions.Security.Secrets.DecryptSecFileCbc(azureSecFile.redirectUri), ref azureToken, ref errMsg))
                            return false;

                        break;

                    default:
                        errMsg = "Invalid method of adquiring token: " + secFile;
                        return false;
                }

                // From here on, the switch has ensured that azureToken was set by one of the
                // acquire methods.
                token = azureToken.AccessToken.ToString();
                if (ckConfig.GetLogLevel() >= 5)
                {
                    try
                    {
                        // At log level 5 or above, the JWT payload is decoded and logged. Index 1
                        // of the dot-split token is the payload.
                        string tokenBody = azureToken.AccessToken.Split('.')[1]; // 0=header, 2=signature
                        // The payload is base64url, which uses '-' and '_'.
                        // Convert.FromBase64String expects '+' and '/' and a length that is a
                        // multiple of 4.
                        tokenBody = tokenBody.Replace('-', '+').Replace('_', '/');
                        // The padding rule is (4 - len % 4) % 4. A 10-character body gets 2 '='
                        // and becomes 12 characters. A 12-character body gets 0.
                        tokenBody = tokenBody.PadRight(tokenBody.Length + (4 - tokenBody.Length % 4) % 4, '=');
                        var tokenBodyData = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(tokenBody));
                        ckConfig.TrackLog("ckAzure", 5, "tokenClaims " + tokenBodyData);
                    }
                    catch (Exception dbgEx)
                    {
                        ckConfig.TrackLog("ckAzure", 5, "tokenClaims decode failed: " + dbgEx.Message);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "GetCredentials");
                errMsg = "Azure.getSecFile: " + ex.Message;
                return false;
            }
            finally
            {
                // Caching happens in finally, so a token is stored even if the debug logging or a
                // later step throws. It is stored under the resolved secFile name, after prefix
                // stripping or defaulting.
                if (azureToken != null)
                {
                    if (!listOftokens.ContainsKey(azureToken))
                        TokenAdd(azureToken, secFile);
                }
            }

        }

        /// <summary>
        /// Client-credentials flow: the app signs in with its own secret, and no user is involved.
        /// The authority is LoginUrl/tenant/v2.0.
        /// </summary>
        public static bool AcquireTokenForClient(string tenantId, string appId, string clientSecret, ref Microsoft.Identity.Client.AuthenticationResult azureToken, ref string errMsg)
        {
            try
            {
                // Instance discovery is enabled only when LoginUrl is the public default host. The
                // scope asks for the app's configured Graph permissions at the public Graph host,
                // even when GraphUrl points elsewhere. GetAwaiter().GetResult() blocks the thread
                // and rethrows the original exception instead of an AggregateException.
                var resultTokenBytes = Microsoft.Identity.Client.ConfidentialClientApplicationBuilder.Create(appId)
                    .WithClientSecret(clientSecret)
                    .WithAuthority($"{LoginUrl}/{tenantId}/v2.0", true).WithInstanceDiscovery(LoginUrl == "https://login.microsoftonline.com")
                    .Build().AcquireTokenForClient(new[] { @"https://graph.microsoft.com/.default" })
                    .ExecuteAsync().GetAwaiter().GetResult();

                azureToken = resultTokenBytes;
                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "AcquireTokenForClient");
                errMsg = "Azure.getAppClientToken: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Username/password flow through a public client app, with the tenant set on the request.
        /// The scope is the same .default Graph scope used by the client-credentials flow.
        /// </summary>
        public static bool AcquireTokenByUsernamePassword(string tenantId, string appId, string redirectUri, string userName, string userPass, ref Microsoft.Identity.Client.AuthenticationResult azureToken, ref string errMsg)
        {
            try
            {
                Microsoft.Identity.Client.AuthenticationResult resultToken = Microsoft.Identity.Client.PublicClientApplicationBuilder.Create(appId)
                    .WithRedirectUri(redirectUri)
                    .Build().AcquireTokenByUsernamePassword(new[] { "https://graph.microsoft.com/.default" }, userName, userPass)
                    .WithTenantId(tenantId)
                    .ExecuteAsync().GetAwaiter().GetResult();

                azureToken = resultToken;
                return true;
            }
            catch (Exception ex)
            {
                // Any failure of the password flow falls back to interactive sign-in, unless the
                // process runs as a service. The interactive error text is collected in
                // TryInteract and appended to errMsg. When running as a service, the && stops
                // before the interactive call, so TryInteract stays "".
                string TryInteract = "";
                if (ckConfig.runningAsService == false && GetClientAppTokenUserInteractive(tenantId, appId, redirectUri, ref azureToken, ref TryInteract))
                {
                    return true;
                }
                ckConfig.TrackEx(ex, 1, "", "AcquireTokenByUsernamePassword");
                errMsg = "Azure.GetClientAppTokenUser: " + ex.Message + "TryInteract: " + TryInteract;
                return false;
            }
        }

        /// <summary>
        /// Interactive sign-in needs a user session, so it is refused when running as a service. It
        /// requests only the Mail.ReadWrite scope.
        /// </summary>
        public static bool GetClientAppTokenUserInteractive(string tenantId, string appId, string redirectUri, ref Microsoft.Identity.Client.AuthenticationResult azureToken, ref string errMsg)
        {
            try
            {
                if (ckConfig.runningAsService == true)
                {
                    errMsg = "Interactive Azure token can not be done while running as a service";
                    return false;
                }
                // The authority is fixed to the Azure public cloud for the tenant, so the
                // AzureLoginUrl setting has no effect on this flow.
                var msalPublicClient = Microsoft.Identity.Client.PublicClientApplicationBuilder.Create(appId)
                    .WithTenantId(tenantId)
                    .WithRedirectUri(redirectUri)
                    .WithAuthority(Microsoft.Identity.Client.AzureCloudInstance.AzurePublic, tenantId)
                    .Build();

                var scopes = new string[] { "Mail.ReadWrite" };

                var resultToken = msalPublicClient.AcquireTokenInteractive(scopes)
                    .WithTenantId(tenantId)
                    .ExecuteAsync().GetAwaiter().GetResult();

                azureToken = resultToken;
                return true;
            }
            catch (Exception ex)
            {
                errMsg = "Azure.GetClientAppTokenUser: " + ex.Message;
                ckConfig.TrackEx(ex, 1, "", "GetClientAppTokenUserInteractive");
                return false;
            }
        }

        /// <summary>
        /// Convenience overload: it validates the mailbox, gets a token from the SecFile and fills
        /// folderList through the token overload. The raw response text is discarded.
        /// </summary>
        public static bool MailGetFolders(string secFile, string mailboxName, Dictionary<string, string> folderList, ref string errMsg)
        {
            string token = "";
            string responseStr = "";

            if (string.IsNullOrEmpty(mailboxName))
            {
                errMsg = "invalid mailboxName provided!";
                return false;
            }

            if (!GetCredentials(secFile, ref token, ref errMsg))
                return false;

            if (!MailGetFolders(token, mailboxName, folderList, ref responseStr, ref errMsg))
                return false;

            return true;
        }

        /// <summary>
        /// Fills folderList with folder id as key and display name as value, across every result
        /// page. Entries already in the dictionary are kept, so the first display name seen for an
        /// id wins.
        /// </summary>
        public static bool MailGetFolders(string token, string mailboxName, Dictionary<string, string> folderList, ref string responseStr, ref string errMsg)
        {
            try
            {
                // includeHiddenFolders lists hidden folders too. $top=100 limits each page, and
                // the remaining folders arrive through next links.
                string webNodeRequestUri = GraphUrl + @"/v1.0/users/" + mailboxName + "/mailFolders?includeHiddenFolders=true&$top=100";
                while (!string.IsNullOrEmpty(webNodeRequestUri))
                {
                    if (!ckServices.ServiceManager.RestEngineExecute(webNodeRequestUri, "", token, "GET", null, "", "", 0, ref responseStr, ref errMsg))
                        return false;

                    var results = Newtonsoft.Json.Linq.JObject.Parse(responseStr);

                    // A folder without an "id" yields a null key. ContainsKey then throws
                    // ArgumentNullException, which the catch reports as a failure for the whole
                    // mailbox.
                    foreach (var folder in (Newtonsoft.Json.Linq.JArray)results["value"])
                    {
                        var folderID = folder["id"]?.ToString();
                        var displayName = folder["displayName"]?.ToString();
                        if (!folderList.ContainsKey(folderID))
                            folderList.Add(folderID, displayName);
                    }

                    // Graph puts "@odata.nextLink" only on pages that have more results. On the
                    // last page it is null, and the while condition then ends the loop.
                    webNodeRequestUri = results["@odata.nextLink"]?.ToString();
                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailGetFolders");
                errMsg = "Azure.getMailFolders: Failed for mailbox " + mailboxName + " Err: " + ex.Message;
                return false;
            }
        }


        /// <summary>
        /// Appends the ids of messages in one folder whose isRead is not true. Ids already in the
        /// caller's mailId list are left in place.
        /// </summary>
        public static bool MailGetUnread(string token, string mailboxName, string mailFolderID, int noItems, List<string> mailId, ref string responseStr, ref string errMsg)
        {
            try
            {
                // The request's bool result is not checked. Success rests on responseStr parsing
                // as a JSON object with a "value" array, and a parse failure lands in the catch.
                // Only this one response is read, and no next link is followed.
                ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages?$filter=isRead+ne+true&top={noItems}", "", token, "GET", null, "", "", 0, ref responseStr, ref errMsg);

                Newtonsoft.Json.Linq.JArray extractedMails = (Newtonsoft.Json.Linq.JArray)((Newtonsoft.Json.Linq.JObject)Newtonsoft.Json.JsonConvert
                                                .DeserializeObject(responseStr)).SelectToken("value");
                for (int iMail = 0; iMail < extractedMails.Count; iMail++)
                {
                    mailId.Add(extractedMails[iMail].SelectToken("id").ToString());
                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailGetUnread");
                errMsg = "Azure.MailGetUnread: Failed for mailbox " + mailboxName + " Err: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Fetches a message's raw MIME text ($value) and saves it as
        /// downloadPath\&lt;messageID&gt;.eml after MimeKit has parsed it.
        /// </summary>
        public static bool MailDownload(string token, string mailboxName, string messageID, string downloadPath, ref string responseStr, ref string errMsg)
        {
            try
            {
                ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/messages/" + messageID + @"/$value", "", token, "GET", null, "", "", 0, ref responseStr, ref errMsg);

                // The response text is re-encoded as UTF-8 so MimeKit can read it from a stream. A
                // null response is treated as "". The request's own bool result is not checked, so
                // a failed request shows up as a MimeKit error or a missing file, which the caller
                // checks.
                using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(responseStr ?? "")))
                {
                    var mimeMessage = MimeKit.MimeMessage.Load(stream);
                    mimeMessage.WriteTo(Path.Combine(downloadPath, messageID + ".eml"));
                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailDownload");
                errMsg = "Azure.MailGetUnread: Failed for mailbox " + mailboxName + " Err: " + ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Deletes a message addressed by both folder id and message id. On failure, errMsg is
        /// replaced with the message id and the response text.
        /// </summary>
        public static bool MailDelete(string token, string mailboxName, string mailFolderID, string messageID, ref string responseStr, ref string errMsg)
        {
            try
            {
                // Success is the call's own result: Graph answers 204 No Content, with an empty body. Any other
                // answer is reported as a failure with its response text.
                if (ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages/{messageID}", "", token, "DELETE", null, "", "", 0, ref responseStr, ref errMsg))
                    return true;
                else
                {
                    errMsg = "Error deleting mail MsgId: " + messageID + " Response:" + responseStr;
                    return false;
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailDelete");
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err:" + messageID + " Err:" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// PATCHes arbitrary message properties. It builds the JSON body by hand from changes,
        /// where each key becomes a property name.
        /// </summary>
        public static bool MailUpdate(string token, string mailboxName, string mailFolderID, string messageID, Dictionary<string, string> changes, ref string responseStr, ref string errMsg)
        {
            try
            {
                string paramJson = "";
                foreach (var kvp in changes)
                {
                    // A value that starts with "{" is inserted as a JSON object. Any other value
                    // is wrapped in quotes as a string without escaping. Example: {subject:"Hi",
                    // body:"{\"ContentType\":\"Html\"}"} gives {"subject": "Hi","body":
                    // {"ContentType":"Html"}}.
                    if (kvp.Value.StartsWith("{"))
                        paramJson += "\"" + kvp.Key + "\": " + kvp.Value + ","; 
                    else
                        paramJson += "\"" + kvp.Key + "\": \"" + kvp.Value + "\",";
                }
                // Remove drops the trailing comma left by the loop. An empty changes dictionary
                // makes paramJson "", Remove(-1) then throws ArgumentOutOfRangeException, and the
                // catch returns false.
                string sParams = "{" + paramJson.Remove(paramJson.Length - 1) + "}";
                
                if (ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages/{messageID}", "", token, "PATCH", null, sParams, "", 0, ref responseStr, ref errMsg))
                    return true;
                else
                {
                    errMsg = "Error updating MsgId: " + messageID + " Response:" + responseStr;
                    return false;
                }
                    
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailUpdate");
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err:" + messageID + " Err:" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Marks one message as read with a fixed PATCH body. MailDownload uses it for both the
        /// "markRead" and "replyDraft" actions.
        /// </summary>
        public static bool MailMarkRead(string token, string mailboxName, string mailFolderID, string messageID, ref string responseStr, ref string errMsg)
        {
            try
            {
                string paramJson = "{\"isRead\": \"true\"}";
                
                if (ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages/{messageID}", "", token, "PATCH", null, paramJson, "", 0, ref responseStr, ref errMsg))
                    return true;
                else
                {
                    errMsg = "Error setting mail as read. MsgId: " + messageID + " Response:" + responseStr;
                    return false;
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailMarkRead");
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err:" + messageID + " Err:" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Gets a token from the SecFile and then sends through MailSend. Only credential errors
        /// get the "AzureMail: " prefix.
        /// </summary>
        public static bool MailSendWithSecFile(string secFile, string mailboxName, string emailSubject, string emailBody, string emailTo, string emailCc, string emailBcc, string filePathAttachment, string bodyContentType, ref string responseStr, ref string errMsg)
        {
            string token = "";

            if (!GetCredentials(secFile, ref token, ref errMsg))
            {
                errMsg = "AzureMail: " + errMsg;
                return false;
            }

            return MailSend(token, mailboxName, emailSubject, emailBody, emailTo, emailCc, emailBcc, filePathAttachment, bodyContentType, ref responseStr, ref errMsg);

        }

        /// <summary>
        /// Sends a mail through Graph sendMail from mailboxName. Recipients, body and an optional
        /// single file attachment go into one JSON message. This method has no try/catch, so
        /// exceptions such as an unreadable attachment file reach the caller.
        /// </summary>
        public static bool MailSend(string token, string mailboxName, string emailSubject, string emailBody, string emailTo, string emailCc, string emailBcc, string filePathAttachment, string bodyContentType, ref string responseStr, ref string errMsg)
        {
            string webNodeRequestUri = GraphUrl + @"/v1.0/users/" + mailboxName + "/sendMail";
            string emailJsonResponse = "";

            // The comparison is case-sensitive. Only "Text" and "HTML" pass unchanged, and
            // anything else, "html" included, becomes "HTML".
            if ((bodyContentType != "Text") && (bodyContentType != "HTML"))
                bodyContentType = "HTML";

            var toRecipients = string.IsNullOrEmpty(emailTo) ? null : emailTo.Split(';').Where(t => !string.IsNullOrEmpty(t)).Select(t => new
            {
                emailAddress = new { address = t }
            }).ToArray();

            var ccRecipients = string.IsNullOrEmpty(emailCc) ? null : emailCc.Split(';').Where(t => !string.IsNullOrEmpty(t)).Select(t => new
            {
                emailAddress = new { address = t }
            }).ToArray();

            var bccRecipients = string.IsNullOrEmpty(emailBcc) ? null : emailBcc.Split(';').Where(t => !string.IsNullOrEmpty(t)).Select(t => new
            {
                emailAddress = new { address = t }
            }).ToArray();

            object[] arrayAttachment;
            if (!string.IsNullOrEmpty(filePathAttachment))
            {
                // The whole file is read into memory and sent inline as base64 contentBytes, so
                // the file size directly sets the request size.
                string base64file = Convert.ToBase64String(File.ReadAllBytes(filePathAttachment));
                // The placeholder property name stands in for "@odata.type", which cannot be a C#
                // identifier. It is swapped in by text replacement after serialization.
                var oAttachment = new { odata_typeReplaceDralanex587 = "#microsoft.graph.fileAttachment", name = @Path.GetFileName(filePathAttachment), contentBytes = base64file };
                arrayAttachment = new[] { oAttachment };
            }
            else
                arrayAttachment = new object[] { };

            var email = new
            {
                message = new
                {
                    subject = emailSubject,
                    body = new
                    {
                        contentType = bodyContentType,
                        content = emailBody
                    },
                    toRecipients = toRecipients == null || toRecipients.Length == 0 ? new object[] { } : toRecipients,
                    ccRecipients = ccRecipients == null || ccRecipients.Length == 0 ? new object[] { } : ccRecipients,
                    bccRecipients = bccRecipients == null || bccRecipients.Length == 0 ? new object[] { } : bccRecipients,
                    attachments = arrayAttachment
                }
            };

            // The replacement runs on the whole JSON text. A subject or body containing the
            // placeholder name would be rewritten as well.
            emailJsonResponse = Newtonsoft.Json.JsonConvert.SerializeObject(email).Replace("odata_typeReplaceDralanex587", "@odata.type");

            if (ckServices.ServiceManager.RestEngineExecute(webNodeRequestUri, "", token, "POST", null, emailJsonResponse, "", 0, ref responseStr, ref errMsg))
            {
                // Success needs both a successful call and an empty response body. Any returned
                // text is treated as an error and copied into errMsg.
                if (responseStr == "")
                {
                    return true;
                }
                else
                {
                    errMsg = "Error creating mail. Response:" + responseStr;
                    return false;
                }
            }
            else
            {
                errMsg = "Error creating mail. Response:" + responseStr;
                return false;
            }
        }

        public static bool MailReplyDraft(string token, string mailboxName, string mailFolderID, string messageID, string replyBody, ref string responseStr, ref string errMsg)
        {
            try
            {
                // A reply draft counts as created by the call's own result: Graph answers 201 Created with the
                // new draft message. The draft's body (in Drafts) is then patched with HTML content whose
                // text is JSON-escaped by JsonConvert.ToString.
                if (ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages/{messageID}/createReply", "", token, "POST", null, "", "", 0, ref responseStr, ref errMsg))
                {
                    Dictionary<string, string> jsonProperties = new Dictionary<string, string>();
                    // The body value starts with "{", so MailUpdate inserts it as a JSON object.
                    // JsonConvert.ToString yields a quoted, escaped JSON string literal of
                    // replyBody.
                    jsonProperties.Add("body", "{\"ContentType\": \"Html\",\"Content\": " + Newtonsoft.Json.JsonConvert.ToString(replyBody) + "}");

                    // The draft's id comes from the createReply response. responseStr and errMsg
                    // are then overwritten by the PATCH, whose result is not checked, so true is
                    // returned once the draft exists.
                    MailUpdate(token, mailboxName, "drafts", (string)Newtonsoft.Json.Linq.JObject.Parse(responseStr)["id"], jsonProperties, ref responseStr, ref errMsg);

                    return true;
                }
                else
                {
                    errMsg = "Error setting mail as read. MsgId: " + messageID + " Response:" + responseStr;
                    return false;
                }
            }
            catch (Exception ex)
            {
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err:" + messageID + " Err:" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Posts to the message's /reply endpoint. Unlike the other calls, the fixed JSON text is
        /// passed as the second argument and the body argument is left empty.
        /// </summary>
        public static bool MailReply(string token, string mailboxName, string mailFolderID, string messageID, ref string responseStr, ref string errMsg)
        {
            try
            {
                string paramJson = "{\"message\":{\"toRecipients\":{\"emailAddress\": {\"address\":\"reply.user@mail.example\",\"name\":\"Alex Sample\"}},\"emailAddress\":{\"address\":\"reply.user@mail.example\",\"name\":\"Jamie Sample\"}}]},\"comment\": \"Alex, Jamie, would you name the group please?\"}";

                ckServices.ServiceManager.RestEngineExecute(GraphUrl + $@"/v1.0/users/{mailboxName}/mailFolders/{mailFolderID}/messages/{messageID}/reply", paramJson, token, "POST", null, "", "", 0, ref responseStr, ref errMsg);
                // The request's bool result is ignored. Success is recognised only when
                // responseStr is exactly "Created".
                if (responseStr == "Created")
                    return true;
                else
                {
                    errMsg = "Error setting mail as read. MsgId: " + messageID + " Response:" + responseStr;
                    return false;
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailReply");
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err:" + messageID + " Err:" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Adds one .eml file to the batch. The message itself becomes a document when EML or ALL
        /// is accepted, and each accepted attachment becomes a document too. Every document gets
        /// the field values built from ckfieldsInstructions, and the full HTML and text bodies are
        /// written as raw fields.
        /// </summary>
        public static bool MailEML2Batch(string pathEML, DraviVo.ThBatch ckBatch, string ckfieldsInstructions, string acceptedFiles, string pdfRenderizationFormat, ref string errMsg)
        {
            // Each call gets its own temp folder named with a new GUID, so parallel calls do not
            // collide. The finally block deletes the folder with everything in it.
            string tempFolderPath = ckConfig.RootPathGet() + @"\Temp\EmailDownload" + Guid.NewGuid() + @"\";

            MimeKit.MimeMessage eml = null;
            try
            {
                if (string.IsNullOrEmpty(acceptedFiles))
                {
                    acceptedFiles = "|ALL|";
                }
                else
                {
                    // A comma list is turned into a '|'-delimited list so exact entries can be
                    // found with Contains. "PDF,TIF" becomes "|PDF|TIF|".
                    // MailCaptureFromFileSystem's default "|ALL|" becomes "||ALL||", which still
                    // contains "|ALL|". Entries are compared with upper-case extensions, so they
                    // must be upper case to match.
                    acceptedFiles = "|" + acceptedFiles.Replace(",", "|").Replace("\n", "").Replace("\r", "") + "|";
                }

                if (string.IsNullOrEmpty(ckfieldsInstructions))
                {
                    ckfieldsInstructions = "MAIL_ID=[MAIL_ID]|MAIL_FROM=[MAIL_FROM]|MAIL_FROM_EMAIL=[MAIL_FROM_EMAIL]|MAIL_TO=[MAIL_TO]|MAIL_DATE=[MAIL_DATE]|MAIL_SUBJECT=[MAIL_SUBJECT]|MAIL_PREVIEW=[MAIL_BODY_PREVIEW]|MAIL_BODY_TEXT=[MAIL_BODY_TEXT]|MAIL_BODY_HTML=[MAIL_BODY_HTML]|MAIL_ATTACH_TYPE=[MAIL_ATTACH_TYPE]|MAIL_ATTACH_NAME=[MAIL_ATTACH_NAME]";
                }
                // Line breaks are removed so instructions can be written over several lines. The
                // result is a single '|'-separated list of LABEL=[PLACEHOLDER] entries.
                ckfieldsInstructions = ckfieldsInstructions.Replace("\n", "").Replace("\r", "");

                eml = MimeKit.MimeMessage.Load(pathEML);

                // Body fields are taken out of the instructions and written raw later
                string eValueMailHTML = ckAzure.sGetAndRemove(ref ckfieldsInstructions, "[MAIL_BODY_HTML]");
                string eValueMailText = ckAzure.sGetAndRemove(ref ckfieldsInstructions, "[MAIL_BODY_TEXT]");

                // Standardc fields:
                string eFields = ckfieldsInstructions;

                // Every header value goes through SanitizeForLog before insertion, so it cannot
                // add '|' separators or bracketed placeholders that a later Replace would expand.
                eFields = eFields.Replace("[MAIL_ID]", ckAzure.SanitizeForLog(eml.MessageId ?? ""));
                eFields = eFields.Replace("[MAIL_FROM]", ckAzure.SanitizeForLog(eml.From.ToString()));
                // MAIL_FROM holds the whole From list as text, while MAIL_FROM_EMAIL holds only
                // the first mailbox's address, or "" when there is none.
                var eFrom = eml.From.Mailboxes.FirstOrDefault()?.Address ?? "";
                eFields = eFields.Replace("[MAIL_FROM_EMAIL]", ckAzure.SanitizeForLog(eFrom));
                eFields = eFields.Replace("[MAIL_TO]", ckAzure.SanitizeForLog(eml.To.ToString()));
                eFields = eFields.Replace("[MAIL_CC]", ckAzure.SanitizeForLog(eml.Cc.ToString()));
                eFields = eFields.Replace("[MAIL_BCC]", ckAzure.SanitizeForLog(eml.Bcc.ToString()));
                // The date is formatted from the Date header as year-month-day, without time or
                // offset.
                eFields = eFields.Replace("[MAIL_DATE]", eml.Date.ToString("yyyy-MM-dd"));
                eFields = eFields.Replace("[MAIL_SUBJECT]", ckAzure.SanitizeForLog(eml.Subject));
                string eBodyPlain = ckAzure.ReadEmailBodyPlain(eml);

                if (!string.IsNullOrEmpty(eBodyPlain))
                {
                    // The preview is at most the first 100 characters of the plain body. A
                    // 40-character body is used whole, and an empty body gives "".
                    int iSizeOfPreview = Math.Min(100, eBodyPlain.Length);
                    eFields = eFields.Replace("[MAIL_BODY_PREVIEW]", ckAzure.SanitizeForLog(eBodyPlain.Substring(0,iSizeOfPreview)));
                }
                else
                {
                    eFields = eFields.Replace("[MAIL_BODY_PREVIEW]", "");
                }

                string eBodyHtml = ckAzure.ReadEmailBodyHtml(eml);
                Dictionary<string, string> dEmailBodyFields = new Dictionary<string, string>();
                // These raw fields are keyed by the label that sGetAndRemove returned, for example
                // "MAIL_BODY_HTML". A field is only written if its placeholder was present in the
                // instructions.
                if (!string.IsNullOrEmpty(eValueMailHTML))
                    dEmailBodyFields[eValueMailHTML] = eBodyHtml ?? "";
                if (!string.IsNullOrEmpty(eValueMailText))
                    dEmailBodyFields[eValueMailText] = eBodyPlain ?? "";

                if (ckConfig.GetLogLevel() >= 5)
                {
                    ckConfig.TrackLog("ckAzure", 5,
                        $"MailEML2Batch root={eml.Body?.ContentType?.MimeType} " +
                        $"htmlLen={(eBodyHtml ?? "").Length} textLen={(eBodyPlain ?? "").Length} " +
                        $"htmlField='{eValueMailHTML}' parts={string.Join(",", eml.BodyParts.Select(p => p.ContentType.MimeType))}");
                }

                // bInputCutEachDocument makes AddFile split each input into its own documents.
                // AddFieldAndData therefore writes fields to every document that a file adds.
                var captureInstructions = new CaptureFileSystemSettings("");
                captureInstructions.bInputCutEachDocument = true;
                captureInstructions.sPDFRenderizationFormat = pdfRenderizationFormat;


                // For the message itself, MAIL_ATTACH_NAME is empty, the extension is ".eml" and
                // the type is EML. This lets later steps tell it apart from its attachments.
                if (acceptedFiles.Contains("|ALL|") || acceptedFiles.Contains("|EML|"))
                {
                    // Agregar el email original como un documento 
                    string eFields2 = eFields;
                    eFields2 = eFields2.Replace("[MAIL_ATTACH_NAME]", "");
                    eFields2 = eFields2.Replace("[MAIL_ATTACH_EXTENSION]", ".eml");
                    eFields2 = eFields2.Replace("[MAIL_ATTACH_TYPE]", "EML");

                    if (!ckAzure.AddFieldAndData(ckBatch, pathEML, captureInstructions, eFields2, dEmailBodyFields, ref errMsg))
                        return false;
                }

                if (eml.Attachments.Any())
                {
                    if (!Directory.Exists(tempFolderPath))
                        Directory.CreateDirectory(tempFolderPath);

                    // Iterar sobre archivos adjuntos y agregarlos como documentos dentro del batch
                    foreach (var attachment in eml.Attachments)
                    {
                        // The name is taken from Content-Disposition and falls back to the
                        // Content-Type name parameter. An attachment without a name or without an
                        // extension is skipped, even when ALL is accepted.
                        string fileBaseName = attachment.ContentDisposition?.FileName ?? attachment.ContentType.Name;
                        string fileExtension = System.IO.Path.GetExtension(fileBaseName);
                        string fileExtension2 = (string.IsNullOrEmpty(fileExtension) ? "" : fileExtension.ToUpper().Replace(".", ""));
                        // The extension is upper-cased and stripped of its dot. "report.pdf" is
                        // matched as "|PDF|".
                        var isAcceptedFile = acceptedFiles.Contains("|ALL|") || ((fileExtension2 != "") && acceptedFiles.Contains("|" + fileExtension2 + "|"));
                        if (!string.IsNullOrEmpty(fileBaseName) && !string.IsNullOrEmpty(fileExtension) && isAcceptedFile)
                        {
                            string eFields2 = eFields;

                            eFields2 = eFields2.Replace("[MAIL_ATTACH_NAME]", ckAzure.SanitizeForLog(System.IO.Path.GetFileName(fileBaseName)));
                            eFields2 = eFields2.Replace("[MAIL_ATTACH_EXTENSION]", fileExtension);

                            // The temp file gets a GUID name with the original extension. This
                            // keeps attachment names out of the path and lets two attachments
                            // share a name.
                            string fullFileName = System.IO.Path.Combine(tempFolderPath, Guid.NewGuid() + fileExtension);
                            using (var streamTemp = File.Create(fullFileName))
                            {
                                // An attached e-mail (message/rfc822) is written out whole and
                                // typed MSGPART. Any other attachment is cast to MimePart, has its
                                // transfer encoding decoded into the file, and is typed ATTACH.
                                if (attachment is MimeKit.MessagePart rfc822)
                                {
                                    rfc822.Message.WriteTo(streamTemp);
                                    eFields2 = eFields2.Replace("[MAIL_ATTACH_TYPE]", "MSGPART");
                                }
                                else
                                {
                                    // No es un email embebido, asi ques se supone que es el archivo adjunto.
                                    var part = (MimeKit.MimePart)attachment;
                                    part.Content.DecodeTo(streamTemp);
                                    eFields2 = eFields2.Replace("[MAIL_ATTACH_TYPE]", "ATTACH");
                                }
                            }

                            // This call comes after the using block, so the temp file is complete
                            // and closed before the batch reads it. The first failing document
                            // stops the method with errMsg from AddFieldAndData.
                            if (!ckAzure.AddFieldAndData(ckBatch, fullFileName, captureInstructions, eFields2, dEmailBodyFields, ref errMsg))
                                return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailEML2Batch");
                errMsg = "Azure.MailEML2Batch: Failed for import mail. Err: " + ex.Message;
                return false;
            }
            finally
            {
                // Clean up after ourselves
                eml?.Dispose();

                // Purge the temporary files we created along the way
                if (Directory.Exists(tempFolderPath))
                    Directory.Delete(tempFolderPath, true);
            }
        }

        /// <summary>
        /// Finds the first "LABEL=VALUE" entry whose value equals eValueToRemove, ignoring case and
        /// surrounding spaces. It removes that entry from sourceString and returns its trimmed
        /// label, or "" when no entry matches. Example: "A=[X]|B=[MAIL_BODY_HTML]|C=[Y]" with
        /// "[MAIL_BODY_HTML]" leaves "A=[X]|C=[Y]" and returns "B".
        /// </summary>
        private static string sGetAndRemove(ref string sourceString, string eValueToRemove)
        {
            // This quick exit uses case-sensitive Contains, so the placeholder must appear in the
            // same case to be found at all.
            if (string.IsNullOrEmpty(sourceString) || !sourceString.Contains(eValueToRemove))
                return "";

            string labelToReturn = "";
            var parts = sourceString.Split('|');
            List<string> sOut = new List<string>();

            foreach (string part in parts)
            {
                int sEquals = part.IndexOf('=');
                if (sEquals <= 0)
                {
                    // this would happen on malformed fields like trailing "|":
                    sOut.Add(part);
                }
                else if (String.Equals(part.Substring(sEquals + 1).Trim(), eValueToRemove, StringComparison.OrdinalIgnoreCase) == true && string.IsNullOrEmpty(labelToReturn))
                {
                    labelToReturn = part.Substring(0, sEquals).Trim();
                }
                else
                {
                    sOut.Add(part);
                }
            }

            // Empty pieces, such as those from a trailing or doubled '|', are dropped when the
            // list is joined again. A later duplicate of the same placeholder stays in the list.
            sourceString = String.Join("|", sOut.Where(p => !string.IsNullOrEmpty(p)));
            return labelToReturn;
        }

        /// <summary>
        /// Finds an HTML body by falling back step by step. It tries MimeKit's HtmlBody first, then
        /// a non-attachment text/html part, then any text/html part, and finally embedded messages,
        /// searched recursively. It returns "" when none has HTML.
        /// </summary>
        private static string ReadEmailBodyHtml(MimeKit.MimeMessage eml)
        {
            if (eml == null)
                return "";

            if (!String.IsNullOrEmpty(eml.HtmlBody))
                return eml.HtmlBody;

            // 2. HTML part no adjunto
            foreach (var part in eml.BodyParts.OfType<MimeKit.TextPart>())
            {
                if (part.ContentType.IsMimeType("text", "html") && !part.IsAttachment)
                {
                    return part.Text; // Already decoded by MimeKit to UTF-8
                }
            }

            // 3. Cualquier text/html (puede tener Content-Disposition: attachment, inline, etc.)
            foreach (var part in eml.BodyParts.OfType<MimeKit.TextPart>())
            {
                if (part.ContentType.IsMimeType("text", "html"))
                {
                    return part.Text;
                }
            }

            // 4. Si el cuerpo original está dentro de un mensaje embebido message/rfc822
            foreach (var embedded in eml.BodyParts.OfType<MimeKit.MessagePart>())
            {
                // The recursion goes as deep as the nesting of message/rfc822 parts, and the first
                // embedded message with HTML wins.
                string bodyEmbedded = ckAzure.ReadEmailBodyHtml(embedded.Message);
                if (!string.IsNullOrEmpty(bodyEmbedded))
                    return bodyEmbedded;
            }

            return "";
        }

        /// <summary>
        /// Same fallback order as ReadEmailBodyHtml for text/plain, except there is no step that
        /// accepts text/plain parts marked as attachments.
        /// </summary>
        private static string ReadEmailBodyPlain(MimeKit.MimeMessage eml)
        {
            if (eml == null)
                return "";

            if (!String.IsNullOrEmpty(eml.TextBody))
                return eml.TextBody;

            foreach (var part in eml.BodyParts.OfType<MimeKit.TextPart>())
            {
                if (part.ContentType.IsMimeType("text", "plain") && !part.IsAttachment)
                {
                    return part.Text;
                }
            }

            foreach (var embedded in eml.BodyParts.OfType<MimeKit.MessagePart>())
            {
                string bodyEmbedded = ckAzure.ReadEmailBodyPlain(embedded.Message);
                if (!string.IsNullOrEmpty(bodyEmbedded))
                    return bodyEmbedded;
            }

            return "";
        }

        /// <summary>
        /// Overload without raw fields; it passes null for them.
        /// </summary>
        public static bool AddFieldAndData(DraviVo.ThBatch ckBatch, string fileName, CaptureFileSystemSettings captureInstructions, string fieldUpdateList, ref string errMsg)
        {
            return AddFieldAndData(ckBatch, fileName, captureInstructions, fieldUpdateList, null, ref errMsg);
        }

        /// <summary>
        /// Adds fileName to the batch and writes the parsed field list, then rawFields, to every
        /// document that this AddFile call created.
        /// </summary>
        public static bool AddFieldAndData(DraviVo.ThBatch ckBatch, string fileName, CaptureFileSystemSettings captureInstructions, string fieldUpdateList, Dictionary<string, string> rawFields, ref string errMsg)
        {
            // The document count is taken before AddFile, so only the documents added now receive
            // fields, even when one file yields several documents.
            int iBeforeCount = ckBatch.Documents.Count;

            // Add document from batch using instructions previously configured
            if (!ckBatch.AddFile(fileName, captureInstructions, ref errMsg))
                return false;

            // Write field values:
            for (int iDoc = iBeforeCount; iDoc < ckBatch.Documents.Count; iDoc++)
            {
                DraviVo.ThDocument ThDoc = new DraviVo.ThDocument();
                var myValues = DraviVo.ThImgOps.ThGdip.StringFieldValueList2Dictionary(fieldUpdateList);
                foreach (var fieldValue in myValues)
                {
                    // Documents is indexed from 0 while DocumentGet counts from 1. Example: 3
                    // documents before and 2 added gives iDoc 3 and 4, which map to DocumentGet(4)
                    // and DocumentGet(5).
                    ckBatch.DocumentGet(iDoc + 1).FieldSetValue(fieldValue.Key, fieldValue.Value, 1, false, "eMail", "", ref ThDoc);
                }

                // Raw body fields are written after the list fields, so they never pass through
                // the '|'-separated list parsing.
                if (rawFields != null)
                {
                    foreach (var fieldValue in rawFields)
                    {
                        ckBatch.DocumentGet(iDoc + 1).FieldSetValue(fieldValue.Key, fieldValue.Value, 1, false, "eMail", "", ref ThDoc);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Downloads the unread mail of the configured folder into DownloadPath and applies
        /// DownloadedMailAction to each message. It stops on the first failure.
        /// </summary>
        public static bool MailDownload(CaptureMailSettings config, string azureToken, ref string errMsg)
        {
            string MAIL_FOLDER_ID = "";
            Dictionary<string, string> folderList = new Dictionary<string, string>();
            List<string> mailsId = new List<string>();
            string responseStr = "";

            if (!MailGetFolders(azureToken, config.MailboxName, folderList, ref responseStr, ref errMsg))
                return false;

            // The folder is looked up by display name, compared exactly. The first id with that
            // name in dictionary order is used.
            if (!folderList.ContainsValue(config.FolderName))
            {
                errMsg = "Mail folder " + config.FolderName + " dont exits";
                return false;
            }

            foreach (var mailFolder in folderList)
            {
                if (config.FolderName == mailFolder.Value)
                {
                    MAIL_FOLDER_ID = mailFolder.Key;
                    if (!MailGetUnread(azureToken, config.MailboxName, MAIL_FOLDER_ID, config.NoItems, mailsId, ref responseStr, ref errMsg))
                        return false;
                    break;
                }
            }

            foreach (string messageID in mailsId)
            {
                // An older file with the same message id is moved aside under a GUID name instead
                // of being overwritten. It keeps its .eml extension, so it is still captured
                // later.
                if (File.Exists(config.DownloadPath + "\\" + messageID + ".eml"))
                    File.Move(config.DownloadPath + "\\" + messageID + ".eml", config.DownloadPath + "\\" + Guid.NewGuid() + ".eml");

                // Success requires both a true result and the file actually being on disk.
                if (!MailDownload(azureToken, config.MailboxName, messageID, config.DownloadPath, ref responseStr, ref errMsg) || !File.Exists(config.DownloadPath + "\\" + messageID + ".eml"))
                {
                    errMsg = "AzureMailProc.Download EmailId: " + messageID + " Err: " + errMsg;
                    return false;
                }

                // Only after a successful download is the mailbox changed, by deleting the message
                // or marking it read, so the message is not listed as unread again.
                switch (config.DownloadedMailAction)
                {
                    case "delete":

                        if (!MailDelete(azureToken, config.MailboxName, MAIL_FOLDER_ID, messageID, ref responseStr, ref errMsg))
                        {
                            // If the mailbox change fails, the new file is removed so the message
                            // is not captured while it is still unread and would be downloaded
                            // again.
                            if (File.Exists(Path.Combine(config.DownloadPath, messageID + ".EML")))
                                File.Delete(Path.Combine(config.DownloadPath, messageID + ".EML"));

                            errMsg = "AzureMailProc.Deleting EmailId: " + messageID + " Err: " + errMsg;
                            return false;
                        }
                        break;

                    case "markRead":

                        if (!MailMarkRead(azureToken, config.MailboxName, MAIL_FOLDER_ID, messageID, ref responseStr, ref errMsg))
                        {
                            if (File.Exists(Path.Combine(config.DownloadPath, messageID + ".EML")))
                                File.Delete(Path.Combine(config.DownloadPath, messageID + ".EML"));

                            errMsg = "AzureMailProc.MarkRead EmailId: " + messageID + " Err: " + errMsg;
                            return false;
                        }
                        break;

                    case "replyDraft":
                        // replyDraft marks the mail read as markRead does, so that it is not
                        // downloaded again; the draft is created after the batch is published.
                        goto case "markRead";

                    // An unknown action stops the run after the first download. That message stays
                    // unread and its file stays in DownloadPath.
                    default:                       
                        errMsg = "AzureMailProc Err: Invalid action on mail";
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Captures every .eml in DownloadPath into batches, including files left by earlier runs.
        /// With ValidateNPublish, each mail is validated and published in its own batch, and the
        /// batch is then replaced by a fresh one. Without it, all mails are saved into the one
        /// batch. A processed file is deleted unless the method returns early.
        /// </summary>
        public static bool MailCaptureFromFileSystem(CaptureMailSettings config, string azureToken, ref DraviVo.ThBatch ckBatch, ref string errMsg)
        {
            try
            {
                string MAIL_FOLDER_ID = "";
                string responseStr = "";

                // The default is written back into config, so the caller's settings object keeps
                // "|ALL|" afterwards.
                if (string.IsNullOrEmpty(config.AcceptedFiles))
                {
                    config.AcceptedFiles = "|ALL|";
                }

                // The extension check is made case-insensitive by upper-casing, so .eml, .EML and
                // .Eml all match.
                foreach (string mailPath in Directory.GetFiles(config.DownloadPath))
                {
                    if (System.IO.Path.GetExtension(mailPath).ToUpper() == ".EML")
                    {
                        if (!MailEML2Batch(mailPath, ckBatch, config.Fields, config.AcceptedFiles, config.PDFRenderFormat, ref errMsg))
                        {
                            errMsg = "AzureMailProc.EMail2Batch EmailId: " + Path.GetFileNameWithoutExtension(mailPath) + " Err: " + errMsg;
                            // The error is reported to the workset at once. Under ValidateNPublish
                            // it is reported again, and only that second result decides whether
                            // the batch is deleted and the run stops.
                            DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, ckBatch, "File", mailPath, false, true, ref errMsg);

                            // If ValidateNPublish is set and the error report succeeds, the loop
                            // goes on: the batch is replaced below and the failed .eml is deleted.
                            if (config.ValidateNPublish)
                            {
                                if (!DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, ckBatch, "File", mailPath, false, true, ref errMsg))
                                {
                                    errMsg = "AzureMailProc.ProcError EmailId: " + Path.GetFileNameWithoutExtension(mailPath) + " Err: " + errMsg;
                                    ckBatch.BatchDelete(true, ref errMsg);

                                    return false;
                                }
                            }
                            else
                            {
                                ckBatch.BatchSave(true);
                                return false;
                            }
                        }
                        else
                        {
                            // A failed validate-and-publish is handled like a capture error: it is
                            // reported, and if reporting fails the batch is deleted and the run
                            // stops.
                            if (config.ValidateNPublish)
                            {
                                if (ckBatch.BatchValidateAndPublish(ref errMsg))
                                {
                                    if (config.DownloadedMailAction == "replyDraft")
                                    {
                                        string replyBody = "";

                                        // MAIL_REPLY_BODY is read from the batch itself when it
                                        // has no documents, and otherwise from the first document.
                                        // No reply draft is made when the value is empty.
                                        if (!ckBatch.Documents.Any())
                                            replyBody = ckBatch.FieldGetValue("MAIL_REPLY_BODY");
                                        else
                                            replyBody = ckBatch.Documents[0].FieldGetValue("MAIL_REPLY_BODY", 1);

                                        if (!string.IsNullOrEmpty(replyBody))
                                        {
                                            // The mail is answered in the folder the settings name,
                                            // found by its display name as the download finds it,
                                            // once for all the mails of this run. The message id
                                            // is taken from the .eml file name, which only
                                            // matches for files not renamed to a GUID.
                                            Dictionary<string, string> folderList = new Dictionary<string, string>();
                                            if (MAIL_FOLDER_ID == "" && MailGetFolders(azureToken, config.MailboxName, folderList, ref responseStr, ref errMsg))
                                                MAIL_FOLDER_ID = folderList.FirstOrDefault(f => f.Value == config.FolderName).Key ?? "";
                                            if (!MailReplyDraft(azureToken, config.MailboxName, MAIL_FOLDER_ID, Path.GetFileNameWithoutExtension(mailPath), replyBody, ref responseStr, ref errMsg))
                                            {
                                                if (!DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, ckBatch, "File", mailPath, false, true, ref errMsg))
                                                {
                                                    errMsg = "AzureMailProc.EMailReplyDraft EmailId: " + Path.GetFileNameWithoutExtension(mailPath) + " Err: " + errMsg;
                                                    ckBatch.BatchDelete(true, ref errMsg);
                                                    return false;
                                                }

                                            }
                                        }
                                    }

                                }
                                else
                                {
                                    if (!DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, ckBatch, "File", mailPath, false, true, ref errMsg))
                                    {
                                        errMsg = "AzureMailProc.ProcError EmailId: " + Path.GetFileNameWithoutExtension(mailPath) + " Err: " + errMsg;
                                        ckBatch.BatchDelete(true, ref errMsg);

                                        return false;
                                    }
                                }
                            }
                            else
                            {
                                // Without ValidateNPublish, the batch is saved after each mail and
                                // reused, so documents from every file pile up in it.
                                ckBatch.BatchSave(true);
                            }
                        }

                        // The published batch is deleted and a new one is started under the same
                        // workset name. ckBatch is a ref parameter, so the caller ends up holding
                        // the new batch.
                        if (config.ValidateNPublish)
                        {
                            //new batchname
                            string batchName = ckBatch.WorksetName;
                            ckBatch.BatchDelete(true, ref errMsg);
                            
                            ckBatch = new DraviVo.ThBatch();
                            // bPreventSaving is set before BatchStartup, and the state is set to
                            // CAPTURING so the next mail is added to an open batch.
                            ckBatch.bPreventSaving = true;

                            if (!ckBatch.BatchStartup(batchName, "JobsTemp", Guid.NewGuid().ToString(), ref errMsg))
                            {
                                errMsg = "AzureMailProc.ProcError EmailId: " + Path.GetFileNameWithoutExtension(mailPath) + " Err: " + errMsg;
                                return false;
                            }

                            ckBatch.BatchState = "CAPTURING";
                        }

                        // The file is deleted only when this point is reached. The early returns
                        // above leave it in DownloadPath for a later run.
                        File.Delete(mailPath);
                    }
                }
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailCaptureFromFileSystem");
                errMsg = "Azure.MailProcess. Err: " + ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "AzureMail.Err", 1, 1, "Err:" + errMsg);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs the whole mail job: it gets a token, downloads and updates the mailbox, then
        /// captures the files. The order matters, because capture reads whatever .eml files the
        /// download left behind.
        /// </summary>
        public static bool MailProcess(CaptureMailSettings config, ref DraviVo.ThBatch ckBatch, ref string errMsg)
        {
            try
            {
                string token = "";

                if (!GetCredentials(config.SecFile, ref token, ref errMsg))
                    return false;

                if (!MailDownload(config, token, ref errMsg))
                    return false;

                if (!MailCaptureFromFileSystem(config, token, ref ckBatch, ref errMsg))
                    return false;

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "MailProcess");
                errMsg = "Azure.MailProcess. Err: " + ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "AzureMail.Err", 1, 1, "Err:" + errMsg);
                return false;
            }
        }

        /// <summary>
        /// Runs OCR on filePath through the API described by apiSecFileName. It turns each page of
        /// "readResult" into a CkRecoPage of lines and words with coordinates scaled to 0..10000,
        /// and optionally saves each page with SavePage. Errors are returned in the response, not
        /// thrown.
        /// </summary>
        public static async System.Threading.Tasks.Task<ckAWSResponse> CognitiveServiceComputerVision(string apiSecFileName, string features, string filePath, bool generateFile, string TextractFilePath)
        {
            try
            {
                // The GuardianCheck gate runs before any request is sent. The finally block calls
                // GuardianCheck again with "ComputerVision" plus features on every exit path.
                if (!ckConfig.GuardianCheck("AzureComputerVision"))
                    return new ckAWSResponse { Success = false, Error = "Azure ComputerVision CostGuardian exceeded!" };

                // Get configuracion:

                string errMsg = "";
                string outPut = "";

                int timeOut = 20000; // 20 seconds
                // The file is posted with a 20 000 ms timeout. The endpoint and key come from the
                // SecFile, and the JSON text comes back in outPut.
                if (!ckServices.ServiceManager.RestEngineExecuteSecFileAPI(apiSecFileName, "", "", "", "POST", null, "", filePath, timeOut, ref outPut, ref errMsg))
                    return new ckAWSResponse { Success = false, Error = "API " + errMsg };

                // Get paginated results back:
                var results = ((Newtonsoft.Json.Linq.JToken)Newtonsoft.Json.JsonConvert.DeserializeObject(outPut)).SelectToken("readResult");

                // The recognised text is split into lines on "\n". Words are then consumed from
                // the front of these line strings to decide where each line ends.
                var words = results.SelectToken("content").ToString().Split("\n");

                // Each page provides its height, width and a flat "words" list. Every word has a
                // content string and an 8-number boundingBox.
                foreach (var page in results.SelectToken("pages").Children())
                {
                    int iWord = 0;
                    var myPage = new DraviVo.CkRecoPage();
                    var myLine = new DraviVo.CkRecoLine();
                    // A line is added to the page when an empty entry is reached, and the last
                    // line after the word loop.
                    myLine.ReadString = words[0];

                    var mylines = page.SelectToken("words");
                    // A culture with '.' as decimal separator parses the numbers the same way
                    // whatever the machine's locale is.
                    System.Globalization.CultureInfo enUs = new System.Globalization.CultureInfo("en-US");
                    enUs.NumberFormat.NumberDecimalSeparator = ".";

                    decimal pageHeight = decimal.Parse(page.SelectToken("height").ToString(), enUs);
                    decimal pageWidth = decimal.Parse(page.SelectToken("width").ToString(), enUs);
                    int iMaxHeight = 0;
                    // The line's box runs from its first word's Left/Top to the right edge of its
                    // last word. A break reached before any word was added throws on Words[0].
                    void AddLine()
                    {
                        myLine.Left = myLine.Words[0].Left;
                        myLine.Top = myLine.Words[0].Top;
                        myLine.Height = iMaxHeight;
                        myLine.Width = myLine.Words[myLine.Words.Count - 1].Left + myLine.Words[myLine.Words.Count - 1].Width - myLine.Left;

                        myPage.PageLines.Add(myLine);
                    }

                    foreach (var line in mylines)
                    {
                        // A line string emptied by earlier matches means the current line is
                        // complete. It is added, and the next line string starts a new CkRecoLine
                        // with its height reset.
                        if (words[iWord] == "")
                        {
                            AddLine();
                            iWord++;
                            myLine = new DraviVo.CkRecoLine();
                            myLine.ReadString = words[iWord];
                            iMaxHeight = 0;
                        }

                        string sWord = line.SelectToken("content").ToString();

                        // A word counts only if the remaining line text starts with it. Its text
                        // and the following whitespace are then cut off. Example: "Total 12.50"
                        // becomes "12.50" after "Total" and "" after "12.50". A word that does not
                        // match is skipped.
                        if (words[iWord].StartsWith(sWord))
                        {
                            words[iWord] = words[iWord].Substring(sWord.Length).TrimStart();

                            // Read Polygon
                            DraviVo.CkRecoWord myWord = new DraviVo.CkRecoWord();
                            // The box is printed as JSON text, and brackets, spaces and CRLF are
                            // stripped before splitting on ','. This gives x0,y0,x1,y1,x2,y2,x3,y3
                            // for the four corners.
                            string[] sPol = (line.SelectToken("boundingBox").ToString().Replace("\r\n", "").Replace(" ", "").Replace("[", "").Replace("]", "").Split(","));
                            myWord.ReadString = sWord;

                            decimal smallestY, maxY;
                            // The top and bottom are the smallest and largest of the four y
                            // values, so a rotated box is covered by its upright bounding
                            // rectangle.
                            smallestY = decimal.Parse(sPol[1], enUs);
                            if (smallestY > decimal.Parse(sPol[3], enUs))
                                smallestY = decimal.Parse(sPol[3], enUs);
                            if (smallestY > decimal.Parse(sPol[5], enUs))
                                smallestY = decimal.Parse(sPol[5], enUs);
                            if (smallestY > decimal.Parse(sPol[7], enUs))
                                smallestY = decimal.Parse(sPol[7], enUs);

                            maxY = decimal.Parse(sPol[7], enUs);
                            if (maxY < decimal.Parse(sPol[5], enUs))
                                maxY = decimal.Parse(sPol[5], enUs);
                            if (maxY < decimal.Parse(sPol[3], enUs))
                                maxY = decimal.Parse(sPol[3], enUs);
                            if (maxY < decimal.Parse(sPol[1], enUs))
                                maxY = decimal.Parse(sPol[1], enUs);

                            // Positions are scaled to ten-thousandths of the page. A y range from
                            // 100 to 130 on a page of height 1000 gives Top 1000 and Height 300.
                            myWord.Top = Convert.ToInt32(smallestY * 10000 / pageHeight);
                            myWord.Height = Convert.ToInt32((maxY - smallestY) * 10000 / pageHeight);

                            if (iMaxHeight < myWord.Height)
                                iMaxHeight = myWord.Height;

                            decimal smallestX, maxX;
                            smallestX = decimal.Parse(sPol[0], enUs);
                            if (smallestX > decimal.Parse(sPol[2], enUs))
                                smallestX = decimal.Parse(sPol[2], enUs);
                            if (smallestX > decimal.Parse(sPol[4], enUs))
                                smallestX = decimal.Parse(sPol[4], enUs);
                            if (smallestX > decimal.Parse(sPol[6], enUs))
                                smallestX = decimal.Parse(sPol[6], enUs);

                            maxX = decimal.Parse(sPol[6], enUs);
                            if (maxX < decimal.Parse(sPol[4], enUs))
                                maxX = decimal.Parse(sPol[4], enUs);
                            if (maxX < decimal.Parse(sPol[2], enUs))
                                maxX = decimal.Parse(sPol[2], enUs);
                            if (maxX < decimal.Parse(sPol[0], enUs))
                                maxX = decimal.Parse(sPol[0], enUs);

                            // The x values are scaled to the page width in the same way. A word
                            // from x 50 to 250 on width 1000 gives Left 500 and Width 2000.
                            myWord.Left = Convert.ToInt32(smallestX * 10000 / pageWidth);
                            myWord.Width = Convert.ToInt32((maxX - smallestX) * 10000 / pageWidth);
                            myLine.Words.Add(myWord);
                        }
                    }
                    // The last line has no empty string after it to trigger AddLine, so it is
                    // added here if it holds any words.
                    if (myLine.Words.Count > 0)
                        AddLine();

                    // Write .cap file. Write first part of result:
                    if (generateFile)
                    {
                        try
                        {
                            // When the general settings contain the flag, the page's raw JSON is
                            // also written next to the results, at the given path with "native"
                            // appended.
                            if (ckConfig.ConfigGeneralSettingsExists("|ComputerVision_KeepNativeResponses|"))
                            {
                                System.IO.File.WriteAllText(TextractFilePath + "native", page.ToString());
                            }

                            // Failures while saving are only logged at level 3. The OCR call still
                            // returns Success = true.
                            if (!myPage.SavePage(TextractFilePath, "AzureDocumentVision", true, ref errMsg))
                            {
                                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("Azure", "ComputerVision.OcrWritingResults", 3, 3, errMsg);
                            }
                        }
                        catch (Exception exCapFileSave)
                        {
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("Azure", "ComputerVision.OcrWritingResults", 3, 3, exCapFileSave.Message);
                        }
                    }
                }

                return new ckAWSResponse { Success = true };
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1, "", "CognitiveServiceComputerVision");
                string err = ex.Message;
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("Azure", "ComputerVision.Ocr", 3, 3, err);
                return new ckAWSResponse { Success = false, Error = err };
            }
            finally
            {
                ckConfig.GuardianCheck("ComputerVision" + features);
            }
        }
    }
}
