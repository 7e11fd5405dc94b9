/*
 * Implements the storage provider over Dropbox's HTTP API. Connect turns the credentials into
 * three URI builders (fileops, metadata, content). Every remote operation then builds a URI with
 * one of them and hands it, with a callback, to the shared DropboxRequest. Each callback returns
 * State to Connected and sends failures other than cancellation through FireError. On success it
 * rebuilds DropboxEntry nodes from the returned metadata hashtable, patches them into the cached
 * folder tree under root, and raises the completion event. Moving to an already loaded folder, the
 * root or the parent is answered from that cache without a request. Connect must run before any
 * operation that builds a URI, since the builders are null until then.
 */
using System;
using System.Collections;
using System.IO;
using Evvelio.Net.Storage.Dropbox.API;
using System.Windows.Forms;
using System.Net.Sockets;
using Evvelio.Net.Storage.Tools;
using Evvelio.Net.OAuth;
using System.Globalization;

namespace Evvelio.Net.Storage.Dropbox
{
    class DropboxClient : StorageProvider
    {
        /// <summary>
        /// Upload size limit in bytes: 157286400 = 150 × 1024 × 1024. UploadFile compares with
        /// &gt;=, so a file of exactly this length is already refused before any request is sent.
        /// </summary>
        private const int MAXIMUM_UPLOAD_LENGTH = 157286400;

        /// <summary>
        /// URI builders and error-code mappers for the API, created in Connect from the token, app
        /// key, app secret and culture name. fileops also maps errors for create, copy, delete and
        /// move.
        /// </summary>
        private Evvelio.Net.Storage.Dropbox.API.Fileops fileops;
        /// <summary>
        /// Used for folder listings, the root request in Connect and share links, and to map
        /// RefreshFolder errors.
        /// </summary>
        private Evvelio.Net.Storage.Dropbox.API.Metadata metadata;
        /// <summary>
        /// Used only for the download and upload URIs.
        /// </summary>
        private Evvelio.Net.Storage.Dropbox.API.Content content;

        /// <summary>
        /// Culture from the credentials. It is passed to every DropboxEntry built from server
        /// metadata, and its Name goes to each URI builder.
        /// </summary>
        private CultureInfo culture;

        /// <summary>
        /// Single request runner shared by all operations; each call takes an operation tag, a URI
        /// and a completion callback.
        /// </summary>
        private DropboxRequest request;
        
        public DropboxClient()
        {
            // Built from the inherited control; the three builders stay null until Connect
            // supplies credentials.
            request = new DropboxRequest(control);
            fileops = null;
            metadata = null;
            content = null;
        }

        public override void Connect(IStorageProviderCredentials credentials)
        {
            base.Connect(credentials);
            
            // The base call runs first, so its checks come before this type test. A credential of
            // any other type throws before any builder is replaced.
            DropboxCredentials cred = credentials as DropboxCredentials;
            if (cred == null)
            {
                throw new ArgumentException("Bad credentials type. Expected DropboxCredentials");
            }
            
            culture = cred.Culture;
            
            fileops = new Evvelio.Net.Storage.Dropbox.API.Fileops(cred.Token,
                cred.AppKey, cred.AppSecret, culture.Name, false);

            metadata = new Evvelio.Net.Storage.Dropbox.API.Metadata(cred.Token,
                cred.AppKey, cred.AppSecret, culture.Name, false);

            content = new Evvelio.Net.Storage.Dropbox.API.Content(cred.Token,
                cred.AppKey, cred.AppSecret, culture.Name, false);
                                
            // Connecting means asking for the metadata of the root, selected by passing null as
            // the path. The reply becomes the cached root.
            Uri uri = metadata.GetMetadataUri(null);
            
            request.GetAsync(Operation.Connect, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    // State returns to Connected before the result is checked, and a failed connect
                    // sets it back to Idle.
                    State = StorageProviderState.Connected;
                    
                    if (!result.Succeeded())
                    {
                        State = StorageProviderState.Idle;
                        FireError(op, result, meta);
                        return;
                    }

                    // The root node is built with the third argument true, as in Refresh, and the
                    // same object becomes CurrentFolder.
                    this.root = new DropboxEntry(meta as Hashtable, culture, true);
                    this.CurrentFolder = this.root;

                    // fire the event so the app can manage the current folder
                    FireOperationComplete(Operation.Connect,
                        CurrentFolder);
                }
            );
        }

        /// <summary>
        /// Only resets State to Idle. The cached tree, root and URI builders are left as they are.
        /// </summary>
        public override void Disconnect()
        {
            base.Disconnect();
            State = StorageProviderState.Idle;
        }

        public override void Refresh()
        {
            base.Refresh();
            // Reloads the metadata of the current folder's path; the reply replaces the cached
            // node.
            Uri uri = metadata.GetMetadataUri(CurrentFolder.Path);
            State = StorageProviderState.OperationPending;

            request.GetAsync(Operation.RefreshFolder, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;
                    
                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    // A non-root folder is swapped for a fresh node in its parent's children, so
                    // CurrentFolder becomes a new object and the old node leaves the tree. At the
                    // root, a new root is built, replacing the whole cached tree.
                    if (!CurrentFolder.IsRoot)
                    {
                        Entry parent = CurrentFolder.Parent;
                        parent.RemoveChild(CurrentFolder);
                        CurrentFolder = new DropboxEntry(meta as Hashtable, culture);
                        parent.AddChild(CurrentFolder);
                    }
                    else
                    {
                        root = new DropboxEntry(meta as Hashtable, culture, true);
                        CurrentFolder = root;
                    }

                    // fire the event so the app can manage the current folder
                    FireOperationComplete(Operation.RefreshFolder,
                        CurrentFolder);
                }
            );
        }

        public override void JumpToRoot()
        {
            CheckConnection();
            // I know I can use ChangeFolder(root); but the current
            // folder  is already loaded and it is stupid to load it again.
            CurrentFolder = root;
            // No request is made: the cached root is reported at once through
            // BeginFireOperationComplete.
            BeginFireOperationComplete(Operation.ChangeFolder, CurrentFolder);
        }

        public override void JumpToParent()
        {
            // The root check comes before CheckConnection, so at the root this throws
            // InvalidOperationException even without a connection.
            if (CurrentFolder.IsRoot)
            {
                throw new InvalidOperationException(
                    "The current folder is the root.");
            }
            
            CheckConnection();

            // just change the reference
            CurrentFolder = CurrentFolder.Parent;
            BeginFireOperationComplete(Operation.ChangeFolder, CurrentFolder);
        }

        public override void ChangeFolder(Entry entry)
        {
            base.ChangeFolder(entry);

            // This is something we have not expected to happen.
            // we do not need to laod as Dropbox does not have
            // the notion of deleate content or deleted item.
            if (entry.Loaded)
            {
                CurrentFolder = entry;
                BeginFireOperationComplete(Operation.ChangeFolder,
                    CurrentFolder);
                return;
            }

            // An unloaded folder is fetched and its children are copied into the existing entry
            // with SetContents. Unlike Refresh, the node the caller passed keeps its identity in
            // the tree.
            Uri uri = metadata.GetMetadataUri(entry.Path);

            State = StorageProviderState.OperationPending;
            // Tagged RefreshFolder, so the app gets a RefreshFolder completion, and FireError uses
            // the metadata error mapping.
            request.GetAsync(Operation.RefreshFolder, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    DropboxEntry loadedFolder = new DropboxEntry(meta as Hashtable,
                            culture);

                    entry.SetContents(loadedFolder.Children);

                    CurrentFolder = entry;
                    FireOperationComplete(Operation.RefreshFolder,
                        CurrentFolder);
                }
            );
        }

        public override void CreateFolder(string folderName)
        {
            base.CreateFolder(folderName);

            // Joins the current path and the name with a slash, except at the root, where the root
            // path is the prefix as is. For example "/Docs" and "Notes" give "/Docs/Notes".
            string path =
                string.Format("{0}{1}{2}",
                CurrentFolder.Path,
                (CurrentFolder.IsRoot ? "" : "/"),
                folderName);
            
            Uri uri = fileops.GetCreateFolderUri(path);

            State = StorageProviderState.OperationPending;
            request.PostAsync(Operation.CreateFolder, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }
                    
                    // The node for the new folder is built from the returned metadata and appended
                    // to the cached current folder. The event carries that new entry, not the
                    // folder.
                    DropboxEntry entry = new DropboxEntry(meta as Hashtable,
                                culture);

                    CurrentFolder.AddChild(entry);

                    FireOperationComplete(Operation.CreateFolder,
                        entry as Entry);
                }
            );
        }

        public override void RenameEntry(Entry entry, string newName)
        {
            // After the base checks, the destination keeps the parent path and swaps only the last
            // segment. For example, an entry at "/Docs/a.txt" renamed to "b.txt" targets
            // "/Docs/b.txt".
            base.RenameEntry(entry, newName);

            // we can not use can. Name because we need the full destination.
            string toPath = entry.IsRoot ?
                "/" + newName : entry.Parent.Path + "/" + newName;

            // do it here because we do not want to send the request
            // and the wait to know that the source and the destination
            // are the same.
            if (0 == String.Compare(entry.Path, toPath, true))
            {
                // Also reached when only letter case differs, because the comparison ignores case:
                // renaming "/Docs/Report" to "report" throws here.
                throw new InvalidOperationException(
                    "source and destination have the same path.");
            }

            // Tagged MoveEntry, so errors go through the fileops mapping and the app receives a
            // MoveEntry completion rather than a RenameEntry one.
            Uri uri = fileops.GetMoveUri(entry.Path, toPath);
            
            // Yes we can use a MOVE to rename an object on Dropbox
            request.PostAsync(Operation.MoveEntry, uri,
                delegate(Operation op,
                DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    // dropbox will send back the medata of the folder
                    // we are moving not the response we would expect
                    // if we use copy.
                    DropboxEntry newSourceEntry = new DropboxEntry(meta as Hashtable,
                            culture);
                    
                    // The node rebuilt from the reply takes the old entry's place under the same
                    // parent. The completion event carries no entry.
                    Entry parent = entry.Parent;
                    
                    // now remove it for the old location and place it to the new one
                    parent.RemoveChild(entry);

                    // add to the new one. But do not fire the event complete.
                    entry.Parent.AddChild(newSourceEntry);

                    // fire no event for the rename but for the op.
                    FireOperationComplete(Operation.MoveEntry);
                }
            );
        }

        public override void DeleteEntry(Entry entry)
        {
            base.DeleteEntry(entry);
                        
            // Deletes by path. On success the entry is only removed from its cached parent, and
            // the event carries that parent.
            Uri uri = fileops.GetDeleteUri(entry.Path);
            State = StorageProviderState.OperationPending;

            request.PostAsync(Operation.DeleteEntry, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;
                    
                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    // dropbox will send back the medata of the folder
                    // containing the deletedtedl item

                    Entry parent = entry.Parent;
                    // now remove it for the old location and place it to the new one
                    parent.RemoveChild(entry);

                    FireOperationComplete(Operation.DeleteEntry, parent);
                }
            );
        }

        public override void CopyEntry(Entry source, Entry destination)
        {
            base.CopyEntry(source, destination);

            // The copy keeps the name returned by source.ToString() and is placed under the
            // destination's path, or directly under "/" when the destination is the root.
            string toPath =
                destination.IsRoot ?
                "/" + source.ToString() : destination.Path + "/" + source.ToString();

            // do it here because we do not want to send the request
            // and the wait to know that the source and the destination
            // are the same.
            if (0 == String.Compare(source.Path, toPath, true))
            {
                throw new InvalidOperationException(
                    "source and destination have the same path.");
            }

            Uri uri = 
                fileops.GetCopyUri(source.Path, toPath);

            State = StorageProviderState.OperationPending;

            request.PostAsync(Operation.CopyEntry, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;
                    
                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    // The node built from the reply is added to the cached destination; the source
                    // stays where it is in the cache.
                    DropboxEntry newSourceEntry = new DropboxEntry(meta as Hashtable,
                            culture);

                    destination.AddChild(newSourceEntry);

                    FireOperationComplete(Operation.CopyEntry, destination);
                }
            );
        }

        public override void MoveEntry(Entry source, Entry destination)
        {
            base.MoveEntry(source, destination);

            string toPath =
                destination.IsRoot ?
                "/" + source.ToString() : destination.Path + "/" + source.ToString();

            // do it here because we do not want to send the request
            // and the wait to know that the source and the destination
            // are the same.
            if (0 == String.Compare(source.Path, toPath, true))
            {
                throw new InvalidOperationException(
                    "source and destination have the same path.");
            }

            // Same path rule and same-path check as CopyEntry, but sent as a move. On success the
            // source leaves its old parent and a node rebuilt from the reply joins the
            // destination.
            Uri uri = fileops.GetMoveUri(source.Path, toPath);

            request.PostAsync(Operation.MoveEntry, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;
                    
                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    // dropbox will send back the medata of the folder
                    // we are moving not the response we would expect
                    // if we use copy.

                    DropboxEntry newSourceEntry = new DropboxEntry(meta as Hashtable,
                            culture);
                    
                    Entry parent = source.Parent;

                    // now remove it for the old location and place it to the new one
                    parent.RemoveChild(source); 

                    destination.AddChild(newSourceEntry);

                    FireOperationComplete(Operation.MoveEntry, destination);
                }
            );
        }

        public override void DownloadFile(Entry entry, string localPath)
        {
            base.DownloadFile(entry, localPath);

            // Set by the app through the ref argument of each progress report and copied into oc
            // afterwards. This one variable is shared by all progress callbacks of this download.
            bool cancel = false;
            // Handed to the request and read by both callbacks, so a cancel set during progress is
            // visible to the request and to the completion callback.
            OperationControl oc = new OperationControl();

            Uri uri = content.GetDownloadUri(entry.Path);

            State = StorageProviderState.OperationPending;
            // The file is written into the folder localPath under the entry's file name:
            // "/Docs/a.txt" with C:\tmp gives C:\tmp\a.txt.
            request.DownloadFile(uri,
                Path.Combine(localPath, Path.GetFileName(entry.Path)),
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;

                    // A canceled result is not treated as an error. Whether to report a cancel is
                    // then decided from oc, not from the result.
                    if (!result.Succeeded() && !result.Canceled())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    if (oc.Cancel)
                    {
                        FireOperationCanceled(Operation.Download, "Download canceled by user");
                        return;
                    }

                    FireOperationComplete(Operation.Download);
                },
                delegate(long bytesReceived)
                {
                    // Once a cancel is recorded no more progress events are raised, but oc.Cancel
                    // is still reassigned from the shared flag.
                    if (!oc.Cancel)
                    {
                        FireOperationProgress(Operation.Download, bytesReceived,
                            entry.Size, ref cancel);
                    }

                    oc.Cancel = cancel;
                }, oc
            );
        }

        public override void UploadFile(string localPath)
        {
            base.UploadFile(localPath);
            
            OperationControl oc = new OperationControl();
            FileInfo localFile = null;
            
            // FileInfo.Length throws FileNotFoundException for a missing file, so a bad localPath
            // fails at the size check before any request.
            localFile = new FileInfo(localPath);

            if (localFile.Length >= MAXIMUM_UPLOAD_LENGTH)
            {
                throw new InvalidOperationException(
                    "maximum upload length exceeded");
            }

            // Name clash check against the cached children only, compared case-sensitively. A file
            // that exists on the server but not in the cache is not caught here.
            foreach (Entry entry in CurrentFolder.Children)
            {
                if (Path.GetFileName(entry.Path) ==
                    Path.GetFileName(localPath))
                {
                    throw new InvalidOperationException(
                        "The file already exists! Please remove the file from the Dropbox!");
                }
            }

            // Same path join as CreateFolder: current folder "/Docs" and local file C:\tmp\a.txt
            // give "/Docs/a.txt".
            string to = string.Format("{0}{1}{2}",
                CurrentFolder.Path,
                (CurrentFolder.IsRoot ? "" : "/"),
                Path.GetFileName(localPath));

            bool cancel = false;

            {
                Uri uri = content.GetPutUri(to);

                State = StorageProviderState.OperationPending;
                request.UploadFile(uri, localFile,
                    delegate(Operation op, DropboxRequestResult result, object meta)
                    {
                        State = StorageProviderState.Connected;

                        if (!result.Succeeded() && !result.Canceled())
                        {
                            FireError(op, result, meta);
                            return;
                        }

                        // A canceled upload also reaches this point. Only when oc shows no cancel
                        // is the entry built from the reply added to the cached current folder;
                        // otherwise just the canceled event is raised.
                        if (!oc.Cancel)
                        {
                            DropboxEntry entry = new DropboxEntry(meta as Hashtable,
                                      culture);
                            CurrentFolder.AddChild(entry);

                            FireOperationComplete(Operation.Upload, CurrentFolder);
                            return;
                        }

                        FireOperationCanceled(Operation.Upload,
                            "Upload canceled by user");
                    },
                    delegate(long bytesSent)
                    {
                        if (!oc.Cancel)
                        {
                            FireOperationProgress(Operation.Upload, bytesSent,
                                localFile.Length, ref cancel);
                        }

                        oc.Cancel = cancel;
                    }, oc
                );
            }
        }

        public override void ShareLink(Entry entry)
        {
            base.ShareLink(entry);

            // The share URI comes from the metadata builder. The reply's "url" and "expires"
            // values are passed to the completion event, each null if missing or not a string.
            Uri uri = metadata.GetMediaUri(entry.Path);

            State = StorageProviderState.OperationPending;
            request.PostAsync(Operation.Share, uri,
                delegate(Operation op, DropboxRequestResult result, object meta)
                {
                    State = StorageProviderState.Connected;

                    if (!result.Succeeded())
                    {
                        FireError(op, result, meta);
                        return;
                    }

                    FireOperationComplete(Operation.Share,
                            (meta as Hashtable)["url"] as string,
                            (meta as Hashtable)["expires"] as string);
                }
            );
        }


        /// <summary>
        /// Turns a failed request into an Error and a description, then calls the base overload.
        /// For a server response the mapping follows the operation tag: fileops for create, copy,
        /// delete and move (renames included), metadata for RefreshFolder (also used by
        /// ChangeFolder), and the HTTP table for the rest. The description is the reply's "error"
        /// string. If meta is not a hashtable, the exception from indexing is swallowed and the
        /// description stays empty. For a failure without a response, the error is InternalError
        /// and meta itself is the text.
        /// </summary>
        private void FireError(Operation operation,
            DropboxRequestResult result, object meta)
        {
            Error error = Error.InternalError;
            string description = "";

            if (result.IsResponse)
            {
                switch (operation)
                {
                    case Operation.CreateFolder:
                    case Operation.CopyEntry:
                    case Operation.DeleteEntry:
                    case Operation.MoveEntry:
                        error = fileops.GetError(result.ErrorCode);
                        break;
                    case Operation.RefreshFolder:
                        error = metadata.GetError(result.ErrorCode);
                        break;
                    default:
                        error = ErrorFromHTTPErrorCodes(result.ErrorCode);
                        break;
                }

                // A response with no body gives a null description instead of the empty default.
                if (meta == null)
                    description = null;
                else
                {
                    try
                    {
                        description = (meta as Hashtable)["error"] as string;
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            else
            {
                error = Error.InternalError;
                description = meta as string;
            }

            FireError(operation, description, error);
        }

        /// <summary>
        /// Maps a few HTTP status codes to Error values. 402, 406 and every unlisted code, for
        /// example 500, leave the result at NoError.
        /// </summary>
        private Error ErrorFromHTTPErrorCodes(int errVal)
        {
            Error res = Error.NoError;

            switch (errVal)
            {
                case 400:
                    res = Error.BadRequest;
                    break;
                case 401:
                    res = Error.Unauthorized;
                    break;
                case 402:
                    break;
                case 403:
                    res = Error.Forbidden;
                    break;
                case 404:
                    res = Error.NotFound;
                    break;
                case 405:
                    res = Error.MethodNotAllowed;
                    break;
                case 406:
                    break;
                case 407:
                    res = Error.ProxyAuthenticationRequired;
                    break;
                case 414:
                    res = Error.RequestUriTooLong;
                    break;
            }

            return res;
        }
    }
}
