/*
 * Sweeps an ellipse arc along a curve via the base swept-curve type; Debug builds a fixed
 * radius-10 arc at the curve's start.
 */
using RalveLin.GeoObject;
using System;

namespace RalveLin
{
    public class SweptArc : GeneralSweptCurve
    {
        public SweptArc(Ellipse toSweep, ICurve along) : base(toSweep, along) { }

        public static SweptArc Debug(ICurve along)
        {
            // along must implement IOrientation, or the as-casts yield null and OrientationAt
            // throws.
            Plane plane = new Plane(along.StartPoint, (along as IOrientation).OrientationAt(0), along.StartDirection ^ (along as IOrientation).OrientationAt(0));
            Ellipse toSweep = Ellipse.Construct();
            toSweep.SetArcPlaneCenterRadiusAngles(plane, plane.Location, 10, -Math.PI / 2, Math.PI / 2);
            return new SweptArc(toSweep, along);
        }
    }
}
