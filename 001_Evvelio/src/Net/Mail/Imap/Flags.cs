using System;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// Message flags; Forwarded is the $Forwarded keyword, Recent is set by the server only.
    /// </summary>
    [Flags]
    public enum Flags
    {
        None = 0,
        Answered = 1,
        Deleted = 2,
        Flagged = 4,
        Seen = 8,
        Draft = 16,
        Recent = 32,
        Forwarded = 64
    }

    public enum ConnectionState
    {
        Disconnected,
        Connected
    }

    /// <summary>
    /// What SELECT or EXAMINE tells about a mailbox. Unseen is the number of unseen messages.
    /// </summary>
    public class MailboxSelectionInfo
    {
        public int MessageCount { get; set; }

        public int Unseen { get; set; }
    }

    public class ImapException : Exception
    {
        public ImapException(string message)
            : base(message)
        {
        }

        public ImapException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
