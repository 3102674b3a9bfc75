/*
 * Builds two solids for a bridge-type sheet metal form: a rectangular footprint block around the
 * form, and a tool body. The tool is made by mirroring the form's half section about the YZ plane,
 * extruding it across the span, and uniting it with a frame cut from the footprint. Each boolean
 * result must stay a single solid, or a "Disconnected" error is raised.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    internal static class SheetMetalBridge
    {
        /// <summary>
        /// The box spans ±(FootRadius+t) in X, ±(Span/2+t) in Y, and Z from -t-margin up to
        /// +margin; for example, t=1 and margin=0.5 give Z from -1.5 to 0.5.
        /// </summary>
        internal static Solid CreateFootprint(SheetMetalForm f, double t, double margin)
        {
            f.Validate(t, false);
            double R = f.FootRadius(t) + t;
            double C = f.Span / 2 + t;
            return Make3D.MakeBox(new GeoPoint(-R, -C, -t - margin), 2 * R * GeoVector.XAxis, 2 * C * GeoVector.YAxis,
                (t + 2 * margin) * GeoVector.ZAxis);
        }
        internal static Solid CreateTool(SheetMetalForm f, double t)
        {
            f.Validate(t, false);
            double R = f.FootRadius(t);

            // Mirror the half profile in X and join both halves into one closed path.
            List<ICurve> side = SheetMetalForming.Section(f, t)
                .Where(c => Math.Abs(c.StartPoint.x) + Math.Abs(c.EndPoint.x) > 1e-8)
                .Select(c => c.Clone()).ToList();
            ICurve[] p = side.Select(c => c.Clone()).Reverse().ToArray();
            // Scaling X by -1 flips each curve's direction, so each copy is reversed, on top of
            // the reversed list order, to keep the joined path continuous.
            foreach (ICurve q in p) { ((IGeoObject)q).Modify(ModOp.Scale(-1, 1, 1)); q.Reverse(); }
            side.AddRange(p);
            var path = Path.Construct(); path.Set(side.ToArray());
            path.Modify(ModOp.Translate(0, -f.Span / 2, 0));
            var top = Make3D.MakePrism(path, f.Span * GeoVector.YAxis) as Solid;
            SheetMetalOperations.ValidateSolid(top);
            // The backing covers the whole footprint depth in Z, so subtracting it leaves only the
            // frame lying outside ±R in X and ±Span/2 in Y.
            var backing = Make3D.MakeBox(new GeoPoint(-R, -f.Span / 2, -2 * t), 2 * R * GeoVector.XAxis,
                f.Span * GeoVector.YAxis, 3 * t * GeoVector.ZAxis);
            Solid[] pieces = Solid.Subtract(CreateFootprint(f, t, 0), backing);
            if (pieces == null || pieces.Length != 1) throw SheetMetalOperations.Error("Disconnected");
            Solid result = Solid.Unite(top, pieces[0]);
            SheetMetalOperations.ValidateSolid(result);
            if (f.BridgeHoleDiameter > 0)
            {
                // The cylinder runs along Z from -2t to Height+2t, past the tool at both ends, so
                // the hole cuts fully through.
                Solid hole = Make3D.MakeCylinder(new GeoPoint(0, 0, -2 * t), f.BridgeHoleDiameter / 2 * GeoVector.XAxis, (f.Height + 4 * t) * GeoVector.ZAxis);
                Solid[] noHole = Solid.Subtract(result, hole);
                if (noHole == null || noHole.Length != 1) throw SheetMetalOperations.Error("Disconnected");
                result = noHole[0];
                SheetMetalOperations.ValidateSolid(result);
            }
            return result;
        }
    }
}
