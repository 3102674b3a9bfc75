/*
 * Holds edge bookkeeping. EdgeReference attaches an Edge as user data and links back to the value
 * it overrides. StepEdgeDescriptor records a curve, its two vertices, its orientation and the
 * edges created from it, and gives every descriptor a distinct id.
 */
using System.Collections.Generic;

namespace RalveLin
{
	internal class EdgeReference : IManageUserData
	{
		public EdgeReference(Edge referencedEdge)
		{
			this.referencedEdge = referencedEdge;
		}
		public static string UserDataName = "RalveLin.EdgeReference";
		public Edge referencedEdge;
		public EdgeReference previous;

		#region IManageUserData Members

		/// <summary>
		/// The clone keeps the same edge but not the previous link.
		/// </summary>
		object IManageUserData.Clone()
		{
			return new EdgeReference(referencedEdge);
		}

		UserInterface.IShowProperty IManageUserData.GetShowProperty()
		{
			return null;
		}

		/// <summary>
		/// An overriding EdgeReference links back to this one, forming a chain of replaced
		/// references.
		/// </summary>
		void IManageUserData.Overriding(IManageUserData newValue)
		{
			if (newValue is EdgeReference edgeReference)
				edgeReference.previous = this;
		}

		#endregion
	}

	class StepEdgeDescriptor
	{
		/// <summary>
		/// Used only as the lock around idCounter, so ids stay distinct across threads.
		/// </summary>
		static private string lockStatic = "";
		static private int idCounter = 0;
		public int id;
		public GeoObject.ICurve curve;
		public Vertex vertex1;
		public Vertex vertex2;
		/// <summary>
		/// When this is false, FirstVertex and LastVertex swap vertex1 and vertex2.
		/// </summary>
		public bool forward;
		public bool isSeam;
		public bool? declaredOuterBound;
		public Curve2D.ICurve2D curve2d;
		public List<Edge> createdEdges;
		// 分割しても同じロック対象を使う
		public Locker locker;

		public class Locker
		{
			public Locker(StepEdgeDescriptor original)
			{
				this.original = original;
			}
			public StepEdgeDescriptor original;
		}

		public StepEdgeDescriptor(GeoObject.ICurve curve)
		{
			this.curve = curve;
			vertex1 = null;
			vertex2 = null;
			forward = true;
			createdEdges = new List<Edge>(1);
			lock (lockStatic)
			{
				id = idCounter++;
			}
			locker = new Locker(this);
		}
		public StepEdgeDescriptor(GeoObject.ICurve curve, Vertex vertex1, Vertex vertex2, bool forward)
		{
			this.curve = curve;
			this.vertex1 = vertex1;
			this.vertex2 = vertex2;
			this.forward = forward;
			createdEdges = new List<Edge>(1);
			lock (lockStatic)
			{
				id = idCounter++;
			}
			locker = new Locker(this);
		}
		/// <summary>
		/// The clone shares the curve, the createdEdges list and the locker, but gets a new id, its
		/// own vertices and direction; isSeam and curve2d are not copied.
		/// </summary>
		public StepEdgeDescriptor(StepEdgeDescriptor toClone, Vertex vertex1, Vertex vertex2, bool forward)
		{
			this.curve = toClone.curve;
			this.createdEdges = toClone.createdEdges; // 辺は共通なので、toCloneの中にも追加される
			this.vertex1 = vertex1;
			this.vertex2 = vertex2;
			this.forward = forward;
			this.declaredOuterBound = toClone.declaredOuterBound;
			lock (lockStatic)
			{
				id = idCounter++;
			}
			locker = toClone.locker;
		}
		/// <summary>
		/// The given edge is already recorded as created, and its vertices are taken over.
		/// </summary>
		public StepEdgeDescriptor(Edge edge, bool forward)
		{
			curve = edge.Curve3D;
			createdEdges = new List<Edge>(1);
			createdEdges.Add(edge);
			vertex1 = edge.Vertex1;
			vertex2 = edge.Vertex2;
			this.forward = forward;
			lock (lockStatic)
			{
				id = idCounter++;
			}
			locker = new Locker(this);
		}

		/// <summary>
		/// Any existing vertices are replaced by new ones at the curve's start and end points.
		/// </summary>
		internal void MakeVertices()
		{
			vertex1 = new Vertex(curve.StartPoint);
			vertex2 = new Vertex(curve.EndPoint);
		}

		public Vertex FirstVertex
		{
			get
			{
				if (forward) return vertex1;
				else return vertex2;
			}
		}
		public Vertex LastVertex
		{
			get
			{
				if (!forward) return vertex1;
				else return vertex2;
			}
		}
	}
}
