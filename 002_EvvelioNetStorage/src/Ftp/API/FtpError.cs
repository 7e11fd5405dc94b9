/*
 * Turns an FTP reply code, or the local timeout code, into the provider's Error. Codes not listed,
 * success replies among them, give InternalError.
 */
namespace Evvelio.Net.Storage.Ftp.API
{
    /// <summary>
    /// Maps an FTP reply code (or the local codes of FtpResult) to the provider's Error.
    /// </summary>
    internal static class FtpError
    {
        public static Error GetError(int ftpCode)
        {
            switch (ftpCode)
            {
                case FtpResponse.TIMEOUT_ID: return Error.Timeout;
                case 421: return Error.ServiceShuttingDown;
                case 425: return Error.OpenDataConnectionFailed;
                case 426: return Error.TransferAborted;
                case 430: return Error.InvalidUsernameOrPassword;
                case 434: return Error.HostNotAvailable;
                case 450: return Error.FileActionNotTaken;
                case 451: return Error.ActionAborted;
                case 452: return Error.NotEnoughSpace;
                // The 500 to 504 syntax and command replies all count as one BadCommand.
                case 500:
                case 501:
                case 502:
                case 503:
                case 504: return Error.BadCommand;
                // 530 and 532 both mean the login, or the account it needs, is missing.
                case 530:
                case 532: return Error.NotLoggedIn;
                case 550: return Error.FileUnavailable;
                case 551: return Error.PageTypeUnknown;
                case 552: return Error.UserOverQuota;
                case 553: return Error.FilenameNotAllowed;
                // An unlisted code, e.g. 554 or 226, ends here as InternalError.
                default: return Error.InternalError;
            }
        }
    }
}
