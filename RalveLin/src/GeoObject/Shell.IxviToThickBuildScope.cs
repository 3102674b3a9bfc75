/*
 * Holds the earlier values of two thick build settings and writes them back on Dispose, so a using
 * block can change them and have them restored on exit, even on an exception.
 */
using System;

namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// Restores the thick build settings of the thread when disposed.
        /// </summary>
        internal sealed class IxviToThickBuildScope : IDisposable
        {
            private readonly int? oldBudget;
            private readonly bool? oldSkip;
            public IxviToThickBuildScope(int? oldBudget, bool? oldSkip)
            {
                this.oldBudget = oldBudget;
                this.oldSkip = oldSkip;
            }
            public void Dispose()
            {
                // A null is written back too, so a setting with no override before the scope has
                // none after it.
                thickIntersectionEdgeBudgetOverride = oldBudget;
                thickForceSkipExpensiveBuild = oldSkip;
            }
        }
    }
}
