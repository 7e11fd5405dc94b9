/*
 * Checks the Tools helpers on their own, with no server. It covers decoding MIME encoded words in
 * headers, modified UTF-7 in both directions, quoted-printable and base64 encoding, and the sorted
 * range form of MessageSequence.
 */
using System;
using Evvelio.Net.Mail.Imap;
using Evvelio.Util;
using Xunit;

namespace CSTests.P001_Evvelio
{
    public class ToolsTests
    {
        [Fact]
        public void DecodesEncodedWordsInHeaders()
        {
            Assert.Equal("Grüße aus Köln", Tools.DecodeText("=?utf-8?q?Gr=C3=BC=C3=9Fe_aus?= =?ISO-8859-1?B?IEv2bG4=?="));
            // a malformed base64 word keeps its text, and the words beside it are still decoded
            Assert.Equal("Re: w6ké", Tools.DecodeText("Re: =?utf-8?B?w6k?= =?utf-8?B?w6k=?="));
        }

        [Fact]
        public void ConvertsModifiedUtf7BothWays()
        {
            // A literal "&" is written as "&-", and a run of non-ASCII text becomes a base64
            // section between "&" and "-".
            Assert.Equal("Entw&APw-rfe &- Co", Tools.ToModifiedUTF7("Entwürfe & Co", '/'));
            Assert.Equal("Entwürfe & Co", Tools.FromModifiedUTF7("Entw&APw-rfe &- Co", null));
            Assert.Equal("日本語", Tools.FromModifiedUTF7(Tools.ToModifiedUTF7("日本語", '.'), null));
        }

        [Fact]
        public void EncodesQuotedPrintableAndBase64()
        {
            Assert.Equal("a=3Db=09c", Tools.ToQuotedPrintableOrBase64("a=b\tc", "utf-8", Tools.ENCODE_TYPE.CODED_PRINTABLE));
            Assert.Equal("R3LDvMOfZQ==", Tools.ToQuotedPrintableOrBase64("Grüße", "utf-8", Tools.ENCODE_TYPE.BASE64));
            Assert.Equal("Grüße", Tools.FromBase64("utf-8", "R3LDvMOfZQ=="));
        }

        [Fact]
        public void QuotedPrintableEscapesTheBytesOfTheCharset()
        {
            Assert.Equal("Gr=C3=BC=C3=9Fe =E2=82=AC", Tools.ToQuotedPrintableOrBase64("Grüße €", "utf-8", Tools.ENCODE_TYPE.CODED_PRINTABLE));
        }

        [Fact]
        public void KeepsMessageSequencesSortedAsRanges()
        {
            MessageSequence sequence = new MessageSequence("5 3 1 2 8 9");
            // The sorted numbers 1,2,3,5,8,9 collapse into runs of consecutive values: 1:3, the
            // lone 5, and 8:9.
            Assert.Equal("1:3,5,8:9", sequence.ToString());
            // Difference keeps the members of the first sequence that are absent from the second,
            // here 5 and 9.
            Assert.Equal(new[] { 5, 9 }, sequence.Difference(new MessageSequence("1 2 3 8")));
        }
    }
}
