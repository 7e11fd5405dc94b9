/*
 * Builds a storage entry from a decoded metadata hashtable, taking the folder flag, path, root,
 * byte size and modification date from fixed keys. For a folder whose metadata carries a
 * "contents" list, each element is turned into a child entry by the same constructor, so a nested
 * listing becomes a tree in one pass. Dates are matched by a regex, rebuilt as day-month-year text
 * and parsed with the invariant culture; any text that fails either step gives a null date.
 */
using System;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Text;
using System.Collections;
using System.Collections.Generic;

namespace Evvelio.Net.Storage.Dropbox
{
    [Serializable()]
    internal class DropboxEntry : Entry
    {
        /// <summary>
        /// Stored and handed to every child entry; ParseDate uses the invariant culture instead.
        /// </summary>
        private CultureInfo culture;
        
        /// <summary>
        /// Non-root form, used for every child built from a "contents" list.
        /// </summary>
        internal DropboxEntry( Hashtable metadata, CultureInfo culture) : this( metadata, culture, false)
        {
                     
        }

        internal DropboxEntry( Hashtable metadata, CultureInfo culture, bool isRoot) : base(isRoot)
        {
            this.culture = culture;

            if (metadata == null)
                throw new ArgumentNullException("metadata is null");

            // children stays null unless a contents list is present, so Loaded reports false for
            // files and for folders listed without contents.
            children = null;
            IsFolder = Convert.ToBoolean(metadata["is_dir"]);
            Path = metadata["path"] as string;
            Root = metadata["root"] as string;
            Size = Convert.ToInt64( metadata["bytes"] );
            Date = ParseDate(metadata["modified"] as string);

            if (IsFolder)
            {
                ArrayList content = metadata["contents"] as ArrayList;

                if (content != null)
                {
                    // Created before AddChild runs, because AddChild walks children and needs the
                    // list to exist.
                    children = new List<Entry>();

                    DropboxEntry entry;
                    foreach (object o in content)
                    {
                        // An element that is not a Hashtable becomes null here and makes the
                        // nested constructor throw ArgumentNullException.
                        entry = new DropboxEntry(o as Hashtable, this.culture);
                        AddChild(entry);
                    }
                }
            }
        }

        private DateTime? ParseDate(string modifiedDate)
        {
            DateTime? temp = null;
           
            if (modifiedDate == null)
                return null;

            // Expects a three-letter weekday, a comma, a one- or two-digit day, a three-letter
            // month, a four-digit year, hh:mm:ss, and a sign followed by four digits.
            Regex regex = new Regex("^(?:[a-zA-z]{3}), (?<day>\\d{1,2}) (?<month>[a-zA-z]{3}) (?<year>\\d{4}) (?<time>\\d{2}:\\d{2}:\\d{2}) (?<zone>(?:\\+|-)\\d{4})", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match match = regex.Match(modifiedDate);

            if (match.Success)
            {
                StringBuilder sbd = new StringBuilder();
                
                sbd.AppendFormat("{0}-{1}-{2} {3}", match.Groups["day"].Value, match.Groups["month"].Value, match.Groups["year"].Value, match.Groups["time"].Value);

                StringBuilder sbf = new StringBuilder("dd-MMM-yyyy HH:mm:ss");
                // An offset of "+0000" parses to 0, so neither the text nor the format gains a
                // zone part and the time is read without one.
                int zone = int.Parse(match.Groups["zone"].Value);
                if (zone != 0)
                {
                    sbd.AppendFormat(" {0}", zone);
                    sbf.Append(" z");
                }

                try
                {
                    // Text that fits the regex but not the format, such as an unknown month name,
                    // throws FormatException and gives null.
                    temp = DateTime.ParseExact(sbd.ToString(), sbf.ToString(), CultureInfo.InvariantCulture);
                }
                catch (FormatException)
                {
                    temp = null;
                }
            }

            return temp;
        }

        public string Root
        {
            get;
            protected set;
        }
    }
}
