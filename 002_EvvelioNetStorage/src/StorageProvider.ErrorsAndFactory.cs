/*
 * Gathers provider-wide pieces: an Error enum of FTP reply and HTTP status conditions, argument
 * checks on Entry, and a factory that maps StorageProviderType to FtpClient or DropboxClient.
 * EnumProviders lists the concrete types by counting between the NONE and LAST sentinels. A new
 * provider must be declared before LAST to be listed, and it needs its own case in GetProvider to
 * be created.
 */
using System;
using System.Collections.Generic;
using Evvelio.Net.Storage.Ftp;
using Evvelio.Net.Storage.Dropbox;

namespace Evvelio.Net.Storage
{
    /// <summary>
    /// Each member has an explicit number, so reordering members keeps their values.
    /// </summary>
    public enum Error
    {
        // FTP Reply Codes
        NoError = 0,

        ToManyFiles = 1,
        BadTokenType = 2,
        DirectoryNotChanged = 3,
        AlreadyExists = 4,
        PathNotFound = 5,
        UserOverQuota = 6,
        InternalError = 7,
        ServiceShuttingDown = 8,
        OpenDataConnectionFailed = 9,
        TransferAborted = 10,
        InvalidUsernameOrPassword = 11,
        HostNotAvailable = 12,
        FileActionNotTaken = 13,
        ActionAborted = 14,
        NotEnoughSpace = 15,
        BadCommand = 16,
        NotLoggedIn = 17,
        FileUnavailable = 18,
        PageTypeUnknown = 19,
        FilenameNotAllowed = 20,

        // HTTP Status Codes
        BadRequest = 21,
        Unauthorized = 22,
        Forbidden = 23,
        NotFound = 24,
        MethodNotAllowed = 25,
        ProxyAuthenticationRequired = 26,
        RequestUriTooLong = 27,
        Timeout = 28,
    }

    internal class FileSystemUtils
    {
        /// <summary>
        /// Throws for null, then for any non-folder entry.
        /// </summary>
        public static void AssertEntryIsFolder(Entry entry)
        {
            if (entry == null)
                throw new ArgumentNullException("entry is null");
            if (!entry.IsFolder)
                throw new ArgumentException("entry is not a folder");
        }

        public static void AssertEntryIsFile(Entry entry)
        {
            if (entry == null)
                throw new ArgumentNullException("entry is null");
            if (entry.IsFolder)
                throw new ArgumentException("entry is a folder");
        }

        /// <summary>
        /// Only an entry that is both a folder and root is rejected; a file passes even if IsRoot
        /// is set.
        /// </summary>
        public static void AssertEntryIsNotRoot(Entry entry)
        {
            if (entry == null)
                throw new ArgumentNullException("entry is null");
            if (entry.IsFolder && entry.IsRoot)
                throw new ArgumentException("entry is root");
        }
    }

    /// <summary>
    /// Byte-backed with implicit values: NONE is 0, FTP 1, Dropbox 2 and LAST 3.
    /// </summary>
    public enum StorageProviderType : byte
    {
        NONE,
        FTP,
        Dropbox,
        LAST
    }


    public static class StorageProviderFactory
    {
        public static IStorageProvider GetProvider(StorageProviderType provider)
        {
            switch (provider)
            {
                case StorageProviderType.FTP: return new global::Evvelio.Net.Storage.Ftp.FtpClient();
                case StorageProviderType.Dropbox: return new global::Evvelio.Net.Storage.Dropbox.DropboxClient();
                // NONE, LAST and any cast value without a case end up here.
                default: throw new ArgumentException("Provider is not supported");
            }
        }

        public static IEnumerable<StorageProviderType> EnumProviders()
        {
            var result = new List<StorageProviderType>();
            // Starts at NONE + 1, which is FTP (1), and stops before LAST (3), so the list holds
            // FTP and Dropbox.
            for (var i = StorageProviderType.NONE + 1; i < StorageProviderType.LAST; i++)
                result.Add(i);

            return result;
        }
    }
}
