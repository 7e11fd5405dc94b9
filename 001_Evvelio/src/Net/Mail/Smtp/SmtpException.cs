/*
 * Exception for SMTP failures, with a message and, where given, the exception that caused it.
 */
using System;

namespace Evvelio.Net.Mail.Smtp
{
    public class SmtpException : Exception
    {
        public SmtpException(string message)
            : base(message)
        {
        }

        public SmtpException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
