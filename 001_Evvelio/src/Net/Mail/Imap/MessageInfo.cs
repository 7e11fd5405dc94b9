/*
 * Builds a message record from one IMAP FETCH response. The internal constructor reads the
 * parenthesized attribute list from a Response and fills the sequence number (or UID), body
 * structure, envelope, internal date, size and flags. It then walks the parsed body structure to
 * gather attachments. Every property is public and settable, and the public parameterless
 * constructor lets XmlSerializer rebuild an instance. ToString reports the envelope, or a
 * placeholder with the sequence number when there is none.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.IO;
using Evvelio.Util;
using System.Text.RegularExpressions;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// Response to fetch messages 
    /// </summary>
    public class MessageInfo
    {
        #region FKString

        private const string ANSWERED   = "answered";
        private const string DELETED    = "deleted";
        private const string FLAGGED    = "flagged";
        private const string SEEN       = "seen";
        private const string RECENT     = "recent";
        private const string DRAFT      = "draft";
        private const string FORWARDED  = "forwarded";

        private const string BODY         = "body";
        private const string ENVELOPE     = "envelope";
        private const string INTERNALDATE = "internaldate";
        private const string SIZE         = "rfc822.size";
        private const string FLAGS        = "flags";
        private const string UID          = "UID";

        private const string REGEX_DATETIME = @"(?<day_name>[a-z]{3}), (?<day_no>\d+) (?<month>[a-z]{3}) (?<year>\d{4}) (?<hour>\d{1,2}):(?<minute>\d{1,2}):(?<second>\d{1,2})(?> (?<offset>(?>\+|-)\d+))?(?> (?<timezone>(?:[A-Z]+)|(?>\([^)]+\))))?";

        #endregion

        /// <summary>
        /// Creates a new instance
        /// </summary>
        public MessageInfo()
        {
        }

        #region Ctor

        /// <summary>
        /// Parsing consumes the response from the opening '(' through the closing ')', so the
        /// Response must sit just before that list, with only spaces allowed in between.
        /// </summary>
        internal MessageInfo(Response response)
        {
            // Starts from the number that prefixed the response; a UID item later in the list
            // overwrites it.
            SequenceNumber = response.Number;

            response.SkipSpaces();
            response.AssertStartOfList();

            Regex rgxDate = new Regex(REGEX_DATETIME, RegexOptions.IgnoreCase);

            // Each pass reads an attribute name and lets the matching branch consume its value;
            // the loop stops at the closing ')' or when the input runs out.
            while ((!response.EOS) && (response.PeekChar() != ')'))
            {
                string item = response.ReadItem();
                response.SkipSpaces();

                // Names are matched case-insensitively through Tools.Compare, so "BODY" and "body"
                // take the same branch.
                if (Tools.Compare(item, BODY))
                {
                    Body = new BodyStructure(response);
                }
                else if (Tools.Compare(item, ENVELOPE))
                {
                    Envelope = new Envelope(response);
                }
                else if (Tools.Compare(item, INTERNALDATE))//Sun, 23 May 2010 06:34:56 -0100
                {
                    // The date is kept as the raw string the server sent, in the form shown on the
                    // branch above.
                    InternalDate = response.ReadValue();
                }
                else if (Tools.Compare(item, SIZE))
                {
                    Size = response.ReadNumber();
                }
                else if (Tools.Compare(item, FLAGS))
                {
                    IEnumerable<string> flags = response.ReadFlagList();

                    // Every flag is tested against every name rather than in an if/else chain, and
                    // matched bits are OR'ed onto the current Flags, so a list holding "seen" and
                    // "flagged" sets both; a flag matching no name adds nothing.
                    foreach (string flag in flags)
                    {
                        if (Tools.Compare(flag, ANSWERED))
                        {
                            Flags |= Flags.Answered;
                        }

                        if (Tools.Compare(flag, DELETED))
                        {
                            Flags |= Flags.Deleted;
                        }

                        if (Tools.Compare(flag, FLAGGED))
                        {
                            Flags |= Flags.Flagged;
                        }

                        if (Tools.Compare(flag, SEEN))
                        {
                            Flags |= Flags.Seen;
                        }

                        if (Tools.Compare(flag, DRAFT))
                        {
                            Flags |= Flags.Draft;
                        }

                        if (Tools.Compare(flag, RECENT))
                        {
                            Flags |= Flags.Recent;
                        }

                        if (Tools.Compare(flag, FORWARDED))
                        {
                            Flags |= Flags.Forwarded;
                        }
                    }
                }
                else if (Tools.Compare(item, UID))
                {
                    // The UID replaces the value taken from the response number, so SequenceNumber
                    // holds the UID whenever the server sends one.
                    SequenceNumber = response.ReadNumber();
                }
            }

            response.AssertEndOfList();

            // Runs only after the whole list is parsed, because it reads Body; with no BODY item
            // it returns at once and Attachements stays null.
            FilterAttachements(Body);
        }

        #endregion Ctor

        /// <summary>
        /// Email sequence number
        /// </summary>
        public Int32 SequenceNumber
        {
            get;set;
        }

        /// <summary>
        /// Email size
        /// </summary>
        public Int32 Size
        {
            get;set;
        }

        /// <summary>
        /// InternalDate
        /// </summary>
        public String InternalDate
        {
            get; set; 
        }

        public Envelope Envelope
        {
            get;set;
        }

        public BodyStructure Body
        {
            get;set;
        }

        public Flags Flags
        {
            get;set;
        }

        public AttachmentCollection Attachements
        {
            get;
            set;
        }

        /// <summary>
        /// Depth-first, parent before children: each part that reports itself as an attachment is
        /// appended, and the collection is created on the first hit, so a message with none leaves
        /// Attachements null.
        /// </summary>
        private void FilterAttachements(BodyStructure part)
        {
            if (part == null)
            {
                return;
            }

            MessageAttachment attachment;

            if (part.IsAttachement(out attachment))
            {
                if (Attachements == null)
                {
                    Attachements = new AttachmentCollection();
                }

                Attachements.Add(attachment);
            }

            if (part.Parts != null)
            {
                foreach (BodyStructure recursive in part.Parts)
                {
                    FilterAttachements(recursive);
                }
            }
        }


        /// <summary>
        /// Return the subject of the message
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // A message without an envelope, say sequence number 42, yields "ID:42 NO_ENVELOPE".
            if (Envelope == null)
            {
                return String.Format("ID:{0} NO_ENVELOPE", SequenceNumber);
            }
            return Envelope.ToString();
        }

        public void Serialize(Stream stream)
        {
            // Uses the public parameterless constructor and the public read/write state, which
            // includes Attachements, Envelope, Body and Flags.
            XmlSerializer ser = new XmlSerializer(typeof(MessageInfo));
            ser.Serialize(stream, this);
        }
    }
}
