using System;
using System.Linq;
namespace RalveLin.Analysis;

/// <summary>
/// Lengths and areas of the boundaries of a mesh that a condition selects (for the load summary: a traction times
/// the area, a line force times the length gives the total force).
/// </summary>
public sealed class AnalysisBoundaryMeasure
{
    private readonly AnalysisMesh mesh;

    public AnalysisBoundaryMeasure(AnalysisMesh mesh)
    {
        this.mesh = mesh ?? throw new ArgumentNullException(nameof(mesh));
    }

    /// <summary>
    /// The total length in mm of the selected edges (2D boundaries, 3D edges), or the total area in mm² of selected
    /// 3D faces. Throws ArgumentException when the selection does not resolve on the mesh.
    /// </summary>
    public double Measure(AnalysisCondition selection)
    {
        return AnalysisSelection.Faces(mesh, selection).Sum(b => b.Nodes.Length == 3 ? EdgeLength(b.Nodes) : FaceArea(b.Nodes));
    }

    /// <summary>
    /// The loaded area in mm²: in 2D the edge length times the plate thickness, in 3D the area of the selected faces.
    /// </summary>
    public double Area(AnalysisCondition selection, double thickness)
    {
        if (mesh.Dimension == 2) return Measure(selection) * thickness;
        return AnalysisSelection.Faces(mesh, selection).Sum(b => b.Nodes.Length == 3 ? 0.0 : FaceArea(b.Nodes));
    }

    /// <summary>A quadratic edge: end nodes 0 and 1, middle node 2.</summary>
    private double EdgeLength(int[] nodes) => Distance(nodes[0], nodes[2]) + Distance(nodes[2], nodes[1]);

    /// <summary>A quadratic triangle (corners 0-2 of 6 nodes) or quadrilateral (corners 0-3 of 8 nodes).</summary>
    private double FaceArea(int[] nodes)
    {
        double area = TriangleArea(nodes[0], nodes[1], nodes[2]);
        if (nodes.Length == 8) area += TriangleArea(nodes[0], nodes[2], nodes[3]);
        return area;
    }

    private double Distance(int a, int b)
    {
        double[] p = mesh.Points[a], q = mesh.Points[b];
        return Math.Sqrt((p[0] - q[0]) * (p[0] - q[0]) + (p[1] - q[1]) * (p[1] - q[1]) + (p[2] - q[2]) * (p[2] - q[2]));
    }

    private double TriangleArea(int a, int b, int c)
    {
        double[] p = mesh.Points[a], q = mesh.Points[b], r = mesh.Points[c];
        double ux = q[0] - p[0], uy = q[1] - p[1], uz = q[2] - p[2], vx = r[0] - p[0], vy = r[1] - p[1], vz = r[2] - p[2];
        double cx = uy * vz - uz * vy, cy = uz * vx - ux * vz, cz = ux * vy - uy * vx;
        return 0.5 * Math.Sqrt(cx * cx + cy * cy + cz * cz);
    }
}
