using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// The finite element solver for the quadratic meshes.
/// </summary>
public static class AnalysisSolver
{
    public static AnalysisResult Solve(AnalysisProblem problem, CancellationToken cancellation, Action<string>? progress = null)
    {
        throw new NotImplementedException();
    }

    /// <summary>Derivatives of the element's shape functions at the local point <paramref name="xi"/> in global
    /// coordinates ([axis, node]); returns the Jacobian determinant.</summary>
    public static double Gradient(int dimension, double[][] points, int[] connectivity, double[] xi, out double[,] derivatives)
    {
        throw new NotImplementedException();
    }
}
