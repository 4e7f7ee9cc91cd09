using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;
using Kentico.CMS.Staging;
using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;
using Xunit;

namespace Kentico.Libraries.Tests
{
    /// <summary>
    /// The receiver's password for the staging user, as the receiving service gives it to WSE: the
    /// Base64 SHA-1 of the UTF-16 password.
    /// </summary>
    public class ReceiverTokenManager : UsernameTokenManager
    {
        public static string Password = "secret";

        protected override string AuthenticateToken(UsernameToken token)
        {
            return token.Username == "staging" ? Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes(Password))) : "";
        }
    }

    /// <summary>
    /// A receiver reached without HTTP: the request goes through the WSE 2.0 SOAP extension, then
    /// the signing token is checked as the staging receiver checks it and the task title answered.
    /// </summary>
    class ReceiverRequest : WebRequest, IWebRequestCreate
    {
        readonly MemoryStream body = new MemoryStream();
        public override string Method { get; set; }
        public override string ContentType { get; set; }
        public override WebHeaderCollection Headers { get; set; } = new WebHeaderCollection();
        public override long ContentLength { get; set; }
        public override int Timeout { get; set; }
        public override string ConnectionGroupName { get; set; }
        public override ICredentials Credentials { get; set; }
        public override bool PreAuthenticate { get; set; }
        public override Stream GetRequestStream() { return body; }
        public WebRequest Create(Uri uri) { return new ReceiverRequest(); }

        public override WebResponse GetResponse()
        {
            WebServicesExtension extension = new WebServicesExtension();
            Stream deserialized = extension.ChainStream(new MemoryStream(body.ToArray()));
            SoapServerMessage message = (SoapServerMessage)FormatterServices.GetUninitializedObject(typeof(SoapServerMessage));
            typeof(SoapMessage).GetMethod("SetStage", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(message, new object[] { SoapMessageStage.BeforeDeserialize });
            extension.ProcessMessage(message);

            UsernameToken token = null;
            foreach (ISecurityElement element in RequestSoapContext.Current.Security.Elements)
            {
                MessageSignature signature = element as MessageSignature;
                SignatureOptions required = SignatureOptions.IncludeSoapBody | SignatureOptions.IncludeTimestamp | SignatureOptions.IncludeAction | SignatureOptions.IncludeTo | SignatureOptions.IncludeMessageId;
                if (signature != null && (signature.SignatureOptions & required) == required)
                {
                    token = signature.SigningToken as UsernameToken;
                }
            }
            Assert.Equal(PasswordOption.SendHashed, token.PasswordOption);
            XmlDocument request = new XmlDocument();
            request.Load(deserialized);
            string title = request.GetElementsByTagName("taskTitle")[0].InnerText;
            return new ReceiverResponse("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><ProcessSyncTaskResponse xmlns=\"http://localhost/SyncWebService/SyncServer\"><ProcessSyncTaskResult>" + title + " from " + token.Username + "</ProcessSyncTaskResult></ProcessSyncTaskResponse></soap:Body></soap:Envelope>");
        }
    }

    class ReceiverResponse : WebResponse
    {
        readonly byte[] data;
        public ReceiverResponse(string text) { data = Encoding.UTF8.GetBytes(text); }
        public override string ContentType { get { return "text/xml; charset=utf-8"; } set { } }
        public override long ContentLength { get { return data.Length; } set { } }
        public override WebHeaderCollection Headers { get { return new WebHeaderCollection(); } }
        public override Stream GetResponseStream() { return new MemoryStream(data); }
    }

    /// <summary>
    /// Runs the staging client in an ASP.NET application domain of its own (settings from its
    /// web.config, as on a web server).
    /// </summary>
    public class StagingRun : MarshalByRefObject
    {
        public static StagingRun Start()
        {
            string app = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "staging-app");
            Directory.CreateDirectory(Path.Combine(app, "bin"));
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
            {
                File.Copy(file, Path.Combine(app, "bin", Path.GetFileName(file)), true);
            }
            File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(app, "web.config"), true);
            return (StagingRun)System.Web.Hosting.ApplicationHost.CreateApplicationHost(typeof(StagingRun), "/", app);
        }

        /// <summary>
        /// Runs the task to server 1, whose proxy is the one SyncClient keeps for it.
        /// </summary>
        public string RunTask(string receiverPassword)
        {
            WebRequest.RegisterPrefix("receiver", new ReceiverRequest());
            Hashtable proxies = (Hashtable)typeof(SyncClient).GetField("proxies", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            proxies[1] = new SyncClientProxy("receiver://server/SyncReceiver.asmx");
            ReceiverTokenManager.Password = receiverPassword;
            return new SyncClient().RunTaskUsername(1, "News", "updatedoc", "<data/>");
        }
    }

    public class StagingTests
    {
        static readonly StagingRun run = StagingRun.Start();

        [Fact]
        public void TaskReachesReceiverWithCheckedUsernameToken()
        {
            Assert.Equal("News from staging", run.RunTask("secret"));
        }

        [Fact]
        public void ReceiverRefusesWrongPassword()
        {
            Assert.StartsWith("The security token could not be authenticated or authorized", run.RunTask("other"));
        }

        [Fact]
        public void ParentPathOfTopLevelDocumentIsRoot()
        {
            Assert.Equal("/News", Kentico.CMS.Staging.Functions.GetParentPath("/News/Item"));
            Assert.Equal("/", Kentico.CMS.Staging.Functions.GetParentPath("/News"));
        }
    }
}
