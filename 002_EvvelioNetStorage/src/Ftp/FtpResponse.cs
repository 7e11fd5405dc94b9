/*
 * Builds up one FTP server reply from its text lines, keeping the three-digit reply code and the
 * message lines. ParseLine is called for each received line and returns true when the closing line
 * arrives. The first line sets the code, and a later line ends the reply only if it starts with
 * the same code followed by a space. Type maps the code's first digit to a category, with a
 * separate value for a timeout set through TimedOut. GetEntryLines returns the lines between the
 * first and the last, as used for listing replies.
 */
using System;
using System.Collections.Generic;

namespace Evvelio.Net.Storage.Ftp
{
    internal class FtpResponse
    {
        /// <summary>
        /// Kept apart from -1, which means no line parsed yet, and from real three-digit codes.
        /// </summary>
        public const int TIMEOUT_ID = -3;

        public int Id { get; private set; }

        public enum FtpResponseType
        {
            Info = 0,
            CompletedOK = 1,
            CompletedPartial = 2,
            RejectTemp = 3,
            Reject = 4,
            Timeout = 5,
            Unknown = 6
        }

        public FtpResponseType Type
        {
            get
            {
                // Example: 150 gives Info, 226 CompletedOK, 331 CompletedPartial and 550 Reject.
                // The -1 before parsing, and any code outside 100 to 599, gives Unknown.
                if (Id == TIMEOUT_ID)
                    return FtpResponseType.Timeout;
                else if (Id >= 100 && Id < 200)
                    return FtpResponseType.Info;
                else if (Id >= 200 && Id < 300)
                    return FtpResponseType.CompletedOK;
                else if (Id >= 300 && Id < 400)
                    return FtpResponseType.CompletedPartial;
                else if (Id >= 400 && Id < 500)
                    return FtpResponseType.RejectTemp;
                else if (Id >= 500 && Id < 600)
                    return FtpResponseType.Reject;

                return FtpResponseType.Unknown;
            }
        }

        public FtpResponse()
        {
            Id = -1;
            Lines = new List<string>();
        }

        public static bool IsCompletedOK(FtpResponse response)
        {
            return response != null && response.Type == FtpResponseType.CompletedOK;
        }

        /// <summary>
        /// Unlike IsCompletedOK, 3xx replies also count, so a reply asking for more input passes.
        /// </summary>
        public static bool IsCompleted(FtpResponse response)
        {
            return response != null && (response.Type == FtpResponseType.CompletedOK || response.Type == FtpResponseType.CompletedPartial);
        }

        public List<string> Lines { get; private set; }

        public bool MultiLine
        {
            get
            {
                return Lines.Count > 1;
            }
        }

        public List<string> GetEntryLines()
        {
            try
            {
                List<string> entries = new List<string>();

                // <ID>-<dir> <enties>
                if (Lines.Count < 2)
                    return null;

                // Example: lines [header, a, b, footer] give [a, b]; exactly two lines give an
                // empty list.
                if (Lines.Count == 3)
                {
                    entries.Add(Lines[1]); //single result contained in the second line
                }
                else
                {
                    // Otherwise every line between the first and the last is an entry.
                    for (int i = 1; i < Lines.Count-1; i++)
                        entries.Add(Lines[i]);
                }

                return entries;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Add this line to the FtpResponse
        /// </summary>
        public bool ParseLine(string line)
        {
            bool lastLine = false;
            // An Id of -1 marks the first line of a reply.
            if (Id == -1)
            {
                // A line shorter than four characters, or without a numeric prefix, throws here
                // and the exception reaches the caller.
                Id = ExtractID(line, out lastLine);
                
                // The code is removed, but the separator stays at the start of the stored text.
                // Embedded newlines split the text into extra lines.
                Lines.AddRange(line.Substring(3).Split('\n'));
            }
            else
            {
                lastLine = false;
                try
                {
                    // On later lines a parse failure is ignored and the line counts as plain text.
                    // Example: in a reply begun with 226, "226-more" continues it, "226 done" ends
                    // it, and "150 x" does not end it.
                    int id = ExtractID(line, out lastLine);
                    lastLine = (lastLine && id == Id);
 
                }
                catch (Exception)
                {
                }

                // Continuation lines are stored whole, code included; only the closing line loses
                // its code.
                if (!lastLine)
                    Lines.AddRange(line.Split('\n'));
                else
                    Lines.AddRange(line.Substring(3).Split('\n'));
            }

            return lastLine;
        }

        private int ExtractID(string line, out bool lastLine)
        {
            lastLine = false;
            int id = int.Parse(line.Substring(0, 3));
            // A space in the fourth position marks the last line; a hyphen there leaves a
            // multi-line reply open.
            if (line[3] == ' ')
                lastLine = true;

            return id;
        }

        /// <summary>
        /// Check if the given string is contained in any of the returned lines
        /// </summary>
        /// <returns>The line which contains the given string. If no line was found, null is returned</returns>
        public string Contains(string str)
        {
            for (int i = 0; i < Lines.Count; i++)
            {
                // Upper-cases the stored lines in place while searching, so lines up to the match
                // stay upper-cased after the call.
                Lines[i] = Lines[i].ToUpper();
                if (Lines[i].Contains(str.ToUpper()))
                    return Lines[i];
            }

            return null;
        }

        public void TimedOut()
        {
            // Type then reports Timeout, whatever lines were parsed.
            Id = TIMEOUT_ID;
        }

        public override string ToString()
        {
            return string.Format("ID: {0} Msg: {1}", Id, Lines.Count > 0 ? Lines[0] : "");
        }
    }
}
