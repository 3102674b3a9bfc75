using System;
using System.Drawing;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// The calls that end and free a painting on an <see cref="IPaintTo3D"/>, and its projection, clip plane and background
    /// (MakeCurrent is in <see cref="PaintTo3DContext"/>). The
    /// renderer of the forms library (RalveLin.Forms.PaintToOpenGL, which the kernel does not reference) has them as
    /// public members; they are reached by name, so painters without them (display list recorders, test painters) simply
    /// do nothing.
    /// </summary>
    public static class PaintTo3DExtensions
    {
        /// <summary>Paints what the painter still holds back (e.g. the depth-sorted triangles).</summary>
        public static void FinishPaint(this IPaintTo3D paintTo3D) => Call(paintTo3D, "FinishPaint");

        /// <summary>Frees the painter (its graphics and, if it made it, its bitmap).</summary>
        public static void Dispose(this IPaintTo3D paintTo3D) => (paintTo3D as IDisposable)?.Dispose();

        /// <summary>Sets the projection the painter maps world coordinates with (if it has one).</summary>
        public static void SetProjection(this IPaintTo3D paintTo3D, Projection projection)
        {
            paintTo3D?.GetType().GetProperty("Projection", typeof(Projection))?.SetValue(paintTo3D, projection);
        }

        /// <summary>Cuts away what is painted on the side of <paramref name="plane"/>'s normal (null: nothing), if the painter can.</summary>
        public static void SetClipPlane(this IPaintTo3D paintTo3D, Plane? plane)
        {
            paintTo3D?.GetType().GetProperty("ClipPlane", typeof(Plane?))?.SetValue(paintTo3D, plane);
        }

        /// <summary>Starts a new picture in <paramref name="background"/> (if the painter can clear).</summary>
        public static void Clear(this IPaintTo3D paintTo3D, Color background) => Call(paintTo3D, "Clear", background);

        private static void Call(IPaintTo3D target, string method, params object[] arguments)
        {
            target?.GetType().GetMethod(method, arguments.Select(a => a.GetType()).ToArray())?.Invoke(target, arguments);
        }
    }
}
