/*
 * Builds one new drawing plane for the active view according to the chosen mode, then installs it
 * when the action ends. OnSetAction records the view's current plane, resets the fields and wires
 * mode-specific inputs. Those inputs store values and call Update, or, for curve and face picks,
 * FromCurve and FromFace. Update and FromCurve store each candidate through Take, which sets the
 * result and the valid flag together. Update clears that flag first, so input that gives no plane
 * leaves nothing to apply, and OnDone writes the result to the view's projection only while the
 * flag is set.
 */
using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Sets the drawing plane of the active view: parallel to a standard or the current plane at a distance;
    /// through three points; the plane of a planar curve; perpendicular to a curve at the picked point;
    /// tangent to a face at the picked point (optionally turned by an angle about its x-axis); the xy-plane of
    /// the world turned about a world axis, or the current plane turned about one of its own axes; the current
    /// plane with a new origin or a new x-direction. Input that gives no plane is refused.
    /// </summary>
    internal class ConstrDrawingPlane : ConstructAction
    {
        internal enum PlaneMode
        {
            OffsetXY,
            OffsetXZ,
            OffsetYZ,
            OffsetCurrent,
            ThreePoints,
            OfCurve,
            PathPerpendicular,
            Tangential,
            AngleToFace,
            WcsXAngle,
            WcsYAngle,
            WcsZAngle,
            UcsXAngle,
            UcsYAngle,
            UcsZAngle,
            SetOrigin,
            SetXDirection
        }

        /// <summary>
        /// Fixed per instance; it chooses the inputs wired in OnSetAction, the branch taken in
        /// Update and the action's ID.
        /// </summary>
        private readonly PlaneMode mode;
        /// <summary>
        /// current is the plane the modes start from (the view's plane, or for the face modes the
        /// tangent plane FromFace finds); result is the last plane Take accepted, applied in OnDone
        /// only while valid is true.
        /// </summary>
        private Plane current, result;
        private bool valid;
        private double offset;
        private Angle angle;
        /// <summary>
        /// Three picked-point slots with matching given flags, so Update can tell an unset slot
        /// from a point at the origin; ThreePoints uses all three, the other point modes and the
        /// face modes only slot 0.
        /// </summary>
        private readonly GeoPoint[] points = new GeoPoint[3];
        private readonly bool[] given = new bool[3];

        public ConstrDrawingPlane(PlaneMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            return "DrawingPlane." + mode;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            // Without an active view the world xy-plane serves as the base, though OnDone then has
            // no view to apply the result to.
            current = Frame.ActiveView?.Projection.DrawingPlane ?? Plane.XYPlane;
            result = current;
            valid = false;
            offset = 0.0;
            angle = new Angle(0.0);
            // Every field Update reads is reset here, so a restarted action begins with zero
            // offset, zero angle and no points.
            for (int i = 0; i < 3; i++) given[i] = false;
            switch (mode)
            {
                case PlaneMode.OffsetXY:
                case PlaneMode.OffsetXZ:
                case PlaneMode.OffsetYZ:
                case PlaneMode.OffsetCurrent:
                    LengthInput offsetInput = new LengthInput("DrawingPlane.Offset");
                    // Each typed length recomputes the plane at once; the returned value tells the
                    // input whether it was accepted.
                    offsetInput.SetLengthEvent += l => { offset = l; return Update(); };
                    offsetInput.GetLengthEvent += () => offset;
                    SetInput(offsetInput);
                    break;
                case PlaneMode.ThreePoints:
                    SetInput(PointInput(0, "DrawingPlane.Origin"), PointInput(1, "DrawingPlane.XPoint"), PointInput(2, "DrawingPlane.YPoint"));
                    break;
                case PlaneMode.OfCurve:
                case PlaneMode.PathPerpendicular:
                    CurveInput curveInput = new CurveInput("DrawingPlane.Curve");
                    curveInput.MouseOverCurvesEvent += (sender, curves, up) =>
                    {
                        // The first hovered curve that yields a plane becomes the highlighted
                        // selection; if none does, the hover is refused.
                        foreach (ICurve curve in curves)
                        {
                            if (!FromCurve(curve)) continue;
                            sender.SetCurves(new[] { curve }, curve);
                            return true;
                        }
                        return false;
                    };
                    SetInput(curveInput);
                    break;
                case PlaneMode.Tangential:
                case PlaneMode.AngleToFace:
                    GeoObjectInput faceInput = new GeoObjectInput("DrawingPlane.Face") { ObjectPickMode = PickMode.onlyFaces };
                    faceInput.MouseOverGeoObjectsEvent += (sender, objects, up) =>
                    {
                        // Only faces are considered; the first one under the mouse that gives a
                        // tangent plane is taken.
                        foreach (Face face in objects.OfType<Face>())
                        {
                            if (!FromFace(face)) continue;
                            sender.SetGeoObject(new IGeoObject[] { face }, face);
                            return true;
                        }
                        return false;
                    };
                    // AngleToFace adds the angle input after the face, since its turn is applied
                    // to the tangent plane FromFace leaves in current.
                    if (mode == PlaneMode.AngleToFace) SetInput(faceInput, AngleInputOf());
                    else SetInput(faceInput);
                    break;
                case PlaneMode.SetOrigin:
                case PlaneMode.SetXDirection:
                    SetInput(PointInput(0, mode == PlaneMode.SetOrigin ? "DrawingPlane.Origin" : "DrawingPlane.XPoint"));
                    break;
                default:
                    // The six Wcs and Ucs modes need only the turning angle.
                    SetInput(AngleInputOf());
                    break;
            }
            base.OnSetAction();
        }

        private AngleInput AngleInputOf()
        {
            AngleInput input = new AngleInput("DrawingPlane.Angle", angle);
            input.SetAngleEvent += a => { angle = a; return Update(); };
            input.GetAngleEvent += () => angle;
            return input;
        }

        private GeoPointInput PointInput(int index, string resourceId)
        {
            // Only the first point serves as base point for the inputs after it.
            GeoPointInput input = new GeoPointInput(resourceId) { DefinesBasePoint = index == 0 };
            input.SetGeoPointExEvent += (p, didSnap) =>
            {
                GeoPoint old = points[index];
                bool wasGiven = given[index];
                points[index] = p;
                given[index] = true;
                // A point that completes a plane is kept; in ThreePoints the origin and an x-point
                // distinct from it are also kept before the plane is complete. Example: origin
                // (0,0,0) then x-point (0,0,0) is refused, x-point (5,0,0) kept; a third point on
                // that line makes Update fail and is refused.
                if (Update() || (mode == PlaneMode.ThreePoints && index < 2 && (index == 0 || !Precision.IsEqual(points[0], p)))) return true;
                // On refusal the slot and its flag get their old values back, so a rejected point
                // plays no part in later computations.
                points[index] = old;
                given[index] = wasGiven;
                return false;
            };
            input.GetGeoPointEvent += () => points[index];
            return input;
        }

        private bool FromCurve(ICurve curve)
        {
            if (mode == PlaneMode.OfCurve)
            {
                // Only planar curves qualify; the curve plane's axes are kept but its origin moves
                // to the curve's start point.
                if (curve.GetPlanarState() != PlanarState.Planar) return false;
                Plane plane = curve.GetPlane();
                return Take(new Plane(curve.StartPoint, plane.DirectionX, plane.DirectionY));
            }
            // perpendicular to the curve at the point nearest to the mouse
            double position = Math.Max(0.0, Math.Min(1.0, curve.PositionOf(CurrentMousePosition, ActiveDrawingPlane)));
            // The position is clamped to 0 to 1, so a mouse beyond an end uses that end; the
            // tangent there becomes the normal of the new plane through that point, and a zero
            // tangent gives no plane.
            GeoVector direction = curve.DirectionAt(position);
            if (direction.IsNullVector()) return false;
            return Take(new Plane(curve.PointAt(position), direction));
        }

        private bool FromFace(Face face)
        {
            IView view = CurrentMouseView;
            if (view == null || face.Surface == null) return false;
            // A ray from the mouse into the scene; a face within five device units, converted to
            // world length, counts as hit.
            Axis beam = view.Projection.PointBeam(CurrentMousePoint);
            double t = face.Position(beam.Location, beam.Direction, view.Projection.DeviceToWorldFactor * 5);
            // MaxValue or a non-finite position means the ray met nothing usable on the face.
            if (t == double.MaxValue || !double.IsFinite(t)) return false;
            GeoPoint p = beam.Location + t * beam.Direction;
            // The normal is taken at the surface parameters of the hit point; a null normal gives
            // no plane.
            GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(p));
            if (normal.IsNullVector()) return false;
            // Marking slot 0 as given and storing the tangent plane in current lets Update's
            // Tangential and AngleToFace branches succeed; AngleToFace then turns about this
            // plane's x-direction.
            points[0] = p;
            given[0] = true;
            // the normal towards the viewer
            if (normal * beam.Direction > 0.0) normal = -normal;
            current = new Plane(p, normal);
            return Update();
        }

        private bool Take(Plane plane)
        {
            // The only place that sets valid true, always together with result.
            result = plane;
            valid = true;
            return true;
        }

        private bool Update()
        {
            // Cleared first so a branch returning false leaves nothing for OnDone; OfCurve and
            // PathPerpendicular reach the final false, as FromCurve calls Take for them directly.
            valid = false;
            Plane xy = Plane.XYPlane;
            switch (mode)
            {
                // Example: offset 10 on the xy-plane gives a plane through (0,0,10) with the same
                // axes.
                case PlaneMode.OffsetXY: return Take(Offset(xy));
                case PlaneMode.OffsetXZ: return Take(Offset(new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis)));
                case PlaneMode.OffsetYZ: return Take(Offset(new Plane(GeoPoint.Origin, GeoVector.YAxis, GeoVector.ZAxis)));
                case PlaneMode.OffsetCurrent: return Take(Offset(current));
                case PlaneMode.ThreePoints:
                    // Needs the third point; PointInput keeps a third point only when this branch
                    // succeeds.
                    if (!given[2]) return false;
                    GeoVector x = points[1] - points[0], y = points[2] - points[0];
                    // Collinear points are refused with a tolerance scaled by the vectors'
                    // lengths: x (2,0,0) and y (4,0,0) give a zero cross product and no plane.
                    if (x.IsNullVector() || (x ^ y).Length < Precision.eps * Math.Max(1.0, x.Length * y.Length)) return false;
                    return Take(new Plane(points[0], x, y));
                case PlaneMode.Tangential:
                    return given[0] && Take(current);
                case PlaneMode.AngleToFace:
                    // The tangent plane turned about its own x-direction by the typed angle.
                    return given[0] && Take(Turned(current, current.DirectionX));
                case PlaneMode.WcsXAngle: return Take(Turned(xy, GeoVector.XAxis));
                case PlaneMode.WcsYAngle: return Take(Turned(xy, GeoVector.YAxis));
                case PlaneMode.WcsZAngle: return Take(Turned(xy, GeoVector.ZAxis));
                case PlaneMode.UcsXAngle: return Take(Turned(current, current.DirectionX));
                case PlaneMode.UcsYAngle: return Take(Turned(current, current.DirectionY));
                case PlaneMode.UcsZAngle: return Take(Turned(current, current.Normal));
                case PlaneMode.SetOrigin:
                    return given[0] && Take(new Plane(points[0], current.DirectionX, current.DirectionY));
                case PlaneMode.SetXDirection:
                    if (!given[0]) return false;
                    // The direction from the origin to the point with its normal part removed, so
                    // the normal stays; on the xy-plane at the origin, point (3,4,5) gives
                    // x-direction (3,4,0).
                    GeoVector dir = points[0] - current.Location;
                    dir = dir - (dir * current.Normal.Normalized) * current.Normal.Normalized;
                    if (dir.Length < Precision.eps) return false;
                    // The y-direction normal ^ dir keeps the plane's normal; a point on the normal
                    // line leaves a zero direction and is refused above.
                    return Take(new Plane(current.Location, dir, current.Normal ^ dir));
            }
            return false;
        }

        private Plane Offset(Plane plane)
        {
            // Moves along the unit normal, so offset is a true distance; the axes stay as they
            // were.
            return new Plane(plane.Location + offset * plane.Normal.Normalized, plane.DirectionX, plane.DirectionY);
        }

        private Plane Turned(Plane plane, GeoVector axis)
        {
            // Rotates about a line through the plane's own location, so the origin stays put and
            // only the axes turn.
            ModOp turn = ModOp.Rotate(plane.Location, axis, new SweepAngle(angle.Radian));
            return new Plane(plane.Location, turn * plane.DirectionX, turn * plane.DirectionY);
        }

        public override void OnDone()
        {
            // Nothing changes without a valid plane or an active view.
            if (!valid || Frame.ActiveView == null) return;
            Frame.ActiveView.Projection.DrawingPlane = result;
            // Redraws the whole view so it shows the new plane.
            Frame.ActiveView.InvalidateAll();
        }
    }
}
