using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace Evvelio.Net.Security.Ssl
{
    /// <summary>
    /// Custom arguments for verify callback to validate server certificates
    /// </summary>
    public class VerifyEventArgs
    {
        private bool m_Valid;

        public VerifyEventArgs()
            : this(true)
        {
        }

        public VerifyEventArgs(bool valid)
        {
            m_Valid = valid;
        }

        /// <summary>
        /// Gets or sets whether to trust the certificate or not.
        /// </summary>
        public bool Valid
        {
            get { return m_Valid; }
            set { m_Valid = value; }
        }
    }
}
