using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Turns a linear mesh from the mesher into the quadratic mesh the solver uses.
/// </summary>
public static partial class AnalysisMeshConversion
{
    public static AnalysisMesh Convert(int dimension, double[][] points, int[][] elements, AnalysisBoundary[] boundaries, bool pairRectangles)
    {
        throw new NotImplementedException();
    }
}
