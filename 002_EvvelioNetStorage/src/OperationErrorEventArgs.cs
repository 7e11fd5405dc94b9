namespace Evvelio.Net.Storage
{
    /// <summary>
    /// Arguments of the error and cancel events.
    /// </summary>
    public class OperationErrorEventArgs : OperationEventArgs
    {
        public string Message { get; set; }

        public Error Error { get; set; }
    }
}
