using System;

namespace RalveLin
{
    /// <summary>
    /// Thrown when a transformation can't be built or inverted (singular matrix, degenerate input).
    /// </summary>
    public class ModOpException : ApplicationException
    {
        public enum tExceptionType
        {
            InversionFailed,
            InvalidParameter
        }

        internal ModOpException(string msg, tExceptionType ExceptionType) : base(msg)
        {
            this.ExceptionType = ExceptionType;
        }
        public tExceptionType ExceptionType;
    }
}
