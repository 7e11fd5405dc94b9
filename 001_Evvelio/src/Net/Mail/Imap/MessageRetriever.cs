/*
 * Parses FETCH responses for one message and sends the body to a stream the caller supplies.
 * ParseResponse checks the first OK response for FETCH and its opening list, skips UID and FLAGS
 * items, and at the BODY[ item either records a literal's byte count in BytesNeeded or writes a
 * quoted body straight to the stream. GetStream hands back that same stream. The firstResponse
 * flag carries over between calls, so the FETCH check runs only until a literal header has been
 * read.
 */
using System;
using System.IO;

namespace Evvelio.Net.Mail.Imap
{
    internal class MessageRetriever : ResponseParser
    {
        private Stream file;
        private bool firstResponse;

        /// <summary>
        /// Starts with no pending literal bytes and literals excluded, and expects the FETCH header
        /// on the first response.
        /// </summary>
        private MessageRetriever()
        {
            this.BytesNeeded = 0;
            this.IncludeLiterals = false;
            this.firstResponse = true;
        }

        public MessageRetriever(Stream file)
            : this()
        {
            this.file = file;
        }

        internal override Stream GetStream()
        {
            return this.file;
        }

        /// <summary>
        /// Returns false only when the first response is not a FETCH, and non-OK statuses go to the
        /// base parser. Parsing stops at the first BODY[ item, so items after it in the same
        /// response are not read here.
        /// </summary>
        internal override bool ParseResponse(Response stream)
        {
            if (stream.Status != Response.ResponseStatus.Ok)
            {
                return base.ParseResponse(stream);
            }

            if (this.firstResponse)
            {
                if (!Evvelio.Util.Tools.Compare(stream.Id, "FETCH"))
                {
                    return false;
                }
                stream.SkipSpaces();
                stream.AssertStartOfList();
            }

            while (!stream.EOS)
            {
                String item = stream.ReadItem();

                if (Evvelio.Util.Tools.Compare(item, "UID"))
                {
                    stream.ReadNumber();
                }
                else if (Evvelio.Util.Tools.Compare(item, "FLAGS"))
                {
                    stream.ReadFlagList();
                }
                else if (item.StartsWith("BODY[", StringComparison.OrdinalIgnoreCase))
                {
                    stream.SkipSpaces();
                    if (stream.PeekChar() == '{')
                    {
                        stream.ReadChar(); // skip '{'
                        // For a header such as {2048}, BytesNeeded becomes 2048 and later calls
                        // skip the FETCH check.
                        this.BytesNeeded = stream.ReadNumber();
                        stream.ReadChar(); // skip '}'
                        this.firstResponse = false;
                    }
                    else if (stream.PeekChar() == '"')
                    {
                        String literal = stream.ReadListValue();
                        Byte[] bytes = System.Text.Encoding.ASCII.GetBytes(literal);
                        this.file.Write(bytes, 0, bytes.Length);
                        this.file.Flush();
                    }
                    return true;
                }
            }
            return true;
        }
    }
}
