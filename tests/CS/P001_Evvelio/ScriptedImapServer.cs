using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace CSTests.P001_Evvelio
{
    /// <summary>
    /// A one-connection IMAP peer on 127.0.0.1:10150 that answers each command line with what
    /// the script returns for it ("{tag}" is replaced), sent in pieces of a few bytes; a null
    /// answer closes the connection.
    /// </summary>
    public class ScriptedImapServer : IDisposable
    {
        public const int Port = 10150;
        private TcpListener listener = new TcpListener(IPAddress.Loopback, Port);

        public ScriptedImapServer(Func<string, string> script)
        {
            listener.Start();
            new Thread(() =>
            {
                try
                {
                    Serve(script);
                }
                catch (Exception)
                {
                    // the client or the test has gone
                }
            }) { IsBackground = true }.Start();
        }

        private void Serve(Func<string, string> script)
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                NetworkStream stream = client.GetStream();
                StreamReader reader = new StreamReader(stream, Encoding.ASCII);
                string answer = "* OK ready\r\n";
                for (string line = ""; answer != null; answer = script(line = reader.ReadLine() ?? ""))
                {
                    byte[] bytes = Encoding.ASCII.GetBytes(answer.Replace("{tag}", line.Split(' ')[0]));
                    for (int i = 0; i < bytes.Length; i += 7)
                    {
                        stream.Write(bytes, i, Math.Min(7, bytes.Length - i));
                        Thread.Sleep(2);
                    }
                }
            }
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
