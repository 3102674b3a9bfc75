/*
 * Helper routines and small state-carrying scopes for stripe assembly on a B-rep. One group
 * repairs face loops: it cuts a two-edge spur out of a loop, normalises cylinder edges into a
 * single loop with positive signed area, and restores the exact toroidal outline order, rolling
 * back on failure. SupportReplacementScope maps rails onto a support face's parameter space,
 * checks pcurves against 3D samples, and locates marker trims. It also flattens curves into a wire
 * list and swaps provisional boundary chains on the rebuilt face. SupportTrimScope places 3D
 * points on a border outline as a parameter i+t, extracts outline pieces between two such
 * parameters, and decides whether a terminal rail can be detached. Most scopes read shared
 * StripeAssemblyScope state such as tangentRailsBySelectedEdge and knownIntersections, and report
 * through its trace callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
		private sealed partial class StripeAssemblyScope
		{
			/// <summary>
			/// Walks the loop cyclically and stops at the first adjacent pair (i, i+1 mod n) that
			/// IsLoopSpur accepts. The face's loop reference is then swapped for the other edges,
			/// both spur edges are detached, and cached data is dropped. With six edges, if edges 5
			/// and 0 form the spur, nextIndex wraps to 0 and the survivors are indices 1 to 4. At
			/// most one spur is removed per call. False means no spur was found or the face refused
			/// the new loop.
			/// </summary>
			internal bool gpd(Face face, Edge[] loop, ref abe a)
			{
				// Removing a spur takes out two edges, so a loop of fewer than five would leave
				// fewer than three.
				if (loop == null || loop.Length < 5)
				{
					return false;
				}
				int edgeIndex = 0;
				while (edgeIndex < loop.Length)
				{
					int nextIndex = (edgeIndex + 1) % loop.Length;
					if (BRepOperation.IsLoopSpur(loop[edgeIndex], loop[nextIndex], ref a))
					{
						Edge edge = loop[edgeIndex];
						Edge edge2 = loop[nextIndex];
						// Filters by position rather than by edge identity, so the survivors keep
						// their original loop order.
						Edge[] array = loop.Where((Edge candidate, int index) => index != edgeIndex && index != nextIndex).ToArray();
						if (array.Length < 3 || !face.IxviToReplaceLoopReference(loop, array))
						{
							return false;
						}
						// Detaching happens only after the face has accepted the shorter loop, so
						// a refused replacement leaves both edges attached.
						edge.DisconnectFromFace(face);
						edge2.DisconnectFromFace(face);
						// Vertices and cached data derived from the old loop are cleared so they
						// are recomputed from the new one.
						face.ClearVertices();
						face.FreeCachedMemory();
						trace?.Invoke("known closed-face cancelled nested boundary spur face=" + face.Surface.GetType().Name + " length=" + edge.Curve3D.Length.ToString("G17"));
						return true;
					}
					int num = edgeIndex + 1;
					edgeIndex = num;
				}
				return false;
			}

			/// <summary>
			/// Accepts the edges only when BRepWireBuilder2D chains them into exactly one loop on
			/// a.cylinderFace. Each edge flagged in Reversed is flipped so the edges run head to
			/// tail. If the loop's signed area is negative, the order is reversed and every edge
			/// flipped again. An edge flagged Reversed in that case is flipped twice: it keeps its
			/// original direction but moves to the mirrored list position. failureReason is set
			/// only on the false paths.
			/// </summary>
			internal bool gpe(Edge[] candidateEdges, out Edge[] normalizedEdges, out string failureReason, ref CylinderCrossingSplit a)
			{
				normalizedEdges = null;
				failureReason = null;
				if (candidateEdges == null || candidateEdges.Length < 3)
				{
					failureReason = "fewer than three edges";
					return false;
				}
				if (!BRepWireBuilder2D.TryBuildFaceLoops(a.cylinderFace, candidateEdges, endpointTolerance, out var loops, out var report) || loops.Count != 1)
				{
					failureReason = report.ToString();
					return false;
				}
				BRepWire2DLoop bRepWire2DLoop = loops[0];
				List<Edge> list = bRepWire2DLoop.Edges.ToList();
				for (int i = 0; i < list.Count; i++)
				{
					if (bRepWire2DLoop.Reversed[i])
					{
						list[i].Reverse(a.cylinderFace);
					}
				}
				// Reversing both the sequence and every edge turns a negative-area loop into one
				// with positive signed area, without breaking the head-to-tail chaining.
				if (bRepWire2DLoop.SignedArea < 0.0)
				{
					list.Reverse();
					for (int j = 0; j < list.Count; j++)
					{
						list[j].Reverse(a.cylinderFace);
					}
				}
				normalizedEdges = list.ToArray();
				return true;
			}

			/// <summary>
			/// Runs only for hole-free toroidal faces whose validation report contains
			/// "outline.join". It rebuilds the outline order with the wire builder, orients it to
			/// positive signed area, installs it and requires strict validation to pass. On any
			/// exception or failed validation, control falls through to the restore block. That
			/// block reinstalls the original edge array and each edge's saved 2D curve and
			/// direction, then returns false.
			/// </summary>
			internal bool gpf(Face face, string validationReport)
			{
				if (!(face?.Surface is ToroidalSurface) || face.HoleCount != 0 || string.IsNullOrEmpty(validationReport) || validationReport.IndexOf("outline.join", StringComparison.Ordinal) < 0)
				{
					return false;
				}
				Edge[] outlineEdgesReference = face.GetOutlineEdgesReference();
				// Rejecting outlines that list an edge twice also keeps the ToDictionary call
				// below from throwing on a duplicate key.
				if (outlineEdgesReference == null || outlineEdgesReference.Length < 3 || outlineEdgesReference.Length != outlineEdgesReference.Distinct().Count())
				{
					return false;
				}
				// The rebuilt loop must use exactly the outline's edges, each once, so the restore
				// step below can map every edge back.
				if (!BRepWireBuilder2D.TryBuildFaceLoops(face, outlineEdgesReference, endpointTolerance, out var loops, out var _) || loops.Count != 1 || loops[0].Edges.Length != outlineEdgesReference.Length || !new HashSet<Edge>(loops[0].Edges).SetEquals(outlineEdgesReference))
				{
					return false;
				}
				BRepWire2DLoop loop = loops[0];
				// Saved before any Reverse call so the rollback can reattach each edge's former 2D
				// curve and forward flag on this face.
				Dictionary<Edge, (ICurve2D, bool)> originalAssociations = outlineEdgesReference.ToDictionary((Edge edge) => edge, (Edge edge) => (edge.Curve2D(face)?.Clone(), edge.Forward(face)));
				try
				{
					Edge[] array = loop.Edges.ToArray();
					for (int i = 0; i < array.Length; i++)
					{
						if (loop.Reversed[i])
						{
							array[i].Reverse(face);
						}
					}
					if (loop.SignedArea < 0.0)
					{
						Array.Reverse(array);
						Edge[] array2 = array;
						foreach (Edge edge2 in array2)
						{
							edge2.Reverse(face);
						}
					}
					if (!face.IxviToReplaceLoopReference(outlineEdgesReference, array))
					{
						// Throwing sends a refused replacement into the same rollback path as an
						// exception or a failed strict validation.
						throw new InvalidOperationException("toroidal outline replacement failed");
					}
					face.ClearVertices();
					face.FreeCachedMemory();
					if (BRepDiagnostics.ValidateFaceLoopsStrict(face, endpointTolerance, out var _))
					{
						trace?.Invoke("known closed-face restored exact toroidal loop order edges=" + array.Length);
						return true;
					}
				}
				catch
				{
				}
				// Whatever edge array the face holds now is swapped back to the saved outline; if
				// the replacement never took effect, this is the original array.
				Edge[] reference = face.GetOutlineEdgesReference();
				face.IxviToReplaceLoopReference(reference, outlineEdgesReference);
				foreach (KeyValuePair<Edge, (ICurve2D, bool)> item in originalAssociations)
				{
					// Edges whose saved curve was null keep whatever association they currently
					// have.
					if (item.Value.Item1 != null)
					{
						// The face may sit on either side of the edge, so the saved curve is
						// restored through the matching primary or secondary setter.
						if (item.Key.PrimaryFace == face)
						{
							item.Key.SetPrimary(face, item.Value.Item1, item.Value.Item2);
						}
						else if (item.Key.SecondaryFace == face)
						{
							item.Key.SetSecondary(face, item.Value.Item1, item.Value.Item2);
						}
					}
				}
				face.ClearVertices();
				face.FreeCachedMemory();
				return false;
			}
		}

		/// <summary>
		/// gph returns the first tangent rail of the selected edge that is tied to supportFace, or
		/// null when there is no entry or no match. A rail counts as tied when knownIntersections
		/// records supportFace as Item1 for it, or when it bounds supportFace on either side. gpi
		/// reads replacementCurves directly, so index must be within that array.
		/// </summary>
		private sealed class zo
		{
			public Face supportFace;

			public ICurve2D[] replacementCurves;

			public StripeAssemblyScope assembly;

			internal Edge gph(Edge selected)
			{
				if (!assembly.tangentRailsBySelectedEdge.TryGetValue(selected, out var value))
				{
					return null;
				}
				for (int i = 0; i < value.Length; i++)
				{
					Edge edge = value[i];
					if (edge != null && ((assembly.knownIntersections.TryGetValue(edge, out var value2) && value2 != null && value2.Item1 == supportFace) || edge.PrimaryFace == supportFace || edge.SecondaryFace == supportFace))
					{
						return edge;
					}
				}
				return null;
			}

			internal ICurve2D gpi(int index)
			{
				return replacementCurves[index];
			}
		}

		/// <summary>
		/// State for replacing a support face's boundary with curves derived from selected-chain
		/// rails; rebuilt is the face whose boundary edges gpy swaps.
		/// </summary>
		private sealed class SupportReplacementScope
		{
			public Face supportFace;

			public HashSet<Edge> collapsedSupportEdges;

			public List<Edge> supportMarkerRails;

			public ICurve2D[] replacementCurves;

			public Edge[] outlineEdges;

			public bool[] replaced;

			public List<ICurve2D> replacementWireCurves;

			public double physicalRailJoinTolerance;

			public Face currentReplacementFace;

			public Face rebuilt;

			public StripeAssemblyScope assembly;

			/// <summary>
			/// Writes the rejection reason with the support surface type and hash code; it always
			/// returns false, so it can stand as the result of a rejecting return.
			/// </summary>
			internal bool gpk(string reason)
			{
				assembly.trace?.Invoke("direct selected-chain support replacement rejected surface=" + (supportFace?.Surface?.GetType().Name ?? "null") + " support=" + ((supportFace == null) ? "null" : supportFace.GetHashCode().ToString()) + " reason=" + reason);
				return false;
			}

			internal bool gpl(Edge e)
			{
				return !collapsedSupportEdges.Contains(e);
			}

			/// <summary>
			/// Same rail lookup as zo.gph, tied to this scope's supportFace.
			/// </summary>
			internal Edge gpm(Edge selected)
			{
				if (!assembly.tangentRailsBySelectedEdge.TryGetValue(selected, out var value))
				{
					return null;
				}
				for (int i = 0; i < value.Length; i++)
				{
					Edge edge = value[i];
					if (edge != null && ((assembly.knownIntersections.TryGetValue(edge, out var value2) && value2 != null && value2.Item1 == supportFace) || edge.PrimaryFace == supportFace || edge.SecondaryFace == supportFace))
					{
						return edge;
					}
				}
				return null;
			}

			/// <summary>
			/// Builds the rail's pcurve on supportFace, trying one source per case. A SurfaceCurve
			/// uses its own pcurve on the surface, or else a new ProjectedCurve. Any other 3D curve
			/// is projected when the surface is conical, and otherwise the rail's stored 2D curve
			/// on the face is cloned. gpo validates the candidate. If it fails, a fresh
			/// GetProjectedCurve result is validated instead and traced as a reprojection. Returns
			/// null when both fail.
			/// </summary>
			internal ICurve2D gpn(Edge rail)
			{
				// The struct is handed to gpo by reference so it can read the rail without another
				// parameter.
				RailPCurveScope state = default(RailPCurveScope);
				state.rail = rail;
				if (state.rail?.Curve3D == null || supportFace.Surface == null)
				{
					return null;
				}
				ICurve2D curve = null;
				if (state.rail.Curve3D is SurfaceCurve surfaceCurve)
				{
					surfaceCurve.TryGetPCurveOnSurface(supportFace.Surface, supportFace.Domain, out curve);
				}
				if (curve == null && !(state.rail.Curve3D is SurfaceCurve))
				{
					curve = ((supportFace.Surface is ConicalSurface) ? supportFace.Surface.GetProjectedCurve(state.rail.Curve3D, 0.0) : state.rail.Curve2D(supportFace)?.Clone());
				}
				if (curve == null && state.rail.Curve3D is SurfaceCurve)
				{
					ProjectedCurve projectedCurve = new ProjectedCurve(state.rail.Curve3D.Clone(), supportFace.Surface.Clone(), true, supportFace.Domain, 0.0);
					curve = projectedCurve;
				}
				ICurve2D curve2D = curve;
				if (gpo(curve2D, ref state))
				{
					return curve2D;
				}
				curve2D = supportFace.Surface.GetProjectedCurve(state.rail.Curve3D, 0.0);
				if (!gpo(curve2D, ref state))
				{
					return null;
				}
				assembly.trace?.Invoke("direct selected-chain reprojected exact rail pcurve support=" + supportFace.GetHashCode() + " surface=" + supportFace.Surface.GetType().Name + " curve=" + state.rail.Curve3D.GetType().Name);
				return curve2D;
			}

			/// <summary>
			/// Samples the rail at parameters 0, 0.5 and 1 and maps the pcurve through the surface.
			/// num is the worst 3D gap with the pcurve run forwards, num2 with it run backwards.
			/// The smaller gap must be within localPrecision. If backwards fits better, the curve
			/// is reversed in place. For a rail from P to Q whose pcurve runs from Q to P, num is
			/// about |PQ| and num2 about zero, so the curve is reversed and accepted. Any
			/// evaluation exception rejects the curve.
			/// </summary>
			internal bool gpo(ICurve2D curve, ref RailPCurveScope a)
			{
				if (curve == null)
				{
					return false;
				}
				double num = 0.0;
				double num2 = 0.0;
				double[] array = new double[3] { 0.0, 0.5, 1.0 };
				foreach (double u in array)
				{
					try
					{
						GeoPoint geoPoint = a.rail.Curve3D.PointAt(u);
						num = Math.Max(num, geoPoint | supportFace.Surface.PointAt(curve.PointAt(u)));
						num2 = Math.Max(num2, geoPoint | supportFace.Surface.PointAt(curve.PointAt(1.0 - u)));
					}
					catch
					{
						return false;
					}
				}
				double num5 = Math.Min(num, num2);
				if (num5 > assembly.localPrecision)
				{
					assembly.trace?.Invoke("direct selected-chain rejected stale pcurve support=" + supportFace.GetHashCode() + " surface=" + supportFace.Surface.GetType().Name + " curve=" + a.rail.Curve3D.GetType().Name + " residual=" + num5.ToString("G17") + " endpoints=" + a.rail.Vertex1.Position.ToString() + "->" + a.rail.Vertex2.Position.ToString());
					return false;
				}
				if (num2 < num)
				{
					curve.Reverse();
				}
				return true;
			}

			/// <summary>
			/// Finds where on boundaryCurve a marker rail ends, using the selected neighbour's
			/// start or end mapped to 3D as the anchor. Each physical junction marker is tried in
			/// both orientations. One vertex must lie within tolerance of the anchor, and the other
			/// must project onto the boundary with a residual within tolerance. The candidate with
			/// the smallest sum of the two residuals supplies boundaryParameter. Returns false when
			/// no candidate qualifies.
			/// </summary>
			internal bool gpp(ICurve2D boundaryCurve, ICurve2D selectedNeighbour, bool neighbourAtStart, out double boundaryParameter)
			{
				boundaryParameter = double.NaN;
				if (supportMarkerRails == null || selectedNeighbour == null)
				{
					return false;
				}
				GeoPoint a = supportFace.Surface.PointAt(neighbourAtStart ? selectedNeighbour.StartPoint : selectedNeighbour.EndPoint);
				// With distributed junction patches the tolerance scales with the radius: radius 5
				// gives 5E-09, used unless Precision.eps*10 is larger. Otherwise it is the larger
				// of 4*localPrecision and 1000*Precision.eps.
				double num = (assembly.allowDistributedJunctionPatches ? Math.Max(Precision.eps * 10.0, Math.Abs(assembly.radius) * 1E-09) : Math.Max(assembly.localPrecision * 4.0, Precision.eps * 1000.0));
				double num2 = double.MaxValue;
				foreach (Edge supportMarkerRail in supportMarkerRails)
				{
					if (supportMarkerRail?.Vertex1 == null || supportMarkerRail.Vertex2 == null || !assembly.IsPhysicalJunctionRail(supportMarkerRail))
					{
						continue;
					}
					GeoPoint[] array = new GeoPoint[2] { supportMarkerRail.Vertex1.Position, supportMarkerRail.Vertex2.Position };
					for (int i = 0; i < 2; i++)
					{
						GeoPoint geoPoint = array[i];
						GeoPoint geoPoint2 = array[1 - i];
						double num3 = geoPoint2 | a;
						if (num3 <= num)
						{
							double num4;
							double num5;
							double num6;
							try
							{
								GeoPoint2D uV = supportFace.Surface.PositionOf(geoPoint);
								num4 = boundaryCurve.PositionOf(uV);
								// A non-finite projection parameter gets residual MaxValue, so it
								// can never pass the tolerance test below.
								num5 = ((!double.IsFinite(num4)) ? double.MaxValue : (supportFace.Surface.PointAt(boundaryCurve.PointAt(num4)) | geoPoint));
							}
							catch
							{
								num4 = double.NaN;
								num5 = double.MaxValue;
							}
							assembly.trace?.Invoke("direct selected-chain marker trim probe support=" + supportFace.GetHashCode() + " neighbourStart=" + neighbourAtStart + " orientation=" + i + " selectedResidual=" + num3.ToString("G17") + " boundaryParameter=" + num4.ToString("G17") + " boundaryResidual=" + num5.ToString("G17"));
							if (double.IsFinite(num4) && !(num5 > num))
							{
								num6 = num3 + num5;
								if (num6 < num2)
								{
									num2 = num6;
									boundaryParameter = num4;
								}
							}
						}
					}
				}
				return double.IsFinite(boundaryParameter);
			}

			/// <summary>
			/// gpq through gpt read replacementCurves, outlineEdges and replaced at the same index
			/// i, which must be within the range of each array.
			/// </summary>
			internal bool gpq(int i)
			{
				return replacementCurves[i] != null;
			}

			internal Edge gpr(int i)
			{
				return outlineEdges[i];
			}

			internal bool gps(int i)
			{
				return replaced[i];
			}

			internal ICurve2D gpt(int i)
			{
				return replacementCurves[i];
			}

			/// <summary>
			/// Appends a clone of the curve to replacementWireCurves, recursively expanding a
			/// flattened Path2D or a Polyline2D into its sub-curves. Pieces no longer than
			/// Precision.eps are dropped, and null is ignored. A polyline of three segments, one of
			/// them zero length, adds two curves.
			/// </summary>
			internal void gpu(ICurve2D curve)
			{
				if (curve == null)
				{
					return;
				}
				ICurve2D curve2D = curve.Clone();
				if (curve2D is Path2D path2D)
				{
					path2D.Flatten();
					foreach (ICurve2D subCurve in path2D.SubCurves)
					{
						gpu(subCurve);
					}
				}
				else if (curve2D is Polyline2D polyline2D)
				{
					foreach (ICurve2D item in polyline2D.GetSubCurves())
					{
						gpu(item);
					}
				}
				else if (curve2D.Length > Precision.eps)
				{
					replacementWireCurves.Add(curve2D);
				}
			}

			/// <summary>
			/// Projects the 3D point into support-face uv, finds the curve parameter, evaluates
			/// back to 3D and measures the gap against physicalRailJoinTolerance. When it fails
			/// before or during evaluation, residual stays at MaxValue, and parameter stays NaN if
			/// it was never found.
			/// </summary>
			internal bool gpv(ICurve2D curve, GeoPoint point, out double parameter, out double residual)
			{
				parameter = double.NaN;
				residual = double.MaxValue;
				if (curve == null)
				{
					return false;
				}
				try
				{
					GeoPoint2D uV = supportFace.Surface.PositionOf(point);
					parameter = curve.PositionOf(uV);
					if (!double.IsFinite(parameter))
					{
						return false;
					}
					GeoPoint geoPoint = supportFace.Surface.PointAt(curve.PointAt(parameter));
					residual = geoPoint | point;
					return residual <= physicalRailJoinTolerance;
				}
				catch
				{
					return false;
				}
			}

			/// <summary>
			/// Same projection test as gpv, but measured against the caller's
			/// exactCoincidenceTolerance instead of the rail join tolerance.
			/// </summary>
			internal bool gpw(ICurve2D boundary, GeoPoint point, out double parameter, out double residual, ref CoincidenceToleranceScope a)
			{
				parameter = double.NaN;
				residual = double.MaxValue;
				if (boundary == null)
				{
					return false;
				}
				try
				{
					GeoPoint2D uV = supportFace.Surface.PositionOf(point);
					parameter = boundary.PositionOf(uV);
					if (!double.IsFinite(parameter))
					{
						return false;
					}
					residual = supportFace.Surface.PointAt(boundary.PointAt(parameter)) | point;
					return residual <= a.exactCoincidenceTolerance;
				}
				catch
				{
					return false;
				}
			}

			/// <summary>
			/// True when the rail bounds currentReplacementFace on either side; a null rail gives
			/// false.
			/// </summary>
			internal bool gpx(Edge rail)
			{
				if (rail != null)
				{
					if (rail.PrimaryFace != currentReplacementFace)
					{
						return rail.SecondaryFace == currentReplacementFace;
					}
					return true;
				}
				return false;
			}

			/// <summary>
			/// Swaps a provisional chain on the rebuilt face for one exact boundary edge. A single
			/// edge uses ReplaceEdge with endpointTolerance, or a reference swap when vertex
			/// merging is off. Longer chains use the chain replacement. A null or empty chain, or a
			/// null boundary, gives false.
			/// </summary>
			internal bool gpy(Edge[] provisionalChain, Edge exactBoundary, bool mergeSingleEdgeVertices = true)
			{
				if (provisionalChain == null || provisionalChain.Length == 0 || exactBoundary == null)
				{
					return false;
				}
				if (provisionalChain.Length == 1)
				{
					if (!mergeSingleEdgeVertices)
					{
						return rebuilt.IxviToReplaceBoundaryEdgeReference(provisionalChain[0], exactBoundary);
					}
					return rebuilt.ReplaceEdge(provisionalChain[0], exactBoundary, assembly.endpointTolerance);
				}
				return rebuilt.IxviToReplaceBoundaryEdgeChain(provisionalChain, exactBoundary);
			}
		}

		/// <summary>
		/// gpz and gqa test, inclusively, whether a vertex or either end of a rail lies within
		/// tolerance of contact; a null rail gives false.
		/// </summary>
		private sealed class zq
		{
			public GeoPoint contact;

			public double tolerance;

			internal bool gpz(Vertex v)
			{
				return (v.Position | contact) <= tolerance;
			}

			internal bool gqa(Edge rail)
			{
				if (rail != null)
				{
					return Math.Min((rail.Vertex1.Position | contact), (rail.Vertex2.Position | contact)) <= tolerance;
				}
				return false;
			}
		}

		/// <summary>
		/// gqc accepts a marker only if it is a physical junction rail with an end within
		/// Precision.eps of the surviving point.
		/// </summary>
		private sealed class zw
		{
			public GeoPoint surviving;

			public SupportReplacementScope gqb;

			internal bool gqc(Edge marker)
			{
				if (gqb.assembly.IsPhysicalJunctionRail(marker))
				{
					return Math.Min(surviving | marker.Vertex1.Position, surviving | marker.Vertex2.Position) <= Precision.eps;
				}
				return false;
			}
		}

		private sealed class zx
		{
			public GeoPoint currentEnd;

			public GeoPoint nextStart;

			public double hiddenRailLimit;

			public SupportReplacementScope gqd;

			/// <summary>
			/// Accepts a short rail touching the gap between currentEnd and nextStart. Its
			/// end-to-end distance must be finite and at most hiddenRailLimit, and its nearest end
			/// within physicalRailJoinTolerance of either point. With limit 0.01, ends 0.004 apart,
			/// and one end 1E-07 from nextStart under tolerance 1E-06, the result is true.
			/// </summary>
			internal bool gqe(Edge rail)
			{
				if (rail?.Vertex1 == null || rail.Vertex2 == null)
				{
					return false;
				}
				double num = rail.Vertex1.Position | rail.Vertex2.Position;
				double num2 = new double[4]
				{
					rail.Vertex1.Position | currentEnd,
					rail.Vertex2.Position | currentEnd,
					rail.Vertex1.Position | nextStart,
					rail.Vertex2.Position | nextStart
				}.Min();
				if (double.IsFinite(num) && num <= hiddenRailLimit)
				{
					return num2 <= gqd.physicalRailJoinTolerance;
				}
				return false;
			}
		}

		private sealed class zz
		{
			public Edge current;

			public StripeAssemblyScope assembly;

			/// <summary>
			/// True if any of the four vertex pairings between candidate and current passes
			/// assembly.gny.
			/// </summary>
			internal bool gqg(Edge candidate)
			{
				if (!assembly.gny(candidate.Vertex1, current.Vertex1) && !assembly.gny(candidate.Vertex1, current.Vertex2) && !assembly.gny(candidate.Vertex2, current.Vertex1))
				{
					return assembly.gny(candidate.Vertex2, current.Vertex2);
				}
				return true;
			}
		}

		private sealed class RailChainScope
		{
			public IReadOnlyList<Edge> rails;

			public Vertex chainEnd;

			public Vertex chainStart;

			public StripeAssemblyScope assembly;

			public Func<Edge, bool> gqk;

			public Func<Edge, bool> gql;

			/// <summary>
			/// Counts rail endpoints, not rails: a rail whose both ends pass gny for the vertex
			/// adds two. Three rails each ending once at V give 3.
			/// </summary>
			internal int RailCountAtVertex(Vertex vertex)
			{
				int num = 0;
				foreach (Edge rail in rails)
				{
					if (assembly.gny(vertex, rail.Vertex1))
					{
						num++;
					}
					if (assembly.gny(vertex, rail.Vertex2))
					{
						num++;
					}
				}
				return num;
			}

			/// <summary>
			/// True when either end of the rail is shared by more than two rail endpoints.
			/// </summary>
			internal bool gqn(Edge rail)
			{
				if (RailCountAtVertex(rail.Vertex1) <= 2)
				{
					return RailCountAtVertex(rail.Vertex2) > 2;
				}
				return true;
			}

			/// <summary>
			/// True when either end of the edge is reached by exactly one rail endpoint.
			/// </summary>
			internal bool gqo(Edge edge)
			{
				if (RailCountAtVertex(edge.Vertex1) != 1)
				{
					return RailCountAtVertex(edge.Vertex2) == 1;
				}
				return true;
			}

			/// <summary>
			/// gqp and gqq test whether either end of the edge passes gny against chainEnd or
			/// chainStart respectively.
			/// </summary>
			internal bool gqp(Edge edge)
			{
				if (!assembly.gny(edge.Vertex1, chainEnd))
				{
					return assembly.gny(edge.Vertex2, chainEnd);
				}
				return true;
			}

			internal bool gqq(Edge edge)
			{
				if (!assembly.gny(edge.Vertex1, chainStart))
				{
					return assembly.gny(edge.Vertex2, chainStart);
				}
				return true;
			}
		}

		private sealed partial class SupportTrimScope
		{
			public Face sourceSupport;

			public Border outline;

			public Face currentReplacement;

			public List<Tuple<Edge, bool>> orderedRails;

			public Vertex chainStartVertex;

			public Vertex chainEndVertex;

			public List<ICurve2D> orderedRailCurves;

			public Face committedTrimmedReplacement;

			public StripeAssemblyScope assembly;

			/// <summary>
			/// Index 0 of a tangent rail array pairs with the selected edge's primary face and
			/// index 1 with its secondary face. So a rail matches when it sits in the slot of the
			/// side that is sourceSupport.
			/// </summary>
			internal bool gqs(Edge rail)
			{
				if (rail == null || sourceSupport == null)
				{
					return false;
				}
				foreach (KeyValuePair<Edge, Edge[]> tangentRailsBySelectedEdge in assembly.tangentRailsBySelectedEdge)
				{
					Edge key = tangentRailsBySelectedEdge.Key;
					Edge[] value = tangentRailsBySelectedEdge.Value;
					if (key != null && value != null)
					{
						if (value.Length != 0 && key.PrimaryFace == sourceSupport && value[0] == rail)
						{
							return true;
						}
						if (value.Length > 1 && key.SecondaryFace == sourceSupport && value[1] == rail)
						{
							return true;
						}
					}
				}
				return false;
			}

			/// <summary>
			/// Projects targetUv onto every outline segment, clamps each parameter to [0, 1], and
			/// keeps the segment whose 3D point is nearest targetPoint, giving outlineParameter = i
			/// + t. The result snaps to an integer within 1E-10 and wraps into [0, n). With four
			/// segments, a best hit at t = 1 on segment 3 gives 4.0, which wraps to 0.0. Success
			/// needs a gap of at most 20 times endpointTolerance. If no parameter is finite, the
			/// gap stays MaxValue and the call fails.
			/// </summary>
			internal bool TryLocateOnOutline(GeoPoint2D targetUv, GeoPoint targetPoint, out double outlineParameter, out double outlineGap)
			{
				outlineParameter = 0.0;
				double num = double.MaxValue;
				ICurve2D[] segments = outline.Segments;
				for (int i = 0; i < segments.Length; i++)
				{
					ICurve2D curve2D = segments[i];
					double num2 = curve2D.PositionOf(targetUv);
					if (double.IsFinite(num2))
					{
						num2 = Math.Max(0.0, Math.Min(1.0, num2));
						GeoPoint geoPoint = currentReplacement.Surface.PointAt(curve2D.PointAt(num2));
						double num3 = geoPoint | targetPoint;
						if (num3 < num)
						{
							num = num3;
							outlineParameter = (double)i + num2;
						}
					}
				}
				double value = Math.Round(outlineParameter);
				if (Math.Abs(outlineParameter - value) <= 1E-10)
				{
					outlineParameter = value;
				}
				int num4 = segments.Length;
				while (outlineParameter < 0.0)
				{
					outlineParameter += (double)num4;
				}
				while (outlineParameter >= (double)num4)
				{
					outlineParameter -= (double)num4;
				}
				outlineGap = num;
				return num <= assembly.endpointTolerance * 20.0;
			}

			/// <summary>
			/// Writes one trace line per outline segment with its 3D start and end and their
			/// distances to the named endpoint.
			/// </summary>
			internal void gqu(string endpointName, GeoPoint endpoint)
			{
				ICurve2D[] segments = outline.Segments;
				for (int i = 0; i < segments.Length; i++)
				{
					ICurve2D curve2D = segments[i];
					GeoPoint geoPoint = currentReplacement.Surface.PointAt(curve2D.StartPoint);
					GeoPoint geoPoint2 = currentReplacement.Surface.PointAt(curve2D.EndPoint);
					assembly.trace("direct replacement outline endpoint=" + endpointName + " segment=" + i + " type=" + curve2D.GetType().Name + " start=" + geoPoint.x.ToString("G17") + "," + geoPoint.y.ToString("G17") + "," + geoPoint.z.ToString("G17") + " end=" + geoPoint2.x.ToString("G17") + "," + geoPoint2.y.ToString("G17") + "," + geoPoint2.z.ToString("G17") + " endpointGaps=" + (geoPoint | endpoint).ToString("G17") + "/" + (geoPoint2 | endpoint).ToString("G17"));
				}
			}

			/// <summary>
			/// Tries to drop the first or last ordered rail. Rails without a 3D curve, and physical
			/// junction rails, are kept. The rest is ordered by gnz, and the new route's start and
			/// end vertices must both lie on the outline. orderedRails itself is not changed; the
			/// caller receives the rail and the shortened list.
			/// </summary>
			internal bool gqv(bool detachStart, out Edge detachedRail, out List<Edge> shortenedRoute)
			{
				detachedRail = null;
				shortenedRoute = null;
				if (orderedRails.Count <= 1)
				{
					return false;
				}
				Edge candidate = detachStart ? orderedRails[0].Item1 : orderedRails[orderedRails.Count - 1].Item1;
				bool explicitPhysical = assembly.IsPhysicalJunctionRail(candidate);
				bool selectedTangent = gqs(candidate);
				if (candidate?.Curve3D == null || explicitPhysical)
				{
					assembly.trace?.Invoke("direct curved junction retained terminal rail before exact-route test support=" + sourceSupport.GetHashCode() + " rail=" + (candidate?.GetHashCode().ToString() ?? "null") + " explicitPhysical=" + explicitPhysical + " selectedTangent=" + selectedTangent);
					return false;
				}
				// Filtering by identity removes every occurrence of the candidate, not just the
				// terminal one.
				List<Edge> remaining = orderedRails.Select((Tuple<Edge, bool> item) => item.Item1).Where((Edge edge) => edge != candidate).ToList();
				if (remaining.Count == 0 || !assembly.gnz(remaining, out var ordered))
				{
					return false;
				}
				Tuple<Edge, bool> first = ordered[0];
				Tuple<Edge, bool> last = ordered[ordered.Count - 1];
				// Item2 set means the rail runs Vertex1 to Vertex2, so the route starts at Vertex1
				// of the first rail and ends at Vertex2 of the last.
				Vertex startVertex = first.Item2 ? first.Item1.Vertex1 : first.Item1.Vertex2;
				Vertex endVertex = last.Item2 ? last.Item1.Vertex2 : last.Item1.Vertex1;
				if (startVertex == null || endVertex == null)
				{
					return false;
				}
				GeoPoint2D startUv = currentReplacement.Surface.PositionOf(startVertex.Position);
				GeoPoint2D endUv = currentReplacement.Surface.PositionOf(endVertex.Position);
				bool startOnOutline = TryLocateOnOutline(startUv, startVertex.Position, out _, out double startGap);
				bool endOnOutline = TryLocateOnOutline(endUv, endVertex.Position, out _, out double endGap);
				if (!startOnOutline || !endOnOutline)
				{
					assembly.trace?.Invoke("direct curved junction refused detached terminal because shortened route is not a replacement boundary support=" + sourceSupport.GetHashCode() + " rail=" + candidate.GetHashCode() + " shortenedGaps=" + startGap.ToString("G17") + "/" + endGap.ToString("G17"));
					return false;
				}
				detachedRail = candidate;
				shortenedRoute = remaining;
				return true;
			}

			/// <summary>
			/// Collects outline pieces from parameter start to end, moving forward and wrapping
			/// past the last segment. Each step takes the segment at the integer part and trims it
			/// from the fractional part to the lesser of end and the next integer. With four
			/// segments, start 3.5 and end 1.25, end becomes 5.25. The pieces are segment 3 over
			/// [0.5, 1], segment 0 whole, and segment 1 over [0, 0.25].
			/// </summary>
			internal List<ICurve2D> gqw(double start, double end)
			{
				ICurve2D[] segments = outline.Segments;
				int num = segments.Length;
				double value = Math.Round(start);
				if (Math.Abs(start - value) <= 1E-10)
				{
					start = value;
				}
				double value2 = Math.Round(end);
				if (Math.Abs(end - value2) <= 1E-10)
				{
					end = value2;
				}
				while (start < 0.0)
				{
					start += num;
				}
				while (start >= (double)num)
				{
					start -= num;
				}
				while (end < 0.0)
				{
					end += num;
				}
				while (end >= (double)num)
				{
					end -= num;
				}
				// An end at or before start is moved one lap ahead, so equal parameters yield the
				// whole outline beginning at start.
				if (end <= start + 1E-12)
				{
					end += num;
				}
				List<ICurve2D> list = new List<ICurve2D>();
				double num2 = start;
				int num3 = 0;
				// The step count is capped at segment count plus one, which bounds the loop even
				// if rounding stalls progress.
				while (num2 < end - 1E-12 && num3 <= num + 1)
				{
					double num4 = Math.Round(num2);
					if (Math.Abs(num2 - num4) <= 1E-10)
					{
						num2 = num4;
					}
					int num5 = (int)Math.Floor(num2);
					int index = num5 % num;
					double num6 = num2 - (double)num5;
					double num7 = Math.Min(end, num5 + 1);
					double value3 = Math.Round(num7);
					if (Math.Abs(num7 - value3) <= 1E-10)
					{
						num7 = value3;
					}
					double num8 = num7 - (double)num5;
					if (num8 > num6 + 1E-12)
					{
						// Pieces no longer than Precision.eps are dropped, so trims that snap onto
						// a segment end add nothing.
						ICurve2D curve2D = segments[index].Clone()?.Trim(num6, num8);
						if (curve2D != null && curve2D.Length > Precision.eps)
						{
							list.Add(curve2D);
						}
					}
					if (num7 <= num2 + 1E-14)
					{
						break;
					}
					num2 = num7;
					num3++;
				}
				return list;
			}

			/// <summary>
			/// Returns the face on the other side of exactRail from sourceSupport. It uses the
			/// knownIntersections pair when one exists and yields a face, and otherwise the edge's
			/// own primary and secondary faces.
			/// </summary>
			internal Face gqx(Edge exactRail)
			{
				Face face = null;
				if (assembly.knownIntersections.TryGetValue(exactRail, out var value))
				{
					face = ((value.Item1 == sourceSupport) ? value.Item2 : value.Item1);
				}
				if (face == null)
				{
					face = ((exactRail.PrimaryFace == sourceSupport) ? exactRail.SecondaryFace : exactRail.PrimaryFace);
				}
				return face;
			}
		}
	}
}
