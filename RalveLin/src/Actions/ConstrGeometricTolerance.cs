using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Places a geometric tolerance (feature control frame) with a leader. Its contents come from the geometric
    /// tolerance dialog before the action starts; the leader runs from the picked feature point to the frame's left
    /// side at the second point. The frame is a block of lines and texts in the drawing plane, its text height that of
    /// the current dimension style.
    /// </summary>
    internal class ConstrGeometricTolerance : ConstructAction
    {
        private readonly GeometricToleranceData data;
        private GeoPoint source, position;
        private GeoPointInput positionInput;
        private Block block;

        private ConstrGeometricTolerance(GeometricToleranceData data)
        {
            this.data = data;
        }

        /// <summary>The action for the data the dialog returns; null when the dialog is cancelled.</summary>
        internal static ConstrGeometricTolerance Start(IFrame frame)
        {
            GeometricToleranceData data = new GeometricToleranceData();
            if (frame.UIService != null && !frame.UIService.ShowGeometricToleranceDialog(data)) return null;
            return new ConstrGeometricTolerance(data);
        }

        public override string GetID()
        {
            return "Constr.GeometricTolerance";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            block = Block.Construct();
            block.Name = "GeometricTolerance";
            Frame.Project?.SetDefaults(block);
            GeoPointInput sourceInput = new GeoPointInput("Constr.GeometricTolerance.Source");
            sourceInput.SetGeoPointEvent += p =>
            {
                source = p;
                // until the frame is placed it follows the source at 15 screen units diagonally
                if (!positionInput.Fixed) position = p + WorldLength(15) * (ActiveDrawingPlane.DirectionX + ActiveDrawingPlane.DirectionY);
                Update();
            };
            positionInput = new GeoPointInput("Constr.GeometricTolerance.Position");
            positionInput.SetGeoPointEvent += p => { position = p; Update(); };
            SetInput(sourceInput, positionInput);
            ActiveObject = block;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private static readonly string[] characteristicSymbols = { "⏤", "⏥", "○", "⌭", "⌒", "⌓", "∠", "⊥", "∥", "⌖", "◎", "⌯", "↗", "⌰" };

        private static string Modifier(MaterialCondition condition)
        {
            return condition switch { MaterialCondition.MMC => "Ⓜ", MaterialCondition.LMC => "Ⓛ", MaterialCondition.RFS => "Ⓢ", _ => string.Empty };
        }

        /// <summary>The leader with its arrow, the characteristic's cell over all rows, then per row the tolerance and the
        /// datum references that are given.</summary>
        private void Update()
        {
            GeoVector dx = ActiveDrawingPlane.DirectionX, dy = ActiveDrawingPlane.DirectionY;
            double h = Frame.Project?.DimensionStyleList?.Current?.TextSize ?? 3.5, cell = 2.0 * h;
            GeometricToleranceRow[] rows = data.Rows.Where(r => r != null).ToArray();
            GeoObjectList parts = new GeoObjectList();
            GeoPoint top = position + rows.Length * cell / 2.0 * dy;
            Line leader = Line.TwoPoints(position, source);
            parts.Add(leader);
            if (leader.Length > h)
            {
                GeoVector back = (position - source).Normalized * h, side = (ActiveDrawingPlane.Normal ^ back).Normalized * h / 4.0;
                parts.Add(Line.TwoPoints(source, source + back + side));
                parts.Add(Line.TwoPoints(source, source + back - side));
            }
            AddCell(parts, top, cell, rows.Length * cell, characteristicSymbols[(int)data.Characteristic], h, dx, dy);
            for (int i = 0; i < rows.Length; i++)
            {
                GeoPoint left = top + cell * dx - i * cell * dy;
                string tolerance = (rows[i].Diameter ? "⌀" : string.Empty) + rows[i].Tolerance?.Trim() + Modifier(rows[i].Modifier);
                left += AddCell(parts, left, Width(tolerance, h), cell, tolerance, h, dx, dy) * dx;
                foreach (GeometricToleranceDatumReference datum in rows[i].DatumReferences ?? new GeometricToleranceDatumReference[0])
                {
                    if (string.IsNullOrWhiteSpace(datum?.Identifier)) continue;
                    string text = datum.Identifier.Trim() + Modifier(datum.Modifier);
                    left += AddCell(parts, left, Width(text, h), cell, text, h, dx, dy) * dx;
                }
            }
            block.RefPoint = position;
            block.Set(parts);
            ShowActiveObject = true;
        }

        private static double Width(string text, double h)
        {
            return Math.Max(2.0 * h, text.Length * 0.8 * h + h);
        }

        /// <summary>A rectangle from its top left corner with the text in its middle; returns the width.</summary>
        private static double AddCell(GeoObjectList parts, GeoPoint topLeft, double width, double height, string text, double h, GeoVector dx, GeoVector dy)
        {
            GeoPoint[] corners = { topLeft, topLeft + width * dx, topLeft + width * dx - height * dy, topLeft - height * dy };
            for (int i = 0; i < 4; i++) parts.Add(Line.TwoPoints(corners[i], corners[(i + 1) % 4]));
            Text label = Text.Construct();
            label.Set(h * dx, h * dy, topLeft + width / 2.0 * dx - height / 2.0 * dy, "MS Gothic", text, System.Drawing.FontStyle.Regular, Text.AlignMode.Center, Text.LineAlignMode.Center);
            parts.Add(label);
            return width;
        }
    }
}
