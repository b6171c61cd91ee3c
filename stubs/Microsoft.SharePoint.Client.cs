// Stand-in for the SharePoint client object model (Microsoft.SharePointOnline.CSOM: Microsoft.SharePoint.Client and
// .Taxonomy), not served here: the members 007 Functions (ckSharepoint) and 006 DraviVo (DllLIbSharepoint.vb) call.
// A site is a folder of this machine: <root>/<host>/<site path>, root = environment variable SHAREPOINT_STANDIN_ROOT
// (default <temp>/sharepoint-standin). A list (library) is a sub-folder named by its title; a document is a file in it,
// with its field values in "<file>.fields.json". The list's fields are the lines of "<list>/_fields.txt"
// ("InternalName" or "InternalName|Type", then optional "|Hidden" / "|ReadOnly"). A site's description is its
// "_description.txt". Terms are in "<site>/_taxonomy/<store>/<group>/<set>.txt", one term a
// line ("Name" or "Name|guid"; child terms indented). Operations take effect at once; ExecuteQuery fails when the
// site folder does not exist (that is how a wrong site shows). Credentials are accepted as given.
using System.Collections;
using System.Linq.Expressions;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SharePoint.Client.Taxonomy;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.SharePoint.Client
{
    public enum ClientAuthenticationMode { Default, FormsAuthentication, Anonymous }

    public class FormsAuthenticationLoginInfo
    {
        public FormsAuthenticationLoginInfo(string loginName, string password) { LoginName = loginName; Password = password; }
        public string LoginName { get; }
        public string Password { get; }
    }

    public class ServerException : Exception { public ServerException(string message) : base(message) { } }

    public class WebRequestExecutor { public WebHeaderCollection RequestHeaders { get; } = new WebHeaderCollection(); }
    public class WebRequestEventArgs : EventArgs { public WebRequestExecutor WebRequestExecutor { get; } = new WebRequestExecutor(); }

    /// <summary>
    /// Properties here are read from the folders whenever they are accessed and never fail for
    /// being unloaded. In CSOM, reading a property that Load did not request and ExecuteQuery did
    /// not fetch throws PropertyOrFieldNotInitializedException.
    /// </summary>
    public class ClientObject { public ClientContext Context { get; internal set; } }

    public class ClientResult<T> { public T Value { get; internal set; } }

    // Load's retrievals name what to fetch; here every object is read whole, so Include hands the items on.
    public static class ClientObjectQueryableExtension
    {
        public static IEnumerable<T> Include<T>(this IEnumerable<T> clientObjects, params Expression<Func<T, object>>[] retrievals) where T : ClientObject => clientObjects;
    }

    public class ClientContext : IDisposable
    {
        public ClientContext(string webFullUrl)
        {
            Url = webFullUrl ?? throw new ArgumentNullException(nameof(webFullUrl));
            var uri = new Uri(webFullUrl);
            ServerRelativeRoot = uri.AbsolutePath.TrimEnd('/');
            string root = Environment.GetEnvironmentVariable("SHAREPOINT_STANDIN_ROOT");
            if (string.IsNullOrEmpty(root)) root = Path.Combine(Path.GetTempPath(), "sharepoint-standin");
            SiteFolder = Path.Combine(new[] { root, uri.Host }.Concat(uri.AbsolutePath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).Select(Uri.UnescapeDataString)).ToArray());
            Web = new Web(this);
        }

        public string Url { get; }
        public ICredentials Credentials { get; set; }
        public ClientAuthenticationMode AuthenticationMode { get; set; }
        public FormsAuthenticationLoginInfo FormsAuthenticationLoginInfo { get; set; }
        public int RequestTimeout { get; set; } = 180000;
        public Web Web { get; }
        /// <summary>
        /// Always false in this stub. In CSOM it is true while loads or changes are queued and not
        /// yet sent by ExecuteQuery.
        /// </summary>
        public bool HasPendingRequest => false;
        public event EventHandler<WebRequestEventArgs> ExecutingWebRequest;

        internal string SiteFolder { get; }
        internal string ServerRelativeRoot { get; }

        /// <summary>
        /// Does nothing in this stub, since every property is read on access. In CSOM it queues the
        /// retrieval of the object, or of only the named properties, for the next ExecuteQuery.
        /// </summary>
        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) { }

        public void ExecuteQuery()
        {
            // Headers a handler adds to RequestHeaders go nowhere here, because the event
            // arguments are dropped after the call. In CSOM they are sent with the request.
            ExecutingWebRequest?.Invoke(this, new WebRequestEventArgs());
            if (!Directory.Exists(SiteFolder)) throw new ServerException("El sitio no existe: " + Url);
        }

        public Task ExecuteQueryAsync() => Task.Run(ExecuteQuery);

        public void Dispose() { }

        /// <summary>Local path of a server-relative or absolute URL of this site.</summary>
        internal string LocalPath(string url)
        {
            string path = url.StartsWith("http", StringComparison.OrdinalIgnoreCase) ? new Uri(url).AbsolutePath : url;
            path = Uri.UnescapeDataString(path);
            if (path.StartsWith(ServerRelativeRoot, StringComparison.OrdinalIgnoreCase)) path = path.Substring(ServerRelativeRoot.Length);
            return Path.Combine(new[] { SiteFolder }.Concat(path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)).ToArray());
        }
    }

    public class Web : ClientObject
    {
        internal Web(ClientContext ctx) { Context = ctx; Lists = new ListCollection(ctx); }
        public ListCollection Lists { get; }
        public string Title => Path.GetFileName(Context.SiteFolder);
        public string Url => Context.Url;
        public string Description { get { string f = Path.Combine(Context.SiteFolder, "_description.txt"); return System.IO.File.Exists(f) ? System.IO.File.ReadAllText(f).Trim() : ""; } }
        public File GetFileByUrl(string url) => new File(Context, Context.LocalPath(url));
        public File GetFileByServerRelativeUrl(string url) => GetFileByUrl(url);
    }

    public class ListCollection : ClientObject, IEnumerable<List>
    {
        internal ListCollection(ClientContext ctx) { Context = ctx; }
        public List GetByTitle(string title) => new List(Context, title);
        public IEnumerator<List> GetEnumerator() => (Directory.Exists(Context.SiteFolder) ? Directory.GetDirectories(Context.SiteFolder) : new string[0])
            .Select(Path.GetFileName).Where(n => !n.StartsWith("_")).OrderBy(n => n, StringComparer.OrdinalIgnoreCase).Select(GetByTitle).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class List : ClientObject
    {
        internal List(ClientContext ctx, string title)
        {
            Context = ctx; Title = title;
            Folder = Path.Combine(ctx.SiteFolder, title);
            RootFolder = new Folder(this);
        }
        internal string Folder { get; }
        public string Title { get; }
        public Folder RootFolder { get; }
        public string DocumentTemplateUrl => "/" + Title + "/Forms/template.dotx";
        public DateTime Created => Directory.GetCreationTime(Folder);
        public int ItemCount => GetItems(null).Count;

        public FieldCollection Fields
        {
            get
            {
                var fields = new FieldCollection();
                string def = Path.Combine(Folder, "_fields.txt");
                if (System.IO.File.Exists(def))
                    foreach (var line in System.IO.File.ReadAllLines(def).Select(l => l.Trim()).Where(l => l.Length > 0))
                    {
                        var p = line.Split('|');
                        var f = p.Length > 1 && p[1].Equals("Taxonomy", StringComparison.OrdinalIgnoreCase)
                            ? new TaxonomyField(p[0]) : new Field(p[0]) { Type = p.Length > 1 && p[1].Length > 0 ? p[1] : "Text" };
                        f.Hidden = p.Skip(2).Contains("Hidden", StringComparer.OrdinalIgnoreCase);
                        f.ReadOnlyField = p.Skip(2).Contains("ReadOnly", StringComparer.OrdinalIgnoreCase);
                        fields.Add(f);
                    }
                return fields;
            }
        }

        /// <summary>The documents of the list; a query's &lt;Eq&gt; conditions (field = value) and &lt;RowLimit&gt; are applied.</summary>
        public ListItemCollection GetItems(CamlQuery query)
        {
            var items = new ListItemCollection();
            if (!Directory.Exists(Folder)) throw new ServerException("La lista no existe: " + Title);
            string xml = query?.ViewXml ?? "";
            var conds = Regex.Matches(xml, @"<Eq>\s*<FieldRef\s+Name=['""]([^'""]+)['""]\s*/>\s*<Value[^>]*>([^<]*)</Value>\s*</Eq>", RegexOptions.IgnoreCase)
                .Cast<Match>().Select(m => (m.Groups[1].Value, System.Net.WebUtility.HtmlDecode(m.Groups[2].Value))).ToList();
            var limit = Regex.Match(xml, @"<RowLimit[^>]*>(\d+)</RowLimit>", RegexOptions.IgnoreCase);
            foreach (var f in Directory.GetFiles(Folder).OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
            {
                string name = Path.GetFileName(f);
                if (name.EndsWith(".fields.json", StringComparison.OrdinalIgnoreCase) || name.StartsWith("_")) continue;
                var item = new File(Context, f).ListItemAllFields;
                if (conds.All(c => string.Equals(Convert.ToString(item.FieldValues.TryGetValue(c.Item1, out var v) ? v : null), c.Item2, StringComparison.OrdinalIgnoreCase)))
                    items.Add(item);
                if (limit.Success && items.Count >= int.Parse(limit.Groups[1].Value)) break;
            }
            return items;
        }
    }

    public class Folder : ClientObject
    {
        internal Folder(List list) { Context = list.Context; Files = new FileCollection(list); }
        public FileCollection Files { get; }
    }

    public class FileCreationInformation
    {
        public byte[] Content { get; set; }
        public Stream ContentStream { get; set; }
        public string Url { get; set; }
        public bool Overwrite { get; set; }
    }

    public class FileCollection : ClientObject
    {
        private readonly List _list;
        internal FileCollection(List list) { _list = list; Context = list.Context; }

        public File Add(FileCreationInformation info)
        {
            if (!Directory.Exists(_list.Folder)) throw new ServerException("La lista no existe: " + _list.Title);
            string name = Uri.UnescapeDataString((info.Url ?? "").Split('/').Last());
            string path = Path.Combine(_list.Folder, name);
            if (System.IO.File.Exists(path) && !info.Overwrite) throw new ServerException("Ya existe un archivo con el nombre " + name);
            if (info.ContentStream != null)
                using (var fs = System.IO.File.Create(path)) info.ContentStream.CopyTo(fs);
            else
                System.IO.File.WriteAllBytes(path, info.Content ?? new byte[0]);
            return new File(Context, path);
        }
    }

    public class File : ClientObject
    {
        internal File(ClientContext ctx, string localPath) { Context = ctx; LocalPath = localPath; }
        internal string LocalPath { get; }
        public string Name => Path.GetFileName(LocalPath);
        public bool Exists => System.IO.File.Exists(LocalPath);
        public string ServerRelativeUrl => Context.ServerRelativeRoot + "/" + LocalPath.Substring(Context.SiteFolder.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '/');
        public ListItem ListItemAllFields => new ListItem(this);

        public ClientResult<Stream> OpenBinaryStream()
        {
            if (!Exists) throw new ServerException("El archivo no existe: " + ServerRelativeUrl);
            return new ClientResult<Stream> { Value = new MemoryStream(System.IO.File.ReadAllBytes(LocalPath)) };
        }
    }

    public class ListItem : ClientObject
    {
        private readonly File _file;
        internal ListItem(File file)
        {
            _file = file; Context = file.Context;
            string meta = file.LocalPath + ".fields.json";
            if (System.IO.File.Exists(meta))
                foreach (var p in JObject.Parse(System.IO.File.ReadAllText(meta)).Properties())
                    FieldValues[p.Name] = p.Value.Type == JTokenType.Object && p.Value["TermGuid"] != null
                        ? p.Value.ToObject<TaxonomyFieldValue>() : (object)p.Value.ToString();
            FieldValues["FileLeafRef"] = file.Name;
            FieldValues["FileRef"] = file.ServerRelativeUrl;
        }

        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string fieldName]
        {
            get => FieldValues.TryGetValue(fieldName, out var v) ? v : null;
            set => FieldValues[fieldName] = value;
        }

        /// <summary>Writes the field values beside the document.</summary>
        public void Update()
        {
            var jo = new JObject();
            foreach (var kv in FieldValues)
                if (kv.Key != "FileLeafRef" && kv.Key != "FileRef")
                    jo[kv.Key] = kv.Value == null ? JValue.CreateNull() : JToken.FromObject(kv.Value);
            System.IO.File.WriteAllText(_file.LocalPath + ".fields.json", jo.ToString(Formatting.Indented));
        }
    }

    public class ListItemCollection : ClientObject, IEnumerable<ListItem>
    {
        private readonly List<ListItem> _items = new List<ListItem>();
        internal void Add(ListItem item) => _items.Add(item);
        public int Count => _items.Count;
        public ListItem this[int index] => _items[index];
        public IEnumerator<ListItem> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
    }

    public class CamlQuery
    {
        public string ViewXml { get; set; } = "";
        public static CamlQuery CreateAllItemsQuery() => new CamlQuery();
    }

    public class Field : ClientObject
    {
        /// <summary>
        /// Title and StaticName always equal the internal name here. In SharePoint a field's Title
        /// is its display name and can differ from the internal name.
        /// </summary>
        public Field(string internalName) { InternalName = StaticName = Title = internalName; }
        public string InternalName { get; }
        public string StaticName { get; }
        public string Title { get; }
        internal string Type { get; set; } = "Text";
        public virtual string TypeAsString => Type;
        /// <summary>
        /// In SharePoint this is a readable type name rather than the type code. Here it repeats
        /// TypeAsString.
        /// </summary>
        public string TypeDisplayName => TypeAsString;
        public bool Hidden { get; internal set; }
        public bool ReadOnlyField { get; internal set; }
    }

    public class FieldCollection : ClientObject, IEnumerable<Field>
    {
        private readonly List<Field> _fields = new List<Field>();
        internal void Add(Field f) => _fields.Add(f);
        public int Count => _fields.Count;
        /// <summary>
        /// A name that matches no field gives null here, whereas in CSOM the call fails at
        /// ExecuteQuery.
        /// </summary>
        public Field GetByInternalNameOrTitle(string name) => _fields.FirstOrDefault(f => f.InternalName.Equals(name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<Field> GetEnumerator() => _fields.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _fields.GetEnumerator();
    }
}

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TaxonomyFieldValue
    {
        public string Label { get; set; } = "";
        public string TermGuid { get; set; } = "";
        public int WssId { get; set; } = -1;
    }

    public class TaxonomyField : Field
    {
        public TaxonomyField(string internalName) : base(internalName) { }
        public override string TypeAsString => "TaxonomyFieldType";
        public void SetFieldValueByValue(ListItem item, TaxonomyFieldValue value) => item[InternalName] = value;
    }

    public class Term : ClientObject
    {
        public string Name { get; internal set; } = "";
        public Guid Id { get; internal set; }
        public TermCollection Terms { get; } = new TermCollection();
    }

    public class TermCollection : ClientObject, IEnumerable<Term>
    {
        private readonly List<Term> _terms = new List<Term>();
        internal void Add(Term t) => _terms.Add(t);
        public int Count => _terms.Count;
        public Term GetByName(string name) => _terms.FirstOrDefault(t => t.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<Term> GetEnumerator() => _terms.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _terms.GetEnumerator();
    }

    public class TermSet : ClientObject
    {
        internal TermSet(string file)
        {
            Name = Path.GetFileNameWithoutExtension(file);
            var stack = new List<(int indent, Term term)>();
            if (!System.IO.File.Exists(file)) return;
            foreach (var raw in System.IO.File.ReadAllLines(file))
            {
                if (raw.Trim().Length == 0) continue;
                int indent = raw.Length - raw.TrimStart().Length;
                var p = raw.Trim().Split('|');
                // A line without an id gets one hashed from the set name and the term name, so it
                // stays the same on every read. In SharePoint each term has its own stored id.
                var term = new Term { Name = p[0].Trim(), Id = p.Length > 1 && Guid.TryParse(p[1], out var g) ? g : NameGuid(Name + "/" + p[0].Trim()) };
                while (stack.Count > 0 && stack[stack.Count - 1].indent >= indent) stack.RemoveAt(stack.Count - 1);
                if (stack.Count == 0) Terms.Add(term); else stack[stack.Count - 1].term.Terms.Add(term);
                stack.Add((indent, term));
            }
        }
        public string Name { get; }
        public TermCollection Terms { get; } = new TermCollection();

        private static Guid NameGuid(string name)
        {
            using var md5 = MD5.Create();
            return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(name)));
        }
    }

    public class TermSetCollection : ClientObject
    {
        private readonly string _folder;
        internal TermSetCollection(string folder) { _folder = folder; }
        public TermSet GetByName(string name) => new TermSet(Path.Combine(_folder, name + ".txt"));
        internal IEnumerable<TermSet> All => Directory.Exists(_folder) ? Directory.GetFiles(_folder, "*.txt").Select(f => new TermSet(f)) : Enumerable.Empty<TermSet>();
    }

    public class TermGroup : ClientObject
    {
        internal TermGroup(string folder) { Name = Path.GetFileName(folder); TermSets = new TermSetCollection(folder); }
        public string Name { get; }
        public TermSetCollection TermSets { get; }
    }

    public class TermGroupCollection : ClientObject
    {
        private readonly string _folder;
        internal TermGroupCollection(string folder) { _folder = folder; }
        public TermGroup GetByName(string name) => new TermGroup(Path.Combine(_folder, name));
        internal IEnumerable<TermGroup> All => Directory.Exists(_folder) ? Directory.GetDirectories(_folder).Select(d => new TermGroup(d)) : Enumerable.Empty<TermGroup>();
    }

    public class TermStore : ClientObject
    {
        internal TermStore(string folder) { Name = Path.GetFileName(folder); Groups = new TermGroupCollection(folder); }
        public string Name { get; }
        public TermGroupCollection Groups { get; }
    }

    public class TermStoreCollection : ClientObject, IEnumerable<TermStore>
    {
        private readonly string _folder;
        internal TermStoreCollection(string folder) { _folder = folder; }
        public TermStore GetByName(string name) => new TermStore(Path.Combine(_folder, name));
        private IEnumerable<TermStore> All => Directory.Exists(_folder) ? Directory.GetDirectories(_folder).Select(d => new TermStore(d)) : Enumerable.Empty<TermStore>();
        public IEnumerator<TermStore> GetEnumerator() => All.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TaxonomySession : ClientObject
    {
        private TaxonomySession(ClientContext ctx) { Context = ctx; TermStores = new TermStoreCollection(Path.Combine(ctx.SiteFolder, "_taxonomy")); }
        public static TaxonomySession GetTaxonomySession(ClientContext context) => new TaxonomySession(context);
        public TermStoreCollection TermStores { get; }

        /// <summary>The terms (at any depth, in any store) whose id is one of the given ones.</summary>
        public TermCollection GetTermsById(Guid[] ids)
        {
            var result = new TermCollection();
            foreach (var store in TermStores)
                foreach (var group in store.Groups.All)
                    foreach (var set in group.TermSets.All)
                        Collect(set.Terms, ids ?? new Guid[0], result);
            return result;
        }

        private static void Collect(TermCollection terms, Guid[] ids, TermCollection result)
        {
            foreach (var t in terms)
            {
                if (ids.Contains(t.Id)) result.Add(t);
                Collect(t.Terms, ids, result);
            }
        }
    }
}
