using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Analysis of a beam in a plane from its beam definition.
/// </summary>
public static class BeamAnalysis2D
{
    public static MemberResult Solve(MemberProblem problem, CancellationToken token)
    {
        throw new NotImplementedException();
    }

    /// <summary>The equivalent nodal loads (local x, y, θ at both ends) of a load varying linearly from
    /// <paramref name="start"/> to <paramref name="end"/> on a member of length <paramref name="length"/>.</summary>
    public static double[] EquivalentLoad(double length, double start, double end)
    {
        double l = length;
        double fy1 = l * (7 * start + 3 * end) / 20;
        double fy2 = l * (3 * start + 7 * end) / 20;
        double m1 = l * l * (3 * start + 2 * end) / 60;
        double m2 = -l * l * (2 * start + 3 * end) / 60;
        return new[] { 0.0, fy1, m1, 0.0, fy2, m2 };
    }
}
