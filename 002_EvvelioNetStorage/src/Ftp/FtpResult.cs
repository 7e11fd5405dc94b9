/*
 * Extends Result with the FTP reply code behind a failure. Each factory builds the base Result and
 * then sets FTPErrorCode: the reply's Id, ID_UNKNOWN when the reply is null, 0 for a plain
 * message, 255 for a cancel, or the given code.
 */
namespace Evvelio.Net.Storage.Ftp
{
    class FtpResult : Result
    {
        public const int ID_TIMEOUT = -3;
        public int FTPErrorCode { get; set; }

        public FtpResult()
        {
        }

        public FtpResult(Result result)
            : base(result.Type, result.ErrorMessage)
        {
        }

        /// <summary>
        /// Hides Result.OK so callers get an FtpResult with a zero FTPErrorCode.
        /// </summary>
        public static new FtpResult OK
        {
            get
            {
                return new FtpResult() { Type = ResultType.OK };
            }
        }

        public static FtpResult Error(string message)
        {
            return new FtpResult(Result.Error(message)) { FTPErrorCode = 0 };
        }

        internal static FtpResult Error(string message, FtpResponse response)
        {
            // The reply text is appended to the message with no separator.
            return new FtpResult(Result.Error(message + (response != null ? response.ToString() : "")))
            { FTPErrorCode = (response != null ? response.Id : ID_UNKNOWN) };
        }

        internal static FtpResult CanceledByUser(string message)
        {
            return new FtpResult(Result.CanceledByUser(message))
            { FTPErrorCode = 255 };
        }

        internal static FtpResult Error(string message, int Id)
        {
            return new FtpResult(Result.Error(message, Id))
            { FTPErrorCode = Id };
        }

    }
}
