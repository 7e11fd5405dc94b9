/*
 * Parses an IMAP BODY list into a tree of parts, calling itself on each nested part. The Response
 * constructor treats a list that opens with another list as multipart. Otherwise it reads the
 * fixed fields of a single part and descends into an enclosed message. In both cases it skips any
 * extension data up to the closing parenthesis. ReadParameters takes charset and name from the
 * parameter list, and IsAttachement turns a part into a MessageAttachment.
 */
using System;
using System.Collections.Generic;
using Evvelio.Util;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// The BODY of a message: one part, or a multipart with its Parts. A message/rfc822 part
    /// holds the body of the enclosed message as its one Part.
    /// </summary>
    public class BodyStructure
    {
        public BodyStructure()
        {
        }

        internal BodyStructure(Response response)
        {
            response.AssertStartOfList();
            response.SkipSpaces();
            // A second ( right after the opening one means multipart: the parts come first and the
            // subtype last, so ((...)(...) "MIXED") gives multipart/mixed.
            if (response.PeekChar() == '(')
            {
                Parts = new List<BodyStructure>();
                while (response.PeekChar() == '(')
                {
                    Parts.Add(new BodyStructure(response));
                    response.SkipSpaces();
                }
                ContentType = "multipart/" + response.ReadValue().ToLowerInvariant();
            }
            else
            {
                // Single part: ("TEXT" "PLAIN" ("CHARSET" "utf-8") NIL NIL "7BIT" 1234 20) gives
                // text/plain, Charset utf-8, Encoding 7BIT and Size 1234; the 20 is the line
                // count, read below and dropped.
                ContentType = (response.ReadValue() + "/" + response.ReadValue()).ToLowerInvariant();
                ReadParameters(response);
                response.ReadValue(); // body id
                response.ReadValue(); // body description
                Encoding = response.ReadValue();
                Size = response.ReadNumber();
                // An enclosed message carries its envelope and its own body before the line count.
                // The envelope is parsed only to move the cursor past it.
                if (ContentType == "message/rfc822")
                {
                    new Envelope(response);
                    Parts = new List<BodyStructure>();
                    Parts.Add(new BodyStructure(response));
                    response.ReadNumber(); // lines
                }
                else if (ContentType.StartsWith("text/"))
                {
                    response.ReadNumber(); // lines
                }
            }

            // Whatever is left, such as disposition or language data, is skipped one value at a
            // time up to the closing parenthesis, so the caller's cursor lands just after this
            // part.
            response.SkipSpaces();
            while (!response.EOS && response.PeekChar() != ')')
            {
                response.SkipValue();
                response.SkipSpaces();
            }
            response.AssertEndOfList();
        }

        /// <summary>
        /// type/subtype in lower case
        /// </summary>
        public string ContentType { get; set; }

        public string Charset { get; set; }

        /// <summary>
        /// The decoded name parameter, if any
        /// </summary>
        public string Name { get; set; }

        public string Encoding { get; set; }

        public int Size { get; set; }

        /// <summary>
        /// Set for multipart and for message/rfc822 (one entry); null for other single parts.
        /// </summary>
        public List<BodyStructure> Parts { get; set; }

        private void ReadParameters(Response response)
        {
            response.SkipSpaces();
            // NIL in place of a parameter list is consumed and leaves Charset and Name null.
            if (response.PeekChar() != '(')
            {
                response.ReadValue();
                return;
            }
            response.AssertStartOfList();
            response.SkipSpaces();
            while (response.PeekChar() != ')' && !response.EOS)
            {
                string key = response.ReadValue();
                string value = response.ReadValue();
                // Parameters come as key/value pairs; keys other than charset and name are read
                // and dropped. The name value goes through Tools.DecodeText before it is stored.
                if (Tools.Compare(key, "charset"))
                {
                    Charset = value;
                }
                else if (Tools.Compare(key, "name"))
                {
                    Name = Tools.DecodeText(value);
                }
                response.SkipSpaces();
            }
            response.AssertEndOfList();
        }

        /// <summary>
        /// A part is an attachment when it has a name or is neither text nor multipart.
        /// </summary>
        internal bool IsAttachement(out MessageAttachment attachment)
        {
            attachment = null;
            // text/plain without a name parameter is not an attachment, text/plain with one is,
            // and image/png always is; multipart never is.
            if (ContentType.StartsWith("multipart/") || (Name == null && ContentType.StartsWith("text/")))
            {
                return false;
            }
            attachment = new MessageAttachment { Name = Name, ContentType = ContentType, Size = Size };
            return true;
        }
    }

    public class MessageAttachment
    {
        public string Name { get; set; }

        public string ContentType { get; set; }

        /// <summary>
        /// Size in bytes, as encoded
        /// </summary>
        public int Size { get; set; }
    }

    public class AttachmentCollection : List<MessageAttachment>
    {
    }
}
