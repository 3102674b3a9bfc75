/*
 * Replaces the static Edge.suppressedPaintEdgeIds set for a scope and restores the previous set
 * once on Dispose, so nested using scopes unwind in order.
 */
using System;
using System.Collections.Generic;

namespace RalveLin
{
	internal sealed class EdgePaintSuppressionScope : IDisposable
	{
		private readonly ISet<Guid>? previous;
		private bool disposed;

		internal EdgePaintSuppressionScope(ISet<Guid>? suppressedEdgeIds)
		{
			previous = Edge.suppressedPaintEdgeIds;
			Edge.suppressedPaintEdgeIds = suppressedEdgeIds;
		}

		public void Dispose()
		{
			if (disposed) return;
			disposed = true;
			Edge.suppressedPaintEdgeIds = previous;
		}
	}
}
