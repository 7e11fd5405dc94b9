/*
 * Exception signalling a lost connection; its constructors forward an optional message and inner
 * exception to Exception unchanged.
 */
using System;

namespace Evvelio.Net.Storage
{
    public class ConectionLostException : Exception
    {
        public ConectionLostException()
        {
            
        }
        public ConectionLostException(String exceptionMessage)
            : base(exceptionMessage)
        { }

        public ConectionLostException(String exceptionMessage, Exception ex)
            : base(exceptionMessage, ex)
        { }
    }
}
