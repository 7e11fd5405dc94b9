using System;

namespace Evvelio.Net.Storage
{
    // Container class because by default EventArgs
    // contains no data.
    public class OperationEntryEventArgs : OperationEventArgs
    {
        /// <summary>
        /// The entry the operation acted on, given to event handlers.
        /// </summary>
        public Entry Entry
        {
            get;
            set;
        }

        public OperationEntryEventArgs()
        {
        }
    }
}
