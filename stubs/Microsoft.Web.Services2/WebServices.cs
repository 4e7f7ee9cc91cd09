// Stand-in for Microsoft Web Services Enhancements 2.0 (Microsoft.Web.Services2): the client
// protocol, the SOAP context of a message and the SOAP extension that reads the security header of
// the requests a web service receives. Only the members that the staging receiver and its client
// (033) use. The receiving application names its UsernameTokenManager in web.config as WSE does:
// section microsoft.web.services2 (handler Microsoft.Web.Services2.Configuration.
// WebServicesConfiguration), element security/securityTokenManager with the manager's type.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Web;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services.Wire;
using Microsoft.Web.Services2.Addressing;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;

namespace Microsoft.Web.Services2
{
    /// <summary>
    /// A SOAP client protocol that adds the addressing headers and the security header of its
    /// RequestSoapContext to each request.
    /// </summary>
    public class WebServicesClientProtocol : SoapHttpClientProtocol
    {
        private SoapContext mRequestSoapContext = new SoapContext();

        public SoapContext RequestSoapContext
        {
            get
            {
                return mRequestSoapContext;
            }
        }

        protected override WebRequest GetWebRequest(Uri uri)
        {
            return new SoapWebRequest(base.GetWebRequest(uri), Secure);
        }

        private void Secure(XmlDocument envelope, WebRequest request)
        {
            Security.Security security = mRequestSoapContext.Security;
            List<WireToken> tokens = new List<WireToken>();
            List<WireSignature> signatures = new List<WireSignature>();
            foreach (SecurityToken token in security.Tokens)
            {
                tokens.Add(token.Wire);
            }
            foreach (ISecurityElement element in security.Elements)
            {
                MessageSignature signature = element as MessageSignature;
                if (signature != null)
                {
                    if (!tokens.Contains(signature.SigningToken.Wire))
                    {
                        tokens.Add(signature.SigningToken.Wire);
                    }
                    signatures.Add(signature.Wire());
                }
            }
            SoapWire.Secure(envelope, request.Headers["SOAPAction"].Trim('"'), Url, security.Timestamp.TtlInSeconds, tokens, signatures);
        }
    }


    /// <summary>
    /// A SOAP envelope.
    /// </summary>
    public class SoapEnvelope : XmlDocument
    {
        public XmlElement Body
        {
            get
            {
                return SoapWire.Body(this);
            }
        }
    }


    /// <summary>
    /// The envelope, addressing headers and security header of a SOAP message.
    /// </summary>
    public class SoapContext
    {
        private SoapEnvelope mEnvelope;
        private AddressingHeaders mAddressing;
        private Security.Security mSecurity = new Security.Security();

        internal SoapContext()
        {
        }

        /// <summary>
        /// Reads a received envelope: checks its security header and takes its parts.
        /// </summary>
        internal SoapContext(SoapEnvelope envelope)
        {
            mEnvelope = envelope;
            mAddressing = new AddressingHeaders(envelope);
            List<WireToken> tokens = new List<WireToken>();
            List<WireSignature> signatures = new List<WireSignature>();
            DateTime expires;
            SoapWire.Receive(envelope, UsernameTokenManager.Authenticate, tokens, signatures, out expires);
            mSecurity.Timestamp = expires != DateTime.MaxValue ? new Security.Utility.Timestamp(expires) : null;
            foreach (WireToken token in tokens)
            {
                mSecurity.Tokens.Add(token.Owner != null ? (SecurityToken)token.Owner : SecurityToken.From(token));
            }
            foreach (WireSignature signature in signatures)
            {
                mSecurity.Elements.Add(new MessageSignature(signature, (SecurityToken)signature.Token.Owner));
            }
        }

        public SoapEnvelope Envelope
        {
            get
            {
                return mEnvelope;
            }
        }

        public AddressingHeaders Addressing
        {
            get
            {
                return mAddressing;
            }
        }

        public Security.Security Security
        {
            get
            {
                return mSecurity;
            }
        }
    }


    /// <summary>
    /// The SOAP context of the request that the web service is processing.
    /// </summary>
    public sealed class RequestSoapContext
    {
        [ThreadStatic]
        private static SoapContext mCurrent;

        private RequestSoapContext()
        {
        }

        public static SoapContext Current
        {
            get
            {
                return HttpContext.Current != null ? (SoapContext)HttpContext.Current.Items[typeof(RequestSoapContext)] : mCurrent;
            }
        }

        internal static void Set(SoapContext context)
        {
            if (HttpContext.Current != null)
            {
                HttpContext.Current.Items[typeof(RequestSoapContext)] = context;
            }
            else
            {
                mCurrent = context;
            }
        }
    }


    /// <summary>
    /// The SOAP extension (registered in the receiving application's web.config under
    /// system.web/webServices/soapExtensionTypes) that reads the security header of each request
    /// into RequestSoapContext.Current before the web method runs.
    /// </summary>
    public class WebServicesExtension : SoapExtension
    {
        private Stream mOldStream;
        private Stream mNewStream;

        public override object GetInitializer(Type serviceType)
        {
            return null;
        }

        public override object GetInitializer(System.Web.Services.Protocols.LogicalMethodInfo methodInfo, SoapExtensionAttribute attribute)
        {
            return null;
        }

        public override void Initialize(object initializer)
        {
        }

        public override Stream ChainStream(Stream stream)
        {
            mOldStream = stream;
            mNewStream = new MemoryStream();
            return mNewStream;
        }

        public override void ProcessMessage(SoapMessage message)
        {
            if (message.Stage == SoapMessageStage.BeforeDeserialize)
            {
                if (message is SoapServerMessage)
                {
                    SoapEnvelope envelope = new SoapEnvelope();
                    envelope.PreserveWhitespace = true;
                    envelope.Load(mOldStream);
                    try
                    {
                        RequestSoapContext.Set(new SoapContext(envelope));
                    }
                    catch (WireFault fault)
                    {
                        throw new SecurityFault(fault.Message, new XmlQualifiedName(fault.Code, SoapWire.Wsse));
                    }
                    // The security header is understood here, so the server does not refuse it.
                    XmlElement header = SoapWire.Header(envelope, false);
                    XmlElement security = SoapWire.Child(header, SoapWire.Wsse, "Security");
                    if (security != null)
                    {
                        header.RemoveChild(security);
                    }
                    envelope.Save(mNewStream);
                }
                else
                {
                    mOldStream.CopyTo(mNewStream);
                }
                mNewStream.Position = 0;
            }
            else if (message.Stage == SoapMessageStage.AfterSerialize)
            {
                mNewStream.Position = 0;
                mNewStream.CopyTo(mOldStream);
            }
        }
    }
}

namespace Microsoft.Web.Services2.Configuration
{
    /// <summary>
    /// Handler of the configuration section microsoft.web.services2: gives the section's XML.
    /// </summary>
    public class WebServicesConfiguration : System.Configuration.IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section)
        {
            return section;
        }
    }
}
