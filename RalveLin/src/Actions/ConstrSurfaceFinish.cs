/*
 * Builds a surface finish symbol as a block from the settings the dialog fills in, and places it
 * by one or two picked points. Start shows the dialog and returns no action when it is cancelled.
 * OnSetAction sets up the point inputs, and every point input reruns Update. Update rebuilds all
 * lines, circles and texts around the current origin and replaces the block's contents. The block
 * stays hidden until Update has run once, so nothing shows before the first point is given.
 */
using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Places a surface finish symbol. Its contents come from the surface finish dialog before the action starts; the
    /// symbol stands with its vertex on the picked point, or, placed with a leader, the leader runs from the picked
    /// surface point to the symbol's vertex at the second point. The symbol is a block of lines, circles and texts in
    /// the drawing plane, as the dialog's preview draws it: height DefaultSymbolHeight times the symbol scale, texts a
    /// third of it.
    /// </summary>
    internal class ConstrSurfaceFinish : ConstructAction
    {
        /// <summary>
        /// Filled once by the dialog in Start and only read afterwards; each Update reads its
        /// standard, grade, symbol type and texts anew.
        /// </summary>
        private readonly SurfaceFinishData data;
        /// <summary>
        /// tip is the surface point the leader starts from and is used only in leader mode; origin
        /// is the symbol's vertex and the block's reference point.
        /// </summary>
        private GeoPoint tip, origin;
        private GeoPointInput originInput;
        private Block block;

        private ConstrSurfaceFinish(SurfaceFinishData data)
        {
            this.data = data;
        }

        /// <summary>The action for the data the dialog returns; null when the dialog is cancelled.</summary>
        internal static ConstrSurfaceFinish Start(IFrame frame)
        {
            SurfaceFinishData data = new SurfaceFinishData();
            // Without a UI service the dialog is skipped and the action runs with the data's
            // defaults; only a cancelled dialog returns null.
            if (frame.UIService != null && !frame.UIService.ShowSurfaceFinishDialog(data)) return null;
            return new ConstrSurfaceFinish(data);
        }

        public override string GetID()
        {
            return "Constr.SurfaceFinish";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            block = Block.Construct();
            block.Name = "SurfaceFinish";
            Frame.Project?.SetDefaults(block);
            originInput = new GeoPointInput("Constr.SurfaceFinish.Position");
            originInput.SetGeoPointEvent += p => { origin = p; Update(); };
            if (data.PlacementMode == SurfaceFinishPlacementMode.Leader)
            {
                GeoPointInput tipInput = new GeoPointInput("Constr.SurfaceFinish.Source");
                tipInput.SetGeoPointEvent += p =>
                {
                    tip = p;
                    // Until the origin is fixed, it follows the tip at WorldLength(30) along both
                    // drawing-plane axes, so while only the tip is given the preview shows the
                    // leader and the symbol diagonally up and to the right of it.
                    if (!originInput.Fixed) origin = p + WorldLength(30) * (ActiveDrawingPlane.DirectionX + ActiveDrawingPlane.DirectionY);
                    Update();
                };
                // The tip comes first, so the second point places the symbol at the leader's other
                // end.
                SetInput(tipInput, originInput);
            }
            else SetInput(originInput);
            ActiveObject = block;
            // Hidden until the first Update fills the block; Update turns it back on.
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private void Update()
        {
            Plane plane = ActiveDrawingPlane;
            GeoVector dx = plane.DirectionX, dy = plane.DirectionY;
            // h is the symbol height and t the text height: with a normalized scale of 2, h is
            // twice DefaultSymbolHeight and t is h/3.
            double h = SurfaceFinishData.DefaultSymbolHeight * SurfaceFinishData.NormalizeScale(data.SymbolScale), t = h / 3.0;
            // Maps drawing-plane coordinates relative to origin to world points: P(0, h) lies h
            // from the vertex along DirectionY.
            GeoPoint P(double x, double y) => origin + x * dx + y * dy;
            GeoObjectList parts = new GeoObjectList();
            void Lines(params GeoPoint[] points)
            {
                // Draws a polyline: n points give n−1 lines joining neighbours, so repeating the
                // first point at the end closes a figure.
                for (int i = 1; i < points.Length; i++) parts.Add(Line.TwoPoints(points[i - 1], points[i]));
            }
            void Circle(GeoPoint center, double r)
            {
                Ellipse circle = Ellipse.Construct();
                circle.SetCirclePlaneCenterRadius(new Plane(center, dx, dy), center, r);
                parts.Add(circle);
            }
            void Label(string text, GeoPoint at, Text.LineAlignMode align)
            {
                if (string.IsNullOrWhiteSpace(text)) return;
                Text label = Text.Construct();
                label.Set(t * dx, t * dy, at, "MS Gothic", text.Trim(), System.Drawing.FontStyle.Regular, Text.AlignMode.Bottom, align);
                parts.Add(label);
            }
            // Estimated text width: each trimmed character counts as 0.8 text heights, so a
            // 5-character text is 4t wide; blank texts count as 0.
            double Width(string text) => string.IsNullOrWhiteSpace(text) ? 0.0 : text.Trim().Length * 0.8 * t;
            // Equal points give no direction for the arrow head, so the leader is left out until
            // they differ.
            if (data.PlacementMode == SurfaceFinishPlacementMode.Leader && !Precision.IsEqual(tip, origin))
            {
                Lines(tip, origin);
                // back runs t from the tip toward the symbol and side is t/4 across it in the
                // drawing plane, giving a V whose point is at the tip.
                GeoVector back = (origin - tip).Normalized * t, side = (plane.Normal ^ back).Normalized * t / 4.0;
                Lines(tip + back + side, tip, tip + back - side);
            }
            // With cos = 1/√3, a leg from the vertex to (h·cos, h) rises at 60° to DirectionX.
            double sqrt3 = Math.Sqrt(3.0), cos = 1.0 / sqrt3;
            if (data.Standard == SurfaceFinishStandard.Legacy)
            {
                if (data.LegacyGrade == LegacySurfaceFinishGrade.NoFinish)
                {
                    // one sine period across 2h, amplitude 0.22h
                    Lines(Enumerable.Range(0, 21).Select(i => P(-h + 2.0 * h * i / 20.0, 1.05 * h + Math.Sin(i / 20.0 * Math.PI * 2.0) * h * 0.22)).ToArray());
                    if (data.HasRequirements) Label(data.RemovalInstruction, P(0.0, 1.05 * h + 0.22 * h + t / 3.0), Text.LineAlignMode.Center);
                }
                else
                {
                    // The number of triangles is one more than the grade's underlying value: a
                    // value of 2 gives three.
                    int count = (int)data.LegacyGrade + 1;
                    double spacing = 0.72 * h, height = spacing * sqrt3 / 2.0;
                    // Each triangle is equilateral with side spacing and points down to the
                    // baseline at spacing/2 past its left corner; neighbouring triangles touch at
                    // their top corners.
                    for (int i = 0; i < count; i++) Lines(P(i * spacing, height), P(i * spacing + spacing / 2.0, 0.0), P((i + 1) * spacing, height), P(i * spacing, height));
                    if (data.HasRequirements)
                    {
                        // From the last triangle's lower point a line rises at 60° for a length of
                        // 2.1h and then runs 2.4h along DirectionX; the processing method is
                        // centred over that horizontal part.
                        GeoPoint apex = P((count - 0.5) * spacing, 0.0), first = apex + 1.05 * h * dx + 1.05 * h * sqrt3 * dy;
                        Lines(apex, first, first + 2.4 * h * dx);
                        Label(data.ProcessingMethod, first + 1.2 * h * dx + t / 3.0 * dy, Text.LineAlignMode.Center);
                        // The removal instruction is centred over the whole row of triangles, just
                        // above their tops.
                        Label(data.RemovalInstruction, P(count * spacing / 2.0, height + t / 3.0), Text.LineAlignMode.Center);
                    }
                }
            }
            else
            {
                // The long leg ends at (2h·cos, 2h), twice as high as the short leg's end at
                // (−h·cos, h); the reference line and the all-around circle start from that end.
                GeoPoint right = P(2.0 * h * cos, 2.0 * h);
                Lines(P(-h * cos, h), origin, right);
                // A bar across the top of the short leg closes the triangle; RemovalProhibited
                // instead gets a circle of radius h/4 centred at height h/2 inside the V.
                if (data.SymbolType == SurfaceFinishSymbolType.MaterialRemovalRequired) Lines(P(-h * cos, h), P(h * cos, h));
                else if (data.SymbolType == SurfaceFinishSymbolType.RemovalProhibited) Circle(P(0.0, h / 2.0), h / 4.0);
                if (data.AllAround) Circle(right, 0.28 * h);
                // A Basic symbol never shows the removal instruction, neither as text nor in the
                // width of the reference line.
                string removal = data.SymbolType == SurfaceFinishSymbolType.Basic ? string.Empty : data.RemovalInstruction;
                string lay = SurfaceFinishData.GetLaySymbol(data.LayDirection);
                string[] texts = { data.ParameterA, data.ParameterB, data.ProcessingMethod, removal };
                // the reference line only when requirements are on or some field has content
                if (data.HasRequirements || texts.Any(s => !string.IsNullOrWhiteSpace(s)) || lay.Length > 0 || !string.IsNullOrWhiteSpace(data.MachiningAllowance))
                {
                    double textWidth = texts.Max(Width), length = SurfaceFinishData.DefaultReferenceLineLengthFactor * h;
                    // The line keeps at least its default length and grows to fit the widest text
                    // plus the start and end padding: a 5-character widest text needs (start + end
                    // padding)·h + 4t.
                    if (textWidth > 0.0) length = Math.Max(length, (SurfaceFinishData.ReferenceTextStartFactor + SurfaceFinishData.ReferenceTextEndPaddingFactor) * h + textWidth);
                    Lines(right, right + length * dx);
                    GeoPoint text = right + SurfaceFinishData.ReferenceTextStartFactor * h * dx;
                    // The lay symbol and the machining allowance sit just above the vertex level,
                    // 0.3t beyond half the short leg's horizontal reach; the lay symbol is to the
                    // right and the allowance, right-aligned, to the left.
                    double symbolX = h * cos / 2.0 + 0.3 * t;
                    // The processing method goes above the reference line, and parameter A and the
                    // removal instruction go in rows 1.3t and 2.6t below it; parameter B sits in
                    // the same column at the low level of the lay and allowance texts.
                    Label(data.ProcessingMethod, text + t / 3.0 * dy, Text.LineAlignMode.Left);
                    Label(data.ParameterA, text - 1.3 * t * dy, Text.LineAlignMode.Left);
                    Label(removal, text - 2.6 * t * dy, Text.LineAlignMode.Left);
                    Label(data.ParameterB, P(2.0 * h * cos + SurfaceFinishData.ReferenceTextStartFactor * h, t / 3.0), Text.LineAlignMode.Left);
                    Label(lay, P(symbolX, t / 3.0), Text.LineAlignMode.Left);
                    Label(data.MachiningAllowance, P(-symbolX, t / 3.0), Text.LineAlignMode.Right);
                }
            }
            // The vertex becomes the block's reference point, so the block is positioned by
            // origin.
            block.RefPoint = origin;
            block.Set(parts);
            ShowActiveObject = true;
        }
    }
}
