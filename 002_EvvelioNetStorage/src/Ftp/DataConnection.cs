using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace Evvelio.Net.Storage.Ftp
{
    /// <summary>
    /// A TCP connection to the FTP server: the data connections of transfers and listings, and the
    /// base of the control connection. Timeouts are in microseconds (Socket.Poll).
    /// </summary>
    class DataConnection
    {
        public const int TIMEOUT = 30 * 1000000;

        private string host;
        private int port;
        private IPEndPoint endPoint;
        // Bytes received after the last line that ReadLine returned.
        private List<byte> pending = new List<byte>();

        public DataConnection(string host, int port)
        {
            this.host = host;
            this.port = port;
            Encoding = Encoding.GetEncoding(28591); // Latin-1 until the server accepts UTF8
        }

        public DataConnection(IPEndPoint endPoint)
            : this(endPoint.Address.ToString(), endPoint.Port)
        {
            this.endPoint = endPoint;
        }

        public Encoding Encoding { get; set; }

        public Socket Socket { get; private set; }

        public void Open()
        {
            Socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            if (endPoint != null)
                Socket.Connect(endPoint);
            else
                Socket.Connect(host, port);
        }

        public void Close()
        {
            try
            {
                if (Socket != null)
                    Socket.Close();
            }
            catch (SocketException) { }
        }

        /// <summary>
        /// Returns the number of bytes read, 0 when the server closed the connection and -1 when
        /// nothing came within TIMEOUT.
        /// </summary>
        public int Read(byte[] buffer, int offset, int count)
        {
            if (pending.Count > 0)
            {
                int n = Math.Min(count, pending.Count);
                pending.CopyTo(0, buffer, offset, n);
                pending.RemoveRange(0, n);
                return n;
            }
            if (!Socket.Poll(TIMEOUT, SelectMode.SelectRead))
                return -1;
            return Socket.Receive(buffer, offset, count, SocketFlags.None);
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            while (count > 0)
            {
                int sent = Socket.Send(buffer, offset, count, SocketFlags.None);
                offset += sent;
                count -= sent;
            }
        }

        /// <summary>
        /// Reads one line without its CRLF. A line that does not come within the timeout, or a
        /// closed connection, gives null and timedOut.
        /// </summary>
        public string ReadLine(int timeout, out bool timedOut)
        {
            timedOut = false;
            byte[] buffer = new byte[1024];
            int end;
            while ((end = pending.IndexOf((byte)'\n')) < 0)
            {
                int n = Socket.Poll(timeout, SelectMode.SelectRead) ? Socket.Receive(buffer) : 0;
                if (n <= 0)
                {
                    timedOut = true;
                    return null;
                }
                for (int i = 0; i < n; i++)
                    pending.Add(buffer[i]);
            }
            string line = Encoding.GetString(pending.GetRange(0, end).ToArray()).TrimEnd('\r');
            pending.RemoveRange(0, end + 1);
            return line;
        }

        public void WriteLine(string line)
        {
            byte[] data = Encoding.GetBytes(line + "\r\n");
            Write(data, 0, data.Length);
        }

        /// <summary>
        /// Reads the data address of a PASV reply: "... (h1,h2,h3,h4,p1,p2)".
        /// </summary>
        public static IPEndPoint GetEndPointFromPassiveResponse(string response)
        {
            Match m = Regex.Match(response, @"(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)");
            if (!m.Success)
                throw new Exception("PASV| Bad response: " + response);

            IPAddress address = IPAddress.Parse(string.Format("{0}.{1}.{2}.{3}",
                m.Groups[1].Value, m.Groups[2].Value, m.Groups[3].Value, m.Groups[4].Value));
            return new IPEndPoint(address, int.Parse(m.Groups[5].Value) * 256 + int.Parse(m.Groups[6].Value));
        }
    }
}
