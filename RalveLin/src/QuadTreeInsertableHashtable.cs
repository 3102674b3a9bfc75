using System.Collections;
using RalveLin.GeoObject;

namespace RalveLin
{
	/// <summary>
	/// Hashtable that holds each IQuadTreeInsertable item at most once.
	/// </summary>
	class QuadTreeInsertableHashtable : Hashtable
	{
		public void Add(IQuadTreeInsertable ObjectToAdd)
		{
			// A repeated insert is ignored instead of letting Hashtable.Add throw on a duplicate
			// key; the value is always null, so only the keys matter.
			if(!this.ContainsKey(ObjectToAdd))	this.Add(ObjectToAdd, null);
		}
	}
}

namespace RalveLin
{
	/// <summary>
	/// Implementation of IQuadTreeInsertable for a collection of items that belong to one geometric object.
	/// </summary>
	class QuadTreeItemCollection : IQuadTreeInsertable
	{
		private IQuadTreeInsertable[] list;
		private GeoObject.IGeoObject refgeo;

		/// <summary>
		/// Initializes a new instance of the <see cref="QuadTreeItemCollection"/> class.
		/// </summary>
		/// <param name="refgeo">The geometric object the items belong to.</param>
		/// <param name="list">The list of items to add.</param>
		public QuadTreeItemCollection(GeoObject.IGeoObject refgeo, IQuadTreeInsertable[] list)
		{
			this.list = list;
			this.refgeo = refgeo;
		}

		/// <summary>
		/// The extent is the union of all member extents; with an empty list the result stays
		/// BoundingRect.EmptyBoundingRect.
		/// </summary>
		BoundingRect IQuadTreeInsertable.GetExtent()
		{
			BoundingRect extent = BoundingRect.EmptyBoundingRect;
			for (int i = 0; i<list.Length; i++)
			{
				extent.MinMax(list[i].GetExtent());
			}
			return extent;
		}

		/// <summary>
		/// A hit on any member counts as a hit on the whole collection, and the search stops at the
		/// first one.
		/// </summary>
		bool IQuadTreeInsertable.HitTest(ref BoundingRect rect, bool includeControlPoints)
		{
			for (int i = 0 ; i<list.Length; i++)
			{
				if (list[i].HitTest(ref rect, includeControlPoints)) return true;
			}	
			return false;
		}

		/// <summary>
		/// Every member resolves to the same owning geometric object, so hits map back to that
		/// object rather than to the individual item.
		/// </summary>
		object IQuadTreeInsertable.ReferencedObject
		{
			get
			{
				return refgeo;
			}
		}

	}
}
