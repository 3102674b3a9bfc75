using System;

namespace RalveLin
{
    /// <summary>
    /// Fehlerklasse für Koordinatensysteme
    /// </summary>
    public class CoordSysException : ApplicationException
    {
        /// <summary>
        /// Fehler beim Construtor
        /// </summary>
        public enum tExceptionType
        {
            /// <summary>
            /// Beim Construktor wird eine Exception geworfen
            /// </summary>
            ConstructorFailed
        }

        /// <summary>
        /// Stores the reason in the public field ExceptionType; the base message stays the default.
        /// </summary>
        internal CoordSysException(tExceptionType ExceptionType) : base()
        {
            this.ExceptionType = ExceptionType;
        }
        /// <summary>
        /// Fehlertyp
        /// </summary>
        public tExceptionType ExceptionType;
    };
}
