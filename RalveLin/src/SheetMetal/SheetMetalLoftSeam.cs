/*
 * Builds the sheet-metal solid for a lofted roll whose seam is cut open. It takes the flat outline
 * from one of two sources: the rounded-loft boundary curves, or the outer boundary ring of a
 * triangulated layout. It then cuts a thin gap along two seam edges, extrudes the result to
 * thickness and moves it into place. The flat solid is returned as is, or its snapshot is handed
 * to the loft machining builder to make the formed part.
 */
namespace RalveLin.SheetMetal;

using System;
using System.Collections.Generic;
using System.Linq;
using GeoObject;
using Shapes;

internal static class SheetMetalLoftSeam
{
    /// <summary>
    /// True only for seam mode 1 on a lofted roll (LoftKind not 0), and then only when forming mode
    /// is 0 or LoftKind is 2 or more.
    /// </summary>
    internal static bool UsesDevelopedCut(SheetMetalRollData d)
        => d.SeamMode == 1 && d.LoftKind != 0 && (d.FormingMode==0||d.LoftKind>=2);
    internal static Solid Build(SheetMetalPart part, bool flat)
    {
        SheetMetalRollData d = part.Roll; d.Validate();
        // In rounded forming, the neutral-layer offset (K × thickness) must stay below the radius
        // bound, with a 1e-6 margin.
        if (d.FormingMode == 1 && part.Rules.KFactor * part.Rules.Thickness >= SheetMetalRoundedLoft.RadiusBound(d) - 1e-6) throw SheetMetalLoft.Invalid();
        SimpleShape outer; GeoPoint a,b,c,e; 
        if(d.FormingMode==1){
            var boundary=SheetMetalRoundedLoft.FlatBoundary(d);
            outer=new SimpleShape(new Border(boundary.Select(p=>p.GetProjectedCurve(Plane.XYPlane)).ToArray()));
            int n=SheetMetalRoundedLoft.Patches(d).Count;
            // a–b and c–e are the two seam edges: a and b are the start points of the first and
            // last boundary curves, and c–e is the curve at index n, the patch count.
            a=boundary[0].StartPoint;b=boundary.Last().StartPoint;c=boundary[n].StartPoint;e=boundary[n].EndPoint;
        }else{
        SheetMetalLoft.Mesh mesh = SheetMetalLoft.Layout(d);
        Dictionary<(int, int), (int, int)> boundaryEdges = []; foreach (int[] tri in mesh.Faces) for (int i = 0; i < 3; i++)
            {
                int u = tri[i], v = tri[(i + 1) % 3]; var key = (Math.Min(u, v), Math.Max(u, v));
                // An edge shared by two triangles is seen twice, and the second sighting removes
                // it, so only edges used once (the outline) remain, kept in their face direction.
                if (!boundaryEdges.Remove(key)) boundaryEdges.Add(key, (u, v));
            }
        // If two boundary edges leave the same vertex, ToDictionary throws. The walk starts from
        // the lowest vertex index so the ring's start is fixed.
        Dictionary<int, int> next = boundaryEdges.Values.ToDictionary(edge => edge.Item1, edge => edge.Item2); int first = next.Keys.Min(), current = first; List<GeoPoint2D> ring = [];
        do
        {
            // A broken chain (no outgoing edge) means the outline is not closed.
            GeoPoint v = mesh.Flat[current]; ring.Add(new(v.x, v.y)); if (!next.Remove(current, out current)) throw SheetMetalLoft.Invalid();
        } while (current != first);
        // Leftover edges mean a second loop, such as a hole or a separate piece, which is
        // rejected.
        if (next.Count != 0) throw SheetMetalLoft.Invalid();
        outer = new(Border.MakePolygon([.. ring]));
        int[] s0=mesh.Faces[0], en=mesh.Faces.Last();
        // Seam edges come from the first face (vertices 0 and 2) and the last face (vertices 1 and
        // 2).
        a=mesh.Flat[s0[0]];b=mesh.Flat[s0[2]];c=mesh.Flat[en[1]];e=mesh.Flat[en[2]];
        }CompoundShape shape = new([outer]);
        foreach (var (x, y) in new[] { (a, b), (c, e) })
        {
            // The slot runs along the edge and reaches halfSpan past both ends. Example: with
            // SeamGap 0.5 and thickness 1, halfSpan is 1.5 and the slot is 0.5 wide (±0.25 about
            // the edge).
            var u = (y - x).Normalized; var side = u ^ GeoVector.ZAxis; double halfSpan = d.SeamGap + part.Rules.Thickness;
            var center0 = x - halfSpan * u; var center1 = y + halfSpan * u; var offset = d.SeamGap / 2 * side;
            SimpleShape gap = new(Border.MakePolygon([.. new[] { center0 - offset, center1 - offset, center1 + offset, center0 + offset }.Select(v => new GeoPoint2D(v.x, v.y))]));
            shape = CompoundShape.Difference(shape, new(gap), 1e-7);
        }
        // The cut must leave one connected piece with no holes and a nonzero area.
        if (shape.SimpleShapes.Length != 1 || shape.SimpleShapes[0].Holes.Length != 0 || shape.Area < 1e-7) throw SheetMetalLoft.Invalid();
        Face face = Face.MakeFace(new PlaneSurface(Plane.XYPlane), shape.SimpleShapes[0]);
        // The prism grows toward −Z, so the top face lies at z = 0 before Placement is applied.
        Solid result = (Solid)Make3D.MakePrism(face, -part.Rules.Thickness * GeoVector.ZAxis); SheetMetalOperations.ValidateSolid(result); result.Modify(d.Placement);
        if (flat) return result;
        SheetMetalPart built = new() { Rules = part.Rules, Roll = d, RollFlatGeometry = SheetMetalBending.Snapshot(result) };
        return SheetMetalLoftMachining.Build(built);
    }
}
