/*
 * Outcome of a storage operation: a ResultType plus a message, defaulting to Failure with an empty
 * message. Static factories build OK, error and canceled results, and the == and != operators
 * compare a Result directly with a ResultType.
 */
namespace Evvelio.Net.Storage
{
    class Result
    {
        public enum ResultType
        {
            /// <summary>
            /// Each value is a distinct single bit.
            /// </summary>
            Failure = 0b001, //marked value as binary for thinking...
            OK = 0b010,
            Canceled = 0b100
        }

        public const int ID_UNKNOWN = 0;
                
        public Result()
        {
            Type = ResultType.Failure;
            ErrorMessage = "";
        }

        public Result(ResultType type, string errorMessage)
        {
            Type = type;
            ErrorMessage = errorMessage;
        }
        
        public ResultType Type { get; set; }
        public string ErrorMessage { get; set; }

        public static Result OK
        {
            get
            {
                return new Result() { Type = ResultType.OK };
            }
        }

        public static Result Error(string message)
        {
            return new Result() { Type = ResultType.Failure, ErrorMessage = message };
        }

        internal static Result CanceledByUser(string message)
        {
            return new Result() { Type = ResultType.Canceled, ErrorMessage = message };
        }

        internal static Result Error(string message, int Id)
        {
            return new Result() { Type = ResultType.Failure, ErrorMessage = message };
        }

        /// <summary>
        /// Reads a.Type, so comparing a null Result with a ResultType throws
        /// NullReferenceException.
        /// </summary>
        public static bool operator ==(Result a, ResultType b)
        {
            return a.Type == b;
        }

        public static bool operator !=(Result a, ResultType b)
        {
            return !(a.Type == b);
        }

        public override bool Equals(object obj)
        {
            Result objAsResult = obj as Result;
            if (objAsResult == null)
            {
                return false;
            }

            // base.Equals is reference equality, so two separate Results are never equal even with
            // the same Type and message.
            return base.Equals(obj) && Type == objAsResult.Type;
        }

        public override int GetHashCode()
        {
            // Combines the reference-based hash with the Type, consistent with the reference-based
            // Equals.
            return base.GetHashCode() ^ (int)Type;
        }

        /// <summary>
        /// Succeededs this instance.
        /// </summary>
        internal bool Succeeded()
        {
            // Succeeded and Canceled are the only named checks; a Failure result is neither.
            return Type == ResultType.OK;
        }

        /// <summary>
        /// Canceled by user
        /// </summary>
        internal bool Canceled()
        {
            return Type == ResultType.Canceled;
        }
    }
}
