/*
 * Builds the surface that closes a corner where two fillet stripes meet at one vertex. The state's
 * stripe records, selected edge list and radius feed the work. gba drives it: gaz first requires
 * four distinct support faces and exactly two unselected edges at the vertex, each linking one
 * support of the first stripe to one of the second. gba then tries gbe, then gbs in both link
 * orientations. gbe locates joint sections (gbb, gbc), maps section ends onto supports (gbd),
 * builds one six-edge Coons patch and swaps its provisional edges for exact ones (gbh); gbf and
 * gbg do the same with two four-sided patches. Successful paths rewrite filletStripes, rawFillets
 * and tangentialIntersectionEdges.
 */
global using System;
global using System.Collections.Generic;
global using System.Drawing;
global using System.Linq;
global using System.Xml;
using MathNet.Numerics.LinearAlgebra.Double;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Rewrites the face pair recorded for rail in tangentialIntersectionEdges, putting
            /// swap.newFace wherever swap.oldFace appears; a rail with no entry is left alone.
            /// </summary>
            internal void gay(Edge rail, ref BRepOperation.CoonsJointScope swap)
            {
                Tuple<Face, Face> key;
                if (!this.tangentialIntersectionEdges.TryGetValue(rail, out key))
                    return;
                // A new tuple is stored because tuple items are read-only; each slot is tested on
                // its own, so a pair (A, B) with oldFace B becomes (A, newFace), and a pair whose
                // two slots are both oldFace gets newFace in both.
                this.tangentialIntersectionEdges[rail] = new Tuple<Face, Face>(key.Item1 == swap.oldFace ? swap.newFace : key.Item1, key.Item2 == swap.oldFace ? swap.newFace : key.Item2);
            }

            /// <summary>
            /// Finds the two edges that still connect the supports of the two stripes at
            /// jointVertex, returning them as (edge, first-stripe support, second-stripe support)
            /// in liveLinks. On any failure liveLinks is empty and reason says why.
            /// </summary>
            internal bool gaz(
              Edge firstSourceEdge,
              Edge secondSourceEdge,
              Vertex jointVertex,
              out List<Tuple<Edge, Face, Face>> liveLinks,
              out string reason)
            {
              // The incidence record carries the joint vertex and, from below, the vertex
              // tolerance into each EndsAtJointVertex call by reference.
              BRepOperation.JointVertexIncidence incidence = new BRepOperation.JointVertexIncidence();
              incidence.jointVertex = jointVertex;
              liveLinks = new List<Tuple<Edge, Face, Face>>();
              reason = (string)null;
              BRepOperation.IxviToFilletStripeData stripe1;
              BRepOperation.IxviToFilletStripeData stripe2;
              // Any null source edge or vertex, missing stripe record or missing support face
              // stops here before any face is read.
              if (firstSourceEdge == null || secondSourceEdge == null || incidence.jointVertex == null ||
                  !this.filletStripes.TryGetValue(firstSourceEdge, out stripe1) ||
                  !this.filletStripes.TryGetValue(secondSourceEdge, out stripe2) ||
                  (stripe1 == null ? (Face)null : stripe1.Support1) == null ||
                  stripe1.Support2 == null ||
                  (stripe2 == null ? (Face)null : stripe2.Support1) == null ||
                  stripe2.Support2 == null)
              {
                reason = "stripe support topology incomplete";
                return false;
              }
              Face[] faceArray2 = new Face[2]
              {
              stripe1.Support1,
              stripe1.Support2
              };
              Face[] faceArray3 = new Face[2]
              {
              stripe2.Support1,
              stripe2.Support2
              };
              // The two support pairs go into one set so that shared supports collapse; for
              // example, if both stripes rest on the same face the set holds three faces and the
              // corner is rejected.
              HashSet<Face> faceSet1 = new HashSet<Face>();
              foreach (Face face in faceArray2)
                faceSet1.Add(face);
              foreach (Face face in faceArray3)
                faceSet1.Add(face);
              if (faceSet1.Count != 4)
              {
                reason = "the incident stripes do not have four distinct supports";
                return false;
              }
              // Edges in this.edges (traced as selected) are themselves being filleted, so they
              // can never count as live links.
              HashSet<Edge> edgeSet1 = new HashSet<Edge>((IEnumerable<Edge>)this.edges);
              // Vertex tolerance scales with the radius but has a floor; a radius of 2 gives 2e-6
              // unless 1000 times Precision.eps is larger.
              incidence.vertexTolerance = Math.Max(Math.Abs(this.radius) * 1E-06, Precision.eps * 1000.0);
              HashSet<Edge> edgeSet2 = new HashSet<Edge>();
              // Every pairing of a first-stripe support with a second-stripe support is tried,
              // four pairs in all, and every edge of the first-stripe face is tested against the
              // second-stripe face.
              foreach (Face face1 in faceArray2)
              {
                foreach (Face face2 in faceArray3)
                {
                  foreach (Edge edge in face1.Edges)
                  {
                    // The trace only records the three tests for each candidate; the decision is
                    // made separately below.
                    if (edge != null && edge.Curve3D != null) {
                        bool sel = edgeSet1.Contains(edge);
                        bool inc = BRepOperation.EndsAtJointVertex(edge, ref incidence);
                        bool shr = BRepOperation.IsEdgeOfFace(face2, edge);
                        this.WriteTrace("more-three live candidate first=" + BRepOperation.IxviToFaceBrief(face1) +
                          " second=" + BRepOperation.IxviToFaceBrief(face2) +
                          " curve=" + edge.Curve3D.GetType().Name + "#" + edge.GetHashCode() +
                          " " + edge.Curve3D.StartPoint + "->" + edge.Curve3D.EndPoint +
                          " selected=" + sel + " incident=" + inc + " shared=" + shr +
                          " primary=" + BRepOperation.IxviToFaceBrief(edge.PrimaryFace) +
                          " secondary=" + BRepOperation.IxviToFaceBrief(edge.SecondaryFace));
                    }
                    // The set Add comes last in the condition, so an edge is claimed only after
                    // all other tests pass, and an edge found again through another face pair is
                    // not listed twice.
                    if (edge != null && !edgeSet1.Contains(edge) && BRepOperation.EndsAtJointVertex(edge, ref incidence) && (BRepOperation.IsEdgeOfFace(face2, edge) && edgeSet2.Add(edge)))
                      liveLinks.Add(new Tuple<Edge, Face, Face>(edge, face1, face2));
                  }
                }
              }
              // Exactly two links are required; with one or three the list is cleared before
              // returning so callers never see a partial result.
              if (liveLinks.Count != 2)
              {
                reason = "expected two still-live support edges, found " + (object)liveLinks.Count;
                liveLinks.Clear();
                return false;
              }
              // Collects the first-stripe faces and the second-stripe faces of the two links
              // separately to check that each support is used once.
              HashSet<Face> faceSet2 = new HashSet<Face>();
              HashSet<Face> faceSet3 = new HashSet<Face>();
              foreach (Tuple<Edge, Face, Face> tuple in liveLinks)
              {
                faceSet2.Add(tuple.Item2);
                faceSet3.Add(tuple.Item3);
              }
              // Links (e1, A, C) and (e2, B, D) pass; (e1, A, C) and (e2, A, D) fail because face
              // A appears twice on the first side.
              if (faceSet2.Count != 2 || faceSet3.Count != 2)
              {
                reason = "the live edges do not pair all four supports once";
                liveLinks.Clear();
                return false;
              }
              return true;
            }

            /// <summary>
            /// Entry point for one corner. It fills a context with the inputs, finds live links
            /// with gaz, sets tolerances, and then tries the composite patch and the two directed
            /// gbs attempts in that order, stopping at the first success.
            /// </summary>
            internal bool gba(
              Edge firstSourceEdge,
              Edge secondSourceEdge,
              Vertex jointVertex,
              ICurve firstSection,
              ICurve secondSection,
              out Face cornerFace,
              out Face additionalCornerFace,
              out Face thirdCornerFace,
              out string reason,
              bool allowSingleCompositePatch = false)
            {
              // The context is passed by reference to every helper below, so the tolerances and
              // links set here are what they read.
              BRepOperation.CornerPatchContext corner = new BRepOperation.CornerPatchContext();
              corner.jointVertex = jointVertex;
              corner.allowSingleCompositePatch = allowSingleCompositePatch;
              corner.firstSourceEdge = firstSourceEdge;
              corner.secondSourceEdge = secondSourceEdge;
              corner.firstSection = firstSection;
              corner.secondSection = secondSection;

              cornerFace = null;
              additionalCornerFace = null;
              thirdCornerFace = null;
              reason = null;
              // gaz writes the live links straight into the context; without two valid links no
              // patch is tried.
              if (!this.gaz(corner.firstSourceEdge, corner.secondSourceEdge, corner.jointVertex,
                          out corner.firstToSecondLinks, out reason))
                return false;

              // Patch tolerance is a tenth of gaz's vertex scale; for radius 10 it is 1e-6 and the
              // endpoint tolerance 4e-5, unless the Precision.eps floor is larger.
              corner.tolerance = Math.Max(Math.Abs(this.radius) * 1E-07,
                                      Precision.eps * 1000.0);
              corner.endpointTolerance = corner.tolerance * 40.0;

              string symmetricFailure = null;
              // The composite attempt may fill all three output faces; its failure text is kept
              // for the trace and for the final reason.
              if (this.gbe(out cornerFace, out additionalCornerFace,
                           out thirdCornerFace, out symmetricFailure, ref corner))
                  return true;
              this.WriteTrace("more-three symmetric composite corner rejected: " +
                (symmetricFailure == null ? "unknown reason" : symmetricFailure));
              string firstFailure;
              // First directed attempt: the first stripe is treated as the leading one, with the
              // links in their original order.
              if (this.gbs(corner.firstSourceEdge, corner.secondSourceEdge,
                           corner.firstSection, corner.secondSection,
                           corner.firstToSecondLinks, out cornerFace,
                           out firstFailure, ref corner))
                  return true;

              // Second directed attempt needs each link to name the second stripe's support first,
              // so Item2 and Item3 are swapped to match the swapped edge and section arguments.
              List<Tuple<Edge, Face, Face>> swappedLinks =
                  new List<Tuple<Edge, Face, Face>>();
              foreach (Tuple<Edge, Face, Face> link in corner.firstToSecondLinks)
                  swappedLinks.Add(new Tuple<Edge, Face, Face>(link.Item1,
                                                              link.Item3,
                                                              link.Item2));
              string secondFailure;
              if (this.gbs(corner.secondSourceEdge, corner.firstSourceEdge,
                           corner.secondSection, corner.firstSection, swappedLinks,
                           out cornerFace, out secondFailure, ref corner))
                  return true;
              // All three failure texts are joined so a rejected corner reports every path;
              // cornerFace is cleared because a failed gbs call may have set it.
              reason = "symmetric=" + symmetricFailure +
                       "; first=" + firstFailure + "; second=" + secondFailure;
              cornerFace = null;
              return false;
            }

            // Resolves the joint section edge of the stripe.
            internal Edge gbb(Edge source, BRepOperation.IxviToFilletStripeData stripe,
              ICurve expectedSection, ref BRepOperation.CornerPatchContext corner)
            {
              // The lookup record carries the stripe and expected section into
              // ExpectedSectionDeviation and on into gbc.
              BRepOperation.ExpectedSectionLookup lookup = new BRepOperation.ExpectedSectionLookup();
              lookup.stripe = stripe;
              lookup.expectedSection = expectedSection;
              if (source == null || lookup.stripe == null)
                return null;
              Edge candidate = null;
              double firstResidual = double.MaxValue;
              double secondResidual = double.MaxValue;
              // With an expected section, the stripe section nearer to it wins and a tie goes to
              // SectionEdge1. Without one, the choice follows which end of the source edge is the
              // joint vertex. If neither end matches, the candidate stays null and gbc returns
              // null.
              if (lookup.expectedSection != null)
              {
                firstResidual = BRepOperation.ExpectedSectionDeviation(lookup.stripe.SectionEdge1, ref lookup);
                secondResidual = BRepOperation.ExpectedSectionDeviation(lookup.stripe.SectionEdge2, ref lookup);
                candidate = firstResidual <= secondResidual ? lookup.stripe.SectionEdge1 : lookup.stripe.SectionEdge2;
              }
              else if (source.Vertex1 == corner.jointVertex)
                candidate = lookup.stripe.SectionEdge1;
              else if (source.Vertex2 == corner.jointVertex)
                candidate = lookup.stripe.SectionEdge2;
              // The chosen section may no longer be on the stripe face, so it is refreshed before
              // use.
              Edge candidate2 = this.gbc(candidate, ref corner, ref lookup);
              if (candidate2 == null)
                return null;
              // Both residuals print as double.MaxValue when no expected section was given, since
              // the deviation pass was skipped.
              this.WriteTrace("more-three joint section incidence=" +
                firstResidual.ToString("G17") + "/" +
                secondResidual.ToString("G17") +
                " selected=" + (object)(candidate == lookup.stripe.SectionEdge1 ? "section1" : "section2"));
              return candidate2;
            }

            // Establishes the current boundary identity of a recorded stripe section.
            internal Edge gbc(Edge recorded, ref BRepOperation.CornerPatchContext corner, ref BRepOperation.ExpectedSectionLookup lookup)
            {
              // A stripe without a face or a recorded edge without a curve cannot be matched.
              if (recorded == null || recorded.Curve3D == null || lookup.stripe.StripeFace == null)
                return null;
              // An edge still on the stripe face is returned unchanged; the search below runs only
              // for an edge that has been replaced.
              if (System.Linq.Enumerable.Any<Edge>((IEnumerable<Edge>)lookup.stripe.StripeFace.Edges, (Func<Edge, bool>)(edge => edge == recorded)))
                return recorded;
              Edge edge1 = null;
              double num = double.MaxValue;
              foreach (Edge edge2 in lookup.stripe.StripeFace.Edges)
              {
                if (edge2 != null && edge2.Curve3D != null)
                {
                  // Scores each face edge by the summed endpoint distances in both orientations
                  // and keeps the smaller. A recorded edge (0,0,0)->(1,0,0) against a face edge
                  // (1,0,0)->(0,0,0.001) scores about 2 forward but 0.001 reversed, so direction
                  // does not matter.
                  double val1 = Math.Min((edge2.Curve3D.StartPoint | recorded.Curve3D.StartPoint) + (edge2.Curve3D.EndPoint | recorded.Curve3D.EndPoint), (edge2.Curve3D.StartPoint | recorded.Curve3D.EndPoint) + (edge2.Curve3D.EndPoint | recorded.Curve3D.StartPoint));
                  if (val1 < num)
                  {
                    num = val1;
                    edge1 = edge2;
                  }
                }
              }
              // The best match must lie within four endpoint tolerances; for radius 10 that is
              // 1.6e-4, and anything further returns null rather than a wrong edge.
              if (num > corner.endpointTolerance * 4.0)
                return null;
              this.WriteTrace("more-three refreshed stale stripe section edge residual=" + num.ToString("G17"));
              return edge1;
            }

            /// <summary>
            /// Decides which end of section lies on support0 and which on support1 by comparing
            /// surface distances for both orientations. It returns true only if both chosen ends
            /// are within the endpoint tolerance.
            /// </summary>
            internal bool gbd(ICurve section, Face support0, Face support1,
              out GeoPoint point0, out GeoPoint point1, ref BRepOperation.CornerPatchContext corner)
            {
              // On early failure the outputs stay at the origin; callers must check the return
              // value before using them.
              point0 = GeoPoint.Origin;
              point1 = GeoPoint.Origin;
              if (section == null || support0 == null || support1 == null ||
                  support0.Surface == null || support1.Surface == null)
                return false;
              GeoPoint sectionStart = section.StartPoint;
              GeoPoint sectionEnd = section.EndPoint;
              double forward = support0.Surface.GetDistance(sectionStart) +
                               support1.Surface.GetDistance(sectionEnd);
              double reverse = support0.Surface.GetDistance(sectionEnd) +
                               support1.Surface.GetDistance(sectionStart);
              // Forward wins ties. For example, forward 0.1 against reverse 0.002 swaps the ends
              // so point0 becomes the section end.
              if (forward <= reverse)
              {
                point0 = sectionStart;
                point1 = sectionEnd;
              }
              else
              {
                point0 = sectionEnd;
                point1 = sectionStart;
              }
              double sectionStartResidual = support0.Surface.GetDistance(point0);
              double sectionEndResidual = support1.Surface.GetDistance(point1);
              this.WriteTrace("more-three section/support mapping start=" +
                sectionStart.ToString() + " end=" + sectionEnd.ToString() +
                " forward=" + forward.ToString("G17") +
                " reverse=" + reverse.ToString("G17") +
                " selected=" + point0.ToString() + "/" + point1.ToString() +
                " residuals=" + sectionStartResidual.ToString("G17") + "/" +
                sectionEndResidual.ToString("G17") +
                " tolerance=" + corner.endpointTolerance.ToString("G17"));
              // Choosing the better orientation does not guarantee a good fit, so both residuals
              // are still checked against the tolerance.
              return sectionStartResidual <= corner.endpointTolerance &&
                     sectionEndResidual <= corner.endpointTolerance;
            }

            // Replaces the calculation-stripe apex with finite support-boundary cuts and closes the resulting
            // six-edge valence-three corner as one parameter-orientation-consistent Coons patch.
            internal bool gbe(out Face patch, out Face additionalPatch,
                              out Face thirdPatch, out string failure,
                              ref BRepOperation.CornerPatchContext corner)
            {
              // All outputs are cleared first so every early return leaves them null.
              patch = null;
              additionalPatch = null;
              thirdPatch = null;
              failure = null;
              BRepOperation.CompositePatchState composite = new BRepOperation.CompositePatchState();

              // Unless allowSingleCompositePatch is set or the variable equals "0" in any case,
              // the work goes to gbi and its result is returned as is. An unset variable also goes
              // to gbi. The single-patch code below runs only in the other case.
              string symmetricSplit = Environment.GetEnvironmentVariable(
                  "IXVITO_FILLET_SPLIT_SYMMETRIC_COMPOSITE_PATCH");
              if (!corner.allowSingleCompositePatch &&
                  !string.Equals(symmetricSplit, "0", StringComparison.OrdinalIgnoreCase))
              {
                if (this.gbi(out patch, out additionalPatch, out thirdPatch,
                            out failure, ref corner))
                  return true;
                return false;
              }

              // The stripe records are copied into the composite state; they are written back to
              // filletStripes only after the patch is committed.
              if (!this.filletStripes.TryGetValue(corner.firstSourceEdge, out composite.firstStripe) ||
                  !this.filletStripes.TryGetValue(corner.secondSourceEdge, out composite.secondStripe))
              {
                failure = "stripe record missing";
                return false;
              }

              // Each stripe's joint section is resolved against its own expected section; the
              // resolved edges are later replaced by exact ones.
              composite.firstJoint = this.gbb(corner.firstSourceEdge, composite.firstStripe, corner.firstSection, ref corner);
              composite.secondJoint = this.gbb(corner.secondSourceEdge, composite.secondStripe, corner.secondSection, ref corner);
              ICurve firstSectionCurve = composite.firstJoint?.Curve3D ?? corner.firstSection;
              ICurve secondSectionCurve = composite.secondJoint?.Curve3D ?? corner.secondSection;
              // Both joint edges and exactly two live links are needed, since every array below is
              // sized for two links.
              if (composite.firstJoint == null || composite.secondJoint == null ||
                  firstSectionCurve == null || secondSectionCurve == null ||
                  corner.firstToSecondLinks.Count != 2)
              {
                failure = "joint sections or live links incomplete";
                return false;
              }
              // Every array is indexed by link: slot 0 belongs to the first live link and slot 1
              // to the second.
              composite.firstSupports = new Face[2];
              composite.secondSupports = new Face[2];
              Edge[] sourceLiveEdges = new Edge[2];
              composite.firstContacts = new GeoPoint[2];
              composite.secondContacts = new GeoPoint[2];
              composite.liveContacts = new GeoPoint[2];
              composite.firstConnectorPCurves = new ICurve2D[2];
              composite.secondConnectorPCurves = new ICurve2D[2];
              composite.firstConnectorCurves = new ICurve[2];
              composite.secondConnectorCurves = new ICurve[2];
              ICurve[] sideCurves = new ICurve[2];
              double[] splitParameters = new double[2];
              // For each link, the section end touching this link's support is found, with the
              // other end paired with the opposite link's support.
              for (int index = 0; index < 2; ++index)
              {
                Tuple<Edge, Face, Face> tuple = corner.firstToSecondLinks[index];
                sourceLiveEdges[index] = tuple.Item1;
                composite.firstSupports[index] = tuple.Item2;
                composite.secondSupports[index] = tuple.Item3;
                if (sourceLiveEdges[index] == null || sourceLiveEdges[index].Curve3D == null ||
                    composite.firstSupports[index] == null || composite.secondSupports[index] == null ||
                    composite.firstSupports[index].Surface == null || composite.secondSupports[index].Surface == null)
                {
                  failure = "live-link geometry incomplete";
                  return false;
                }

                GeoPoint firstContact;
                GeoPoint secondContact;
                GeoPoint oppositeContact;
                // Only the contact on this link's support is stored. The opposite contact is
                // overwritten and dropped, because the loop finds it again when it reaches the
                // other index.
                if (!this.gbd(firstSectionCurve, composite.firstSupports[index],
                              corner.firstToSecondLinks[1 - index].Item2,
                              out firstContact, out oppositeContact, ref corner) ||
                    !this.gbd(secondSectionCurve, composite.secondSupports[index],
                              corner.firstToSecondLinks[1 - index].Item3,
                              out secondContact, out oppositeContact, ref corner))
                {
                  failure = "stripe section endpoint cannot be mapped to live-link support";
                  return false;
                }
                composite.firstContacts[index] = firstContact;
                composite.secondContacts[index] = secondContact;
              }

              // Second pass: with all four contacts known, each live edge gets a split point and a
              // two-segment side curve.
              for (int index = 0; index < 2; ++index)
              {
                // A target built from this link's two section contacts is projected onto the live
                // edge to find where the side crosses it.
                GeoPoint liveTarget = new GeoPoint(composite.firstContacts[index], composite.secondContacts[index]);
                double parameter = sourceLiveEdges[index].Curve3D.PositionOf(liveTarget);
                if (double.IsNaN(parameter) || double.IsInfinity(parameter))
                {
                  failure = "live-edge contact parameter is invalid";
                  return false;
                }
                // The parameter is clamped to the edge's range, so a projection at 1.03 lands on
                // the edge's end point instead of past it.
                parameter = Math.Max(0.0, Math.Min(1.0, parameter));
                composite.liveContacts[index] = sourceLiveEdges[index].Curve3D.PointAt(parameter);
                // The collapse tolerance is very tight, 1e-9 times the radius or five eps, so only
                // near-coincident points are rejected.
                double connectorTolerance = Math.Max(Precision.eps * 5.0,
                                                     Math.Abs(this.radius) * 1E-09);
                if ((composite.liveContacts[index] | composite.firstContacts[index]) <= connectorTolerance ||
                    (composite.liveContacts[index] | composite.secondContacts[index]) <= connectorTolerance)
                {
                  failure = "composite support connector has a collapsed part";
                  return false;
                }
                ICurve firstSegment;
                ICurve secondSegment;
                // The first connector runs on the first-stripe support from its section contact to
                // the live point, and the second runs from the live point to the second-stripe
                // contact on that support. Each also yields a curve in the support's parameter
                // space.
                if (!BRepOperation.TryMakeSupportConnector(composite.firstSupports[index], composite.firstContacts[index],
                                       composite.liveContacts[index],
                                       out composite.firstConnectorPCurves[index],
                                       out firstSegment, ref corner) ||
                    !BRepOperation.TryMakeSupportConnector(composite.secondSupports[index], composite.liveContacts[index],
                                       composite.secondContacts[index],
                                       out composite.secondConnectorPCurves[index],
                                       out secondSegment, ref corner))
                {
                  failure = "split support connector construction failed";
                  return false;
                }
                // Connector ends may drift from the live point, so a gap above four endpoint
                // tolerances rejects the side.
                if ((firstSegment.EndPoint | secondSegment.StartPoint) >
                    corner.endpointTolerance * 4.0)
                {
                  failure = "split support connectors do not meet on live edge";
                  return false;
                }
                // The two connectors become one side curve so the Coons patch sees a single
                // boundary per side.
                Path connectorPath = Path.FromSegments(new ICurve[2]
                {
                            firstSegment,
                            secondSegment
                }, true);
                if (connectorPath == null)
                {
                  failure = "composite side path construction failed";
                  return false;
                }
                sideCurves[index] = connectorPath;
                composite.firstConnectorCurves[index] = firstSegment;
                composite.secondConnectorCurves[index] = secondSegment;
                // The split parameter marks where the side crosses the live edge. It must lie
                // strictly inside the path, or one half of the side would be empty.
                splitParameters[index] = connectorPath.PositionOf(composite.liveContacts[index]);
                if (double.IsNaN(splitParameters[index]) || double.IsInfinity(splitParameters[index]) ||
                    splitParameters[index] <= 1e-08 || splitParameters[index] >= 0.99999999)
                {
                  failure = "composite side split parameter is degenerate";
                  return false;
                }
              }

              // Bottom and top are trimmed from the contact of link 0 to that of link 1, which
              // keeps all four Coons boundaries in one consistent direction.
              composite.bottom = BRepOperation.TrimmedCurveBetween(firstSectionCurve, composite.firstContacts[0], composite.firstContacts[1]);
              composite.top = BRepOperation.TrimmedCurveBetween(secondSectionCurve, composite.secondContacts[0], composite.secondContacts[1]);
              if (composite.bottom == null || composite.top == null)
              {
                failure = "stripe boundary orientation failed";
                return false;
              }
              // Argument order is bottom, side of link 1, top, side of link 0, so in the unit
              // square v=0 is the first section, v=1 the second, u=1 side 1 and u=0 side 0.
              CoonsBoundarySurface surface = new CoonsBoundarySurface(
                  composite.bottom, sideCurves[1], composite.top, sideCurves[0]);
              // The border walks the square (0,0), (1,0), (1,s1), (1,1), (0,1), (0,s0) and back.
              // For s1=0.4 and s0=0.6, each side splits at its live point into two edges, giving
              // six.
              Line2D u0Left = new Line2D(new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0));
              Line2D right = new Line2D(new GeoPoint2D(1.0, 0.0), new GeoPoint2D(1.0, splitParameters[1]));
              Line2D split = new Line2D(new GeoPoint2D(1.0, splitParameters[1]), new GeoPoint2D(1.0, 1.0));
              Line2D top = new Line2D(new GeoPoint2D(1.0, 1.0), new GeoPoint2D(0.0, 1.0));
              Line2D left = new Line2D(new GeoPoint2D(0.0, 1.0), new GeoPoint2D(0.0, splitParameters[0]));
              Line2D u0Right = new Line2D(new GeoPoint2D(0.0, splitParameters[0]), new GeoPoint2D(0.0, 0.0));
              Border border = Border.FromUnorientedList(new ICurve2D[6]
              {
                (ICurve2D) u0Left, (ICurve2D) right, (ICurve2D) split,
                (ICurve2D) top, (ICurve2D) left, (ICurve2D) u0Right
              }, true);
              // Fewer than six edges means a split point merged with a corner, so the result is
              // rejected.
              composite.completedPatch = Face.MakeFace((ISurface)surface, new SimpleShape(border));
              if (composite.completedPatch == null || composite.completedPatch.Edges.Count() != 6)
              {
                failure = "six-boundary corner patch construction failed";
                return false;
              }
              // A replacement patch must inherit the same panel/attribute state as the source stripe.
              composite.completedPatch.CopyAttributes(composite.firstStripe.StripeFace);

              // Each parameter-space segment is mapped back to its model edge: v=0 is the first
              // section, the lower halves of u=0 and u=1 are first-support edges, the upper halves
              // are second-support edges, and v=1 is the second section.
              Edge firstSectionEdge = BRepOperation.EdgeOfBorderSegment(u0Left, ref composite);
              Edge bottomReplacement = BRepOperation.EdgeOfBorderSegment(u0Right, ref composite);
              Edge[] calculationBottomEdges = new Edge[2]
              {
                bottomReplacement,
                BRepOperation.EdgeOfBorderSegment(right, ref composite)
              };
              Edge[] calculationTopEdges = new Edge[2]
              {
                BRepOperation.EdgeOfBorderSegment(left, ref composite),
                BRepOperation.EdgeOfBorderSegment(split, ref composite)
              };
              Edge secondSectionEdge = BRepOperation.EdgeOfBorderSegment(top, ref composite);
              if (firstSectionEdge == null || secondSectionEdge == null ||
                    calculationBottomEdges[0] == null || calculationBottomEdges[1] == null ||
                    calculationTopEdges[0] == null || calculationTopEdges[1] == null)
              {
                failure = "six corner boundaries could not be identified";
                return false;
              }
              // Six distinct edges are required; if two segments resolved to one edge the later
              // replacements would corrupt the patch.
              if (new HashSet<Edge>() { firstSectionEdge, calculationBottomEdges[0],
                                         calculationBottomEdges[1], secondSectionEdge,
                                         calculationTopEdges[0], calculationTopEdges[1] }.Count != 6)
              {
                failure = "six corner boundaries are not one-to-one";
                return false;
              }

              // exactFailure is cleared so a message left from earlier does not show up in this
              // corner's report.
              composite.exactFailure = null;
              Edge exactFirstSection;
              Edge exactSecondSection;
              // Section edges are made exact against the stripe face, using the joint edge's
              // parameter curve on that face as the support curve.
              if (!this.gbh(firstSectionEdge, composite.firstStripe.StripeFace,
                            composite.firstJoint.Curve2D(composite.firstStripe.StripeFace),
                            out exactFirstSection, ref corner, ref composite) ||
                  !this.gbh(secondSectionEdge, composite.secondStripe.StripeFace,
                            composite.secondJoint.Curve2D(composite.secondStripe.StripeFace),
                            out exactSecondSection, ref corner, ref composite))
              {
                failure = "exact stripe boundary failed: " + composite.exactFailure;
                return false;
              }
              Edge[] exactFirstSupportEdges = new Edge[2];
              Edge[] exactSecondSupportEdges = new Edge[2];
              for (int index = 0; index < 2; ++index)
              {
                // Each lower support edge is made exact against its first-stripe support and each
                // upper one against its second-stripe support, using the connector curves built
                // above.
                if (!this.gbh(calculationBottomEdges[index], composite.firstSupports[index],
                              composite.firstConnectorPCurves[index],
                              out exactFirstSupportEdges[index], ref corner, ref composite) ||
                    !this.gbh(calculationTopEdges[index], composite.secondSupports[index],
                              composite.secondConnectorPCurves[index],
                              out exactSecondSupportEdges[index], ref corner, ref composite))
                {
                  failure = "exact split support boundary failed: " + composite.exactFailure;
                  return false;
                }
              }

              // Each stripe face then swaps its old joint edge for the exact section shared with
              // the patch.
              if (!BRepOperation.ReplaceStripeSectionEdge(composite.firstStripe.StripeFace, composite.firstJoint,
                                      exactFirstSection, ref corner))
              {
                failure = "first stripe section replacement failed";
                return false;
              }
              if (!BRepOperation.ReplaceStripeSectionEdge(composite.secondStripe.StripeFace, composite.secondJoint,
                                      exactSecondSection, ref corner))
              {
                // If the second swap fails, the first is undone by swapping back, so neither
                // stripe face is left half-changed.
                BRepOperation.ReplaceStripeSectionEdge(composite.firstStripe.StripeFace, exactFirstSection,
                                   composite.firstJoint, ref corner);
                failure = "second stripe section replacement failed";
                return false;
              }
              // The patch is published only after both stripe faces have been updated.
              patch = composite.completedPatch;

              // Stripe records, and any raw fillet entries, are rewritten to the updated stripe
              // faces; a raw fillet keeps its curve and only its face changes.
              BRepOperation.ReplaceSectionInStripe(
                  composite.firstStripe, composite.firstJoint, exactFirstSection);
              BRepOperation.ReplaceSectionInStripe(
                  composite.secondStripe, composite.secondJoint, exactSecondSection);
              this.filletStripes[corner.firstSourceEdge] = composite.firstStripe;
              this.filletStripes[corner.secondSourceEdge] = composite.secondStripe;
              Tuple<ICurve, Face> firstRawFillet;
              if (this.rawFillets.TryGetValue(corner.firstSourceEdge, out firstRawFillet))
                this.rawFillets[corner.firstSourceEdge] = new Tuple<ICurve, Face>(firstRawFillet.Item1,
                  composite.firstStripe.StripeFace);
              Tuple<ICurve, Face> secondRawFillet;
              if (this.rawFillets.TryGetValue(corner.secondSourceEdge, out secondRawFillet))
                this.rawFillets[corner.secondSourceEdge] = new Tuple<ICurve, Face>(secondRawFillet.Item1,
                  composite.secondStripe.StripeFace);

              // Each exact support edge is recorded as lying between its support face and the new
              // patch, the pairs that gay later rewrites when a face is replaced.
              for (int index = 0; index < 2; ++index)
              {
                this.tangentialIntersectionEdges[exactFirstSupportEdges[index]] =
                    new Tuple<Face, Face>(composite.firstSupports[index], patch);
                this.tangentialIntersectionEdges[exactSecondSupportEdges[index]] =
                    new Tuple<Face, Face>(composite.secondSupports[index], patch);
              }
              // The trace uses AllEdges, which may count more than the six outer boundary edges
              // checked earlier.
              this.WriteTrace("more-three symmetric composite corner committed without old live-edge boundary patch=" +
                              patch.GetHashCode() + " edges=" + patch.AllEdges.Length);
              return true;
            }

            /// <summary>
            /// Two-patch variant driven by a filled composite state. A straight line between the
            /// two live points splits the corner into a first-support patch and a second-support
            /// patch. Exact edges, section swaps and map updates follow as in gbe.
            /// </summary>
            internal bool gbf(
              out Face firstPatch,
              out Face secondPatch,
              out string splitFailure,
              ref BRepOperation.CornerPatchContext corner,
              ref BRepOperation.CompositePatchState stripes)
            {
              firstPatch = null;
              secondPatch = null;
              splitFailure = null;
              // Collects the failure text from gbg calls through its exactFailure field.
              BRepOperation.CornerSplitFailure split = new BRepOperation.CornerSplitFailure();

              // The interior line joins the two live points and must be longer than the endpoint
              // tolerance to bound two real patches.
              Line commonInteriorCurve = (Line)Line.Construct();
              commonInteriorCurve.SetTwoPoints(stripes.liveContacts[0], stripes.liveContacts[1]);
              if (commonInteriorCurve.Length <= corner.endpointTolerance)
              {
                splitFailure = "common support-transition section collapsed";
                return false;
              }
              // The line is trimmed from live point 0 to live point 1, matching the direction of
              // bottom and top.
              ICurve orientedInteriorCurve = BRepOperation.TrimmedCurveBetween(
                  commonInteriorCurve, stripes.liveContacts[0], stripes.liveContacts[1]);
              if (orientedInteriorCurve == null)
              {
                splitFailure = "common support-transition orientation failed";
                return false;
              }

              // The first patch spans bottom to interior line with the first connectors as sides;
              // the second spans interior line to top with the second connectors. Each uses the
              // full unit square.
              CoonsBoundarySurface firstSurface = new CoonsBoundarySurface(
                  stripes.bottom,
                  stripes.firstConnectorCurves[1],
                  orientedInteriorCurve,
                  stripes.firstConnectorCurves[0]);
              CoonsBoundarySurface secondSurface = new CoonsBoundarySurface(
                  orientedInteriorCurve,
                  stripes.secondConnectorCurves[1],
                  stripes.top,
                  stripes.secondConnectorCurves[0]);
              Face firstPatch1 = Face.MakeFace((ISurface)firstSurface,
                  new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
              Face secondPatch1 = Face.MakeFace((ISurface)secondSurface,
                  new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
              if (firstPatch1 == null || secondPatch1 == null)
              {
                splitFailure = "two-patch transition face construction failed";
                return false;
              }
              // Both patches take attributes from the first stripe's face.
              firstPatch1.CopyAttributes(stripes.firstStripe.StripeFace);
              secondPatch1.CopyAttributes(stripes.firstStripe.StripeFace);

              // Edges are found by their end points instead of parameter segments because each
              // patch has a plain rectangular border.
              Edge firstSharedSection = BRepOperation.EdgeBetweenPoints(firstPatch1, stripes.firstContacts[0], stripes.firstContacts[1], ref corner);
              Edge sharedTransitionEdge = BRepOperation.EdgeBetweenPoints(firstPatch1, stripes.liveContacts[0], stripes.liveContacts[1], ref corner);
              Edge secondTransitionEdge = BRepOperation.EdgeBetweenPoints(secondPatch1, stripes.liveContacts[0], stripes.liveContacts[1], ref corner);
              Edge secondSharedSection = BRepOperation.EdgeBetweenPoints(secondPatch1, stripes.secondContacts[0], stripes.secondContacts[1], ref corner);
              Edge[] firstSupportEdges = new Edge[2];
              Edge[] secondSupportEdges = new Edge[2];
              for (int index = 0; index < 2; ++index)
              {
                firstSupportEdges[index] = BRepOperation.EdgeBetweenPoints(firstPatch1, stripes.firstContacts[index],
                    stripes.liveContacts[index], ref corner);
                secondSupportEdges[index] = BRepOperation.EdgeBetweenPoints(secondPatch1, stripes.liveContacts[index],
                    stripes.secondContacts[index], ref corner);
              }
              // Any edge not found by its end points stops the split before anything is replaced.
              if (firstSharedSection == null || sharedTransitionEdge == null ||
                  secondTransitionEdge == null || secondSharedSection == null ||
                  firstSupportEdges.Any(edge => edge == null) ||
                  secondSupportEdges.Any(edge => edge == null))
              {
                splitFailure = "two-patch boundaries could not be identified";
                return false;
              }

              split.exactFailure = null;
              Edge exactFirstSection;
              Edge exactSecondSection;
              // Sections are replaced first and support edges second, each on the patch that owns
              // it.
              if (!this.gbg(firstPatch1, firstSharedSection,
                            stripes.firstStripe.StripeFace,
                            stripes.firstJoint.Curve2D(stripes.firstStripe.StripeFace),
                            out exactFirstSection, ref corner, ref split) ||
                  !this.gbg(secondPatch1, secondSharedSection,
                            stripes.secondStripe.StripeFace,
                            stripes.secondJoint.Curve2D(stripes.secondStripe.StripeFace),
                            out exactSecondSection, ref corner, ref split))
              {
                splitFailure = "two-patch stripe boundary failed: " + split.exactFailure;
                return false;
              }
              Edge[] exactFirstSupportEdges = new Edge[2];
              Edge[] exactSecondSupportEdges = new Edge[2];
              for (int index = 0; index < 2; ++index)
              {
                if (!this.gbg(firstPatch1, firstSupportEdges[index],
                              stripes.firstSupports[index],
                              stripes.firstConnectorPCurves[index],
                              out exactFirstSupportEdges[index], ref corner, ref split) ||
                    !this.gbg(secondPatch1, secondSupportEdges[index],
                              stripes.secondSupports[index],
                              stripes.secondConnectorPCurves[index],
                              out exactSecondSupportEdges[index], ref corner, ref split))
                {
                  splitFailure = "two-patch support boundary failed: " + split.exactFailure;
                  return false;
                }
              }

              // Compares the two ways of pairing the transition edges' vertices; for example,
              // matching 0.0 against swapped 2.0 shows the edges run the same way.
              double matchingCost = (sharedTransitionEdge.Vertex1.Position |
                                     secondTransitionEdge.Vertex1.Position) +
                                    (sharedTransitionEdge.Vertex2.Position |
                                     secondTransitionEdge.Vertex2.Position);
              double swappedCost = (sharedTransitionEdge.Vertex1.Position |
                                    secondTransitionEdge.Vertex2.Position) +
                                   (sharedTransitionEdge.Vertex2.Position |
                                    secondTransitionEdge.Vertex1.Position);
              // The second patch's own transition edge is replaced by the first patch's, so the
              // two patches share one edge; its parameter curve is cloned before the replacement
              // changes it.
              ICurve2D sharedTransitionCurve2D = secondTransitionEdge.Curve2D(secondPatch1)
                                                 ?.Clone() as ICurve2D;
              if (sharedTransitionCurve2D == null ||
                  !secondPatch1.ReplaceEdgeKnownDirection(secondTransitionEdge,
                       sharedTransitionEdge, matchingCost <= swappedCost, true,
                       corner.endpointTolerance, true, sharedTransitionCurve2D, true))
              {
                splitFailure = "two-patch transition sharing failed";
                return false;
              }
              // The first swap's result is kept so the rollback undoes it only if it actually
              // happened.
              bool firstSectionReplaced = BRepOperation.ReplaceStripeSectionEdge(stripes.firstStripe.StripeFace,
                                      stripes.firstJoint, exactFirstSection, ref corner);
              if (!firstSectionReplaced ||
                  !BRepOperation.ReplaceStripeSectionEdge(stripes.secondStripe.StripeFace, stripes.secondJoint,
                                      exactSecondSection, ref corner))
              {
                // A failed second swap undoes the first, as in the symmetric path.
                if (firstSectionReplaced)
                  BRepOperation.ReplaceStripeSectionEdge(stripes.firstStripe.StripeFace, exactFirstSection,
                                     stripes.firstJoint, ref corner);
                splitFailure = "two-patch stripe section replacement failed";
                return false;
              }
              // Stripe records and any raw fillet entries are updated as in gbe.
              BRepOperation.ReplaceSectionInStripe(
                  stripes.firstStripe, stripes.firstJoint, exactFirstSection);
              BRepOperation.ReplaceSectionInStripe(
                  stripes.secondStripe, stripes.secondJoint, exactSecondSection);
              this.filletStripes[corner.firstSourceEdge] = stripes.firstStripe;
              this.filletStripes[corner.secondSourceEdge] = stripes.secondStripe;
              Tuple<ICurve, Face> firstRawFillet;
              if (this.rawFillets.TryGetValue(corner.firstSourceEdge, out firstRawFillet))
                this.rawFillets[corner.firstSourceEdge] = new Tuple<ICurve, Face>(firstRawFillet.Item1,
                  stripes.firstStripe.StripeFace);
              Tuple<ICurve, Face> secondRawFillet;
              if (this.rawFillets.TryGetValue(corner.secondSourceEdge, out secondRawFillet))
                this.rawFillets[corner.secondSourceEdge] = new Tuple<ICurve, Face>(secondRawFillet.Item1,
                  stripes.secondStripe.StripeFace);
              // Each exact support edge is recorded between its support and whichever of the two
              // patches owns it.
              for (int index = 0; index < 2; ++index)
              {
                this.tangentialIntersectionEdges[exactFirstSupportEdges[index]] =
                    new Tuple<Face, Face>(stripes.firstSupports[index], firstPatch1);
                this.tangentialIntersectionEdges[exactSecondSupportEdges[index]] =
                    new Tuple<Face, Face>(stripes.secondSupports[index], secondPatch1);
              }
              // Outputs are set only here, so any failure above leaves both null.
              firstPatch = firstPatch1;
              secondPatch = secondPatch1;
              return true;
            }

            /// <summary>
            /// Makes one provisional edge of a two-patch face exact through fyq at the corner
            /// tolerance, then swaps it into generated. Failures are recorded in
            /// cornerSplit.exactFailure.
            /// </summary>
            internal bool gbg(
              Face generated,
              Edge provisional,
              Face support,
              ICurve2D supportPCurve,
              out Edge exact,
              ref BRepOperation.CornerPatchContext corner,
              ref BRepOperation.CornerSplitFailure cornerSplit)
            {
              // Cleared first so a failed call never leaves a stale edge in exact.
              exact = null;
              string failure;
              if (!this.fyq(provisional, generated, support, supportPCurve, corner.tolerance, out exact,
                              out failure))
              {
                cornerSplit.exactFailure = failure;
                return false;
              }
              // fyq alone does not change the face; only this replacement puts the exact edge on
              // it.
              if (!BRepOperation.ReplaceStripeSectionEdge(generated, provisional, exact, ref corner))
              {
                cornerSplit.exactFailure = "two-patch exact edge replacement failed";
                return false;
              }
              return true;
            }

            /// <summary>
            /// Single-patch counterpart of gbg, acting on composite.completedPatch. After the swap
            /// it tags the exact and provisional rails, checks the provisional edge has left the
            /// patch, and detaches it from faces and vertices.
            /// </summary>
            internal bool gbh(
              Edge provisional,
              Face support,
              ICurve2D supportPCurve,
              out Edge exact,
              ref BRepOperation.CornerPatchContext corner,
              ref BRepOperation.CompositePatchState composite)
            {
              // Cleared first so exact stays null on every failure path.
              exact = null;
              string failure;
              if (!this.fyq(provisional, composite.completedPatch, support, supportPCurve, corner.tolerance, out exact,
                              out failure))
              {
                composite.exactFailure = failure;
                return false;
              }
              // The exact curve is tagged before the replacement, so it is tagged even when the
              // swap fails.
              BRepOperation.IxviToMarkPhysicalCurvedJunctionRail(exact.Curve3D, "symmetric-composite-physical-boundary");
              if (!BRepOperation.ReplaceStripeSectionEdge(composite.completedPatch, provisional, exact, ref corner))
              {
                composite.exactFailure = "patch edge replacement failed";
                return false;
              }
              // The provisional curve is tagged as a calculation rail before being detached below.
              BRepOperation.IxviToMarkCalculationRail(provisional.Curve3D);
              // The replacement edge is exact; the provisional composite side is numerical scaffolding.
              // Remove it immediately instead of retaining a degenerate-looking orphan rail.
              if (composite.completedPatch.AllEdges.Any(edge => object.ReferenceEquals(edge, provisional)))
              {
                composite.exactFailure = "provisional calculation boundary survived replacement";
                return false;
              }
              // Both faces are read before detaching, since disconnecting from one may change what
              // these properties return.
              Face primaryBefore = provisional.PrimaryFace;
              Face secondaryBefore = provisional.SecondaryFace;
              if (primaryBefore != null)
                provisional.DisconnectFromFace(primaryBefore);
              // When both faces are the same face, it is disconnected only once.
              if (secondaryBefore != null && !object.ReferenceEquals(secondaryBefore, primaryBefore))
                provisional.DisconnectFromFace(secondaryBefore);
              provisional.DisconnectFromVertices();
              // The trace records which provisional rail was removed and its replacement.
              this.WriteTrace("symmetric composite provisional boundary deleted rail=" + provisional.GetHashCode() + " replacement=" + exact.GetHashCode());
              return true;
            }
        }
    }
}
