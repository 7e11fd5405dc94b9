/*
 * Reads an IMAP FETCH reply and copies the message body into the stream given to the constructor.
 * A response that is not Ok goes to the base parser. An Ok response is scanned item by item until
 * a BODY[ item is found. A quoted body is written at once. A literal body only sets BytesNeeded,
 * and GetStream returns the same stream.
 */
using System;
using System.IO;

namespace Evvelio.Net.Mail.Imap
{
    internal class MessageRetriever : ResponseParser
    {
        private Stream file;
        /// <summary>
        /// Stays true until a literal length is read. While it is true, each Ok response must be a
        /// FETCH whose item list opens here.
        /// </summary>
        private bool firstResponse;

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

        internal override bool ParseResponse(Response response)
        {
            if (response.Status != Response.ResponseStatus.Ok)
            {
                return base.ParseResponse(response);
            }

            if (this.firstResponse)
            {
                if (!Evvelio.Util.Tools.Compare(response.Id, "FETCH"))
                {
                    return false;
                }
                response.SkipSpaces();
                response.AssertStartOfList();
            }

            while (!response.EOS)
            {
                String item = response.ReadItem();

                if (Evvelio.Util.Tools.Compare(item, "UID"))
                {
                    response.ReadNumber();
                }
                else if (Evvelio.Util.Tools.Compare(item, "FLAGS"))
                {
                    response.ReadFlagList();
                }
                else if (item.StartsWith("BODY[", StringComparison.OrdinalIgnoreCase))
                {
                    response.SkipSpaces();
                    if (response.PeekChar() == '{')
                    {
                        response.ReadChar(); // skip '{'
                        // For example, a BODY[ item followed by {342} sets BytesNeeded to 342. It
                        // also clears firstResponse, so later responses skip the FETCH check.
                        this.BytesNeeded = response.ReadNumber();
                        response.ReadChar(); // skip '}'
                        this.firstResponse = false;
                    }
                    else if (response.PeekChar() == '"')
                    {
                        String literal = response.ReadListValue();
                        Byte[] bytes = System.Text.Encoding.ASCII.GetBytes(literal);
                        // The quoted body is written as ASCII bytes and flushed straight away.
                        this.file.Write(bytes, 0, bytes.Length);
                        this.file.Flush();
                    }
                    // Returns after the first BODY[ item, so any items after it are left unread.
                    return true;
                }
            }
            return true;
        }
    }
}
