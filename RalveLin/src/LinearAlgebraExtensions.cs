using MathNet.Numerics.LinearAlgebra;

namespace RalveLin
{
    /// <summary>
    /// Checks on MathNet vectors used by the Newton steps of the fillet code.
    /// </summary>
    internal static class LinearAlgebraExtensions
    {
        /// <summary>
        /// True when the vector exists and every entry is a finite number (a singular solve gives NaN or infinity).
        /// </summary>
        internal static bool IsValid(this Vector<double> vector)
        {
            if (vector == null) return false;
            for (int i = 0; i < vector.Count; i++)
            {
                if (double.IsNaN(vector[i]) || double.IsInfinity(vector[i])) return false;
            }
            return true;
        }
    }
}
