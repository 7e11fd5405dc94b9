using System;
using System.Security.Cryptography.X509Certificates;

namespace Evvelio.Net.Security.Ssl
{
    /// <summary>
    /// Tls1 stands for TLS 1.0 to 1.2, whichever the server takes.
    /// </summary>
    public enum SecureProtocol
    {
        None,
        Tls1
    }

    /// <summary>
    /// Called with the server's certificate; e.Valid comes in as the framework's verdict (chain
    /// and name) and decides whether the connection goes on.
    /// </summary>
    public delegate void CertVerifyEventHandler(object sender, X509Certificate certificate, X509Chain chain, VerifyEventArgs e);

    public class SecurityOptions
    {
        public SecurityOptions(SecureProtocol protocol)
        {
            Protocol = protocol;
        }

        public SecureProtocol Protocol { get; set; }

        /// <summary>
        /// The server name the certificate must carry
        /// </summary>
        public string CommonName { get; set; }

        public CertVerifyEventHandler Verifier { get; set; }
    }
}
