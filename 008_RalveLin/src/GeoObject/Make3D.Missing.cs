using RalveLin.Curve2D;
using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The members of Make3D that its callers use and the first-commit parts do not write.
    /// </summary>
    public partial class Make3D
    {
        /// <summary>
        /// Makes a box (a parallelepiped) with the corner <paramref name="location"/> and the three edge vectors.
        /// </summary>
        public static Solid MakeBox(GeoPoint location, GeoVector directionX, GeoVector directionY, GeoVector directionZ)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Makes a cylinder with the center of the base circle at <paramref name="location"/>, the radius vector
        /// <paramref name="directionX"/> and the axis (length and direction) <paramref name="directionZ"/>.
        /// </summary>
        public static Solid MakeCylinder(GeoPoint location, GeoVector directionX, GeoVector directionZ)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Makes a planar face from a closed planar curve or path.
        /// </summary>
        public static Face MakeFace(IGeoObject faceShape, Project project)
        {
            return MakeFace(faceShape, project, false);
        }
        /// <summary>
        /// Makes a planar face from a closed planar curve or path; with <paramref name="useOrientation"/> the
        /// face normal follows the orientation of the curve.
        /// </summary>
        public static Face MakeFace(IGeoObject faceShape, Project project, bool useOrientation)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Extrudes the face along <paramref name="extrusion"/> and returns the solid.
        /// </summary>
        public static Solid MakePrism(Face faceShape, GeoVector extrusion, Project project = null, bool makeShell = false)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Extrudes a face or a closed curve along <paramref name="extrusion"/>: a solid, or a shell if requested or the curve is open.
        /// </summary>
        public static IGeoObject MakePrism(IGeoObject faceShape, GeoVector extrusion, Project project = null, bool makeShell = false)
        {
            if (faceShape is Face face) return MakePrism(face, extrusion, project, makeShell);
            throw new NotImplementedException();
        }
        /// <summary>
        /// Rotates a face or closed curve about the axis through <paramref name="location"/> with direction <paramref name="direction"/>.
        /// </summary>
        public static Solid MakeRevolution(IGeoObject faceShape, GeoPoint location, GeoVector direction, double sweep, Project project = null)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Rotates a face or curve about the axis, starting at <paramref name="offset"/> over <paramref name="sweep"/>.
        /// </summary>
        public static IGeoObject Rotate(IGeoObject faceShape, Axis rotationAxis, SweepAngle sweep, SweepAngle offset, Project project)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Sweeps the profile face along the path.
        /// </summary>
        public static Solid MakePipe(Face profile, Path along, Project project)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Rounds the edges (which must belong to one shell) with the radius; <paramref name="filletFaces"/> gets the fillet faces.
        /// </summary>
        public static Shell MakeFillet(Edge[] edges, double radius, out Shell filletFaces)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Makes the face swept by <paramref name="toExtrude"/> along <paramref name="along"/>.
        /// </summary>
        public static Face ExtrudeCurveToFace(ICurve toExtrude, ICurve along)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Sews faces with common edges (within <paramref name="precision"/>) to shells.
        /// </summary>
        public static Shell[] SewFaces(Face[] faces, double precision, bool connectOpenEdges)
        {
            throw new NotImplementedException();
        }
        public static Shell[] SewFaces(Face[] faces, bool connectOpenEdges)
        {
            return SewFaces(faces, Precision.eps, connectOpenEdges);
        }
        public static List<Shell> SewFaces(Face[] faces)
        {
            return new List<Shell>(SewFaces(faces, Precision.eps, false));
        }
        private static Shell[] SewFacesWithKnownOutwardOrientation(Face[] faces, double precision)
        {
            throw new NotImplementedException();
        }
        private static ISurface MakeRuledSurface(ICurve first, ICurve second)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Shifts and reverses <paramref name="section"/> so that its start and direction match <paramref name="previous"/> best.
        /// </summary>
        private static void AlignLoftSection(LoftSection previous, LoftSection section)
        {
            throw new NotImplementedException();
        }
        private static bool LoftSectionsCoincide(LoftSection first, LoftSection second, double scale)
        {
            throw new NotImplementedException();
        }
        private static double[] GetLoftSectionParameters(List<LoftSection> sections, double scale)
        {
            throw new NotImplementedException();
        }
        private static List<double> GetLoftPatchBreaks(List<LoftSection> sections, bool closed)
        {
            throw new NotImplementedException();
        }
        private static NurbsSurface MakeLoftPatchSurface(List<LoftSection> sections, double[] sectionParameters, double startParameter, double endParameter, LoftGuide guide)
        {
            throw new NotImplementedException();
        }
        private static bool TryMakeAnalyticLoftProfileBasis(List<LoftSection> sections, double startParameter, double endParameter, out GeoPoint[][] poles, out double[] weights)
        {
            throw new NotImplementedException();
        }
        private static void PreserveAnalyticLoftBoundary(Edge edge, LoftSection section, double startParameter, double endParameter)
        {
            throw new NotImplementedException();
        }
        private static bool ConnectLoftPatchEdges(Face first, int firstEdgeIndex, Face second, int secondEdgeIndex, double tolerance)
        {
            throw new NotImplementedException();
        }
        private static Face MakeLoftCap(Edge[] boundary, Plane plane, double tolerance)
        {
            throw new NotImplementedException();
        }
    }
}
