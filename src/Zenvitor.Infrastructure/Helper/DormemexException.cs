/*
 * Defines an exception type with nothing beyond the three standard Exception constructors.
 */
using System;


namespace Zenvitor.Infrastructure.Helper
{
    public class DormemexException : Exception
    {
        public DormemexException() { }
        public DormemexException(string message) : base(message) { }
        public DormemexException(string message, Exception innerException) : base(message, innerException) { }
    }
}
