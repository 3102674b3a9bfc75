using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Analysis of a beam in space from its beam definition.
/// </summary>
public static class BeamAnalysis3D
{
    public static MemberResult Solve(MemberProblem problem, CancellationToken token)
    {
        throw new NotImplementedException();
    }

    /// <summary>The local axes (x along the beam, y, z rotated by the beam's rotation) as three unit vectors.</summary>
    public static double[][] Basis(BeamDefinition2D beam)
    {
        double[] v = new double[3];
        for (int i = 0; i < 3; i++) v[i] = beam.End[i] - beam.Start[i];
        double length = Math.Sqrt(v[0] * v[0] + v[1] * v[1] + v[2] * v[2]);
        if (length < 1e-9) throw new ArgumentException("梁の長さは正の数にしてください。");
        double[] axis = { v[0] / length, v[1] / length, v[2] / length };
        // The helper axis is kept away from the beam axis, as in the member solver.
        double[] helper = Math.Abs(axis[2]) < .9 ? new[] { 0, 0, 1.0 } : new[] { 0, 1.0, 0 };
        double[] y = Cross(helper, axis);
        double norm = Math.Sqrt(y[0] * y[0] + y[1] * y[1] + y[2] * y[2]);
        for (int i = 0; i < 3; i++) y[i] /= norm;
        double[] z = Cross(axis, y);
        double angle = beam.RotationDegrees * Math.PI / 180;
        double[] y2 = new double[3];
        for (int i = 0; i < 3; i++) y2[i] = y[i] * Math.Cos(angle) + z[i] * Math.Sin(angle);
        return new[] { axis, y2, Cross(axis, y2) };
    }

    /// <summary>The loads of a condition as a short text (forces in N, moments in N·mm).</summary>
    public static string ConditionText(BeamCondition2D condition) => condition.Kind switch
    {
        "point" => $"Fx={condition.X:G6}, Fy={condition.Y:G6}, Fz={condition.Z:G6} N",
        "moment" => $"Mx={condition.MomentX:G6}, My={condition.MomentY:G6}, Mz={condition.Moment:G6} N·mm",
        "distributed" => $"{condition.StartLoad:G6} → {condition.EndLoad:G6} N/mm",
        _ => ""
    };

    private static double[] Cross(double[] a, double[] b) =>
        new[] { a[1] * b[2] - a[2] * b[1], a[2] * b[0] - a[0] * b[2], a[0] * b[1] - a[1] * b[0] };
}
