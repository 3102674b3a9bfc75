using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A curve parallel to a planar curve (in its plane, or the drawing plane for a line) at a distance, on the
    /// side of the mouse; the distance is typed or the mouse's distance from the curve. A distance of zero, or
    /// one that gives no parallel curve, is refused.
    /// </summary>
    internal class ConstrOffsetCurve : ConstructAction
    {
        private ICurve source;
        private Plane plane;
        private double distance;
        private int side = 1;

        public override string GetID()
        {
            return "Aequidist";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            source = null;
            distance = WorldViewSize > 0.0 ? WorldViewSize / 50.0 : 1.0;
            CurveInput curveInput = new CurveInput("Aequidist.Curve");
            curveInput.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                ICurve curve = curves.FirstOrDefault(c => c.GetPlanarState() != PlanarState.NonPlanar);
                if (curve == null) return false;
                sender.SetCurves(new[] { curve }, curve);
                source = curve;
                plane = curve.GetPlanarState() == PlanarState.Planar ? curve.GetPlane() : ActiveDrawingPlane;
                Update();
                return true;
            };
            LengthInput distanceInput = new LengthInput("Aequidist.Distance");
            distanceInput.SetLengthEvent += d =>
            {
                if (Math.Abs(d) < Precision.eps) return false;
                double old = distance;
                distance = Math.Abs(d);
                if (Update()) return true;
                distance = old;
                return false;
            };
            distanceInput.GetLengthEvent += () => distance;
            distanceInput.CalculateLengthEvent += p =>
            {
                if (source == null) return distance;
                ICurve2D c2d = source.GetProjectedCurve(plane);
                GeoPoint2D q = plane.Project(p);
                side = SideOf(c2d, q);
                return c2d.MinDistance(q);
            };
            SetInput(curveInput, distanceInput);
            base.OnSetAction();
        }

        /// <summary>+1 if <paramref name="q"/> is left of the curve (seen along its direction), else -1.</summary>
        private static int SideOf(ICurve2D curve, GeoPoint2D q)
        {
            double position = Math.Max(0.0, Math.Min(1.0, curve.PositionOf(q)));
            GeoPoint2D p = curve.PointAt(position);
            GeoVector2D d = curve.DirectionAt(position);
            return d.x * (q.y - p.y) - d.y * (q.x - p.x) >= 0.0 ? 1 : -1;
        }

        private bool Update()
        {
            if (source == null) return false;
            ICurve2D c2d = source.GetProjectedCurve(plane);
            // Parallel takes the distance to the left of the curve's direction as positive
            ICurve2D parallel = c2d?.Parallel(side * distance, false, Precision.eps, 0.0);
            IGeoObject result = parallel?.MakeGeoObject(plane);
            if (result == null) return false;
            result.CopyAttributes((IGeoObject)source);
            ActiveObject = result;
            return true;
        }
    }
}
