/*
 * Caches BorderOperation objects under an order-independent pair of border ids, so two borders get
 * one shared operation per cache whatever order they arrive in.
 */
using System;
using System.Collections.Generic;

namespace RalveLin.Shapes
{
	internal class BorderPair : IComparable
	{
		private int id1;
		private int id2;
		public BorderPair(Border bdr1, Border bdr2)
		{
			// Smaller id first, so (5,3) and (3,5) become equal keys.
			if (bdr1.Id < bdr2.Id)
			{
				id1 = bdr1.Id;
				id2 = bdr2.Id;
			}
			else
			{
				id1 = bdr2.Id;
				id2 = bdr1.Id;
			}
		}

		public override int GetHashCode()
		{
			return id1.GetHashCode() ^ id2.GetHashCode();
		}
		public override bool Equals(object obj)
		{
			if (obj is BorderPair bp)
			{
				return (id1 == bp.id1) && (id2 == bp.id2);
			}
			else
				return base.Equals(obj);
		}


		/// <summary>
		/// Orders by first id, then second; a non-pair argument yields -1.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{
			if (obj is BorderPair bp)
			{
				if (bp.id1 == id1)
					return (id2.CompareTo(bp.id2));
				else
					return (id1.CompareTo(bp.id1));
			}
			return -1;
		}

		internal static BorderOperation GetBorderOperation(
			Dictionary<BorderPair, BorderOperation> borderOperationCache,
			Border bdr1,
			Border bdr2,
			double precision
			)
		{
			BorderOperation bop;
			// With no cache, each call builds a new operation.
			if (borderOperationCache == null)
			{
				// Zero precision selects the constructor without a precision argument.
				if (precision==0)
				{
					bop = new BorderOperation(bdr1, bdr2);
				}
				else
				{
					bop = new BorderOperation(bdr1, bdr2, precision);
				}
				return bop;
			}
			
			BorderPair bdr12 = new BorderPair(bdr1, bdr2);
			if (!borderOperationCache.TryGetValue(bdr12, out bop))
			{
				if(precision==0)
				{ 
					bop = new BorderOperation(bdr1, bdr2);
				}
				else
				{ 
					bop = new BorderOperation(bdr1, bdr2, precision);
				}
				borderOperationCache[bdr12] = bop;
			}
			else
				bop.MakeUnused();
			return bop;
		}

	}
}
