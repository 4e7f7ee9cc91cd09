// Stand-in for the message processing of Microsoft Web Services Enhancements (WSE 2.0 and 3.0):
// shared by both stand-in assemblies (linked into Microsoft.Web.Services3), so that a WSE 3.0
// client and a WSE 2.0 receiver speak the same SOAP headers: WS-Addressing (2004/08) headers,
// a wsse:Security header with a wsu:Timestamp, UsernameToken / BinarySecurityToken (X.509) and
// XML signatures (HMAC-SHA1 over a key derived from the user's password, or RSA-SHA1 with the
// certificate's key) over the body, the timestamp and the addressing headers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;

namespace Microsoft.Web.Services.Wire
{
    /// <summary>A token as it goes on the wire.</summary>
    internal class WireToken
    {
        public string Id = "SecurityToken-" + Guid.NewGuid().ToString();
        public string UserName;
        public string Password;
        public bool Hashed;
        public bool PlainText;
        public byte[] Nonce;
        public string Created;
        public X509Certificate2 Certificate;
        public object Owner;
    }

    /// <summary>A signature as it goes on the wire: its token and the parts it covers.</summary>
    internal class WireSignature
    {
        public WireToken Token;
        public List<string> Parts = new List<string>();
    }

    internal static class SoapWire
    {
        public const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        public const string Wsa = "http://schemas.xmlsoap.org/ws/2004/08/addressing";
        public const string Wsse = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
        public const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
        const string TokenProfile = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0";
        const string X509Profile = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3";
        const string Base64 = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary";

        /// <summary>Names of the parts a signature can cover (header names; "Body", "Timestamp").</summary>
        public static readonly string[] Parts = { "Body", "Timestamp", "Action", "To", "MessageID", "From", "ReplyTo", "FaultTo", "RelatesTo" };

        public static XmlElement Child(XmlElement parent, string ns, string name)
        {
            return parent == null ? null : parent[name, ns];
        }

        public static XmlElement Header(XmlDocument envelope, bool create)
        {
            XmlElement header = Child(envelope.DocumentElement, Soap, "Header");
            if (header == null && create)
            {
                header = envelope.CreateElement("soap", "Header", Soap);
                envelope.DocumentElement.PrependChild(header);
            }
            return header;
        }

        public static XmlElement Body(XmlDocument envelope)
        {
            return Child(envelope.DocumentElement, Soap, "Body");
        }

        /// <summary>The element of a part (addressing header, timestamp or body), or null.</summary>
        public static XmlElement Part(XmlDocument envelope, string part)
        {
            if (part == "Body")
            {
                return Body(envelope);
            }
            XmlElement header = Header(envelope, false);
            return part == "Timestamp" ? Child(Child(header, Wsse, "Security"), Wsu, "Timestamp") : Child(header, Wsa, part);
        }

        static string Id(XmlElement element)
        {
            string id = element.GetAttribute("Id", Wsu);
            if (id == "")
            {
                id = "Id-" + Guid.NewGuid().ToString();
                element.SetAttribute("Id", Wsu, id);
            }
            return id;
        }

        static XmlElement Add(XmlElement parent, string prefix, string name, string ns, string text)
        {
            XmlElement element = parent.OwnerDocument.CreateElement(prefix, name, ns);
            if (text != null)
            {
                element.InnerText = text;
            }
            parent.AppendChild(element);
            return element;
        }

        static string Time(DateTime time)
        {
            return XmlConvert.ToString(time, "yyyy-MM-ddTHH:mm:ssZ");
        }

        static byte[] Digest(byte[] nonce, string created, string password)
        {
            byte[] created8 = Encoding.UTF8.GetBytes(created), password8 = Encoding.UTF8.GetBytes(password);
            byte[] all = new byte[nonce.Length + created8.Length + password8.Length];
            nonce.CopyTo(all, 0);
            created8.CopyTo(all, nonce.Length);
            password8.CopyTo(all, nonce.Length + created8.Length);
            return SHA1.Create().ComputeHash(all);
        }

        /// <summary>The signing key of a user name token: P_SHA1(password, label + nonce + created), 20 bytes.</summary>
        static byte[] DerivedKey(WireToken token)
        {
            byte[] seed = Encoding.UTF8.GetBytes("WS-Security" + Convert.ToBase64String(token.Nonce) + token.Created);
            HMACSHA1 hmac = new HMACSHA1(Encoding.UTF8.GetBytes(token.Password));
            byte[] a1 = hmac.ComputeHash(seed);
            byte[] input = new byte[a1.Length + seed.Length];
            a1.CopyTo(input, 0);
            seed.CopyTo(input, a1.Length);
            return hmac.ComputeHash(input);
        }

        /// <summary>
        /// Adds the addressing headers and the wsse:Security header (timestamp, tokens,
        /// signatures) to an outgoing envelope.
        /// </summary>
        public static void Secure(XmlDocument envelope, string action, string to, int ttlInSeconds, List<WireToken> tokens, List<WireSignature> signatures)
        {
            XmlElement header = Header(envelope, true);
            Add(header, "wsa", "Action", Wsa, action);
            Add(header, "wsa", "MessageID", Wsa, "uuid:" + Guid.NewGuid().ToString());
            Add(header, "wsa", "To", Wsa, to);
            XmlElement security = Add(header, "wsse", "Security", Wsse, null);
            security.SetAttribute("mustUnderstand", Soap, "1");
            XmlElement timestamp = Add(security, "wsu", "Timestamp", Wsu, null);
            DateTime now = DateTime.UtcNow;
            Add(timestamp, "wsu", "Created", Wsu, Time(now));
            Add(timestamp, "wsu", "Expires", Wsu, Time(now.AddSeconds(ttlInSeconds)));
            foreach (WireToken token in tokens)
            {
                XmlElement element;
                if (token.Certificate != null)
                {
                    element = Add(security, "wsse", "BinarySecurityToken", Wsse, Convert.ToBase64String(token.Certificate.RawData));
                    element.SetAttribute("ValueType", X509Profile);
                    element.SetAttribute("EncodingType", Base64);
                }
                else
                {
                    element = Add(security, "wsse", "UsernameToken", Wsse, null);
                    Add(element, "wsse", "Username", Wsse, token.UserName);
                    token.Nonce = new byte[16];
                    RandomNumberGenerator.Create().GetBytes(token.Nonce);
                    token.Created = Time(now);
                    if (token.Hashed)
                    {
                        Add(element, "wsse", "Password", Wsse, Convert.ToBase64String(Digest(token.Nonce, token.Created, token.Password))).SetAttribute("Type", TokenProfile + "#PasswordDigest");
                    }
                    else if (token.PlainText)
                    {
                        Add(element, "wsse", "Password", Wsse, token.Password).SetAttribute("Type", TokenProfile + "#PasswordText");
                    }
                    Add(element, "wsse", "Nonce", Wsse, Convert.ToBase64String(token.Nonce)).SetAttribute("EncodingType", Base64);
                    Add(element, "wsu", "Created", Wsu, token.Created);
                }
                element.SetAttribute("Id", Wsu, token.Id);
            }
            foreach (WireSignature signature in signatures)
            {
                foreach (string part in signature.Parts)
                {
                    if (Part(envelope, part) != null)
                    {
                        Id(Part(envelope, part));
                    }
                }
            }
            // Read the message as the receiver will (namespace declarations of the new ids in place).
            envelope.LoadXml(envelope.OuterXml);
            security = Child(Header(envelope, false), Wsse, "Security");
            foreach (WireSignature signature in signatures)
            {
                IdSignedXml signed = new IdSignedXml(envelope);
                signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
                foreach (string part in signature.Parts)
                {
                    XmlElement element = Part(envelope, part);
                    if (element != null)
                    {
                        Reference reference = new Reference("#" + Id(element));
                        reference.AddTransform(new XmlDsigExcC14NTransform());
                        signed.AddReference(reference);
                    }
                }
                KeyInfo keyInfo = new KeyInfo();
                XmlElement tokenReference = envelope.CreateElement("wsse", "SecurityTokenReference", Wsse);
                Add(tokenReference, "wsse", "Reference", Wsse, null).SetAttribute("URI", "#" + signature.Token.Id);
                keyInfo.AddClause(new KeyInfoNode(tokenReference));
                signed.KeyInfo = keyInfo;
                if (signature.Token.Certificate != null)
                {
                    signed.SigningKey = signature.Token.Certificate.PrivateKey;
                    signed.ComputeSignature();
                }
                else
                {
                    signed.ComputeSignature(new HMACSHA1(DerivedKey(signature.Token)));
                }
                security.AppendChild(envelope.ImportNode(signed.GetXml(), true));
            }
        }

        /// <summary>
        /// Reads the wsse:Security header of an incoming envelope: checks the timestamp,
        /// authenticates each user name token (authenticate returns the user's password, or null
        /// for an unknown user) and checks each signature.
        /// </summary>
        public static void Receive(XmlDocument envelope, Func<WireToken, string> authenticate, List<WireToken> tokens, List<WireSignature> signatures, out DateTime expires)
        {
            expires = DateTime.MaxValue;
            XmlElement security = Child(Header(envelope, false), Wsse, "Security");
            if (security == null)
            {
                return;
            }
            XmlElement timestamp = Child(security, Wsu, "Timestamp");
            if (timestamp != null && Child(timestamp, Wsu, "Expires") != null)
            {
                expires = XmlConvert.ToDateTime(Child(timestamp, Wsu, "Expires").InnerText, XmlDateTimeSerializationMode.Utc);
                if (expires < DateTime.UtcNow)
                {
                    throw new WireFault("The message has expired", "MessageExpired");
                }
            }
            Dictionary<string, WireToken> byId = new Dictionary<string, WireToken>();
            foreach (XmlNode node in security.ChildNodes)
            {
                XmlElement element = node as XmlElement;
                if (element == null || element.NamespaceURI != Wsse)
                {
                    continue;
                }
                WireToken token = new WireToken();
                if (element.LocalName == "BinarySecurityToken")
                {
                    token.Certificate = new X509Certificate2(Convert.FromBase64String(element.InnerText));
                }
                else if (element.LocalName == "UsernameToken")
                {
                    token.UserName = Child(element, Wsse, "Username").InnerText;
                    XmlElement password = Child(element, Wsse, "Password");
                    token.Hashed = password != null && password.GetAttribute("Type").EndsWith("#PasswordDigest");
                    token.PlainText = password != null && !token.Hashed;
                    token.Nonce = Child(element, Wsse, "Nonce") == null ? new byte[0] : Convert.FromBase64String(Child(element, Wsse, "Nonce").InnerText);
                    token.Created = Child(element, Wsu, "Created") == null ? "" : Child(element, Wsu, "Created").InnerText;
                    token.Password = authenticate(token);
                    bool valid = token.Password != null && (password == null ||
                        (token.Hashed ? password.InnerText == Convert.ToBase64String(Digest(token.Nonce, token.Created, token.Password)) : password.InnerText == token.Password));
                    if (!valid)
                    {
                        throw new WireFault("The security token could not be authenticated or authorized", "FailedAuthentication");
                    }
                }
                else
                {
                    continue;
                }
                token.Id = element.GetAttribute("Id", Wsu);
                byId[token.Id] = token;
                tokens.Add(token);
            }
            foreach (XmlElement element in security.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl))
            {
                XmlElement reference = (XmlElement)element.GetElementsByTagName("Reference", Wsse)[0];
                WireToken token;
                if (reference == null || !byId.TryGetValue(reference.GetAttribute("URI").TrimStart('#'), out token))
                {
                    throw new WireFault("The signature's token is not in the message", "SecurityTokenUnavailable");
                }
                IdSignedXml signed = new IdSignedXml(envelope);
                signed.LoadXml(element);
                bool valid = token.Certificate != null ? signed.CheckSignature(token.Certificate, true) : signed.CheckSignature(new HMACSHA1(DerivedKey(token)));
                if (!valid)
                {
                    throw new WireFault("The signature or decryption was invalid", "FailedCheck");
                }
                WireSignature signature = new WireSignature();
                signature.Token = token;
                foreach (Reference signedReference in signed.SignedInfo.References)
                {
                    foreach (string part in Parts)
                    {
                        XmlElement partElement = Part(envelope, part);
                        if (partElement != null && "#" + partElement.GetAttribute("Id", Wsu) == signedReference.Uri)
                        {
                            signature.Parts.Add(part);
                        }
                    }
                }
                signatures.Add(signature);
            }
        }
    }

    /// <summary>A WS-Security fault (its code is a local name in the wsse namespace).</summary>
    internal class WireFault : Exception
    {
        public string Code;

        public WireFault(string message, string code) : base(message)
        {
            Code = code;
        }
    }

    /// <summary>Finds the signed parts by their wsu:Id.</summary>
    internal class IdSignedXml : SignedXml
    {
        public IdSignedXml(XmlDocument document) : base(document)
        {
        }

        public override XmlElement GetIdElement(XmlDocument document, string idValue)
        {
            foreach (string part in SoapWire.Parts)
            {
                XmlElement element = SoapWire.Part(document, part);
                if (element != null && element.GetAttribute("Id", SoapWire.Wsu) == idValue)
                {
                    return element;
                }
            }
            return base.GetIdElement(document, idValue);
        }
    }

    /// <summary>
    /// A web request that holds the SOAP message written to it and, when the response is asked
    /// for, lets the protocol add its headers before the message goes out through the request
    /// it wraps.
    /// </summary>
    internal class SoapWebRequest : WebRequest
    {
        readonly WebRequest mInner;
        readonly Action<XmlDocument, WebRequest> mSecure;
        readonly MemoryStream mBody = new MemoryStream();

        public SoapWebRequest(WebRequest inner, Action<XmlDocument, WebRequest> secure)
        {
            mInner = inner;
            mSecure = secure;
        }

        public override string Method { get { return mInner.Method; } set { mInner.Method = value; } }
        public override Uri RequestUri { get { return mInner.RequestUri; } }
        public override WebHeaderCollection Headers { get { return mInner.Headers; } set { mInner.Headers = value; } }
        public override string ContentType { get { return mInner.ContentType; } set { mInner.ContentType = value; } }
        /// <summary>
        /// A length set by the caller is ignored, unlike HttpWebRequest, which keeps it;
        /// GetResponse sets the wrapped request's length itself from the message after the headers
        /// are added.
        /// </summary>
        public override long ContentLength { get { return mInner.ContentLength; } set { } }
        public override int Timeout { get { return mInner.Timeout; } set { mInner.Timeout = value; } }
        public override ICredentials Credentials { get { return mInner.Credentials; } set { mInner.Credentials = value; } }
        public override bool PreAuthenticate { get { return mInner.PreAuthenticate; } set { mInner.PreAuthenticate = value; } }
        public override IWebProxy Proxy { get { return mInner.Proxy; } set { mInner.Proxy = value; } }
        public override string ConnectionGroupName { get { return mInner.ConnectionGroupName; } set { mInner.ConnectionGroupName = value; } }

        /// <summary>
        /// The stream is an in-memory buffer, unlike HttpWebRequest, whose request stream writes to
        /// the connection; nothing is sent until GetResponse is called.
        /// </summary>
        public override Stream GetRequestStream()
        {
            return mBody;
        }

        /// <summary>
        /// The buffered envelope is parsed, the protocol callback adds its headers, and the result
        /// goes out as UTF-8 without a byte order mark through the wrapped request, whose response
        /// is returned.
        /// </summary>
        public override WebResponse GetResponse()
        {
            XmlDocument envelope = new XmlDocument();
            envelope.PreserveWhitespace = true;
            envelope.Load(new MemoryStream(mBody.ToArray()));
            mSecure(envelope, mInner);
            byte[] data = new UTF8Encoding(false).GetBytes(envelope.OuterXml);
            mInner.ContentLength = data.Length;
            using (Stream stream = mInner.GetRequestStream())
            {
                stream.Write(data, 0, data.Length);
            }
            return mInner.GetResponse();
        }

        public override void Abort()
        {
            mInner.Abort();
        }
    }
}
