/*
 * Feeds the FTP listing parsers single lines in Unix, Windows and MLSD form and checks the path,
 * folder flag, size and date of each parsed FtpEntry. The last test checks which lines FtpResponse
 * reports as entry lines of a multi-line status reply.
 */
using System;
using Evvelio.Net.Storage.Ftp;
using Xunit;

namespace CSTests.P002_EvvelioNetStorage
{
    /// <summary>The FTP listing parsers: one line of each server kind, and a multi-line reply.</summary>
    public class ListingTests
    {
        [Fact]
        public void A_unix_line_keeps_the_time_of_day()
        {
            // A Unix line with a time but no year keeps that time of day; a name with spaces stays
            // whole and is joined to the parent "/".
            FtpEntry e = FtpEntry.FromUnixLine("drwxr-xr-x  3 owner group 4096 Jul  5 08:53 my folder", "/");
            Assert.Equal("/my folder", e.Path);
            Assert.True(e.IsFolder);
            Assert.Equal(new TimeSpan(8, 53, 0), e.Date.Value.TimeOfDay);

            // With a year in place of the time, the date has no time of day.
            e = FtpEntry.FromUnixLine("-rw-r--r--  1 owner group 12 Jul  5  2012 a.txt", "/x");
            Assert.Equal(new DateTime(2012, 7, 5), e.Date);
            Assert.Equal(12, e.Size);
        }

        [Fact]
        public void A_windows_and_an_mlsd_line()
        {
            FtpEntry e = FtpEntry.FromWindowsLine("11-27-13  08:53AM       <DIR>          Letters", "/", false);
            Assert.Equal("/Letters", e.Path);
            Assert.True(e.IsFolder);
            Assert.Equal(new DateTime(2013, 11, 27, 8, 53, 0), e.Date);

            e = FtpEntry.FromMLSXLine("type=file;size=12;modify=20120705083153; letter.pdf", "/x", true);
            Assert.Equal("/x/letter.pdf", e.Path);
            Assert.False(e.IsFolder);
            Assert.Equal(12, e.Size);
            Assert.Equal(new DateTime(2012, 7, 5, 8, 31, 53), e.Date);
        }

        [Fact]
        public void A_status_reply_gives_every_entry_line()
        {
            var r = new FtpResponse();
            foreach (string line in new[] { "213-Status of \"/\":", " a", " b", " c", "213 End of status." })
                r.ParseLine(line);
            // Only the lines between the first and last reply lines count as entries, each keeping
            // its leading space.
            Assert.Equal(new[] { " a", " b", " c" }, r.GetEntryLines());
        }
    }
}
