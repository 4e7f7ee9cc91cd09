// Stand-in for Microsoft Web Services Enhancements 3.0, namespaces Microsoft.Web.Services3.Security
// and .Security.Tokens: message signatures, user name and X.509 tokens.
using System;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Web.Services.Wire;
using Microsoft.Web.Services3.Security.Tokens;

namespace Microsoft.Web.Services3.Security
{
    /// <summary>
    /// The parts of a message that a signature covers.
    /// </summary>
    [Flags]
    public enum SignatureOptions
    {
        IncludeSoapBody = 1,
        IncludeAddressingAction = 4,
        IncludeAddressingTo = 8,
        IncludeAddressingMessageID = 16,
        IncludeAddressingFrom = 32,
        IncludeAddressingReplyTo = 64,
        IncludeAddressingFaultTo = 128,
        IncludeAddressingRelatesTo = 256
    }


    /// <summary>
    /// An XML signature of a message made with a token.
    /// </summary>
    public class MessageSignature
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

        public SignatureOptions SignatureOptions
        {
            get
            {
                return mSignatureOptions;
            }
        }
    }
}

namespace Microsoft.Web.Services3.Security.Tokens
{
    /// <summary>
    /// A security token.
    /// </summary>
    public abstract class SecurityToken
    {
        internal WireToken Wire = new WireToken();
    }


    /// <summary>
    /// How a user name token carries its password.
    /// </summary>
    public enum PasswordOption
    {
        SendNone = 0,
        SendHashed = 1,
        SendPlainText = 2
    }


    /// <summary>
    /// A user name and password (sent as a digest with a nonce and creation time when hashed).
    /// </summary>
    public class UsernameToken : SecurityToken
    {
        public UsernameToken(string username, string password, PasswordOption passwordOption)
        {
            Wire.UserName = username;
            Wire.Password = password;
            Wire.Hashed = passwordOption == PasswordOption.SendHashed;
            Wire.PlainText = passwordOption == PasswordOption.SendPlainText;
        }
    }


    /// <summary>
    /// An X.509 certificate token (signs with the certificate's private key).
    /// </summary>
    public class X509SecurityToken : SecurityToken
    {
        public X509SecurityToken(X509Certificate2 certificate)
        {
            Wire.Certificate = certificate;
        }
    }
}
