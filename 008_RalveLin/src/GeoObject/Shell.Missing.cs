using RalveLin.Attribute;
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Wintellect.PowerCollections;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The members of Shell that its callers use and the first-commit parts do not write.
    /// </summary>
    public partial class Shell
    {
        private Edge[] openEdges;
        private const string RememberFaceKey = "RalveLin.RememberFace";

        /// <summary>
        /// Creates a shell from the given faces. The faces must be connected already.
        /// </summary>
        public static Shell MakeShell(Face[] faces, bool tryToConnectOpenEdges = false)
        {
            Shell res = Construct();
            res.SetFaces(faces);
            if (tryToConnectOpenEdges && res.OpenEdges.Length > 0) res.TryConnectOpenEdges();
            return res;
        }
        /// <summary>
        /// Sets the faces of this shell and makes the shell their owner.
        /// </summary>
        public void SetFaces(Face[] faces)
        {
            this.faces = (Face[])faces.Clone();
            for (int i = 0; i < this.faces.Length; i++)
            {
                this.faces[i].Owner = this;
            }
            edges = null;
            openEdges = null;
        }
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        public ColorDef ColorDef
        {
            get { return colorDef; }
            set { colorDef = value; }
        }
        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false)
        {
            colorDef = newValue;
            foreach (Face face in faces)
            {
                if (overwriteChildNullColor || face.ColorDef == null) face.SetTopLevel(newValue);
            }
        }
        public int Transparency
        {
            get { return transparency; }
            set { transparency = value; }
        }
        /// <summary>
        /// Feature axes (lines, e.g. the axis of a cylinder) that belong to this shell.
        /// </summary>
        public GeoObjectList FeatureAxis
        {
            get
            {
                if (featureAxis == null) featureAxis = new GeoObjectList();
                return featureAxis;
            }
        }
        /// <summary>
        /// Edges that are used by only one face.
        /// </summary>
        public Edge[] OpenEdges
        {
            get
            {
                if (openEdges == null)
                {
                    openEdges = Edges.Where(e => e.SecondaryFace == null).ToArray();
                }
                return openEdges;
            }
        }
        /// <summary>
        /// Open edges without the singular edges (poles) of surfaces.
        /// </summary>
        public Edge[] OpenEdgesExceptPoles
        {
            get { return OpenEdges.Where(e => !e.IsSingular()).ToArray(); }
        }
        public bool HasOpenEdgesExceptPoles()
        {
            return OpenEdgesExceptPoles.Length > 0;
        }
        /// <summary>
        /// True, if there are no open edges.
        /// </summary>
        public bool IsClosed
        {
            get { return OpenEdgesExceptPoles.Length == 0; }
        }
        public void RecalcEdges()
        {
            edges = null;
            openEdges = null;
        }
        public void RecalcVertices()
        {
            foreach (Face face in faces) face.ClearVertices();
        }
        public void FreeCachedMemory()
        {
            foreach (Face face in faces) face.FreeCachedMemory();
        }
        /// <summary>
        /// Makes this shell the owner of its faces again.
        /// </summary>
        public void RebindTopologyOwners()
        {
            foreach (Face face in faces) face.Owner = this;
            edges = null;
            openEdges = null;
        }
        public void RemoveFace(Face face)
        {
            faces = faces.Where(f => f != face).ToArray();
            edges = null;
            openEdges = null;
        }
        public void ReplaceFace(Face toReplace, Face[] replaceWith, double precision)
        {
            throw new NotImplementedException();
        }
        public bool AddAndRemoveFaces(IEnumerable<Face> toAdd, IEnumerable<Face> toRemove)
        {
            throw new NotImplementedException();
        }
        public bool AddIntegratedFace(Face face, bool connect)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Remembers the faces of this shell in their user data, so that after a modification of a copy the faces
        /// that were made from them can be found (<see cref="GetRememberedMultiDictionary"/>).
        /// </summary>
        public void RememberFaces()
        {
            foreach (Face face in faces) face.UserData[RememberFaceKey] = new FaceReference(face);
        }
        public void ForgetRememberedFaces()
        {
            foreach (Face face in faces) face.UserData.Remove(RememberFaceKey);
        }
        /// <summary>
        /// For each remembered face of <paramref name="original"/> the faces of this shell that were made from it.
        /// </summary>
        public Dictionary<Face, List<Face>> GetRememberedMultiDictionary(Shell original)
        {
            HashSet<Face> originalFaces = new HashSet<Face>(original.Faces);
            Dictionary<Face, List<Face>> res = new Dictionary<Face, List<Face>>();
            foreach (Face face in faces)
            {
                if (face.UserData[RememberFaceKey] is FaceReference reference && originalFaces.Contains(reference.Face))
                {
                    if (!res.TryGetValue(reference.Face, out List<Face> list)) res[reference.Face] = list = new List<Face>();
                    list.Add(face);
                }
            }
            return res;
        }
        /// <summary>
        /// The edge of this shell that corresponds to the edge of the original shell: it lies between faces made
        /// from the two faces of the original edge, and its middle is closest to the middle of the original edge.
        /// </summary>
        public Edge GetCorrespondingEdge(Edge edge, Dictionary<Face, List<Face>> faceMap)
        {
            if (edge?.PrimaryFace == null || edge.SecondaryFace == null || edge.Curve3D == null) return null;
            if (!faceMap.TryGetValue(edge.PrimaryFace, out List<Face> primaries) || !faceMap.TryGetValue(edge.SecondaryFace, out List<Face> secondaries)) return null;
            GeoPoint middle = edge.Curve3D.PointAt(0.5);
            Edge res = null;
            double best = double.MaxValue;
            foreach (Face face in primaries)
            {
                foreach (Edge candidate in face.AllEdges)
                {
                    if (candidate.Curve3D == null || !secondaries.Contains(candidate.OtherFace(face))) continue;
                    double d = candidate.Curve3D.PointAt(0.5) | middle;
                    if (d < best)
                    {
                        best = d;
                        res = candidate;
                    }
                }
            }
            return res;
        }
        /// <summary>
        /// True if every face is consistent.
        /// </summary>
        public bool CheckConsistency()
        {
            return faces.All(f => f.CheckConsistency());
        }
        public override IGeoObject Clone()
        {
            throw new NotImplementedException();
        }
        internal Shell Clone(Dictionary<Edge, Edge> clonedEdges)
        {
            return Clone(clonedEdges, new Dictionary<Vertex, Vertex>(), new Dictionary<Face, Face>());
        }
        public Shell Clone(Dictionary<Edge, Edge> clonedEdges, Dictionary<Vertex, Vertex> clonedVertices, Dictionary<Face, Face> clonedFaces)
        {
            throw new NotImplementedException();
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            throw new NotImplementedException();
        }
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            throw new NotImplementedException();
        }
        public void OnDeserialization(object sender)
        {
            if (faces != null) RebindTopologyOwners();
        }
        public void SerializationDone(JsonSerialize jsonSerialize)
        {
            OnDeserialization(jsonSerialize);
        }
        public int Export(ExportStep export, bool topLevel)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Adds a face to this shell (IGeoObjectOwner).
        /// </summary>
        public void Add(IGeoObject toAdd)
        {
            if (toAdd is Face face && Array.IndexOf(faces ?? new Face[0], face) < 0)
            {
                SetFaces((faces ?? new Face[0]).Concat(new Face[] { face }).ToArray());
            }
        }
        /// <summary>
        /// Removes a face from this shell (IGeoObjectOwner).
        /// </summary>
        public void Remove(IGeoObject toRemove)
        {
            if (toRemove is Face face) RemoveFace(face);
        }
        public Face[] ClonePart(IEnumerable<Face> part)
        {
            throw new NotImplementedException();
        }
        public override void Modify(ModOp m)
        {
            throw new NotImplementedException();
        }
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (Face face in faces) res.MinMax(face.GetBoundingCube());
            return res;
        }
        /// <summary>
        /// The faces of this shell (as copies).
        /// </summary>
        public override GeoObjectList Decompose()
        {
            GeoObjectList res = new GeoObjectList();
            foreach (Face face in faces) res.Add(face.Clone());
            return res;
        }
        public bool CloseOpenEdges(Edge[] toClose)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Takes one face of the set and all faces of the set connected to it (over common edges) out of
        /// the set and returns them as a shell.
        /// </summary>
        public static Shell CollectConnected(Set<Face> faces)
        {
            List<Face> connected = new List<Face>();
            Queue<Face> toVisit = new Queue<Face>();
            foreach (Face start in faces)
            {
                toVisit.Enqueue(start);
                break;
            }
            while (toVisit.Count > 0)
            {
                Face face = toVisit.Dequeue();
                if (!faces.Remove(face)) continue;
                connected.Add(face);
                foreach (Edge edge in face.AllEdges)
                {
                    Face other = edge.OtherFace(face);
                    if (other != null && faces.Contains(other)) toVisit.Enqueue(other);
                }
            }
            return MakeShell(connected.ToArray());
        }
        public int CombineConnectedFaces(Func<Face, bool> canCombine = null)
        {
            throw new NotImplementedException();
        }
        public int CombineConnectedFaces(Dictionary<Face, Face> mapping, Func<Face, bool> canCombine, double precision, bool keepEdges = false)
        {
            throw new NotImplementedException();
        }
        public static void ConnectFaces(Face[] faces, double precision, double maxGap = 0.0)
        {
            throw new NotImplementedException();
        }
        public static HashSet<Face> ConnectedSameGeometryFaces(IEnumerable<Face> faces)
        {
            throw new NotImplementedException();
        }
        public bool FeatureFromFaces(IEnumerable<Face> startWith, out IEnumerable<Face> featureFaces, out List<Face> connection, out bool isGap)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The points where the line meets the faces of this shell.
        /// </summary>
        public GeoPoint[] GetLineIntersection(GeoPoint location, GeoVector direction)
        {
            return faces.SelectMany(f => f.GetLineIntersection(location, direction)).ToArray();
        }
        /// <summary>
        /// The curves where the plane cuts the faces of this shell.
        /// </summary>
        public ICurve[] GetPlaneIntersection(PlaneSurface pl)
        {
            return faces.SelectMany(f => f.GetPlaneIntersection(pl)).ToArray();
        }
        public bool Repair()
        {
            throw new NotImplementedException();
        }
        internal void SetFaceSurfaceLabels(Face face, SurfaceLabelSet labels)
        {
            using (new ChangingAttribute(this, "SurfaceLabels", face.SurfaceLabels))
            {
                face.SetSurfaceLabelsCore(labels);
            }
        }
        public void SplitPeriodicFaces()
        {
            throw new NotImplementedException();
        }
        public bool TryConnectOpenEdges()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The volume enclosed by this (closed, outward oriented) shell: the sum of the divergence theorem
        /// contributions of its faces, each computed in closed form for its kind of surface.
        /// </summary>
        public double Volume(double precision)
        {
            double sum = 0.0;
            foreach (Face face in faces)
            {
                double volume;
                if (IxviToTryPlanarFaceVolume(face, out volume)
                    || IxviToTryCylindricalFaceVolume(face, out volume)
                    || IxviToTryConicalFaceVolume(face, out volume)
                    || IxviToTrySphericalFaceVolume(face, out volume)
                    || IxviToTryToroidalFaceVolume(face, out volume)
                    || IxviToTryLinearExtrusionFaceVolume(face, out volume)
                    || IxviToTryRectangularEllipseRevolutionVolume(face, out volume)
                    || IxviToTryTrimmedEllipseRevolutionVolume(face, out volume)
                    || IxviToTryRectangularPolynomialNurbsFaceVolume(face, out volume))
                {
                    sum += volume;
                }
                else
                {
                    sum += GeneralFaceVolume(face, precision);
                }
            }
            return sum;
        }
        /// <summary>
        /// The divergence theorem contribution of a face on a surface without a closed form.
        /// </summary>
        private static double GeneralFaceVolume(Face face, double precision)
        {
            throw new NotImplementedException();
        }
        private static int GetMaxThickIntersectionEdgeAttempts()
        {
            int max = thickIntersectionEdgeBudgetOverride ?? DefaultMaxThickIntersectionEdgeAttempts;
            return Math.Max(0, Math.Min(max, HardMaxThickIntersectionEdgeAttempts));
        }
        private static void ResetThickIntersectionAttemptBudget(string reason)
        {
            thickIntersectionEdgeAttempts = 0;
            thickIntersectionRejectedPairs = null;
        }
        private Shell GetRawOffset(double dist, Dictionary<Edge, Edge> edgeMap)
        {
            throw new NotImplementedException();
        }
        private static bool IxviToNurbsHasUniformWeights(NurbsSurface surface)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The integration breaks in [low, high]: both ends and the distinct knots strictly between them, ascending.
        /// </summary>
        private static double[] IxviToNurbsIntegrationBreaks(double[] knots, double low, double high)
        {
            if (knots == null || !(high > low)) return null;
            SortedSet<double> res = new SortedSet<double> { low, high };
            foreach (double k in knots)
            {
                if (k > low && k < high) res.Add(k);
            }
            return res.ToArray();
        }
        private static bool IxviToNurbsOutlineIsRectangle(Face face, BoundingRect bounds)
        {
            throw new NotImplementedException();
        }
        private static double IxviToReplacementValidationTolerance(Face face1, Face face2, double precision)
        {
            throw new NotImplementedException();
        }
        private static double IxviToTryEvaluateRectangularEllipseRevolutionVolume(SurfaceOfRevolution revolution, BoundingRect bounds, int order, double[] nodes, double[] weights)
        {
            throw new NotImplementedException();
        }
        private Face MakeThickConnectingFace(Edge outer, Edge inner, Dictionary<string, Edge> connectingEdges)
        {
            throw new NotImplementedException();
        }
        private Face TryMakePlanarCornerThickRim(Edge outer, Edge inner, Dictionary<string, Edge> connectingEdges)
        {
            throw new NotImplementedException();
        }
        private static void OrientFaces(Set<Face> ready, SortedDictionary<Edge, Face> edgeFaces)
        {
            throw new NotImplementedException();
        }
        private static ICurve2D TryGetCurve2D(Edge edge, Face face)
        {
            throw new NotImplementedException();
        }
        private static bool TryOrientSharedEdgeOnFace(Edge shared, Face face, Edge original, double precision, string context)
        {
            throw new NotImplementedException();
        }
        private static bool TryValidateSharedEdgeReplacement(Face face1, Face face2, double precision, string context)
        {
            throw new NotImplementedException();
        }
        private static bool TryValidateSharedEdgeSameParameter(Edge shared, Face face1, Face face2, double precision, string context)
        {
            throw new NotImplementedException();
        }
    }
}
