using System;

namespace RalveLin
{
    /// <summary>
    /// Thrown when a plane can't be built from the given data (parallel or null directions, collinear points).
    /// </summary>
    public class PlaneException : ApplicationException
    {
        public enum tExceptionType
        {
            ConstructorFailed
        }

        internal PlaneException(string msg, tExceptionType ExceptionType) : base(msg)
        {
            this.ExceptionType = ExceptionType;
        }
        public tExceptionType ExceptionType;
    }
}
