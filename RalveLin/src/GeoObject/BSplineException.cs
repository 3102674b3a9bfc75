/*
 * Declares an exception that derives from ApplicationException and only passes its message to the
 * base constructor.
 */
using System;

namespace RalveLin.GeoObject
{
    public class BSplineException : ApplicationException
    {
        public BSplineException(string msg) : base(msg)
        {

        }
    }
}
