/*
 * An InvalidOperationException subtype that only this assembly can construct, from a message.
 */
using System;

namespace RalveLin
{
    internal sealed class SurfaceContinuationException : InvalidOperationException
    {
        internal SurfaceContinuationException(string message) : base(message)
        {
        }
    }
}
