/*
 * Turns single lines of an FTP directory listing into Entry objects. FromWindowsLine tries a
 * DOS-style pattern and then two Windows LIST patterns, FromMLSXLine reads MLSD/MLST fact lists,
 * and FromUnixLine reads ls-style lines and infers a missing year. Each parser returns null both
 * for a line it cannot match and for the "." and ".." entries, so callers can simply skip nulls.
 * Every parsed entry gets its Path from MakePath, which joins the parent path and the name.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace Evvelio.Net.Storage.Ftp
{
    class FtpEntry : Entry
    {
        // pattern for MLSD/MLST listing entry
        // sample line:
        // modify=20120705083153;perm=flcdmpe;size=4096;type=dir;unique=fe01U34366; folder
        // sample (HERMES FTP server):
        // type=dir;modify=20150103154848;UNIX.mode=0775;UNIX.owner=owner;UNIX.group=wheel; 3rd
        // size=4096;type=file;modify=20160305233615;UNIX.mode=0664;UNIX.uid=owner;UNIX.gid=group; report.pdf

        private const string MLSD_ENTRY_PATTERN = @"(?:(?:modify=(?<date>\d{14});)|(?:size=(?<size>\d+);)|(?:type=(?<type>dir|file);)|(?:[^=]+=[^;]+;))*(?: (?<name>[^\r\n]+))";

        // UNIX-style pattern. matches lines sent by LIST method for *nix systems
        /*  drwxr-xr-x  3 owner group 4096  2012 Jul  5 08:53 folder  */
        private const string UNIX_ENTRY_PATTERN =
            @"(?:(?<dir>d)|(?<file>-))(?<perm>[rwx-]{9})\s+(?<links>\d+)\s+(?<owner>[^\s]+)\s"
            + @"+(?<group>[^\s]+)\s+(?<size>\d+)\s+(?<month>[^\s]+)\s+(?<day>\d+)\s+(?:(?<time>(?<hour>\d{1,2}):"
            + @"(?<minutes>\d{1,2}))|(?<year>\d{4}))\s(?<name>.+)";

        // parsing LIST method in Windows-types ftp servers
        // "[d-][rwx-][rwx-][rwx-]   4 name name  12345 Mar 18 09:05 name"
        // groups: dir - "d" or "-"
        //         permission - permissions string
        //         size - unsigned int - content length
        //         timestamp - string
        //         name - file or directory name
        private const string WINDOWS_PATTERN1 = @"(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+" +
                                                @"\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+" +
                                                @"(?<name>.+)";

        // Microsoft FTP server listing
        // "[d-][rwx-][rwx-][rwx-]  CT-FLAGS  12345 12345  Mar 18 09:05 name"
        private const string WINDOWS_PATTERN2 = @"(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})(\s+)(?<size>" +
                                                @"(\d+))(\s+)(?<ctbit>(\w+\s\w+))(\s+)(?<size2>(\d+))\s+(?<timestamp>" +
                                                @"\w+\s+\d+\s+\d{2}:\d{2})\s+(?<name>.+)";

        // Microsoft FTP server LIST format under "MS FTP Service"
        // example: 08-05-15  08:25AM                56432 file dev.c
        //          11-27-13  08:53AM       <DIR>          dir directory.new
        // <DIR> or size on numbers
        // MM-DD-YY  hh:mmAM/PM \w+\s   <DIR> size  dir/file/else
        //       we wont use this for directory changing purpose, because of <DIR> mark dir and size and Dots "." name
        //           also server can send OTHER dots name: "[dir]" 
        private const string WINDOWS_DOS_PATTERN = @"(?<timestamp>\d{2}-\d{2}-\d{2}\s+\d{2}:\d{2}[Aa|Pp][mM])" +
                                                   @"\s+(?<dir><\w+>){0,1}(?<size>\d+){0,1}\s+(?<name>.+)";

        /// <summary>
        /// Name
        /// </summary>
        public string Name { get; private set; }
        /// <summary>
        /// Permissions, HardLinks, Owner and Group are filled only by FromUnixLine; the other
        /// parsers leave them null or zero.
        /// </summary>
        public string Permissions { get; private set; }
        public int HardLinks { get; private set; }
        public string Owner { get; private set; }
        public string Group { get; private set; }

        /// <summary>
        /// Non-root entry with no fields set; the parsers fill it from regex groups.
        /// </summary>
        FtpEntry() : base(false) { }

        FtpEntry(bool isRoot) : base(isRoot) { }

        /// <summary>
        /// Builds a known entry directly; e.g. name "a.txt" under "/docs" gets Path "/docs/a.txt".
        /// </summary>
        public FtpEntry(string name, string parentPath, bool isFolder)
            : base(false)
        {
            Name = name;
            Path = MakePath(parentPath, name);
            IsFolder = isFolder;
        }

        public static FtpEntry MakeRoot(string path)
        {
            // A root entry uses the given path as both Path and Name and is always a folder.
            return new FtpEntry(true) { Path = path, IsFolder = true, Name = path };
        }

        public static FtpEntry FromWindowsLine(string line, string parentPath, bool mlsd)
        {
            bool parsingSucceed = true;
            // Patterns are tried in the order DOS, WINDOWS_PATTERN1, WINDOWS_PATTERN2, and the
            // first match supplies the groups read below.
            var regex = new Regex(WINDOWS_DOS_PATTERN, RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Match match = regex.Match(line);

            if (!match.Success)
            {
                parsingSucceed = false;

                regex = new Regex(WINDOWS_PATTERN1, RegexOptions.Compiled | RegexOptions.IgnoreCase);
                match = regex.Match(line);

                if (match.Success)
                {
                    parsingSucceed = true;
                }
                else
                {
                    parsingSucceed = false;
                    regex = new Regex(WINDOWS_PATTERN2, RegexOptions.Compiled | RegexOptions.IgnoreCase);
                    match = regex.Match(line);
                    if (match.Success)
                    {
                        parsingSucceed = true;
                    }
                }
            }

            if (parsingSucceed)
            {
                var entry = new FtpEntry();
                // Only the DOS shape "MM-dd-yy  hh:mmtt", with two spaces, parses. Any other
                // timestamp, such as the "Mar 18 09:05" form the other two patterns capture,
                // throws FormatException, which is swallowed and leaves Date unset.
                if (match.Groups["timestamp"].Success)
                {
                    try
                    {
                        /* parsing DATE value using dos regex pattern */
                        entry.Date = DateTime.ParseExact(match.Groups["timestamp"].Value, "MM-dd-yy  hh:mmtt",
                                                         CultureInfo.InvariantCulture);
                    }
                    catch (FormatException ex) { }

                }

                if (match.Groups["dir"].Success)
                {

                    // IsFolder is true only when the dir group is exactly "<DIR>".
                    entry.IsFolder = (match.Groups["dir"].Value == "<DIR>");
                }

                if (match.Groups["size"].Success)
                {
                    // A DOS folder line has no size group, so Size keeps its default; a digit run
                    // too long for long throws OverflowException.
                    entry.Size = long.Parse(match.Groups["size"].Value);

                }

                if (match.Groups["name"].Success)
                {
                    // Only the part after the last directory separator is kept, so "sub/file.txt"
                    // becomes "file.txt".
                    entry.Name = System.IO.Path.GetFileName(match.Groups["name"].Value);
                }

                entry.Path = MakePath(parentPath, entry.Name);

                // Dot entries return null, the same value as an unparsed line.
                if ((entry.Name == ".") || (entry.Name == ".."))
                {
                    entry = null;
                }

                return entry;
            }

            return null;
        }

        public static FtpEntry FromMLSXLine(string line, string parentPath, bool mlsd)
        {
            /* MLSD LINE example:
             * type=dir;size=4096;unique=fe01U347D;perm=flcdmpe;modify=20120705083153;UNIX.mode=0775;UNIX.uid=68127;
             * UNIX.gid=group; 3rd Year Project
             */

            bool parsingSucceed = true;
            // With mlsd false the pattern needs a leading space, as on MLST reply lines; if that
            // fails, the MLSD pattern without the space is tried.
            var regex = new Regex((mlsd ? MLSD_ENTRY_PATTERN : @" (?:(?:modify=(?<date>\d{14});)|(?:size=(?<size>\d+);)|(?:type=(?<type>dir|file);)|(?:[^=]+=[^;]+;))*(?: (?<name>[^\r\n]+))"), RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Match match = regex.Match(line);

            if (!match.Success)
            {
                parsingSucceed = false;

                regex = new Regex(MLSD_ENTRY_PATTERN, RegexOptions.Compiled | RegexOptions.IgnoreCase);
                match = regex.Match(line);
                if (match.Success)
                {
                    parsingSucceed = true;
                }
            }
            if (parsingSucceed)
            {
                var entry = new FtpEntry();
                // Facts may come in any order, and unknown facts such as perm or unique are
                // consumed by the pattern's catch-all branch; a folder keeps its reported size,
                // unlike in FromUnixLine.
                if (match.Groups["size"].Success)
                {
                    entry.Size = long.Parse(match.Groups["size"].Value);

                }

                if (match.Groups["type"].Success)
                {

                    entry.IsFolder = (match.Groups["type"].Value == "dir");

                }

                if (match.Groups["name"].Success)
                {
                    entry.Name = System.IO.Path.GetFileName(match.Groups["name"].Value);
                }

                if (match.Groups["date"].Success)
                {
                    // The 14 modify digits are read as year, month, day, hour, minute and second;
                    // an impossible value throws FormatException, which is not caught here.
                    entry.Date = DateTime.ParseExact(match.Groups["date"].Value, "yyyyMMddHHmmss",
                                                     CultureInfo.InvariantCulture);
                }

                entry.Path = MakePath(parentPath, entry.Name);

                if ((entry.Name == ".") || (entry.Name == ".."))
                {
                    entry = null;
                }

                return entry;
            }

            return null;
        }

        public static FtpEntry FromUnixLine(string line, string parentPath)
        {
            // Empty input and non-matching lines both give null.
            if (string.IsNullOrEmpty(line))
            {
                return null;
            }

            // Unlike the other parsers this match is case-sensitive, and the line must contain a
            // 'd' or '-' followed by nine permission characters.
            Match match = Regex.Match(line, UNIX_ENTRY_PATTERN, RegexOptions.Compiled);

            if (!match.Success)
            {
                return null;
            }

            var entry = new FtpEntry();

            entry.IsFolder = match.Groups["dir"].Success;
            entry.Permissions = match.Groups["perm"].Value;
            entry.Owner = match.Groups["owner"].Value;
            entry.Group = match.Groups["group"].Value;
            // Link counts above short.MaxValue throw OverflowException.
            entry.HardLinks = short.Parse(match.Groups["links"].Value);
            entry.Size = long.Parse(match.Groups["size"].Value);
            // Folders always get Size 0 regardless of the listed number.
            if (entry.IsFolder)
            {
                entry.Size = 0;
            }

            DateTime now = DateTime.Now;
            // ls shows a time instead of a year for recent entries. The year defaults to last year
            // and becomes this year only if the listed month, day, hour and minute fall before
            // now.
            string year = (now.Year - 1).ToString();

            if (match.Groups["year"].Value == "")
            {
                // Parsed with the current year only to compare its month, day, hour and minute
                // against now; e.g. in March, "Feb 1 10:00" gets this year while "Jul 5 08:53"
                // gets last year.
                var tmp = ParseDateTime(match.Groups["year"].Value, match.Groups["month"].Value,
                                        match.Groups["day"].Value, match.Groups["hour"].Value,
                                        match.Groups["minutes"].Value);

                if (now.Month > tmp.Month) year = now.Year.ToString();
                else if (now.Month == tmp.Month)
                {
                    if (now.Day > tmp.Day) year = now.Year.ToString();
                    else if (now.Day == tmp.Day)
                    {
                        // A listed time equal to the current hour and minute is not counted as
                        // earlier, so it keeps last year.
                        if (now.Hour > tmp.Hour) year = now.Year.ToString();
                        else if (now.Hour == tmp.Hour && now.Minute > tmp.Minute) year = now.Year.ToString(); 
                    }
                }
            }
            else year = match.Groups["year"].Value;

            var date = ParseDateTime(year, match.Groups["month"].Value,
                                     match.Groups["day"].Value, match.Groups["hour"].Value,
                                     match.Groups["minutes"].Value);
            entry.Date = date;
            // The name is the rest of the line after the date, spaces included.
            entry.Name = match.Groups["name"].Value;
            entry.Path = MakePath(parentPath, entry.Name);

            if ((entry.Name == ".") || (entry.Name == ".."))
            {
                entry = null;
            }
            
            return entry;
        }

        /// <summary>
        /// Builds text such as "2012 Jul 5 08:53" with format "yyyy MMM d HH:mm", dropping the time
        /// part when no hour is given. An empty year becomes the current year, and month names must
        /// be the invariant English abbreviations.
        /// </summary>
        static DateTime ParseDateTime(string year, string month, string day, string hour, string minutes)
        {
            var sbToParse = new StringBuilder();
            sbToParse.AppendFormat("{0} {1} {2}", string.IsNullOrEmpty(year) ? DateTime.Now.Year.ToString() : year,
                                   month, day);
            var sbFormat = new StringBuilder("yyyy MMM d");

            if (!string.IsNullOrEmpty(hour))
            {
                sbToParse.AppendFormat(" {0}:{1}", hour, minutes);
                sbFormat.Append(" HH:mm");
            }

            return DateTime.ParseExact(sbToParse.ToString(), sbFormat.ToString(), CultureInfo.InvariantCulture);
        }

        public static string MakePath(string basePath, string childName)
        {
            // Only a parent of exactly "/" skips the separator: "/" + "a" gives "/a", "/docs" +
            // "a" gives "/docs/a", and "/docs/" + "a" gives "/docs//a".
            return string.Format("{0}{1}{2}", basePath, (basePath != "/" ? "/" : ""), childName);
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
