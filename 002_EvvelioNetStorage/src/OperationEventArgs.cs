using System;

namespace Evvelio.Net.Storage
{
    /// <summary>
    /// Base of the arguments of the operation events: names the operation they report.
    /// </summary>
    public class OperationEventArgs : EventArgs
    {
        public Operation Operation { get; set; }
    }
}
