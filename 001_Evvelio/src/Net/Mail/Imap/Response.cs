/*
 * Parses one IMAP response held as text, using a cursor pos that each read method moves forward.
 * The public constructor reads the head into Tag, Number, Id and Status and leaves pos at the
 * arguments; Continuation builds a headless response with pos at 0. Read methods skip leading
 * spaces and give '\0', an empty string or null once the text is used up, so callers loop on
 * PeekChar or EOS. Literals are expected in the form ImapClient.ReadResponse writes them: {count},
 * CRLF, then that many chars.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// One server response (a line with its literals, or the part of it that follows a literal),
    /// read from left to right; a literal in it counts chars.
    /// </summary>
    internal class Response
    {
        internal enum ResponseStatus
        {
            Ok,
            No,
            Bad,
            Bye,
            PreAuth,
            Continue
        }

        private string text;
        /// <summary>
        /// Index of the next unread char. It can pass text.Length after a quoted string with no
        /// closing quote, so EOS uses &gt;= and Rest clamps with Math.Min.
        /// </summary>
        private int pos;

        /// <summary>
        /// Reads the head: "+ ...", "* [number] ID ..." or "tag ID ...".
        /// </summary>
        internal Response(string text)
        {
            this.text = text;
            // A continuation request "+ ..." has no tag or id; pos 1 leaves the text after the +
            // for Rest.
            if (text.StartsWith("+"))
            {
                Status = ResponseStatus.Continue;
                pos = 1;
                return;
            }

            // "A0003 NO [..]" gives Tag A0003 and Id NO; for "* ..." the tag stays null.
            string first = ReadAtom();
            Id = ReadAtom();
            if (first != "*")
            {
                Tag = first;
            }
            else if (Id.Length > 0 && Char.IsDigit(Id[0]))
            {
                // An untagged reply starting with a number, such as * 12 EXISTS, gives Number 12
                // and then Id EXISTS.
                Number = Int32.Parse(Id);
                Id = ReadAtom();
            }

            // Any Id not listed, such as OK, EXISTS or FETCH, counts as Ok; the tagged A0003 NO
            // gives Status No.
            switch (Id.ToUpperInvariant())
            {
                case "NO": Status = ResponseStatus.No; break;
                case "BAD": Status = ResponseStatus.Bad; break;
                case "BYE": Status = ResponseStatus.Bye; break;
                case "PREAUTH": Status = ResponseStatus.PreAuth; break;
                default: Status = ResponseStatus.Ok; break;
            }
        }

        /// <summary>
        /// The rest of a response after a literal: no head, status Ok.
        /// </summary>
        internal static Response Continuation(string text)
        {
            // Status keeps its default, Ok, and Tag is null, so Execute hands it to the parser
            // instead of taking it as the tagged reply.
            return new Response { text = text };
        }

        private Response()
        {
        }

        internal string Tag { get; private set; }

        internal string Id { get; private set; }

        internal int Number { get; private set; }

        internal ResponseStatus Status { get; private set; }

        internal bool EOS
        {
            get { return pos >= text.Length; }
        }

        /// <summary>
        /// What is left unread, trimmed
        /// </summary>
        internal string Rest
        {
            get { return text.Substring(Math.Min(pos, text.Length)).Trim(); }
        }

        internal char PeekChar()
        {
            // '\0' at the end never equals '(', ')' or '"', which ends the callers' loops.
            return EOS ? '\0' : text[pos];
        }

        internal char ReadChar()
        {
            return EOS ? '\0' : text[pos++];
        }

        internal void SkipSpaces()
        {
            while (!EOS && text[pos] == ' ')
            {
                pos++;
            }
        }

        internal void AssertStartOfList()
        {
            SkipSpaces();
            if (ReadChar() != '(')
            {
                throw new ImapException("'(' expected in: " + text);
            }
        }

        internal void AssertEndOfList()
        {
            SkipSpaces();
            if (ReadChar() != ')')
            {
                throw new ImapException("')' expected in: " + text);
            }
        }

        private string ReadAtom()
        {
            SkipSpaces();
            int start = pos;
            // An atom stops at a space, a parenthesis, CR or LF, so \Seen) gives \Seen, and a ) at
            // pos gives an empty string.
            while (!EOS && " ()\r\n".IndexOf(text[pos]) < 0)
            {
                pos++;
            }
            return text.Substring(start, pos - start);
        }

        /// <summary>
        /// A fetch item name such as UID or BODY[HEADER.FIELDS (TO)]; a parenthesis alone is an item too.
        /// </summary>
        internal string ReadItem()
        {
            SkipSpaces();
            if (PeekChar() == '(' || PeekChar() == ')')
            {
                return ReadChar().ToString();
            }
            int start = pos;
            int depth = 0;
            // Brackets raise depth, so spaces and parentheses inside [...] do not end the item:
            // BODY[HEADER.FIELDS (TO)] comes out as one item.
            while (!EOS && (depth > 0 || " ()".IndexOf(text[pos]) < 0))
            {
                depth += text[pos] == '[' ? 1 : text[pos] == ']' ? -1 : 0;
                pos++;
            }
            return text.Substring(start, pos - start);
        }

        /// <summary>
        /// A quoted string, a literal or an atom; NIL gives null.
        /// </summary>
        internal string ReadValue()
        {
            SkipSpaces();
            if (PeekChar() == '"')
            {
                StringBuilder sb = new StringBuilder();
                pos++;
                while (!EOS && text[pos] != '"')
                {
                    // A backslash is skipped and the char after it is taken as it is, so \" and \\
                    // give " and \.
                    if (text[pos] == '\\')
                    {
                        pos++;
                    }
                    sb.Append(ReadChar());
                }
                // Steps over the closing quote.
                pos++;
                return sb.ToString();
            }
            if (PeekChar() == '{')
            {
                // Text {5}, CRLF, hello: close is the index of }, length is 5, and pos = close + 3
                // skips the } and the CRLF, giving hello.
                int close = text.IndexOf('}', pos);
                int length = Int32.Parse(text.Substring(pos + 1, close - pos - 1));
                pos = close + 3;
                string literal = text.Substring(pos, length);
                pos += length;
                return literal;
            }
            string atom = ReadAtom();
            // NIL in any case gives null; any other atom, such as a number, comes back as text.
            return atom.Equals("NIL", StringComparison.OrdinalIgnoreCase) ? null : atom;
        }

        internal string ReadListValue()
        {
            return ReadValue();
        }

        internal int ReadNumber()
        {
            SkipSpaces();
            int start = pos;
            while (!EOS && Char.IsDigit(text[pos]))
            {
                pos++;
            }
            // When no digit is there, Int32.Parse gets an empty string and throws a
            // FormatException.
            return Int32.Parse(text.Substring(start, pos - start));
        }

        /// <summary>
        /// A parenthesised list of flags, without their \ or $
        /// </summary>
        internal IEnumerable<string> ReadFlagList()
        {
            List<string> flags = new List<string>();
            AssertStartOfList();
            // ReadAtom returns an empty string at the closing ), which ends the loop.
            for (string flag = ReadAtom(); flag.Length > 0; flag = ReadAtom())
            {
                // (\HasNoChildren \Noselect) gives HasNoChildren and Noselect.
                flags.Add(flag.TrimStart('\\', '$'));
            }
            AssertEndOfList();
            return flags;
        }

        /// <summary>
        /// Skips one value: a list with all it holds, or a single value
        /// </summary>
        internal void SkipValue()
        {
            SkipSpaces();
            // A list is skipped by calling this method on each element, so nested lists of any
            // depth are passed over whole.
            if (PeekChar() != '(')
            {
                ReadValue();
                return;
            }
            AssertStartOfList();
            while (!EOS && PeekChar() != ')')
            {
                SkipValue();
                SkipSpaces();
            }
            AssertEndOfList();
        }
    }
}
