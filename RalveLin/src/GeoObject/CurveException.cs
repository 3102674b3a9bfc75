/*
 * Application exception carrying a Mode that classifies the curve failure; the Mode-only
 * constructor leaves the base default message.
 */
using System;

namespace RalveLin.GeoObject
{
    public class CurveException : ApplicationException
    {
        public Mode ExeptionMode;

        internal CurveException(string msg, Mode m) : base(msg)
        {
            ExeptionMode = m;
        }

        internal CurveException(Mode m)
        {
            ExeptionMode = m;
        }

        public enum Mode
        {
            Internal,
            General,
            NoPlane
        }
    }
}
