/*
 * Runs FTP folder and file commands over a Connection and turns each reply into an FtpResult. The
 * Begin methods hand a cookie and a closure to FtpCommand.BeginExecute, which passes the result to
 * doneCallback. List picks MLSD, MLST or STAT by ParserType and parses the lines into entries.
 * ReadData fetches MLSD output over a data connection. Exceptions come back as error results
 * instead of leaving these methods.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Evvelio.Net.Storage.Ftp.API
{
    /// <summary>
    /// Runs the FTP folder and file commands in the background and calls back with the result and a
    /// cookie (the entry, or the listed entries). Listings use MLSD/MLST when the server has them,
    /// otherwise STAT in the server's own LIST format.
    /// </summary>
    internal class Fileops
    {
        public enum ParsingType
        {
            MACHINE,
            UNIX,
            WINDOWS
        }

        private Control control;

        public Fileops(Control control)
        {
            this.control = control;
        }

        /// <summary>
        /// MACHINE is the enum's first value, so a new instance lists with MLSD/MLST until another
        /// type is set.
        /// </summary>
        public ParsingType ParserType { get; set; }

        public void BeginChangeFolder(Connection connection, Entry entry, Action<FtpResult, object> doneCallback)
        {
            FtpCommand.BeginExecute(control, entry, () => Execute(connection, "CWD " + entry.Path), doneCallback);
        }

        public void BeginJumpToParent(Connection connection, Action<FtpResult, object> doneCallback)
        {
            FtpCommand.BeginExecute(control, null, () => Execute(connection, "CDUP"), doneCallback);
        }

        public void BeginListFile(Connection connection, string folderPath, string fileName, Action<FtpResult, object> doneCallback)
        {
            // The same list is the cookie and the list List fills, so doneCallback receives the
            // entries found. Only the one file is asked for, through MLST or STAT.
            var entries = new List<Entry>();
            FtpCommand.BeginExecute(control, entries,
                () => List(connection, folderPath, FtpEntry.MakePath(folderPath, fileName), entries), doneCallback);
        }

        public void BeginListCurrentFolder(Connection connection, string path, Action<FtpResult, object> doneCallback)
        {
            var entries = new List<Entry>();
            FtpCommand.BeginExecute(control, entries, () => List(connection, path, null, entries), doneCallback);
        }

        public void BeginCreateFolder(Connection connection, string name, Action<FtpResult, object> doneCallback)
        {
            FtpCommand.BeginExecute(control, null, () => Execute(connection, "MKD " + name), doneCallback);
        }

        public void BeginDeleteEntry(Connection connection, Entry entry, Action<FtpResult, object> doneCallback)
        {
            FtpCommand.BeginExecute(control, entry,
                () => Execute(connection, (entry.IsFolder ? "RMD " : "DELE ") + entry.Path), doneCallback);
        }

        public void BeginRenameEntry(Connection connection, Entry entry, string newName, Action<FtpResult, object> doneCallback)
        {
            FtpCommand.BeginExecute(control, entry, () =>
            {
                // RNTO is sent only after RNFR gets 350, the reply that asks for the target. Any
                // other reply ends the rename with RNFR's error.
                FtpResult result = Execute(connection, "RNFR " + entry.Path, 350);
                if (!result.Succeeded())
                    return result;
                // The new path is built from the entry's parent folder, so the entry is renamed in
                // place, not moved.
                return Execute(connection, "RNTO " + FtpEntry.MakePath(entry.Parent.Path, newName));
            }, doneCallback);
        }

        /// <summary>
        /// Lists the folder and sets it as the entry's contents, on the caller's thread.
        /// </summary>
        public Result LoadFolder(Connection connection, Entry entry)
        {
            var entries = new List<Entry>();
            FtpResult result = List(connection, entry.Path, null, entries);
            // Contents are replaced only on success; a failed listing leaves the old contents.
            if (result.Succeeded())
                entry.SetContents(entries);
            return result;
        }

        private static FtpResult Execute(Connection connection, string command, int expected = 0)
        {
            try
            {
                FtpResponse response = connection.SendCommand(command);
                // With expected 0, any completed-OK reply is accepted; otherwise the code must
                // match exactly. For "RNFR /a/x" a 550 reply gives the error "RNFR failed: " with
                // that response.
                bool ok = expected == 0 ? FtpResponse.IsCompletedOK(response) : response.Id == expected;
                return ok ? FtpResult.OK : FtpResult.Error(command.Split(' ')[0] + " failed: ", response);
            }
            catch (Exception e)
            {
                return FtpResult.Error(e.Message);
            }
        }

        /// <summary>
        /// Lists the folder, or only the file at filePath, into entries.
        /// </summary>
        private FtpResult List(Connection connection, string folderPath, string filePath, List<Entry> entries)
        {
            try
            {
                List<string> lines;
                // Only a folder listing on a MACHINE server uses MLSD's data connection. Other
                // listings send MLST or STAT, whose lines come back on the control connection.
                if (ParserType == ParsingType.MACHINE && filePath == null)
                {
                    FtpResult result = ReadData(connection, "MLSD " + folderPath, out lines);
                    if (!result.Succeeded())
                        return result;
                }
                else
                {
                    FtpResponse response = connection.SendCommand(
                        (ParserType == ParsingType.MACHINE ? "MLST " : "STAT ") + (filePath ?? folderPath));
                    if (!FtpResponse.IsCompletedOK(response))
                        return FtpResult.Error("Listing failed: ", response);
                    // A reply without entry lines is an empty listing that still counts as OK.
                    lines = response.GetEntryLines() ?? new List<string>();
                }

                foreach (string line in lines)
                {
                    FtpEntry entry;
                    switch (ParserType)
                    {
                        case ParsingType.MACHINE:
                            entry = FtpEntry.FromMLSXLine(line, folderPath, filePath == null);
                            break;
                        case ParsingType.WINDOWS:
                            entry = FtpEntry.FromWindowsLine(line, folderPath, false);
                            break;
                        default:
                            entry = FtpEntry.FromUnixLine(line, folderPath);
                            break;
                    }
                    // Lines the parsers give no entry for are skipped. If an exception stops the
                    // loop, the entries added so far stay in the list while the result is an
                    // error.
                    if (entry != null)
                        entries.Add(entry);
                }
                return FtpResult.OK;
            }
            catch (Exception e)
            {
                return FtpResult.Error("Listing failed: " + e.Message);
            }
        }

        /// <summary>
        /// Sends the command and reads the lines it sends over a data connection.
        /// </summary>
        private static FtpResult ReadData(Connection connection, string command, out List<string> lines)
        {
            lines = new List<string>();
            DataConnection dataConnection;
            // The data connection is opened first, since the server sends the listing on it as
            // soon as it replies 150 or 125.
            FtpResult result = connection.OpenDataConnection(out dataConnection);
            if (!result.Succeeded())
                return result;

            FtpResponse response = connection.SendCommand(command);
            // Any reply other than 150 or 125 is judged as the final one, and no data is read.
            if (response.Id == 150 || response.Id == 125)
            {
                bool end;
                string line;
                while ((line = dataConnection.ReadLine(DataConnection.TIMEOUT, out end)) != null)
                    lines.Add(line);
                response = connection.ReadResponse();
            }
            dataConnection.Close();

            return FtpResponse.IsCompletedOK(response) ? FtpResult.OK : FtpResult.Error("Listing failed: ", response);
        }
    }
}
