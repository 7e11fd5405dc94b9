/*
 * Logs in to an FTP server with USER, and with PASS when the server asks for it, then probes the
 * server. SYST sets the server's OS type. FEAT enables MLSD listing when MLST is advertised, OPTS
 * UTF8 ON switches the connection encoding when accepted, and PWD records the starting directory.
 * A failed login, an unrecognised SYST reply or an unusable PWD reply returns an error and skips
 * the later steps. A FEAT or OPTS reply that is not OK only leaves the defaults in place.
 */
using Evvelio.Net.Tools;
using System;
using System.Text;

namespace Evvelio.Net.Storage.Ftp
{
    internal class Authorization : FtpCommand
    {
        public Authorization(string user, string password)
        {
            if (string.IsNullOrEmpty(user))
                throw new ArgumentException("user argument is null or empty");

            Username = user;
            Password = password;
            Authenticated = false;
            ServerType = FtpServerType.Unknown;
            // These defaults hold until InternalExecute has run; callers read the properties
            // afterwards.
            UseMLSD = false;
        }

        public string Username { get; private set; }

        public string Password { get; private set; }

        public bool Authenticated { get; private set; }

        public FtpServerType ServerType { get; private set; }

        public bool UseMLSD { get; private set;}

        public string RemoteDirectory { get; private set; }

        protected override FtpResult InternalExecute(Connection connection)
        {
            // Username
            FtpResponse response = connection.SendCommand("USER " + Username);
            // A 2xx reply to USER means no password is needed. A 1xx, 4xx or 5xx reply skips PASS
            // and fails below.
            if (response.Type == FtpResponse.FtpResponseType.CompletedOK)
            {
                Authenticated = true;
                return FtpResult.OK;
            }
            else if (response.Type == FtpResponse.FtpResponseType.CompletedPartial)
            {
                //Password
                response = connection.SendCommand("PASS " + Password);
                // Only 202 and 230 count as success. Any other reply to PASS, such as 530, leaves
                // Authenticated false.
                Authenticated = response.Id == 202 || response.Id == 230;
            }

            if (!Authenticated)
            {
                return FtpResult.Error("Authentication failed. Response: ", response);
            }

            FtpResult sys = DetectSystemType(connection);
            if (sys != Result.ResultType.OK)
                return sys;
            else
                return DetectFeatures(connection);
        }

        private FtpResult DetectSystemType(Connection c)
        {
            //SYST
            FtpResponse systResponse = c.SendCommand("SYST");
            // Contains matches case-insensitively and returns null when no line matches. Unix is
            // tested first, so a reply naming both is typed Unix.
            if (systResponse.Contains("UNIX") != null)
                ServerType = FtpServerType.Unix;
            else if (systResponse.Contains("WINDOWS") != null)
                ServerType = FtpServerType.Windows;

            if (ServerType == FtpServerType.Unknown)
                return FtpResult.Error("Could not detect the OS type of the server. Response: ", systResponse);

            return FtpResult.OK;
        }

        private FtpResult DetectFeatures(Connection c)
        {
            // The FEAT reply is kept and scanned only after OPTS UTF8 has been sent.
            FtpResponse featResponse = c.SendCommand("FEAT");
            
            // The encoding changes only on a 2xx reply; otherwise the connection keeps its current
            // one.
            FtpResponse utf8Response = c.SendCommand("OPTS UTF8 ON");
            if (FtpResponse.IsCompletedOK(utf8Response))
                c.Encoding = Encoding.UTF8;

            foreach (string line in featResponse.Lines)
            {
                // Any FEAT line containing MLST enables it.
                if (line.Contains("MLST"))
                    UseMLSD = true;
            }

            //Check the working directory
            FtpResponse pwdResponse = c.SendCommand("PWD");
            if (!FtpResponse.IsCompletedOK(pwdResponse))
                return FtpResult.Error("Could not get working directory", pwdResponse);
            else
            {
                // The stored line still begins with the separator after the code. Example: for `
                // "/pub" is the current directory`, index is 1 and index2 is 6, so Substring(2, 4)
                // gives "/pub".
                int index = pwdResponse.Lines[0].IndexOf("\"");
                int index2 = -1;
                if( index >= 0 )
                    index2 = pwdResponse.Lines[0].IndexOf("\"", index + 1);

                // A missing closing quote fails. An empty quoted name "" gives index2 = index + 1,
                // which passes and yields an empty directory.
                if (index2 > index)
                	RemoteDirectory = pwdResponse.Lines[0].Substring(index + 1, index2 - index - 1);
                else
                    return FtpResult.Error("Could not get working directory", pwdResponse);
            }
            
            return FtpResult.OK;
        }
    }
}
