using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rounds (with arcs of a radius) or chamfers (cutting off a distance along both sides) every corner of
    /// planar polylines: the selected ones, otherwise a picked one. A corner whose sides are too short for the
    /// size stays sharp; each polyline becomes a path, all in one undo step.
    /// </summary>
    internal class ConstrRoundMultiple : ConstructAction
    {
        private static double lastSize = 5.0;
        private readonly bool chamfer;
        private readonly List<Polyline> polylines;
        private double size;

        public ConstrRoundMultiple(bool chamfer, GeoObjectList selection)
        {
            this.chamfer = chamfer;
            polylines = selection.OfType<Polyline>().ToList();
        }

        public override string GetID()
        {
            return chamfer ? "CutOffMultiple" : "RoundMultiple";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            size = lastSize;
            GeoObjectInput input = new GeoObjectInput("RoundMultiple.Polyline");
            input.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                Polyline polyline = picked.OfType<Polyline>().FirstOrDefault(p => p.Owner is Model);
                if (polyline == null) return false;
                sender.SetGeoObject(new IGeoObject[] { polyline }, polyline);
                polylines.Clear();
                polylines.Add(polyline);
                return true;
            };
            if (polylines.Count > 0)
            {
                input.SetGeoObject(polylines.ToArray(), polylines[0]);
                input.Fixed = true;
            }
            LengthInput sizeInput = new LengthInput(chamfer ? "CutOff.Distance" : "RoundOff.Radius") { Optional = true };
            sizeInput.SetLengthEvent += l =>
            {
                if (l <= Precision.eps) return false;
                size = lastSize = l;
                return true;
            };
            sizeInput.GetLengthEvent += () => size;
            SetInput(input, sizeInput);
            base.OnSetAction();
        }

        /// <summary>The path of the polyline with its corners rounded or chamfered; null if no corner changed.</summary>
        private Path Corners(Polyline polyline)
        {
            GeoPoint[] v = polyline.Vertices;
            int n = v.Length;
            if (n < 3 || polyline.GetPlanarState() == PlanarState.NonPlanar) return null;
            bool closed = polyline.IsClosed;
            // the start and end of each segment after the corners are cut
            GeoPoint[] starts = new GeoPoint[n], ends = new GeoPoint[n];
            ICurve[] corners = new ICurve[n];
            int segments = closed ? n : n - 1;
            for (int i = 0; i < segments; i++)
            {
                starts[i] = v[i];
                ends[i] = v[(i + 1) % n];
            }
            bool changed = false;
            for (int i = closed ? 0 : 1; i < (closed ? n : n - 1); i++)
            {
                GeoPoint corner = v[i], before = v[(i - 1 + n) % n], after = v[(i + 1) % n];
                GeoVector d1 = before - corner, d2 = after - corner;
                if (d1.IsNullVector() || d2.IsNullVector()) continue;
                double angle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, d1.Normalized * d2.Normalized)));
                if (angle < 1e-6 || Math.PI - angle < 1e-6) continue;
                double cut = chamfer ? size : size / Math.Tan(angle / 2.0);
                // a segment shared with the next corner gives it half its length; an open polyline's first and last segment all of it
                double share1 = !closed && i == 1 ? 1.0 : 2.0, share2 = !closed && i == n - 2 ? 1.0 : 2.0;
                if (cut > d1.Length / share1 + Precision.eps || cut > d2.Length / share2 + Precision.eps) continue;
                GeoPoint t1 = corner + cut * d1.Normalized, t2 = corner + cut * d2.Normalized;
                if (chamfer)
                {
                    corners[i] = Line.TwoPoints(t1, t2);
                }
                else
                {
                    GeoPoint center = corner + (size / Math.Sin(angle / 2.0)) * (d1.Normalized + d2.Normalized).Normalized;
                    Ellipse arc = Ellipse.Construct();
                    if (!arc.SetArc3Points(t1, center + size * ((corner - center).Normalized), t2, new Plane(corner, d1, d2))) continue;
                    corners[i] = arc;
                }
                ends[(i - 1 + n) % n] = t1;
                starts[i] = t2;
                changed = true;
            }
            if (!changed) return null;
            List<ICurve> parts = new List<ICurve>();
            for (int i = 0; i < segments; i++)
            {
                if (corners[i] != null) parts.Add(corners[i]);
                if ((starts[i] | ends[i]) > Precision.eps) parts.Add(Line.TwoPoints(starts[i], ends[i]));
            }
            if (closed && corners[0] != null)
            {
                // the first corner belongs at the end of a closed chain
                parts.RemoveAt(0);
                parts.Add(corners[0]);
            }
            Path path = Path.FromSegments(parts, false);
            path?.CopyAttributes(polyline);
            return path;
        }

        public override void OnDone()
        {
            List<(Polyline, Path)> replacements = new List<(Polyline, Path)>();
            foreach (Polyline polyline in polylines)
            {
                Path path = Corners(polyline);
                if (path != null && polyline.Owner is Model) replacements.Add((polyline, path));
            }
            if (replacements.Count == 0) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                foreach ((Polyline polyline, Path path) in replacements)
                {
                    Model model = (Model)polyline.Owner;
                    model.Remove(polyline);
                    model.Add(path);
                }
            }
        }
    }
}
