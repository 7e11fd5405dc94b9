/*
 * Keeps a list of message numbers sorted in ascending order and renders it in IMAP set form. Every
 * Add and AddRange sorts the whole list again, and ToString then folds consecutive runs into
 * ranges, so the ranges are only correct because of that sort.
 */
using System;
using System.Collections.Generic;
using System.Text;

using System.Collections;

namespace Evvelio.Net.Mail.Imap
{
    public class MessageSequence: List<int>
    {
        public MessageSequence() 
        {
        }

        public MessageSequence(IEnumerable<int> collection)
        {
            this.AddRange(collection);
        }

        public MessageSequence(string sequence)
            : this(Evvelio.Util.Tools.ToIntArray(sequence.Split(' ')))
        {
        }

        internal MessageSequence(MessageInfo message)
        {
            this.Add(message.SequenceNumber);
        }

        /// <summary>
        /// Adds each number through the base list and sorts once at the end, rather than once per
        /// message.
        /// </summary>
        internal MessageSequence(IEnumerable<MessageInfo> messages)
        {
            foreach (MessageInfo m in messages)
            {
                base.Add(m.SequenceNumber);
            }

            SortAscending();
        }

        public void AddRange(IEnumerable<int> collection)
        {
            base.AddRange(collection);
            SortAscending();
        }

        /// <summary>
        /// This hides List&lt;int&gt;.Add rather than overriding it, so a call made through a
        /// List&lt;int&gt; or interface reference skips the sort.
        /// </summary>
        public void Add(int item)
        {
            base.Add(item);
            SortAscending();
        }

        /// <summary>
        /// Yields, in this list's order, each number that is absent from the other sequence.
        /// Contains scans that other list once for every element.
        /// </summary>
        public IEnumerable<int> Difference(MessageSequence sequence)
        {
            foreach(int i in this)
            {
                if(!sequence.Contains(i))
                {
                    yield return i;
                }
            }
        }

        /// <summary>
        /// Sorts the message sequences in ascending order
        /// </summary>
        private void SortAscending()
        {
            this.Sort(delegate(int x, int y)
            {
                if (x == y)
                {
                    return 0;
                }
                else if (x < y)
                {
                    return -1;
                }

                return 1;
            }); 
        }

        public override string ToString()
        {
            if (this.Count < 1)
            {
                return String.Empty;
            }
            if (this.Count == 1)
            {
                return this[0].ToString();
            }

            StringBuilder sb = new StringBuilder(this.Count * 2);
            bool inRange = false;
            int i;
            for (i = 0; i < this.Count; i++)
            {
                // A run starts where the next number is one higher, and only the first and last
                // number of a run are appended. For 1,2,3,5 the output is "1:3,5", and for 1,2,4,5
                // it is "1:2,4:5".
                bool isRange = i < (this.Count - 1) && this[i + 1] == this[i] + 1;
                if (!isRange || !inRange)
                {
                    inRange = isRange;
                    sb.Append(this[i]);
                    if (i < (this.Count - 1))
                    {
                        sb.Append(inRange ? ":" : ",");
                    }
                }
            }

            return sb.ToString();
        }
    }
}
