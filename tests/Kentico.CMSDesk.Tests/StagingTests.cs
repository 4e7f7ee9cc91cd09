/*
 * Starts receiving applications, registers each one in the desk through its server edit page,
 * makes content changes in the desk and then synchronizes. Each test then checks the receiver's
 * database through Query, or the refusal that the desk records on a task's status page. AddServer
 * and CompleteSynchronization are shared with the refusal and certificate tests; the latter finds
 * its server's row by name, whatever servers were added before. X509Desk installs a fresh
 * certificate and its private key in the machine's stores before its desk starts, and removes both
 * when xUnit disposes it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// Content staging to the receiving service (033), started in-process with its own database and
    /// served over HTTP on 127.0.0.1; the desk's server points at it.
    /// </summary>
    public class StagingTests : IClassFixture<Desk>
    {
        readonly Desk desk;

        public StagingTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// As in ModulesTests, opens the page with its status check and posts back from that copy.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }

        /// <summary>
        /// Adds a server in the desk whose URL is the receiver's service, served over HTTP.
        /// </summary>
        internal static void AddServer(Desk desk, string name, WebApplication receiver)
        {
            // EditServer with id 0 is the form for a new server.
            const string url = "cmsdesk/tools/Staging/EditServer.aspx?id=0";
            // The service URL is the receiver's listening address followed by the service page.
            desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "txtServerName", name, "txtServerURL", receiver.Listen() + "SyncReceiver.asmx", "btnOK", "OK"));
        }

        [Fact]
        public void UpdateMoveAndDeleteReachTheReceiversDatabaseThroughSynchronizeAll()
        {
            // Started behind the licence check like the desk, so that this receiver accepts the
            // tasks.
            WebApplication receiver = WebApplication.Start("033_KenticoCMSSyncWebService", true);
            AddServer(desk, "Receiver", receiver);

            const string url = "cmsdesk/content/edit.aspx?idpath=/2&action=insert&classname=cms.file";
            // Inserts a file document under /2 with the description Manual and an upload passed as
            // field name, file name and bytes. Its alias later shows as /home/manual-txt.
            desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "CMSForm1$ctl00$FileDescription", "Manual", "CMSForm1$ctl00$btnOK", "OK"), "CMSForm1$ctl00$FileBinary$fileUpload", "manual.txt", System.Text.Encoding.UTF8.GetBytes("Read me first."));
            // The tree data carries its HTML inside a script string, so quotes arrive escaped with
            // a backslash. The new node's id is the number after /2/ on the node titled
            // manual.txt.
            string nodeId = Regex.Match(desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/2&value=/2&action=expandnode"), @"nodeTxt_/2/(\d+)\\"" class=\\""TreeNodeText\\"" title=\\""manual.txt").Groups[1].Value;
            desk.Open("cmsdesk/content/Relationships.aspx?idpath=/2/" + nodeId);
            // Relates the new node to node 9, which the receiver query below expects as its right
            // node.
            Post("cmsdesk/content/editrelationship.aspx?MainNodeID=" + nodeId, "otherNodeID", "9", "drpRelationshipName", "1", "btnOK", "OK");
            // Node /7/12 is the headset that the task text shows moving from products to news.
            desk.Open("cmsdesk/content/TreeData.aspx?action=move&sourceIDPath=/7/12&idpath=/4");
            // Node /7/8/10 is Nokia 6680 under products/nokia, deleted with destroy set to false.
            desk.Open("cmsdesk/content/TreeData.aspx?action=delete&idpath=/7/8/10&destroy=false&culture=en-us");

            string tasks = desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx");
            Assert.Contains("<td>Update document /home/manual-txt</td>", tasks);
            Assert.Contains("<td>Move document /products/Bluetooth headset HS-3 to /news/Bluetooth headset HS-3</td>", tasks);
            Assert.Contains("<td>Delete document /products/nokia/Nokia 6680</td>", tasks);
            desk.App.Request("cmsdesk/tools/Staging/ApproveChanges.aspx", WebApplication.PostBack(tasks, "btnSyncAll", "Synchronize all"));

            Assert.DoesNotContain("<td>Update document", desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"));
            // After Synchronize all, the receiver holds the file's description, the relationship
            // to node 9 and the moved alias path, and no longer holds the Nokia 6680 node.
            Assert.Equal(new[] { "Manual" }, receiver.Query("SELECT FileDescription FROM CMS_File"));
            Assert.Equal(new[] { "9" }, receiver.Query("SELECT r.RightNodeID FROM CMS_Relationship r JOIN CMS_Tree t ON t.NodeID = r.LeftNodeID WHERE t.AliasPath = '/home/manual-txt'"));
            Assert.Equal(new[] { "/news/Bluetooth headset HS-3" }, receiver.Query("SELECT AliasPath FROM CMS_Tree WHERE NodeName = 'Bluetooth headset HS-3'"));
            Assert.Empty(receiver.Query("SELECT NodeID FROM CMS_Tree WHERE NodeName = 'Nokia 6680'"));

            // A second round uses complete synchronization. The edited title must reach news row 2
            // on the receiver with the root keeping alias path /, and a repeated complete
            // synchronization must again leave no update task.
            const string news = "cmsdesk/content/news_edit.aspx?idpath=/4/6&action=edit";
            desk.App.Request(news, WebApplication.PostBack(desk.Open(news), "txtNewsTitle", "Our store is open", "btnOK", "OK"));
            CompleteSynchronization(desk, "Receiver");
            Assert.DoesNotContain("<td>Update document", desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"));
            Assert.Equal(new[] { "Our store is open" }, receiver.Query("SELECT NewsTitle FROM CMS_News WHERE NewsID = 2"));
            Assert.Equal(new[] { "/" }, receiver.Query("SELECT AliasPath FROM CMS_Tree WHERE NodeLevel = 0"));
            CompleteSynchronization(desk, "Receiver");
            Assert.DoesNotContain("<td>Update document", desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"));
        }

        /// <summary>
        /// Clicks the server's complete synchronization on ManageServers.
        /// </summary>
        internal static void CompleteSynchronization(Desk desk, string server)
        {
            string servers = desk.Open("cmsdesk/tools/Staging/ManageServers.aspx");
            // The complete-sync link is an HTML-encoded __doPostBack call. Its grid index depends
            // on the row, so it is read from the row whose first cell is the server name.
            string sync = Regex.Match(servers, "<td>" + server + "</td><td><a[^>]*__doPostBack\\(&#39;(QueryDataGrid1\\$ctl\\d+\\$btnCompleteSync)&#39;").Groups[1].Value;
            // Posting the control name as __EVENTTARGET is what the link's script submits.
            desk.App.Request("cmsdesk/tools/Staging/ManageServers.aspx", WebApplication.PostBack(servers, "__EVENTTARGET", sync));
        }
    }

    /// <summary>
    /// Receivers that refuse the desk's tasks: one with another password, one started plainly
    /// (not behind the licence check).
    /// </summary>
    public class StagingRefusalTests : IClassFixture<Desk>
    {
        readonly Desk desk;

        public StagingRefusalTests(Desk desk)
        {
            this.desk = desk;
        }

        [Theory]
        [InlineData("Other password", "Microsoft.Web.Services2.Security.SecurityFault: The security token could not be authenticated or authorized")]
        [InlineData("Plain", "The document could not be updated: Your license key")]
        public void CompleteSynchronizationEndsWithTheReceiversRefusal(string server, string refusal)
        {
            // Plain starts the receiver without the licence flag. The other receiver sets its
            // staging password to other, which the desk does not use.
            StagingTests.AddServer(desk, server, server == "Plain" ? WebApplication.Start("033_KenticoCMSSyncWebService") : WebApplication.Start("033_KenticoCMSSyncWebService", "CMSStagingServicePassword", "other"));
            StagingTests.CompleteSynchronization(desk, server);

            string tasks = desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx");
            // The status page behind the FAILED link has a row per server with its result.
            string status = Regex.Match(tasks, "href=\"(SynchronizationStatus.aspx\\?taskId=\\d+)\" target=\"_blank\">FAILED</a>").Groups[1].Value;
            // The row holds the server name, one cell of any text, then the start of the
            // receiver's refusal.
            Assert.Matches("<td>" + server + "</td><td>[^<]*</td><td>" + refusal, desk.Open("cmsdesk/tools/Staging/" + status));
        }
    }

    /// <summary>
    /// The desk with the X.509 setting on, signing with a client certificate of the machine's
    /// personal store (installed here with its private key, as an administrator installs it).
    /// </summary>
    public class X509Desk : Desk, IDisposable
    {
        /// <summary>
        /// Set by Install and read by StagingX509Tests, which derives from it the key identifier
        /// that the accepting receiver is given.
        /// </summary>
        public static X509Certificate2 Certificate;
        /// <summary>
        /// The machine key container holding the private key, kept so that Dispose can delete it.
        /// </summary>
        static RSACryptoServiceProvider key;

        /// <summary>
        /// Install runs while the base constructor's arguments are evaluated, so the certificate
        /// and key are in place before the desk starts; the settings are passed as name and value
        /// pairs.
        /// </summary>
        public X509Desk() : base(WebApplication.Start("002_KenticoCMSCMSDesk", "CMSStagingServiceUseX509Certificates", "true", "CMSStagingServiceX509ClientBase64KeyId", Convert.ToBase64String(Install().GetPublicKey())))
        {
        }

        /// <summary>
        /// Generates a self-signed RSA certificate with openssl in a fresh temp folder and loads it
        /// from a PKCS#12 file. It then adds the certificate to the local machine's personal store
        /// and writes the private key into a persisted machine key container.
        /// </summary>
        static X509Certificate2 Install()
        {
            string folder = Path.Combine(Path.GetTempPath(), "kentico-certificate-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            RSAParameters parameters;
            // Mono's store gives a certificate back without its private key when a part of the key begins with a zero byte: such a key is made again.
            do
            {
                // The first command writes an unencrypted key and a two-day certificate for
                // CN=staging-client. The second packs both into client.pfx with password x, naming
                // its SHA-1 and 3DES algorithms explicitly.
                foreach (string arguments in new[] { "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=staging-client", "pkcs12 -export -in cert.pem -inkey key.pem -out client.pfx -passout pass:x -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1" })
                {
                    // Waiting for each exit keeps the second command from reading files the first
                    // has not yet written; each loop round overwrites the same files.
                    Process.Start(new ProcessStartInfo("openssl", arguments) { WorkingDirectory = folder, UseShellExecute = false, RedirectStandardError = true }).WaitForExit();
                }
                // Exportable is needed for ExportParameters(true) below to return the private
                // parts.
                Certificate = new X509Certificate2(Path.Combine(folder, "client.pfx"), "x", X509KeyStorageFlags.Exportable);
                parameters = ((RSA)Certificate.PrivateKey).ExportParameters(true);
            }
            while (new[] { parameters.D, parameters.P, parameters.Q, parameters.DP, parameters.DQ, parameters.InverseQ }.Any(part => part[0] == 0));
            X509Store store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadWrite);
            store.Add(Certificate);
            store.Close();
            // Mono finds the private key of a stored certificate among the machine's key pairs, under the hex of the certificate's hash.
            CspParameters container = new CspParameters { KeyContainerName = BitConverter.ToString(new Mono.Security.X509.X509Certificate(Certificate.RawData).Hash).Replace("-", ""), Flags = CspProviderFlags.UseMachineKeyStore };
            // The exported parameters are imported into that container and persisted, so the key
            // outlives this object until Dispose removes it.
            key = new RSACryptoServiceProvider(container);
            key.ImportParameters(parameters);
            key.PersistKeyInCsp = true;
            return Certificate;
        }

        /// <summary>
        /// Called by xUnit once the fixture's class has finished. It removes the certificate from
        /// the store, then turns persistence off so that Clear deletes the key from the machine
        /// container.
        /// </summary>
        public void Dispose()
        {
            X509Store store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadWrite);
            store.Remove(Certificate);
            store.Close();
            key.PersistKeyInCsp = false;
            key.Clear();
        }
    }

    public class StagingX509Tests : IClassFixture<X509Desk>
    {
        readonly X509Desk desk;

        public StagingX509Tests(X509Desk desk)
        {
            this.desk = desk;
        }

        [Fact]
        public void SignedTaskReachesTheReceiverThatKnowsTheCertificateAndIsRefusedByAnother()
        {
            // The accepting receiver is given the key identifier that the web services library
            // computes from the same certificate bytes.
            string keyId = Convert.ToBase64String(new Microsoft.Web.Services2.Security.Tokens.X509SecurityToken(new Microsoft.Web.Services2.Security.X509.X509Certificate(X509Desk.Certificate.RawData)).KeyIdentifier.Value);
            WebApplication receiver = WebApplication.Start("033_KenticoCMSSyncWebService", "CMSStagingServiceUseX509Certificates", "true", "CMSStagingServiceX509ClientBase64KeyId", keyId);
            StagingTests.AddServer(desk, "Receiver", receiver);
            // Other is configured with a key identifier not made from the certificate, and the
            // test expects it to refuse the signed task.
            StagingTests.AddServer(desk, "Other", WebApplication.Start("033_KenticoCMSSyncWebService", "CMSStagingServiceUseX509Certificates", "true", "CMSStagingServiceX509ClientBase64KeyId", Convert.ToBase64String(new byte[20])));

            desk.Open("cmsdesk/content/TreeData.aspx?action=move&sourceIDPath=/7/12&idpath=/4");
            // Moving the headset node gives a task that Synchronize all sends to both servers.
            desk.App.Request("cmsdesk/tools/Staging/ApproveChanges.aspx", WebApplication.PostBack(desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"), "btnSyncAll", "Synchronize all"));

            // The task shows as FAILED because Other refused it; its status page lists each
            // server's result.
            string status = Regex.Match(desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"), "href=\"(SynchronizationStatus.aspx\\?taskId=\\d+)\" target=\"_blank\">FAILED</a>").Groups[1].Value;
            string page = desk.Open("cmsdesk/tools/Staging/" + status);
            Assert.Equal(new[] { "/news/Bluetooth headset HS-3" }, receiver.Query("SELECT AliasPath FROM CMS_Tree WHERE NodeName = 'Bluetooth headset HS-3'"));
            Assert.Matches("<td>Other</td><td>[^<]*</td><td>Microsoft.Web.Services2.Security.SecurityFault: The security token could not be authenticated or authorized", page);
            Assert.Matches("<td>Receiver</td><td>[^<]*</td><td>Synchronized</td>", page);
        }
    }
}
