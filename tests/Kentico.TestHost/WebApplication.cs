using System;
using System.Collections;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Hosting;
using System.Xml;

namespace Kentico.TestHost
{
    /// <summary>
    /// A web application of the repository run in-process by ASP.NET's own host, for the tests:
    /// requests go through the real pages. The application runs in a folder of its own whose
    /// entries (and those of its bin folder) link to those of the application's root, with the
    /// application's web.config set to a new copy of the sample database, and this assembly in bin. An instance lives in the application's domain.
    /// </summary>
    public class WebApplication : MarshalByRefObject
    {
        /// <summary>
        /// The repository's root folder.
        /// </summary>
        public static string RepositoryRoot
        {
            get { return FindRoot(); }
        }

        readonly Hashtable cookies = new Hashtable();
        string referer;

        static string FindRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "Kentico.slnx")))
            {
                dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            }
            return dir;
        }

        /// <summary>
        /// The licence key setting of the applications begun behind the check: no key (it fails the
        /// validator's checksum), only the product code and the never-expiring date that the pages read.
        /// </summary>
        public const string NoKey = "CS00-0000000-00000000-000000";

        /// <summary>
        /// Starts Debian's aiosmtpd on the SMTP server of the settings (127.0.0.1:25), keeping the
        /// mails in the Maildir folder.
        /// </summary>
        public static Process StartSmtpSink(string folder)
        {
            Process sink = Process.Start(new ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " + folder) { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    new System.Net.Sockets.TcpClient("127.0.0.1", 25).Close();
                    return sink;
                }
                catch (System.Net.Sockets.SocketException)
                {
                    System.Threading.Thread.Sleep(100);
                }
            }
            sink.Kill();
            throw new InvalidOperationException("The SMTP sink did not start.");
        }

        /// <summary>
        /// Starts the application of the folder (e.g. "015_APIExamplesCS") as a user starts it.
        /// </summary>
        public static WebApplication Start(string folder)
        {
            return Start(folder, false);
        }

        /// <summary>
        /// Starts the application of the folder; behind the licence check, the test's own act marks
        /// the check as passed and the licence key setting is NoKey.
        /// </summary>
        public static WebApplication Start(string folder, bool behindLicenceCheck)
        {
            return Start(folder, behindLicenceCheck, true);
        }

        /// <summary>
        /// Starts the application behind the licence check with settings of its web.config changed
        /// (key, value, key, value ...).
        /// </summary>
        public static WebApplication Start(string folder, params string[] settings)
        {
            return Start(folder, true, true, settings);
        }

        /// <summary>
        /// Starts the application; not installed, its connection string is empty. The settings are
        /// pairs of an appSettings key and the value that the test's own web.config gives it.
        /// </summary>
        public static WebApplication Start(string folder, bool behindLicenceCheck, bool installed, params string[] settings)
        {
            string root = Path.Combine(RepositoryRoot, folder, "src");
            string site = Path.Combine(Path.GetTempPath(), "kentico-site-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(site, "bin"));
            foreach (string entry in Directory.GetFileSystemEntries(root).Concat(Directory.GetFileSystemEntries(Path.Combine(root, "bin"))))
            {
                string name = entry.Substring(root.Length + 1);
                if (name != "web.config" && name != "bin" && name != "bin/Kentico.TestHost.dll")
                {
                    Process.Start("ln", "-s \"" + entry + "\" \"" + Path.Combine(site, name) + "\"").WaitForExit();
                }
            }
            File.Copy(typeof(WebApplication).Assembly.Location, Path.Combine(site, "bin", "Kentico.TestHost.dll"), true);
            string database = Path.Combine(site, "test.db");
            SqlServerStandIn.DataConnection.CreateDatabase(database, Path.Combine(RepositoryRoot, "002_KenticoCMSCMSDesk", "src", "cmsdesk", "SQL"));
            XmlDocument config = new XmlDocument();
            config.Load(Path.Combine(root, "web.config"));
            SetAppSetting(config, "CMSConnectionString", installed ? "Data Source=" + database : "");
            if (behindLicenceCheck)
            {
                SetAppSetting(config, "CMSLicenseKey", NoKey);
            }
            for (int i = 0; i + 1 < settings.Length; i += 2)
            {
                SetAppSetting(config, settings[i], settings[i + 1]);
            }
            config.Save(Path.Combine(site, "web.config"));

            // System.Web reads pages case-blind, as under serve's MONO_IOMAP=all (the desk's pages spelt in two ways).
            Environment.SetEnvironmentVariable("MONO_IOMAP", "all");
            WebApplication app = (WebApplication)ApplicationHost.CreateApplicationHost(typeof(WebApplication), "/", site);
            app.UseDatabase(database);
            if (behindLicenceCheck)
            {
                app.PassLicenseCheck();
            }
            return app;
        }

        static void SetAppSetting(XmlDocument config, string key, string value)
        {
            XmlElement add = (XmlElement)config.SelectSingleNode("/configuration/appSettings/add[@key='" + key + "']");
            if (add == null)
            {
                add = config.CreateElement("add");
                add.SetAttribute("key", key);
                config.SelectSingleNode("/configuration/appSettings").AppendChild(add);
            }
            add.SetAttribute("value", value);
        }

        string database;

        void UseDatabase(string file)
        {
            database = file;
        }

        /// <summary>
        /// Returns the first column of the rows that the query (SQLite) finds in the application's database.
        /// </summary>
        public string[] Query(string sql)
        {
            using (Mono.Data.Sqlite.SqliteConnection connection = new Mono.Data.Sqlite.SqliteConnection("Data Source=" + database))
            {
                connection.Open();
                System.Collections.Generic.List<string> rows = new System.Collections.Generic.List<string>();
                using (System.Data.IDataReader reader = new Mono.Data.Sqlite.SqliteCommand(sql, connection).ExecuteReader())
                {
                    while (reader.Read())
                    {
                        rows.Add(Convert.ToString(reader[0]));
                    }
                }
                return rows.ToArray();
            }
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        /// <summary>
        /// Marks the licence check as passed for the host's address, in the application's domain.
        /// </summary>
        void PassLicenseCheck()
        {
            Type manager = Type.GetType("Kentico.LicenseProvider.LicenseManager, Kentico.LicenseProvider");
            manager.GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, true);
            CheckedAddresses()[new Worker("", null, null, this).Address] = Enum.Parse(Type.GetType("Kentico.LicenseProvider.LicenseValidityResultEnum, Kentico.LicenseProvider"), "OK");
        }

        /// <summary>
        /// The licence check's results by address, in the application's domain.
        /// </summary>
        static Hashtable CheckedAddresses()
        {
            Type manager = Type.GetType("Kentico.LicenseProvider.LicenseManager, Kentico.LicenseProvider");
            return (Hashtable)manager.GetField("mCheckedURLsResults", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        }

        /// <summary>
        /// Requests the page (path and query below the application, e.g. "runSample.aspx?x=1"),
        /// posting the form fields when given; cookies are kept between requests and the page
        /// requested before is the referrer, as in a browser that follows links. Returns the
        /// status code, a line per header and the body.
        /// </summary>
        public string Request(string pathAndQuery, NameValueCollection form)
        {
            byte[] body = null;
            if (form != null)
            {
                StringBuilder data = new StringBuilder();
                foreach (string key in form)
                {
                    data.Append(data.Length > 0 ? "&" : "").Append(HttpUtility.UrlEncode(key)).Append("=").Append(HttpUtility.UrlEncode(form[key]));
                }
                body = Encoding.UTF8.GetBytes(data.ToString());
            }
            return Request(pathAndQuery, body, "application/x-www-form-urlencoded");
        }

        /// <summary>
        /// Requests the page posting the form fields and one file as multipart/form-data.
        /// </summary>
        public string Request(string pathAndQuery, NameValueCollection form, string fileField, string fileName, byte[] content)
        {
            string boundary = "----" + Guid.NewGuid().ToString("N");
            StringBuilder head = new StringBuilder();
            foreach (string key in form)
            {
                head.Append("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + key + "\"\r\n\r\n" + form[key] + "\r\n");
            }
            head.Append("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + fileField + "\"; filename=\"" + fileName + "\"\r\nContent-Type: application/octet-stream\r\n\r\n");
            byte[] body = Encoding.UTF8.GetBytes(head.ToString()).Concat(content).Concat(Encoding.UTF8.GetBytes("\r\n--" + boundary + "--\r\n")).ToArray();
            return Request(pathAndQuery, body, "multipart/form-data; boundary=" + boundary);
        }

        /// <summary>
        /// Serves the application over HTTP on 127.0.0.1 (a free port) from this domain until the
        /// process ends: each request goes to the application as Request sends it, with its body,
        /// content type, SOAP action and referrer, at the listened address, and its answer goes back
        /// whole (status, every header, body); a folder's request goes to its default.aspx. A request
        /// that the client abandons ends only that request. Returns the address ("http://127.0.0.1:port/").
        /// </summary>
        public string Listen()
        {
            System.Net.Sockets.TcpListener free = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            free.Start();
            string host = "127.0.0.1:" + ((System.Net.IPEndPoint)free.LocalEndpoint).Port;
            string address = "http://" + host + "/";
            free.Stop();
            // The requests come to the listened address, which has the check's result of the host's own.
            Hashtable results = CheckedAddresses();
            object result = results[new Worker("", null, null, this).Address];
            if (result != null)
            {
                results["http://" + host] = result;
            }
            System.Net.HttpListener listener = new System.Net.HttpListener();
            listener.Prefixes.Add(address);
            listener.Start();
            new System.Threading.Thread(() =>
            {
                while (true)
                {
                    System.Net.HttpListenerContext context = listener.GetContext();
                    try
                    {
                        MemoryStream body = new MemoryStream();
                        context.Request.InputStream.CopyTo(body);
                        // A folder's default.aspx answers for the folder, as serve's nginx has it.
                        string url = context.Request.RawUrl.TrimStart('/'), path = url.Split('?')[0];
                        url = path == "" || path.EndsWith("/") ? path + "default.aspx" + url.Substring(path.Length) : url;
                        Worker worker = Run(url, context.Request.HttpMethod == "POST" ? body.ToArray() : null, context.Request.ContentType, context.Request.Headers["SOAPAction"], context.Request.Headers["Referer"], host);
                        context.Response.StatusCode = worker.Status;
                        foreach (string header in worker.Headers.ToString().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            string name = header.Substring(0, header.IndexOf(':'));
                            if (name.ToLower() != "content-length")
                            {
                                context.Response.Headers.Add(name, header.Substring(name.Length + 2));
                            }
                        }
                        byte[] data = worker.Body.ToArray();
                        context.Response.ContentLength64 = data.Length;
                        context.Response.OutputStream.Write(data, 0, data.Length);
                        context.Response.Close();
                    }
                    catch (Exception e) when (e is IOException || e is System.Net.HttpListenerException || e is ObjectDisposedException)
                    {
                        // The client went away before the answer was written.
                    }
                }
            }) { IsBackground = true }.Start();
            return address;
        }

        string Request(string pathAndQuery, byte[] body, string contentType)
        {
            Worker worker = Run(pathAndQuery, body, contentType, null, referer, null);
            referer = worker.Address + "/" + pathAndQuery;
            return worker.Status + "\n" + worker.Headers + "\n" + Encoding.UTF8.GetString(worker.Body.ToArray());
        }

        Worker Run(string pathAndQuery, byte[] body, string contentType, string soapAction, string referer, string host)
        {
            Worker worker = new Worker(pathAndQuery, body, contentType, this);
            worker.SoapAction = soapAction;
            worker.Referer = referer;
            worker.Host = host ?? worker.Host;
            HttpRuntime.ProcessRequest(worker);
            worker.Done.WaitOne(TimeSpan.FromSeconds(60));
            return worker;
        }

        /// <summary>
        /// Returns the fields that the form of the page posts back: its hidden inputs (view state,
        /// event validation ...), then the given fields.
        /// </summary>
        public static NameValueCollection PostBack(string page, params string[] fields)
        {
            NameValueCollection form = new NameValueCollection();
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
            {
                form[m.Groups[1].Value] = HttpUtility.HtmlDecode(m.Groups[2].Value);
            }
            for (int i = 0; i + 1 < fields.Length; i += 2)
            {
                form[fields[i]] = fields[i + 1];
            }
            return form;
        }

        class Worker : SimpleWorkerRequest
        {
            readonly byte[] body;
            readonly string contentType;
            readonly WebApplication app;
            readonly string page, rawPage;
            public string SoapAction;
            public string Referer;
            public string Host = "localhost:8080";
            public MemoryStream Body = new MemoryStream();
            public int Status = 200;
            public StringBuilder Headers = new StringBuilder();
            public System.Threading.ManualResetEvent Done = new System.Threading.ManualResetEvent(false);

            // The path goes to the application with its escapes decoded, as a web server gives it ("+" stays); the raw URL and query as sent.
            public Worker(string pathAndQuery, byte[] body, string contentType, WebApplication app)
                : base(Uri.UnescapeDataString(pathAndQuery.Split('?')[0]), pathAndQuery.Contains("?") ? pathAndQuery.Substring(pathAndQuery.IndexOf('?') + 1) : "", TextWriter.Null)
            {
                this.app = app;
                this.body = body;
                this.contentType = contentType;
                rawPage = "/" + pathAndQuery.Split('?')[0];
                page = Uri.UnescapeDataString(rawPage);
            }

            /// <summary>
            /// The scheme, host and port of the requests.
            /// </summary>
            public string Address
            {
                get { return "http://" + GetServerName() + ":" + GetLocalPort(); }
            }

            public override string GetUriPath() { return page; }
            public override string GetFilePath() { return page; }
            public override string GetPathInfo() { return ""; }
            public override string GetRawUrl() { return rawPage + (GetQueryString() == "" ? "" : "?" + GetQueryString()); }
            public override string GetServerName() { return Host.Split(':')[0]; }
            public override int GetLocalPort() { return int.Parse(Host.Split(':')[1]); }
            public override string GetHttpVerbName() { return body == null ? "GET" : "POST"; }
            public override byte[] GetPreloadedEntityBody() { return body; }
            public override bool IsEntireEntityBodyIsPreloaded() { return true; }

            public override string GetKnownRequestHeader(int index)
            {
                if (index == HeaderContentType && body != null) return contentType;
                if (index == HeaderContentLength && body != null) return body.Length.ToString();
                if (index == HeaderHost) return GetServerName() + ":" + GetLocalPort();
                if (index == HeaderReferer) return Referer;
                if (index == HeaderCookie && app.cookies.Count > 0)
                {
                    StringBuilder cookie = new StringBuilder();
                    foreach (DictionaryEntry c in app.cookies) cookie.Append(c.Key).Append("=").Append(c.Value).Append("; ");
                    return cookie.ToString();
                }
                return base.GetKnownRequestHeader(index);
            }

            public override string GetUnknownRequestHeader(string name)
            {
                return name.ToLower() == "soapaction" ? SoapAction : base.GetUnknownRequestHeader(name);
            }

            public override string[][] GetUnknownRequestHeaders()
            {
                return SoapAction == null ? base.GetUnknownRequestHeaders() : new[] { new[] { "SOAPAction", SoapAction } };
            }

            public override void SendStatus(int statusCode, string statusDescription) { Status = statusCode; }

            public override void SendKnownResponseHeader(int index, string value)
            {
                SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
            }

            public override void SendUnknownResponseHeader(string name, string value)
            {
                Headers.Append(name).Append(": ").Append(value).Append("\n");
                if (name.ToLower() == "set-cookie")
                {
                    string pair = value.Split(';')[0];
                    app.cookies[pair.Substring(0, pair.IndexOf('='))] = pair.Substring(pair.IndexOf('=') + 1);
                }
            }

            public override void SendResponseFromMemory(byte[] data, int length)
            {
                Body.Write(data, 0, length);
            }

            public override void SendResponseFromFile(string filename, long offset, long length)
            {
                // The whole file: the application's files are symbolic links, whose own length Mono gives.
                byte[] data = File.ReadAllBytes(filename);
                SendResponseFromMemory(data, data.Length);
            }

            public override void EndOfRequest() { Done.Set(); }
        }
    }
}
