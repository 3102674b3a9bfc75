/*
 * Rounds a straight edge where a plane face meets a cylinder face by adding material:
 * TryAdditivePlaneCylinderRound searches the offset surfaces for a tangent arc, sweeps the
 * corner-to-arc section into a wedge prism, and then tries fys before falling back to a boolean
 * union or connection with that wedge. ValidateLocalRebuild checks a locally rebuilt shell after
 * repairs. Its repairs are splitting and reconnecting open edges, with TryCloseWithPlanarCap
 * attempting a flat cap over a small planar hole. The LocalRebuildCheckState passed by ref carries
 * the tolerance, the sharp edge's end points p0/p1, its line, the end faces and the source volume.
 * Every failure is logged through WriteTrace and reported as false or null.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Globalization;


namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
		private sealed partial class FilletStripesState
		{
			/// <summary>
			/// Chains the shell's open edges into one closed loop and, if that loop is planar,
			/// fills it with a new plane face. The face becomes the missing side of each loop edge.
			/// Returns true only when the shell has no open edges afterwards.
			/// </summary>
			internal bool TryCloseWithPlanarCap(GeoObject.Shell candidate, string label, ref LocalRebuildCheckState state)
			{
				if (candidate == null)
				{
					return false;
				}
				Edge[] openEdges = candidate.OpenEdges;
				// Only holes bounded by 3 to 8 open edges are capped; fewer cannot bound an area
				// and more are left to other repairs.
				if (openEdges == null || openEdges.Length < 3 || openEdges.Length > 8)
				{
					return false;
				}
				Edge[] loopEdges = null;
				bool[] loopForward = null;
				// The first pass takes the first open edge in its own direction; if no loop
				// closes, the second pass starts with that edge reversed.
				for (int attempt = 0; attempt < 2 && loopEdges == null; attempt++)
				{
					List<Edge> remaining = new List<Edge>(openEdges);
					List<Edge> chain = new List<Edge>();
					List<bool> chainForward = new List<bool>();
					Edge firstEdge = remaining[0];
					bool firstForward = attempt == 0;
					Vertex startVertex = ((!firstForward) ? firstEdge.Vertex2 : firstEdge.Vertex1);
					Vertex endVertex = ((!firstForward) ? firstEdge.Vertex1 : firstEdge.Vertex2);
					chain.Add(firstEdge);
					chainForward.Add(firstForward);
					remaining.RemoveAt(0);
					// A missing vertex on the starting edge makes chaining impossible, so the
					// attempt is marked broken before the search.
					bool broken = startVertex == null || endVertex == null;
					while (!broken && remaining.Count > 0)
					{
						int found = -1;
						bool forward = true;
						// Greedy search: the first remaining edge with either vertex at the
						// current chain end is taken, and the matched side sets its direction.
						for (int j = 0; j < remaining.Count; j++)
						{
							Edge nextCandidate = remaining[j];
							if (nextCandidate != null)
							{
								if (BRepOperation.IsChainEndVertex(nextCandidate.Vertex1, endVertex, ref state))
								{
									found = j;
									forward = true;
									break;
								}
								if (BRepOperation.IsChainEndVertex(nextCandidate.Vertex2, endVertex, ref state))
								{
									found = j;
									forward = false;
									break;
								}
							}
						}
						if (found < 0)
						{
							broken = true;
							break;
						}
						Edge nextEdge = remaining[found];
						remaining.RemoveAt(found);
						chain.Add(nextEdge);
						chainForward.Add(forward);
						// The chain end moves to the far vertex of the edge just added, respecting
						// its traversal direction.
						endVertex = (forward ? nextEdge.Vertex2 : nextEdge.Vertex1);
					}
					// The loop is accepted only if every edge was used and the last end returns to
					// the start vertex.
					if (!broken && BRepOperation.IsChainEndVertex(endVertex, startVertex, ref state))
					{
						loopEdges = chain.ToArray();
						loopForward = chainForward.ToArray();
					}
				}
				if (loopEdges == null)
				{
					return false;
				}
				GeoPoint origin;
				GeoPoint secondPoint;
				GeoVector xDirection;
				GeoVector yDirection;
				Plane plane;
				// The plane's x axis runs along the first loop edge as traversed, from its start
				// point to its end point.
				origin = (loopForward[0] ? loopEdges[0].Vertex1.Position : loopEdges[0].Vertex2.Position);
				secondPoint = (loopForward[0] ? loopEdges[0].Vertex2.Position : loopEdges[0].Vertex1.Position);
				xDirection = secondPoint - origin;
				if (xDirection.IsNullVector())
				{
					return false;
				}
				yDirection = GeoVector.NullVector;
				// The y direction is the first loop point not collinear with the x axis; an
				// all-collinear loop spans no plane and is rejected.
				for (int k = 1; k < loopEdges.Length; k++)
				{
					GeoPoint loopPoint = (loopForward[k] ? loopEdges[k].Vertex2.Position : loopEdges[k].Vertex1.Position);
					GeoVector toLoopPoint = loopPoint - origin;
					if (!toLoopPoint.IsNullVector())
					{
						GeoVector cross = xDirection ^ toLoopPoint;
						if (!cross.IsNullVector())
						{
							yDirection = toLoopPoint;
							break;
						}
					}
				}
				if (yDirection.IsNullVector())
				{
					return false;
				}
				plane = new Plane(origin, xDirection, yDirection);
				for (int index = 0; index < loopEdges.Length; index++)
				{
					ICurve curve3D = loopEdges[index].Curve3D;
					// Each edge is tested at its start, end and mid point, so a curved edge
					// bulging out of the plane is caught even when its ends lie on it.
					if (curve3D == null || Math.Abs(plane.Distance(curve3D.StartPoint)) > state.localPrecision || Math.Abs(plane.Distance(curve3D.EndPoint)) > state.localPrecision || Math.Abs(plane.Distance(curve3D.PointAt(0.5))) > state.localPrecision)
					{
						return false;
					}
				}
				try
				{
					PlaneSurface planeSurface = new PlaneSurface(plane);
					Face face = Face.Construct();
					for (int l = 0; l < loopEdges.Length; l++)
					{
						Edge loopEdge = loopEdges[l];
						ICurve2D projectedCurve = planeSurface.GetProjectedCurve(loopEdge.Curve3D, 0.0);
						if (projectedCurve == null)
						{
							return false;
						}
						// Reversed loop edges get their 2D curve reversed so the face outline runs
						// consistently around the loop.
						if (!loopForward[l])
						{
							projectedCurve.Reverse();
						}
						// The new face fills whichever side of the edge is free; an edge already
						// bound to two faces cannot take a third, so capping stops.
						if (loopEdge.PrimaryFace == null)
						{
							loopEdge.SetPrimary(face, projectedCurve, loopForward[l]);
							continue;
						}
						if (loopEdge.SecondaryFace == null)
						{
							loopEdge.SetSecondary(face, projectedCurve, loopForward[l]);
							continue;
						}
						return false;
					}
					face.Set(planeSurface, loopEdges, null, false, true);
					_ = face.Area;
					// The cap copies attributes from the end face whose sharp-edge end point (p0
					// or p1) is closer to the loop origin; ties go to endFace0.
					Face endFace = ((origin | state.p0) <= (origin | state.p1)) ? state.endFace0 : state.endFace1;
					face.CopyAttributes(endFace);
					candidate.AddIntegratedFace(face, true);
					candidate.ClearEdgeCache();
					string format = "plane-cylinder local rebuild {0} added exact planar {1}-edge cap open={2}";
					WriteTrace(string.Format(format, label, openEdges.Length, candidate.OpenEdges.Length));
					// Adding the face may still leave open edges elsewhere, so the result is
					// judged by the recomputed open-edge count.
					return candidate.OpenEdges.Length == 0;
				}
				catch (Exception ex)
				{
					WriteTrace(string.Format("plane-cylinder local rebuild {0} cap exception {1}: {2}", label, ex.GetType().Name, ex.Message));
					return false;
				}
			}

			/// <summary>
			/// Repairs and checks a locally rebuilt shell. It returns the shell only if it is
			/// closed and consistent and no longer contains the original sharp edge. The shell must
			/// also pass strict loop validation and have grown in volume by at most one percent;
			/// otherwise it returns null.
			/// </summary>
			internal Shell ValidateLocalRebuild(Shell candidate, string label, ref LocalRebuildCheckState state)
			{
				if (candidate == null)
				{
					return null;
				}
				try
				{
					// Gap repairs run only when edges are open: splitting at interior vertices,
					// reconnecting exact matches, then pairing within the local tolerance.
					if (candidate.OpenEdges.Length != 0)
					{
						BRepOperation.TrySplitOpenEdgesAtInteriorVertices(candidate, state.localPrecision, true);
						candidate.ClearEdgeCache();
						candidate.TryConnectOpenEdges();
						BRepOperation.TryConnectOpenEdgePairsWithTolerance(candidate, state.localPrecision, true, null, false, true, false);
					}
					// The cap's own result is ignored; whether it helped is decided by the
					// closedness test below.
					if (candidate.OpenEdges.Length >= 3 && candidate.OpenEdges.Length <= 8)
					{
						TryCloseWithPlanarCap(candidate, label, ref state);
					}
					candidate.RecalcVertices();
					candidate.AssertOutwardOrientation();
					// A shell with open edges, not closed or failing its consistency check is
					// rejected, with a per-edge dump when round-edge tracing is on.
					if (candidate.OpenEdges.Length != 0 || !candidate.IsClosed || !candidate.CheckConsistency())
					{
						string format = "plane-cylinder local rebuild {0} invalid faces={1} open={2}";
						int faceCount = candidate.Faces.Length;
						string message = string.Format(format, label, faceCount, candidate.OpenEdges.Length);
						WriteTrace(message);
						if (traceRoundEdges)
						{
							Edge[] openEdges = candidate.OpenEdges;
							for (int index = 0; index < openEdges.Length; index++)
							{
								Edge edge = openEdges[index];
								if (edge?.Curve3D != null)
								{
									string format2 = "plane-cylinder local rebuild {0} open[{1}] curve={2} p0={3} p1={4} mid={5} primary={6} secondary={7}";
									string curveName = edge.Curve3D.GetType().Name;
									string startText = edge.Curve3D.StartPoint.ToString();
									GeoPoint point = edge.Curve3D.EndPoint;
									string endText = point.ToString();
									point = edge.Curve3D.PointAt(0.5);
									string traceMessage = string.Format(format2, label, index, curveName, startText, endText, point.ToString(), edge.PrimaryFace?.Surface?.GetType().Name ?? "null", edge.SecondaryFace?.Surface?.GetType().Name ?? "null");
									WriteTrace(traceMessage);
								}
							}
						}
						return null;
					}
					// An edge counts as the original sharp edge if its ends sit on p0 and p1 in
					// either order and its midpoint is at the selected line's midpoint. For
					// example, an edge from p1 to p0 has reverseDistance 0 and matches.
					foreach (Edge shellEdge in candidate.Edges)
					{
						if (shellEdge?.Vertex1 != null && shellEdge.Vertex2 != null && shellEdge.Curve3D != null)
						{
							double forwardDistance = Math.Max(shellEdge.Vertex1.Position | state.p0, shellEdge.Vertex2.Position | state.p1);
							double reverseDistance = Math.Max(shellEdge.Vertex1.Position | state.p1, shellEdge.Vertex2.Position | state.p0);
							double endpointDistance = Math.Min(forwardDistance, reverseDistance);
							if (endpointDistance <= state.localPrecision && (shellEdge.Curve3D.PointAt(0.5) | state.selectedLine.PointAt(0.5)) <= state.localPrecision)
							{
								WriteTrace("plane-cylinder local rebuild " + label + " rejected: original sharp edge remains");
								return null;
							}
						}
					}
					// Strict validation uses at least Precision.eps * 10000, so a very small local
					// precision does not make it fail on rounding noise.
					double validationPrecision = Math.Max(state.localPrecision, Precision.eps * 10000.0);
					if (!BRepFaceLoopValidator.ValidateShell(candidate, validationPrecision, out var report))
					{
						string format3 = "plane-cylinder local rebuild {0} strict face-loop validation failed: errors={1} warnings={2}";
						string message = string.Format(format3, label, report.ErrorCount, report.WarningCount);
						WriteTrace(message);
						return null;
					}
					double resultVolume = Math.Abs(candidate.Volume(state.localPrecision));
					// Material must be added but only a little: for a source volume of 1000,
					// results up to 1000 + volumeTolerance or above 1010 are rejected.
					if (resultVolume <= state.sourceVolume + state.volumeTolerance || resultVolume > state.sourceVolume * 1.01)
					{
						string format4 = "plane-cylinder local rebuild {0} volume invalid source={1} result={2}";
						string sourceText = state.sourceVolume.ToString("R", CultureInfo.InvariantCulture);
						string resultText = resultVolume.ToString("R", CultureInfo.InvariantCulture);
						string volumeMessage = string.Format(format4, label, sourceText, resultText);
						WriteTrace(volumeMessage);
						return null;
					}
					string format5 = "plane-cylinder local rebuild {0} success faces={1} volume={2}";
					int resultFaceCount = candidate.Faces.Length;
					string volumeText = resultVolume.ToString("R", CultureInfo.InvariantCulture);
					string successMessage = string.Format(format5, label, resultFaceCount, volumeText);
					WriteTrace(successMessage);
					return candidate;
				}
				catch (Exception ex)
				{
					string exceptionMessage = string.Format("plane-cylinder local rebuild {0} exception {1}: {2}", label, ex.GetType().Name, ex.Message);
					WriteTrace(exceptionMessage);
					return null;
				}
			}

			/// <summary>
			/// Fills the concave straight edge between a plane and a cylinder with a fillet of the
			/// given radius. It returns the new shell, or null with a traced reason.
			/// </summary>
			internal Shell TryAdditivePlaneCylinderRound(Shell sourceShell, Edge edgeToRound, double filletRadius)
			{
				if (sourceShell == null || edgeToRound == null || !(edgeToRound.Curve3D is Line) || edgeToRound.PrimaryFace == null || edgeToRound.SecondaryFace == null || filletRadius <= Precision.eps)
				{
					return RejectAdditive("invalid input");
				}
				// Either face order is accepted; later code treats the two faces symmetrically
				// through the primary/secondary point swap.
				bool isPlaneCylinder = (edgeToRound.PrimaryFace.Surface is PlaneSurface && edgeToRound.SecondaryFace.Surface is ICylinder) || (edgeToRound.PrimaryFace.Surface is ICylinder && edgeToRound.SecondaryFace.Surface is PlaneSurface);
				if (!isPlaneCylinder)
				{
					return RejectAdditive("not plane-cylinder");
				}
				try
				{
					Face primaryFace = edgeToRound.PrimaryFace;
					Face secondaryFace = edgeToRound.SecondaryFace;
					GeoPoint startPosition = edgeToRound.Vertex1.Position;
					GeoPoint endPosition = edgeToRound.Vertex2.Position;
					GeoVector extrusion = endPosition - startPosition;
					GeoPoint midPoint = edgeToRound.Curve3D.PointAt(0.5);
					// Tolerance scales with the radius but has a floor: for radius 5 it is
					// max(5E-07, Precision.eps * 1000).
					double tolerance = Math.Max(filletRadius * 1E-07, Precision.eps * 1000.0);
					Ellipse bestArc = null;
					double bestScore = double.MaxValue;
					// All four combinations of offset directions are tried because which side of
					// each surface faces the material is not known here.
					for (int primarySign = -1; primarySign <= 1; primarySign += 2)
					{
						for (int secondarySign = -1; secondarySign <= 1; secondarySign += 2)
						{
							ISurface primaryOffset = primaryFace.Surface.GetOffsetSurface(primarySign * filletRadius);
							ISurface secondaryOffset = secondaryFace.Surface.GetOffsetSurface(secondarySign * filletRadius);
							if (primaryOffset == null || secondaryOffset == null)
							{
								continue;
							}
							// Both offsets and the intersection are limited to the supporting
							// faces' UV ranges so only candidate centre lines near the faces are
							// found.
							primaryOffset.SetBounds(primaryFace.GetUVBounds());
							secondaryOffset.SetBounds(secondaryFace.GetUVBounds());
							ICurve[] intersections = primaryOffset.Intersect(primaryFace.GetUVBounds(), secondaryOffset, secondaryFace.GetUVBounds());
							if (intersections == null)
							{
								continue;
							}
							int index = 0;
							while (index < intersections.Length)
							{
								ICurve intersection = intersections[index];
								if (intersection != null)
								{
									double startParameter = intersection.PositionOf(startPosition);
									double endParameter = intersection.PositionOf(endPosition);
									// Intersection curves that cannot locate both edge end points,
									// or place them at the same parameter, cannot carry the fillet
									// along the edge.
									if (!double.IsNaN(startParameter) && !double.IsInfinity(startParameter) && !double.IsNaN(endParameter) && !double.IsInfinity(endParameter) && !(Math.Abs(endParameter - startParameter) <= Precision.eps))
									{
										ICurve trimmed = intersection.Clone();
										// The clone is trimmed to the edge's length and turned to
										// run from the start vertex side to the end vertex side.
										if (startParameter < endParameter)
										{
											trimmed.Trim(startParameter, endParameter);
										}
										else
										{
											trimmed.Trim(endParameter, startParameter);
											trimmed.Reverse();
										}
										if (fyr(primaryFace, secondaryFace, trimmed, filletRadius, out var arc, null, null) && arc != null)
										{
											GeoPoint primaryPoint = arc.StartPoint;
											GeoPoint secondaryPoint = arc.EndPoint;
											double deviation = BRepOperation.SurfaceDeviation(primaryFace, primaryPoint) + BRepOperation.SurfaceDeviation(secondaryFace, secondaryPoint);
											double swappedDeviation = BRepOperation.SurfaceDeviation(primaryFace, secondaryPoint) + BRepOperation.SurfaceDeviation(secondaryFace, primaryPoint);
											// If fyr's arc ends fit the faces better in swapped
											// roles, they are swapped; the tolerance margin
											// prevents swapping on ties.
											if (swappedDeviation + tolerance < deviation)
											{
												GeoPoint swap = primaryPoint;
												primaryPoint = secondaryPoint;
												secondaryPoint = swap;
												deviation = swappedDeviation;
											}
											// A deviation sum above twice the tolerance means the
											// arc does not touch both faces.
											if (!(deviation > tolerance * 2.0))
											{
												// The centre is the trimmed centre line's start, so
												// the section lies at the edge's start vertex.
												GeoPoint center = trimmed.StartPoint;
												GeoVector toPrimary = primaryPoint - center;
												GeoVector toSecondary = secondaryPoint - center;
												GeoVector normal = toPrimary ^ toSecondary;
												if (!toPrimary.IsNullVector() && !toSecondary.IsNullVector() && !normal.IsNullVector())
												{
													normal.Norm();
													GeoVector yAxis = normal ^ toPrimary;
													if (!yAxis.IsNullVector())
													{
														yAxis.Norm();
														// The sweep is the angle between the two radii,
														// clamped for acos; for perpendicular radii of
														// length 2 it is π/2. Zero and π are rejected as
														// degenerate.
														double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, toPrimary.Normalized * toSecondary.Normalized)));
														if (!(sweep <= Precision.eps) && !(sweep >= Math.PI - Precision.eps))
														{
															Plane section = new Plane(center, toPrimary, yAxis);
															Ellipse tangentArc = Ellipse.Construct();
															// The plane's x axis points to the primary contact,
															// so the arc runs from angle 0 at primaryPoint to
															// sweep at secondaryPoint, using the mean radius.
															tangentArc.SetArcPlaneCenterRadiusAngles(section, center, 0.5 * (toPrimary.Length + toSecondary.Length), 0.0, sweep);
															arc = tangentArc;
															// Both contact points must lie inside their faces at
															// the section and again shifted by the edge vector,
															// i.e. along the whole edge.
															if (BRepOperation.FaceContainsPoint3D(primaryFace, primaryPoint, tolerance) && BRepOperation.FaceContainsPoint3D(secondaryFace, secondaryPoint, tolerance) && BRepOperation.FaceContainsPoint3D(primaryFace, primaryPoint + extrusion, tolerance) && BRepOperation.FaceContainsPoint3D(secondaryFace, secondaryPoint + extrusion, tolerance))
															{
																// Among valid arcs the one whose centre line is
																// nearest the edge midpoint, plus its deviation,
																// wins.
																double score = intersection.DistanceTo(midPoint) + deviation;
																if (score < bestScore)
																{
																	bestScore = score;
																	bestArc = arc;
																}
															}
														}
													}
												}
											}
										}
									}
								}
								index++;
							}
						}
					}
					if (bestArc == null)
					{
						return RejectAdditive("no tangent section lies within both support faces");
					}
					GeoPoint arcStart = bestArc.StartPoint;
					GeoPoint arcEnd = bestArc.EndPoint;
					WriteTrace("plane-cylinder additive section score=" + bestScore.ToString("R", CultureInfo.InvariantCulture) + " sweep=" + bestArc.SweepParameter.ToString("R", CultureInfo.InvariantCulture) + " arcLength=" + bestArc.Length.ToString("R", CultureInfo.InvariantCulture) + " primary=" + arcStart.ToString() + " secondary=" + arcEnd.ToString());
					// The closed section runs from the sharp corner to the primary contact, along
					// the arc, and back from the secondary contact to the corner.
					Line startCurve = Line.TwoPoints(startPosition, arcStart);
					Line endCurve = Line.TwoPoints(arcEnd, startPosition);
					Path path = Path.Construct();
					if (startCurve == null || endCurve == null || !path.Set(new ICurve[3] { startCurve, bestArc, endCurve }) || !path.IsClosed)
					{
						return RejectAdditive("closed section path failed");
					}
					Plane plane = path.GetPlane();
					// The section plane is turned to face along the edge so the prism sweeps it in
					// the positive direction.
					if (plane.Normal * extrusion < 0.0)
					{
						plane.Reverse();
					}

					WriteTrace("plane-cylinder additive cap normalDotExtrusion=" + (plane.Normal * extrusion).ToString("R", CultureInfo.InvariantCulture));
					PlaneSurface planeSurface = new PlaneSurface(plane);
					Curve2D.ICurve2D[] projected = new Curve2D.ICurve2D[3]
					{
						planeSurface.GetProjectedCurve(startCurve, 0.0),
						planeSurface.GetProjectedCurve(bestArc, 0.0),
						planeSurface.GetProjectedCurve(endCurve, 0.0)
					};
					if (projected[0] == null || projected[1] == null || projected[2] == null)
					{
						return RejectAdditive("section projection failed");
					}
					// The three projected curves are assembled into one border regardless of their
					// stored orientation.
					Border border = Border.FromUnorientedList(projected, true);
					WriteTrace("plane-cylinder additive cap arcLength=" + projected[1].Length.ToString("R", CultureInfo.InvariantCulture) + " area=" + ((border == null) ? "null" : border.Area.ToString("R", CultureInfo.InvariantCulture)));
					Face face = ((border != null) ? Face.MakeFace(planeSurface, new SimpleShape(border)) : null);
					if (face == null)
					{
						return RejectAdditive("section face failed");
					}
					// Sweeping the section along the full edge vector gives the wedge filling the
					// concave corner; it must form exactly one shell.
					Solid solid = Make3D.MakePrism(face, extrusion, null, false) as Solid;
					if (solid?.Shells == null || solid.Shells.Length != 1)
					{
						return RejectAdditive("wedge prism failed");
					}
					Shell wedge = solid.Shells[0];
					if (wedge == null)
					{
						return RejectAdditive("wedge shell null");
					}
					WriteTrace("plane-cylinder additive wedge faces=" + wedge.Faces.Length + " open=" + wedge.OpenEdges.Length + " volume=" + Math.Abs(wedge.Volume(Precision.eps)).ToString("R", CultureInfo.InvariantCulture));
					if (wedge.OpenEdges.Length != 0 || !wedge.CheckConsistency())
					{
						return RejectAdditive("wedge shell invalid");
					}
					// The direct rebuild from fys takes priority; the wedge is only needed when
					// fys returns null.
					Shell exactResult = fys(sourceShell, edgeToRound, bestArc, filletRadius);
					if (exactResult != null)
					{
						WriteTrace("plane-cylinder additive exact local rebuild result=ok");
						return exactResult;
					}
					WriteTrace("plane-cylinder additive exact local rebuild result=null");
					Shell combined = BRepOperation.TryUnionPocketWedge(sourceShell, wedge);
					WriteTrace("plane-cylinder additive boolean result=" + ((combined == null) ? "null" : ("faces=" + combined.Faces.Length + " open=" + combined.OpenEdges.Length + " closed=" + combined.IsClosed + " consistent=" + combined.CheckConsistency())));
					// A union result that is not a closed, consistent shell is discarded so the
					// connection fallback gets a chance.
					if (combined != null && (combined.OpenEdges.Length != 0 || !combined.IsClosed || !combined.CheckConsistency()))
					{
						combined = null;
					}
					if (combined == null)
					{
						// The fallback joins the source and the wedge, passing the source extent's
						// centre as a reference point.
						combined = BRepOperation.TryConnectOriginalAndPocketWedge(sourceShell, wedge, sourceShell.GetExtent(0.0).GetCenter());
						WriteTrace("plane-cylinder additive connect result=" + ((combined == null) ? "null" : ("faces=" + combined.Faces.Length + " open=" + combined.OpenEdges.Length + " closed=" + combined.IsClosed + " consistent=" + combined.CheckConsistency())));
					}
					if (combined == null || combined.OpenEdges.Length != 0 || !combined.IsClosed || !combined.CheckConsistency())
					{
						return RejectAdditive("union result invalid");
					}
					double sourceVolume = Math.Abs(sourceShell.Volume(Precision.eps));
					double resultVolume = Math.Abs(combined.Volume(Precision.eps));
					double wedgeVolume = Math.Abs(wedge.Volume(Precision.eps));
					double volumeTolerance = Math.Max(sourceVolume * 1E-10, Precision.eps * 10000.0);
					// The result must exceed the source and be at most source plus wedge, since
					// the union can only add the wedge's material.
					if (resultVolume <= sourceVolume + volumeTolerance || resultVolume > sourceVolume + wedgeVolume + volumeTolerance)
					{
						return RejectAdditive("union volume invalid source=" + sourceVolume.ToString("R", CultureInfo.InvariantCulture) + " wedge=" + wedgeVolume.ToString("R", CultureInfo.InvariantCulture) + " result=" + resultVolume.ToString("R", CultureInfo.InvariantCulture));
					}
					// Exceptions from these two finishing steps are ignored, so the already
					// validated shell is returned either way.
					try
					{
						combined.RecalcVertices();
					}
					catch
					{
					}
					try
					{
						combined.AssertOutwardOrientation();
					}
					catch
					{
					}
					return combined;
				}
				catch (Exception ex)
				{
					return RejectAdditive("exception " + ex.GetType().Name + ": " + ex.Message);
				}
			}

			/// <summary>
			/// Logs why the additive round was rejected and returns null, letting callers write
			/// return RejectAdditive(...) in one step.
			/// </summary>
			internal Shell RejectAdditive(string reason)
			{
				WriteTrace("plane-cylinder additive reject: " + reason);
				return null;
			}
		}
	}
}
