// Stand-in for Microsoft Web Services Enhancements 3.0 (Microsoft.Web.Services3): the client
// protocol that secures its requests with a client credential once a policy is set, and the SOAP
// context of a message. Only the members that the staging client (003) uses. The message goes out
// in the form that the WSE 2.0 stand-in reads (see ../Microsoft.Web.Services2/SoapWire.cs): under
// a policy, the credential goes into the wsse:Security header and signs the body, the timestamp
// and the addressing headers.
using System;
using System.Collections.Generic;
using System.Net;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services.Wire;
using Microsoft.Web.Services3.Addressing;
using Microsoft.Web.Services3.Security.Tokens;

namespace Microsoft.Web.Services3
{
    /// <summary>
    /// A SOAP client protocol that adds the addressing headers and the security header to each
    /// request.
    /// </summary>
    public class WebServicesClientProtocol : SoapHttpClientProtocol
    {
        private SecurityToken mClientCredential;
        private string mPolicy;

        /// <summary>
        /// The token that the policy secures the requests with.
        /// </summary>
        public void SetClientCredential<TSecurityToken>(TSecurityToken clientToken) where TSecurityToken : SecurityToken
        {
            mClientCredential = clientToken;
        }

        /// <summary>
        /// Names the policy of the requests; without one, requests carry no credential.
        /// </summary>
        public void SetPolicy(string policyName)
        {
            mPolicy = policyName;
        }

        protected override WebRequest GetWebRequest(Uri uri)
        {
            return new SoapWebRequest(base.GetWebRequest(uri), Secure);
        }

        private void Secure(XmlDocument envelope, WebRequest request)
        {
            List<WireToken> tokens = new List<WireToken>();
            List<WireSignature> signatures = new List<WireSignature>();
            if (mPolicy != null && mClientCredential != null)
            {
                tokens.Add(mClientCredential.Wire);
                WireSignature signature = new WireSignature();
                signature.Token = mClientCredential.Wire;
                signature.Parts.AddRange(SoapWire.Parts);
                signatures.Add(signature);
            }
            SoapWire.Secure(envelope, request.Headers["SOAPAction"].Trim('"'), Url, 300, tokens, signatures);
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
    /// The envelope, addressing headers and identity token of a SOAP message.
    /// </summary>
    public class SoapContext
    {
        private SoapEnvelope mEnvelope;
        private AddressingHeaders mAddressing;
        private SecurityToken mIdentityToken;

        internal SoapContext(SoapEnvelope envelope, SecurityToken identityToken)
        {
            mEnvelope = envelope;
            mAddressing = new AddressingHeaders(envelope);
            mIdentityToken = identityToken;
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

        /// <summary>
        /// The token that identifies the sender.
        /// </summary>
        public SecurityToken IdentityToken
        {
            get
            {
                return mIdentityToken;
            }
        }
    }
}
