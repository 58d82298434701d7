// Stand-in for SharePoint's client object model (Microsoft.SharePoint.Client), which is not served.
// No SharePoint server is reached: the server is a local folder named by the SHAREPOINT_ROOT
// setting (environment variable), and a server-relative URL is a path under that folder. Work is
// queued as on a real client and done by ExecuteQuery, which fails for what is not there.
// List-item field values are kept beside their file in "<file>.fields" (Name=Value lines).
// Only the types and members that SimpleSharePoint calls are here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

namespace Microsoft.SharePoint.Client
{
    public class ClientContext
    {
        internal readonly string Root;
        readonly string url;

        public ClientContext(string webFullUrl)
        {
            url = new Uri(webFullUrl).AbsoluteUri;
            Root = Environment.GetEnvironmentVariable("SHAREPOINT_ROOT");
            // Construction fails here when the folder setting is missing, whereas the real
            // ClientContext constructor contacts no server and does not throw for a well-formed
            // URL.
            if (string.IsNullOrEmpty(Root) || !Directory.Exists(Root))
                throw new WebException("No site folder: set SHAREPOINT_ROOT to an existing folder");
            PendingRequest = new ClientRequest(url);
        }

        public Web Web => new Web(this);
        /// <summary>
        /// RequestTimeout is stored but never applied to any work here, unlike the real client,
        /// where it limits each request sent to the server.
        /// </summary>
        public int RequestTimeout { get; set; }
        public ClientRequest PendingRequest { get; private set; }

        /// <summary>
        /// Load fetches no properties here; it only queues a check that the object exists, and that
        /// check runs at ExecuteQuery.
        /// </summary>
        public void Load<T>(T clientObject) where T : ClientObject =>
            PendingRequest.Actions.Add(clientObject.Check);

        public void ExecuteQuery()
        {
            var actions = PendingRequest.Actions;
            PendingRequest = new ClientRequest(url);
            if (!Directory.Exists(MapPath(new Uri(url).AbsolutePath))) throw new WebException("Site Not Found: " + url);
            foreach (var action in actions) action();
        }

        internal string MapPath(string serverRelativeUrl) =>
            Path.Combine(Root, Uri.UnescapeDataString(serverRelativeUrl).Trim('/').Replace('/', Path.DirectorySeparatorChar));
    }

    public class ClientRequest
    {
        internal readonly List<Action> Actions = new List<Action>();
        internal ClientRequest(string url) { RequestExecutor = new WebRequestExecutor(url); }
        public WebRequestExecutor RequestExecutor { get; }
    }

    public class WebRequestExecutor
    {
        readonly string url;
        HttpWebRequest request;
        internal WebRequestExecutor(string url) { this.url = url; }
        public HttpWebRequest WebRequest => request ?? (request = (HttpWebRequest)System.Net.WebRequest.Create(url));
    }

    public abstract class ClientObject
    {
        internal readonly ClientContext Context;
        internal readonly string Url;
        internal ClientObject(ClientContext context, string url) { Context = context; Url = url; }
        internal string LocalPath => Context.MapPath(Url);
        internal abstract void Check();
    }

    public class Web : ClientObject
    {
        internal Web(ClientContext context) : base(context, "/") { }
        internal override void Check() { }
        public File GetFileByServerRelativeUrl(string serverRelativeUrl) => new File(Context, serverRelativeUrl);
        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl) => new Folder(Context, serverRelativeUrl);
    }

    public class Folder : ClientObject
    {
        internal Folder(ClientContext context, string url) : base(context, url) { }
        internal override void Check()
        {
            if (!Directory.Exists(LocalPath)) throw new DirectoryNotFoundException("Folder Not Found: " + Url);
        }
        public FolderCollection Folders => new FolderCollection(this);
        public void Update() => Context.PendingRequest.Actions.Add(Check);
    }

    public class FolderCollection
    {
        readonly Folder parent;
        internal FolderCollection(Folder parent) { this.parent = parent; }
        public Folder Add(string url)
        {
            var folder = new Folder(parent.Context, parent.Url.TrimEnd('/') + "/" + url);
            parent.Context.PendingRequest.Actions.Add(() => { parent.Check(); Directory.CreateDirectory(folder.LocalPath); });
            return folder;
        }
    }

    public class File : ClientObject
    {
        ListItem item;
        internal File(ClientContext context, string url) : base(context, url) { }
        internal override void Check()
        {
            if (!System.IO.File.Exists(LocalPath)) throw new FileNotFoundException("File Not Found: " + Url);
        }
        public ListItem ListItemAllFields => item ?? (item = new ListItem(this));

        public static void SaveBinaryDirect(ClientContext context, string serverRelativeUrl, Stream stream, bool overwriteIfExists)
        {
            using (var target = new FileStream(context.MapPath(serverRelativeUrl), overwriteIfExists ? FileMode.Create : FileMode.CreateNew))
                stream.CopyTo(target);
        }
    }

    public class ListItem : ClientObject
    {
        readonly File file;
        readonly Dictionary<string, object> values = new Dictionary<string, object>();
        internal ListItem(File file) : base(file.Context, file.Url) { this.file = file; }
        internal override void Check() => file.Check();

        /// <summary>
        /// Field values can only be set here, while the real ListItem indexer also reads them.
        /// </summary>
        public object this[string fieldName] { set { values[fieldName] = value; } }

        public void Update()
        {
            var changes = new Dictionary<string, object>(values);
            Context.PendingRequest.Actions.Add(() =>
            {
                Check();
                string path = LocalPath + ".fields";
                var all = System.IO.File.Exists(path)
                    ? System.IO.File.ReadAllLines(path).Select(l => l.Split(new[] { '=' }, 2)).ToDictionary(p => p[0], p => (object)p[1])
                    : new Dictionary<string, object>();
                foreach (var change in changes) all[change.Key] = change.Value;
                System.IO.File.WriteAllLines(path, all.Select(p => p.Key + "=" + p.Value));
            });
        }
    }
}
