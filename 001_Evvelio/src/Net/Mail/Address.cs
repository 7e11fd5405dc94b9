/*
 * Models an e-mail address and its text form, and a list of them. ToString joins mailbox and host
 * with @ when a host is set, and puts a quoted display name before the address in angle brackets.
 * The collection joins the entries with commas.
 */
using System;
using System.Collections.Generic;

namespace Evvelio.Net.Mail
{
    /// <summary>
    /// An e-mail address: mailbox@host, with an optional display name
    /// </summary>
    public class Address
    {
        public string DisplayName { get; set; }

        public string MailboxName { get; set; }

        public string Host { get; set; }

        public override string ToString()
        {
            string address = String.IsNullOrEmpty(Host) ? MailboxName : MailboxName + "@" + Host;
            // A display name of Ann gives "Ann" <ann@host>; without a name only ann@host is
            // returned.
            return String.IsNullOrEmpty(DisplayName) ? address : String.Format("\"{0}\" <{1}>", DisplayName, address);
        }
    }

    public class AddressCollection : List<Address>
    {
        public override string ToString()
        {
            return String.Join(", ", ConvertAll(a => a.ToString()).ToArray());
        }
    }
}
