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
            toReplace.DisconnectAllEdges();
            SetFaces(faces.Where(f => f != toReplace).Concat(replaceWith).ToArray());
            ConnectFaces(faces, precision);
            RecalcEdges();
        }
        public bool AddAndRemoveFaces(IEnumerable<Face> toAdd, IEnumerable<Face> toRemove)
        {
            HashSet<Face> remove = new HashSet<Face>(toRemove ?? new Face[0]);
            foreach (Face face in remove) face.DisconnectAllEdges();
            SetFaces(faces.Where(f => !remove.Contains(f)).Concat(toAdd ?? new Face[0]).ToArray());
            ConnectFaces(faces, Precision.eps);
            RecalcEdges();
            return !HasOpenEdgesExceptPoles();
        }
        public bool AddIntegratedFace(Face face, bool connect)
        {
            if (face == null || Array.IndexOf(faces, face) >= 0) return false;
            SetFaces(faces.Concat(new Face[] { face }).ToArray());
            if (connect) ConnectFaces(faces, Precision.eps);
            RecalcEdges();
            return true;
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
            return Clone(new Dictionary<Edge, Edge>(), new Dictionary<Vertex, Vertex>(), new Dictionary<Face, Face>());
        }
        internal Shell Clone(Dictionary<Edge, Edge> clonedEdges)
        {
            return Clone(clonedEdges, new Dictionary<Vertex, Vertex>(), new Dictionary<Face, Face>());
        }
        public Shell Clone(Dictionary<Edge, Edge> clonedEdges, Dictionary<Vertex, Vertex> clonedVertices, Dictionary<Face, Face> clonedFaces)
        {
            Shell res = Construct();
            Face[] cloned = new Face[faces.Length];
            for (int i = 0; i < faces.Length; i++)
            {
                cloned[i] = faces[i].Clone(clonedEdges, clonedVertices);
                clonedFaces[faces[i]] = cloned[i];
            }
            res.SetFaces(cloned);
            foreach (Edge edge in res.Edges)
            {
                if (edge.PrimaryFace == null && edge.SecondaryFace != null) edge.RemovePrimaryFace();
            }
            res.name = name;
            res.CopyAttributes(this);
            res.colorDef = colorDef;
            res.transparency = transparency;
            res.orientedAndSeamless = orientedAndSeamless;
            res.State = State;
            if (featureAxis != null) res.featureAxis = featureAxis.CloneObjects();
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Shell copy = (Shell)((Shell)toCopyFrom).Clone();
            using (new Changing(this))
            {
                SetFaces(copy.faces);
            }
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
            return export.ExportShell(this, topLevel);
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
            Dictionary<Edge, Edge> clonedEdges = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> clonedVertices = new Dictionary<Vertex, Vertex>();
            Face[] res = part.Select(f => f.Clone(clonedEdges, clonedVertices)).ToArray();
            foreach (Edge edge in clonedEdges.Values)
            {
                if (edge.PrimaryFace == null && edge.SecondaryFace != null) edge.RemovePrimaryFace();
            }
            return res;
        }
        public override void Modify(ModOp m)
        {
            using (new Changing(this))
            {
                foreach (Edge edge in Edges) edge.Curve3D?.Modify(m);
                foreach (Vertex vertex in Vertices) vertex.Position = m * vertex.Position;
                foreach (Face face in faces) face.ModifySurfaceOnly(m);
                if (featureAxis != null)
                {
                    foreach (IGeoObject go in featureAxis) go.Modify(m);
                }
            }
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
            if (toClose == null || toClose.Length == 0) return false;
            List<Face> added = new List<Face>();
            foreach (Path path in Path.FromSegments(toClose.Where(e => e.Curve3D != null).Select(e => e.Curve3D.Clone())))
            {
                Face face = path.IsClosed ? Make3D.MakeFace(path, null) : null;
                if (face == null) return false;
                added.Add(face);
            }
            SetFaces(faces.Concat(added).ToArray());
            ConnectFaces(faces, Precision.eps);
            RecalcEdges();
            // the new faces take the orientation of their neighbours
            foreach (Face face in added)
            {
                Edge shared = face.AllEdges.FirstOrDefault(e => e.OtherFace(face) != null && !added.Contains(e.OtherFace(face)));
                if (shared != null && shared.Forward(face) == shared.Forward(shared.OtherFace(face))) face.MakeInverseOrientation();
            }
            return !HasOpenEdgesExceptPoles();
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
            BoundingCube ext = BoundingCube.EmptyBoundingCube;
            foreach (Face face in faces) ext.MinMax(face.GetBoundingCube());
            double tol = Math.Max(Math.Max(precision, maxGap), ext.IsEmpty ? 0.0 : ext.Size * 1e-9);
            List<Edge> open = faces.SelectMany(f => f.AllEdges).Distinct().Where(e => e.PrimaryFace != null && e.SecondaryFace == null && e.Curve3D != null && !e.IsSingular()).ToList();
            for (int i = 0; i < open.Count; i++)
            {
                Edge a = open[i];
                if (a.SecondaryFace != null || a.PrimaryFace == null) continue;
                for (int j = i + 1; j < open.Count; j++)
                {
                    Edge b = open[j];
                    if (b.SecondaryFace != null || b.PrimaryFace == null) continue;
                    if (!SameEdgeGeometry(a.Curve3D, b.Curve3D, tol, out bool sameDirection)) continue;
                    Face other = b.PrimaryFace;
                    ICurve2D curve2d = b.PrimaryCurve2D;
                    bool forward = b.Forward(other);
                    a.SetSecondary(other, curve2d, sameDirection ? forward : !forward);
                    other.IxviToReplaceBoundaryEdgeReference(b, a);
                    Vertex bStart = sameDirection ? b.Vertex1 : b.Vertex2, bEnd = sameDirection ? b.Vertex2 : b.Vertex1;
                    b.DisconnectFromVertices();
                    b.RemovePrimaryFace();
                    if (a.Vertex1 != null && bStart != null && bStart != a.Vertex1) a.Vertex1.MergeWith(bStart);
                    if (a.Vertex2 != null && bEnd != null && bEnd != a.Vertex2) a.Vertex2.MergeWith(bEnd);
                    other.ClearVertices();
                    if (other == a.PrimaryFace) other.NormalizeSeamOrder();
                    break;
                }
            }
            foreach (Face face in faces) face.ClearVertices();
            if (faces.Length > 0 && faces[0].Owner is Shell sh) sh.RecalcEdges();
        }
        public static HashSet<Face> ConnectedSameGeometryFaces(IEnumerable<Face> faces)
        {
            HashSet<Face> res = new HashSet<Face>(faces);
            Queue<Face> toVisit = new Queue<Face>(res);
            while (toVisit.Count > 0)
            {
                Face face = toVisit.Dequeue();
                foreach (Edge edge in face.AllEdges)
                {
                    Face other = edge.OtherFace(face);
                    if (other != null && !res.Contains(other) && face.SameSurface(other))
                    {
                        res.Add(other);
                        toVisit.Enqueue(other);
                    }
                }
            }
            return res;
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
            TryConnectOpenEdges();
            if (!HasOpenEdgesExceptPoles()) AssertOutwardOrientation();
            return !HasOpenEdgesExceptPoles();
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
            ConnectFaces(faces, Precision.eps);
            RecalcEdges();
            return !HasOpenEdgesExceptPoles();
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
            // divergence theorem: 1/3 of the integral of p·(du×dv) over the (u,v) triangles of the face
            double sum = 0.0;
            // the quadrature is exact enough on a coarse triangulation; a finer one only costs time
            BoundingCube ext = face.GetBoundingCube();
            if (!ext.IsEmpty) precision = Math.Max(precision, ext.Size * 1e-3);
            face.GetTriangulation(precision, out GeoPoint[] _, out GeoPoint2D[] uv, out int[] indices, out BoundingCube _);
            if (uv == null || indices == null) return 0.0;
            ISurface surface = face.Surface;
            for (int t = 0; t + 2 < indices.Length; t += 3)
            {
                sum += IntegrateOverUVTriangle(uv[indices[t]], uv[indices[t + 1]], uv[indices[t + 2]], p =>
                {
                    surface.DerivationAt(p, out GeoPoint loc, out GeoVector du, out GeoVector dv);
                    return ((loc - GeoPoint.Origin) * (du ^ dv)) / 3.0;
                });
            }
            return sum;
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
            KeyValuePair<Edge, Face> first = edgeFaces.First();
            edgeFaces.Remove(first.Key);
            Edge edge = first.Key;
            Face face = first.Value;
            if (face == null || ready.Contains(face)) return;
            Face orientedFace = edge.OtherFace(face);
            if (orientedFace == null || !ready.Contains(orientedFace)) return;
            if (edge.Forward(orientedFace) == edge.Forward(face)) face.MakeInverseOrientation();
            ready.Add(face);
            foreach (Edge next in face.AllEdges)
            {
                if (next.IsPeriodicEdge || next.IsSingular()) continue;
                Face other = next.OtherFace(face);
                if (other != null && !ready.Contains(other)) edgeFaces[next] = other;
            }
        }
        private static ICurve2D TryGetCurve2D(Edge edge, Face face)
        {
            try
            {
                return edge?.Curve2D(face);
            }
            catch
            {
                return null;
            }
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
            /// <summary>
        /// True if the two curves are the same within tol (same or opposite direction, given in sameDirection).
        /// </summary>
        internal static bool SameEdgeGeometry(ICurve a, ICurve b, double tol, out bool sameDirection)
        {
            sameDirection = true;
            bool same = (a.StartPoint | b.StartPoint) <= tol && (a.EndPoint | b.EndPoint) <= tol;
            bool opposite = (a.StartPoint | b.EndPoint) <= tol && (a.EndPoint | b.StartPoint) <= tol;
            if (!same && !opposite) return false;
            double midTol = Math.Max(tol * 10.0, a.Length * 1e-6);
            GeoPoint am = a.PointAt(0.5);
            // the nearest point within the curve: two arcs of one circle with the same ends are different edges
            if ((b.PointAt(Math.Max(0.0, Math.Min(1.0, b.PositionOf(am)))) | am) > midTol && (b.PointAt(0.5) | am) > midTol) return false;
            if (same && opposite)
            {   // closed curves: the direction decides
                sameDirection = a.StartDirection * b.StartDirection >= 0.0;
            }
            else sameDirection = same;
            return true;
        }
        /// <summary>
        /// The integral of f over the (u,v) triangle (signed: positive for a counterclockwise triangle), by the 7 point rule of degree 5.
        /// </summary>
        internal static double IntegrateOverUVTriangle(GeoPoint2D a, GeoPoint2D b, GeoPoint2D c, Func<GeoPoint2D, double> f)
        {
            double area = ((b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x)) / 2.0;
            if (area == 0.0) return 0.0;
            GeoPoint2D At(double l1, double l2, double l3) => new GeoPoint2D(l1 * a.x + l2 * b.x + l3 * c.x, l1 * a.y + l2 * b.y + l3 * c.y);
            const double a1 = 0.059715871789770, b1 = 0.470142064105115, w1 = 0.132394152788506;
            const double a2 = 0.797426985353087, b2 = 0.101286507323456, w2 = 0.125939180544827;
            double sum = 0.225 * f(At(1.0 / 3.0, 1.0 / 3.0, 1.0 / 3.0));
            sum += w1 * (f(At(a1, b1, b1)) + f(At(b1, a1, b1)) + f(At(b1, b1, a1)));
            sum += w2 * (f(At(a2, b2, b2)) + f(At(b2, a2, b2)) + f(At(b2, b2, a2)));
            return area * sum;
        }
            public override bool HitTest(ref BoundingCube cube, double precision)
        {
            foreach (Face face in faces)
            {
                if (face.HitTest(ref cube, precision)) return true;
            }
            return false;
        }
        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            if (onlyInside) return faces.All(f => f.HitTest(projection, rect, true));
            return faces.Any(f => f.HitTest(projection, rect, false));
        }
        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            return HitTest(area.Projection, area.Area, onlyInside);
        }
        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            double res = double.MaxValue;
            foreach (Face face in faces) res = Math.Min(res, face.Position(fromHere, direction, precision));
            return res;
        }
    }
}
