// Stand-in for nsoftware IPWorks' Pop component (a POP3 client): the members the mail agent uses,
// handing on to MailKit's Pop3Client. Message texts are the message's bytes in the default code page.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MailKit.Net.Pop3;
using MailKit.Security;

namespace nsoftware.IPWorks
{
    public enum PopAuthMechanisms { amNormal }

    public class PopTransferEventArgs : EventArgs
    {
        public string Text { get; private set; }
        public bool EOL { get; private set; }
        public PopTransferEventArgs(string text, bool eol) { Text = text; EOL = eol; }
    }

    public delegate void OnTransferHandler(object sender, PopTransferEventArgs e);

    public class Pop
    {
        private readonly Pop3Client client = new Pop3Client();
        private IList<int> sizes = new List<int>();
        private HeaderFields fields = new HeaderFields(null);

        public event OnTransferHandler OnTransfer;

        /// <summary>
        /// The runtimeLicense argument is ignored in this stub, whereas the IPWorks component uses
        /// it as its runtime licence key.
        /// </summary>
        public Pop(string runtimeLicense) { }

        public string MailServer { get; set; }
        public int MailPort { get; set; } = 110;
        public string User { get; set; }
        public string Password { get; set; }
        public PopAuthMechanisms AuthMechanism { get; set; }
        /// <summary>
        /// MaxLines is stored but never read in this stub, so Retrieve always fetches whole
        /// messages, whereas in IPWorks a positive MaxLines limits how many body lines are
        /// retrieved.
        /// </summary>
        public int MaxLines { get; set; }
        public int MessageNumber { get; set; }
        public string LocalFile { get; set; }

        /// <summary>Every call completes before it returns.</summary>
        public bool Idle { get { return true; } }
        public bool Connected { get { return client.IsConnected; } }
        public int MessageCount { get; private set; }
        public int TotalSize { get; private set; }
        public int MessageSize { get; private set; }
        public string MessageUID { get; private set; }
        public string MessageHeaders { get; private set; }
        public string MessageText { get; private set; }
        public string MessageSubject { get { return fields.Get("Subject"); } }
        public string MessageDate { get { return fields.Get("Date"); } }
        public string MessageFrom { get { return fields.Get("From"); } }
        public string MessageTo { get { return fields.Get("To"); } }
        public string MessageCc { get { return fields.Get("Cc"); } }
        public string MessageReplyTo { get { return fields.Get("Reply-To"); } }

        public void Connect()
        {
            client.Connect(MailServer, MailPort, SecureSocketOptions.None);
            client.Authenticate(User, Password);
            MessageCount = client.Count;
            sizes = MessageCount > 0 ? client.GetMessageSizes() : new List<int>();
            int total = 0;
            foreach (int s in sizes) total += s;
            TotalSize = total;
        }

        public void Disconnect()
        {
            client.Disconnect(true);
        }

        private int Index { get { return MessageNumber - 1; } }

        private static string Text(Stream stream)
        {
            using (var ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return Encoding.Default.GetString(ms.ToArray());
            }
        }

        /// <summary>TOP n 0: the headers, the UID and the size of message MessageNumber.</summary>
        public void RetrieveHeaders()
        {
            string headers;
            using (Stream s = client.GetStream(Index, true))
                headers = Text(s);
            SetHeaders(headers);
            MessageUID = client.GetMessageUid(Index);
            MessageSize = sizes[Index];
        }

        /// <summary>RETR n: MessageText is the body; each of its lines is also given to OnTransfer.</summary>
        public void Retrieve()
        {
            string message;
            using (Stream s = client.GetStream(Index, false))
                message = Text(s);
            int end = message.IndexOf("\r\n\r\n");
            int skip = 4;
            if (end < 0) { end = message.IndexOf("\n\n"); skip = 2; }
            if (end < 0) { end = message.Length; skip = 0; }
            SetHeaders(message.Substring(0, end));
            MessageText = message.Substring(Math.Min(message.Length, end + skip));
            if (!string.IsNullOrEmpty(LocalFile)) File.WriteAllText(LocalFile, message, Encoding.Default);
            if (OnTransfer == null) return;
            string[] lines = MessageText.Split('\n');
            for (int i = 0; i < lines.Length; i++)
                OnTransfer(this, new PopTransferEventArgs(lines[i].TrimEnd('\r'), i < lines.Length - 1));
        }

        public void Delete()
        {
            client.DeleteMessage(Index);
        }

        private void SetHeaders(string headers)
        {
            headers = headers.TrimEnd('\r', '\n');
            MessageHeaders = headers + "\r\n";
            fields = new HeaderFields(headers);
        }
    }

    /// <summary>The raw (still encoded) values of a header block, folded lines joined.</summary>
    internal class HeaderFields
    {
        private readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public HeaderFields(string headers)
        {
            if (headers == null) return;
            string name = null;
            foreach (string raw in headers.Replace("\r", "").Split('\n'))
            {
                if (raw.Length > 0 && (raw[0] == ' ' || raw[0] == '\t') && name != null)
                    values[name] += " " + raw.Trim();
                else if (raw.IndexOf(':') > 0)
                {
                    name = raw.Substring(0, raw.IndexOf(':')).Trim();
                    if (!values.ContainsKey(name)) values[name] = raw.Substring(raw.IndexOf(':') + 1).Trim();
                    else name = null;
                }
            }
        }

        public string Get(string name)
        {
            string value;
            return values.TryGetValue(name, out value) ? value : "";
        }
    }
}
