/*
 * Sends one message file over SMTP on a new connection for each call. Send opens the socket.
 * Connect reads the greeting, says EHLO or HELO, may upgrade with STARTTLS and logs in. SendMail
 * sends the envelope and streams the file, and Disconnect sends QUIT. Each command goes through
 * SendSmtpCommand, which writes one CRLF-terminated line, sleeps, then reads the reply and its
 * numeric code with ReadSmtpResponse. Any failure in these steps reaches the caller as an
 * SmtpException.
 */
using System;
using System.Text;
using System.IO;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;

using System.Net;
using Evvelio.Net.Security.Ssl;
using Evvelio.Util;

namespace Evvelio.Net.Mail.Smtp
{
    /// <summary>
    /// Smtp Client
    /// </summary>
    public class SmtpClient
    {
        #region Properties

        public ServerInfo Host
        {
            get;
            set;
        }

        public string Username { get; set; }

        public string Password { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Send message
        /// </summary>
        /// <param name="from"></param>
        /// <param name="to"></param>
        /// <param name="messageFile"></param>
        public void Send(Address from, AddressCollection to, string messageFile)
        {
            // Any exception is wrapped in a new SmtpException, including SmtpExceptions raised by
            // the steps below, so the specific cause is found in InnerException.
            try
            {
                SecureSocket socket = ConnectToServer(Host);
                using (SecureNetworkStream stream = new SecureNetworkStream(socket, true))
                {
                    Connect(stream);
                    SendMail(stream, from, to, messageFile);
                    Disconnect(stream);
                }
            }
            catch (Exception ex)
            {
                throw new SmtpException("Failed to send message.", ex);
            }
        }

        private void Connect(SecureNetworkStream stream)
        {
            string response;
            int responseCode;

            ReadSmtpResponse(stream, out responseCode, out response);
            if (responseCode != 220)
            {
                throw new SmtpException(String.Format("Connection failed. (code: {0} Message: {1})", responseCode, response));
            }

            // EHLO is used only when "ESMTP" is found in the greeting after its first character;
            // otherwise HELO is sent.
            bool ehlo = (response.IndexOf("ESMTP") > 0);
            Ehlo(stream, ehlo, out responseCode, out response);

            // After STARTTLS the session starts over, so EHLO is sent again, and its reply, not
            // the first one, decides whether to log in.
            if (Host.Security == ServerInfo.SecurityMode.STARTTLS)
            {
                StartTLS(stream);
                Ehlo(stream, ehlo, out responseCode, out response);
            }

            // Login runs only when the EHLO reply text contains AUTH, LOGIN and PLAIN anywhere in
            // it; otherwise no login is attempted.
            if ((response.IndexOf("AUTH") != -1) && (response.IndexOf("LOGIN") != -1) && (response.IndexOf("PLAIN") != -1))
            {
                SendCredentials(stream);
            }
        }

        /// <summary>
        /// Runs the AUTH LOGIN exchange. The server must answer 334 after AUTH LOGIN and again
        /// after the username, and 235 after the password. The username and password are sent as
        /// Base64 of their ASCII bytes, so "user" goes out as "dXNlcg==". A null Username or
        /// Password throws in Encoding.GetBytes, and Send wraps that exception.
        /// </summary>
        private void SendCredentials(SecureNetworkStream stream)
        {
            string response;
            int responseCode;

            SendSmtpCommand(stream, "AUTH LOGIN", out responseCode, out response);

            if (responseCode != 334)
            {
                throw new SmtpException(String.Format("Login failed. (code:{0} Message: {1})", responseCode, response));
            }         

            SendSmtpCommand(stream, Convert.ToBase64String(Encoding.ASCII.GetBytes(Username)), out responseCode, out response);
            if (responseCode != 334)
            {
                throw new SmtpException(String.Format("Send username failed. (code:{0} Message: {1})", responseCode, response));
            }

            SendSmtpCommand(stream, Convert.ToBase64String(Encoding.ASCII.GetBytes(Password)), out responseCode, out response);
            if (responseCode != 235)
            {
                throw new SmtpException(String.Format("Send password failed. (code:{0} Message: {1})", responseCode, response));
            }
        }

        private void Ehlo(SecureNetworkStream stream, bool ehlo, out int responseCode, out string response)
        {
            // The argument after EHLO or HELO is the configured server name. This command waits
            // 1000 ms before reading the reply instead of the usual 100 ms.
            SendSmtpCommand(stream, string.Format("{0} {1}", (ehlo) ? "EHLO" : "HELO", Host.Host), out responseCode, out response, 1000);

            if (responseCode != 250)
            {
                throw new SmtpException(String.Format("EHLO failed. (code:{0} Message: {1})", responseCode, response));
            }
        }

        private void StartTLS(SecureNetworkStream stream)
        {
            string response;
            int responseCode;

            SendSmtpCommand(stream, "STARTTLS", out responseCode, out response);
            if (responseCode != 220)
            {
                throw new SmtpException(String.Format("STARTTLS failed. (code:{0} Message:{1})", responseCode, response));
            }

            // A 220 reply means the server is ready for the handshake, and the existing stream is
            // switched to TLS in place rather than reconnecting.
            stream.ChangeSecurityProtocol(new SecurityOptions(SecureProtocol.Tls1));
        }

        private void Disconnect(SecureNetworkStream stream)
        {
            string response;
            int responseCode;
            // The QUIT reply is read but not checked.
            SendSmtpCommand(stream, "QUIT", out responseCode, out response);            
        }

        /// <summary>
        /// Runs the envelope and data phases in a fixed order: MAIL FROM, one RCPT TO for each
        /// recipient, DATA, the file body, then the closing dot. Addresses are built as
        /// &lt;MailboxName@Host&gt;, and each recipient must be answered with 250 or 251.
        /// </summary>
        private void SendMail(SecureNetworkStream stream, Address from, AddressCollection to, string messageFile)
        {
            string response;
            int responseCode;

            //Send+verify from
            SendSmtpCommand(stream, String.Format("MAIL FROM:<{0}@{1}>", from.MailboxName, from.Host), out responseCode, out response);
            if (responseCode != 250)
            {
                throw new SmtpException(String.Format("MAIL FROM failed. (code:{0} Message:{1})", responseCode, response));
            }

            //Send+verify to
            foreach(Address add in to)
            {
                SendSmtpCommand(stream, String.Format("RCPT TO:<{0}@{1}>", add.MailboxName, add.Host), out responseCode, out response);
                if ((responseCode != 250) && (responseCode != 251))
                {
                    throw new SmtpException(String.Format("RCPT TO failed. (code:{0} Message:{1})", responseCode, response));
                }
            }
            
            //Start sending data
            SendSmtpCommand(stream, "DATA", out responseCode, out response);
            if (responseCode != 354)
            {
                throw new SmtpException(String.Format("DATA failed. (code:{0} Message:{1})", responseCode, response));
            }


            // lineStart carries over between reads, so a dot at the start of a line is still
            // caught when that line began in the previous 1 KB chunk. It starts as true, so a dot
            // as the very first byte of the file also counts.
            byte[] buffer = new byte[1024];
            bool lineStart = true;
            using (FileStream fs = new FileStream(messageFile, FileMode.Open, FileAccess.Read))
            {
                int read;
                do
                {                    
                    try
                    {
                        read = fs.Read(buffer, 0, buffer.Length);
                        if (read == 0)
                        {
                            break;
                        }

                        // A dot that starts a line is sent twice, so the server does not
                        // take it for the end of the data (RFC 5321 4.5.2).
                        int start = 0;
                        for (int i = 0; i < read; i++)
                        {
                            if (lineStart && buffer[i] == '.')
                            {
                                // Writes up to and including the dot, then moves start back onto
                                // the dot so the next write sends it a second time. For "a\n.b",
                                // this writes "a\n." and then ".b".
                                stream.Write(buffer, start, i + 1 - start);
                                start = i;
                            }
                            lineStart = buffer[i] == '\n';
                        }
                        stream.Write(buffer, start, read - start);
                    }
                    catch (Exception ex)
                    {
                        throw new SmtpException("Failed to send message body.", ex);
                    }
   
                } while (true);

                fs.Close();

                //End with "\r\n.\r\n" to enable sender to process message.
                SendSmtpCommand(stream, String.Format("\r\n."), out responseCode, out response);
                // SendSmtpCommand appends CRLF to "\r\n.", so the server sees CRLF, a lone dot,
                // then CRLF, and must answer 250 once it has accepted the message.
                if (responseCode != 250)
                {
                    throw new SmtpException(String.Format("DATA failed. (code:{0} Message:{1})", responseCode, response));
                }
            }
        }

        /// <summary>
        /// Read and parse server response to command.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="code"></param>
        /// <param name="response"></param>
        private void ReadSmtpResponse(SecureNetworkStream stream, out int code, out string response)
        {
            code = 0;
            response = ReadBuffer(stream);
            // The pause happens after ReadBuffer has returned, so this response holds only what
            // had arrived before the read.
            System.Threading.Thread.Sleep(100); // wait for other lines to come

            // first char of response code will be the smtp status that we need to report up
            int space = response.IndexOf(" ");
            // The code ends at the first space, or at the first dash if that comes earlier, as in
            // a continuation line. "250-PIPELINING" gives 250 and "220 ready" gives 220. With no
            // space at all the code stays 0, and a non-numeric prefix raises an SmtpException.
            int dash = response.IndexOf("-");
            if (dash > 0 && dash < space)
            {
                space = response.IndexOf("-");
            }
            try
            {
                if (space > 0)
                {
                    code = int.Parse(response.Substring(0, space));
                }
            }
            catch (Exception ex)
            {
                throw new SmtpException("error parsing response.", ex);
            }
        }

        private void SendSmtpCommand(SecureNetworkStream stream, string command)
        {
            WriteBuffer(stream, String.Format("{0}\r\n", command));
        }

        /// <summary>
        /// The sleep gives the server time to reply before ReadBuffer polls; ReadBuffer itself
        /// still waits up to 60 s for the first byte.
        /// </summary>
        private void SendSmtpCommand(SecureNetworkStream stream, string command, out int responseCode, out string response, int sleep)
        {
            WriteBuffer(stream, string.Format("{0}\r\n", command));
            System.Threading.Thread.Sleep(sleep);
            ReadSmtpResponse(stream, out responseCode, out response);
        }

        private void SendSmtpCommand(SecureNetworkStream stream, string command, out int responseCode, out string response)
        {
            SendSmtpCommand(stream, command, out responseCode, out response, 100);
        }

        /// <summary>
        /// Polls DataAvailable in a loop until bytes arrive or 60000 ms of TickCount have passed.
        /// It then keeps reading while data remains, up to 1024 bytes, and anything beyond that
        /// stays on the stream for the next call.
        /// </summary>
        private string ReadBuffer(SecureNetworkStream stream)
        {
            byte[] readBuffer = new byte[1024];
            int dataread = 0;
            int datarest = 0;
            int start = System.Environment.TickCount; // 60 second timeout

            try
            {
                while (true)
                {
                    if (stream.DataAvailable)
                    {
                        dataread = 0;
                        datarest = readBuffer.Length;

                        while (stream.DataAvailable && datarest > 0)
                        {
                            dataread += stream.Read(readBuffer, dataread, datarest);
                            datarest = readBuffer.Length - dataread;
                        }
                        break;
                    }
                    else if (Environment.TickCount - start > 60000)
                    {
                        throw new SmtpException("timeout.");
                    }
                }
            }
            catch (System.IO.IOException ex)
            {
                throw new SmtpException("error reading data.", ex);
            }

            // The whole 1024-byte buffer is decoded and cut at the first NUL, which drops the
            // unfilled zero tail. A NUL sent by the server would also end the text at that point.
            string data = Encoding.ASCII.GetString(readBuffer, 0, readBuffer.Length);
            int end = data.IndexOf('\0', 0);
            return end >= 0 ? data.Substring(0, end) : data;
        }

        /// <summary>
        /// Parses a reply code the same way ReadSmtpResponse does, after a 100 ms pause.
        /// </summary>
        private int GetResponseCode(string response)
        {
            System.Threading.Thread.Sleep(100);
            int code = 0;

            // first char of response code will be the smtp status that we need to report up
            int space = response.IndexOf(" ");
            int dash = response.IndexOf("-");
            if (dash > 0 && dash < space)
            {
                space = response.IndexOf("-");
            }
            try
            {
                if (space > 0)
                {
                    code = int.Parse(response.Substring(0, space));
                }
            }
            catch (Exception ex)
            {
                throw new SmtpException("error parsing response.", ex);
            }

            return code;
        }

        private void WriteBuffer(SecureNetworkStream stream, string buffer)
        {
            try
            {
                // With the default delay, each command waits at least 300 ms in total: 100 ms
                // here, 100 ms after the write and 100 ms after the read.
                System.Threading.Thread.Sleep(100);
                // Commands pass through Encoding.ASCII, which turns any non-ASCII character into
                // '?'. The message body does not go through this method and is written as raw file
                // bytes.
                byte[] writeBuffer = Encoding.ASCII.GetBytes(buffer);
                stream.Write(writeBuffer, 0, writeBuffer.Length);
            }
            catch (IOException ex)
            {
                throw new SmtpException("failed. to send command.", ex);
            }
        }

        /// <summary>
        /// Resolves the server name by DNS, takes the address returned by
        /// Tools.GetFirstIPv4Address, and connects a SecureSocket to the configured port. Only
        /// SecurityMode.TLS negotiates TLS when the socket connects; STARTTLS mode starts in plain
        /// text and upgrades later in Connect.
        /// </summary>
        private SecureSocket ConnectToServer(ServerInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            try
            {
                IPHostEntry host = Dns.GetHostEntry(Host.Host);

                SecureProtocol protocol = SecureProtocol.None;
                if (Host.Security == ServerInfo.SecurityMode.TLS)
                {
                    protocol = SecureProtocol.Tls1;
                }

                SecurityOptions options = new SecurityOptions(protocol);
                options.CommonName = Host.Host;

                IPAddress address = Tools.GetFirstIPv4Address(host.AddressList);

                SecureSocket client = new SecureSocket(
                    address.AddressFamily,
                    System.Net.Sockets.SocketType.Stream,
                    System.Net.Sockets.ProtocolType.Tcp,
                    options);

                IPEndPoint remoteEP = new IPEndPoint(address, Host.Port);

                client.Connect(remoteEP);

                return client;
            }
            catch (Exception ex)
            {
                throw new SmtpException("could not create socket.", ex);
            }
        }

        #endregion       
    }
}
