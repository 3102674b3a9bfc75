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
            set { if (faces == null) colorDef = value; else SetTopLevel(value, true); }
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
            // as ReplaceFace and AddAndRemoveFaces: the neighbours' edges along the face become open
            face.DisconnectAllEdges();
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
            if (clonedVertices == null) clonedVertices = new Dictionary<Vertex, Vertex>(); // one map for all faces: their clones share the vertices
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
            info.AddValue("Faces", faces);
            info.AddValue("Name", name);
            info.AddValue("ColorDef", colorDef);
            info.AddValue("Transparency", transparency);
            info.AddValue("FeatureAxis", featureAxis);
            info.AddValue("OrientedAndSeamless", orientedAndSeamless);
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
        /// <summary>
        /// Paints the copies of the faces as parts of this shell, so that a colour by layer or by block is resolved through it.
        /// </summary>
        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            foreach (IGeoObject face in Decompose())
            {
                face.Owner = this;
                face.PaintTo3D(paintTo3D);
            }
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
            return CombineConnectedFaces(null, canCombine, Precision.eps);
        }
        /// <summary>
        /// Merges neighbouring faces on the same surface (with the same orientation) into one face across their
        /// common edges; only faces accepted by <paramref name="canCombine"/> (all, if null) take part. The first
        /// face of each group (in the order of the shell) is kept and takes over the boundary of the others.
        /// <paramref name="mapping"/> (if given) is updated so that its values are the faces that are left.
        /// Unless <paramref name="keepEdges"/>, consecutive edges of a merged face that continue each other
        /// between the same two faces are joined. Returns the number of faces removed.
        /// </summary>
        public int CombineConnectedFaces(Dictionary<Face, Face> mapping, Func<Face, bool> canCombine, double precision, bool keepEdges = false)
        {
            HashSet<Face> visited = new HashSet<Face>();
            Dictionary<Face, Face> mergedInto = new Dictionary<Face, Face>();
            List<Face> merged = new List<Face>();
            foreach (Face first in faces)
            {
                if (visited.Contains(first) || (canCombine != null && !canCombine(first)) || first.AllEdges.Any(e => e.IsSeam())) continue;
                visited.Add(first);
                ISurface surface = first.Surface;
                double uvTol = Math.Max(precision, first.Domain.Size * 1e-6);
                // each face of the group with the map of its (u,v) system into the one of the first face
                Dictionary<Face, ModOp2D> toFirst = new Dictionary<Face, ModOp2D> { { first, ModOp2D.Identity } };
                Queue<Face> toVisit = new Queue<Face>();
                toVisit.Enqueue(first);
                while (toVisit.Count > 0)
                {
                    Face face = toVisit.Dequeue();
                    foreach (Edge edge in face.AllEdges)
                    {
                        Face other = edge.OtherFace(face);
                        if (other == null || visited.Contains(other) || (canCombine != null && !canCombine(other)) || other.AllEdges.Any(e => e.IsSeam())) continue;
                        if (!other.Surface.SameGeometry(other.Domain, surface, first.Domain, precision, out ModOp2D m) || !(m.Determinant > 0.0)) continue;
                        ICurve2D onFace = edge.Curve2D(face), onOther = edge.Curve2D(other);
                        if (onFace == null || onOther == null) continue;
                        // the common edge must lie on itself in the (u,v) system of the first face (periodic surfaces: up to whole periods)
                        GeoVector2D offset = toFirst[face] * onFace.StartPoint - m * onOther.EndPoint;
                        if (surface.IsUPeriodic && surface.UPeriod > 0.0) offset.x -= Math.Round(offset.x / surface.UPeriod) * surface.UPeriod;
                        if (surface.IsVPeriodic && surface.VPeriod > 0.0) offset.y -= Math.Round(offset.y / surface.VPeriod) * surface.VPeriod;
                        m = ModOp2D.Translate(toFirst[face] * onFace.StartPoint - m * onOther.EndPoint - offset) * m;
                        if (offset.Length > uvTol || ((toFirst[face] * onFace.EndPoint) | (m * onOther.StartPoint)) > uvTol) continue;
                        visited.Add(other);
                        toFirst[other] = m;
                        toVisit.Enqueue(other);
                    }
                }
                if (toFirst.Count < 2) continue;
                // the edges between two faces of the group vanish, the others make the loops of the merged face
                List<Edge> inner = new List<Edge>();
                List<Tuple<Edge, Face, ICurve2D>> uses = new List<Tuple<Edge, Face, ICurve2D>>();
                foreach (Face face in toFirst.Keys)
                {
                    foreach (Edge edge in face.AllEdges)
                    {
                        Face other = edge.OtherFace(face);
                        if (other != null && toFirst.ContainsKey(other))
                        {
                            if (!inner.Contains(edge)) inner.Add(edge);
                        }
                        else uses.Add(Tuple.Create(edge, face, edge.Curve2D(face)?.GetModified(toFirst[face])));
                    }
                }
                List<Edge[]> loops = new List<Edge[]>();
                List<double> areas = new List<double>();
                bool ok = uses.All(u => u.Item3 != null);
                while (ok && uses.Count > 0)
                {
                    List<Tuple<Edge, Face, ICurve2D>> loop = new List<Tuple<Edge, Face, ICurve2D>> { uses[0] };
                    uses.RemoveAt(0);
                    while (true)
                    {
                        Tuple<Edge, Face, ICurve2D> last = loop[loop.Count - 1];
                        Vertex end = last.Item1.EndVertex(last.Item2);
                        Tuple<Edge, Face, ICurve2D> next = null;
                        double best = uvTol;
                        foreach (Tuple<Edge, Face, ICurve2D> use in uses.Concat(new[] { loop[0] }))
                        {
                            if (end != null && use.Item1.StartVertex(use.Item2) != end) continue;
                            double d = last.Item3.EndPoint | use.Item3.StartPoint;
                            if (d <= best)
                            {
                                best = d;
                                next = use;
                            }
                        }
                        if (next == null) ok = false;
                        if (next == null || next == loop[0]) break;
                        loop.Add(next);
                        uses.Remove(next);
                    }
                    loops.Add(loop.Select(t => t.Item1).ToArray());
                    areas.Add(Shapes.Border.SignedArea(loop.Select(t => t.Item3).ToArray()));
                }
                // one outline (counterclockwise), the others are holes
                if (!ok || areas.Count(a => a > 0.0) != 1) continue;
                int outer = areas.FindIndex(a => a > 0.0);
                foreach (Edge edge in inner)
                {
                    edge.DisconnectFromVertices();
                    edge.RemoveSecondaryFace();
                    edge.RemovePrimaryFace();
                }
                foreach (KeyValuePair<Face, ModOp2D> item in toFirst)
                {
                    if (item.Key == first) continue;
                    foreach (Edge edge in item.Key.AllEdges) edge.ReplaceFace(item.Key, first, item.Value);
                    mergedInto[item.Key] = first;
                }
                first.Set(surface, loops[outer], loops.Where((l, i) => i != outer).ToArray(), first.OrientedOutward, false);
                merged.Add(first);
            }
            if (mergedInto.Count == 0) return 0;
            SetFaces(faces.Where(f => !mergedInto.ContainsKey(f)).ToArray());
            if (!keepEdges)
            {
                foreach (Face face in merged)
                {
                    while (face.JoinFirstContinuingEdges(precision, false)) { }
                }
            }
            RecalcEdges();
            RecalcVertices();
            if (mapping != null)
            {
                foreach (Face key in mapping.Keys.ToArray())
                {
                    if (mapping[key] != null && mergedInto.TryGetValue(mapping[key], out Face into)) mapping[key] = into;
                }
            }
            return mergedInto.Count;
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
        /// <summary>
        /// Splits the given faces (a hole, pocket or boss) off this shell: <paramref name="featureFaces"/> are the faces of
        /// the feature, <paramref name="connection"/> new faces on the surfaces of the neighbouring faces which close each
        /// boundary loop of the feature (oriented like the neighbouring face), <paramref name="isGap"/> is true if the feature
        /// lies on the inner side of them (material removed). False if the boundary does not make such closed loops.
        /// </summary>
        public bool FeatureFromFaces(IEnumerable<Face> startWith, out IEnumerable<Face> featureFaces, out List<Face> connection, out bool isGap)
        {
            HashSet<Face> feature = new HashSet<Face>(startWith.Where(f => f != null && Array.IndexOf(faces, f) >= 0));
            featureFaces = feature.ToArray();
            connection = new List<Face>();
            isGap = false;
            if (feature.Count == 0 || feature.Count == faces.Length) return false;
            // the boundary edges of the feature, grouped by the surface of the face beside them
            List<Tuple<Face, List<ICurve>>> groups = new List<Tuple<Face, List<ICurve>>>();
            bool InHoleOf(Face face, Edge edge) => Enumerable.Range(0, face.HoleCount).Any(i => face.HoleEdges(i).Contains(edge));
            bool held = true;
            foreach (Edge edge in feature.SelectMany(f => f.AllEdges).Distinct())
            {
                Face outside = feature.Contains(edge.PrimaryFace) ? edge.SecondaryFace : edge.PrimaryFace;
                if (outside == null && (!feature.Contains(edge.PrimaryFace) || !feature.Contains(edge.SecondaryFace))) return false;
                if (outside == null || feature.Contains(outside) || edge.Curve3D == null) continue;
                held &= InHoleOf(outside, edge);
                Tuple<Face, List<ICurve>> group = groups.FirstOrDefault(g => g.Item1 == outside || g.Item1.SameSurface(outside));
                if (group == null) groups.Add(group = Tuple.Create(outside, new List<ICurve>()));
                group.Item2.Add(edge.Curve3D.Clone());
            }
            if (groups.Count == 0) return false;
            foreach (Tuple<Face, List<ICurve>> group in groups)
            {
                foreach (Path loop in Path.FromSegments(group.Item2))
                {
                    if (!loop.IsClosed || !held)
                    {
                        // a face picked on a pocket or boss (its floor) stands for all of it: the faces beside it are
                        // taken, up to the faces that hold the feature in a hole of theirs (a round floor's boundary
                        // closes on the wall around it, which holds it in no hole)
                        HashSet<Face> grown = new HashSet<Face>(feature);
                        Queue<Face> toVisit = new Queue<Face>(feature);
                        while (toVisit.Count > 0)
                        {
                            Face face = toVisit.Dequeue();
                            foreach (Edge edge in face.AllEdges)
                            {
                                Face other = edge.OtherFace(face);
                                if (other != null && !InHoleOf(other, edge) && grown.Add(other)) toVisit.Enqueue(other);
                            }
                        }
                        return grown.Count > feature.Count && FeatureFromFaces(grown, out featureFaces, out connection, out isGap);
                    }
                    Face cap = Face.MakeFace(group.Item1.Surface.Clone(), loop.Curves);
                    cap.OrientedOutward = group.Item1.OrientedOutward;
                    connection.Add(cap);
                }
            }
            // the feature point farthest from the first cap decides on which side of it the feature lies
            Face first = connection[0];
            GeoPoint2D capUv = first.Area.GetSomeInnerPoint();
            GeoPoint capPoint = first.Surface.PointAt(capUv);
            GeoVector normal = first.Surface.GetNormal(capUv).Normalized;
            double side = 0.0;
            foreach (Face face in feature)
            {
                double d = (face.Surface.PointAt(face.Area.GetSomeInnerPoint()) - capPoint) * normal;
                if (Math.Abs(d) > Math.Abs(side)) side = d;
            }
            isGap = side < 0.0;
            return side != 0.0;
        }
        /// <summary>
        /// The points where the line meets the faces of this shell.
        /// </summary>
        public GeoPoint[] GetLineIntersection(GeoPoint location, GeoVector direction)
        {
            return faces.SelectMany(f => f.GetLineIntersection(location, direction)).ToArray();
        }
        /// <summary>
        /// The curves where the plane cuts the faces of this shell; an edge in the plane (cut from both its faces) once.
        /// </summary>
        public ICurve[] GetPlaneIntersection(PlaneSurface pl)
        {
            List<ICurve> res = new List<ICurve>();
            foreach (ICurve c in faces.SelectMany(f => f.GetPlaneIntersection(pl))) if (!res.Any(r => Curves.SameGeometry(r, c, Precision.eps, out _))) res.Add(c);
            return res.ToArray();
        }
        public bool Repair()
        {
            TryConnectOpenEdges();
            if (!HasOpenEdgesExceptPoles()) AssertOutwardOrientation();
            return !HasOpenEdgesExceptPoles();
        }
        internal void SetFaceSurfaceLabels(Face face, SurfaceLabelSet labels)
        {
            // The model listens to the solid that owns this shell, not to the shell: the change is noted there (or here
            // for a shell of its own), and its undo copies back the solid or shell as it was, with its labels.
            using (new Changing(Owner as Solid ?? (IGeoObjectImpl)this, "SurfaceLabels"))
            {
                face.SetSurfaceLabelsCore(labels);
            }
        }
        /// <summary>
        /// Splits each face that closes round a periodic surface (it uses a seam edge on both sides) at half the period
        /// into two faces, which share the former seam and a new edge along the split line.
        /// </summary>
        public void SplitPeriodicFaces()
        {
            bool splitAny = true;
            while (splitAny)
            {
                splitAny = false;
                foreach (Face face in faces)
                {
                    if (!face.AllEdges.Any(e => e.IsSeam())) continue;
                    Face[] halves = SplitAtHalfPeriod(face);
                    if (halves == null) continue;
                    SetFaces(faces.Where(f => f != face).Concat(halves).ToArray());
                    splitAny = true;
                    break;
                }
            }
        }
        /// <summary>
        /// The two halves of a face that closes round its periodic surface, split along u (or v) = start + period / 2;
        /// null if the face does not go round or the split line crosses a pole.
        /// </summary>
        private static Face[] SplitAtHalfPeriod(Face face)
        {
            ISurface surface = face.Surface;
            BoundingRect dom = face.Domain;
            bool inU = surface.IsUPeriodic && dom.Width >= surface.UPeriod * (1.0 - 1e-6);
            if (!inU && !(surface.IsVPeriodic && dom.Height >= surface.VPeriod * (1.0 - 1e-6))) return null;
            double at = inU ? dom.Left + surface.UPeriod / 2.0 : dom.Bottom + surface.VPeriod / 2.0;
            double tol = Math.Max(1e-9, dom.Size * 1e-7);
            double Across(GeoPoint2D p) => inU ? p.x : p.y;
            double Along(GeoPoint2D p) => inU ? p.y : p.x;
            GeoPoint2D OnLine(double t) => inU ? new GeoPoint2D(at, t) : new GeoPoint2D(t, at);
            Line2D line = new Line2D(OnLine((inU ? dom.Bottom : dom.Left) - dom.Size), OnLine((inU ? dom.Top : dom.Right) + dom.Size));
            // the edges crossing the split line are split there (in this face and in their other face)
            foreach (Edge edge in face.AllEdges.Distinct().ToArray())
            {
                if (edge.IsSeam()) continue;
                ICurve2D c2d = edge.Curve2D(face);
                SortedList<double, Vertex> splitAt = new SortedList<double, Vertex>();
                foreach (GeoPoint2DWithParameter ip in c2d.Intersect(line))
                {
                    if (ip.par1 <= 1e-7 || ip.par1 >= 1.0 - 1e-7 || (c2d.PointAt(ip.par1) | c2d.StartPoint) < tol || (c2d.PointAt(ip.par1) | c2d.EndPoint) < tol) continue;
                    if (edge.IsSingular()) return null;
                    double pos = edge.Curve3D.PositionOf(surface.PointAt(ip.p));
                    if (pos > 1e-7 && pos < 1.0 - 1e-7 && !splitAt.ContainsKey(pos)) splitAt.Add(pos, new Vertex(edge.Curve3D.PointAt(pos)));
                }
                if (splitAt.Count > 0) edge.Split(splitAt, Precision.eps);
            }
            // the uses of the edges (with their 2d curves) on either side of the line
            List<Tuple<Edge, ICurve2D, bool>> low = new List<Tuple<Edge, ICurve2D, bool>>(), high = new List<Tuple<Edge, ICurve2D, bool>>();
            List<Tuple<double, Vertex>> onLine = new List<Tuple<double, Vertex>>();
            foreach (Edge[] loop in new Edge[][] { face.OutlineEdges }.Concat(Enumerable.Range(0, face.HoleCount).Select(i => face.HoleEdges(i))))
            {
                List<ICurve2D> used = new List<ICurve2D>();
                foreach (Edge edge in loop)
                {
                    ICurve2D c2d = edge.Curve2D(face, used.ToArray());
                    used.Add(c2d);
                    Tuple<Edge, ICurve2D, bool> use = Tuple.Create(edge, c2d, edge.Forward(face, c2d));
                    if (Across(c2d.PointAt(0.5)) < at) low.Add(use);
                    else high.Add(use);
                    if (Math.Abs(Across(c2d.StartPoint) - at) < tol) onLine.Add(Tuple.Create(Along(c2d.StartPoint), use.Item3 ? edge.Vertex1 : edge.Vertex2));
                }
            }
            onLine.Sort((a, b) => a.Item1.CompareTo(b.Item1));
            if (onLine.Count < 2 || onLine.Count % 2 != 0) return null;
            // new edges along the line between the points where it enters and leaves the face
            for (int i = 0; i + 1 < onLine.Count; i += 2)
            {
                Line2D up = new Line2D(OnLine(onLine[i].Item1), OnLine(onLine[i + 1].Item1));
                Edge edge = new Edge(surface.Make3dCurve(up), onLine[i].Item2, onLine[i + 1].Item2);
                Line2D down = (Line2D)up.Clone();
                down.Reverse();
                // the lower side has the line on its right (u split) or left (v split) when running counterclockwise
                low.Add(Tuple.Create(edge, inU ? (ICurve2D)up : down, inU));
                high.Add(Tuple.Create(edge, inU ? (ICurve2D)down : up, !inU));
            }
            foreach (Edge edge in face.AllEdges.Distinct())
            {
                edge.RemoveFace(face);
                edge.RemoveFace(face);
            }
            Face[] res = new Face[2];
            for (int side = 0; side < 2; side++)
            {
                List<Tuple<Edge, ICurve2D, bool>> uses = side == 0 ? low : high;
                Face half = Face.Construct();
                half.CopyAttributes(face);
                half.ColorDef = face.ColorDef;
                foreach (Tuple<Edge, ICurve2D, bool> use in uses) use.Item1.SetFace(half, use.Item2, use.Item3);
                // chain the uses to loops in (u,v): the counterclockwise one is the outline
                List<Edge[]> loops = new List<Edge[]>();
                List<double> areas = new List<double>();
                while (uses.Count > 0)
                {
                    List<Tuple<Edge, ICurve2D, bool>> loop = new List<Tuple<Edge, ICurve2D, bool>> { uses[0] };
                    uses.RemoveAt(0);
                    while (true)
                    {
                        Tuple<Edge, ICurve2D, bool> next = uses.OrderBy(u => u.Item2.StartPoint | loop[loop.Count - 1].Item2.EndPoint).FirstOrDefault();
                        if (next == null || (next.Item2.StartPoint | loop[loop.Count - 1].Item2.EndPoint) > (loop[0].Item2.StartPoint | loop[loop.Count - 1].Item2.EndPoint)) break;
                        loop.Add(next);
                        uses.Remove(next);
                    }
                    loops.Add(loop.Select(t => t.Item1).ToArray());
                    areas.Add(Shapes.Border.SignedArea(loop.Select(t => t.Item2).ToArray()));
                }
                int outer = areas.IndexOf(areas.Max());
                half.Set(side == 0 ? surface : surface.Clone(), loops[outer], loops.Where((l, i) => i != outer).ToArray(), face.OrientedOutward, false);
                res[side] = half;
            }
            return res;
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
        /// <summary>
        /// Each face offset on its own by dist (along its normal); the offset faces are then connected along the offsets of
        /// their common source edges (see <see cref="IxviToConnectRawOffsetOpenEdgesByHistory"/>). edgeMap gets for each
        /// source edge the offset edge made from it (for an edge between two faces the one of the first face).
        /// </summary>
        private Shell GetRawOffset(double dist, Dictionary<Edge, Edge> edgeMap)
        {
            IxviToRawOffsetEdgeHistory history = new IxviToRawOffsetEdgeHistory();
            List<Face> offsetFaces = new List<Face>();
            foreach (Face face in faces)
            {
                Face offset = face.GetOffset(dist, new Dictionary<Vertex, Vertex>());
                if (offset == null) continue;
                Edge[] sourceEdges = face.AllEdges, offsetEdges = offset.AllEdges;
                // GetOffset keeps the edges of the face in their order
                for (int i = 0; i < sourceEdges.Length && sourceEdges.Length == offsetEdges.Length; i++)
                {
                    if (!history.BySourceEdge.TryGetValue(sourceEdges[i], out List<IxviToRawOffsetEdgeHistoryEntry> entries)) history.BySourceEdge[sourceEdges[i]] = entries = new List<IxviToRawOffsetEdgeHistoryEntry>();
                    if (entries.Any(e => e.OffsetEdge == offsetEdges[i])) continue;
                    entries.Add(new IxviToRawOffsetEdgeHistoryEntry { OffsetEdge = offsetEdges[i], OffsetFace = offset });
                    if (!edgeMap.ContainsKey(sourceEdges[i])) edgeMap[sourceEdges[i]] = offsetEdges[i];
                }
                offsetFaces.Add(offset);
            }
            Shell res = MakeShell(offsetFaces.ToArray());
            TraceRawOffsetEdgeHistory(history, "GetRawOffset", Precision.eps);
            IxviToConnectRawOffsetOpenEdgesByHistory(history, Precision.eps);
            res.RecalcEdges();
            return res;
        }
        private static bool IxviToNurbsHasUniformWeights(NurbsSurface surface)
        {
            double[,] weights = surface.Weights;
            if (weights == null) return true;
            double first = weights[0, 0];
            foreach (double w in weights)
            {
                if (Math.Abs(w - first) > 1e-12 * Math.Abs(first)) return false;
            }
            return true;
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
        /// <summary>
        /// True if every outline edge of the face runs (in uv) along one side of the bounds rectangle.
        /// </summary>
        private static bool IxviToNurbsOutlineIsRectangle(Face face, BoundingRect bounds)
        {
            double tol = Math.Max(1e-12, (bounds.Width + bounds.Height) * 1e-9);
            foreach (Edge edge in face.OutlineEdges)
            {
                ICurve2D c2d = edge.Curve2D(face);
                if (c2d == null) return false;
                GeoPoint2D[] p = { c2d.StartPoint, c2d.PointAt(0.5), c2d.EndPoint };
                if (!p.All(q => Math.Abs(q.x - bounds.Left) <= tol) && !p.All(q => Math.Abs(q.x - bounds.Right) <= tol)
                    && !p.All(q => Math.Abs(q.y - bounds.Bottom) <= tol) && !p.All(q => Math.Abs(q.y - bounds.Top) <= tol)) return false;
            }
            return true;
        }
        /// <summary>
        /// The tolerance for checking a replaced shared edge between the two faces: precision, or a millionth of the size
        /// of the larger face, if that is more.
        /// </summary>
        private static double IxviToReplacementValidationTolerance(Face face1, Face face2, double precision)
        {
            double size = 0.0;
            foreach (Face face in new[] { face1, face2 })
            {
                BoundingCube ext = face == null ? BoundingCube.EmptyBoundingCube : face.GetBoundingCube();
                if (!ext.IsEmpty) size = Math.Max(size, ext.Size);
            }
            return Math.Max(precision, size * 1e-6);
        }
        /// <summary>
        /// The volume integral P·(dU×dV)/3 over the bounds, by Gauss-Legendre with the given nodes and weights on
        /// order × order equal cells.
        /// </summary>
        private static double IxviToTryEvaluateRectangularEllipseRevolutionVolume(SurfaceOfRevolution revolution, BoundingRect bounds, int order, double[] nodes, double[] weights)
        {
            double sum = 0.0;
            double du = bounds.Width / order, dv = bounds.Height / order;
            for (int cu = 0; cu < order; cu++)
            {
                for (int cv = 0; cv < order; cv++)
                {
                    double uMid = bounds.Left + (cu + 0.5) * du, vMid = bounds.Bottom + (cv + 0.5) * dv;
                    for (int i = 0; i < nodes.Length; i++)
                    {
                        for (int j = 0; j < nodes.Length; j++)
                        {
                            revolution.DerivationAt(new GeoPoint2D(uMid + du / 2.0 * nodes[i], vMid + dv / 2.0 * nodes[j]), out GeoPoint point, out GeoVector dU, out GeoVector dV);
                            sum += (point - GeoPoint.Origin) * (dU ^ dV) * weights[i] * weights[j] * du * dv / 12.0;
                        }
                    }
                }
            }
            return sum;
        }
        /// <summary>
        /// The side face of a thickened shell between an open edge of the outer and the corresponding one of the inner
        /// offset: planar if both edges lie in a plane, else ruled. The lines between their ends are shared with the
        /// neighbouring side faces through connectingEdges (keyed by the two vertices).
        /// </summary>
        private Face MakeThickConnectingFace(Edge outer, Edge inner, Dictionary<string, Edge> connectingEdges)
        {
            if (outer?.Curve3D == null || inner?.Curve3D == null || outer.PrimaryFace == null || inner.PrimaryFace == null) return null;
            // both edges are used opposite to their faces in the offsets
            bool outerForward = !outer.Forward(outer.PrimaryFace);
            ICurve outerCurve = outer.Curve3D.Clone();
            if (!outerForward) outerCurve.Reverse();
            Vertex outerStart = outerForward ? outer.Vertex1 : outer.Vertex2, outerEnd = outerForward ? outer.Vertex2 : outer.Vertex1;
            // the inner edge runs back from the end of the outer one to its start
            bool innerForward = (inner.Curve3D.StartPoint | outerCurve.EndPoint) + (inner.Curve3D.EndPoint | outerCurve.StartPoint)
                <= (inner.Curve3D.EndPoint | outerCurve.EndPoint) + (inner.Curve3D.StartPoint | outerCurve.StartPoint);
            ICurve innerCurve = inner.Curve3D.Clone();
            if (!innerForward) innerCurve.Reverse();
            Vertex innerStart = innerForward ? inner.Vertex1 : inner.Vertex2, innerEnd = innerForward ? inner.Vertex2 : inner.Vertex1;
            if (outerStart == null || outerEnd == null || innerStart == null || innerEnd == null) return null;
            Face res = Face.Construct();
            ISurface surface;
            ICurve2D[] c2d;
            if (Curves.GetCommonPlane(outerCurve, innerCurve, out Plane plane))
            {
                surface = new PlaneSurface(plane);
                c2d = new ICurve2D[] { surface.GetProjectedCurve(outerCurve, 0.0), null, surface.GetProjectedCurve(innerCurve, 0.0), null };
                c2d[1] = new Line2D(c2d[0].EndPoint, c2d[2].StartPoint);
                c2d[3] = new Line2D(c2d[2].EndPoint, c2d[0].StartPoint);
                if (Shapes.Border.SignedArea(c2d) < 0.0)
                {
                    ModOp2D reverse = ((PlaneSurface)surface).ReverseOrientation();
                    for (int i = 0; i < 4; i++) c2d[i] = c2d[i].GetModified(reverse);
                }
            }
            else
            {
                ICurve back = innerCurve.Clone();
                back.Reverse();
                // v = 0 along the outer curve, v = 1 along the inner one (both from the start of the outer edge)
                surface = new RuledSurface(outerCurve, back);
                c2d = new ICurve2D[] { new Line2D(new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0)), new Line2D(new GeoPoint2D(1.0, 0.0), new GeoPoint2D(1.0, 1.0)),
                    new Line2D(new GeoPoint2D(1.0, 1.0), new GeoPoint2D(0.0, 1.0)), new Line2D(new GeoPoint2D(0.0, 1.0), new GeoPoint2D(0.0, 0.0)) };
            }
            Edge Connecting(Vertex from, Vertex to, ICurve2D curve)
            {
                string key = Math.Min(from.GetHashCode(), to.GetHashCode()) + "/" + Math.Max(from.GetHashCode(), to.GetHashCode());
                if (connectingEdges.TryGetValue(key, out Edge existing) && existing.SecondaryFace == null && existing.Vertex1 != null && (existing.Vertex1 == from || existing.Vertex1 == to))
                {
                    existing.SetSecondary(res, curve, existing.Vertex1 == from);
                    return existing;
                }
                Edge edge = new Edge(res, Line.MakeLine(from.Position, to.Position), res, curve, true);
                edge.SetVertices(from, to);
                connectingEdges[key] = edge;
                return edge;
            }
            outer.SetSecondary(res, c2d[0], outerForward);
            inner.SetSecondary(res, c2d[2], innerForward);
            Edge[] loop = { outer, Connecting(outerEnd, innerStart, c2d[1]), inner, Connecting(innerEnd, outerStart, c2d[3]) };
            res.Set(surface, loop, null, false, false);
            return res;
        }
        /// <summary>
        /// The planar side face at a corner opening (see <see cref="MakeThickConnectingFace"/>); null if the two edges do
        /// not lie in a common plane.
        /// </summary>
        private Face TryMakePlanarCornerThickRim(Edge outer, Edge inner, Dictionary<string, Edge> connectingEdges)
        {
            if (outer?.Curve3D == null || inner?.Curve3D == null || !Curves.GetCommonPlane(outer.Curve3D, inner.Curve3D, out Plane _)) return null;
            return MakeThickConnectingFace(outer, inner, connectingEdges);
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
        /// <summary>
        /// Makes the shared edge run on the face in the direction in which the original (open) edge that it replaces runs
        /// there; false if their ends do not match.
        /// </summary>
        private static bool TryOrientSharedEdgeOnFace(Edge shared, Face face, Edge original, double precision, string context)
        {
            if (shared?.Curve3D == null || original?.Curve3D == null || face == null || shared.Curve2D(face) == null || Array.IndexOf(original.Faces, face) < 0)
            {
                TraceThick(context + " rejected: shared or original edge not on the face");
                return false;
            }
            ICurve a = shared.Curve3D, b = original.Curve3D;
            bool fa = shared.Forward(face), fb = original.Forward(face);
            GeoPoint aStart = fa ? a.StartPoint : a.EndPoint, aEnd = fa ? a.EndPoint : a.StartPoint;
            GeoPoint bStart = fb ? b.StartPoint : b.EndPoint, bEnd = fb ? b.EndPoint : b.StartPoint;
            // closed curves: the directions decide
            double direction = (fa ? a.StartDirection : -a.EndDirection) * (fb ? b.StartDirection : -b.EndDirection);
            bool closed = (aStart | aEnd) <= precision;
            if ((aStart | bStart) <= precision && (aEnd | bEnd) <= precision && (!closed || direction > 0.0)) return true;
            if ((aStart | bEnd) <= precision && (aEnd | bStart) <= precision && (!closed || direction < 0.0))
            {
                shared.Reverse(face);
                return true;
            }
            TraceThick(context + " rejected: shared edge ends do not match the original edge");
            return false;
        }
        /// <summary>
        /// After the shared edge went into both faces: both faces are consistent and every edge between them runs in
        /// opposite directions on the two faces. A section that each face split at its own crossings (face-local splits)
        /// leaves each face its own pieces on the same curves instead of a shared edge: these pieces must run opposite.
        /// </summary>
        private static bool TryValidateSharedEdgeReplacement(Face face1, Face face2, double precision, string context)
        {
            if (face1 == null || face2 == null)
            {
                TraceThick(context + " rejected: missing face");
                return false;
            }
            foreach (Face face in new[] { face1, face2 })
            {
                if (!face.CheckTopologicalConsistency(out string failure))
                {
                    TraceThick(context + " rejected: " + failure);
                    return false;
                }
            }
            Edge[] shared = face1.AllEdges.Where(e => e.OtherFace(face1) == face2).ToArray();
            bool? piecesOpposite = null;
            if (shared.Length == 0)
            {
                foreach (Edge e in face1.AllEdges)
                    foreach (Edge o in face2.AllEdges)
                        if (e.Curve3D != null && o.Curve3D != null && SameEdgeGeometry(e.Curve3D, o.Curve3D, precision, out bool sameDirection))
                            piecesOpposite = (piecesOpposite ?? true) && sameDirection != (e.Forward(face1) == o.Forward(face2));
            }
            if (piecesOpposite == true) return true;
            if (shared.Length == 0 || shared.Any(e => e.Forward(face1) == e.Forward(face2)))
            {
                TraceThick(context + " rejected: no oppositely oriented shared edge");
                return false;
            }
            return true;
        }
        /// <summary>
        /// The 2d curves of the shared edge on both faces lie on its 3d curve and start at the end of the 3d curve at which
        /// their direction says they start.
        /// </summary>
        private static bool TryValidateSharedEdgeSameParameter(Edge shared, Face face1, Face face2, double precision, string context)
        {
            double tol = IxviToReplacementValidationTolerance(face1, face2, precision);
            foreach (Face face in new[] { face1, face2 })
            {
                ICurve2D c2d = shared?.Curve2D(face);
                if (c2d == null || shared.Curve3D == null)
                {
                    TraceThick(context + " rejected: missing curve on face");
                    return false;
                }
                bool forward = shared.Forward(face);
                double gap = Math.Max(face.Surface.PointAt(c2d.StartPoint) | (forward ? shared.Curve3D.StartPoint : shared.Curve3D.EndPoint),
                    face.Surface.PointAt(c2d.EndPoint) | (forward ? shared.Curve3D.EndPoint : shared.Curve3D.StartPoint));
                for (int i = 1; i < 8; i++) gap = Math.Max(gap, shared.Curve3D.DistanceTo(face.Surface.PointAt(c2d.PointAt(i / 8.0))));
                if (gap > tol)
                {
                    TraceThick(context + " rejected: curve on face deviates by " + gap.ToString("R") + " tolerance=" + tol.ToString("R"));
                    return false;
                }
            }
            return true;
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
        /// <summary>
        /// The corners (vertices) of the shell are its snap points.
        /// </summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            if (spf.Accept(this) && spf.SnapToObjectSnapPoint) foreach (Vertex vertex in Vertices) spf.Check(vertex.Position, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
        }
    }
}
