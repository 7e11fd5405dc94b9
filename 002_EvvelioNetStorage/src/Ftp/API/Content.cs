/*
 * Runs FTP file downloads and uploads by handing a work delegate to FtpCommand.BeginExecute along
 * with the caller's done and progress callbacks. Each delegate opens a data connection, sends RETR
 * or STOR on the control connection, moves data in chunks between the local file and the data
 * connection, closes the data connection and then reads the server's final reply. Before each
 * chunk, progress is reported through the prog callback and OperationControl.Cancel is polled.
 * Both transfers read and write through the same buffer field of the instance. The FtpResult the
 * delegate returns is the outcome of the operation.
 */
using System;
using System.Windows.Forms;
using System.IO;
using Evvelio.Net.Storage.Tools;


namespace Evvelio.Net.Storage.Ftp.API
{
    internal class Content
    {
        /// <summary>
        /// Passed as the first argument to every FtpCommand.BeginExecute call made by this class.
        /// </summary>
        private Control control;
        /// <summary>
        /// Sets the chunk size: at most 1024 bytes move per loop pass, so a 3000-byte file takes
        /// three writes of 1024, 1024 and 952 bytes.
        /// </summary>
        private byte[] buffer = new byte[1024];

        public Content(Control control)
        {
            this.control = control;
        }

        /// <summary>
        /// The file is saved into localDir under StringTools.CleanFileName of entry.ToString(), not
        /// under the remote path.
        /// </summary>
        public void BeginDownload(Connection connection,
                                  string localDir,
                                  Entry entry,
                                  Action<FtpResult, object> doneCallback,
                                  Action<long> progressCallback,
                                  OperationControl oc)
        {
            FtpCommand.BeginExecute(this.control, null,
                prog =>
                {
                    DataConnection dataConnection;
                    bool notCanceled = true;
                    // Set once the server accepts RETR; only then is a final reply read from the
                    // control connection.
                    bool retrStarted = false;

                    // open connection
                    var result = connection.OpenDataConnection(out dataConnection);
                    // Returns before the local file is created, so a failed data connection leaves
                    // nothing on disk.
                    if (!result.Succeeded()) 
                        return result;

                    // If the file exists, it should get overwritten. 
                    string localPath = Path.Combine(localDir, StringTools.CleanFileName(entry.ToString()));

                    // Exceptions in this block become an error result instead of escaping, so the
                    // data connection is still closed below.
                    try
                    {
                        // The local file is created before RETR is sent, so it exists, empty, even
                        // when the server rejects the command.
                        using (FileStream fs = new FileStream(localPath, FileMode.Create))
                        {
                            var response = connection.SendCommand("RETR " + entry.Path);

                            // 150 and 125 are the FTP preliminary replies that announce a transfer
                            // is starting; any other code counts as a rejected RETR.
                            if (response.Id != 150 && 
                                response.Id != 125)
                                result = FtpResult.Error("bad RETR response", response);
                            else
                                retrStarted = true;

                            if (result.Succeeded())
                            {
                                long progress = 0;
                                int bytesRead = 0;
                                do
                                {
                                    // Progress is reported before each read. A 2048-byte file
                                    // gives calls with 0, 1024 and 2048; the zero-byte read then
                                    // ends the loop.
                                    prog(progress);
                                    // A cancel leaves result as it was; it is turned into
                                    // CanceledByUser only after the final reply has been read.
                                    if (oc.Cancel)
                                    {
                                        notCanceled = false;
                                        break;
                                    }
                                    bytesRead = dataConnection.Read(this.buffer, 0, this.buffer.Length);

                                    // The loop treats -1 from Read as a timeout and 0 as the end
                                    // of the data.
                                    if (bytesRead == -1)
                                    {
                                        result = FtpResult.Error("time out", response);
                                        break;
                                    }

                                    if (bytesRead == 0)
                                        break; //FIN

                                    fs.Write(buffer, 0, bytesRead);
                                    progress += bytesRead;

                                } while (bytesRead > 0);
                            }
                            fs.Close();
                        }
                    }
                    catch (IOException e)
                    {
                        result = FtpResult.Error("Error downloading: " + e.Message);
                    }
                    catch (Exception e)
                    {
                        result = FtpResult.Error("Error downloading: " + e.Message);
                    }

                    // Closed before the final control reply is read, and whether or not the
                    // transfer succeeded.
                    dataConnection.Close();

                    // This reply is read only when RETR was accepted, even if the download failed;
                    // only a null reply overrides an earlier error.
                    if (retrStarted)
                    {
                        // A non-null reply keeps the transfer's result whatever its code, except
                        // that a canceled download becomes CanceledByUser.
                        FtpResponse lastResponse = connection.ReadResponse();

                        if (lastResponse == null)
                            result = FtpResult.Error("Error downloading ");

                        else if (!notCanceled)
                            result = FtpResult.CanceledByUser("Download Canceled by user");
                    }

                    return result;
                }, doneCallback, progressCallback);
        }

        /// <summary>
        /// STOR is sent with only the file name, so the server places the file relative to its
        /// current directory.
        /// </summary>
        public void BeginUpload(Connection connection,
                                string localFilePath, 
                                Action<FtpResult, object> doneCallback,
                                Action<long> progressCallback,
                                OperationControl oc)
        {
            FtpCommand.BeginExecute(control, null,
                prog =>
                {
                    FtpResult ftpResponse;
                    bool notCanceled = true;

                    try
                    {
                        // FileShare.None keeps other openers out of the file during the upload; a
                        // failure to open it raises an IOException, which is caught below.
                        using (FileStream fs = new FileStream(localFilePath,
                            FileMode.Open, FileAccess.Read, FileShare.None))
                        {
                            DataConnection dataConnection;
                            // Unlike the download, the local file is opened first; if the data
                            // connection fails, that failure is returned and no STOR is sent.
                            ftpResponse = connection.OpenDataConnection(out dataConnection);

                            if (ftpResponse.Succeeded())
                            {
                                // Send stor command
                                var storResponse = connection.SendCommand("STOR " + Path.GetFileName(localFilePath));

                                if (storResponse.Id == 150 || storResponse.Id == 125)
                                {
                                    try
                                    {
                                        // Send Data
                                        notCanceled = SendFile(fs, dataConnection, prog, oc);
                                    }
                                    catch (Exception e)
                                    {
                                        // A send error only replaces the result; the data
                                        // connection is still closed and, because STOR was
                                        // accepted, the final reply is still read.
                                        ftpResponse = FtpResult.Error("Error uploading: " + e.Message);
                                    }
                                }
                                else
                                    ftpResponse = FtpResult.Error("Error uploading", storResponse);

                                //  Close data connection
                                dataConnection.Close();

                                // Read only when STOR was accepted. IsCompletedOK is applied only
                                // when no send error was recorded, so an earlier error is kept.
                                if (storResponse.Id == 150 || storResponse.Id == 125)
                                {
                                    // Read final response
                                    FtpResponse lastResponse = connection.ReadResponse();

                                    // Check result
                                    if (ftpResponse.Succeeded())
                                        ftpResponse = FtpResponse.IsCompletedOK(lastResponse)
                                            ? FtpResult.OK
                                            : FtpResult.Error("Error Uploading: ", lastResponse);
                                }
                            }

                            fs.Close();

                            // A cancel overrides every other result, including an error from the
                            // final reply.
                            if (!notCanceled)
                                ftpResponse =  FtpResult.CanceledByUser("Uploading canceled by user");
                        }
                    }
                    catch (IOException e)
                    {
                        // Includes a missing local file or one already opened elsewhere; other
                        // exception types from opening the file are not caught here.
                        ftpResponse = FtpResult.Error("Error uploading file: " + e.Message);
                    }

                    return ftpResponse;

                }, doneCallback, progressCallback);
        }

        /// <summary>
        /// Copies the file to the data connection in buffer-sized chunks, reporting progress before
        /// each read. It returns false when OperationControl.Cancel stopped it and true once a
        /// zero-byte read marks the end of the file. Read and Write exceptions reach the caller.
        /// </summary>
        private bool SendFile(FileStream fs, DataConnection dataConnection, 
            Action<long> prog, OperationControl oc)
        {
            long progress = 0;
            int bytesRead = 0;
            bool notCanceled = true;

            do
            {
                prog(progress);

                if (oc.Cancel)
                {
                    notCanceled = false;
                    break;
                }

                bytesRead = fs.Read(this.buffer, 0, this.buffer.Length);

                if (bytesRead == 0)
                    break; //FIN

                dataConnection.Write(buffer, 0, bytesRead);
                progress += bytesRead;

            } while (bytesRead > 0);

            return notCanceled;
        }

    }
}
