/*
 * Completion data with a link URL and its expiry, both kept as text.
 */
namespace Evvelio.Net.Storage
{
    public class OperationUrlEventArgs : OperationEventArgs
    {
        public string Url { get; set; }

        public string ExpiryDate { get; set; }
    }
}
