/*
 * Defines the contract every storage back end implements. Connection, navigation, folder, entry,
 * transfer and sharing methods all return void, and the interface exposes progress, completion,
 * error and cancel events of the OnOperation delegate type. Alongside it, StorageProviderState
 * gives the provider's coarse state and Operation names each kind of request.
 */
namespace Evvelio.Net.Storage
{
    public delegate void OnOperation(object sender, OperationEventArgs args);

    /// <summary>
    /// Idle is the zero default value.
    /// </summary>
    public enum StorageProviderState
    {
        Idle,
        OperationPending,
        Connected
    }

    public interface IStorageProvider
    {
        event OnOperation OperationProgress;
        event OnOperation OperationComplete;
        event OnOperation OperationError;
        event OnOperation OperationCanceled;

        Entry CurrentFolder { get; }
        StorageProviderState State { get; }


        void Connect(IStorageProviderCredentials credentials);
        void Disconnect();

        void Refresh();
        void JumpToRoot();
        void JumpToParent();
        
        void ChangeFolder(Entry entry);
        void CreateFolder(string folderName);
        void DeleteEntry(Entry entry);
        void CopyEntry(Entry source, Entry destination);
        void RenameEntry(Entry entry, string newName);

        void MoveEntry(Entry source, Entry destination);

        void DownloadFile(Entry entry, string localPath);
        void UploadFile(string localPath);

        void ShareLink(Entry entry);
    }

    public enum Operation
    {
        None,
        Connect,
        CreateFolder,
        ChangeFolder,
        RefreshFolder,
        CopyEntry,
        DeleteEntry,
        MoveEntry,
        RenameEntry,
        Download,
        Upload,
        Share,
        /// <summary>
        /// Names an outcome rather than a request, yet sits among the operation kinds.
        /// </summary>
        CanceledByUser
    }
}
