/*
 * Declares an exception that only passes its message to ApplicationException.
 */
using ACadSharp;
using RalveLin.GeoObject;
using System.Text.Json;


namespace RalveLin.GeoObject
{
    /// <summary>
    /// It adds no members, so its type is what callers can catch on.
    /// </summary>
    public class SurfaceOfRevolutionException(string msg) : System.ApplicationException(msg) { }
}
