/*
 * Extends the shared Result with a numeric error code and a response flag. Its three factories
 * each build a fresh instance set to OK, Failure or Canceled.
 */
namespace Evvelio.Net.Storage.Dropbox
{
    internal class DropboxRequestResult : Result
    {
        public int ErrorCode { get; set; }
        public bool IsResponse { get; set; }

        /// <summary>
        /// Returns a new object on each access, so changing one OK result never affects another.
        /// </summary>
        public static DropboxRequestResult OK
        {
            get { return new DropboxRequestResult {Type = ResultType.OK}; }
        }

        public static DropboxRequestResult Error(int code, bool isResponse, string message)
        {
            return new DropboxRequestResult
            {
                Type = ResultType.Failure,
                ErrorCode = code,
                IsResponse = isResponse,
                ErrorMessage = message
            };
        }

        /// <summary>
        /// Only the type and message are set, so ErrorCode stays 0 and IsResponse stays false.
        /// </summary>
        public static DropboxRequestResult Canceled(string message)
        {
            return new DropboxRequestResult
            {
                Type = ResultType.Canceled,
                ErrorMessage = message
            };
        }
    }
}
