using System.Collections.Generic;
using System.Linq;
namespace RalveLin.Analysis;

public static partial class AnalysisMeshConversion
{
    /// <summary>
    /// The six faces of a hexahedron as its corner nodes 0..7 (0-3 bottom, 4-7 top, counter-clockwise seen from
    /// above), each ordered so that its normal points out of the element.
    /// </summary>
    public static readonly int[][] HexFaces =
    {
        new[] { 0, 3, 2, 1 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 },
        new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 }
    };

    /// <summary>
    /// A key of a face that does not depend on the order of its nodes: the sorted node numbers, e.g. "3,7,12".
    /// </summary>
    public static string Key(IEnumerable<int> nodes) => string.Join(",", nodes.OrderBy(i => i));
}
