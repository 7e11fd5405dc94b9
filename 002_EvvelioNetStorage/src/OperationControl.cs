namespace Evvelio.Net.Storage
{
    /// <summary>
    /// This class is used to allow us to easily send the information
    /// that we had canceled the operation both from app to provider and from
    /// provider to the app.
    /// </summary>
    class OperationControl
    {
        private bool cancel;

        public OperationControl()
        {
            cancel = false;
        }

        /// <summary>
        /// Only the setter takes the lock; the getter reads the field without one.
        /// </summary>
        public bool Cancel
        {
            get
            {
                return cancel;
            }

            set
            {
                lock (this)
                {
                    cancel = value;
                }
            }
        }
    }
}
