/*
 * Speaks IMAP over one SecureNetworkStream. Each command goes through Execute, which tags it,
 * sends it and reads responses until the one with its tag, passing untagged ones to a
 * ResponseParser callback. All reading goes through one 8192-byte buffer whose start and end
 * indexes persist between calls, so ReadLine, Copy and Fill must be the only readers of the
 * stream. Connect must come first; it resets the buffer and the cached hierarchy delimiter, which
 * Name fills with a LIST before it encodes a mailbox name. An IOException during a command closes
 * the connection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using Evvelio.Net.Security.Ssl;
using Evvelio.Util;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// IMAP4rev1 client. With useUids, messages are searched, fetched and changed by UID, which
    /// MessageInfo.SequenceNumber then holds. Mailbox names are given decoded; they travel in
    /// modified UTF-7. A NO or BAD answer, a refused connection or a lost one throws ImapException.
    /// </summary>
    public class ImapClient
    {
        /// <summary>
        /// Receive and send timeout in milliseconds, set on the socket in Connect.
        /// </summary>
        private const int TIMEOUT = 60000;
        /// <summary>
        /// The items ListMessages asks for; each FETCH response holding them is handed to the
        /// MessageInfo constructor.
        /// </summary>
        private const string FETCH_ITEMS = "FLAGS INTERNALDATE RFC822.SIZE ENVELOPE BODY";

        /// <summary>
        /// Matches a line that ends in a literal announcement such as {120}; group 1 is the byte
        /// count. It is anchored at the end because a literal follows only a count that closes the
        /// line.
        /// </summary>
        private static readonly Regex LiteralAtEnd = new Regex(@"\{(\d+)\}$");

        private bool useUids;
        private SecureNetworkStream stream;
        /// <summary>
        /// Bytes from start up to end have been read from the stream but not yet consumed. ReadLine
        /// and Copy both take from here, so literal bytes that arrive in the same read as their
        /// line are kept.
        /// </summary>
        private byte[] buffer = new byte[8192];
        private int start;
        private int end;
        /// <summary>
        /// Increased before each use, so the first command of an instance gets tag A0001; Connect
        /// does not reset it.
        /// </summary>
        private int tagNumber;
        /// <summary>
        /// The hierarchy delimiter from the last LIST or LSUB reply that was read. While it is
        /// null, Name sends its own LIST first; Connect resets it.
        /// </summary>
        private char? delimiter;

        public ImapClient(bool useUids)
        {
            this.useUids = useUids;
        }

        /// <summary>
        /// Each line sent and received (the password left out)
        /// </summary>
        public event EventHandler<DataTraceEventArgs> DataTrace;

        /// <summary>
        /// Lets the caller judge the server's certificate on a secured connection
        /// </summary>
        public event CertVerifyEventHandler CertificateVerify;

        public ServerInfo Host { get; set; }

        public ConnectionState State { get; private set; }

        #region Session

        public void Connect()
        {
            SecureSocket socket = null;
            try
            {
                // Connects to the address Tools.GetFirstIPv4Address picks from the DNS results.
                // With SecurityMode.TLS, Tls1 is set from the start; otherwise the socket starts
                // without a security protocol.
                IPAddress address = Tools.GetFirstIPv4Address(Dns.GetHostAddresses(Host.Host));
                SecurityOptions options = new SecurityOptions(Host.Security == ServerInfo.SecurityMode.TLS ? SecureProtocol.Tls1 : SecureProtocol.None);
                options.CommonName = Host.Host;
                // Certificate checks go to OnVerify, which passes them on to CertificateVerify
                // subscribers.
                options.Verifier = OnVerify;

                socket = new SecureSocket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp, options);
                socket.ReceiveTimeout = TIMEOUT;
                socket.SendTimeout = TIMEOUT;
                socket.Connect(new IPEndPoint(address, Host.Port));
                stream = new SecureNetworkStream(socket, true);
                // A new session starts with an empty receive buffer and no known delimiter, so
                // nothing from an earlier connection is parsed or reused.
                start = end = 0;
                delimiter = null;
                // State must be Connected before the STARTTLS below, because Execute refuses to
                // run otherwise.
                State = ConnectionState.Connected;

                // The greeting is untagged. OK or PREAUTH opens the session; any other status,
                // such as BYE, ends it.
                Response greeting = ReadResponse(null);
                if (greeting.Status != Response.ResponseStatus.Ok && greeting.Status != Response.ResponseStatus.PreAuth)
                {
                    throw new ImapException("Connection refused: " + greeting.Rest);
                }
                if (Host.Security == ServerInfo.SecurityMode.STARTTLS)
                {
                    Execute("STARTTLS");
                    // The stream is switched to TLS only after a tagged OK to STARTTLS; on any
                    // other answer Execute throws and the switch is skipped.
                    stream.ChangeSecurityProtocol(new SecurityOptions(SecureProtocol.Tls1));
                }
            }
            catch (Exception ex)
            {
                // If the socket connected but the stream around it was not created yet, Close
                // cannot reach the socket, so it is closed here.
                if (stream == null && socket != null)
                {
                    socket.Close();
                }
                Close();
                // An ImapException, from a refused greeting or a failed STARTTLS, passes through
                // unchanged. Other errors, such as DNS or socket failures, are wrapped with the
                // host name.
                if (ex is ImapException)
                {
                    throw;
                }
                throw new ImapException("Could not connect to " + Host.Host + ": " + ex.Message, ex);
            }
        }

        public void Login(string user, string password)
        {
            // The trace text has **** in place of the password, so DataTrace never receives it.
            Execute("LOGIN " + Quote(user) + " " + Quote(password), null, null, "LOGIN " + Quote(user) + " ****");
        }

        public void Disconnect()
        {
            // Close runs even when LOGOUT fails or the client is not connected, so State ends as
            // Disconnected; the exception still reaches the caller.
            try
            {
                Execute("LOGOUT");
            }
            finally
            {
                Close();
            }
        }

        #endregion

        #region Mailboxes

        public MailboxSelectionInfo Select(string mailbox)
        {
            return Open("SELECT ", mailbox);
        }

        public MailboxSelectionInfo Examine(string mailbox)
        {
            return Open("EXAMINE ", mailbox);
        }

        public MailboxSelectionInfo Examine(Mailbox mailbox)
        {
            return Examine(mailbox.FullName);
        }

        /// <summary>
        /// The mailboxes below parent (all, when parent is null), as trees: each holds its
        /// sub-mailboxes in Children.
        /// </summary>
        public IEnumerable<Mailbox> ListMailboxes(Mailbox parent, bool subscribedOnly)
        {
            List<Mailbox> listed = new List<Mailbox>();
            string pattern = parent == null ? "*" : parent.FullName + parent.Delimiter + "*";
            // Untagged replies other than LIST or LSUB are passed over; each matching one is read
            // into a flat list first, which also updates the cached delimiter.
            Execute((subscribedOnly ? "LSUB \"\" " : "LIST \"\" ") + Name(pattern), new ResponseParser(r =>
            {
                if (Tools.Compare(r.Id, "LIST") || Tools.Compare(r.Id, "LSUB"))
                {
                    listed.Add(ReadMailbox(r));
                }
                return true;
            }));

            // The tree is built afterwards. Each mailbox goes under the listed one whose name
            // equals its own up to the last delimiter, so INBOX/Work/Old goes under INBOX/Work.
            // When two replies share a full name, the later one wins the lookup.
            Dictionary<string, Mailbox> byName = new Dictionary<string, Mailbox>();
            listed.ForEach(m => byName[m.FullName] = m);
            List<Mailbox> roots = new List<Mailbox>();
            foreach (Mailbox mailbox in listed)
            {
                // cut > 0 skips names without the delimiter and names that start with it. A
                // mailbox whose parent is not in the list, which includes the direct children of
                // parent, becomes a root.
                int cut = mailbox.FullName.LastIndexOf(mailbox.Delimiter);
                Mailbox up;
                if (cut > 0 && byName.TryGetValue(mailbox.FullName.Substring(0, cut), out up))
                {
                    up.Children[mailbox.FullName] = mailbox;
                }
                else
                {
                    roots.Add(mailbox);
                }
            }
            return roots;
        }

        public void CreateMailbox(Mailbox parent, string name)
        {
            // The name is built from the parent's full name, its delimiter and the new name; Name
            // then encodes each level.
            Execute("CREATE " + Name(parent == null ? name : parent.FullName + parent.Delimiter + name));
        }

        public void Subscribe(string mailbox)
        {
            Execute("SUBSCRIBE " + Name(mailbox));
        }

        public void RenameMailbox(string oldName, string newName)
        {
            Execute("RENAME " + Name(oldName) + " " + Name(newName));
        }

        public void DeleteMailbox(string mailbox)
        {
            Execute("DELETE " + Name(mailbox));
        }

        #endregion

        #region Messages of the selected mailbox

        public MessageSequence SearchMessages(SearchCriteria criteria)
        {
            return Search(criteria.ToString());
        }

        public List<MessageInfo> ListMessages(SearchCriteria criteria)
        {
            return ListMessages(SearchMessages(criteria));
        }

        public List<MessageInfo> ListMessages(MessageSequence sequence)
        {
            List<MessageInfo> messages = new List<MessageInfo>();
            // An empty sequence gives an empty list without sending anything.
            if (sequence.Count == 0)
            {
                return messages;
            }
            // With UIDs the command becomes UID FETCH, then the sequence, then (UID FLAGS
            // INTERNALDATE RFC822.SIZE ENVELOPE BODY).
            Execute(Uid("FETCH ") + sequence + (useUids ? " (UID " : " (") + FETCH_ITEMS + ")", new ResponseParser(r =>
            {
                if (Tools.Compare(r.Id, "FETCH"))
                {
                    MessageInfo message = new MessageInfo(r);
                    // Flag changes the server reports on its own carry no envelope.
                    if (message.Envelope != null)
                    {
                        messages.Add(message);
                    }
                }
                return true;
            }));
            return messages;
        }

        /// <summary>
        /// Writes the whole message (BODY[]) to a file.
        /// </summary>
        public void DownloadMessage(MessageInfo message, string path)
        {
            // FileMode.Create replaces any existing file at path; the using block closes the file
            // even when the fetch throws.
            using (FileStream file = new FileStream(path, FileMode.Create, FileAccess.Write))
            {
                // MessageRetriever is the parser here, so ReadResponse can copy the BODY[] literal
                // into the file as bytes rather than keep it as text, unless the retriever asks
                // for IncludeLiterals.
                Execute(Uid("FETCH ") + message.SequenceNumber + " BODY[]", new MessageRetriever(file));
            }
        }

        /// <summary>
        /// Appends an .eml file to a mailbox.
        /// </summary>
        public void UploadMessage(string mailbox, string path)
        {
            byte[] message = File.ReadAllBytes(path);
            // A 2048-byte file gives APPEND "Drafts" {2048}. Execute writes the bytes after the
            // server's + reply, and since the trace text is this line, the message data never
            // reaches DataTrace.
            string command = "APPEND " + Name(mailbox) + " {" + message.Length + "}";
            Execute(command, null, message, command);
        }

        public void CopyMessages(MessageInfo[] messages, string mailbox)
        {
            Execute(Uid("COPY ") + new MessageSequence(messages) + " " + Name(mailbox));
        }

        public void MoveMessages(MessageInfo[] messages, string mailbox)
        {
            // The copy comes first: if COPY fails, Execute throws and nothing is marked or
            // expunged.
            CopyMessages(messages, mailbox);
            DeleteMessages(messages);
        }

        public void DeleteMessage(MessageInfo message)
        {
            DeleteMessages(new MessageInfo[] { message });
        }

        /// <summary>
        /// Marks the messages \Deleted and expunges the mailbox.
        /// </summary>
        public void DeleteMessages(MessageInfo[] messages)
        {
            Execute(Uid("STORE ") + new MessageSequence(messages) + " +FLAGS.SILENT (\\Deleted)");
            // EXPUNGE removes every message of the mailbox marked \Deleted, not only the ones
            // given here.
            Execute("EXPUNGE");
        }

        /// <summary>
        /// The message's flags become the given ones; flags not given are cleared.
        /// </summary>
        public void SetFlags(MessageInfo message, Flags[] flags)
        {
            // The flags are OR-ed together, then written in enum value order with a backslash,
            // except Forwarded, which becomes $Forwarded. { Seen, Flagged } gives FLAGS.SILENT
            // (\Flagged \Seen), and an empty array sends () and clears them all.
            Flags all = Flags.None;
            foreach (Flags flag in flags)
            {
                all |= flag;
            }
            List<string> names = new List<string>();
            foreach (Flags flag in Enum.GetValues(typeof(Flags)))
            {
                if (flag != Flags.None && (all & flag) == flag)
                {
                    names.Add(flag == Flags.Forwarded ? "$Forwarded" : "\\" + flag);
                }
            }
            Execute(Uid("STORE ") + message.SequenceNumber + " FLAGS.SILENT (" + String.Join(" ", names.ToArray()) + ")");
        }

        #endregion

        #region Commands and responses

        private MailboxSelectionInfo Open(string command, string mailbox)
        {
            MailboxSelectionInfo info = new MailboxSelectionInfo();
            // Only the untagged EXISTS count is kept; the other untagged replies of SELECT or
            // EXAMINE are passed over.
            Execute(command + Name(mailbox), new ResponseParser(r =>
            {
                if (Tools.Compare(r.Id, "EXISTS"))
                {
                    info.MessageCount = r.Number;
                }
                return true;
            }));
            // Unseen is counted with a separate SEARCH UNSEEN (UID SEARCH with useUids) once the
            // mailbox is open.
            info.Unseen = Search("UNSEEN").Count;
            return info;
        }

        private MessageSequence Search(string criteria)
        {
            MessageSequence found = new MessageSequence();
            Execute(Uid("SEARCH ") + criteria, new ResponseParser(r =>
            {
                if (Tools.Compare(r.Id, "SEARCH"))
                {
                    // If several SEARCH lines arrive, the last one wins; with none, the empty
                    // sequence created above is returned.
                    found = new MessageSequence(r.Rest);
                }
                return true;
            }));
            return found;
        }

        private Mailbox ReadMailbox(Response response)
        {
            Mailbox mailbox = new Mailbox();
            // Each flag name from ReadFlagList is matched to MailboxFlags, ignoring case, so
            // Noselect sets NoSelect; names with no match, such as HasChildren, are dropped.
            foreach (string flag in response.ReadFlagList())
            {
                MailboxFlags known;
                if (Enum.TryParse(flag, true, out known))
                {
                    mailbox.Flags |= known;
                }
            }
            string separator = response.ReadValue();
            // A NIL delimiter becomes '\0'.
            mailbox.Delimiter = String.IsNullOrEmpty(separator) ? '\0' : separator[0];
            mailbox.FullName = Tools.FromModifiedUTF7(response.ReadValue(), null);
            // Every LIST or LSUB reply read here also updates the delimiter that Name uses.
            delimiter = mailbox.Delimiter;
            return mailbox;
        }

        /// <summary>
        /// A mailbox name as it travels: each level in modified UTF-7, quoted. The hierarchy
        /// delimiter is asked for once per session.
        /// </summary>
        private string Name(string name)
        {
            if (delimiter == null)
            {
                // A LIST with an empty mailbox name asks only for the delimiter; ReadMailbox
                // stores it.
                Execute("LIST \"\" \"\"", new ResponseParser(r =>
                {
                    if (Tools.Compare(r.Id, "LIST"))
                    {
                        ReadMailbox(r);
                    }
                    return true;
                }));
            }
            // With no delimiter known, '\0' is used, and Split leaves a name without that char
            // whole as one level.
            char separator = delimiter ?? '\0';
            string[] levels = name.Split(separator);
            for (int i = 0; i < levels.Length; i++)
            {
                levels[i] = Tools.ToModifiedUTF7(levels[i], separator);
            }
            // With delimiter '/', Sent/Old is split into Sent and Old, each is encoded, and they
            // are joined again and quoted as "Sent/Old".
            return Quote(String.Join(separator.ToString(), levels));
        }

        private static string Quote(string text)
        {
            // Backslashes are doubled before quotes are escaped, so the backslashes added for
            // quotes are not doubled again: a"b\c becomes "a\"b\\c".
            return "\"" + text.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }

        private string Uid(string command)
        {
            return useUids ? "UID " + command : command;
        }

        private Response Execute(string command)
        {
            return Execute(command, null);
        }

        private Response Execute(string command, ResponseParser parser)
        {
            return Execute(command, parser, null, command);
        }

        /// <summary>
        /// Sends a command (and its literal, when the server asks for it), hands the untagged
        /// responses to the parser and returns the tagged one, which must be OK.
        /// </summary>
        private Response Execute(string command, ResponseParser parser, byte[] literal, string trace)
        {
            if (State != ConnectionState.Connected)
            {
                throw new ImapException("Not connected.");
            }
            // A tag is A followed by a four-digit counter, so the fifth command gives A0005; after
            // 9999 the number simply grows, as in A10000.
            string tag = "A" + (++tagNumber).ToString("0000");
            try
            {
                // The traced line uses the trace text, which lets callers keep passwords or
                // literal data out of DataTrace.
                Send(tag + " " + command, tag + " " + trace);
                while (true)
                {
                    Response response = ReadResponse(parser);
                    // A + continuation is answered with the literal once. literal is then cleared
                    // so a later + is not answered again, and the empty Send ends the command line
                    // after the literal bytes.
                    if (response.Status == Response.ResponseStatus.Continue && literal != null)
                    {
                        stream.Write(literal, 0, literal.Length);
                        Send("", "(" + literal.Length + " bytes)");
                        literal = null;
                    }
                    else if (response.Tag == tag)
                    {
                        // Only the reply with this command's tag ends the loop; any status other
                        // than OK throws, as in SELECT failed: NO followed by the server's text.
                        if (response.Status != Response.ResponseStatus.Ok)
                        {
                            throw new ImapException(command.Split(' ')[0] + " failed: " + response.Id + " " + response.Rest);
                        }
                        return response;
                    }
                    else if (response.Tag == null && parser != null)
                    {
                        // Untagged replies and headless continuations go to the parser; without a
                        // parser they are dropped, as are replies with other tags.
                        parser.ParseResponse(response);
                    }
                }
            }
            catch (IOException ex)
            {
                // This includes the IOException that Fill throws at end of stream; the session is
                // closed before the ImapException is thrown.
                Close();
                throw new ImapException("Connection lost: " + ex.Message, ex);
            }
        }

        private void Send(string line, string trace)
        {
            Trace(trace, true);
            // The line is sent as UTF-8 with CRLF added; callers pass no line end.
            byte[] bytes = Encoding.UTF8.GetBytes(line + "\r\n");
            stream.Write(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Reads one response with its literals. When the parser takes literals apart, the part
        /// up to each literal goes to the parser, the literal to its stream (or nowhere), and the
        /// part after the last literal is returned.
        /// </summary>
        private Response ReadResponse(ResponseParser parser)
        {
            StringBuilder text = new StringBuilder();
            bool head = true;
            while (true)
            {
                string line = ReadLine();
                text.Append(line);
                // A line that ends in {n} announces n bytes after its CRLF; a line without one
                // completes the response.
                Match literal = LiteralAtEnd.Match(line);
                if (!literal.Success)
                {
                    break;
                }
                int length = Int32.Parse(literal.Groups[1].Value);
                // With no parser, or one that asks for literals, the literal is read into memory
                // and spliced into the text.
                if (parser == null || parser.IncludeLiterals)
                {
                    MemoryStream bytes = new MemoryStream();
                    Copy(length, bytes);
                    // The literal is kept as text, so its count becomes a count of chars.
                    string value = Encoding.UTF8.GetString(bytes.ToArray());
                    // The {n} announcement is replaced by {count of chars}, CRLF and the decoded
                    // text, the form Response.ReadValue expects. Six bytes holding two two-byte
                    // UTF-8 letters and two ASCII ones become {4}.
                    text.Length -= literal.Length;
                    text.Append("{" + value.Length + "}\r\n").Append(value);
                    continue;
                }
                // Otherwise the text up to the literal goes to the parser first, so it can set
                // BytesNeeded and supply its stream; the first piece carries the head, later
                // pieces are continuations.
                parser.ParseResponse(head ? new Response(text.ToString()) : Response.Continuation(text.ToString()));
                // The literal bytes go to the parser's stream when it wants them and are discarded
                // otherwise, so reading stays in step with the stream. BytesNeeded is reset for
                // the next literal and the text starts over.
                Copy(length, parser.BytesNeeded > 0 ? parser.GetStream() : Stream.Null);
                parser.BytesNeeded = 0;
                head = false;
                text.Length = 0;
            }
            // The last piece is returned. It is a whole response when no literal was split off,
            // and otherwise a headless continuation that Execute passes to the parser.
            return head ? new Response(text.ToString()) : Response.Continuation(text.ToString());
        }

        private string ReadLine()
        {
            MemoryStream line = new MemoryStream();
            while (true)
            {
                if (start == end)
                {
                    Fill();
                }
                // Only the unread bytes are searched for LF; a line that spans several reads is
                // built up in line until its LF arrives.
                int lf = Array.IndexOf(buffer, (byte)'\n', start, end - start);
                int stop = lf < 0 ? end : lf;
                line.Write(buffer, start, stop - start);
                // start moves past the LF, so bytes after it, such as literal data, stay in the
                // buffer for Copy or the next ReadLine.
                start = lf < 0 ? end : lf + 1;
                if (lf >= 0)
                {
                    break;
                }
            }
            // Decoding waits until the whole line is collected, so a UTF-8 char split between two
            // reads comes out whole; trailing CRs are trimmed here.
            string text = Encoding.UTF8.GetString(line.ToArray()).TrimEnd('\r');
            Trace(text, false);
            return text;
        }

        private void Copy(int length, Stream target)
        {
            while (length > 0)
            {
                if (start == end)
                {
                    Fill();
                }
                // Buffered bytes are used first, and the stream is read only when the buffer is
                // empty. No more than length bytes are taken, so what follows the literal stays
                // for ReadLine.
                int count = Math.Min(length, end - start);
                target.Write(buffer, start, count);
                start += count;
                length -= count;
            }
        }

        private void Fill()
        {
            start = 0;
            end = stream.Read(buffer, 0, buffer.Length);
            // A read of 0 bytes means the server closed the stream. end is reset so the buffer
            // reads as empty, and the IOException makes Execute close the session.
            if (end <= 0)
            {
                end = 0;
                throw new IOException("The server closed the connection.");
            }
        }

        private void Close()
        {
            if (stream != null)
            {
                // stream is set to null, so a second Close does nothing. State becomes
                // Disconnected either way, and Execute refuses commands until Connect runs again.
                stream.Close();
                stream = null;
            }
            State = ConnectionState.Disconnected;
        }

        private void Trace(string data, bool tx)
        {
            // The handler is copied to a local first, so a subscriber leaving between the check
            // and the call cannot leave it null.
            EventHandler<DataTraceEventArgs> handler = DataTrace;
            if (handler != null)
            {
                handler(this, new DataTraceEventArgs(data, tx));
            }
        }

        private void OnVerify(object sender, X509Certificate certificate, X509Chain chain, VerifyEventArgs e)
        {
            CertVerifyEventHandler handler = CertificateVerify;
            // With no CertificateVerify subscriber, e is not changed here.
            if (handler != null)
            {
                handler(this, certificate, chain, e);
            }
        }

        #endregion
    }
}
