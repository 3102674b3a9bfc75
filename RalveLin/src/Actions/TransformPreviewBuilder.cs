using System;
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Builds the preview objects that the move/copy actions show while the mouse moves.
    /// </summary>
    public static class TransformPreviewBuilder
    {
        /// <summary>Above this many objects the preview is the bounding box of the objects.</summary>
        private const int MaxPreviewObjects = 1000;

        /// <summary>Previews for the objects; large selections get a bounding box instead (<paramref name="usesBoundsPreview"/>).</summary>
        public static GeoObjectList CreatePreviewObjects(GeoObjectList originals, out bool usesBoundsPreview)
        {
            GeoObjectList res = new GeoObjectList();
            usesBoundsPreview = originals.Count > MaxPreviewObjects;
            if (!usesBoundsPreview)
            {
                foreach (IGeoObject go in originals) res.Add(CreatePreviewObject(go));
                return res;
            }
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            extent.MinMax(originals);
            if (extent.IsEmpty) return res;
            GeoPoint[] p = extent.Points;
            // The twelve edges of the box: the bottom and top squares (corners 0-3 and 4-7) and
            // the four verticals.
            for (int i = 0; i < 4; i++)
            {
                AddLine(res, p[i], p[(i + 1) % 4]);
                AddLine(res, p[i + 4], p[(i + 1) % 4 + 4]);
                AddLine(res, p[i], p[i + 4]);
            }
            return res;
        }

        private static void AddLine(GeoObjectList list, GeoPoint from, GeoPoint to)
        {
            Line line = Line.Construct();
            line.SetTwoPoints(from, to);
            list.Add(line);
        }

        /// <summary>A copy of the object to show at the moved place.</summary>
        public static IGeoObject CreatePreviewObject(IGeoObject original)
        {
            return original.Clone();
        }

        /// <summary>Clones of the objects, each modified by <paramref name="m"/>.</summary>
        public static GeoObjectList CloneAndModify(GeoObjectList originals, ModOp m)
        {
            GeoObjectList res = new GeoObjectList();
            foreach (IGeoObject go in originals)
            {
                IGeoObject clone = go.Clone();
                clone.Modify(m);
                res.Add(clone);
            }
            return res;
        }

        /// <summary>Paints the preview objects in the feedback colour.</summary>
        public static void SetFeedbackColor(GeoObjectList previewObjects, Color color)
        {
            foreach (IGeoObject go in previewObjects)
            {
                if (go is IColorDef colorDef) colorDef.ColorDef = new ColorDef(string.Empty, color);
            }
        }
    }
}
