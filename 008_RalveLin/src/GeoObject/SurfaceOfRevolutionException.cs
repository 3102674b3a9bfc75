using ACadSharp;
using RalveLin.Config;
using RalveLin.Surfaces;
using System.Text.Json;

using RalveLin.ScreenProjection;
using RalveLin.Media;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Carries only a message; derives from ApplicationException, so ApplicationException catches
    /// apply.
    /// </summary>
    public class SurfaceOfRevolutionException(string msg) : System.ApplicationException(msg) { }
}
