using System;
using System.Collections.Generic;

namespace Evvelio.Net.Mail.Imap
{
    /// <summary>
    /// SEARCH criteria; this base matches all messages.
    /// </summary>
    public class SearchCriteria
    {
        public override string ToString()
        {
            return "ALL";
        }
    }

    /// <summary>
    /// One search key with its argument, e.g. HEADER, Message-ID "&lt;id&gt;"
    /// </summary>
    public class StringSearchCriteria : SearchCriteria
    {
        private string key;
        private string value;

        public StringSearchCriteria(string key, string value)
        {
            this.key = key;
            this.value = value;
        }

        public override string ToString()
        {
            return key + " " + value;
        }
    }

    /// <summary>
    /// Criteria that must all match
    /// </summary>
    public class SearchCriteriaCollection : SearchCriteria
    {
        private List<SearchCriteria> items = new List<SearchCriteria>();

        public void Add(SearchCriteria criteria)
        {
            items.Add(criteria);
        }

        public override string ToString()
        {
            return items.Count == 0 ? base.ToString() : String.Join(" ", items.ConvertAll(c => c.ToString()).ToArray());
        }
    }
}
