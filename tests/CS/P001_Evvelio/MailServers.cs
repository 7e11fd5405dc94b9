/*
 * Provides the fixture that xUnit shares across every test class in the "Evvelio servers"
 * collection: constructing it runs the servers script with "start", and disposing it runs it with
 * "stop". Imap returns a connected, logged-in client whose user name carries the current tick
 * count, so repeated calls use different users. Eml writes a small multipart message with a PDF
 * part to the temp folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using Evvelio.Net.Mail;
using Evvelio.Net.Mail.Imap;
using Xunit;

namespace CSTests.P001_Evvelio
{
    /// <summary>
    /// Starts the local dovecot and aiosmtpd (./servers) for the tests of this collection.
    /// </summary>
    public class MailServers : IDisposable
    {
        /// <summary>
        /// The environment variable overrides the default; SmtpClientTests reads the saved messages
        /// from its "smtp" subfolder.
        /// </summary>
        public static readonly string Folder = Environment.GetEnvironmentVariable("EVVELIO_SERVERS") ?? "/tmp/evvelio-10100";
        private static readonly string Script = Path.Combine(Path.GetDirectoryName(typeof(MailServers).Assembly.Location), "../tests/CS/P001_Evvelio/servers");

        public MailServers()
        {
            Run("start");
        }

        public void Dispose()
        {
            Run("stop");
        }

        private static void Run(string command)
        {
            // The quotes keep the script path one bash argument even if it has spaces; WaitForExit
            // keeps the constructor and Dispose from returning before the script exits.
            using (Process p = Process.Start(new ProcessStartInfo("bash", "\"" + Script + "\" " + command) { UseShellExecute = false }))
            {
                p.WaitForExit();
            }
        }

        /// <summary>
        /// A logged-in client on a fresh mailbox of its own user
        /// </summary>
        public static ImapClient Imap(string user)
        {
            ImapClient imap = new ImapClient(true);
            imap.Host = new ServerInfo { Host = "127.0.0.1", Port = 10143 };
            imap.Connect();
            imap.Login(user + DateTime.Now.Ticks, "secret");
            return imap;
        }

        /// <summary>
        /// Writes an .eml with a text part and a PDF attachment; returns its path.
        /// </summary>
        public static string Eml(string messageId)
        {
            // The message ID is part of the file name, so calling again with the same ID
            // overwrites the earlier file.
            string path = Path.Combine(Path.GetTempPath(), "evvelio-" + messageId + ".eml");
            File.WriteAllText(path,
                "From: =?utf-8?q?Zo=C3=AB?= <zoe@example.org>\r\nTo: bob@example.org\r\n" +
                "Subject: =?utf-8?q?Gr=C3=BC=C3=9Fe?=\r\nMessage-ID: <" + messageId + ">\r\n" +
                "MIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary=XX\r\n\r\n" +
                "--XX\r\nContent-Type: text/plain\r\n\r\nHello\r\n" +
                "--XX\r\nContent-Type: application/pdf; name=\"a.pdf\"\r\nContent-Transfer-Encoding: base64\r\n\r\nJVBERg==\r\n--XX--\r\n");
            return path;
        }
    }

    [CollectionDefinition("Evvelio servers")]
    public class MailServersCollection : ICollectionFixture<MailServers>
    {
    }
}
