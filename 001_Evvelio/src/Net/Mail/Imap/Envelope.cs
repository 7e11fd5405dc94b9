/*
 * Reads an IMAP ENVELOPE list from a Response into plain properties. Response is a cursor that
 * only moves forward, so the constructor must read the ten fields in the server's fixed order:
 * date, subject, from, sender, reply-to, to, cc, bcc, in-reply-to and message-id. Each address
 * field goes through ReadAddresses. BodyStructure calls the constructor to move past the envelope
 * of an enclosed message.
 */
using System;
using Evvelio.Util;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// The ENVELOPE of a message; Subject and display names are decoded (RFC 2047).
    /// </summary>
    public class Envelope
    {
        public Envelope()
        {
        }

        internal Envelope(Response response)
        {
            response.AssertStartOfList();
            // Date is kept as the server's text; NIL gives null, as it does for Subject, InReplyTo
            // and MessageID.
            Date = response.ReadValue();
            Subject = Tools.DecodeText(response.ReadValue());
            From = ReadAddresses(response);
            Sender = ReadAddresses(response);
            ReplyTo = ReadAddresses(response);
            To = ReadAddresses(response);
            CC = ReadAddresses(response);
            BCC = ReadAddresses(response);
            InReplyTo = response.ReadValue();
            MessageID = response.ReadValue();
            response.AssertEndOfList();
        }

        public string Date { get; set; }

        public string Subject { get; set; }

        public AddressCollection From { get; set; }

        public AddressCollection Sender { get; set; }

        public AddressCollection ReplyTo { get; set; }

        public AddressCollection To { get; set; }

        public AddressCollection CC { get; set; }

        public AddressCollection BCC { get; set; }

        public string InReplyTo { get; set; }

        public string MessageID { get; set; }

        /// <summary>
        /// NIL gives null. Group start and end markers are left out.
        /// </summary>
        private static AddressCollection ReadAddresses(Response response)
        {
            response.SkipSpaces();
            // NIL in place of a list: ReadValue consumes it, and the field stays null rather than
            // becoming an empty collection.
            if (response.PeekChar() != '(')
            {
                response.ReadValue();
                return null;
            }

            AddressCollection addresses = new AddressCollection();
            response.AssertStartOfList();
            response.SkipSpaces();
            while (response.PeekChar() == '(')
            {
                response.AssertStartOfList();
                Address address = new Address();
                address.DisplayName = Tools.DecodeText(response.ReadValue());
                // The second field of each address is read and dropped.
                response.ReadValue();
                address.MailboxName = response.ReadValue();
                address.Host = response.ReadValue();
                response.AssertEndOfList();
                // ("Ann" NIL "ann" "host") is kept with DisplayName Ann, while (NIL NIL "team"
                // NIL) has no host and is skipped. An empty list () gives an empty collection, not
                // null.
                if (address.Host != null)
                {
                    addresses.Add(address);
                }
                response.SkipSpaces();
            }
            response.AssertEndOfList();
            return addresses;
        }

        public override string ToString()
        {
            return Subject;
        }
    }
}
