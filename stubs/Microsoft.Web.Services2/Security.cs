// Stand-in for Microsoft Web Services Enhancements 2.0, namespace Microsoft.Web.Services2.Security:
// the wsse:Security header of a SOAP message (tokens, signatures, timestamp) and its fault.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services.Wire;
using Microsoft.Web.Services2.Security.Tokens;

namespace Microsoft.Web.Services2.Security
{
    /// <summary>
    /// The security header of a message.
    /// </summary>
    public class Security
    {
        private SecurityTokenCollection mTokens = new SecurityTokenCollection();
        private SecurityElementCollection mElements = new SecurityElementCollection();
        private Utility.Timestamp mTimestamp = new Utility.Timestamp();

        public SecurityTokenCollection Tokens
        {
            get
            {
                return mTokens;
            }
        }

        public SecurityElementCollection Elements
        {
            get
            {
                return mElements;
            }
        }

        /// <summary>
        /// The timestamp of the message; null for a received message without one.
        /// </summary>
        public Utility.Timestamp Timestamp
        {
            get
            {
                return mTimestamp;
            }
            internal set
            {
                mTimestamp = value;
            }
        }
    }


    /// <summary>
    /// The tokens of a security header.
    /// </summary>
    public class SecurityTokenCollection : IEnumerable
    {
        private ArrayList mTokens = new ArrayList();

        public void Add(SecurityToken token)
        {
            mTokens.Add(token);
        }

        public IEnumerator GetEnumerator()
        {
            return mTokens.GetEnumerator();
        }
    }


    /// <summary>
    /// The elements (signatures) of a security header.
    /// </summary>
    public class SecurityElementCollection : IEnumerable
    {
        private ArrayList mElements = new ArrayList();

        public void Add(ISecurityElement element)
        {
            mElements.Add(element);
        }

        public IEnumerator GetEnumerator()
        {
            return mElements.GetEnumerator();
        }
    }


    /// <summary>
    /// An element of a security header.
    /// </summary>
    public interface ISecurityElement
    {
    }


    /// <summary>
    /// The parts of a message that a signature covers.
    /// </summary>
    [Flags]
    public enum SignatureOptions
    {
        IncludeSoapBody = 1,
        IncludeTimestamp = 2,
        IncludeAction = 4,
        IncludeTo = 8,
        IncludeMessageId = 16,
        IncludeFrom = 32,
        IncludeReplyTo = 64,
        IncludeFaultTo = 128,
        IncludeRelatesTo = 256
    }


    /// <summary>
    /// An XML signature of the message made with a token: sent, it covers the body, the timestamp
    /// and the addressing headers; received, it tells which parts it covered.
    /// </summary>
    public class MessageSignature : ISecurityElement
    {
        private SecurityToken mSigningToken;
        private SignatureOptions mSignatureOptions;

        public MessageSignature(SecurityToken token)
        {
            mSigningToken = token;
            for (int i = 0; i < SoapWire.Parts.Length; i++)
            {
                mSignatureOptions |= (SignatureOptions)(1 << i);
            }
        }

        internal MessageSignature(WireSignature signature, SecurityToken token)
        {
            mSigningToken = token;
            foreach (string part in signature.Parts)
            {
                mSignatureOptions |= (SignatureOptions)(1 << Array.IndexOf(SoapWire.Parts, part));
            }
        }

        internal WireSignature Wire()
        {
            WireSignature signature = new WireSignature();
            signature.Token = mSigningToken.Wire;
            for (int i = 0; i < SoapWire.Parts.Length; i++)
            {
                if ((mSignatureOptions & (SignatureOptions)(1 << i)) != 0)
                {
                    signature.Parts.Add(SoapWire.Parts[i]);
                }
            }
            return signature;
        }

        public SecurityToken SigningToken
        {
            get
            {
                return mSigningToken;
            }
        }

        public SignatureOptions SignatureOptions
        {
            get
            {
                return mSignatureOptions;
            }
        }
    }


    /// <summary>
    /// A WS-Security fault, sent back to the client as a SOAP fault.
    /// </summary>
    public class SecurityFault : SoapHeaderException
    {
        public static readonly XmlQualifiedName FailedAuthenticationCode = new XmlQualifiedName("FailedAuthentication", SoapWire.Wsse);

        public SecurityFault(string message, XmlQualifiedName code) : base(message, code)
        {
        }
    }
}

namespace Microsoft.Web.Services2.Security.Utility
{
    /// <summary>
    /// The wsu:Timestamp of a message: how long a sent message stays valid.
    /// </summary>
    public class Timestamp
    {
        private int mTtlInSeconds = 300;

        internal Timestamp()
        {
        }

        internal Timestamp(DateTime expires)
        {
            mTtlInSeconds = (int)(expires - DateTime.UtcNow).TotalSeconds;
        }

        public int TtlInSeconds
        {
            get
            {
                return mTtlInSeconds;
            }
            set
            {
                mTtlInSeconds = value;
            }
        }
    }
}
