/*
 * Carries one traced line of protocol data for an event, prefixed "TX: " when it was sent and "RX:
 * " when it was received.
 */
using System;
using System.Security.Cryptography.X509Certificates;

using Evvelio.Net.Security.Ssl;

namespace Evvelio.Net.Mail.Imap
{
    public class DataTraceEventArgs : EventArgs
    {
        public DataTraceEventArgs(String data, Boolean tx)
        {
            Data = (tx ? "TX: " : "RX: ") + data;
        }

        public String Data
        {
            get;
            set;
        }
    }  
}
