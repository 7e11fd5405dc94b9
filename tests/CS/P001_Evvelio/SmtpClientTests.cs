/*
 * Sends a message with SmtpClient to the local servers and checks the file the server saved into
 * the shared "smtp" folder. Send empties that folder first, so the single file it reads afterwards
 * is the current message. Port 10125 takes mail without login, and 10126 takes it with AUTH LOGIN.
 */
using System;
using System.IO;
using Evvelio.Net.Mail;
using Evvelio.Net.Mail.Smtp;
using Xunit;

namespace CSTests.P001_Evvelio
{
    [Collection("Evvelio servers")]
    public class SmtpClientTests
    {
        private static readonly string Received = Path.Combine(MailServers.Folder, "smtp");

        /// <summary>
        /// Sends the test .eml (or the given one) from zoe to bob; returns what the server saved, or null.
        /// </summary>
        private static string Send(int port, string user, string password, ServerInfo.SecurityMode security, string eml = null)
        {
            // If no file was saved, indexing the empty result below throws
            // IndexOutOfRangeException.
            foreach (string old in Directory.GetFiles(Received))
            {
                File.Delete(old);
            }
            AddressCollection to = new AddressCollection();
            to.Add(new Address { MailboxName = "bob", Host = "example.org" });
            SmtpClient smtp = new SmtpClient { Username = user, Password = password };
            smtp.Host = new ServerInfo { Host = "localhost", Port = port, Security = security };
            smtp.Send(new Address { MailboxName = "zoe", Host = "example.org" }, to, eml ?? MailServers.Eml("smtp@test"));
            return File.ReadAllText(Directory.GetFiles(Received)[0]);
        }

        [Fact]
        public void SendsWithoutLogin()
        {
            string saved = Send(10125, null, null, ServerInfo.SecurityMode.None);
            // The saved file starts with the envelope sender and recipient, one per line.
            Assert.StartsWith("zoe@example.org\nbob@example.org\n", saved);
            Assert.Contains("Message-ID: <smtp@test>", saved);
        }

        [Fact]
        public void SendsWithAuthLogin()
        {
            Assert.Contains("Message-ID: <smtp@test>", Send(10126, "user", "secret", ServerInfo.SecurityMode.None));
        }

        [Fact]
        public void ALineThatStartsWithADotArrivesAsWritten()
        {
            string eml = Path.Combine(Path.GetTempPath(), "evvelio-dots.eml");
            File.WriteAllText(eml, "From: zoe@example.org\r\nTo: bob@example.org\r\nSubject: Dots\r\n\r\n.signature\r\n.\r\nlast line\r\n");
            // In SMTP a line holding only a dot ends the data, so this body only arrives whole if
            // leading dots are doubled on sending and removed again by the server.
            Assert.Contains("\r\n\r\n.signature\r\n.\r\nlast line\r\n", Send(10125, null, null, ServerInfo.SecurityMode.None, eml));
        }

        [Fact]
        public void BadLoginOrTlsToAPlainServerSendsNothing()
        {
            // A wrong password throws before anything is saved.
            Assert.Throws<SmtpException>(() => Send(10126, "user", "wrong", ServerInfo.SecurityMode.None));
            Assert.Empty(Directory.GetFiles(Received));
            // Implicit TLS and STARTTLS against this plain server both throw, and again nothing
            // may be saved.
            Assert.Throws<SmtpException>(() => Send(10126, "user", "secret", ServerInfo.SecurityMode.Implicit));
            Assert.Throws<SmtpException>(() => Send(10126, "user", "secret", ServerInfo.SecurityMode.STARTTLS));
            Assert.Empty(Directory.GetFiles(Received));
        }
    }
}
