/*
 * Runs the FTP control channel on top of DataConnection. Open connects and reads the greeting with
 * a longer timeout, and SendCommand writes one line and then reads the full reply.
 * OpenDataConnection sets binary type, asks for passive mode and opens a second DataConnection to
 * the address the server returned. Open must succeed before any command, since every command
 * reuses the same socket. IsSocketConnected probes the link with a raw NOOP.
 */
using System;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Evvelio.Net.Storage.Ftp
{
    /// <summary>
    /// Represents main FTP connection
    /// sends FTP commands, receives responses, etc.
    /// uses customized DataConnection class for inner ftp *data* connections
    /// </summary>
    class Connection : DataConnection
    {
        /// <summary>
        /// Greeting timeout passed to ReadLine in place of the inherited TIMEOUT; its unit is
        /// whatever ReadLine uses.
        /// </summary>
        const int CONNECTION_TIMEOUT = 50 * 1000000;
        private bool passiveMode;

        public Connection(string hostname, int port)
            : base(hostname, port)
        {
            passiveMode = true;
        }

        public FtpResponse Open()
        {
            base.Open();
            return ReadResponse(CONNECTION_TIMEOUT);
        }

        public FtpResponse SendCommand(string command)
        {
            WriteLine(command);
            return ReadResponse();
        }

        public FtpResponse ReadResponse()
        {
            return ReadResponse(TIMEOUT);
        }

        /// <summary>
        /// Read "command" response
        /// </summary>
        public FtpResponse ReadResponse(int timeout)
        {
            var response = new FtpResponse();
            var last = false;

            do
            {
                // A timeout marks the response and stops reading, returning the lines gathered so
                // far; otherwise ParseLine decides when the last reply line has arrived.
                string line = ReadLine(timeout, out bool timedOut);
                if (timedOut)
                {
                    response.TimedOut();
                    break;
                }

                last = response.ParseLine(line);

            } while (!last);

            return response;
        }

        public FtpResult OpenDataConnection(out DataConnection dataConnection)
        {
            dataConnection = null;

            // Binary type is set before PASV; if the server refuses, no data connection is
            // attempted and the reply is attached to the error.
            FtpResponse response = SendCommand("TYPE I");
            if (!FtpResponse.IsCompletedOK(response))
            {
                return FtpResult.Error("Error setting type I", response);
            }

            try
            {
                System.Net.IPEndPoint endPoint = null;

                if (passiveMode)
                {
                    endPoint = GetEndPointFromPassiveResponse(SwitchToPassiveMode()); //hostname and port number
                }

                dataConnection = new DataConnection(endPoint); //connect to this own FTP server on specified port
                // The data channel decodes listings with the same encoding as the control channel.
                dataConnection.Encoding = Encoding;
                dataConnection.Open();
            }
            catch (Exception ex)
            {
                dataConnection = null;
                var socketException = ex as SocketException;
                // Socket error 10061 becomes FTP code 425 in the result; every other failure,
                // including an exception from SwitchToPassiveMode, yields FTPErrorCode 0 with a
                // generic message.
                if (socketException != null && socketException.ErrorCode == 10061)
                {
                    return FtpResult.Error(ex.Message, 425); // Can't open data connection
                }
                return FtpResult.Error("Could not open data connection: " + ex.Message);
            }

            return FtpResult.OK;
        }

        /// <summary>
        /// Sends PASV command and returns the first line of the response.
        /// </summary>
        /// <exception cref="System.Exception"></exception>
        private string SwitchToPassiveMode()
        {
            FtpResponse response = SendCommand("PASV");

            // Exceptions thrown here are caught in OpenDataConnection and turned into an
            // FtpResult.
            if (response == null)
            {
                throw new Exception("PASV| No response from server");
            }

            if (response.Type != FtpResponse.FtpResponseType.CompletedOK)
            {
                throw new Exception("PASV| Bad response: " + response.Lines[0]);
            }


            return response.Lines[0];
        }

        public bool IsSocketConnected()
        {
            // NOOP goes straight to the socket, bypassing ReadResponse, and any reply is drained
            // into a 256-byte buffer rather than parsed.
            byte[] pokeData = Encoding.GetBytes("NOOP\r\n");
            var buffer = new byte[256];

            try
            {
                Socket.Send(pokeData, pokeData.Length, SocketFlags.None);

                // Polls up to 40 times with 50 ms sleeps, so a silent server is judged
                // disconnected after about two seconds.
                for (int i = 0; i < 40; i++)
                {
                    if (Socket.Available > 0)
                    {
                        break;
                    }
                    Thread.Sleep(50);
                }

                if (Socket.Available > 0)
                {
                    Socket.Receive(buffer);
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                // On any send or receive exception the socket is closed, ignoring a
                // SocketException from the close itself; a mere timeout returns false without
                // closing.
                try
                {
                    Socket.Close();
                }
                catch (System.Net.Sockets.SocketException) { }
                
                return false;
            }

            return true;
        }


    }
}
