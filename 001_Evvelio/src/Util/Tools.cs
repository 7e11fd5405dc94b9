/*
 * Static helpers for the mail code: case-insensitive comparison, lenient integer parsing, decoding
 * of MIME encoded-words and base64 text, conversion between IMAP modified UTF-7 mailbox names and
 * .NET strings, quoted-printable or base64 encoding, and picking an IPv4 address. Charset names
 * are resolved through GetEncoding, or the same try/fallback written inline, so an unknown charset
 * falls back to Encoding.Default instead of throwing. No method keeps state between calls, and
 * several of the text methods return null or empty input unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Net;
using System.Net.Sockets;

namespace Evvelio.Util
{
    /// <summary>
    /// Assortment of utility functions
    /// </summary>
    public class Tools
    {
        /// <summary>
        /// Case-insensitive equality using String.Compare with ignoreCase; two nulls compare equal,
        /// while null against any string does not.
        /// </summary>
        public static Boolean Compare(String a, String b)
        {
            return String.Compare(a, b, true) == 0;
        }

        /// <summary>
        /// Returns false with res set to 0 for an empty string or non-numeric text; only
        /// FormatException is caught, so null or a value outside Int32, such as "3000000000",
        /// throws to the caller.
        /// </summary>
        public static Boolean ToInt(String str, out Int32 res)
        {
            res = 0;

            if (str=="")
            {
                return false;
            }

            try
            {
                res = Int32.Parse(str);
                return true;
            }
            catch(FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Same rules as ToInt for UInt32, so "-1" or anything above 4294967295 throws
        /// OverflowException rather than returning false.
        /// </summary>
        public static Boolean ToUInt(String str, out UInt32 res)
        {
            res = 0;

            if (str == "")
            {
                return false;
            }

            try
            {
                res = UInt32.Parse(str);
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Converts an array of strings into an array of integers.
        /// </summary>
        /// <param name="stringArray">The array of strings to convert.</param>
        /// <returns>An array of integers filled with the values from the first argument.</returns>
        /// <remarks>This method uses internally the Tools.ToInt method</remarks>
        public static Int32[] ToIntArray(String[] stringArray)
        {
            List<Int32> intArray = new List<Int32>(stringArray.Length);

            int i;

            // Entries ToInt rejects are dropped, so {"1", "x", "3"} yields {1, 3} and the output
            // may be shorter than the input.
            foreach (string s in stringArray)
            {
                if (Tools.ToInt(s,out i))
                {
                    intArray.Add(i);
                }
            }

            return intArray.ToArray();
        }

        public static String DecodeText(Byte[] encodedBytes, String transferEncoding, String charset)
        {
            // The transfer-encoding names are matched case-insensitively; a value outside the four
            // listed, such as 7BIT, sends the bytes through the UTF-7 decoder, and any of the four
            // yields an empty string.
            if (!Evvelio.Util.Tools.Compare(transferEncoding, "8BIT") && 
                !Evvelio.Util.Tools.Compare(transferEncoding, "BINARY") &&
                !Evvelio.Util.Tools.Compare(transferEncoding, "QUOTED-PRINTABLE") &&
                !Evvelio.Util.Tools.Compare(transferEncoding, "BASE64"))
            {
                System.Text.UTF7Encoding utf7 = new UTF7Encoding();
                return utf7.GetString(encodedBytes, 0, encodedBytes.Length);
            }
            return "";
        }

        /// <summary>
        /// Base64 text is decoded to bytes and then read with the named charset; malformed base64
        /// raises FormatException from Convert.FromBase64String.
        /// </summary>
        public static String FromBase64(String charset, String encodedText)
        {
            if (String.IsNullOrEmpty(encodedText))
            {
                return encodedText;
            }

            Encoding enc = GetEncoding(charset);
            byte[] byes = Convert.FromBase64String(encodedText);

            return enc.GetString(byes, 0, byes.Length);
        }

        /// <summary>
        /// Decodes e-mail subject
        /// </summary>
        /// <param name="encodedText">Encoded text</param>
        /// <returns>Decoded text</returns>
        public static String DecodeText(String encodedText)
        {
            if (String.IsNullOrEmpty(encodedText))
            {
                return encodedText;
            }
            Boolean foundEncodedText = false;

            // Matches one encoded-word =?charset?B|Q?text?=; the conditional tail swallows spaces
            // only when another encoded-word follows, so "=?UTF-8?Q?a?= =?UTF-8?Q?b?=" decodes to
            // "ab" while a space before plain text is kept.
            Regex rgx = new Regex(@"=\?(?<code_page>[^?]+)\?(?<encoding_type>[B|Q])\?(?<text>[^?]*)\?=(?(?= +=\?) +)", RegexOptions.IgnoreCase | RegexOptions.Multiline);
            String result = rgx.Replace(encodedText, delegate(Match m)
            {
                foundEncodedText = true;
                String text = m.Groups["text"].Value;
                // An empty text part removes the whole encoded-word from the output.
                if (String.IsNullOrEmpty(text))
                {
                    return text;
                }

                Encoding enc = GetEncoding(m.Groups["code_page"].Value);

                
                if (Evvelio.Util.Tools.Compare(m.Groups["encoding_type"].Value, "b"))
                {
                    byte[] bytes;
                    try
                    {
                        bytes = Convert.FromBase64String(m.Groups["text"].Value);
                    }
                    catch (FormatException)
                    {
                        // Malformed base64 keeps its text undecoded, as a malformed =XX escape
                        // does in the Q branch.
                        return text;
                    }
                    text = enc.GetString(bytes, 0, bytes.Length);
                }
                else if (Evvelio.Util.Tools.Compare(m.Groups["encoding_type"].Value, "q"))
                {
                    // In Q encoding an underscore stands for a space, so it is replaced before the
                    // =XX escapes are decoded.
                    text = text.Replace("_", " ");
                    List<Byte> bytes = new List<Byte>(text.Length);
                    Regex bytesRgx = new Regex(@"(\=([0-9A-F][0-9A-F]))",RegexOptions.IgnoreCase|RegexOptions.Multiline);
                    // Reassigning rgx does not disturb the outer Replace, which already holds its
                    // Regex instance; this pattern matches whole runs of escapes so multi-byte
                    // characters decode together, e.g. "=C3=A9" in UTF-8 becomes "é" rather than
                    // two separate bytes.
                    rgx = new Regex(@"(=[0-9A-F][0-9A-F])+", RegexOptions.IgnoreCase);
                    text = rgx.Replace(text, delegate(Match qpm)
                        {
                            bytes.Clear();
                            foreach (Match byteMatch in bytesRgx.Matches(qpm.Value))
                            {
                                bytes.Add(Convert.ToByte(Convert.ToInt32(byteMatch.Groups[2].Value, 16)));
                            }
                            byte[] byteText = bytes.ToArray();
                            return enc.GetString(byteText, 0, byteText.Length);
                    });
                }
                return text;
            });
            // When nothing matched the text is final; otherwise the result is decoded again, so
            // encoded-words produced by decoding are expanded too, and recursion ends on the first
            // pass that finds none.
            if (!foundEncodedText)
            {
                return result;
            }

            return DecodeText(result);
        }
       

        public static String FromModifiedUTF7(String encodedText, String charset)
        {
            if (String.IsNullOrEmpty(encodedText))
            {
                return encodedText;
            }

            // Rewrites the IMAP form into standard UTF-7 byte by byte and lets Encoding.UTF7 do
            // the base64 decoding; for example "&AOk-" becomes "+AOk-", which decodes to "é".
            List<Byte> utf7 = new List<Byte>(encodedText.Length);
            Boolean inShiftedRun = false;
            char last = '\0';

            for (int i = 0; i < encodedText.Length; i++)
            {
                switch (encodedText[i])
                {
                    case '&':
                        if (!inShiftedRun)
                        {
                            inShiftedRun = true;
                            utf7.Add((Byte)'+');
                        }
                        else
                        {
                            utf7.Add((Byte)'&');
                        }
                        break;
                    // A '-' right after the opening '&' is the escaped ampersand "&-", written out
                    // as "+&"; any other '-' is copied and ends the run.
                    case '-':
                        if ((inShiftedRun) && (last == '&'))
                        {
                            utf7.Add((Byte)'&');
                        }
                        else
                        {
                            utf7.Add((Byte)'-');
                        }
                        inShiftedRun = false;
                        break;
                    case ',':
                        // Inside a run, modified UTF-7 uses ',' where base64 uses '/', so it is
                        // mapped back; outside a run it is a literal comma.
                        utf7.Add(inShiftedRun ? (Byte)'/' : (Byte)',');
                        break;
                    default:
                        utf7.Add((Byte)encodedText[i]);
                        break;
                }
                last = encodedText[i];
            }
            return Encoding.Unicode.GetString(Encoding.Convert(Encoding.UTF7, Encoding.Unicode, utf7.ToArray()));
        }

        public enum ENCODE_TYPE
        {
            CODED_PRINTABLE,
            BASE64
        };
        /// <summary>
        /// Null or empty text comes back unchanged and an unknown code page falls back to
        /// Encoding.Default; quoted-printable output escapes byte by byte, and an encType outside
        /// the enum yields an empty string.
        /// </summary>
        public static String ToQuotedPrintableOrBase64(String text, String codePage, ENCODE_TYPE encType)
        {
            if (String.IsNullOrEmpty(text))
            {
                return text;
            }

            String hex;
            StringBuilder sb;
            int res;
            Encoding enc;
            try
            {
                enc = Encoding.GetEncoding(codePage);
            }
            catch (Exception)
            {
                enc = Encoding.Default;
            }

            switch (encType)
            {
                case ENCODE_TYPE.CODED_PRINTABLE:
                    sb = new StringBuilder();
                    byte[] bytes = enc.GetBytes(text);
                    for (int i = 0; i < bytes.Length; i++)
                    {
                        res = bytes[i];
                        // Control bytes, '=' (61) and anything above '~' are escaped. For
                        // example, '=' becomes "=3D" and a tab becomes "=09".
                        if (res < 32 || res == 61 || res > 126)
                        {
                            hex = res.ToString("X").ToUpper();
                            // res.ToString("X") gives one digit for bytes below 16, so it is
                            // padded; 9 becomes "09".
                            if (hex.Length == 1)
                            {
                                hex = "0" + hex;
                            }
                            sb.Append("=");
                            sb.Append(hex);
                        }
                        else
                        {
                            sb.Append((char)res);
                        }
                    }
                    return sb.ToString();
                case ENCODE_TYPE.BASE64:
                    return Convert.ToBase64String(enc.GetBytes(text));
                default:
                    return String.Empty;
            }
        }
        /// <summary>
        /// Encodes a mailbox name into IMAP modified UTF-7: printable ASCII is copied, '&amp;'
        /// becomes "&amp;-", and each run of other characters is written as '&amp;', modified
        /// base64 of their 16-bit values, and '-'. Invalid UTF-8 makes it return an empty string.
        /// </summary>
        public static String ToModifiedUTF7(String text, Char hierarchySeparator)
        {
            // Modified base64 alphabet, with ',' in place of '/' at index 63.
            string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+,=";
            int b = hierarchySeparator;
            List<Byte> buffer = new List<Byte>(3);
            // Pre-encodes the separator as a 16-bit value in three base64 characters: for '/'
            // (0x2F) the indexes are 0, 2 and 60, giving "AC8".
            buffer.Add((Byte)chars[0]);
            buffer.Add((Byte)chars[(b & 0xF0) >> 4]);
            buffer.Add((Byte)chars[(b & 0xF) << 2]);
            byte[] utf8Bytes = Encoding.UTF8.GetBytes(text);

            StringBuilder utf7 = new StringBuilder(utf8Bytes.Length / 2 * 7 + 6);
            int encode = 0;
            int qty = 0;
            bool inShiftedRun = false;
            int remaining = utf8Bytes.Length;
            int j = 0;
            int len = utf8Bytes.Length;
            while (j < len)
            {
                // Delimiter
                if (!inShiftedRun && (utf8Bytes[j] == hierarchySeparator))
                {
                    utf7.Append('&');
                    utf7.Append(Encoding.ASCII.GetString(buffer.ToArray()));
                    utf7.Append('-');
                    j++;
                    remaining--;
                }
                else
                {
                    // utf8 -> decoder
                    int U;
                    int bytes = 0;
                    // The lead byte gives the count of continuation bytes; 0x80 to 0xC1 cannot
                    // start a sequence, and any rejected byte makes the method return an empty
                    // string.
                    if (utf8Bytes[j] < 0x80)
                    {
                        U = utf8Bytes[j];
                        bytes = 0;
                    }
                    else if (utf8Bytes[j] < 0xC2) return "";
                    else if (utf8Bytes[j] < 0xE0)
                    {
                        U = utf8Bytes[j] & 0x1F;
                        bytes = 1;
                    }
                    else if (utf8Bytes[j] < 0xF0)
                    {
                        U = utf8Bytes[j] & 0x0F;
                        bytes = 2;
                    }
                    else if (utf8Bytes[j] < 0xF8)
                    {
                        U = utf8Bytes[j] & 0x07;
                        bytes = 3;
                    }
                    else if (utf8Bytes[j] < 0xFC)
                    {
                        U = utf8Bytes[j] & 0x03;
                        bytes = 4;
                    }
                    else if (utf8Bytes[j] < 0xFE)
                    {
                        U = utf8Bytes[j] & 0x01;
                        bytes = 5;
                    }
                    else return "";

                    if (bytes > remaining) return "";
                    
                    ++j;
                    --remaining;
                    for (int k = 0; k < bytes; ++k)
                    {
                        // Each continuation byte must have the form 10xxxxxx and adds its low six
                        // bits to U.
                        if ((utf8Bytes[j + k] & 0xC0) != 0x80) return "";

                        U = U << 6 | utf8Bytes[j + k] & 0x3F;
                    }

                    if (bytes > 1)
                    {
                        // Rejects overlong forms: with two continuation bytes U must reach 0x800
                        // (shift 11), with three 0x10000 (shift 16).
                        if (U >> (5 * bytes + 1) == 0)
                            return "";
                    }

                    j += bytes;
                    remaining -= bytes;
                    // end utf8->decoder

                    // Visualizable chars
                    if ((U < 0x20) || (U >= 0x7f))
                    {
                        if (!inShiftedRun)
                        {
                            utf7.Append('&');
                            inShiftedRun = true;
                            encode = 0;
                            qty = 10;
                        }
                        if ((U & ~0xFFFF) != 0)
                        {
                            // Values above 0xFFFF do not fit one 16-bit unit and are written as
                            // 0xFFFE.
                            U = 0xFFFE;
                        }

                        // Worked for 'é' (0xE9) at qty 10: 'A' (0xE9 >> 10), then 'O' (index 14)
                        // at qty 4; qty drops to -2, so encode keeps the low four bits as 36 and
                        // qty becomes 14 for the next value.
                        utf7.Append(chars[encode | (U >> qty)]);
                        qty -= 6;
                        while (qty >= 0)
                        {
                            utf7.Append(chars[(U >> qty) & 0x3F]);
                            qty -= 6;
                        }

                        encode = (U << (-qty)) & 0x3F;
                        qty += 16;
                    }
                    else
                    {
                        if (inShiftedRun)
                        {
                            // qty above 10 means bits are still held in encode, so they are
                            // flushed as one more character before '-'; for 'é' this writes 'k'
                            // and gives "&AOk-".
                            if (qty > 10)
                            {
                                utf7.Append(chars[encode]);
                            }
                            utf7.Append('-');
                            inShiftedRun = false;
                        }
                        utf7.Append((char)U);
                        if (U == '&')
                        {
                            utf7.Append('-');
                        }
                    }
                    
                }
                
            }

            // Closes a run left open at the end of the text, flushing pending bits the same way.
            if (inShiftedRun) 
            {
                if (qty > 10)
                {
                    utf7.Append(chars[encode]);
                }
                utf7.Append('-');
            }
            return utf7.ToString();
        }


        /// <summary>
        /// Looks up an encoding by name, returning Encoding.Default when the lookup throws for any
        /// reason, including an unknown or null name.
        /// </summary>
        private static Encoding GetEncoding(string codePage)
        {
            try
            {
                return Encoding.GetEncoding(codePage);
            }
            catch (Exception)
            {
                return Encoding.Default;
            }
        }

        /// <summary>
        /// Return the first IPv4 address without using is an IPv6 address
        /// </summary>
        /// <param name="addresses">List of IP Address to discriminate</param>
        /// <returns>First IPv4 address or null in no address</returns>
        public static IPAddress GetFirstIPv4Address(IPAddress[] addresses)
        {
            IPAddress address = null;

            // Returns the first address whose family is not IPv6, so any other family also
            // qualifies; an empty array gives null.
            foreach (IPAddress iaddress in addresses)
            {
                if (iaddress.AddressFamily != AddressFamily.InterNetworkV6)
                {
                    address = iaddress;
                    break;
                }
            }

            return address;
        }
    }
}
