using RalveLin;

namespace RalveLin
{
    /// <summary>
    /// Represents an exception that occurs during triangulation operations.
    /// </summary>
    class TriangulationException : System.ApplicationException
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TriangulationException"/> class
        /// with a specified error message.
        /// </summary>
        /// <param name="msg">The message that describes the error.</param>
        public TriangulationException(string msg) : base(msg) { }
    }
}
