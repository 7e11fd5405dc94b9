/*
 * Implements the storage provider over FTP on one Connection that stays open between calls.
 * Connect opens the socket synchronously, then authenticates asynchronously and picks the listing
 * parser from what the server reported. Most operations run through the fileops or content helpers
 * with a callback. The callback returns State to Connected, reports failures through the FTP error
 * mapping, then patches the cached tree or relists part of it. Because the server keeps a working
 * directory, going to the root or the parent also sends a command instead of only moving the
 * cached reference. ListCurrentFolder and ListEntry finish several operations, so their completion
 * event is the one the app receives.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using Evvelio.Net.Storage.Ftp.API;
using System.IO;

namespace Evvelio.Net.Storage.Ftp
{
    class FtpClient : StorageProvider
    {
        /// <summary>
        /// Created in Connect and closed in Disconnect. CheckConnection probes its socket before
        /// the operations that call it.
        /// </summary>
        private Connection connection;
        
        private Evvelio.Net.Storage.Ftp.API.Fileops fileops;
        private Evvelio.Net.Storage.Ftp.API.Content content;

        public FtpClient()
        {
            // Both helpers get the inherited control when constructed; the connection is passed to
            // each call separately.
            this.fileops = new Evvelio.Net.Storage.Ftp.API.Fileops(control);
            this.content = new Evvelio.Net.Storage.Ftp.API.Content(control);
        }

        public override void Connect(IStorageProviderCredentials credentials)
        {
            if (credentials == null)
            {
                throw new ArgumentNullException(
                    "credentials is null.");
            }

            FtpCredentials cred = credentials as FtpCredentials;
            if (cred == null)
            {
                throw new ArgumentException("Bad credentials type. Expected FtpCredentials");
            }

            // Only an Idle provider may connect. Disconnect and a detected lost connection both
            // return State to Idle.
            if (this.State != StorageProviderState.Idle)
            {
                throw new InvalidOperationException(
                    "Already connected.");
            }

            this.connection = new Connection(cred.ServerAddress,
                cred.Port);

            // Open runs synchronously and returns the server's reply. A reply that is not OK
            // closes the socket, and the error is posted through control.BeginInvoke, so it is
            // raised on the control's thread after Connect has returned.
            FtpResponse response = this.connection.Open();

            if (!FtpResponse.IsCompletedOK(response))
            {
                this.connection.Close();

                this.control.BeginInvoke(new Action(
                        delegate()
                        {
                            FireError(Operation.Connect, response.Type.ToString(), API.FtpError.GetError(response.Id));
                            return;
                        }
                    ));
                return;
            }

            Authorization auth = new Authorization(cred.Username, cred.Password);
            
            auth.BeginExecute(this.connection, this.control, delegate(FtpResult result)
                {
                    // State goes to Connected before the result is checked. On failure the error
                    // is raised first, then Disconnect is tried, and any exception it throws is
                    // ignored.
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.Connect,
                            result.ErrorMessage, API.FtpError.GetError(result.FTPErrorCode));

                        try
                        {
                            this.Disconnect();
                        }
                        catch
                        {
                        }

                        return;
                    }

                    // MLSD support selects the machine-readable parser. Otherwise Unix and Windows
                    // servers select their own, and any other server type leaves ParserType as it
                    // was.
                    if (auth.UseMLSD)
                    {
                        this.fileops.ParserType = Fileops.ParsingType.MACHINE;
                    }
                    else
                    {
                        switch (auth.ServerType)
                        {
                            case FtpServerType.Unix:
                                this.fileops.ParserType = Fileops.ParsingType.UNIX;
                                break;
                            case FtpServerType.Windows:
                                this.fileops.ParserType = Fileops.ParsingType.WINDOWS;
                                break;
                        }
                    }
                
                    // The root is the directory the server reported after login. The Connect
                    // completion event comes from ListCurrentFolder once that root has been
                    // listed.
                    this.root = FtpEntry.MakeRoot(auth.RemoteDirectory);
                    this.CurrentFolder = root;
                    this.ListCurrentFolder(Operation.Connect);
                }
            );
        }

        public override void Disconnect()
        {
            // After base.Disconnect the socket is closed and the cached tree dropped, so
            // CurrentFolder is null until the next Connect.
            base.Disconnect();
            this.connection.Close();
            this.State = StorageProviderState.Idle;
            this.CurrentFolder = null;
            this.root = null;
        }

        /// <summary>
        /// Adds a live-socket probe to the base check. On a dead socket, State, CurrentFolder and
        /// root are reset before ConectionLostException is thrown, so a later Connect passes the
        /// Idle check.
        /// </summary>
        protected override void CheckConnection()
        {
            base.CheckConnection();
            
            // It might seam stupidly but the ftp connection can be closed
            // without notifing the clint and also the client has no way of 
            // knowing that the ftp connection is closed without trying to comeunicate
            // with the server.
            if (!this.connection.IsSocketConnected())
            {
                this.State = StorageProviderState.Idle;
                this.CurrentFolder = null;
                this.root = null;
                throw new ConectionLostException(
                    "Connection lost! Connect again to use the application!");
            }
        }

        public override void Refresh()
        {
            base.Refresh();
            
            // The cached children are cleared before the listing is requested. The folder shows as
            // empty until the listing completes, and stays empty if it fails.
            CurrentFolder.RemoveAll();
            ListCurrentFolder(Operation.RefreshFolder);
        }

        public override void JumpToRoot()
        {
            CheckConnection();

            this.State = StorageProviderState.OperationPending;

            // Changes the server's working directory to the root. The callback's cookie is taken
            // as that entry and becomes CurrentFolder.
            this.fileops.BeginChangeFolder(connection, root,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.ChangeFolder,
                         result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }
                
                    CurrentFolder = cookie as Entry;

                    FireOperationComplete(Operation.ChangeFolder, CurrentFolder);
               }
            );
        }

        public override void JumpToParent()
        {
            // The root check comes before CheckConnection, so at the root this throws
            // InvalidOperationException without probing the socket.
            if (CurrentFolder.IsRoot)
            {
                throw new InvalidOperationException(
                    "The current folder is the root.");
            }

            CheckConnection();
            this.State = StorageProviderState.OperationPending;

            this.fileops.BeginJumpToParent(connection,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.ChangeFolder,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    // just change the reference
                    CurrentFolder = CurrentFolder.Parent;
                    FireOperationComplete(Operation.ChangeFolder, CurrentFolder);
                }
            );
        }

        public override void ChangeFolder(Entry entry)
        {
            base.ChangeFolder(entry);

            // we need to do that ourself because the entry the user sees
            // might be outdated and to change rights, but at the same time
            // still keep existing references. We also make sure that the
            // content of the folder is loaded afterwards.
            this.fileops.BeginChangeFolder(connection,
                entry, delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.ChangeFolder,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    Entry resultEntry = cookie as Entry;

                    // A success whose cookie holds no entry is reported as InternalError.
                    if (resultEntry == null)
                    {
                        FireError(Operation.ChangeFolder,
                            "Internal", Error.InternalError);
                        return;
                    }


                    // An unloaded folder is filled by the synchronous LoadFolder call inside this
                    // callback, before it becomes current.
                    if (!resultEntry.Loaded)
                    {
                        Result res =
                            fileops.LoadFolder(connection, resultEntry);

                        if (!res.Succeeded())
                        {
                            FireError(Operation.ChangeFolder,
                            res.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                            return;
                        }
                    }

                    // just change the reference
                    CurrentFolder = resultEntry;

                    FireOperationComplete(Operation.ChangeFolder, CurrentFolder);
                }
            );
        }

        /// <summary>
        /// Lists only the single named file and adds the result to the folder's contents.
        /// </summary>
        private void ListEntry(Operation operation, string fileName)
        {
            // Lists only fileName inside the current folder. Upload, folder creation and rename
            // use it to pick up the changed name and report their own operation.
            CheckConnection();
            this.State = StorageProviderState.OperationPending;

            this.fileops.BeginListFile(connection, CurrentFolder.Path, fileName,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(operation,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    CurrentFolder.SetContents(cookie as List<Entry>);
                    FireOperationComplete(operation, CurrentFolder);
                }
            );
        }

        /// <summary>
        /// Lists the whole current folder and stores the result with SetContents. Connect and
        /// Refresh pass their own operation, so the completion or error event is reported under it.
        /// </summary>
        private void ListCurrentFolder(Operation operation)
        {
            CheckConnection();
            this.State = StorageProviderState.OperationPending;
            
            this.fileops.BeginListCurrentFolder(connection, CurrentFolder.Path,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(operation,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    CurrentFolder.SetContents(cookie as List<Entry>);
                    FireOperationComplete(operation, CurrentFolder);
                }
            );
        }

        public override void CreateFolder(string folderName)
        {
            base.CreateFolder(folderName);

            // unicode strins are not supported
            if (Evvelio.Net.Storage.Tools.StringTools.ContainsUnicodeCharacter(folderName))
            {
                // A name with any character above 255 is refused unless the connection encoding is
                // UTF-8. For example "é" (233) passes on any encoding, while a CJK character does
                // not.
                if (!this.connection.Encoding.Equals(Encoding.UTF8))
                {
                    throw new InvalidOperationException(
                        "the folder name contains characters that are not suppoted by the target");
                }
            }

            this.State = StorageProviderState.OperationPending;
            this.fileops.BeginCreateFolder(connection, folderName,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.CreateFolder,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    // With Windows or Unix listings the whole folder is relisted through Refresh,
                    // so the app receives a RefreshFolder completion. Otherwise only the new name
                    // is listed and reported as CreateFolder.
                    if (this.fileops.ParserType == Fileops.ParsingType.WINDOWS ||
                        this.fileops.ParserType == Fileops.ParsingType.UNIX)
                    {
                        this.Refresh();
                    }
                    else
                    {
                        ListEntry(Operation.CreateFolder, folderName);
                    }
                }
            );
        }

        public override void DeleteEntry(Entry entry)
        {
            base.DeleteEntry(entry);

            this.State = StorageProviderState.OperationPending;

            // On success the entry is only removed from its cached parent, and the event carries
            // that parent.
            this.fileops.BeginDeleteEntry(connection, entry,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.DeleteEntry,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    Entry parent = entry.Parent;
                    // now remove it for the old location and place it to the new one
                    parent.RemoveChild(entry);

                    FireOperationComplete(Operation.DeleteEntry, parent);
                }
            );
        }

        public override void CopyEntry(Entry source, Entry destination)
        {
            // Copy and move between remote paths are refused outright, before any connection
            // check.
            throw new NotSupportedException(
                "FTP does not support remote copy.");
        }

        public override void MoveEntry(Entry source, Entry destination)
        {
            throw new NotSupportedException(
                "FTP does not support remote move.");
        }

        public override void RenameEntry(Entry entry, string newName)
        {
            base.RenameEntry(entry, newName);

            // unicode strins are not supported
            if (Evvelio.Net.Storage.Tools.StringTools.ContainsUnicodeCharacter(newName))
            {
                if (!this.connection.Encoding.Equals(Encoding.UTF8))
                {
                    throw new InvalidOperationException(
                        "the name contains characters that are not suppoted by the target");
                }
            }

            this.State = StorageProviderState.OperationPending;

            this.fileops.BeginRenameEntry(connection, entry,
                newName,
                delegate(FtpResult result, object cookie)
                {
                    this.State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(Operation.RenameEntry,
                            result.ErrorMessage,
                            API.FtpError.GetError(result.FTPErrorCode));
                        return;
                    }

                    // because we do not have a way of knowing what the name will be
                    // after the rename to list the files when we do not have a different
                    // alternative
                    if (this.fileops.ParserType == Fileops.ParsingType.WINDOWS ||
                        this.fileops.ParserType == Fileops.ParsingType.UNIX)
                    {
                        // A renamed folder under Windows or Unix listings is dropped from the
                        // cache and the current folder relisted, so the app sees RefreshFolder
                        // rather than RenameEntry.
                        if (entry.IsFolder)
                        {
                            Entry parent = entry.Parent;

                            // Currently parsing the result from mkdir for WIN32 and UNIX works anyway
                            // we're going to leave this alone untill we see thatwe have to change it.
                            parent.RemoveChild(entry);

                            // renaming folders is a bitch. We need to reload everything
                            // as to treat the change
                            this.Refresh();                            
                            return;
                        }
                    }
                    
                    // Otherwise only the new name is listed. The old entry is removed from its
                    // parent right after that listing is started, without waiting for its reply.
                    this.ListEntry(Operation.RenameEntry, newName);
                    
                    entry.Parent.RemoveChild(entry);
                }
            );
        }

        public override void DownloadFile(Entry entry, string localPath)
        {
            base.DownloadFile(entry, localPath);

            // Handed to the download and updated from the progress handler. The completion
            // callback chooses between canceled and done from the result, not from oc.
            OperationControl oc = new OperationControl();

            this.State = StorageProviderState.OperationPending;
            this.content.BeginDownload(this.connection, localPath,
                    entry, delegate(FtpResult result, object cookie)
                        {
                            this.State = StorageProviderState.Connected;

                            if (!result.Succeeded() && !result.Canceled())
                            {
                                FireError(Operation.Download,
                                    result.ErrorMessage,
                                    API.FtpError.GetError(result.FTPErrorCode));
                                return;
                            }

                            if (result.Canceled())
                            {
                                FireOperationCanceled(Operation.Download,
                                    "Download canceled by user");                                
                                return;
                            }

                            FireOperationComplete(Operation.Download);
                        },
                        delegate(long bytesReceived)
                        {
                            // cancel starts false for each progress report. Once oc.Cancel is set,
                            // no further progress events are raised.
                            bool cancel = false;
                            if (!oc.Cancel)
                            {
                                FireOperationProgress(Operation.Download, bytesReceived,
                                        entry.Size, ref cancel);
                                
                                oc.Cancel = cancel;
                            }

                        }, oc);
        }

        public override void UploadFile(string localPath)
        {
            base.UploadFile(localPath);

            // unicode strins are not supported
            if (Evvelio.Net.Storage.Tools.StringTools.ContainsUnicodeCharacter(Path.GetFileName(localPath)))
            {
                // Same encoding rule as CreateFolder, applied to the local file name only.
                if (!this.connection.Encoding.Equals(Encoding.UTF8))
                {
                    throw new InvalidOperationException(
                        "the file name contains characters that are not suppoted by the target");
                }
            }

            FileInfo localFile = null;

            // Used later for the total size passed with each progress report.
            localFile = new FileInfo(localPath);

            // Shared by all progress callbacks of this upload and copied into oc after each
            // report.
            bool cancel = false;

            // Name clash check against the cached children only, compared case-sensitively.
            foreach (Entry entry in CurrentFolder.Children)
            {
                if (Path.GetFileName(entry.Path) ==
                    Path.GetFileName(localPath))
                {
                    throw new InvalidOperationException(
                        "The file already exists. Please remove the file from the FTP!");
                }
            }

            OperationControl oc = new OperationControl();

            this.State = StorageProviderState.OperationPending;
            this.content.BeginUpload(this.connection, localPath,
                    delegate(FtpResult result, object cookie)
                    {
                        this.State = StorageProviderState.Connected;

                        if (!result.Succeeded() && !result.Canceled())
                        {
                            FireError(Operation.Upload,
                                result.ErrorMessage,
                                API.FtpError.GetError(result.FTPErrorCode));
                            return;
                        }
                        
                        if (result.Canceled())
                        {
                            // A canceled upload sends a delete for the partly written remote file,
                            // whose path is built from the current folder and the local file name,
                            // before the canceled event.
                            this.connection.SendCommand("dele " + FtpEntry.MakePath(CurrentFolder.Path, Path.GetFileName(localPath)));
                            FireOperationCanceled(Operation.Upload,
                                "Upload canceled by user");
                            return;
                        }

                        // Only the uploaded file is listed, and that listing is added to the folder's
                        // contents.
                        ListEntry(Operation.Upload, Path.GetFileName(localPath));
                    },
                    delegate(long bytesSent)
                    {
                        if (!oc.Cancel)
                        {
                            FireOperationProgress(Operation.Upload,
                                bytesSent, localFile.Length, ref cancel);
                        }

                        oc.Cancel = cancel;
                    }, oc);
        }

        public override void ShareLink(Entry entry)
        {
            throw new NotSupportedException(
                "Not supported.");
        }
    }
}
