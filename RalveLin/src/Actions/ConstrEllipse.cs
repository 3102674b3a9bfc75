/*
 * Builds an ellipse or elliptic arc in the active drawing plane from a first point, a second
 * point, a minor radius and, for arcs, two angles, reshaping one preview object as each is
 * entered. Axes derives the centre and both half-axis vectors from the stored points and the plane
 * normal. Update passes them to the ellipse and makes it visible once they are non-degenerate. The
 * minor-radius and angle inputs read the mouse through DistanceFromMajorAxis and ParameterOf,
 * which use the same axes.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Ellipses and elliptic arcs in the drawing plane: the major axis from the centre and one of its ends,
    /// or from both of its ends; then the minor radius (the mouse's distance from the major axis); an arc
    /// then takes its start and end angle (counterclockwise). Degenerate input is refused.
    /// </summary>
    internal class ConstrEllipse : ConstructAction
    {
        /// <summary>
        /// True: the two points are the ends of the major axis; false: the first is the centre and
        /// the second a point at the end of the major axis.
        /// </summary>
        private readonly bool fromTwoPoints;
        private readonly bool isArc;
        /// <summary>
        /// The single preview object, given the project's defaults and reshaped in place by each
        /// Update.
        /// </summary>
        private Ellipse ellipse;
        private GeoPoint first, second;
        /// <summary>
        /// Update does nothing until the second point exists, since the axes need it.
        /// </summary>
        private bool secondGiven;
        private double minorRadius, startAngle, endAngle;

        public ConstrEllipse(bool fromTwoPoints, bool isArc)
        {
            this.fromTwoPoints = fromTwoPoints;
            this.isArc = isArc;
        }

        public override string GetID()
        {
            return (isArc ? "Constr.Ellipsearc." : "Constr.Ellipse.") + (fromTwoPoints ? "2PointsDirections" : "CenterRadius");
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            ellipse = Ellipse.Construct();
            Frame.Project?.SetDefaults(ellipse);
            secondGiven = false;
            // The first minor radius is a twentieth of the visible world size, or 5 where that
            // size is not positive.
            minorRadius = WorldViewSize > 0.0 ? WorldViewSize / 20.0 : 5.0;
            startAngle = 0.0;
            // An arc starts as the half from 0 to π until angles are given.
            endAngle = Math.PI;
            GeoPointInput firstInput = new GeoPointInput(fromTwoPoints ? "Ellipse.StartPoint" : "Ellipse.Center") { DefinesBasePoint = true };
            firstInput.SetGeoPointEvent += p => first = p;
            firstInput.GetGeoPointEvent += () => first;
            GeoPointInput secondInput = new GeoPointInput(fromTwoPoints ? "Ellipse.EndPoint" : "Ellipse.MajorAxisPoint");
            secondInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                // A second point equal to the first gives no axis and is refused; any other is
                // kept even if Update fails, which leaves the preview hidden.
                if (Precision.IsEqual(p, first)) return false;
                second = p;
                secondGiven = true;
                return Update() || true;
            };
            secondInput.GetGeoPointEvent += () => second;
            LengthInput minorInput = new LengthInput("Ellipse.MinorRadius");
            minorInput.SetLengthEvent += l =>
            {
                // Radii at or below the precision tolerance are refused.
                if (l <= Precision.eps) return false;
                minorRadius = l;
                return Update() || true;
            };
            minorInput.GetLengthEvent += () => minorRadius;
            minorInput.CalculateLengthEvent += DistanceFromMajorAxis;
            // Arcs add start and end angle inputs after the three shape inputs.
            if (isArc) SetInput(firstInput, secondInput, minorInput, AngleInputOf("Ellipse.StartAngle", false), AngleInputOf("Ellipse.EndAngle", true));
            else SetInput(firstInput, secondInput, minorInput);
            ActiveObject = ellipse;
            // Hidden until Update first succeeds.
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private AngleInput AngleInputOf(string resourceId, bool end)
        {
            AngleInput input = new AngleInput(resourceId);
            input.SetAngleEvent += a =>
            {
                if (end) endAngle = a;
                else startAngle = a;
                return Update() || true;
            };
            input.GetAngleEvent += () => end ? endAngle : startAngle;
            // The mouse point becomes the ellipse parameter, not the geometric angle.
            input.CalculateAngleEvent += p => ParameterOf(p);
            return input;
        }

        private void Axes(out GeoPoint center, out GeoVector major, out GeoVector minor)
        {
            center = fromTwoPoints ? new GeoPoint(first, second) : first;
            major = second - center;
            GeoVector normal = ActiveDrawingPlane.Normal;
            // The minor direction normal ^ major lies in the plane at right angles to the major
            // axis: normal (0,0,1), centre at the origin, second point (4,0,0) and radius 2 give
            // major (4,0,0) and minor (0,2,0). A major axis along the normal gives a null minor,
            // which Update refuses.
            minor = normal ^ major;
            if (!minor.IsNullVector()) minor = minorRadius * minor.Normalized;
        }

        private double DistanceFromMajorAxis(GeoPoint p)
        {
            Axes(out GeoPoint center, out GeoVector major, out _);
            GeoVector d = p - center;
            if (major.IsNullVector()) return d.Length;
            GeoVector m = major.Normalized;
            // Removes the component along the axis: an axis along x through the origin and a mouse
            // at (3,2,0) give 2.
            return (d - (d * m) * m).Length;
        }

        /// <summary>The ellipse parameter (angle) of the point of the ellipse in the direction of <paramref name="p"/>.</summary>
        private double ParameterOf(GeoPoint p)
        {
            Axes(out GeoPoint center, out GeoVector major, out GeoVector minor);
            GeoVector d = p - center;
            if (major.IsNullVector() || minor.IsNullVector()) return 0.0;
            // Each coordinate is divided by its axis length squared, mapping the ellipse onto a
            // unit circle: with major (4,0,0) and minor (0,2,0) the point (4,2,0) gives atan2(1,1)
            // = π/4, though its geometric angle is smaller.
            return Math.Atan2((d * minor) / (minor * minor), (d * major) / (major * major));
        }

        private bool Update()
        {
            if (!secondGiven) return false;
            Axes(out GeoPoint center, out GeoVector major, out GeoVector minor);
            if (major.Length < Precision.eps || minor.Length < Precision.eps) return false;
            if (isArc)
            {
                // The sweep is brought into (0, 2π]: start 300° and end 60° give -240° and then
                // 120°; equal angles give a full turn.
                double sweep = endAngle - startAngle;
                while (sweep <= 0.0) sweep += 2.0 * Math.PI;
                ellipse.SetEllipseArcCenterAxis(center, major, minor, startAngle, sweep);
            }
            else
            {
                ellipse.SetEllipseCenterAxis(center, major, minor);
            }
            // Shown from the first consistent set of values onward.
            ShowActiveObject = true;
            return true;
        }
    }
}
