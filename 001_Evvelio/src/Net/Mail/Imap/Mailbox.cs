using System;
using System.Collections.Generic;
using Evvelio.Util;

namespace Evvelio.Net.Mail.Imap
{
    [Flags]
    public enum MailboxFlags
    {
        None = 0,
        NoInferiors = 1,
        NoSelect = 2,
        Marked = 4,
        Unmarked = 8
    }

    /// <summary>
    /// A mailbox from LIST, with its sub-mailboxes. FullName is the decoded full path.
    /// </summary>
    public class Mailbox
    {
        public Mailbox()
        {
            Children = new Dictionary<string, Mailbox>();
        }

        public string FullName { get; set; }

        public char Delimiter { get; set; }

        public MailboxFlags Flags { get; set; }

        public Dictionary<string, Mailbox> Children { get; private set; }

        /// <summary>
        /// The last level of the name
        /// </summary>
        public override string ToString()
        {
            return FullName.Substring(FullName.LastIndexOf(Delimiter) + 1);
        }
    }
}
