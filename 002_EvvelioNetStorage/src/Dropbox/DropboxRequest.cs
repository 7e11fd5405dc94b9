/*
 * Wraps HttpWebRequest for the Dropbox calls and reports each outcome through a doneCallback that
 * takes the operation, a DropboxRequestResult and decoded data. GET and POST go through
 * EndGetResponse to ProcessResponseData, which reads the body as UTF-8 text. A 200 status yields
 * OK with the JSON-decoded body, and any other status yields an error carrying the status code and
 * the decoded body. A failure with no HTTP response goes to ProcessWebException. Downloads and
 * uploads copy 4 KB blocks, report progress before each block, and stop once the
 * OperationControl's Cancel flag is set. Whenever the calling thread is not the control's thread,
 * every callback is marshalled to that thread.
 */
using Evvelio.Net.Storage;
using Evvelio.Net.Tools;
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Windows.Forms;

namespace Evvelio.Net.Storage.Dropbox
{
    /// <summary>
    /// Helper class used to call the Dropbox API
    /// </summary>
    internal class DropboxRequest
    {
        /// <summary>
        /// Size of the buffer for each read and write in the transfer loops; progress is reported
        /// once per block.
        /// </summary>
        public const int UPLOAD_DOWNLOAD_BUFFER_SIZE = 4096; // 4 KBytes

        /// <summary>
        /// Used only to test InvokeRequired and to marshal callbacks onto its thread.
        /// </summary>
        private Control control;

        public DropboxRequest(Control control)
        {
            this.control = control;
        }

        /// <summary>
        /// Synchronous GET call
        /// </summary>
        public void Get(Operation operation, Uri uri, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            // Blocks the caller: with a null async result, EndGetResponse falls back to
            // GetResponse, and doneCallback runs before this method returns.
            HttpWebRequest request = Create(uri, "GET");
            EndGetResponse(operation, request, null, doneCallback);
        }

        /// <summary>
        /// Asynchronous GET call
        /// </summary>
        public void GetAsync(Operation operation, Uri uri, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            HttpWebRequest request = Create(uri, "GET");
            // The lambda runs on a thread-pool thread, which is why the response path checks
            // InvokeRequired before calling doneCallback.
            request.BeginGetResponse((result) => {
                EndGetResponse(operation, result.AsyncState as HttpWebRequest, result, doneCallback);
            }, request);
        }

        /// <summary>
        /// Asynchronous POST call
        /// </summary>
        public void PostAsync(Operation operation, Uri uri, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            // No request stream is opened, so nothing beyond the URI is sent.
            HttpWebRequest request = Create(uri, "POST");
            request.BeginGetResponse((result) => {
                EndGetResponse(operation, result.AsyncState as HttpWebRequest, result, doneCallback);
            }, request);
        }

        /// <summary>
        /// Download a file. This call is always asynchronous 
        /// </summary>
        public void DownloadFile(Uri uri, string localPath, Action<Operation, DropboxRequestResult, object> doneCallback, Action<long> progressCallback, OperationControl oc)
        {
            HttpWebRequest request = Create(uri, "GET");
            request.BeginGetResponse(new AsyncCallback((result) => {
                HttpWebResponse response;
                try
                {
                    // A non-success status throws WebException here, and the catch below passes
                    // the error response to ProcessResponseData.
                    response = (result.AsyncState as HttpWebRequest).EndGetResponse(result) as HttpWebResponse;
                    bool continueDownload = true;
                    // FileMode.Create truncates any existing file at localPath. The file is not
                    // deleted when the download is cancelled or fails.
                    using( FileStream fs = new FileStream(localPath, FileMode.Create, FileAccess.Write, FileShare.None) )
                    {
                        using (Stream responseStream = response.GetResponseStream())
                        {
                            // Created once and reused for every marshalled report. It captures
                            // written, so the UI thread sees the value current when the delegate
                            // runs, not when it was posted.
                            Action lastAction = null;
                            long written = 0;
                            byte[] buffer = new byte[UPLOAD_DOWNLOAD_BUFFER_SIZE];
                            int read = 0;

                            // read starts at 0, so the first pass writes nothing, and each later
                            // pass writes the block read on the previous pass. Example: for a
                            // 10000-byte body where each Read fills the buffer, progress is
                            // reported as 0, 0, 4096 and 8192 while the blocks of 4096, 4096 and
                            // 1808 bytes are written.
                            do
                            {
                                if (control.InvokeRequired)
                                {
                                    if (lastAction == null)
                                        lastAction = () => { progressCallback(written); };
                                    control.BeginInvoke(lastAction);
                                }
                                else
                                {
                                    progressCallback(written);
                                }

                                // Checked before the pending block is written, so a cancelled
                                // download does not write the block last read.
                                if (oc.Cancel)
                                {
                                    continueDownload = false;
                                    break;
                                }

                                fs.Write(buffer, 0, read);
                                written += read;
                                read = responseStream.Read(buffer, 0, buffer.Length);

                            } while (read > 0);

                            responseStream.Close();
                            fs.Flush();
                            fs.Close();
                        }
                    }

                    // Success is posted with BeginInvoke and this thread does not wait; the cancel
                    // and error paths use Invoke and block until doneCallback returns.
                    if (continueDownload)
                    {
                        if (control.InvokeRequired)
                        {
                            control.BeginInvoke(new Action(() => {
                                doneCallback(Operation.Download, DropboxRequestResult.OK, null);
                            }));
                        }
                        else
                        {
                            doneCallback(Operation.Download, DropboxRequestResult.OK, null);
                        }
                    }
                    else
                    {
                        if (control.InvokeRequired)
                        {
                            control.Invoke(new Action(() => {
                                doneCallback(Operation.Download, DropboxRequestResult.Canceled("Download canceled by user"), null);
                            }));
                        }
                        else
                        {
                            doneCallback(Operation.Download, DropboxRequestResult.Canceled("Download canceled by user"), null);
                        }
                    }
                }
                catch (WebException ex)
                {
                    // A non-null Response means the server answered with an error status, and its
                    // body reaches the caller. Null means no HTTP answer at all, such as a failed
                    // connection, and the WebExceptionStatus is reported instead.
                    HttpWebResponse r = ex.Response as HttpWebResponse;
                    if (r == null)
                    {
                        ProcessWebException(Operation.Download, ex, doneCallback);
                    }
                    else
                    {
                        ProcessResponseData(Operation.Download, r, doneCallback);
                    }
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                    // Covers errors opening or writing the local file, access denied included, as
                    // well as reading the stream.
                    if (control.InvokeRequired)
                    {
                        control.Invoke(new Action(() => {
                            // -1 serves as the code for local file and stream failures.
                            // WebExceptionStatus values and HTTP status codes are never negative.
                            doneCallback(Operation.Download, DropboxRequestResult.Error(-1, false, ex.Message), null);
                        }));
                    }
                    else
                    {
                        doneCallback(Operation.Download, DropboxRequestResult.Error(-1, false, ex.Message), null);
                    }
                }
                

            }), request);

        }

        /// <summary>
        /// Upload a file. This functions always uses an asynchronous call.
        /// </summary>
        public void UploadFile(Uri uri, FileInfo localFile, Action<Operation, DropboxRequestResult, object> doneCallback, Action<long> progressCallback, OperationControl oc)
        {
            // PUT needs an exact length up front, because Create turns off chunking and write
            // buffering. The bytes written to the request stream must total ContentLength.
            HttpWebRequest request = Create(uri, "PUT");
            request.ContentLength = localFile.Length;
            request.BeginGetRequestStream(new AsyncCallback((result) => {
                    try
                    {
                        // Opened only once the request stream is ready. A failure to open or read
                        // it goes to the IOException catch below.
                        using (FileStream fs = File.Open(localFile.FullName, FileMode.Open, FileAccess.Read))
                        {
                            using (Stream requestStream = (result.AsyncState as HttpWebRequest).EndGetRequestStream(result))
                            {
                                Action lastAction = null;
                                long uploaded = 0;
                                byte[] buffer = new byte[UPLOAD_DOWNLOAD_BUFFER_SIZE];
                                int read = 0;
                                // Each pass reads a block and writes it at once, so progress is
                                // one block behind. Example: for a 10000-byte file, progress is
                                // reported as 0, 4096, 8192 and 10000, and the pass that reads 0
                                // bytes ends the loop.
                                do
                                {
                                    if (control.InvokeRequired)
                                    {
                                        if (lastAction == null)
                                            lastAction = () => { progressCallback(uploaded); };
                                        control.BeginInvoke(lastAction);
                                    }
                                    else
                                    {
                                        progressCallback(uploaded);
                                    }

                                    // Leaving the loop early closes the stream having written
                                    // fewer bytes than ContentLength, and no response is read
                                    // afterwards.
                                    if (oc.Cancel)
                                        break;
                                    
                                    read = fs.Read(buffer, 0, buffer.Length);
                                    if( read > 0 )
                                        requestStream.Write(buffer, 0, read);
                                    uploaded += read;

                                } while (read > 0);

                                fs.Close();
                                requestStream.Flush();
                                requestStream.Close();
                            }
                        }

                        // Cancel is read again after the loop. If it is not set, the response is
                        // fetched synchronously on this callback thread by passing a null async
                        // result.
                        if (!oc.Cancel)
                        {
                            EndGetResponse(Operation.Upload, result.AsyncState as HttpWebRequest, null, doneCallback);
                        }
                        else
                        {
                            if (control.InvokeRequired)
                            {
                                control.Invoke(new Action(() => {
                                    doneCallback(Operation.Upload, DropboxRequestResult.Canceled("upload canceled by user"), null);
                                }));
                            }
                            else
                            {
                                doneCallback(Operation.Upload, DropboxRequestResult.Canceled("upload canceled by user"), null);
                            }
                        }
                    }
                    catch (WebException ex)
                    {
                        ProcessWebException(Operation.Upload, ex, doneCallback);
                    }
                    catch (IOException ex)
                    {
                        ProcessIOException(Operation.Upload, ex, doneCallback);
                    }                    
                
            }), request);
        }

        /// <summary>
        /// Get the response and call the doneCallback when done. 
        /// </summary>
        private void EndGetResponse(Operation operation, HttpWebRequest request, IAsyncResult async, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            HttpWebResponse response;

            try
            {
                // A null async result selects the blocking GetResponse; otherwise this completes
                // the pending BeginGetResponse.
                response = async != null ? request.EndGetResponse(async) as HttpWebResponse : request.GetResponse() as HttpWebResponse;
            }
            catch (WebException ex)
            {
                // HTTP error statuses arrive as a WebException that carries a Response. Keeping it
                // lets the error body be decoded and returned, rather than being treated as a
                // transport failure.
                response = ex.Response as HttpWebResponse;
                if (response == null)
                {
                    ProcessWebException(operation, ex, doneCallback);
                    return;
                }
            }

            ProcessResponseData(operation, response, doneCallback);
        }

        /// <summary>
        /// Notify the caller and create a DropboxRequestResult based 
        /// on the WebException
        /// </summary>
        private void ProcessWebException(Operation operation, WebException ex, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new Action(() => {
                    // The WebExceptionStatus enum value becomes the error code. The second
                    // argument to Error is false on every path except the non-200 path of
                    // ProcessResponseData.
                    doneCallback(operation, DropboxRequestResult.Error((int)ex.Status, false, ex.Message), null);
                }));
            }
            else
            {
                doneCallback(operation, DropboxRequestResult.Error((int)ex.Status, false, ex.Message), null);
            }
        }

        /// <summary>
        /// Notify the caller and create a DropboxRequestResult based 
        /// on the IOException
        /// </summary>
        private void ProcessIOException(Operation operation, IOException ex, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(new Action(() => {
                    doneCallback(operation, DropboxRequestResult.Error(0, false, ex.Message), ex.Message);
                }));
            }
            else
            {
                doneCallback(operation, DropboxRequestResult.Error(0, false, ex.Message), null);
            }
        }

        /// <summary>
        /// Create the DropboxRequestResult object based on the HTTP Response and notify the 
        /// caller
        /// </summary>
        private void ProcessResponseData(Operation operation, HttpWebResponse response, Action<Operation, DropboxRequestResult, object> doneCallback)
        {
            // The whole body is read before the status is checked, so error responses also deliver
            // their decoded JSON.
            string data = "";
            // The body is read as UTF-8, so non-ASCII characters in the JSON are preserved.
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                data = reader.ReadToEnd();
                reader.Close();
            }

            // Only exactly 200 counts as success. Every other status, including other 2xx codes,
            // is passed on as an error.
            if ((int)response.StatusCode == 200)
            {
                if (control.InvokeRequired)
                {
                    // Catches any exception thrown through Invoke, including ones from JsonDecode
                    // or from doneCallback itself; the error path below has no such catch.
                    try
                    {
                        // JsonDecode runs inside the delegate, so decoding happens on the
                        // control's thread.
                        control.Invoke(new Action(() => { doneCallback(operation, DropboxRequestResult.OK, JSON.JsonDecode(data)); }));
                    }
                    catch (Exception)
                    {
                        // Application was disposed/close before 
                        // we can do this callback !
                    }
                }
                else
                {
                    doneCallback(operation, DropboxRequestResult.OK, JSON.JsonDecode(data));
                }
            }
            else
            {
                if (control.InvokeRequired)
                {
                    control.Invoke(new Action(() => { doneCallback(operation, DropboxRequestResult.Error((int)response.StatusCode, true, ""), JSON.JsonDecode(data)); }));
                }
                else
                {
                    doneCallback(operation, DropboxRequestResult.Error((int)response.StatusCode, true, ""), JSON.JsonDecode(data));
                }
            }
        }

        /// <summary>
        /// Create a HttpWebRequest using the given method and URI
        /// </summary>
        private static HttpWebRequest Create(Uri uri, string method)
        {
            if (uri == null)
                throw new ArgumentNullException("uri is null");

            // For a URI whose scheme does not produce an HttpWebRequest, the cast gives null.
            HttpWebRequest request = WebRequest.CreateDefault(uri) as HttpWebRequest;
            request.Method = method;
            // With chunking and buffering off, a request body goes straight to the socket under a
            // Content-Length header, so a caller writing a body must set ContentLength first, as
            // UploadFile does.
            request.SendChunked = false;
            request.AllowWriteStreamBuffering = false;

            return request;
        }
    }
}
