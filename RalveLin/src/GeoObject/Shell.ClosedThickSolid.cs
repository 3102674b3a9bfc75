/*
 * Builds a closed Solid from a list of faces by trying several ways to join them into a shell and
 * accepting the first shell that passes a chain of closure, consistency and manifold checks.
 * TryMakeClosedThickSolid works on fresh clones of the input for every attempt: first ConnectFaces
 * at rising tolerances, then a BRepOperation, then SewFaces. Every candidate shell goes through
 * MakeSolidIfClosedAndConsistent, which falls back to repair helpers: planar face splitting,
 * shared-edge reassignment, removal of overused faces, and rebuilding face loops. Shells that pass
 * are oriented outward, checked again, and wrapped with Solid.Construct and SetShell. Failure is
 * returned as null, and most exceptions are caught and traced.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Collections.Concurrent;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency,IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
	{
        /// <summary>
        /// Returns the first Solid any strategy produces, or null. It tries three strategies in a
        /// fixed order and stops at the first success, so a later strategy only runs when every
        /// earlier attempt failed or threw.
        /// </summary>
        private static Solid TryMakeClosedThickSolid(List<Face> allfaces)
        {
            // A null or empty list gives no solid. No strategy is attempted.
            if (allfaces == null || allfaces.Count == 0)
            {
                return null;
            }

            // Takes the union of all face extents so the sewing tolerances can scale with the
            // model. A single null face rejects the whole list.
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < allfaces.Count; i++)
            {
                if (allfaces[i] == null)
                {
                    return null;
                }
                extent.MinMax(allfaces[i].GetExtent(0.0));
            }
            // An empty extent, or one smaller than Precision.eps, falls back to Precision.eps so
            // the derived tolerances never reach zero.
            double size = extent.IsEmpty ? Precision.eps : Math.Max(Precision.eps, extent.Size);
            // The tolerance is one part in 1e8 of the model size. For an extent of size 100 this
            // is 1e-6, unless Precision.eps is larger. The array then holds Precision.eps followed
            // by 1e-6, 1e-5, 1e-4 and 1e-3, tried from tightest to loosest.
            double scaledPrecision = Math.Max(Precision.eps, size * 1e-8);
            double[] precisions = new double[]
            {
                Precision.eps,
                scaledPrecision,
                scaledPrecision * 10.0,
                scaledPrecision * 100.0,
                scaledPrecision * 1000.0
            };

            // First strategy: connect the faces at each tolerance in turn and turn the result
            // directly into one shell.
            for (int i = 0; i < precisions.Length; i++)
            {
                // Each attempt starts from a new clone of the input. Whatever a failed attempt did
                // to its working faces therefore never reaches the next attempt or the caller's
                // list.
                Face[] workingFaces = CloneConsistentFaces(allfaces);
                // A clone failure means no attempt can succeed. The whole method stops here
                // instead of moving to the next tolerance.
                if (workingFaces == null)
                {
                    return null;
                }
                try
                {
                    // The third argument is fixed at 0.0 for every attempt. Only the connection
                    // precision changes from one pass to the next.
                    ConnectFaces(workingFaces, precisions[i], 0.0);
                    // The false flag is passed the same way by every MakeShell call in this file.
                    Shell candidate = MakeShell(workingFaces, false);
                    // A null result here is not final. The loop simply moves on to the next,
                    // looser tolerance.
                    Solid solid = MakeSolidIfClosedAndConsistent(candidate);
                    if (solid != null)
                    {
                        return solid;
                    }
                }
                catch
                {
                }
            }

            // Second strategy: a BRepOperation over a fresh clone may return several shells. Each
            // one is tested in order, and the first that becomes a solid wins.
            try
            {
                Face[] workingFaces = CloneConsistentFaces(allfaces);
                if (workingFaces == null)
                {
                    return null;
                }
                BRepOperation operation = new BRepOperation(workingFaces);
                Shell[] shells = operation.Result();
                for (int i = 0; i < shells.Length; i++)
                {
                    Solid solid = MakeSolidIfClosedAndConsistent(shells[i]);
                    if (solid != null)
                    {
                        return solid;
                    }
                }
            }
            catch
            {
            }

            // Third strategy: SewFaces at each tolerance, again on fresh clones. Each returned
            // shell is tested until one passes. Exceptions from any single attempt are swallowed
            // so the next tolerance still runs.
            for (int i = 0; i < precisions.Length; i++)
            {
                Face[] workingFaces = CloneConsistentFaces(allfaces);
                if (workingFaces == null)
                {
                    return null;
                }
                try
                {
                    Shell[] shells = Make3D.SewFaces(workingFaces, precisions[i], false);
                    for (int j = 0; j < shells.Length; j++)
                    {
                        Solid solid = MakeSolidIfClosedAndConsistent(shells[j]);
                        if (solid != null)
                        {
                            return solid;
                        }
                    }
                }
                catch
                {
                }
            }

            // Reached only when all five connect passes, the BRepOperation and all five sew passes
            // produced no acceptable shell.
            return null;
        }

        /// <summary>
        /// Copies every face and returns the copies in input order. Returns null if any face is
        /// null, fails to clone, or clones to null.
        /// </summary>
        private static Face[] CloneConsistentFaces(List<Face> faces)
        {
            Face[] cloned = new Face[faces.Count];
            // The same edge and vertex maps are passed to every Clone call. Clones of faces that
            // share edges are therefore built against one common map rather than separate ones.
            Dictionary<Edge, Edge> EdgeMap = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> VertexMap = new Dictionary<Vertex, Vertex>();
            for (int i = 0;i < faces.Count;i++)
            {
                // A null face aborts the whole copy. Callers treat a null array as a reason to
                // give up.
                if (faces[i] == null)
                {
                    TraceThick("CloneConsistentFaces face[" + i.ToString() + "] null");
                    return null;
                }
                try
                {
                    // Logs the surface type and edge count before cloning. A missing surface or
                    // edge list is logged as "null" or 0 rather than throwing.
                    TraceThick("CloneConsistentFaces face[" + i.ToString() + "] clone start surface=" + (faces[i].Surface == null ? "null" : faces[i].Surface.GetType().Name) + " edges=" + (faces[i].AllEdges == null ? 0 : faces[i].AllEdges.Length).ToString());
                    TraceThickStage("CloneConsistentFaces face[" + i.ToString() + "] clone start surface=" + (faces[i].Surface == null ? "null" : faces[i].Surface.GetType().Name) + " edges=" + (faces[i].AllEdges == null ? 0 : faces[i].AllEdges.Length).ToString());
                    cloned[i]=faces[i].Clone(EdgeMap,VertexMap);
                    TraceThick("CloneConsistentFaces face[" + i.ToString() + "] clone done surface=" + (cloned[i] == null || cloned[i].Surface == null ? "null" : cloned[i].Surface.GetType().Name) + " edges=" + (cloned[i] == null || cloned[i].AllEdges == null ? 0 : cloned[i].AllEdges.Length).ToString());
                    TraceThickStage("CloneConsistentFaces face[" + i.ToString() + "] clone done surface=" + (cloned[i] == null || cloned[i].Surface == null ? "null" : cloned[i].Surface.GetType().Name) + " edges=" + (cloned[i] == null || cloned[i].AllEdges == null ? 0 : cloned[i].AllEdges.Length).ToString());
                }
                catch(Exception ex)
                {
                    // Any exception from Clone is logged with its type and message, and the copy
                    // is abandoned for every face, not just this one.
                    TraceThick("CloneConsistentFaces face[" + i.ToString() + "] exception=" + ex.GetType().Name + ": " + ex.Message);
                    return null;
                }
                if (cloned[i] == null)
                {
                    TraceThick("CloneConsistentFaces face[" + i.ToString() + "] clone null");
                    return null;
                }
            }
            return cloned;
        }

        /// <summary>
        /// Checks a shell and, if it can be accepted or repaired, returns a Solid built on it.
        /// Returns null otherwise. It may reorient the shell and reorder its face loops in place
        /// before deciding.
        /// </summary>
        private static Solid MakeSolidIfClosedAndConsistent(Shell shell)
        {
            if (shell == null)
            {
                TraceThick("MakeSolidIfClosedAndConsistent null shell");
                return null;
            }
            // Open edges that lie on singular poles are tolerated. Only open edges outside poles
            // reject the shell. Such a shell can still have IsClosed false, which later steps
            // check.
            int openCount = shell.OpenEdges.Length;
            int openExceptPoles = shell.OpenEdgesExceptPoles.Length;
            if (openExceptPoles != 0)
            {
                TraceThick("MakeSolidIfClosedAndConsistent not closed open=" + openCount.ToString() + " openExceptPoles=" + openExceptPoles.ToString() + " isClosed=" + shell.IsClosed.ToString());
                return null;
            }
            // Loop order is repaired before the first validation so the validator sees loops in a
            // consistent sequence.
            RepairFaceLoopOrders(shell.Faces);
            // The precision is derived once from the shell with a floor of Precision.eps × 100.
            // The same value is reused for the final validation after orientation changes.
            double candidatePrecision = BRepOffsetTrim.CandidatePrecision(shell, Precision.eps * 100.0);
            BRepFaceLoopValidationReport faceLoopPreReport;
            // Failing this pre-check rejects the shell outright, before any repair strategy is
            // tried.
            if (!BRepOffsetTrim.ValidateShellCandidate(shell, candidatePrecision, "MakeSolidIfClosedAndConsistent", t => TraceThick(t), out faceLoopPreReport))
            {
                return null;
            }
            bool consistent = false;
            try
            {
                // An exception from CheckConsistency is treated the same as a false result.
                consistent = shell.CheckConsistency();
                TraceThick("MakeSolidIfClosedAndConsistent consistency=" + consistent.ToString());
            }
            catch(Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent consistency exception=" + ex.GetType().Name + ": " + ex.Message);
                consistent = false;
            }
            TraceThick("MakeSolidIfClosedAndConsistent planar overlap check start");
            // Overlapping planar faces reject the shell before any repair. None of the fallbacks
            // below are tried for this case.
            if (HasPlanarFaceOverlap(shell))
            {
                TraceThick("MakeSolidIfClosedAndConsistent planar overlap");
                return null;
            }
            TraceThick("MakeSolidIfClosedAndConsistent planar overlap check done");
            if (!consistent)
            {
                TraceThick("MakeSolidIfClosedAndConsistent inconsistent shell detail");
                // Extra integrity tracing only. It does not change the shell or the outcome.
                TraceThickShellIntegrity(shell);
            }
            TraceThick("MakeSolidIfClosedAndConsistent non-manifold check start");
            bool nonManifold = HasNonManifoldFaceBoundary(shell);
            TraceThick("MakeSolidIfClosedAndConsistent non-manifold check done=" + nonManifold.ToString());
            // Order of fallbacks for an inconsistent or non-manifold shell: splitting branching
            // planar faces first, then reassigning shared edge ownership. Each returns its own
            // Solid, so the first success ends the method.
            if (!consistent || nonManifold)
            {
                Solid splitPlanarSolid = TrySplitBranchingPlanarFacesOnClosedShell(shell);
                if (splitPlanarSolid != null)
                {
                    return splitPlanarSolid;
                }
            }
            if ((!consistent || nonManifold) &&
                TryReassignSharedEdgeOwnershipOnClosedShell(shell, out Solid reassignedSolid))
            {
                return reassignedSolid;
            }
            // A non-manifold shell that neither fallback fixed gets one more chance by dropping
            // faces that share overused edges. Otherwise it is rejected. An inconsistent but
            // manifold shell instead continues to orientation and the final checks.
            if (nonManifold)
            {
                TraceThick("MakeSolidIfClosedAndConsistent non-manifold boundary");
                TraceThickShellIntegrity(shell);
                Solid cleanedSolid = TryRemoveRedundantOverusedFaces(shell);
                if (cleanedSolid != null)
                {
                    return cleanedSolid;
                }
                return null;
            }
            try
            {
                TraceThick("MakeSolidIfClosedAndConsistent assert orientation start");
                // Orientation is only asserted on a fully closed shell. A shell accepted earlier
                // only because its open edges are pole edges skips this step.
                if (shell.IsClosed)
                {
                    shell.AssertOutwardOrientation();
                    // Loop order is repaired again because reorienting can leave loops out of
                    // order.
                    RepairFaceLoopOrders(shell.Faces);
                }
                else
                {
                    TraceThick("MakeSolidIfClosedAndConsistent orientation and loop repair skipped for singular pole edges");
                }
                TraceThick("MakeSolidIfClosedAndConsistent assert orientation done");
            }
            catch (Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent orientation exception=" + ex.GetType().Name + ": " + ex.Message);
                // If the shell was consistent, an orientation failure rejects it. If it was
                // already inconsistent, execution continues to the final checks.
                if (consistent)
                {
                    return null;
                }
            }
            try
            {
                TraceThick("MakeSolidIfClosedAndConsistent normal score start");
                // After outward orientation, a shell whose face normals still mostly point inward
                // is flipped as a whole, and its loops are reordered again. Exceptions here are
                // logged and ignored.
                if (shell.IsClosed && ShellNormalsPointMostlyInward(shell))
                {
                    shell.ReverseOrientation();
                    RepairFaceLoopOrders(shell.Faces);
                    TraceThick("MakeSolidIfClosedAndConsistent reversed inward normal score");
                }
                else if (!shell.IsClosed)
                {
                    TraceThick("MakeSolidIfClosedAndConsistent normal score skipped for singular pole edges");
                }
                TraceThick("MakeSolidIfClosedAndConsistent normal score done");
            }
            catch (Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent normal score exception=" + ex.GetType().Name + ": " + ex.Message);
            }
            try
            {
                // Consistency is checked again because orientation and loop repair may have
                // changed the topology.
                consistent = shell.CheckConsistency();
                TraceThick("MakeSolidIfClosedAndConsistent final consistency=" + consistent.ToString());
            }
            catch (Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent final consistency exception=" + ex.GetType().Name + ": " + ex.Message);
                consistent = false;
            }
            bool finalNonManifold = HasNonManifoldFaceBoundary(shell);
            TraceThick("MakeSolidIfClosedAndConsistent final non-manifold=" + finalNonManifold.ToString());
            // Any remaining inconsistency or non-manifold boundary gets the overused-face removal
            // as a last resort. If that fails, the shell is rejected.
            if (!consistent || finalNonManifold)
            {
                TraceThick("MakeSolidIfClosedAndConsistent final reject");
                TraceThickShellIntegrity(shell);
                Solid cleanedSolid = TryRemoveRedundantOverusedFaces(shell);
                if (cleanedSolid != null)
                {
                    return cleanedSolid;
                }
                return null;
            }
            bool faceLoopValidationPassed;
            try
            {
                TraceThick("MakeSolidIfClosedAndConsistent final face-loop validation start");
                // Second pass of the same validator with the precision computed before
                // orientation. The earlier report is overwritten. An exception counts as failure.
                faceLoopValidationPassed = BRepOffsetTrim.ValidateShellCandidate(shell, candidatePrecision, "MakeSolidIfClosedAndConsistent final", t => TraceThick(t), out faceLoopPreReport);
                TraceThick("MakeSolidIfClosedAndConsistent final face-loop validation=" + faceLoopValidationPassed.ToString());
            }
            catch (Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent final face-loop validation exception=" + ex.GetType().Name + ": " + ex.Message + Environment.NewLine + ex.StackTrace);
                faceLoopValidationPassed = false;
            }
            if (!faceLoopValidationPassed)
            {
                return null;
            }
            try
            {
                TraceThick("MakeSolidIfClosedAndConsistent solid construction start");
                // The Solid takes the checked shell itself, not a copy made here. Construction
                // errors are logged with a stack trace and give null.
                Solid solid = Solid.Construct();
                solid.SetShell(shell);
                TraceThick("MakeSolidIfClosedAndConsistent solid construction done");
                return solid;
            }
            catch (Exception ex)
            {
                TraceThick("MakeSolidIfClosedAndConsistent solid construction exception=" + ex.GetType().Name + ": " + ex.Message + Environment.NewLine + ex.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Tries to make a closed solid by deleting a few faces that touch edges used by more than
        /// two faces. Subsets are tried from one face up to four.
        /// </summary>
        private static Solid TryRemoveRedundantOverusedFaces(Shell shell)
        {
            // Fewer than four faces cannot enclose a volume after removing even one face, so such
            // shells are skipped.
            if (shell == null || shell.Faces == null || shell.Faces.Length < 4)
            {
                return null;
            }
            Dictionary<Edge, List<int>> edgeUsage = BuildEdgeFaceIndexUsage(shell.Faces);
            HashSet<Edge> overused = new HashSet<Edge>();
            foreach (KeyValuePair<Edge, List<int>> pair in edgeUsage)
            {
                // An edge listed by more than two distinct faces is overused. An edge owned by
                // exactly two faces is the normal manifold case.
                if (pair.Value.Count > 2)
                {
                    overused.Add(pair.Key);
                }
            }
            // Without overused edges there is nothing to remove, so the method gives up at once.
            if (overused.Count == 0)
            {
                return null;
            }
            List<FaceRemovalCandidate> candidates = new List<FaceRemovalCandidate>();
            for (int i = 0; i < shell.Faces.Length; i++)
            {
                Face face = shell.Faces[i];
                if (face == null)
                {
                    continue;
                }
                Edge[] edges = null;
                // A face whose edge list throws or is empty is never a candidate. Only faces
                // touching at least one overused edge are kept.
                try
                {
                    edges = face.AllEdges;
                }
                catch
                {
                    edges = null;
                }
                if (edges == null || edges.Length == 0)
                {
                    continue;
                }
                int overusedEdges = 0;
                for (int j = 0; j < edges.Length; j++)
                {
                    if (edges[j] != null && overused.Contains(edges[j]))
                    {
                        overusedEdges++;
                    }
                }
                if (overusedEdges == 0)
                {
                    continue;
                }
                // Each candidate records its face index, its number of overused edges, its total
                // edge count and its area for ranking.
                candidates.Add(new FaceRemovalCandidate(i, overusedEdges, edges.Length, GetFaceAreaForRanking(face)));
            }
            if (candidates.Count == 0)
            {
                return null;
            }
            // Ranking: more overused edges first, then smaller area, then lower face index, so the
            // order is deterministic. Example: faces with (3 overused, area 5) and (3 overused,
            // area 2) rank the area-2 face first.
            candidates.Sort((left, right) =>
            {
                int result = right.OverusedEdges.CompareTo(left.OverusedEdges);
                if (result != 0)
                {
                    return result;
                }
                result = left.Area.CompareTo(right.Area);
                if (result != 0)
                {
                    return result;
                }
                return left.Index.CompareTo(right.Index);
            });
            // At most the top 10 candidates are combined. That is up to 10 single removals, 45
            // pairs, 120 triples and 210 quadruples: 385 rebuild attempts at most.
            int candidateCount = Math.Min(candidates.Count, 10);
            for (int i = 0; i < candidateCount; i++)
            {
                // Single removals come first, so the smallest change that yields a solid is
                // preferred.
                Solid solid = TryBuildSolidWithoutFaces(shell, new int[] { candidates[i].Index });
                if (solid != null)
                {
                    TraceThick("TryRemoveRedundantOverusedFaces removed=" + candidates[i].Index.ToString());
                    return solid;
                }
            }
            // Pairs are taken in ranked order with i < j, so each unordered pair is tried once.
            for (int i = 0; i < candidateCount; i++)
            {
                for (int j = i + 1; j < candidateCount; j++)
                {
                    Solid solid = TryBuildSolidWithoutFaces(shell, new int[] { candidates[i].Index, candidates[j].Index });
                    if (solid != null)
                    {
                        TraceThick("TryRemoveRedundantOverusedFaces removed=" + candidates[i].Index.ToString() + "," + candidates[j].Index.ToString());
                        return solid;
                    }
                }
            }
            // Triples, again each unordered set tried only once.
            for (int i = 0; i < candidateCount; i++)
            {
                for (int j = i + 1; j < candidateCount; j++)
                {
                    for (int k = j + 1; k < candidateCount; k++)
                    {
                        Solid solid = TryBuildSolidWithoutFaces(shell, new int[] { candidates[i].Index, candidates[j].Index, candidates[k].Index });
                        if (solid != null)
                        {
                            TraceThick("TryRemoveRedundantOverusedFaces removed=" + candidates[i].Index.ToString() + "," + candidates[j].Index.ToString() + "," + candidates[k].Index.ToString());
                            return solid;
                        }
                    }
                }
            }
            // Quadruples are the largest sets tried. Removing five or more faces is never
            // attempted.
            for (int i = 0; i < candidateCount; i++)
            {
                for (int j = i + 1; j < candidateCount; j++)
                {
                    for (int k = j + 1; k < candidateCount; k++)
                    {
                        for (int l = k + 1; l < candidateCount; l++)
                        {
                            Solid solid = TryBuildSolidWithoutFaces(shell, new int[] { candidates[i].Index, candidates[j].Index, candidates[k].Index, candidates[l].Index });
                            if (solid != null)
                            {
                                TraceThick("TryRemoveRedundantOverusedFaces removed=" + candidates[i].Index.ToString() + "," + candidates[j].Index.ToString() + "," + candidates[k].Index.ToString() + "," + candidates[l].Index.ToString());
                                return solid;
                            }
                        }
                    }
                }
            }
            TraceThick("TryRemoveRedundantOverusedFaces no closed cleanup candidate");
            return null;
        }

        /// <summary>
        /// Tries to close a shell by removing the faces that own its open edges. It only acts when
        /// one to four edges are open.
        /// </summary>
        private static Solid TryRemoveOpenBoundaryOwnerFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null)
            {
                return null;
            }
            Edge[] openEdges = null;
            try
            {
                // An exception while reading open edges is treated like having none, and the
                // method gives up.
                openEdges = shell.OpenEdges;
            }
            catch
            {
                openEdges = null;
            }
            if (openEdges == null || openEdges.Length == 0 || openEdges.Length > 4)
            {
                return null;
            }

            // Maps each face object to its first index in the shell. If the same face appears
            // twice, the earlier index is kept.
            Dictionary<Face, int> faceIndex = new Dictionary<Face, int>();
            for (int i = 0; i < shell.Faces.Length; i++)
            {
                if (shell.Faces[i] != null && !faceIndex.ContainsKey(shell.Faces[i]))
                {
                    faceIndex[shell.Faces[i]] = i;
                }
            }

            List<int> indices = new List<int>();
            for (int i = 0; i < openEdges.Length; i++)
            {
                // Only the primary face of each open edge is considered. Open edges whose face is
                // missing or not in the shell are skipped.
                Face face = openEdges[i]?.PrimaryFace;
                if (face == null || !faceIndex.TryGetValue(face, out int index))
                {
                    continue;
                }
                if (!indices.Contains(index))
                {
                    indices.Add(index);
                }
            }
            // Duplicate owners collapse to one index. Example: open edges owned by faces 3, 3 and
            // 7 give [3, 7]. The method tries removing {3}, then {7}, then {3, 7} together.
            if (indices.Count == 0 || indices.Count > 4)
            {
                return null;
            }

            for (int i = 0; i < indices.Count; i++)
            {
                Solid solid = TryBuildSolidWithoutFaces(shell, new int[] { indices[i] });
                if (solid != null)
                {
                    TraceThick("TryRemoveOpenBoundaryOwnerFaces removed=" + indices[i].ToString());
                    return solid;
                }
            }
            if (indices.Count > 1)
            {
                // The combined removal is only tried when more than one face is involved, since a
                // single face was already tried alone.
                Solid solid = TryBuildSolidWithoutFaces(shell, indices.ToArray());
                if (solid != null)
                {
                    TraceThick("TryRemoveOpenBoundaryOwnerFaces removed=" + string.Join(",", indices));
                    return solid;
                }
            }
            return null;
        }

        /// <summary>
        /// Removes open edges that lie on top of another edge of the same face which already has a
        /// secondary face. The faces are then rebuilt into a new shell and finalized.
        /// </summary>
        private static Solid TryRemoveDuplicateOpenEdges(Shell shell)
        {
            if (shell == null || shell.Faces == null)
            {
                return null;
            }
            Edge[] sourceOpenEdges = null;
            try
            {
                sourceOpenEdges = shell.OpenEdges;
            }
            catch
            {
                sourceOpenEdges = null;
            }
            // Only shells with one to four open edges are handled. More open edges are left to
            // other strategies.
            if (sourceOpenEdges == null || sourceOpenEdges.Length == 0 || sourceOpenEdges.Length > 4)
            {
                return null;
            }
            TraceThick("TryRemoveDuplicateOpenEdges source open=" + sourceOpenEdges.Length.ToString());

            Shell working = shell;
            Edge[] openEdges = null;
            try
            {
                openEdges = working.OpenEdges;
            }
            catch
            {
                openEdges = null;
            }
            if (openEdges == null || openEdges.Length == 0 || openEdges.Length > 4)
            {
                return null;
            }
            TraceThick("TryRemoveDuplicateOpenEdges candidate open=" + openEdges.Length.ToString());

            BoundingCube extent = working.GetExtent(0.0);
            // The matching tolerance scales with the model. For an extent size of 100 it is 1e-5,
            // unless Precision.eps × 1000 is larger.
            double tolerance = Math.Max(Precision.eps * 1000.0, extent.Size * 1e-7);
            int removed = 0;
            for (int i = 0; i < openEdges.Length; i++)
            {
                Edge edge = openEdges[i];
                // Each open edge is compared only with the other edges of its own primary face.
                Face face = edge?.PrimaryFace;
                if (face == null || edge.Curve3D == null)
                {
                    continue;
                }
                Edge[] faceEdges = null;
                try
                {
                    faceEdges = face.AllEdges;
                }
                catch
                {
                    faceEdges = null;
                }
                if (faceEdges == null)
                {
                    continue;
                }
                for (int j = 0; j < faceEdges.Length; j++)
                {
                    Edge candidate = faceEdges[j];
                    if (candidate == null || (object)candidate == (object)edge || candidate.Curve3D == null)
                    {
                        continue;
                    }
                    // The matching edge must already be shared by two faces. This way an open edge
                    // is only dropped when its geometry is covered by an edge that closes the gap.
                    if (candidate.SecondaryFace == null)
                    {
                        continue;
                    }
                    if (!SameEdgeGeometry(edge, candidate, tolerance))
                    {
                        continue;
                    }
                    // RemoveEdge changes the face of the given shell in place, even if
                    // finalization later fails. The break ensures an open edge is removed at most
                    // once.
                    face.RemoveEdge(edge, true);
                    removed++;
                    break;
                }
            }
            // If no duplicate was found, the shell is left unchanged and no solid is attempted.
            if (removed == 0)
            {
                return null;
            }

            // A new shell is built from the modified faces and must pass the full closed-candidate
            // checks, including planar loop splitting.
            working = MakeShell(working.Faces, false);
            TraceThick("TryRemoveDuplicateOpenEdges candidate open=" + working.OpenEdges.Length.ToString() + " closed=" + working.IsClosed.ToString());
            Solid solid2 = TryFinalizeClosedCandidateShell(working);
            if (solid2 != null)
            {
                TraceThick("TryRemoveDuplicateOpenEdges removed=" + removed.ToString());
                return solid2;
            }
            return null;
        }

        /// <summary>
        /// Maps each edge to the distinct indices of the faces that list it. Null faces and faces
        /// whose edge list throws are skipped.
        /// </summary>
        private static Dictionary<Edge, List<int>> BuildEdgeFaceIndexUsage(Face[] faces)
        {
            Dictionary<Edge, List<int>> usage = new Dictionary<Edge, List<int>>();
            for (int i = 0; i < faces.Length; i++)
            {
                Face face = faces[i];
                if (face == null)
                {
                    continue;
                }
                Edge[] edges = null;
                try
                {
                    edges = face.AllEdges;
                }
                catch
                {
                    edges = null;
                }
                if (edges == null)
                {
                    continue;
                }
                for (int j = 0; j < edges.Length; j++)
                {
                    Edge edge = edges[j];
                    if (edge == null)
                    {
                        continue;
                    }
                    List<int> owners;
                    if (!usage.TryGetValue(edge, out owners))
                    {
                        owners = new List<int>();
                        usage[edge] = owners;
                    }
                    // A face listing the same edge twice, for example along a seam, counts as one
                    // owner. Only different faces raise the count.
                    if (!owners.Contains(i))
                    {
                        owners.Add(i);
                    }
                }
            }
            return usage;
        }

        /// <summary>
        /// Decides whether two edges have the same shape within a tolerance, in either direction.
        /// </summary>
        private static bool SameEdgeGeometry(Edge first, Edge second, double tolerance)
        {
            if (first == null || second == null || first.Curve3D == null || second.Curve3D == null)
            {
                return false;
            }
            // Endpoint gaps are computed with the | operator between points, for both the same and
            // the reversed pairing.
            double directStart = first.Curve3D.StartPoint | second.Curve3D.StartPoint;
            double directEnd = first.Curve3D.EndPoint | second.Curve3D.EndPoint;
            double reverseStart = first.Curve3D.StartPoint | second.Curve3D.EndPoint;
            double reverseEnd = first.Curve3D.EndPoint | second.Curve3D.StartPoint;
            // The better pairing must have a summed gap within tolerance. Example: edge A→B
            // against edge B→A gives a direct sum of twice |AB| but a reversed sum near 0, so it
            // passes.
            if (Math.Min(directStart + directEnd, reverseStart + reverseEnd) > tolerance)
            {
                return false;
            }
            // Matching endpoints alone are not enough. The midpoint of either curve must also lie
            // within tolerance of the other curve, which rejects arcs and lines sharing the same
            // ends.
            return first.Curve3D.DistanceTo(second.Curve3D.PointAt(0.5)) <= tolerance ||
                second.Curve3D.DistanceTo(first.Curve3D.PointAt(0.5)) <= tolerance;
        }

        /// <summary>
        /// Default entry point. It allows the planar loop split fallback.
        /// </summary>
        private static Solid TryFinalizeClosedCandidateShell(Shell candidate)
        {
            return TryFinalizeClosedCandidateShell(candidate, true);
        }

        /// <summary>
        /// Turns a fully closed shell into a Solid after repairs and checks. Returns null on
        /// failure. Passing false for allowPlanarLoopSplit skips the planar split fallback and adds
        /// integrity tracing on failure.
        /// </summary>
        private static Solid TryFinalizeClosedCandidateShell(Shell candidate, bool allowPlanarLoopSplit)
        {
            if (candidate == null || candidate.Faces == null)
            {
                return null;
            }
            int openCount = candidate.OpenEdges.Length;
            TraceThick("TryFinalizeClosedCandidateShell open=" + openCount.ToString() + " closed=" + candidate.IsClosed.ToString());
            // Stricter than MakeSolidIfClosedAndConsistent: no open edges are allowed, pole edges
            // included, and IsClosed must be true.
            if (openCount != 0 || !candidate.IsClosed)
            {
                return null;
            }
            // Closure is checked again after loop repair, since reordering loops could change
            // which edges count as open.
            RepairFaceLoopOrders(candidate.Faces);
            openCount = candidate.OpenEdges.Length;
            if (openCount != 0 || !candidate.IsClosed)
            {
                TraceThick("TryFinalizeClosedCandidateShell not closed after loop repair open=" + openCount.ToString() + " closed=" + candidate.IsClosed.ToString());
                return null;
            }
            if (HasPlanarFaceOverlap(candidate))
            {
                TraceThick("TryFinalizeClosedCandidateShell planar overlap");
                return null;
            }
            bool consistent = false;
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch (Exception ex)
            {
                TraceThick("TryFinalizeClosedCandidateShell consistency exception=" + ex.GetType().Name + ": " + ex.Message);
                consistent = false;
            }
            // Starts as true, so an exception in the manifold test is treated as non-manifold.
            bool nonManifold = true;
            try
            {
                nonManifold = HasNonManifoldFaceBoundary(candidate);
            }
            catch (Exception ex)
            {
                TraceThick("TryFinalizeClosedCandidateShell non-manifold exception=" + ex.GetType().Name + ": " + ex.Message);
                nonManifold = true;
            }
            TraceThick("TryFinalizeClosedCandidateShell consistency=" + consistent.ToString() + " nonManifold=" + nonManifold.ToString());
            // The planar split is attempted first, only when allowed. A successful split returns
            // its own Solid.
            if ((!consistent || nonManifold) && allowPlanarLoopSplit)
            {
                Solid splitPlanarSolid = TrySplitBranchingPlanarFacesOnClosedShell(candidate);
                if (splitPlanarSolid != null)
                {
                    return splitPlanarSolid;
                }
            }
            if (!consistent || nonManifold)
            {
                // Rebuilding face loops is only tried when the shell is inconsistent but manifold.
                // A non-manifold shell goes straight to edge reassignment.
                if (!consistent && !nonManifold)
                {
                    Solid rebuiltLoopSolid = TryRebuildClosedCandidateFaceLoopsOnClosedShell(candidate);
                    if (rebuiltLoopSolid != null)
                    {
                        return rebuiltLoopSolid;
                    }
                }
                if (!allowPlanarLoopSplit)
                {
                    TraceThick("TryFinalizeClosedCandidateShell final detail after planar split");
                    TraceThickShellIntegrity(candidate);
                }
                // Reassigning shared edge ownership is the last fallback. Its Solid is returned
                // only on success.
                if (TryReassignSharedEdgeOwnershipOnClosedShell(candidate, out Solid reassignedSolid))
                {
                    return reassignedSolid;
                }
                return null;
            }
            try
            {
                // Orientation, loop repair and possible reversal run together. Any exception in
                // them rejects the candidate.
                candidate.AssertOutwardOrientation();
                RepairFaceLoopOrders(candidate.Faces);
                if (ShellNormalsPointMostlyInward(candidate))
                {
                    candidate.ReverseOrientation();
                    RepairFaceLoopOrders(candidate.Faces);
                }
            }
            catch
            {
                return null;
            }
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch
            {
                consistent = false;
            }
            // Final gate after orientation. A shell that became inconsistent or non-manifold is
            // rejected rather than repaired again.
            if (!consistent || HasNonManifoldFaceBoundary(candidate))
            {
                return null;
            }
            Solid solid = Solid.Construct();
            solid.SetShell(candidate);
            return solid;
        }

        /// <summary>
        /// Works on a copy of the source faces, reassigns which faces own shared edges, and returns
        /// true with a Solid only if the result is a valid closed shell. On false, solid stays
        /// null.
        /// </summary>
        private static bool TryReassignSharedEdgeOwnershipOnClosedShell(Shell source, out Solid solid)
        {
            solid = null;
            if (source == null || source.Faces == null)
            {
                return false;
            }

            // Cloning keeps the source shell unchanged whatever happens to the copy. A failed
            // clone ends the attempt.
            Face[] orderedFaces = CloneFacesPreservingTopology(new List<Face>(source.Faces));
            if (orderedFaces == null)
            {
                return false;
            }

            // Zero reassignments means nothing changed, so rechecking the same topology is
            // skipped.
            int reassigned = ReassignSharedEdgeOwnership(orderedFaces, false);
            TraceThick("TryReassignSharedEdgeOwnershipOnClosedShell reassigned=" + reassigned.ToString());
            if (reassigned <= 0)
            {
                return false;
            }

            // Loops are reordered after reassignment because edges may have moved between faces.
            RepairFaceLoopOrders(orderedFaces);
            Shell candidate = MakeShell(orderedFaces, false);
            int openCount = candidate.OpenEdges.Length;
            TraceThick("TryReassignSharedEdgeOwnershipOnClosedShell open=" + openCount.ToString() + " closed=" + candidate.IsClosed.ToString());
            // The rebuilt shell must be fully closed, with no pole-edge exception.
            if (openCount != 0 || !candidate.IsClosed)
            {
                return false;
            }

            if (HasPlanarFaceOverlap(candidate))
            {
                return false;
            }

            bool consistent = false;
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch
            {
                consistent = false;
            }
            // A thrown manifold test counts as non-manifold, so the candidate is rejected.
            bool nonManifold = true;
            try
            {
                nonManifold = HasNonManifoldFaceBoundary(candidate);
            }
            catch
            {
                nonManifold = true;
            }
            TraceThick("TryReassignSharedEdgeOwnershipOnClosedShell consistency=" + consistent.ToString() + " nonManifold=" + nonManifold.ToString());
            if (!consistent || nonManifold)
            {
                return false;
            }

            // Same orientation sequence as the other finalizers: assert outward, reorder loops,
            // flip if normals mostly point inward, reorder again.
            try
            {
                candidate.AssertOutwardOrientation();
                RepairFaceLoopOrders(candidate.Faces);
                if (ShellNormalsPointMostlyInward(candidate))
                {
                    candidate.ReverseOrientation();
                    RepairFaceLoopOrders(candidate.Faces);
                }
            }
            catch
            {
                return false;
            }
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch
            {
                consistent = false;
            }
            if (!consistent || HasNonManifoldFaceBoundary(candidate))
            {
                return false;
            }

            // The solid is built on the copied shell, not on the source.
            solid = Solid.Construct();
            solid.SetShell(candidate);
            return true;
        }

        /// <summary>
        /// Rebuilds every face's loops as independent topology, reconnects all faces, and returns a
        /// Solid if the reconnected shell is closed, consistent and manifold.
        /// </summary>
        private static Solid TryRebuildClosedCandidateFaceLoopsOnClosedShell(Shell source)
        {
            if (source == null || source.Faces == null)
            {
                return null;
            }
            int openCount = source.OpenEdges.Length;
            // The source must already be fully closed. This only fixes loop topology and does not
            // close gaps.
            if (openCount != 0 || !source.IsClosed)
            {
                return null;
            }

            BoundingCube extent = source.GetExtent(0.0);
            // Local precision is 1e-7 of the model size, with sizes below 1 and empty extents
            // treated as 1, and a floor of Precision.eps × 100. Example: size 0.5 gives 1e-7, and
            // size 500 gives 5e-5, unless the floor is larger.
            double localPrecision = Math.Max(Precision.eps * 100.0, (extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0)) * 1e-7);
            List<Face> rebuiltFaces = new List<Face>(source.Faces.Length);
            int rebuiltCount = 0;
            for (int i = 0; i < source.Faces.Length; i++)
            {
                Face face = source.Faces[i];
                if (face == null)
                {
                    return null;
                }

                bool faceConsistent = false;
                // A face whose manifold test throws is counted as non-manifold.
                bool faceNonManifold = true;
                try
                {
                    faceConsistent = face.CheckConsistency();
                }
                catch
                {
                    faceConsistent = false;
                }
                try
                {
                    faceNonManifold = HasNonManifoldFaceBoundary(face);
                }
                catch
                {
                    faceNonManifold = true;
                }

                Face rebuilt;
                // Every face is rebuilt, including healthy ones. A single rebuild failure abandons
                // the whole shell.
                if (!TryRebuildFaceLoopsAsIndependentTopology(face, localPrecision, out rebuilt))
                {
                    TraceThick("TryRebuildClosedCandidateFaceLoops face[" + i.ToString() + "] rebuild failed");
                    return null;
                }
                rebuiltFaces.Add(rebuilt);
                // rebuiltCount only counts faces that were themselves inconsistent or
                // non-manifold. It shows whether any face had a face-level problem.
                if (!faceConsistent || faceNonManifold)
                {
                    rebuiltCount++;
                }
            }
            // If every face was already consistent and manifold, the rebuilt set is discarded and
            // null is returned.
            if (rebuiltCount == 0)
            {
                return null;
            }

            Face[] candidateFaces = rebuiltFaces.ToArray();
            try
            {
                // The rebuilt faces are reconnected in this order: split linear T-junctions,
                // remove degenerate edges, connect faces, connect open edges that share vertices,
                // remove degenerate edges again, repair loop order. All steps use Precision.eps,
                // and any exception abandons the attempt.
                SplitLinearTJunctionEdges(candidateFaces, Precision.eps);
                RemoveDegenerateEdgesFromFaces(candidateFaces, Precision.eps);
                ConnectFaces(candidateFaces, Precision.eps, 0.0);
                ConnectOpenEdgesSharingVertices(candidateFaces, Precision.eps, 0.0);
                RemoveDegenerateEdgesFromFaces(candidateFaces, Precision.eps);
                RepairFaceLoopOrders(candidateFaces);
            }
            catch(Exception ex)
            {
                TraceThick("TryRebuildClosedCandidateFaceLoops connect exception=" + ex.GetType().Name + ": " + ex.Message);
                return null;
            }

            // The reconnected faces must form a fully closed shell without planar overlaps before
            // the usual consistency, orientation and final checks run.
            Shell candidate = MakeShell(candidateFaces, false);
            openCount = candidate.OpenEdges.Length;
            TraceThick("TryRebuildClosedCandidateFaceLoops open=" + openCount.ToString() + " closed=" + candidate.IsClosed.ToString() + " rebuilt=" + rebuiltCount.ToString());
            if (openCount != 0 || !candidate.IsClosed)
            {
                return null;
            }
            if (HasPlanarFaceOverlap(candidate))
            {
                return null;
            }

            bool consistent = false;
            bool nonManifold = true;
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch
            {
                consistent = false;
            }
            try
            {
                nonManifold = HasNonManifoldFaceBoundary(candidate);
            }
            catch
            {
                nonManifold = true;
            }
            TraceThick("TryRebuildClosedCandidateFaceLoops consistency=" + consistent.ToString() + " nonManifold=" + nonManifold.ToString());
            if (!consistent || nonManifold)
            {
                return null;
            }
            try
            {
                candidate.AssertOutwardOrientation();
                RepairFaceLoopOrders(candidate.Faces);
                if (ShellNormalsPointMostlyInward(candidate))
                {
                    candidate.ReverseOrientation();
                    RepairFaceLoopOrders(candidate.Faces);
                }
            }
            catch
            {
                return null;
            }
            try
            {
                consistent = candidate.CheckConsistency();
            }
            catch
            {
                consistent = false;
            }
            if (!consistent || HasNonManifoldFaceBoundary(candidate))
            {
                return null;
            }
            Solid solid = Solid.Construct();
            solid.SetShell(candidate);
            return solid;
        }

        /// <summary>
        /// Builds a new face on a cloned surface with freshly built loop edges, in place of the
        /// source face's shared topology. Returns true and the face only if it has a non-empty
        /// area, is consistent and is manifold.
        /// </summary>
        private static bool TryRebuildFaceLoopsAsIndependentTopology(Face source, double precision, out Face rebuilt)
        {
            rebuilt = null;
            if (source == null || source.Surface == null)
            {
                return false;
            }

            try
            {
                // The new face object is passed into edge rebuilding so the new edges belong to it
                // instead of to the source face.
                Face face = Face.Construct();
                ISurface surface = source.Surface.Clone();
                if (surface == null)
                {
                    return false;
                }

                Edge[] outline;
                bool[] outlineForward;
                // The outline is ordered on the source face first. An outline that cannot be
                // ordered fails the rebuild.
                if (!TryOrderLoopOnFace(source, source.OutlineEdges, out outline, out outlineForward))
                {
                    return false;
                }
                Edge[] rebuiltOutline = TryRebuildIndependentLoopEdges(source, face, surface, outline, outlineForward, precision);
                if (rebuiltOutline == null || rebuiltOutline.Length == 0)
                {
                    return false;
                }

                // Each hole is ordered and rebuilt the same way. Any hole that fails or yields no
                // edges fails the whole face.
                Edge[][] rebuiltHoles = new Edge[source.HoleCount][];
                for (int i = 0; i < source.HoleCount; i++)
                {
                    Edge[] hole;
                    bool[] holeForward;
                    if (!TryOrderLoopOnFace(source, source.HoleEdges(i), out hole, out holeForward))
                    {
                        return false;
                    }
                    rebuiltHoles[i] = TryRebuildIndependentLoopEdges(source, face, surface, hole, holeForward, precision);
                    if (rebuiltHoles[i] == null || rebuiltHoles[i].Length == 0)
                    {
                        return false;
                    }
                }

                // Loop layout for Set: index 0 is the outline, and holes follow in their original
                // order.
                Edge[][] edges = new Edge[rebuiltHoles.Length + 1][];
                edges[0] = rebuiltOutline;
                for (int i = 0; i < rebuiltHoles.Length; i++)
                {
                    edges[i + 1] = rebuiltHoles[i];
                }
                face.Set(surface, edges, true);

                // Adjacent loop vertices are merged with 100 times the rebuild precision. For a
                // precision of 1e-7 that is 1e-5. A failed merge rejects the face.
                if (!MergeAdjacentLoopVertices(face, face.OutlineEdges, precision * 100.0))
                {
                    return false;
                }
                Edge[][] mergedHoles = new Edge[face.HoleCount][];
                for (int i = 0; i < face.HoleCount; i++)
                {
                    mergedHoles[i] = face.HoleEdges(i);
                    if (!MergeAdjacentLoopVertices(face, mergedHoles[i], precision * 100.0))
                    {
                        return false;
                    }
                }
                // The face is set again from its own surface and merged loops, so the merged
                // vertices become part of the face.
                face.Set(face.Surface, face.OutlineEdges, mergedHoles, false, true);
                RalveLin.Shapes.SimpleShape area = face.Area;
                // A face whose area is missing or empty after merging has collapsed and is
                // rejected.
                if (area == null || area.Empty)
                {
                    return false;
                }

                // Loop order is only repaired when the first consistency check fails. The second
                // check must then pass.
                if (!face.CheckConsistency() && !TryRepairFaceLoopOrder(face))
                {
                    return false;
                }
                if (!face.CheckConsistency())
                {
                    return false;
                }
                if (HasNonManifoldFaceBoundary(face))
                {
                    return false;
                }
                // The rebuilt face is returned only after every check passed. Any exception on the
                // way is logged and counts as failure.
                rebuilt = face;
                return true;
            }
            catch(Exception ex)
            {
                TraceThick("TryRebuildFaceLoops exception=" + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }
    }
}
