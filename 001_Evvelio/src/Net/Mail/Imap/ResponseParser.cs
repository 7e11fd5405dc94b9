using System;
using System.IO;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// Takes the untagged responses of one command. With IncludeLiterals false, a response is
    /// handed over in parts: the part up to a literal, then (after the literal's bytes went to
    /// GetStream() when BytesNeeded was set) the part after it.
    /// </summary>
    internal class ResponseParser
    {
        private Func<Response, bool> handler;

        internal ResponseParser()
        {
            IncludeLiterals = true;
        }

        internal ResponseParser(Func<Response, bool> handler)
            : this()
        {
            this.handler = handler;
        }

        internal int BytesNeeded { get; set; }

        internal bool IncludeLiterals { get; set; }

        internal virtual Stream GetStream()
        {
            return null;
        }

        /// <summary>
        /// Returns whether the response was taken.
        /// </summary>
        internal virtual bool ParseResponse(Response response)
        {
            return handler != null && handler(response);
        }
    }
}
