/*
 * A node in a tree of remote files and folders, holding its metadata and a child list that stays
 * null until contents are loaded. AddChild keeps the children with folders first, then in
 * case-insensitive path order. It skips a child whose path matches an existing one exactly and
 * sets Parent on each child it adds. SetContents creates the list when needed and merges the given
 * entries through AddChild.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Evvelio.Net.Storage
{
    public class Entry
    {
        /// <summary>
        /// A null list means not loaded or a file; an empty list means loaded with no entries.
        /// </summary>
        protected List<Entry> children;

        internal Entry(bool isRoot)
        {
          IsRoot = isRoot;  
        }

        internal Entry() : this(false) { }

        public Entry Parent { get; private set; }

        /// <summary>
        /// List of child entries. If the entry is a file, null will be returned.
        /// </summary>
        public IEnumerable<Entry> Children 
        { 
            get
            { 
                return children;
            } 
        }

        public bool IsRoot { get; private set; }

        public bool IsFolder { get; protected set; }

        public long Size { get; protected set; }

        public DateTime? Date { get; protected set; }

        public virtual string Path { get; protected set; }

        public bool Loaded
        {
            get { return children != null; }
        }

        internal void RemoveChild(Entry entry)
        {
            if (entry == null)
                throw new ArgumentNullException("entry is null.");

            // Requires a loaded entry, because children is null until then.
            children.Remove(entry);
        }

        internal void RemoveAll()
        {
            children.Clear();
        }

        internal void AddChild(Entry entry)
        {
            if (entry == null)
                throw new ArgumentNullException("entry is null.");

            int insertIndex = 0;

            //folders first
            for (int i = 0; i < children.Count; i++, insertIndex++)
            {
                if (entry.IsFolder && !children[i].IsFolder)
                    break;
                else if (!entry.IsFolder && children[i].IsFolder)
                    continue;

                // Equality is case-sensitive while ordering ignores case, so "/A" and "/a" are
                // both kept.
                if (String.Compare(children[i].Path, entry.Path) == 0)
                    return; //already exists

                if (String.Compare(children[i].Path, entry.Path, true) > 0)
                    break;
            }

            entry.Parent = this;

            // When the loop runs to the end, insertIndex equals Count and the entry is appended.
            if (insertIndex > children.Count - 1)
                children.Add(entry);
            else
                children.Insert(insertIndex, entry);
        }

        internal void SetContents(IEnumerable<Entry> contents)
        {
            if (children == null)
                children = new List<Entry>();

            foreach (Entry entry in contents)
            {
                AddChild(entry);
            }
        }

        public override string ToString()
        {
            if (IsRoot)
                return Path;

            // A root shows its full path; every other entry shows only its last path segment.
            return System.IO.Path.GetFileName(Path);
        }
    }
}
