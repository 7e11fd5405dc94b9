using System;

namespace Evvelio.Net.Mail
{
    /// <summary>
    /// Where a mail server is and how its connection is secured
    /// </summary>
    public class ServerInfo
    {
        /// <summary>
        /// TLS, SSL and Implicit are one mode: the connection is encrypted from its first byte.
        /// STARTTLS upgrades a plain connection before any credentials are sent.
        /// </summary>
        public enum SecurityMode
        {
            None,
            STARTTLS,
            TLS,
            SSL = TLS,
            Implicit = TLS
        }

        public string Host { get; set; }

        public int Port { get; set; }

        public SecurityMode Security { get; set; }
    }
}
