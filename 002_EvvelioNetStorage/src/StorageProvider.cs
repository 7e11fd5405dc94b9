using System;
using System.Windows.Forms;
using System.IO;

namespace Evvelio.Net.Storage
{
    /// <summary>
    /// Base class for the storage providers. The public methods only check their arguments and
    /// State; subclasses do the work and report the outcome through the operation events.
    /// </summary>
    abstract class StorageProvider : IStorageProvider
    {
        private OnOperation _OperationProgressHandler;
        private OnOperation _OperationCompleteHandler;
        private OnOperation _OperationErrorHandler;
        private OnOperation _OperationCanceledHandler;

        protected Control control;
        protected Entry root;

        /// <summary>
        /// Gets the current folder in the file system.
        /// </summary>
        /// <value>
        /// The current folder.
        /// </value>
        public Entry CurrentFolder
        {
            get;
            protected set; 
        }

        /// <summary>
        /// Gets the state.
        /// </summary>
        /// <value>
        /// The state.
        /// </value>
        /// <inheritdoc />
        public StorageProviderState State { get; protected set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageProvider" /> class.
        /// </summary>
        public StorageProvider()
        {
            // A Control is created on the constructing thread, so BeginInvoke runs handlers on
            // that thread. The provider should therefore be built on the UI thread.
            control = new Control();
            // The handle binds the control to this thread; without it BeginInvoke fails.
            IntPtr handle = control.Handle;
            CurrentFolder = null;
            root = null;
            State = StorageProviderState.Idle;
        }

        /// <summary>
        /// Connects with the specified credentials.
        /// </summary>
        /// <param name="credentials">The credentials.</param>
        /// <inheritdoc />
        public virtual void Connect(IStorageProviderCredentials credentials)
        {
            if (credentials == null)
            {
                throw new ArgumentNullException("credentials is null");
            }

            // Connect is allowed only from Idle; subclasses call this base method before
            // connecting.
            if (State != Storage.StorageProviderState.Idle)
            {
                throw new InvalidOperationException("Already connected.");
            }
        }

        /// <summary>
        /// Disconnects from the session.
        /// </summary>
        /// <inheritdoc />
        public virtual void Disconnect()
        {
            CheckConnection();
        }

        /// <summary>
        /// Refreshes the current folder.
        /// </summary>
        /// <inheritdoc />
        public virtual void Refresh()
        {
            CheckConnection();
        }

        /// <summary>
        /// Changes the folder.
        /// </summary>
        /// <param name="entry">The entry.</param>
        /// <inheritdoc />
        public virtual void ChangeFolder(Entry entry)
        {
            FileSystemUtils.AssertEntryIsFolder(entry);
            CheckConnection();
        }

        /// <summary>
        /// Jumps to the root folder.
        /// </summary>
        public abstract void JumpToRoot();

        /// <summary>
        /// Jumps to the parent folder.
        /// </summary>
        public abstract void JumpToParent();

        /// <summary>
        /// Creates the folder.
        /// </summary>
        /// <param name="folderName">The name of the folder to create.</param>
        /// <inheritdoc />
        public virtual void CreateFolder(string folderName)
        {
            if (string.IsNullOrEmpty(folderName))
            {
                throw new ArgumentException("folderName is null or empty.");
            }
            CheckConnection();
        }

        /// <summary>
        /// Deletes the specified entry.
        /// </summary>
        /// <param name="entry">The entry.</param>
        /// <inheritdoc />
        public virtual void DeleteEntry(Entry entry)
        {
            FileSystemUtils.AssertEntryIsNotRoot(entry);
            CheckConnection();
        }

        /// <summary>
        /// Renames the specified entry.
        /// </summary>
        /// <param name="entry">The entry.</param>
        /// <param name="newName">The new name.</param>
        /// <inheritdoc />
        public virtual void RenameEntry(Entry entry, string newName)
        {
            FileSystemUtils.AssertEntryIsNotRoot(entry);
            if (string.IsNullOrEmpty(newName))
            {
                throw new ArgumentException("newName is null or empty");
            }
            CheckConnection();
        }

        /// <summary>
        /// Copies the source entry to the destination folder entry.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="destination">The destination.</param>
        /// <inheritdoc />
        public virtual void CopyEntry(Entry source, Entry destination)
        {
            FileSystemUtils.AssertEntryIsFolder(destination);
            FileSystemUtils.AssertEntryIsNotRoot(source);
            CheckConnection();
        }

        /// <summary>
        /// Moves the source entry to the destination folder entry.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="destination">The destination.</param>
        /// <inheritdoc />
        public virtual void MoveEntry(Entry source, Entry destination)
        {
            FileSystemUtils.AssertEntryIsFolder(destination);
            FileSystemUtils.AssertEntryIsNotRoot(source);
            CheckConnection();
        }

        /// <summary>
        /// Downloads the file.
        /// </summary>
        /// <param name="entry">The entry.</param>
        /// <param name="localPath">The local path.</param>
        /// <inheritdoc />
        public virtual void DownloadFile(Entry entry, string localPath)
        {
            FileSystemUtils.AssertEntryIsFile(entry);
            CheckConnection();
            if (string.IsNullOrEmpty(localPath))
            {
                throw new ArgumentException("localPath is null or empty");
            }
            // localPath is treated as a folder and is created when it does not exist.
            if (!Directory.Exists(localPath))
            {
                Directory.CreateDirectory(localPath);
            }
        }

        /// <summary>
        /// Uploads the file.
        /// </summary>
        /// <param name="localPath">The local path.</param>
        /// <inheritdoc />
        public virtual void UploadFile(string localPath)
        {
            if (string.IsNullOrEmpty(localPath))
            {
                throw new ArgumentException("localPath is null or empty");
            }
            if (!File.Exists(localPath))
            {
                throw new InvalidOperationException("file does not exist");
            }
            CheckConnection();
        }

        /// <summary>
        /// Shares the link.
        /// </summary>
        /// <param name="entry">The entry.</param>
        /// <inheritdoc />
        public virtual void ShareLink(Entry entry)
        {
            CheckConnection();
        }

        /// <summary>
        /// Checks the connection.
        /// </summary>
        /// <exception cref="System.InvalidOperationException">
        /// Not connected.
        /// or
        /// Busy executing another command.
        /// </exception>
        protected virtual void CheckConnection()
        {
            // Idle means not connected and OperationPending means busy; every other state lets the
            // operation go ahead.
            if (State == StorageProviderState.Idle)
            {
                throw new InvalidOperationException("Not connected.");
            }
            else if (State == StorageProviderState.OperationPending)
            {
                throw new InvalidOperationException("Busy executing another command.");
            }
        }

        #region OperationEvents
        public event OnOperation OperationProgress
        {
            // Synchronized locks the instance, so handlers can be added and removed from several
            // threads.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                _OperationProgressHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                _OperationProgressHandler -= value;
            }
        }

        public event OnOperation OperationComplete
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                _OperationCompleteHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                _OperationCompleteHandler -= value;
            }
        }

        public event OnOperation OperationError
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                _OperationErrorHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                _OperationErrorHandler -= value;
            }
        }

        public event OnOperation OperationCanceled
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                _OperationCanceledHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                _OperationCanceledHandler -= value;
            }
        }

        protected void BeginFireOperationComplete(Operation operation, Entry entry)
        {
            // The event is posted to the control's thread and this method does not wait for
            // handlers to run.
            control.BeginInvoke(new Action(() => FireOperationComplete(operation, entry)));
        }

        protected void FireOperationComplete(Operation operation, string url, string expiryDate)
        {
            OperationUrlEventArgs e = new OperationUrlEventArgs()
            {
                Operation = operation,
                Url = url,
                ExpiryDate = expiryDate
            };

            if (_OperationCompleteHandler != null)
            {
                _OperationCompleteHandler(this, e);
            }
        }

        /// <summary>
        /// Fires the operation complete.
        /// </summary>
        /// <param name="operation">The operation.</param>
        /// <param name="entry">The entry.</param>
        protected void FireOperationComplete(Operation operation, Entry entry)
        {
            OperationEntryEventArgs e = new OperationEntryEventArgs()
            {
                Operation = operation,
                Entry = entry
            };
            if (_OperationCompleteHandler != null)
            {
                _OperationCompleteHandler(this, e);
            }
        }

        /// <summary>
        /// Fires the operation complete.
        /// </summary>
        /// <param name="operation">The operation.</param>
        protected void FireOperationComplete(Operation operation)
        {
            OperationEventArgs e = new OperationEventArgs()
            {
                Operation = operation
            };
            if (_OperationCompleteHandler != null)
            {
                _OperationCompleteHandler(this, e);
            }
        }

        /// <summary>
        /// Fires the operation progress.
        /// </summary>
        /// <param name="operation">The operation.</param>
        /// <param name="bytes">The bytes read/written.</param>
        /// <param name="totalBytes">The file size.</param>
        /// <param name="isCanceled">If set to <c>true</c> the operation is canceled.</param>
        protected void FireOperationProgress(Operation operation, long bytes, long totalBytes, ref bool isCanceled)
        {
            int percent;
            if (totalBytes == 0)
            {
                // An empty file reports 100% at once, which also avoids dividing by zero.
                percent = 100; // 0 bytes file ~ download complete 
            }
            else
            {
                // The product is computed in long; e.g. 512 of 2048 bytes gives 25.
                percent = (int)((bytes * 100) / totalBytes);
            }
            OperationProgressEventArgs e = new OperationProgressEventArgs()
            {
                Operation = operation,
                Bytes = bytes,
                TotalBytes = totalBytes,
                Percent = percent,
                Cancel = false
            };
            if (_OperationProgressHandler != null)
            {
                _OperationProgressHandler(this, e);
                // Cancel stays false when no progress handler is attached.
                isCanceled = e.Cancel;
            }
        }

        /// <summary>
        /// Fires the error event.
        /// </summary>
        /// <param name="operation">The operation.</param>
        /// <param name="errorMessage">The error message.</param>
        /// <param name="error">The error type.</param>
        protected void FireError(Operation operation, string errorMessage, Storage.Error error)
        {
            OperationErrorEventArgs e = new OperationErrorEventArgs()
            {
                Operation = operation,
                Message = errorMessage,
                Error = error
            };

            if (_OperationErrorHandler != null)
            {
                _OperationErrorHandler(this, e);
            }
        }

        /// <summary>
        /// Fires the error.
        /// </summary>
        /// <param name="operation">The operation.</param>
        /// <param name="errorMessage">The error message.</param>
        protected void FireError(Operation operation, string errorMessage)
        {
            FireError(operation, errorMessage, Error.InternalError);
        }

        /// <summary>
        /// Fires the operation canceled event.
        /// </summary>
        /// <param name="operation">The operation.</param>
        /// <param name="message">The message.</param>
        protected void FireOperationCanceled(Operation operation, string message)
        {
            // Cancellation reuses the error args type, with Error left at its default value.
            OperationErrorEventArgs e = new OperationErrorEventArgs()
            {
                Operation = operation,
                Message = message
            };
            if (_OperationCanceledHandler != null)
            {
                _OperationCanceledHandler(this, e);
            }
        }
        #endregion
    }
}
