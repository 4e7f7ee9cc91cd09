// Stand-in for Microsoft Web Services Enhancements 2.0, namespaces
// Microsoft.Web.Services2.Security.Tokens and .Security.X509: user name and X.509 tokens and the
// certificate stores they are taken from.
using System;
using System.Collections;
using System.Configuration;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using Microsoft.Web.Services.Wire;

namespace Microsoft.Web.Services2.Security.Tokens
{
    /// <summary>
    /// A security token.
    /// </summary>
    public abstract class SecurityToken
    {
        internal WireToken Wire;

        internal static SecurityToken From(WireToken wire)
        {
            SecurityToken token = wire.Certificate != null ? (SecurityToken)new X509SecurityToken(new X509.X509Certificate(wire.Certificate.RawData)) : new UsernameToken(wire.UserName, wire.Password, wire.Hashed ? PasswordOption.SendHashed : (wire.PlainText ? PasswordOption.SendPlainText : PasswordOption.SendNone));
            token.Wire = wire;
            wire.Owner = token;
            return token;
        }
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
        private PasswordOption mPasswordOption;

        public UsernameToken(string username, string password, PasswordOption passwordOption)
        {
            mPasswordOption = passwordOption;
            Wire = new WireToken();
            Wire.UserName = username;
            Wire.Password = password;
            Wire.Hashed = passwordOption == PasswordOption.SendHashed;
            Wire.PlainText = passwordOption == PasswordOption.SendPlainText;
            Wire.Owner = this;
        }

        public string Username
        {
            get
            {
                return Wire.UserName;
            }
        }

        public PasswordOption PasswordOption
        {
            get
            {
                return mPasswordOption;
            }
        }
    }


    /// <summary>
    /// Gives the password of the user of a received user name token, which the token's password
    /// or digest must match. The manager is the securityTokenManager that the application's
    /// configuration names; without one, no user is known (WSE would ask Windows' accounts).
    /// </summary>
    public class UsernameTokenManager
    {
        protected virtual string AuthenticateToken(UsernameToken token)
        {
            return null;
        }

        internal static string Authenticate(WireToken wire)
        {
            UsernameTokenManager manager = new UsernameTokenManager();
            XmlNode section = ConfigurationManager.GetSection("microsoft.web.services2") as XmlNode;
            XmlElement element = section == null ? null : section.SelectSingleNode("security/securityTokenManager[contains(@qname, 'UsernameToken')]") as XmlElement;
            if (element != null)
            {
                manager = (UsernameTokenManager)Activator.CreateInstance(Type.GetType(element.GetAttribute("type"), true));
            }
            return manager.AuthenticateToken((UsernameToken)SecurityToken.From(wire));
        }
    }


    /// <summary>
    /// An X.509 certificate token (signs with the certificate's private key).
    /// </summary>
    public class X509SecurityToken : SecurityToken
    {
        private X509.X509Certificate mCertificate;

        public X509SecurityToken(X509.X509Certificate certificate)
        {
            mCertificate = certificate;
            Wire = new WireToken();
            Wire.Certificate = certificate.Certificate2;
            Wire.Owner = this;
        }

        /// <summary>
        /// The certificate's subject key identifier.
        /// </summary>
        public KeyIdentifier KeyIdentifier
        {
            get
            {
                return new KeyIdentifier(mCertificate.GetKeyIdentifier());
            }
        }
    }
}

namespace Microsoft.Web.Services2.Security
{
    /// <summary>
    /// The identifier of a key.
    /// </summary>
    public class KeyIdentifier
    {
        private byte[] mValue;

        public KeyIdentifier(byte[] value)
        {
            mValue = value;
        }

        public byte[] Value
        {
            get
            {
                return mValue;
            }
        }
    }
}

namespace Microsoft.Web.Services2.Security.X509
{
    /// <summary>
    /// An X.509 certificate.
    /// </summary>
    public class X509Certificate : System.Security.Cryptography.X509Certificates.X509Certificate
    {
        internal X509Certificate2 Certificate2;

        internal X509Certificate(X509Certificate2 certificate) : base(certificate)
        {
            Certificate2 = certificate;
        }

        public X509Certificate(byte[] rawData) : this(new X509Certificate2(rawData))
        {
        }

        /// <summary>
        /// The subject key identifier extension, or else the SHA-1 hash of the public key.
        /// </summary>
        internal byte[] GetKeyIdentifier()
        {
            X509SubjectKeyIdentifierExtension extension = Certificate2.Extensions["2.5.29.14"] as X509SubjectKeyIdentifierExtension;
            if (extension == null)
            {
                return SHA1.Create().ComputeHash(Certificate2.PublicKey.EncodedKeyValue.RawData);
            }
            byte[] value = new byte[extension.SubjectKeyIdentifier.Length / 2];
            for (int i = 0; i < value.Length; i++)
            {
                value[i] = Convert.ToByte(extension.SubjectKeyIdentifier.Substring(i * 2, 2), 16);
            }
            return value;
        }
    }


    /// <summary>
    /// Certificates found in a store.
    /// </summary>
    public class X509CertificateCollection : CollectionBase
    {
        internal void Add(X509Certificate certificate)
        {
            List.Add(certificate);
        }

        public X509Certificate this[int index]
        {
            get
            {
                return (X509Certificate)List[index];
            }
        }
    }


    /// <summary>
    /// A certificate store of the machine or the current user.
    /// </summary>
    public class X509CertificateStore
    {
        private X509Store mStore;

        private X509CertificateStore(string storeName, StoreLocation location)
        {
            mStore = new X509Store(storeName, location);
        }

        public static X509CertificateStore LocalMachineStore(string storeName)
        {
            return new X509CertificateStore(storeName, StoreLocation.LocalMachine);
        }

        public static X509CertificateStore CurrentUserStore(string storeName)
        {
            return new X509CertificateStore(storeName, StoreLocation.CurrentUser);
        }

        /// <summary>
        /// Opens the store for reading; false when it cannot be opened.
        /// </summary>
        public bool OpenRead()
        {
            try
            {
                mStore.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
                return true;
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        public X509CertificateCollection FindCertificateByKeyIdentifier(byte[] keyIdentifier)
        {
            X509CertificateCollection found = new X509CertificateCollection();
            foreach (X509Certificate2 certificate in mStore.Certificates)
            {
                X509Certificate candidate = new X509Certificate(certificate);
                if (Convert.ToBase64String(candidate.GetKeyIdentifier()) == Convert.ToBase64String(keyIdentifier))
                {
                    found.Add(candidate);
                }
            }
            return found;
        }

        public void Close()
        {
            mStore.Close();
        }
    }
}
