/*
 * Exercises ImapClient end to end, mostly against servers that MailServers provides and fills with
 * uploaded .eml files, and at wire level against ScriptedImapServer, whose handler maps each
 * received command to a scripted reply text containing a {tag} placeholder. Most tests get their
 * client from MailServers.Imap under a distinct name, upload messages, select a mailbox and then
 * check what listing, fetching, flag, copy, folder and XML calls report. The xUnit collection
 * attribute runs these tests one after another rather than in parallel with others in the same
 * collection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using Evvelio.Net.Mail;
using Evvelio.Net.Mail.Imap;
using Xunit;

namespace CSTests.P001_Evvelio
{
    [Collection("Evvelio servers")]
    public class ImapClientTests
    {
        /// <summary>
        /// Searches the selected mailbox by Message-ID header, wrapping the id in angle brackets
        /// and quotes, so "s1@test" gives Message-ID "&lt;s1@test&gt;". Single throws unless
        /// exactly one message matches, so every use also checks that the id is unique. Tests call
        /// this again after each change so that they read fresh state from the server.
        /// </summary>
        private static MessageInfo Only(ImapClient imap, string messageId)
        {
            return imap.ListMessages(new StringSearchCriteria("HEADER", "Message-ID \"<" + messageId + ">\"")).Single();
        }

        [Fact]
        public void LogsInListsAndSelectsFolders()
        {
            ImapClient imap = MailServers.Imap("list");
            Assert.Equal(ConnectionState.Connected, imap.State);
            // A null parent creates a top-level mailbox, so INBOX and Sent are the only two
            // mailboxes expected below.
            imap.CreateMailbox(null, "Sent");
            imap.UploadMessage("Sent", MailServers.Eml("l1@test"));

            // The names are sorted before the comparison, so the order in which the server lists
            // them does not matter.
            Assert.Equal(new[] { "INBOX", "Sent" }, imap.ListMailboxes(null, false).Select(m => m.FullName).OrderBy(n => n));
            MailboxSelectionInfo sent = imap.Select("Sent");
            Assert.Equal(1, sent.MessageCount);
            // A freshly uploaded message counts as unseen, so Unseen equals MessageCount here.
            Assert.Equal(1, sent.Unseen);
            imap.Disconnect();
            Assert.Equal(ConnectionState.Disconnected, imap.State);
        }

        [Fact]
        public void FetchesHeadersOfAllMessagesAndTheBodyOfOne()
        {
            ImapClient imap = MailServers.Imap("fetch");
            string eml = MailServers.Eml("f1@test");
            imap.UploadMessage("INBOX", eml);
            imap.UploadMessage("INBOX", MailServers.Eml("f2@test"));
            imap.Select("INBOX");

            List<MessageInfo> all = imap.ListMessages(new SearchCriteria());
            // Empty SearchCriteria matches every message. The expected order is upload order, f1
            // then f2, and MessageID keeps its angle brackets.
            Assert.Equal(new[] { "<f1@test>", "<f2@test>" }, all.Select(m => m.Envelope.MessageID));
            MessageInfo first = all[0];
            // Subject and display name are expected with their non-ASCII characters, and From's
            // string form quotes the display name before the address in angle brackets.
            Assert.Equal("Grüße", first.Envelope.Subject);
            Assert.Equal("\"Zoë\" <zoe@example.org>", first.Envelope.From.ToString());
            Assert.Equal("a.pdf", first.Attachements.Single().Name);
            // Size must equal the uploaded file's length in bytes.
            Assert.Equal(new FileInfo(eml).Length, first.Size);

            string body = Path.GetTempFileName();
            imap.DownloadMessage(first, body);
            // The downloaded file must match the uploaded file byte for byte.
            Assert.Equal(File.ReadAllBytes(eml), File.ReadAllBytes(body));
        }

        [Fact]
        public void SetsAndClearsFlags()
        {
            ImapClient imap = MailServers.Imap("flags");
            imap.UploadMessage("INBOX", MailServers.Eml("s1@test"));
            imap.Select("INBOX");

            imap.SetFlags(Only(imap, "s1@test"), new[] { Flags.Flagged, Flags.Seen });
            // Recent is masked out because only the flags the client set are checked; the XML test
            // below shows that Recent can be present.
            Assert.Equal(Flags.Flagged | Flags.Seen, Only(imap, "s1@test").Flags & ~Flags.Recent);
            // SetFlags replaces the whole flag set rather than adding to it: after this call
            // Flagged is gone and only Seen is left.
            imap.SetFlags(Only(imap, "s1@test"), new[] { Flags.Seen });
            Assert.Equal(Flags.Seen, Only(imap, "s1@test").Flags & ~Flags.Recent);
        }

        [Fact]
        public void AppendsAndSearchesByMessageId()
        {
            ImapClient imap = MailServers.Imap("append");
            imap.UploadMessage("INBOX", MailServers.Eml("a1@test"));
            imap.UploadMessage("INBOX", MailServers.Eml("a2@test"));
            imap.Select("INBOX");

            MessageSequence found = imap.SearchMessages(new StringSearchCriteria("HEADER", "Message-ID \"<a2@test>\""));
            // SearchMessages yields sequence numbers, and the single match must be the number that
            // ListMessages reports for a2.
            Assert.Equal(new[] { Only(imap, "a2@test").SequenceNumber }, found);
            Assert.Equal(2, imap.SearchMessages(new SearchCriteria()).Count);
        }

        [Fact]
        public void CopiesMovesAndDeletesMessages()
        {
            ImapClient imap = MailServers.Imap("copy");
            imap.CreateMailbox(null, "Archiv");
            imap.UploadMessage("INBOX", MailServers.Eml("c1@test"));
            imap.UploadMessage("INBOX", MailServers.Eml("c2@test"));
            imap.Select("INBOX");

            // Copying leaves c1 in INBOX and moving takes c2 out of it, so Archiv holds two
            // messages and INBOX only c1.
            imap.CopyMessages(new[] { Only(imap, "c1@test") }, "Archiv");
            imap.MoveMessages(new[] { Only(imap, "c2@test") }, "Archiv");
            Assert.Equal(2, imap.Examine("Archiv").MessageCount);
            // INBOX is selected again because Examine switched the open mailbox to Archiv,
            // read-only.
            imap.Select("INBOX");
            Assert.Equal(new[] { "<c1@test>" }, imap.ListMessages(new SearchCriteria()).Select(m => m.Envelope.MessageID));

            // INBOX is empty when it is selected again, so the test expects the deletion to take
            // effect without any separate expunge call.
            imap.DeleteMessage(Only(imap, "c1@test"));
            Assert.Equal(0, imap.Select("INBOX").MessageCount);
        }

        [Fact]
        public void CreatesRenamesAndDeletesFolders()
        {
            ImapClient imap = MailServers.Imap("folders");
            imap.CreateMailbox(null, "Entwürfe");
            Mailbox drafts = imap.ListMailboxes(null, false).Single(m => m.FullName == "Entwürfe");
            // Passing a Mailbox as the parent creates Alt as a child of Entwürfe.
            imap.CreateMailbox(drafts, "Alt");
            imap.Subscribe("Entwürfe");

            // The true argument lists subscribed mailboxes only; just Entwürfe was subscribed, so
            // Single succeeds although Alt exists.
            drafts = imap.ListMailboxes(null, true).Single();
            Assert.Equal("Entwürfe", drafts.ToString());
            Mailbox old = imap.ListMailboxes(null, false).Single(m => m.FullName == "Entwürfe").Children.Values.Single();
            Assert.Equal("Alt", old.ToString());
            Assert.Equal(0, imap.Examine(old).MessageCount);

            imap.RenameMailbox("Entwürfe", "Vorlagen");
            // The child is deleted before its parent. Its path after the rename is built from the
            // new parent name, the hierarchy delimiter the server reported and the child name.
            imap.DeleteMailbox("Vorlagen" + old.Delimiter + "Alt");
            imap.DeleteMailbox("Vorlagen");
            Assert.Equal(new[] { "INBOX" }, imap.ListMailboxes(null, false).Select(m => m.FullName));
        }

        [Fact]
        public void MessageInfoSurvivesTheXmlRoundTrip()
        {
            ImapClient imap = MailServers.Imap("xml");
            imap.UploadMessage("INBOX", MailServers.Eml("x1@test"));
            imap.Select("INBOX");
            imap.SetFlags(Only(imap, "x1@test"), new[] { Flags.Answered });

            // XmlSerializer needs MessageInfo to be a public type with a parameterless
            // constructor. The test checks that envelope, flags, attachments and body structure
            // all survive serialising and reading back.
            XmlSerializer serializer = new XmlSerializer(typeof(MessageInfo));
            StringWriter xml = new StringWriter();
            serializer.Serialize(xml, Only(imap, "x1@test"));
            MessageInfo back = (MessageInfo)serializer.Deserialize(new StringReader(xml.ToString()));

            Assert.Equal("<x1@test>", back.Envelope.MessageID);
            Assert.Equal("zoe", back.Envelope.From[0].MailboxName);
            // Here Recent is expected next to Answered, unlike the masked comparisons in
            // SetsAndClearsFlags.
            Assert.Equal(Flags.Answered | Flags.Recent, back.Flags);
            Assert.Equal("a.pdf", back.Attachements.Single().Name);
            Assert.Equal("application/pdf", back.Body.Parts[1].ContentType);
        }

        [Fact]
        public void SecuredModesNeverTalkPlainText()
        {
            X509Certificate server = new X509Certificate(Path.Combine(MailServers.Folder, "cert.pem"));
            ImapClient imap = new ImapClient(true);
            imap.Host = new ServerInfo { Host = "localhost", Port = 10193, Security = ServerInfo.SecurityMode.SSL };
            // Without a CertificateVerify handler, connecting to the SSL port must fail with
            // ImapException, so this test server's certificate is not accepted by default.
            Assert.Throws<ImapException>(() => imap.Connect());

            // The handler accepts a certificate only when its hash equals that of cert.pem. It
            // stays attached for the connections below.
            imap.CertificateVerify += (sender, certificate, chain, e) => e.Valid = certificate.GetCertHashString() == server.GetCertHashString();
            imap.Connect();
            imap.Login("tls", "secret");
            imap.Disconnect();

            List<string> trace = new List<string>();
            imap.DataTrace += (sender, e) => trace.Add(e.Data);
            imap.Host = new ServerInfo { Host = "localhost", Port = 10143, Security = ServerInfo.SecurityMode.STARTTLS };
            imap.Connect();
            imap.Login("tls", "secret");
            // The client's own lines in DataTrace start with "TX:". The first one must be STARTTLS
            // and the second the LOGIN, so the credentials only go out after the switch to TLS.
            List<string> sent = trace.FindAll(l => l.StartsWith("TX:"));
            Assert.EndsWith(" STARTTLS", sent[0]);
            Assert.Contains(" LOGIN ", sent[1]);

            imap.Host = new ServerInfo { Host = "localhost", Port = 10143, Security = ServerInfo.SecurityMode.Implicit };
            // Implicit TLS against the port that served STARTTLS must throw rather than carry on
            // in plain text.
            Assert.Throws<ImapException>(() => imap.Connect());
        }

        [Fact]
        public void BadLoginNoAndBadAnswersThrow()
        {
            ImapClient imap = new ImapClient(true);
            imap.Host = new ServerInfo { Host = "127.0.0.1", Port = 10143 };
            imap.Connect();
            // A wrong password throws, and the same connection then accepts a correct login.
            Assert.Throws<ImapException>(() => imap.Login("bad", "wrong"));

            imap.Login("bad", "secret");
            // The exception message carries the server's NO or BAD status. Afterwards the
            // connection must stay usable, as the next Select shows.
            Assert.Contains("NO", Assert.Throws<ImapException>(() => imap.Select("Missing")).Message);
            imap.Select("INBOX");
            Assert.Contains("BAD", Assert.Throws<ImapException>(() => imap.SearchMessages(new StringSearchCriteria("BOGUS", "x"))).Message);
            Assert.Equal(0, imap.Select("INBOX").MessageCount);
        }

        [Fact]
        public void ReadsLiteralsSplitAcrossReads()
        {
            // The literal length in the scripted reply is message.Length. That equals its byte
            // count only because the text is ASCII.
            const string message = "Subject: x\r\n\r\nline one\r\nline two\r\n";
            using (new ScriptedImapServer(command =>
                command.Contains("BODY[]") ? "* 1 FETCH (UID 7 BODY[] {" + message.Length + "}\r\n" + message + " FLAGS (\\Seen))\r\n{tag} OK\r\n" :
                command.Contains("FETCH") ? "* 1 FETCH (UID 7 ENVELOPE (NIL {10}\r\nsplit \"it\" NIL NIL NIL NIL NIL NIL NIL \"<s@t>\") BODY (\"TEXT\" \"PLAIN\" NIL NIL NIL \"7BIT\" 20 2))\r\n{tag} OK\r\n" :
                command.Contains("SEARCH") ? "* SEARCH 7\r\n{tag} OK\r\n" :
                "{tag} OK\r\n"))
            {
                ImapClient imap = new ImapClient(true);
                imap.Host = new ServerInfo { Host = "127.0.0.1", Port = ScriptedImapServer.Port };
                imap.Connect();
                imap.Login("u", "p");
                MessageInfo info = imap.ListMessages(new SearchCriteria()).Single();
                Assert.Equal("split \"it\"", info.Envelope.Subject);
                // The expected 7 matches both the SEARCH result and the UID, not the FETCH message
                // number 1.
                Assert.Equal(7, info.SequenceNumber);

                string body = Path.GetTempFileName();
                imap.DownloadMessage(info, body);
                Assert.Equal(message, File.ReadAllText(body));
            }
        }

        [Fact]
        public void LostConnectionThrowsAndDisconnects()
        {
            // The script gives no reply (null) to SELECT. Select must then throw ImapException,
            // and the client's State must be Disconnected afterwards.
            using (new ScriptedImapServer(command => command.Contains("SELECT") ? null : "{tag} OK\r\n"))
            {
                ImapClient imap = new ImapClient(true);
                imap.Host = new ServerInfo { Host = "127.0.0.1", Port = ScriptedImapServer.Port };
                imap.Connect();
                imap.Login("u", "p");
                Assert.Throws<ImapException>(() => imap.Select("INBOX"));
                Assert.Equal(ConnectionState.Disconnected, imap.State);
            }
        }
    }
}
