/*
 * Progress for a transfer; a handler that sets Cancel makes FireOperationProgress report
 * cancellation to its caller.
 */
namespace Evvelio.Net.Storage
{
    public class OperationProgressEventArgs : OperationEventArgs
    {
        public int Percent { get; set; }
        public long TotalBytes { get; set; }
        public long Bytes { get; set; }
        public bool Cancel { get; set; }
    }
}
