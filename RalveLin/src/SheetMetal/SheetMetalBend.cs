/*
 * Models one sheet-metal bend as a cylindrical bend zone plus an optional moving flange panel, and
 * builds it as a solid either flat (developed) or folded. The bend sits in a local frame: Start is
 * the origin of the bend line, Along spans its width, and Outward and Normal fix the profile
 * plane. MakePiece extrudes a 2D profile along Along. It hands off to MovingPanel for tapered or
 * mitered flanges, to a shortened copy of itself for trims or auto-miters, and to SheetMetalCuts
 * for reliefs. Any separate panel is drawn flat and carried into place through FlatToFolded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    public sealed class SheetMetalBend
    {
        /// <summary>
        /// In degrees; Radians converts it, and MakePiece accepts only values above 0 and up to
        /// 180.
        /// </summary>
        public double Angle { get; set; } = 90.0;

        /// <summary>
        /// Width of the moving flange beyond the end of the bend zone; zero gives the bend zone
        /// alone.
        /// </summary>
        public double Length { get; set; } = 20.0;

        public double Radius { get; set; } = 1.0;

        public double Thickness { get; set; } = 1.0;

        /// <summary>
        /// Places the neutral fibre at Radius + KFactor * Thickness, which sets the developed
        /// length Allowance.
        /// </summary>
        public double KFactor { get; set; } = 0.4;

        public double[] Start { get; set; }

        /// <summary>
        /// Its length is the bend's width, so it serves both as the bend-line direction and as the
        /// extrusion vector.
        /// </summary>
        public double[] Along { get; set; }

        public double[] Outward { get; set; }

        public double[] Normal { get; set; }

        public List<SheetMetalRelief> Reliefs { get; set; } = new();

        public int LengthReference { get; set; }

        /// <summary>
        /// Flange edge taper angles in degrees; MovingPanel turns them into edge offsets with
        /// tangent times Length and rejects magnitudes of 89 or more.
        /// </summary>
        public double StartTaper { get; set; }

        public double EndTaper { get; set; }

        public bool AutoMiter { get; set; }

        public double MiterStartInset { get; set; }

        public double MiterEndInset { get; set; }

        /// <summary>
        /// Offset per unit of Length added to the miter inset at the far edge of the flange.
        /// </summary>
        public double MiterStartSlope { get; set; }

        public double MiterEndSlope { get; set; }

        /// <summary>
        /// Serialized flange solid in flat position, read by SheetMetalBending.Read; when set it
        /// replaces the generated panel and is carried into place by FlatToFolded.
        /// </summary>
        public string MovingFlatGeometry { get; set; }

        public int? ParentBend { get; set; }

        /// <summary>
        /// Distances cut off the start and end of the bend line before the piece is built.
        /// </summary>
        public double TrimStart { get; set; }

        public double TrimEnd { get; set; }

        internal GeoPoint Origin => new GeoPoint(Start[0], Start[1], Start[2]);

        internal GeoVector Axis => new GeoVector(Along[0], Along[1], Along[2]);

        internal GeoVector U => new GeoVector(Outward[0], Outward[1], Outward[2]);

        internal GeoVector N => new GeoVector(Normal[0], Normal[1], Normal[2]);

        internal double Radians => Angle * Math.PI / 180.0;

        /// <summary>
        /// Developed length of the bend zone along the neutral fibre; for 90 degrees, radius 1,
        /// thickness 1 and KFactor 0.4 it is pi/2 * 1.4, about 2.2.
        /// </summary>
        internal double Allowance => Radians * (Radius + KFactor * Thickness);

        internal ModOp FlatToFolded
        {
            get
            {
                // The far end of the flat bend zone is moved to the end of the radius arc, and the
                // flange is turned by the bend angle about U ^ N; for 90 degrees and radius 1,
                // Origin + Allowance*U lands at Origin + U + N.
                GeoPoint flatVertex = Origin + Allowance * U;
                GeoPoint foldedVertex = Origin + Radius * Math.Sin(Radians) * U + Radius * (1 - Math.Cos(Radians)) * N;
                return ModOp.Translate(foldedVertex - GeoPoint.Origin) *
                       ModOp.Rotate(U ^ N, new SweepAngle(Radians)) *
                       ModOp.Translate(GeoPoint.Origin - flatVertex);
            }
        }

        internal static double[] Pack(GeoVector v) => new[] { v.x, v.y, v.z };

        internal static double[] Pack(GeoPoint p) => new[] { p.x, p.y, p.z };

        internal Solid MovingPanel()
        {
            if (MovingFlatGeometry != null)
                return SheetMetalBending.Read(MovingFlatGeometry);
            // Without miter or taper the panel is a plain box starting at the flat end of the bend
            // zone, on the -N side of the sheet surface.
            if (!AutoMiter && StartTaper == 0 && EndTaper == 0)
                return Make3D.MakeBox(Origin + Allowance * U - Thickness * N, Length * U, Axis, Thickness * N);
            double startInset = AutoMiter ? MiterStartInset : 0.0;
            double endInset = AutoMiter ? MiterEndInset : 0.0;
            // Each far-edge offset is the inset plus Length times either the miter slope or the
            // tangent of the taper; for Length 20 and a 10 degree taper that is about 3.53.
            double startTaper = startInset + Length * (AutoMiter ? MiterStartSlope : Math.Tan(StartTaper * Math.PI / 180));
            double endTaper = endInset + Length * (AutoMiter ? MiterEndSlope : Math.Tan(EndTaper * Math.PI / 180));
            // The far edge, shortened by both offsets, must keep a positive length; the near edge
            // is checked the same way against the insets below.
            if (!double.IsFinite(startTaper) || !double.IsFinite(endTaper) ||
                Math.Abs(StartTaper) >= 89 || Math.Abs(EndTaper) >= 89 ||
                Axis.Length - startTaper - endTaper <= 1e-6)
                throw SheetMetalOperations.Error("FlangeTaperSize");
            GeoPoint origin = Origin + Allowance * U;
            GeoVector axis = Axis.Normalized;
            if (Axis.Length - startInset - endInset <= 1e-6)
                throw SheetMetalOperations.Error("FlangeTaperSize");
            // Trapezoid in the sheet's top plane, near edge at the flat end of the bend zone and
            // far edge Length further along U, in loop order so consecutive points close the
            // outline.
            GeoPoint[] points =
            {
                origin + startInset * axis,
                origin + Axis - endInset * axis,
                origin + Axis - endTaper * axis + Length * U,
                origin + startTaper * axis + Length * U
            };
            Path profile = Path.Construct();
            profile.Set(Enumerable.Range(0, 4)
                .Select(i => (ICurve)Line.TwoPoints(points[i], points[(i + 1) % 4]))
                .ToArray());
            // Extruding toward -N gives the panel the sheet thickness on the same side as the flat
            // bend profile.
            var panel = Make3D.MakePrism(profile, -Thickness * N) as Solid;
            SheetMetalOperations.ValidateSolid(panel);
            return panel;
        }

        internal Solid MakePiece(bool flat, Solid movingPanel = null)
        {
            // Builds the bend zone alone over the span left after the insets, with negative insets
            // counted as zero, and joins it with the mitered panel; the copy has no miter, taper,
            // trim or reliefs, so the recursion takes the plain path.
            if (AutoMiter)
            {
                double startInset = Math.Max(0, MiterStartInset);
                double endInset = Math.Max(0, MiterEndInset);
                if (startInset + endInset >= Axis.Length - 1e-6)
                    throw SheetMetalOperations.Error("FlangeTaperSize");
                var bendPiece = new SheetMetalBend
                {
                    Start = Pack(Origin + startInset * Axis.Normalized),
                    Along = Pack((Axis.Length - startInset - endInset) * Axis.Normalized),
                    Outward = Outward,
                    Normal = Normal,
                    Angle = Angle,
                    Length = 0,
                    Radius = Radius,
                    Thickness = Thickness,
                    KFactor = KFactor
                };
                Solid bentPiece = bendPiece.MakePiece(flat);
                Solid mitered = movingPanel ?? MovingPanel();
                // MovingPanel builds the panel flat, so a folded piece needs it moved through
                // FlatToFolded first.
                if (!flat)
                    mitered.Modify(FlatToFolded);
                Solid result = Solid.Unite(bentPiece, mitered);
                SheetMetalOperations.ValidateSolid(result);
                return result;
            }
            // A tapered flange cannot be a box, so it is built as a separate solid and united
            // after the bend zone.
            if (StartTaper != 0 || EndTaper != 0)
                movingPanel ??= MovingPanel();
            if (TrimStart > 0 || TrimEnd > 0)
            {
                // The shortened copy below carries no reliefs or flange solid, so these
                // combinations are refused, as are trims that use up the whole width.
                if (TrimStart + TrimEnd >= Axis.Length ||
                    MovingFlatGeometry != null || movingPanel != null || Reliefs.Count > 0)
                    throw SheetMetalOperations.Error("ReliefSize");
                var trimmed = new SheetMetalBend
                {
                    Start = Pack(Origin + TrimStart * Axis.Normalized),
                    Along = Pack((Axis.Length - TrimStart - TrimEnd) * Axis.Normalized),
                    Outward = Outward,
                    Normal = Normal,
                    Angle = Angle,
                    Length = Length,
                    Radius = Radius,
                    Thickness = Thickness,
                    KFactor = KFactor
                };
                return trimmed.MakePiece(flat);
            }
            // Miter and trim copies reach this check in their own recursive call.
            if (Angle <= 0 || Angle > 180 || Length < 0 || Radius <= 0 || Thickness <= 0)
                throw SheetMetalOperations.Error("PositiveBendOnly");
            if (Reliefs.Count > 0)
                return SheetMetalCuts.PieceWithReliefs(this, flat, movingPanel);

            var frame = new Plane(Origin, U, N);
            // When the flange comes as a separate solid, the profile covers only the bend zone and
            // the flange is united at the end.
            double movingLength = MovingFlatGeometry == null && movingPanel == null ? Length : 0.0;
            var curves = new List<ICurve>();

            GeoPoint At(double x, double z) => Origin + x * U + z * N;
            void Line(GeoPoint a, GeoPoint b)
            {
                var line = RalveLin.GeoObject.Line.Construct();
                line.SetTwoPoints(a, b);
                curves.Add(line);
            }

            if (flat)
            {
                // A rectangle Allowance + movingLength long along U and Thickness deep toward -N,
                // starting at Origin.
                double flatLength = Allowance + movingLength;
                Line(At(0, 0), At(flatLength, 0));
                Line(At(flatLength, 0), At(flatLength, -Thickness));
                Line(At(flatLength, -Thickness), At(0, -Thickness));
                Line(At(0, -Thickness), At(0, 0));
            }
            else
            {
                // Both arcs share a centre one Radius along N; the loop runs down the start edge,
                // out along the radius + thickness arc, along the flange and back, then home along
                // the radius arc. For 90 degrees, radius 1 and thickness 1, movingVertex is At(2,
                // 1) and foldedVertex At(1, 1).
                GeoPoint outerCenter = At(0, Radius);
                double cos = Math.Cos(Radians), sin = Math.Sin(Radians);
                GeoPoint foldedVertex = At(Radius * sin, Radius * (1 - cos));
                GeoPoint movingVertex = At((Radius + Thickness) * sin, Radius - (Radius + Thickness) * cos);
                GeoVector movingDirection = cos * U + sin * N;
                Line(At(0, 0), At(0, -Thickness));
                var outerArc = RalveLin.GeoObject.Ellipse.Construct();
                outerArc.SetArcPlaneCenterRadiusAngles(frame, outerCenter, Radius + Thickness, -Math.PI / 2, Radians);
                curves.Add(outerArc);
                if (movingLength > 0)
                    Line(movingVertex, movingVertex + movingLength * movingDirection);
                // With no flange this line runs straight from movingVertex to foldedVertex, across
                // the sheet thickness.
                Line(movingVertex + movingLength * movingDirection, foldedVertex + movingLength * movingDirection);
                if (movingLength > 0)
                    Line(foldedVertex + movingLength * movingDirection, foldedVertex);
                var innerArc = RalveLin.GeoObject.Ellipse.Construct();
                // Starts at the angle where the outer arc ended and sweeps back by the bend angle,
                // so the loop closes at Origin.
                innerArc.SetArcPlaneCenterRadiusAngles(frame, outerCenter, Radius, -Math.PI / 2 + Radians, -Radians);
                curves.Add(innerArc);
            }

            var outline = Path.Construct();
            outline.Set(curves.ToArray());
            // Extruding the closed outline along Along gives the bend its width.
            Solid piece = Make3D.MakePrism(outline, Axis) as Solid;
            if (MovingFlatGeometry != null || movingPanel != null)
            {
                Solid movingPiece = movingPanel ?? SheetMetalBending.Read(MovingFlatGeometry);
                if (!flat)
                    movingPiece.Modify(FlatToFolded);
                piece = Solid.Unite(piece, movingPiece);
            }
            SheetMetalOperations.ValidateSolid(piece);
            return piece;
        }
        /// <summary>
        /// The material face of the panel beside this bend on the given side (true: outer side).
        /// </summary>
        internal Face PanelFace(bool outerSide)
        {
            // The material beside the bend line on each side of the sheet is the bend zone itself: its
            // outer (radius + thickness) or inner (radius) cylinder, as the developed editing maps it flat.
            return OuterFace(outerSide);
        }
        /// <summary>
        /// The outer (true) or inner cylindrical material face of this bend.
        /// </summary>
        internal Face OuterFace(bool outer)
        {
            // A plain folded piece of this bend (no flange, reliefs, tapers or trims) has exactly the two
            // cylindrical faces (extruded arcs); the one at the wanted distance from the bend axis (centre one radius along N) is it.
            var plain = new SheetMetalBend { Start = Start, Along = Along, Outward = Outward, Normal = Normal, Angle = Angle, Length = 0, Radius = Radius, Thickness = Thickness, KFactor = KFactor };
            GeoPoint center = Origin + Radius * N;
            GeoVector axis = Axis.Normalized;
            double wanted = outer ? Radius + Thickness : Radius;
            foreach (Face face in plain.MakePiece(false).Shells[0].Faces)
            {
                if (face.Surface is PlaneSurface) continue;
                GeoPoint point = face.Surface.PointAt(face.Domain.GetCenter());
                // Removing the axial component leaves the distance from the bend axis; with radius
                // 1 and thickness 1 the outer face matches 2 within 2e-6.
                GeoVector radial = (point - center) - ((point - center) * axis) * axis;
                if (Math.Abs(radial.Length - wanted) < 1e-6 * Math.Max(1, wanted)) return face;
            }
            throw SheetMetalOperations.Error("InvalidData");
        }
    }
}
