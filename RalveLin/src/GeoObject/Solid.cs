using System;
using System.Collections.Generic;
using System.Linq;

using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A solid body: one closed outer shell and optional closed inner shells (voids).
    /// Booleans go through BRepOperation.
    /// </summary>
    [Serializable]
    public partial class Solid : IGeoObjectImpl, IGeoObjectOwner, IGetSubShapes, IColorDef
    {
        private Shell[] shells = new Shell[0];
        private string name;
        private ColorDef colorDef;

        /// <summary>
        /// The result of CheckInterferences: the common volumes of the solids that overlap, and
        /// the faces where solids touch.
        /// </summary>
        public partial class InterferenceCheckResult
        {
            public Solid[] InterferenceSolids { get; set; }
            public Face[] ContactFaces { get; set; }
        }

        protected Solid()
        {
        }

        public static Solid Construct()
        {
            return new Solid();
        }

        /// <summary>
        /// A solid with the outer shell and the given inner shells.
        /// </summary>
        public static Solid MakeSolid(Shell outer, params Shell[] voids)
        {
            Solid res = Construct();
            List<Shell> all = new List<Shell> { outer };
            if (voids != null) all.AddRange(voids);
            res.SetShells(all.ToArray());
            return res;
        }

        /// <summary>
        /// A solid made of the faces, sewn along their common edges (the given edges are the ones
        /// already shared).
        /// </summary>
        public static Solid Build(Face[] faces, Edge[] edges)
        {
            Shell shell = Shell.MakeShell(faces);
            shell.TryConnectOpenEdges();
            return MakeSolid(shell);
        }

        public string Name
        {
            get { return name; }
            set
            {
                using (new ChangingAttribute(this, nameof(Name), name))
                {
                    name = value;
                }
            }
        }

        public string NameOrEmpty
        {
            get { return name ?? string.Empty; }
        }

        public Shell[] Shells
        {
            get { return (Shell[])shells.Clone(); }
        }

        public Face[] Faces
        {
            get { return shells.SelectMany(s => s.Faces).ToArray(); }
        }

        public Edge[] Edges
        {
            get { return shells.SelectMany(s => s.Edges).ToArray(); }
        }

        public Edge[] OpenEdges
        {
            get { return shells.SelectMany(s => s.OpenEdges).ToArray(); }
        }

        public Edge[] OpenEdgesExceptPoles
        {
            get { return shells.SelectMany(s => s.OpenEdgesExceptPoles).ToArray(); }
        }

        public void SetShell(Shell shell)
        {
            SetShells(new Shell[] { shell });
        }

        public void SetShells(Shell[] newShells)
        {
            using (new Changing(this))
            {
                shells = newShells ?? new Shell[0];
                foreach (Shell shell in shells) shell.Owner = this;
            }
        }

        /// <summary>
        /// Sets the shell and keeps the hole feature data (user data of the hole editing) with it.
        /// </summary>
        public void SetShellWithHoleMetadata(Shell shell, IReadOnlyDictionary<string, object> holeMetadata)
        {
            SetShell(shell);
            if (holeMetadata == null) return;
            foreach (KeyValuePair<string, object> item in holeMetadata) UserData.Add(item.Key, item.Value);
        }

        /// <summary>
        /// The volume (positive for an outward oriented solid; voids count negative).
        /// </summary>
        public double Volume(double precision = 0.0)
        {
            return shells.Sum(s => s.Volume(precision));
        }

        public bool Contains(GeoPoint toTest)
        {
            if (shells.Length == 0 || !shells[0].Contains(toTest)) return false;
            for (int i = 1; i < shells.Length; ++i)
            {
                // the voids are turned inward: a point in a void is outside of its shell
                if (!shells[i].Contains(toTest)) return false;
            }
            return true;
        }

        public bool CheckConsistency()
        {
            return shells.All(s => s.CheckConsistency());
        }

        public void ClearEdgeCache()
        {
            foreach (Shell shell in shells) shell.ClearEdgeCache();
        }

        public void RecalcVertices()
        {
            foreach (Shell shell in shells) shell.RecalcVertices();
        }

        public void AssertOutwardOrientation()
        {
            foreach (Shell shell in shells) shell.AssertOutwardOrientation();
        }

        public bool TryConnectOpenEdges()
        {
            bool res = true;
            foreach (Shell shell in shells) res &= shell.TryConnectOpenEdges();
            return res;
        }

        public void RebindTopologyOwners()
        {
            foreach (Shell shell in shells)
            {
                shell.Owner = this;
                shell.RebindTopologyOwners();
            }
        }

        public ICurve[] GetPlaneIntersection(PlaneSurface pl)
        {
            return shells.SelectMany(s => s.GetPlaneIntersection(pl)).ToArray();
        }

        /// <summary>
        /// The colour of the solid; setting it colours all its faces.
        /// </summary>
        public ColorDef ColorDef
        {
            get { return colorDef; }
            set
            {
                using (new ChangingAttribute(this, nameof(ColorDef), colorDef))
                {
                    colorDef = value;
                    foreach (Shell shell in shells) shell.ColorDef = value;
                }
            }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false)
        {
            colorDef = newValue;
            foreach (Shell shell in shells) shell.SetTopLevel(newValue, overwriteChildNullColor);
        }

        /// <summary>
        /// Checks each pair of the solids: overlapping volumes and touching faces.
        /// </summary>
        public static InterferenceCheckResult CheckInterferences(IList<Solid> solids)
        {
            List<Solid> common = new List<Solid>();
            List<Face> contacts = new List<Face>();
            for (int i = 0; i < solids.Count; i++)
            {
                for (int j = i + 1; j < solids.Count; j++)
                {
                    Solid a = solids[i], b = solids[j];
                    if (a == null || b == null) continue;
                    BoundingCube ea = a.GetExtent(Precision.eps), eb = b.GetExtent(Precision.eps);
                    if (BoundingCube.Disjoint(ea, eb)) continue;
                    double minVolume = Math.Pow(Math.Min(ea.Size, eb.Size), 3) * 1e-9;
                    Solid[] inter = null;
                    try
                    {
                        inter = Intersect(a, b);
                    }
                    catch (Exception e) when (!(e is System.Threading.ThreadAbortException))
                    {
                        inter = null;
                    }
                    if (inter != null)
                    {
                        common.AddRange(inter.Where(s => Math.Abs(s.Volume(Precision.eps)) > minVolume));
                    }
                    else
                    {   // no common volume available: the faces of each solid that reach into the other show the interference
                        contacts.AddRange(FacesInside(a, b));
                        contacts.AddRange(FacesInside(b, a));
                    }
                    contacts.AddRange(TouchingFaces(a, b));
                }
            }
            return new InterferenceCheckResult { InterferenceSolids = common.ToArray(), ContactFaces = contacts.ToArray() };
        }

        /// <summary>
        /// Copies of the faces of a that have an inner point or an edge point strictly inside b.
        /// </summary>
        private static IEnumerable<Face> FacesInside(Solid a, Solid b)
        {
            foreach (Face face in a.Faces)
            {
                bool inside = false;
                SimpleShapeProbe(face, p => inside |= b.Contains(p) && !OnBoundary(b, p));
                if (inside) yield return (Face)face.Clone();
            }
        }

        private static void SimpleShapeProbe(Face face, Action<GeoPoint> probe)
        {
            GeoPoint2D uv = face.Area.GetSomeInnerPoint();
            probe(face.Surface.PointAt(uv));
            foreach (Edge edge in face.AllEdges)
            {
                if (edge.Curve3D != null) probe(edge.Curve3D.PointAt(0.5));
            }
        }

        private static bool OnBoundary(Solid s, GeoPoint p)
        {
            foreach (Face face in s.Faces)
            {
                GeoPoint2D uv = face.Surface.PositionOf(p);
                if ((face.Surface.PointAt(uv) | p) < Precision.eps && face.Contains(ref uv, true)) return true;
            }
            return false;
        }

        /// <summary>
        /// Copies of the faces of a that lie on a face of b with the opposite normal (where the solids touch).
        /// </summary>
        private static IEnumerable<Face> TouchingFaces(Solid a, Solid b)
        {
            foreach (Face fa in a.Faces)
            {
                GeoPoint2D uva = fa.Area.GetSomeInnerPoint();
                GeoPoint pa = fa.Surface.PointAt(uva);
                GeoVector na = fa.Surface.GetNormal(uva);
                foreach (Face fb in b.Faces)
                {
                    if (!fa.SameSurface(fb)) continue;
                    GeoPoint2D uvb = fb.Surface.PositionOf(pa);
                    if (!fb.Contains(ref uvb, false)) continue;
                    if (fb.Surface.GetNormal(uvb) * na < 0.0)
                    {
                        yield return (Face)fa.Clone();
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Subtract with a check of the result (closed, valid shells); null when the subtraction failed.
        /// </summary>
        public static Solid[] SubtractChecked(Solid first, Solid second)
        {
            Solid[] res = Subtract(first, second);
            if (res == null) return null;
            foreach (Solid part in res)
            {
                if (!BRepDiagnostics.ValidateSolidStrict(part, Precision.eps, out string _)) return null;
            }
            return res;
        }

        /// <summary>
        /// The union of the two solids (their outer shells); null if the result is not one solid.
        /// </summary>
        public static Solid Unite(Solid first, Solid second)
        {
            Solid[] res = Boolean(first, second, BRepOperation.Operation.union);
            return res != null && res.Length == 1 ? res[0] : null;
        }

        /// <summary>
        /// The parts of first that are not inside second.
        /// </summary>
        public static Solid[] Subtract(Solid first, Solid second)
        {
            return Boolean(first, second, BRepOperation.Operation.difference);
        }

        /// <summary>
        /// The parts common to both solids.
        /// </summary>
        public static Solid[] Intersect(Solid first, Solid second)
        {
            return Boolean(first, second, BRepOperation.Operation.intersection);
        }

        private static Solid[] Boolean(Solid first, Solid second, BRepOperation.Operation operation)
        {
            if (first == null || second == null || first.shells.Length == 0 || second.shells.Length == 0) return null;
            BRepOperation op = new BRepOperation(first.shells[0], second.shells[0], operation);
            Shell[] shells = op.Result();
            if (shells == null) return null;
            // a shell lying inside another result shell is a void of it (e.g. an operand wholly inside the other one,
            // subtracted and turned inward)
            List<Solid> res = new List<Solid>();
            foreach (Shell shell in shells)
            {
                if (shells.Any(outer => Encloses(outer, shell))) continue;
                Solid solid = MakeSolid(shell, shells.Where(inner => Encloses(shell, inner)).ToArray());
                solid.CopyAttributes(first);
                res.Add(solid);
            }
            return res.ToArray();
        }

        private static bool Encloses(Shell outer, Shell inner)
        {
            if (outer == inner || !outer.GetExtent(0.0).Contains(inner.GetExtent(0.0))) return false;
            Face face = inner.Faces[0];
            return outer.Contains(face.Surface.PointAt(face.Area.GetSomeInnerPoint()));
        }

        public override IGeoObject Clone()
        {
            Solid res = Construct();
            res.shells = shells.Select(s => (Shell)s.Clone()).ToArray();
            foreach (Shell shell in res.shells) shell.Owner = res;
            res.name = name;
            res.CopyAttributes(this);
            return res;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Solid other = (Solid)toCopyFrom;
            using (new Changing(this))
            {
                shells = other.shells.Select(s => (Shell)s.Clone()).ToArray();
                foreach (Shell shell in shells) shell.Owner = this;
            }
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this))
            {
                foreach (Shell shell in shells) shell.Modify(m);
            }
            HoleEditing.Transform(this, m);
        }

        public override BoundingCube GetBoundingCube()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (Shell shell in shells) res.MinMax(shell.GetBoundingCube());
            return res;
        }

        /// <summary>
        /// The extent of the solid's faces (exact to the display precision).
        /// </summary>
        public BoundingCube GetExtent()
        {
            return GetExtent(0.0);
        }

        public override BoundingCube GetExtent(double precision)
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (Shell shell in shells) res.MinMax(shell.GetExtent(precision));
            return res;
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            foreach (Shell shell in shells) shell.PaintTo3D(paintTo3D);
        }

        public override int NumChildren
        {
            get { return shells.Length; }
        }

        public override IGeoObject Child(int index)
        {
            return shells[index];
        }

        void IGeoObjectOwner.Add(IGeoObject toAdd)
        {
            if (toAdd is Shell shell) SetShells(shells.Concat(new[] { shell }).ToArray());
        }

        void IGeoObjectOwner.Remove(IGeoObject toRemove)
        {
            if (toRemove is Shell shell) SetShells(shells.Where(s => s != shell).ToArray());
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            foreach (Shell shell in shells)
            {
                if (shell.HitTest(ref cube, precision)) return true;
            }
            return false;
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            if (onlyInside) return shells.All(s => s.HitTest(projection, rect, true));
            return shells.Any(s => s.HitTest(projection, rect, false));
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            return HitTest(area.Projection, area.Area, onlyInside);
        }

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            double res = double.MaxValue;
            foreach (Shell shell in shells) res = Math.Min(res, shell.Position(fromHere, direction, precision));
            return res;
        }

        public override void FindSnapPoint(SnapPointFinder spf)
        {
            foreach (Shell shell in shells) shell.FindSnapPoint(spf);
        }
    }
}
