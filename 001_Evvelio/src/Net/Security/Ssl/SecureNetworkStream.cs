using System;
using System.Net.Sockets;

namespace Evvelio.Net.Security.Ssl
{
    /// <summary>
    /// The stream of a SecureSocket: plain, or encrypted once the socket has done its handshake.
    /// </summary>
    public class SecureNetworkStream : NetworkStream
    {
        private SecureSocket socket;
        // Each read takes a whole TLS record (at most 16 KB) out of the SslStream, so nothing
        // decrypted waits there unseen by DataAvailable.
        private byte[] decrypted = new byte[32768];
        private int start;
        private int end;

        public SecureNetworkStream(SecureSocket socket, bool ownsSocket)
            : base(socket, ownsSocket)
        {
            this.socket = socket;
        }

        public override bool DataAvailable
        {
            get { return start < end || base.DataAvailable; }
        }

        public void ChangeSecurityProtocol(SecurityOptions options)
        {
            socket.ChangeSecurityProtocol(options);
        }

        public override int Read(byte[] buffer, int offset, int size)
        {
            if (socket.SslStream == null)
            {
                return base.Read(buffer, offset, size);
            }
            if (start == end)
            {
                start = 0;
                end = socket.SslStream.Read(decrypted, 0, decrypted.Length);
            }
            int count = Math.Min(size, end - start);
            Array.Copy(decrypted, start, buffer, offset, count);
            start += count;
            return count;
        }

        public override void Write(byte[] buffer, int offset, int size)
        {
            if (socket.SslStream == null)
            {
                base.Write(buffer, offset, size);
            }
            else
            {
                socket.SslStream.Write(buffer, offset, size);
            }
        }
    }
}
