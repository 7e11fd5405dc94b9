/*
 * Base for FTP commands that run their work on a thread-pool thread and return an FtpResult
 * through a done callback, with optional byte-count progress. Subclasses implement
 * InternalExecute; the instance overloads run it against a connection. The static overloads run
 * any caller delegate and pass a caller cookie through to doneCallback unchanged. When a marshal
 * control is given and the worker is not on its thread, progress and completion are posted with
 * BeginInvoke. Otherwise they are called directly on the worker thread.
 */
using Evvelio.Net.Tools;
using System;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;

namespace Evvelio.Net.Storage.Ftp
{
    internal abstract class FtpCommand
    {
        protected abstract FtpResult InternalExecute(Connection connection);

        public FtpCommand()
        {
        }

        /// <summary>
        /// By default it ignores progress and returns OK without doing anything. The progress
        /// overload of BeginExecute calls only this method, so a command that reports progress must
        /// override it.
        /// </summary>
        protected virtual FtpResult InternalExecute(Connection connection, Action<long> progressCallback)
        {
            return FtpResult.OK;
        }

        public void BeginExecute(Connection connection, Control marshalControl, Action<FtpResult> doneCallback)
        {
            ThreadPool.QueueUserWorkItem((state) => {
                // No exception is caught here, so doneCallback runs only if InternalExecute
                // returns normally.
                FtpResult r = InternalExecute(connection);
                if (marshalControl != null && marshalControl.InvokeRequired)
                {
                    // BeginInvoke does not wait, so the worker thread ends without waiting for
                    // doneCallback.
                    marshalControl.BeginInvoke(doneCallback, new object[] { r });
                }
                else
                {
                    doneCallback(r);
                }   
            });
        }

        public void BeginExecute(Connection connection, Control marshalControl, Action<FtpResult> doneCallback, Action<long> progressCallback)
        {
            ThreadPool.QueueUserWorkItem((state)=> {
                    // Wraps progressCallback so that each report from the worker is posted to the
                    // control's thread on its own.
                    FtpResult r = InternalExecute(connection, (bytesTransfered) => { 
                        if (marshalControl != null && marshalControl.InvokeRequired)
                        {
                            marshalControl.BeginInvoke(progressCallback, new object[] { bytesTransfered });
                        }
                        else
                        {
                            progressCallback(bytesTransfered);
                        }
                    });
                    if (marshalControl != null && marshalControl.InvokeRequired)
                    {
                        marshalControl.BeginInvoke(doneCallback, new object[] { r });
                    }
                    else
                    {
                        doneCallback(r);
                    }   
            });
        }

        /// <summary>
        /// The cookie is handed back unchanged, so one handler can tell apart several operations
        /// started this way.
        /// </summary>
        public static void BeginExecute(Control marshalControl, object cookie, Func<FtpResult> asyncCallback, Action<FtpResult, object> doneCallback)
        {
            ThreadPool.QueueUserWorkItem((state) => {
                FtpResult r = asyncCallback();
                if (marshalControl != null && marshalControl.InvokeRequired)
                {
                    marshalControl.BeginInvoke(doneCallback, new object[] { r, cookie });
                }
                else
                {
                    doneCallback(r, cookie);
                }
            });
        }

        /// <summary>
        /// asyncCallback receives the marshalling progress delegate and reports byte counts through
        /// it while it runs.
        /// </summary>
        public static void BeginExecute(Control marshalControl, object cookie, Func<Action<long>, FtpResult> asyncCallback, Action<FtpResult, object> doneCallback, Action<long> progressCallback)
        {
            ThreadPool.QueueUserWorkItem((state) => {
                FtpResult r = asyncCallback((bytesTransfered)=> {
                    if (marshalControl != null && marshalControl.InvokeRequired)
                    {
                        marshalControl.BeginInvoke(progressCallback, new object[] { bytesTransfered });
                    }
                    else
                    {
                        progressCallback(bytesTransfered);
                    }
                });
                if (marshalControl != null && marshalControl.InvokeRequired)
                {
                    marshalControl.BeginInvoke(doneCallback, new object[] { r, cookie });
                }
                else
                {
                    doneCallback(r, cookie);
                }
            });
        }
    }
}
