using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The errors and warnings found by a B-rep validation, in the order found.
    /// </summary>
    public class BRepFaceLoopValidationReport
    {
        private readonly List<string> messages = new List<string>();

        public int ErrorCount { get; private set; }

        public int WarningCount { get; private set; }

        public bool IsValid
        {
            get { return ErrorCount == 0; }
        }

        /// <summary>
        /// The messages, errors prefixed "error: " and warnings "warning: ".
        /// </summary>
        public List<string> Messages
        {
            get { return messages; }
        }

        public void Error(string message)
        {
            ++ErrorCount;
            messages.Add("error: " + message);
        }

        public void Warning(string message)
        {
            ++WarningCount;
            messages.Add("warning: " + message);
        }

        public override string ToString()
        {
            return string.Join("; ", messages);
        }
    }
}
