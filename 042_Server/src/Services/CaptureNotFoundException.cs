/*
 * Raised when a capture is missing or the user lacks access to it.
 */
using System;

namespace Server.Services
{
    public class CaptureNotFoundException : Exception
    {
        public CaptureNotFoundException()
        {
        }

        public CaptureNotFoundException(string message,
            Exception innerException) : base(message, innerException)
        {
        }
    }
}
