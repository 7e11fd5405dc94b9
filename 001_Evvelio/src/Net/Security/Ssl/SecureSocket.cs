/*
 * A Socket that can wrap its own connection in the framework's SslStream, either right after
 * Connect or later through ChangeSecurityProtocol. SecureNetworkStream reads and writes through
 * SslStream once it is set.
 */
using System;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;

namespace Evvelio.Net.Security.Ssl
{
    /// <summary>
    /// A TCP socket that, when its options name a protocol, runs the TLS handshake right after
    /// Connect (or later, in ChangeSecurityProtocol) over the framework's SslStream.
    /// </summary>
    public class SecureSocket : Socket
    {
        private SecurityOptions options;

        public SecureSocket(AddressFamily addressFamily, SocketType socketType, ProtocolType protocolType, SecurityOptions options)
            : base(addressFamily, socketType, protocolType)
        {
            this.options = options;
        }

        internal SslStream SslStream { get; private set; }

        /// <summary>
        /// Declared with new, so this runs only when called through a SecureSocket reference;
        /// through a Socket reference only the plain connect happens.
        /// </summary>
        public new void Connect(EndPoint remoteEP)
        {
            base.Connect(remoteEP);
            if (options.Protocol != SecureProtocol.None)
            {
                ChangeSecurityProtocol(options);
            }
        }

        public void ChangeSecurityProtocol(SecurityOptions newOptions)
        {
            // A name or verifier left null carries over from the current options, and the caller's
            // object is changed to hold them.
            if (newOptions.CommonName == null)
            {
                newOptions.CommonName = options.CommonName;
            }
            if (newOptions.Verifier == null)
            {
                newOptions.Verifier = options.Verifier;
            }
            options = newOptions;
            if (options.Protocol == SecureProtocol.None)
            {
                return;
            }

            SslStream ssl = new SslStream(new NetworkStream(this, false), false, Verify);
            // Without a CommonName, the certificate is checked against the remote IP address.
            string host = options.CommonName ?? ((IPEndPoint)RemoteEndPoint).Address.ToString();
            ssl.AuthenticateAsClient(host, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false);
            // Set only after the handshake succeeds; a rejected certificate makes
            // AuthenticateAsClient throw, and SslStream keeps its former value.
            SslStream = ssl;
        }

        private bool Verify(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
        {
            // Valid starts as the framework's verdict, and a Verifier may turn it either way.
            VerifyEventArgs e = new VerifyEventArgs(errors == SslPolicyErrors.None);
            if (options.Verifier != null)
            {
                options.Verifier(this, certificate, chain, e);
            }
            return e.Valid;
        }
    }
}
