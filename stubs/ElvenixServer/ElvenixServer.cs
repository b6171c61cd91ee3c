// Stand-in for the Elvenix (= Thuban) document server that the program talks to over HTTP (006 ThubanJsonServices.vb,
// ThGdip.9/.10/.11, ThUserCredentials.vb Elvenix login, 007 SecFileThuban.cs). Not a licence server: it grants no licence.
// It answers the calls the program makes, with the reply shapes the program parses:
//   <any path>/jsonServices/<method>  JSON POST (token in "tokenAuthentication"): thubanLogin, getUserDocumentClasses,
//       getDocumentClassFields, getMultivaluedFieldValues, createDocument(ByCover), updateDocument, getDocument, getResource,
//       lockDocument ("lock" False unlocks), getUserTrays, executeTray, searchDocuments, executeStoredProcedure.
//   <any path>/http-services?service=...  the older HTTP services with Basic auth (or the cookie of the login page
//       <any path>/pkmslogin.form): resourceService (get/update/delete resource), searchService, documentService,
//       prescanService, adminService&method=executeSP (SOAP stored-procedure envelope).
// Usage: ElvenixServer <port> <dataDir>. The data folder holds (plain text, written by whoever sets the server up):
//   users.txt   user:password[:RIGHT,RIGHT...]   (the users that may log in, and the rights granted to each)
//   classes.txt CLASS=FIELD:type[:VALUES:a|b],... (document classes and their fields; types string/integer/decimal/date)
//   trays.txt   TRAY=CLASS|FIELD=value            (workflow trays: the documents of CLASS whose FIELD holds value)
// and what the server keeps: docs/<id>.json (class, name, fields), docs/<id>.<ext> (the resource), rights.txt (rights made
// by the stored procedure ISP_CK_CREATE_RIGHT). Stored procedures: ISP_CK_GETUSERPROFILE, ISP_CK_CREATE_RIGHT.
using System.Net;
using System.Text;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElvenixServer
{
    public static class Program
    {
        static string data = "";
        static readonly Dictionary<string, string> tokens = new Dictionary<string, string>();   // token -> user
        static readonly object gate = new object();

        public static int Main(string[] args)
        {
            if (args.Length < 2) { Console.Error.WriteLine("usage: ElvenixServer <port> <dataDir>"); return 2; }
            data = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(Path.Combine(data, "docs"));
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            listener.Start();
            Console.WriteLine("ElvenixServer listening on http://127.0.0.1:" + args[0] + "/");
            Console.Out.Flush();
            while (true)
            {
                var ctx = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
            }
        }

        static void Serve(HttpListenerContext ctx)
        {
            int status = 200; string type = "application/json"; byte[] reply;
            try
            {
                byte[] body;
                using (var ms = new MemoryStream()) { ctx.Request.InputStream.CopyTo(ms); body = ms.ToArray(); }
                string path = ctx.Request.Url.AbsolutePath.TrimEnd('/');
                lock (gate)
                {
                    if (path.EndsWith("/pkmslogin.form", StringComparison.OrdinalIgnoreCase))
                    {
                        var form = Encoding.UTF8.GetString(body).Split('&').Select(x => x.Split(new[] { '=' }, 2)).Where(x => x.Length == 2)
                            .ToDictionary(x => x[0], x => Uri.UnescapeDataString(x[1].Replace('+', ' ')));
                        form.TryGetValue("username", out var fu); form.TryGetValue("password", out var fp);
                        if (!CheckUser(fu, fp)) { type = "text/html"; reply = Encoding.UTF8.GetBytes("<html><body>Sign in: user or password not valid</body></html>"); }   // the page again, no cookie
                        else { ctx.Response.Headers.Add("Set-Cookie", "ELXSESSION=" + NewToken(fu) + "; Path=/"); reply = Encoding.UTF8.GetBytes("OK"); }
                    }
                    else if (path.IndexOf("/jsonServices/", StringComparison.OrdinalIgnoreCase) >= 0)
                        reply = Encoding.UTF8.GetBytes(Json(path.Substring(path.LastIndexOf('/') + 1), Parse(Encoding.UTF8.GetString(body))).ToString(Formatting.None));
                    else if (path.EndsWith("/http-services", StringComparison.OrdinalIgnoreCase))
                    {
                        string user = HttpUser(ctx.Request);
                        // no valid user: the sign-in page answers (200), which the program reads as "user/password wrong"
                        if (user == null) { type = "text/html"; reply = Encoding.UTF8.GetBytes("<html><body>Sign in: user or password not valid</body></html>"); }
                        else reply = Http(ctx.Request, body, user, ref type);
                    }
                    else { status = 404; reply = Encoding.UTF8.GetBytes("not found"); }
                }
            }
            catch (Exception ex) { status = 500; type = "text/plain"; reply = Encoding.UTF8.GetBytes(ex.Message); }
            try
            {
                ctx.Response.StatusCode = status;
                ctx.Response.KeepAlive = false;   // one request per connection: the program leaves its responses open
                ctx.Response.ContentType = type;
                ctx.Response.ContentLength64 = reply.Length;
                ctx.Response.OutputStream.Write(reply, 0, reply.Length);
                ctx.Response.Close();
            }
            catch { }
        }

        // ---------------- users, rights, classes, trays, documents (files in the data folder) ----------------
        static IEnumerable<string[]> Users() => Lines("users.txt").Select(l => l.Split(new[] { ':' }, 3));
        static bool CheckUser(string user, string pass) => user != null && Users().Any(u => u.Length > 1 && u[0] == user && u[1] == pass);
        static List<string> Granted(string user) => Users().Where(u => u[0] == user && u.Length > 2).SelectMany(u => u[2].Split(',')).Select(r => r.Trim()).Where(r => r != "").ToList();
        static IEnumerable<string> Lines(string file)
        {
            string f = Path.Combine(data, file);
            return File.Exists(f) ? File.ReadAllLines(f).Select(l => l.Trim()).Where(l => l != "" && !l.StartsWith("#")) : Enumerable.Empty<string>();
        }
        static string NewToken(string user) { string t = Guid.NewGuid().ToString("N"); tokens[t] = user; return t; }

        class FieldDef { public string Id = "", Type = "string", Multi = ""; }
        static Dictionary<string, List<FieldDef>> Classes()
        {
            var d = new Dictionary<string, List<FieldDef>>(StringComparer.OrdinalIgnoreCase);
            foreach (var l in Lines("classes.txt"))
            {
                int i = l.IndexOf('=');
                if (i < 1) continue;
                d[l.Substring(0, i).Trim()] = l.Substring(i + 1).Split(',').Where(s => s.Trim() != "").Select(s =>
                {
                    var p = s.Trim().Split(new[] { ':' }, 3);
                    return new FieldDef { Id = p[0], Type = p.Length > 1 ? p[1] : "string", Multi = p.Length > 2 ? p[2] : "" };
                }).ToList();
            }
            return d;
        }

        static string DocFile(string id) => Path.Combine(data, "docs", id + ".json");
        static JObject LoadDoc(string id) => id != null && id.All(char.IsDigit) && id != "" && File.Exists(DocFile(id)) ? JObject.Parse(File.ReadAllText(DocFile(id))) : null;
        static void SaveDoc(JObject doc) => File.WriteAllText(DocFile((string)doc["id"]), doc.ToString());
        static IEnumerable<JObject> AllDocs() => Directory.GetFiles(Path.Combine(data, "docs"), "*.json")
            .Select(f => JObject.Parse(File.ReadAllText(f))).OrderBy(d => long.Parse((string)d["id"]));
        static string ResourceFile(JObject doc) => (string)doc["extension"] is string e && e != "" ? Path.Combine(data, "docs", (string)doc["id"] + "." + e) : null;
        static bool HasResource(JObject doc) => ResourceFile(doc) is string f && File.Exists(f);

        static JObject NewDoc(string docClass, string name)
        {
            long next = AllDocs().Select(d => long.Parse((string)d["id"])).DefaultIfEmpty(0).Max() + 1;
            return new JObject { ["id"] = next.ToString(), ["docClass"] = docClass, ["name"] = name ?? "", ["fields"] = new JArray(), ["extension"] = "", ["locked"] = false };
        }
        static string Field(JObject doc, string key) => (string)((JArray)doc["fields"]).FirstOrDefault(f => string.Equals((string)f["key"], key, StringComparison.OrdinalIgnoreCase))?["value"];
        static void SetField(JObject doc, string key, string value, string dataType)
        {
            var fields = (JArray)doc["fields"];
            var f = fields.FirstOrDefault(x => string.Equals((string)x["key"], key, StringComparison.OrdinalIgnoreCase));
            if (dataType == null && Classes().TryGetValue((string)doc["docClass"], out var c)) dataType = c.FirstOrDefault(x => x.Id.Equals(key, StringComparison.OrdinalIgnoreCase))?.Type;
            dataType = dataType ?? (string)f?["dataType"] ?? "string";
            if (f == null) fields.Add(new JObject { ["key"] = key, ["value"] = value, ["dataType"] = dataType });
            else { f["value"] = value; f["dataType"] = dataType; }
        }
        static void SetResource(JObject doc, string extension, byte[] bytes)
        {
            if (ResourceFile(doc) is string old && File.Exists(old)) File.Delete(old);
            doc["extension"] = extension ?? "";
            File.WriteAllBytes(ResourceFile(doc), bytes);
        }
        static JObject View(JObject doc, IEnumerable<string> onlyFields = null)
        {
            var fields = ((JArray)doc["fields"]).Where(f => onlyFields == null || onlyFields.Contains((string)f["key"], StringComparer.OrdinalIgnoreCase));
            return new JObject { ["id"] = doc["id"], ["docClass"] = doc["docClass"], ["name"] = doc["name"], ["hasResource"] = HasResource(doc), ["fields"] = new JArray(fields) };
        }
        static IEnumerable<JObject> TrayDocs(string tray)
        {
            foreach (var l in Lines("trays.txt"))
            {
                int i = l.IndexOf('=');
                if (i < 1 || !l.Substring(0, i).Trim().Equals(tray, StringComparison.OrdinalIgnoreCase)) continue;
                var def = l.Substring(i + 1).Split('|');
                var crit = def.Length > 1 ? def[1].Split(new[] { '=' }, 2) : null;
                return AllDocs().Where(d => string.Equals((string)d["docClass"], def[0], StringComparison.OrdinalIgnoreCase)
                                         && (crit == null || Field(d, crit[0]) == (crit.Length > 1 ? crit[1] : ""))).ToList();
            }
            return null;
        }

        // ---------------- stored procedures ----------------
        // Result: rows as a flat list of (key, value); null with err set when the procedure fails.
        static List<KeyValuePair<string, string>> ExecSP(string user, string sp, Dictionary<string, string> p, out string err)
        {
            err = "";
            var rows = new List<KeyValuePair<string, string>>();
            switch (sp.ToUpperInvariant())
            {
                case "ISP_CK_GETUSERPROFILE":
                    p.TryGetValue("IDUSER", out var who);
                    var granted = Granted(who ?? user);
                    var rights = Lines("rights.txt").Select(l => l.Split('|')[0]).Concat(granted).Distinct(StringComparer.OrdinalIgnoreCase);
                    foreach (var r in rights)
                    {
                        rows.Add(new KeyValuePair<string, string>("RIGHT_NAME", r));
                        rows.Add(new KeyValuePair<string, string>("RIGHT_VALUE", granted.Contains(r, StringComparer.OrdinalIgnoreCase) ? "Y" : "N"));
                    }
                    return rows;
                case "ISP_CK_CREATE_RIGHT":
                    p.TryGetValue("RIGHT_NAME_PARAM", out var name);
                    if (string.IsNullOrEmpty(name)) { err = "java.sql.SQLException: RIGHT_NAME_PARAM is required"; return null; }
                    p.TryGetValue("RIGHT_DESC_PARAM", out var desc);
                    if (!Lines("rights.txt").Any(l => l.Split('|')[0].Equals(name, StringComparison.OrdinalIgnoreCase)))
                        File.AppendAllText(Path.Combine(data, "rights.txt"), name + "|" + desc + Environment.NewLine);
                    rows.Add(new KeyValuePair<string, string>("RESULT", "OK"));
                    return rows;
                default:
                    err = "java.sql.SQLException: Stored procedure " + sp + " not found";
                    return null;
            }
        }

        // ---------------- JSON services ----------------
        // The program's bodies are loose JSON (unquoted names, "key=value" pairs, True/False, empty values): '=' outside strings is
        // read as ':', an empty value as null.
        static JObject Parse(string s)
        {
            var sb = new StringBuilder(s.Length);
            bool inStr = false;
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (inStr) { sb.Append(c); if (c == '\\' && i + 1 < s.Length) sb.Append(s[++i]); else if (c == '"') inStr = false; continue; }
                if (c == '"') inStr = true;
                if (c == '=') c = ':';
                if ((c == 'T' || c == 'F') && (string.CompareOrdinal(s, i, "True", 0, 4) == 0 || string.CompareOrdinal(s, i, "False", 0, 5) == 0)) c = char.ToLowerInvariant(c);
                sb.Append(c);
                if (c == ':' && s.Substring(i + 1).TrimStart() is string rest && (rest.StartsWith("}") || rest.StartsWith(","))) sb.Append("null");   // "value=}": no value
            }
            return sb.Length == 0 ? new JObject() : JObject.Parse(sb.ToString());
        }
        static JObject Ok(JObject o = null) { o = o ?? new JObject(); o.AddFirst(new JProperty("codRet", "00")); return o; }
        static JObject Fail(string code, string msg) => new JObject { ["codRet"] = code, ["msg"] = msg };

        static JObject Json(string method, JObject q)
        {
            if (method.Equals("thubanLogin", StringComparison.OrdinalIgnoreCase))
            {
                string user = (string)q["user"], pass = "";
                try { pass = Encoding.UTF8.GetString(Convert.FromBase64String((string)q["password"] ?? "")); } catch { }
                return CheckUser(user, pass) ? new JObject { ["codRet"] = "00", ["msg"] = NewToken(user) } : Fail("01", "User credentials are invalid");
            }
            if (!tokens.TryGetValue((string)q["tokenAuthentication"] ?? "", out var who))
                return Fail("98", "The authentication token has expired.");
            var classes = Classes();
            switch (method)
            {
                case "getUserDocumentClasses":
                    return Ok(new JObject { ["classes"] = new JArray(classes.Keys.Select(k => new JObject { ["classID"] = k })) });
                case "getDocumentClassFields":
                    {
                        if (!classes.TryGetValue((string)q["documentClass"] ?? "", out var fields)) return Fail("01", "Document class not found: " + q["documentClass"]);
                        return Ok(new JObject { ["classFields"] = new JArray(fields.Select(f => new JObject { ["id"] = f.Id, ["label"] = f.Id, ["dataType"] = f.Type, ["maxLength"] = 255, ["multivalued"] = f.Multi })) });
                    }
                case "getMultivaluedFieldValues":
                    {
                        classes.TryGetValue((string)q["documentClass"] ?? "", out var fields);
                        var f = fields?.FirstOrDefault(x => x.Id.Equals((string)q["fieldID"], StringComparison.OrdinalIgnoreCase));
                        if (f == null) return Fail("01", "Field not found: " + q["fieldID"]);
                        var values = f.Multi.StartsWith("VALUES:") ? f.Multi.Substring(7).Split('|') : new string[0];
                        return values.Length == 0 ? Fail("10", "No values") : Ok(new JObject { ["values"] = new JArray(values) });
                    }
                case "createDocument":
                case "createDocumentByCover":
                    {
                        JObject doc;
                        if (method == "createDocumentByCover")
                        {
                            doc = LoadDoc((string)q["coverID"]);
                            if (doc == null) return Fail("01", "Cover not found: " + q["coverID"]);
                        }
                        else
                        {
                            if (!classes.ContainsKey((string)q["documentClass"] ?? "")) return Fail("01", "Document class not found: " + q["documentClass"]);
                            doc = NewDoc((string)q["documentClass"], (string)q["name"]);
                            doc["isMultiIndexed"] = (bool?)q["isMultiIndexed"] ?? false;
                        }
                        return WriteDoc(doc, q);
                    }
                case "updateDocument":
                    {
                        var doc = LoadDoc((string)q["documentID"]);
                        return doc == null ? Fail("01", "Document not found: " + q["documentID"]) : WriteDoc(doc, q);
                    }
                case "getDocument":
                    {
                        var doc = LoadDoc((string)q["documentID"]);
                        return doc == null ? Fail("01", "Document not found: " + q["documentID"]) : Ok(new JObject { ["document"] = View(doc) });
                    }
                case "getResource":
                    {
                        var doc = LoadDoc((string)q["documentID"]);
                        if (doc == null || !HasResource(doc)) return Fail("01", "Resource not found: " + q["documentID"]);
                        return Ok(new JObject { ["resource"] = new JObject { ["extension"] = doc["extension"], ["stream"] = Convert.ToBase64String(File.ReadAllBytes(ResourceFile(doc))) } });
                    }
                case "lockDocument":
                    {
                        var doc = LoadDoc((string)q["documentID"]);
                        if (doc == null) return Fail("01", "Document not found: " + q["documentID"]);
                        if ((bool?)doc["locked"] == true && (string)doc["lockedBy"] != who) return Fail("01", "Document locked by " + doc["lockedBy"]);
                        bool lk = (bool?)q["lock"] ?? true;
                        doc["locked"] = lk; doc["lockedBy"] = lk ? who : null; SaveDoc(doc);
                        return Ok();
                    }
                case "getUserTrays":
                    return Ok(new JObject
                    {
                        ["userTrays"] = new JArray(Lines("trays.txt").Select(l => l.Split('=')[0].Trim()).Select(t =>
                            new JObject { ["Type"] = "ThubanTray", ["Data"] = new JObject { ["trayName"] = t, ["noContent"] = !TrayDocs(t).Any() } }))
                    });
                case "executeTray":
                    {
                        string tray = (string)q.SelectToken("trayToExecute.Data.trayName");
                        var docs = TrayDocs(tray ?? "");
                        if (docs == null) return Fail("01", "Tray not found: " + tray);
                        int max = int.TryParse((string)q["maxResults"], out var m) && m > 0 ? m : int.MaxValue;
                        return docs.Count() == 0 ? Fail("10", "No documents found") : Ok(new JObject { ["documents"] = new JArray(docs.Take(max).Select(d => View(d))) });
                    }
                case "searchDocuments":
                    {
                        string cls = (string)q["documentClass"];
                        bool or = (bool?)q["orCriteria"] ?? false;
                        var crits = ((JArray)q["searchCriterias"] ?? new JArray()).Select(c => c["fieldData"]).ToList();
                        var hits = AllDocs().Where(d => string.Equals((string)d["docClass"], cls, StringComparison.OrdinalIgnoreCase))
                            .Where(d => crits.Count == 0 || (or ? crits.Any(c => Field(d, (string)c["key"]) == (string)c["value"]) : crits.All(c => Field(d, (string)c["key"]) == (string)c["value"])));
                        string sort = (string)q["sortField"] ?? "INDEX_ITEM_ID";
                        Func<JObject, string> key = d => sort == "INDEX_ITEM_ID" ? ((string)d["id"]).PadLeft(12, '0') : Field(d, sort) ?? "";
                        hits = string.Equals((string)q["sortDirection"], "DESC", StringComparison.OrdinalIgnoreCase) ? hits.OrderByDescending(key) : hits.OrderBy(key);
                        int max = (int?)q["maxResults"] ?? 1000;
                        var queryFields = ((JArray)q["queryFields"])?.Select(x => (string)x).ToList();
                        var list = hits.Take(max).Select(d => View(d, queryFields)).ToList();
                        return list.Count == 0 ? Fail("10", "No documents found") : Ok(new JObject { ["documents"] = new JArray(list) });
                    }
                case "executeStoredProcedure":
                    {
                        var p = ((JArray)q["inputParamsValues"] ?? new JArray()).ToDictionary(x => (string)x["key"], x => (string)x["value"], StringComparer.OrdinalIgnoreCase);
                        var rows = ExecSP(who, (string)q["spName"] ?? "", p, out var err);
                        return rows == null ? Fail("01", err) : Ok(new JObject { ["result"] = new JArray(rows.Select(r => new JObject { ["key"] = r.Key, ["value"] = r.Value })) });
                    }
                default:
                    return Fail("01", "Unknown service " + method);
            }
        }

        // create/update: fields [{key, value, dataType}] and an optional resource {extension, stream}
        static JObject WriteDoc(JObject doc, JObject q)
        {
            foreach (var f in (JArray)q["fields"] ?? new JArray())
                if ((string)f["key"] != "THUBAN_COVER_ID" && (string)f["key"] != "THUBAN_MULTI-INDEX") SetField(doc, (string)f["key"], (string)f["value"], (string)f["dataType"]);
            if (q["resource"] is JObject r) SetResource(doc, (string)r["extension"], Convert.FromBase64String((string)r["stream"] ?? ""));
            SaveDoc(doc);
            return Ok(new JObject { ["documentID"] = doc["id"] });
        }

        // ---------------- the older HTTP services ----------------
        static string HttpUser(HttpListenerRequest rq)
        {
            string auth = rq.Headers["Authorization"];
            if (auth != null && auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            {
                string up = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim()));
                int i = up.IndexOf(':');
                if (i > 0 && CheckUser(up.Substring(0, i), up.Substring(i + 1))) return up.Substring(0, i);
            }
            var cookie = rq.Cookies["ELXSESSION"];
            return cookie != null && tokens.TryGetValue(cookie.Value, out var who) ? who : null;
        }

        // "F1=a|F2=b" (pipes may come as %7C or, in queries, as &) -> pairs
        static IEnumerable<string[]> Pairs(string list) => (list ?? "").Split('|', '&').Where(s => s.IndexOf('=') > 0).Select(s => s.Split(new[] { '=' }, 2));

        static byte[] Http(HttpListenerRequest rq, byte[] body, string user, ref string type)
        {
            var qs = rq.QueryString;
            string service = (qs["service"] ?? "").ToLowerInvariant(), method = (qs["method"] ?? "").ToLowerInvariant();
            type = "text/plain";
            string result;
            bool withFile = rq.ContentType != null && rq.ContentType.StartsWith("application/octet-stream");
            switch (service)
            {
                case "resourceservice":
                    {
                        var doc = LoadDoc(qs["id"]);
                        if (method == "getresource")
                        {
                            if (doc == null || !HasResource(doc)) { result = "ERROR: resource " + qs["id"] + " not found"; break; }
                            type = "application/octet-stream";
                            return File.ReadAllBytes(ResourceFile(doc));
                        }
                        if (method == "deleteresource")
                        {
                            if (doc == null || !HasResource(doc)) { result = "ERROR: resource " + qs["id"] + " not found"; break; }
                            File.Delete(ResourceFile(doc)); doc["extension"] = ""; SaveDoc(doc);
                            result = "DELETE_OK"; break;
                        }
                        if (doc == null) { result = "ERROR: item " + qs["id"] + " not found"; break; }
                        foreach (var p in Pairs(qs["fields"])) SetField(doc, p[0], p[1], null);
                        if (withFile) SetResource(doc, qs["extension"], body);
                        SaveDoc(doc);
                        result = "UPDATE_OK"; break;
                    }
                case "documentservice":
                    {
                        if (!Classes().ContainsKey(qs["clase"] ?? "")) { result = "ERROR: class " + qs["clase"] + " not found"; break; }
                        var doc = NewDoc(qs["clase"], qs["name"]);
                        foreach (var p in Pairs(qs["fields"])) SetField(doc, p[0], p[1], null);
                        if (withFile) SetResource(doc, qs["extension"], body);
                        SaveDoc(doc);
                        result = "CREATE_OK " + doc["id"]; break;
                    }
                case "prescanservice":
                    {
                        var doc = LoadDoc(qs["coverID"]);
                        if (doc == null) { result = "ERROR: cover " + qs["coverID"] + " not found"; break; }
                        foreach (var p in Pairs(qs["fields"]).Where(p => p[0] != "THUBAN_COVERCREATE_IDU")) SetField(doc, p[0], p[1], null);
                        if (withFile) SetResource(doc, qs["extension"], body);
                        SaveDoc(doc);
                        result = "UPDATE_OK"; break;
                    }
                case "searchservice":
                    {
                        var crit = Pairs(qs["criterias"]).ToList();
                        var show = (qs["showFields"] ?? "").Split('|', '&').Where(s => s != "").ToList();
                        var root = new XElement("searchResults");
                        foreach (var d in AllDocs().Where(d => string.Equals((string)d["docClass"], qs["clase"], StringComparison.OrdinalIgnoreCase) && crit.All(c => Field(d, c[0]) == c[1])))
                            root.Add(new XElement("item", new XAttribute("id", (string)d["id"]), new XAttribute("class", (string)d["docClass"]), new XAttribute("name", (string)d["name"]),
                                ((JArray)d["fields"]).Where(f => show.Count == 0 || show.Contains((string)f["key"], StringComparer.OrdinalIgnoreCase))
                                    .Select(f => new XElement("field", new XAttribute("name", (string)f["key"]), new XAttribute("value", (string)f["value"] ?? "")))));
                        type = "text/xml";
                        result = root.ToString(SaveOptions.DisableFormatting); break;
                    }
                case "adminservice":
                    {
                        type = "text/xml";
                        var x = XDocument.Parse(Encoding.UTF8.GetString(body));
                        string sp = x.Descendants().FirstOrDefault(e => e.Name.LocalName == "spName")?.Value ?? "";
                        var p = x.Descendants().Where(e => e.Name.LocalName == "inputParamsValues")
                            .ToDictionary(e => e.Elements().First(c => c.Name.LocalName == "key").Value, e => e.Elements().First(c => c.Name.LocalName == "value").Value, StringComparer.OrdinalIgnoreCase);
                        string err = "Unknown method " + method;
                        var rows = method == "executesp" ? ExecSP(user, sp, p, out err) : null;
                        var resp = new XElement("ExecuteStoredProcedureResponse", new XElement("CodRet", rows == null ? "01" : "00"));
                        if (rows == null) resp.Add(new XElement("msg", err));
                        else foreach (var r in rows) resp.Add(new XElement("result", new XElement("key", r.Key), new XElement("value", r.Value)));
                        result = resp.ToString(SaveOptions.DisableFormatting); break;
                    }
                default:
                    result = "ERROR: unknown service " + service; break;
            }
            return Encoding.UTF8.GetBytes(result);
        }
    }
}
