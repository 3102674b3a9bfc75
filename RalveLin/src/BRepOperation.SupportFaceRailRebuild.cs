/*
 * Rebuilds a support face so that each of its selected outer-outline edges is replaced by the
 * pcurve of a tangent rail bound to that face. Kept neighbouring curves are trimmed to meet the
 * rails, the joints are checked in 3D, and a new Face is made on a cloned surface. The transaction
 * copy of each unchanged edge is then rebound to the new face. Both gnp and gnr read the
 * selection, mode flags, tangentRailsBySelectedEdge, knownIntersections, transactionFaces and
 * transactionEdges, and find rails through TangentRailOnSupport. gnr also turns a selected edge
 * into a single tangent point when gnn supplies one, and repairs joints by intersecting pcurves.
 * gnp undoes partial remaps through RestoreRemappedEdges.
 */
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;

namespace RalveLin
{
        public partial class BRepOperation: OctTree<BRepItem>
        {
                private sealed partial class StripeAssemblyScope
                {
                        /// <summary>
                        /// Rebuilds supportFace with each selected outline edge swapped for its
                        /// tangent rail, keeping holes. Returns false and leaves replacementFace
                        /// null whenever any step cannot be completed, so callers can fall back to
                        /// another path.
                        /// </summary>
                        internal bool gnp(Face supportFace,out Face replacementFace)
                        {
                                replacementFace = null;
                                // Only runs in closed-smooth-loop mode with curved common supports
                                // allowed and mixed open chains off. It accepts only the listed
                                // surface kinds, with conical surfaces only when distributed
                                // junction patches are allowed. GeneralSweptCurve is matched by
                                // exact type, so subclasses are rejected.
                                if (!allowClosedSmoothLoop || allowMixedOpenSmoothChain || !allowCurvedCommonSupport || supportFace == null || ReferenceEquals(supportFace,directClosedCommonSupport) || !((supportFace.Surface is RuledSurface) || (supportFace.Surface is PlaneSurface) || (supportFace.Surface is ICylinder) || (supportFace.Surface is SurfaceOfLinearExtrusion) || (supportFace.Surface is SurfaceOfRevolution) ||
                                        supportFace.Surface.GetType()==typeof(GeneralSweptCurve) || (allowDistributedJunctionPatches && supportFace.Surface is ConicalSurface)))
                                {
                                        return false;
                                }
                                // Only the outer outline is used. Its array order fixes the slot
                                // numbering shared by replacementCurves and selectedOutline below,
                                // so slot i in either array always refers to outline[i], and the
                                // neighbour arithmetic treats the array as a closed loop.
                                Edge[] outline=supportFace.OutlineEdges;
                                // At least three outline edges are needed so that a non-selected
                                // edge can remain between replaced ones.
                                if (outline==null || outline.Length<3)
                                        return false;
                                // A HashSet is used so that an edge listed twice in selectedEdges
                                // counts once toward the lower and upper limits checked after the
                                // scan.
                                HashSet<Edge> selectedEdgesForFace=new HashSet<Edge>();
                                // The whole selection is scanned, and it may hold edges of other
                                // faces. An edge whose primary and secondary faces are both some
                                // other face is ignored. Only an edge bound to this face but
                                // missing from its outline aborts the rebuild.
                                for (int index=0; index<selectedEdges.Length; index++)
                                        {
                                                Edge candidateEdge=selectedEdges[index];
                                                // A selected edge touching this face but absent from
                                                // its outer outline (for example, lying on a hole)
                                                // aborts the whole rebuild rather than being
                                                // skipped.
                                                if (ReferenceEquals(candidateEdge.PrimaryFace,supportFace) || ReferenceEquals(candidateEdge.SecondaryFace,supportFace))
                                                {
                                                        if (Array.IndexOf(outline,candidateEdge)<0)
                                                                return false;
                                                        selectedEdgesForFace.Add(candidateEdge);
                                                }
                                        }
                                // At least one outline edge must stay unchanged. With every edge
                                // selected there would be nothing to trim against and nothing to
                                // re-link.
                                if (selectedEdgesForFace.Count<1 || selectedEdgesForFace.Count>=outline.Length)
                                        return false;
                                // replacementCurves receives one oriented pcurve per outline slot:
                                // either the kept edge's own pcurve or the rail's pcurve.
                                // selectedOutline marks the replaced slots, and both the trimming
                                // pass and the re-linking pass read it.
                                ICurve2D[] replacementCurves=new ICurve2D[outline.Length];
                                bool[] selectedOutline=new bool[outline.Length];
                                for (int outlineIndex=0; outlineIndex<outline.Length; outlineIndex++)
                                {
                                        Edge candidateEdge=outline[outlineIndex];
                                        // The pcurve is cloned because it is reversed and trimmed
                                        // below, and the edge's own 2D curve must stay untouched.
                                        ICurve2D candidateCurve=candidateEdge.Curve2D(supportFace)?.Clone();
                                        if (candidateCurve==null)
                                                return false;
                                        // The start and end vertices are taken as seen from this
                                        // face, so the orientation test below makes every pcurve
                                        // run in the face's traversal order rather than in the
                                        // edge's stored direction. Consecutive slots can then be
                                        // joined end to start.
                                        GeoPoint candidateStart=candidateEdge.StartVertex(supportFace).Position;
                                        GeoPoint candidateEnd=candidateEdge.EndVertex(supportFace).Position;
                                        // The pcurve ends are evaluated in 3D, so that on a
                                        // periodic surface the comparison uses real positions and
                                        // not UV values that may differ by a whole period.
                                        GeoPoint candidatePcurveStart=supportFace.Surface.PointAt(candidateCurve.StartPoint);
                                        GeoPoint candidatePcurveEnd=supportFace.Surface.PointAt(candidateCurve.EndPoint);
                                        // This orients the pcurve to run from the edge's start
                                        // vertex to its end vertex on this face. It compares the
                                        // summed 3D distances of the crossed pairing against the
                                        // straight pairing. For example, if the pcurve starts
                                        // 0.001 from the end vertex and ends 0.001 from the start
                                        // vertex, the crossed sum of 0.002 beats a straight sum of
                                        // about twice the edge length, and the curve is reversed.
                                        if ((candidatePcurveStart|candidateEnd)+(candidatePcurveEnd|candidateStart)
                                                < (candidatePcurveStart|candidateStart)+(candidatePcurveEnd|candidateEnd))
                                                candidateCurve.Reverse();
                                        if (!selectedEdgesForFace.Contains(candidateEdge))
                                                replacementCurves[outlineIndex]=candidateCurve;
                                        else
                                        {
                                                // The rail replaces the selected edge inside this
                                                // face. Without a rail bound to this face, the
                                                // method gives up.
                                                Edge replacementRail=TangentRailOnSupport(candidateEdge,supportFace);
                                                // The clone lets the AdjustPeriodic and Reverse
                                                // calls below change only this local copy and not
                                                // the rail's stored pcurve on the face.
                                                ICurve2D replacementCurve=replacementRail?.Curve2D(supportFace)?.Clone();
                                                if (replacementCurve==null)
                                                {
                                                        if (replacementRail?.Curve3D==null)
                                                                return false;
                                                        // If the rail has no pcurve on this face, its 3D
                                                        // curve is projected instead. A null projection
                                                        // aborts the method.
                                                        replacementCurve=supportFace.Surface.GetProjectedCurve(replacementRail.Curve3D,0.0);
                                                }
                                                if (replacementCurve==null)
                                                        return false;
                                                try
                                                {
                                                        // This shifts the replacement curve into the same
                                                        // period as the edge it replaces, so that later
                                                        // PositionOf and Trim calls on neighbours see
                                                        // matching parameters. A failure here is ignored and
                                                        // the unshifted curve is used.
                                                        SurfaceHelper.AdjustPeriodic(supportFace.Surface,candidateCurve.GetExtent(),replacementCurve);
                                                }
                                                catch
                                                {
                                                }
                                                // The rail is matched against the vertices of the
                                                // edge it replaces, not against the neighbouring
                                                // curves. It is oriented even when it does not end
                                                // exactly at those vertices. Any remaining gap to
                                                // the neighbours is handled by the trimming pass and
                                                // the 3D closure check.
                                                GeoPoint replacementStart=supportFace.Surface.PointAt(replacementCurve.StartPoint);
                                                GeoPoint replacementEnd=supportFace.Surface.PointAt(replacementCurve.EndPoint);
                                                // The rail is oriented the same way as the replaced
                                                // edge, using the edge's vertices, so the outline
                                                // keeps its winding.
                                                if ((replacementStart|candidateEnd)+(replacementEnd|candidateStart)
                                                        < (replacementStart|candidateStart)+(replacementEnd|candidateEnd))
                                                        replacementCurve.Reverse();
                                                // Storing the rail in the same slot keeps the
                                                // outline order unchanged, so the neighbours of a
                                                // replaced edge are still at index minus one and
                                                // index plus one.
                                                replacementCurves[outlineIndex]=replacementCurve;
                                                selectedOutline[outlineIndex]=true;
                                        }
                                }
                                // This pass cuts each kept curve that touches a replaced slot back
                                // to where the neighbouring rail ends or starts, so the kept curve
                                // meets the rail and does not run on to the old corner. For
                                // example, take a kept line from (0,0) to (1,0) whose previous
                                // rail ends at (0.2,0). If PositionOf gives 0.2 there, start is
                                // 0.2 and the line is trimmed to run from (0.2,0) to (1,0).
                                for (int outlineIndex=0; outlineIndex<outline.Length; outlineIndex++)
                                {
                                        if (selectedOutline[outlineIndex])
                                                continue;
                                        // Neighbour indices wrap around the closed outline. Index
                                        // 0's previous is the last index, and the last index's
                                        // next is 0.
                                        int previousIndex=(outlineIndex+outline.Length-1)%outline.Length;
                                        int nextIndex=(outlineIndex+1)%outline.Length;
                                        bool neighbourPrevious=selectedOutline[previousIndex];
                                        bool neighbourNext=selectedOutline[nextIndex];
                                        // A kept curve between two kept curves is left whole,
                                        // because its ends already meet the original neighbours.
                                        // Only joints next to a replaced slot need new parameters.
                                        if (neighbourPrevious || neighbourNext)
                                        {
                                                ICurve2D curve=replacementCurves[outlineIndex];
                                                double start=0.0;
                                                double end=1.0;
                                                if (neighbourPrevious)
                                                        start=curve.PositionOf(replacementCurves[previousIndex].EndPoint);
                                                if (neighbourNext)
                                                        end=curve.PositionOf(replacementCurves[nextIndex].StartPoint);
                                                // A NaN or infinite parameter aborts the rebuild
                                                // before it reaches the clamp or Trim.
                                                if (!double.IsFinite(start) || !double.IsFinite(end))
                                                        return false;
                                                // Parameters are clamped to [0,1], so a kept curve
                                                // can only be shortened here, never extended to
                                                // reach a rail.
                                                start=Math.Max(0.0,Math.Min(1.0,start));
                                                end=Math.Max(0.0,Math.Min(1.0,end));
                                                // A trim range that has collapsed or inverted means
                                                // the rails overlap past this edge, so the face
                                                // cannot be rebuilt.
                                                if (end-start<=1e-12)
                                                        return false;
                                                // Trim is given normalised parameters in [0,1], and
                                                // the trimmed copy replaces the slot, so the closure
                                                // check below sees the shortened curve.
                                                ICurve2D trimmed=curve.Trim(start,end);
                                                if (trimmed==null)
                                                        return false;
                                                replacementCurves[outlineIndex]=trimmed;
                                        }
                                }
                                // Every joint is checked after trimming, including the wrap from
                                // the last slot back to slot 0. A rail that stops short of its
                                // kept neighbour is rejected here, because the trimming pass can
                                // only shorten kept curves and cannot lengthen them.
                                for (int outlineIndex=0; outlineIndex<replacementCurves.Length; outlineIndex++)
                                {
                                        ICurve2D currentCurve=replacementCurves[outlineIndex];
                                        ICurve2D nextCurve=replacementCurves[(outlineIndex+1)%replacementCurves.Length];
                                        GeoPoint end=supportFace.Surface.PointAt(currentCurve.EndPoint);
                                        GeoPoint start=supportFace.Surface.PointAt(nextCurve.StartPoint);
                                        // The outline must close in 3D, with every joint within
                                        // four times endpointTolerance. Checking in 3D avoids
                                        // false gaps across periodic seams.
                                        if ((end|start)>endpointTolerance*4.0)
                                                return false;
                                }
                                // Up to this point only local copies have been changed. A null
                                // border aborts before any face is created and before any edge is
                                // touched.
                                Border replacementBorder=Border.FromOrientedList(replacementCurves,true);
                                if (replacementBorder==null)
                                        return false;
                                // Holes are copied unchanged, because only outer-outline edges can
                                // be selected here. A hole that cannot be rebuilt aborts the
                                // method.
                                Border[] holes=supportFace.Area.Holes.Select(hole=>Border.FromOrientedList(hole.GetClonedSegments(),true)).ToArray();
                                if (holes.Any(hole=>hole==null))
                                        return false;
                                // The surface is cloned, so the new face does not share its
                                // surface object with supportFace. Holes and the new outer border
                                // go into one SimpleShape. Attributes and the outward-orientation
                                // flag are copied next, so the new face matches supportFace in
                                // those.
                                Face face=Face.MakeFace(supportFace.Surface.Clone(),new SimpleShape(replacementBorder,holes,true));
                                if (face==null)
                                        return false;
                                face.CopyAttributes(supportFace);
                                face.OrientedOutward=supportFace.OrientedOutward;
                                // Re-linking needs the transaction copy of the support face. If it
                                // is absent, the method fails, even though the new face was built.
                                if (!transactionFaces.TryGetValue(supportFace,out Face transactionFace) || transactionFace==null)
                                        return false;
                                // preserved counts the unchanged edges that were linked, and it
                                // appears only in the trace. remapped records each transaction
                                // edge together with the pcurve and direction it had on the
                                // transaction face before its remap, which RestoreRemappedEdges
                                // needs to move it back.
                                int preserved=0;
                                List<(Edge edge,ICurve2D curve,bool forward)> remapped=new List<(Edge edge,ICurve2D curve,bool forward)>();
                                // Each unchanged original edge's transaction counterpart is
                                // rebound to the new face, so neighbouring faces stay connected
                                // through one shared edge.
                                for (int outlineIndex=0; outlineIndex<outline.Length; outlineIndex++)
                                {
                                        if (selectedOutline[outlineIndex])
                                                continue;
                                        // Only unchanged edges that have a transaction counterpart
                                        // with a 3D curve are linked. Any other edge is skipped
                                        // without a trace and keeps no link to the new face.
                                        Edge originalEdge=outline[outlineIndex];
                                        if (originalEdge?.Curve3D==null || !transactionEdges.TryGetValue(originalEdge,out Edge replacementEdge) || replacementEdge?.Curve3D==null)
                                                continue;
                                        Edge bestEdge=null;
                                        bool bestForward=true;
                                        double bestScore=double.MaxValue;
                                        // Matching is done by vertex positions, because the new
                                        // face's outline edges are the ones built from the border
                                        // by MakeFace and are not the transaction edges
                                        // themselves.
                                        foreach (Edge candidateEdge in face.OutlineEdges)
                                        {
                                                if (candidateEdge?.Curve3D==null || candidateEdge.Vertex1==null || candidateEdge.Vertex2==null)
                                                        continue;
                                                // The score is the larger endpoint distance, taken
                                                // under both vertex pairings, and the better pairing
                                                // is kept. bestForward records whether the vertices
                                                // line up directly or crosswise.
                                                double first=Math.Max(candidateEdge.Vertex1.Position|replacementEdge.Vertex1.Position,candidateEdge.Vertex2.Position|replacementEdge.Vertex2.Position);
                                                double second=Math.Max(candidateEdge.Vertex1.Position|replacementEdge.Vertex2.Position,candidateEdge.Vertex2.Position|replacementEdge.Vertex1.Position);
                                                double score=Math.Min(first,second);
                                                if (score<bestScore)
                                                {
                                                        bestScore=score;
                                                        bestEdge=candidateEdge;
                                                        bestForward=first<=second;
                                                }
                                        }
                                        // An unchanged edge with no new outline edge within
                                        // endpointTolerance is logged and left unlinked. The face
                                        // is still returned.
                                        if (bestEdge==null || bestScore>endpointTolerance)
                                        {
                                                trace?.Invoke("known-good closed support unchanged boundary not preserved support="+supportFace.GetHashCode()+" curve="+originalEdge.Curve3D.GetType().Name
                                                        +" endpoints="+originalEdge.Vertex1.Position.ToString()+"->"+originalEdge.Vertex2.Position.ToString()+" best="+bestScore.ToString("G17"));
                                                continue;
                                        }
                                        // The matched edge's pcurve on the new face becomes the
                                        // transaction edge's pcurve there. It is cloned, so it is
                                        // not shared with bestEdge, which drops out of the face
                                        // when the reference is swapped below.
                                        ICurve2D replacementCurve=bestEdge.Curve2D(face)?.Clone();
                                        if (replacementCurve==null)
                                                continue;
                                        bool forward=bestEdge.Forward(face);
                                        // If the match is crosswise, the orientation on the new
                                        // face is flipped so the remapped edge keeps its own 3D
                                        // direction.
                                        if (!bestForward)
                                                forward=!forward;
                                        // A failed remap or reference swap aborts the method.
                                        // Remaps already made are bound back to the transaction
                                        // face first.
                                        ICurve2D previousCurve=replacementEdge.Curve2D(transactionFace)?.Clone();
                                        bool previousForward=replacementEdge.Forward(transactionFace);
                                        if (!replacementEdge.RemapFacePreservingCurve3D(transactionFace,face,replacementCurve,forward))
                                        {
                                                RestoreRemappedEdges(remapped,transactionFace,face);
                                                return false;
                                        }
                                        // A remap is recorded only after it succeeds, so a
                                        // rollback never tries to undo a remap that did not
                                        // happen. The tuple keeps the state from before the remap,
                                        // captured just above.
                                        remapped.Add((replacementEdge,previousCurve,previousForward));
                                        // The outline reference is swapped only after the remap.
                                        // The new face then holds the transaction edge itself, and
                                        // that edge is the same object that the neighbouring faces
                                        // already hold.
                                        if (!face.IxviToReplaceBoundaryEdgeReference(bestEdge,replacementEdge))
                                        {
                                                RestoreRemappedEdges(remapped,transactionFace,face);
                                                return false;
                                        }
                                        preserved++;
                                }
                                // This is reached even when some unchanged edges could not be
                                // linked. In that case the traced preserved count is lower than
                                // the number of unchanged outline edges.
                                replacementFace=face;
                                trace?.Invoke("known-good closed selected-chain support replacement prepared surface="+supportFace.Surface.GetType().Name+" selected="+selectedEdgesForFace.Count+" edges="+face.OutlineEdges.Length+" preserved="+preserved);
                                return true;
                        }
                        /// <summary>
                        /// Moves each recorded edge from face back to transactionFace, with the
                        /// pcurve and direction it had there before. It works from the last entry
                        /// to the first, so the most recent remap is undone first. Reference swaps
                        /// already made on face are not reversed, but gnp does not return that face
                        /// when it fails.
                        /// </summary>
                        private static void RestoreRemappedEdges(List<(Edge edge,ICurve2D curve,bool forward)> remapped,Face transactionFace,Face face)
                        {
                                for (int index=remapped.Count-1; index>=0; index--)
                                        remapped[index].edge.RemapFacePreservingCurve3D(face,transactionFace,remapped[index].curve,remapped[index].forward);
                        }
                        /// <summary>
                        /// Returns the first tangent rail of the selected edge that is bound to
                        /// supportFace, either through knownIntersections (its first face) or as
                        /// its primary or secondary face. Returns null when no rail is recorded or
                        /// none touches this face.
                        /// </summary>
                        internal Edge TangentRailOnSupport(Edge selected,Face supportFace)
                        {
                                // If the selected edge has no rail list, the result is null. When
                                // several rails in the list are bound to this face, the earliest
                                // one in the array is returned.
                                if (!tangentRailsBySelectedEdge.TryGetValue(selected,out Edge[] rails))
                                        return null;
                                for (int index=0; index<rails.Length; index++)
                                {
                                        Edge rail=rails[index];
                                        if (rail==null)
                                                continue;
                                        // Only Item1 of the knownIntersections pair is compared. A
                                        // rail recorded with this face as Item2 is found only if
                                        // it also has the face as its primary or secondary face.
                                        if ((knownIntersections.TryGetValue(rail,out var faces) && faces!=null && ReferenceEquals(faces.Item1,supportFace))
                                                || ReferenceEquals(rail.PrimaryFace,supportFace) || ReferenceEquals(rail.SecondaryFace,supportFace))
                                                return rail;
                                }
                                return null;
                        }
                        /// <summary>
                        /// Rebuilds supportFace in the same way as gnp, for a narrower set of
                        /// surfaces. It adds two cases that gnp rejects. A selected edge without a
                        /// rail curve may be reduced to an exact tangent point taken from gnn. A
                        /// joint that stays open after trimming may be closed at an intersection of
                        /// its two pcurves. The new face gets no holes, and unchanged edges are
                        /// re-linked by the same vertex matching as in gnp.
                        /// </summary>
                        [SuppressMessage("Maintainability", "CA1502:Avoid excessive complexity", Justification = "Transaction backfill keeps existing pcurve fidelity and section/extension outcomes explicit.")]
                        internal bool gnr(Face supportFace,out Face replacementFace)
                        {
                                replacementFace=null;
                                // The mode flags are the same as in gnp, but only ruled, plane,
                                // ICylinder and linear-extrusion supports pass. Revolution, swept
                                // and conical supports are rejected here.
                                if (!allowClosedSmoothLoop || allowMixedOpenSmoothChain || !allowCurvedCommonSupport || supportFace==null || ReferenceEquals(supportFace,directClosedCommonSupport) || !((supportFace.Surface is RuledSurface) || (supportFace.Surface is PlaneSurface) || (supportFace.Surface is ICylinder) ||
                                                (supportFace.Surface is SurfaceOfLinearExtrusion)))
                                {
                                        return false;
                                }
                                Edge[] outline=supportFace.OutlineEdges;
                                if (outline==null || outline.Length<3)
                                        return false;
                                HashSet<Edge> selectedEdgesForFace=new HashSet<Edge>();
                                // The selection filter is the same as in gnp. A selected edge
                                // bound to this face but missing from its outline aborts the
                                // rebuild, and the selected count must leave at least one kept
                                // edge.
                                for (int index=0; index<selectedEdges.Length; index++)
                                        {
                                                Edge candidateEdge=selectedEdges[index];
                                                if (ReferenceEquals(candidateEdge.PrimaryFace,supportFace) || ReferenceEquals(candidateEdge.SecondaryFace,supportFace))
                                                {
                                                        if (Array.IndexOf(outline,candidateEdge)<0)
                                                                return false;
                                                        selectedEdgesForFace.Add(candidateEdge);
                                                }
                                        }
                                if (selectedEdgesForFace.Count<1 || selectedEdgesForFace.Count>=outline.Length)
                                        return false;
                                trace?.Invoke("legacy closed selected-chain support candidate surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" selected="+selectedEdgesForFace.Count+" outline="+outline.Length);
                                ICurve2D[] replacementCurves=new ICurve2D[outline.Length];
                                bool[] selectedOutline=new bool[outline.Length];
                                // exactTangentPoint marks the slots whose selected edge collapsed
                                // to a single point, and exactTangentPoints holds that point in
                                // UV. Such a slot keeps a null entry in replacementCurves, and the
                                // later loops step over null entries as if the slot were absent.
                                bool[] exactTangentPoint=new bool[outline.Length];
                                GeoPoint2D[] exactTangentPoints=new GeoPoint2D[outline.Length];
                                for (int outlineIndex=0; outlineIndex<outline.Length; outlineIndex++)
                                {
                                        Edge candidateEdge=outline[outlineIndex];
                                        ICurve2D candidateCurve=candidateEdge.Curve2D(supportFace)?.Clone();
                                        if (candidateCurve==null)
                                                return false;
                                        GeoPoint candidateStart=candidateEdge.StartVertex(supportFace).Position;
                                        GeoPoint candidateEnd=candidateEdge.EndVertex(supportFace).Position;
                                        GeoPoint candidatePcurveStart=supportFace.Surface.PointAt(candidateCurve.StartPoint);
                                        GeoPoint candidatePcurveEnd=supportFace.Surface.PointAt(candidateCurve.EndPoint);
                                        // The pcurve is oriented by the same summed 3D distance
                                        // rule as in gnp, so every slot runs from the edge's start
                                        // vertex to its end vertex on this face.
                                        if ((candidatePcurveStart|candidateEnd)+(candidatePcurveEnd|candidateStart)
                                                < (candidatePcurveStart|candidateStart)+(candidatePcurveEnd|candidateEnd))
                                                candidateCurve.Reverse();
                                        if (!selectedEdgesForFace.Contains(candidateEdge))
                                                replacementCurves[outlineIndex]=candidateCurve;
                                        else
                                        {
                                                Edge replacementRail=TangentRailOnSupport(candidateEdge,supportFace);
                                                ICurve2D replacementCurve=replacementRail?.Curve2D(supportFace)?.Clone();
                                                if (replacementCurve==null)
                                                {
                                                        if (replacementRail?.Curve3D==null)
                                                        {
                                                                // When no rail curve exists, a raw fillet may still
                                                                // give an exact tangent point via gnn. The slot is
                                                                // then left null and marked selected, and it is
                                                                // handled as a degenerate junction below.
                                                                if (rawFillets.TryGetValue(candidateEdge,out var rawFillet))
                                                                {
                                                                        if (rawFillet?.Item2!=null && gnn(candidateEdge,rawFillet.Item2,supportFace,out GeoPoint exactTangentPointValue))
                                                                        {
                                                                                exactTangentPoint[outlineIndex]=true;
                                                                                selectedOutline[outlineIndex]=true;
                                                                                // The point is stored in the surface's UV space, so
                                                                                // neighbouring pcurves can be located against it.
                                                                                exactTangentPoints[outlineIndex]=supportFace.Surface.PositionOf(exactTangentPointValue);
                                                                                trace?.Invoke("legacy closed selected-chain exact degenerate tangent point surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex+" source="+candidateEdge.GetHashCode()+" point="+exactTangentPointValue);
                                                                                // The continue skips storing a curve, so this slot
                                                                                // stays null while selectedOutline marks it as
                                                                                // replaced. The trimming pass therefore never treats
                                                                                // it as a kept curve.
                                                                                continue;
                                                                        }
                                                                }
                                                                // This is reached both when no raw fillet is
                                                                // recorded for the edge and when gnn does not return
                                                                // a point.
                                                                trace?.Invoke("legacy closed selected-chain tangent rail missing surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex+" source="+candidateEdge.GetHashCode());
                                                                return false;
                                                        }
                                                        replacementCurve=supportFace.Surface.GetProjectedCurve(replacementRail.Curve3D,0.0);
                                                }
                                                if (replacementCurve==null)
                                                {
                                                        trace?.Invoke("legacy closed selected-chain tangent pcurve missing surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex);
                                                        return false;
                                                }
                                                // Preserve the tangent curve's continuous interval when the
                                                // surface period/seam differs, rather than closing on the
                                                // sibling pcurve's representation.
                                                try
                                                {
                                                        SurfaceHelper.AdjustPeriodic(supportFace.Surface,candidateCurve.GetExtent(),replacementCurve);
                                                }
                                                catch
                                                {
                                                }
                                                GeoPoint replacementStart=supportFace.Surface.PointAt(replacementCurve.StartPoint);
                                                GeoPoint replacementEnd=supportFace.Surface.PointAt(replacementCurve.EndPoint);
                                                if ((replacementStart|candidateEnd)+(replacementEnd|candidateStart)
                                                        < (replacementStart|candidateStart)+(replacementEnd|candidateEnd))
                                                        replacementCurve.Reverse();
                                                replacementCurves[outlineIndex]=replacementCurve;
                                                selectedOutline[outlineIndex]=true;
                                        }
                                }
                                // Fillet realization can reduce the selected blend edges to exact
                                // surface points. Repair those degenerate junctions on the real
                                // surface and then use the ordinary trimming/extension paths below.
                                double exactTangentEndpointTolerance=Math.Max(localPrecision*4.0,Precision.eps*1000.0);
                                // Degenerate slots are handled before ordinary trimming, so that
                                // when the trimming pass runs, the neighbours of a tangent point
                                // already end or start exactly at it.
                                for (int outlineIndex=0; outlineIndex<replacementCurves.Length; outlineIndex++)
                                {
                                        if (!exactTangentPoint[outlineIndex])
                                                continue;
                                        int previousIndex=outlineIndex;
                                        // The search steps past null slots in both directions, so
                                        // the nearest real curves are found even when several
                                        // degenerate points are adjacent.
                                        do
                                                previousIndex=(previousIndex+replacementCurves.Length-1)%replacementCurves.Length;
                                        while (previousIndex!=outlineIndex && replacementCurves[previousIndex]==null);
                                        int nextIndex=outlineIndex;
                                        do
                                                nextIndex=(nextIndex+1)%replacementCurves.Length;
                                        while (nextIndex!=outlineIndex && replacementCurves[nextIndex]==null);
                                        // A degenerate point needs two distinct real neighbours.
                                        // With only one real curve in the loop, no junction can be
                                        // formed.
                                        if (previousIndex==outlineIndex || nextIndex==outlineIndex || previousIndex==nextIndex)
                                                return false;
                                        ICurve2D previousCurve=replacementCurves[previousIndex];
                                        ICurve2D nextCurve=replacementCurves[nextIndex];
                                        GeoPoint2D tangentPoint=exactTangentPoints[outlineIndex];
                                        // PositionOf locates the tangent point on each neighbour's
                                        // pcurve. Whether the point really lies on both curves is
                                        // decided by the 3D residuals below, not by the
                                        // parameters.
                                        double previousParameter=previousCurve.PositionOf(tangentPoint);
                                        double nextParameter=nextCurve.PositionOf(tangentPoint);
                                        if (!double.IsFinite(previousParameter) || !double.IsFinite(nextParameter))
                                                return false;
                                        GeoPoint degeneratePoint=supportFace.Surface.PointAt(tangentPoint);
                                        GeoPoint previousResidual=supportFace.Surface.PointAt(previousCurve.PointAt(previousParameter));
                                        GeoPoint nextResidual=supportFace.Surface.PointAt(nextCurve.PointAt(nextParameter));
                                        // Both neighbours must already pass through the tangent
                                        // point in 3D. Each is then cut at it: the previous curve
                                        // is kept up to the point, and the next curve from it
                                        // onward.
                                        if ((previousResidual|degeneratePoint) > exactTangentEndpointTolerance
                                                || (nextResidual|degeneratePoint) > exactTangentEndpointTolerance
                                                || !cnm(previousCurve,0.0,previousParameter,out ICurve2D trimmedPrevious)
                                                || !cnm(nextCurve,nextParameter,1.0,out ICurve2D trimmedNext))
                                        {
                                                trace?.Invoke("legacy closed selected-chain degenerate trim failed surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex
                                                        +" residual="+(previousResidual|degeneratePoint).ToString("G17")+"/"+(nextResidual|degeneratePoint).ToString("G17")
                                                        +" parameters="+previousParameter.ToString("G17")+"/"+nextParameter.ToString("G17"));
                                                return false;
                                        }
                                        GeoPoint trimmedPreviousEnd=supportFace.Surface.PointAt(trimmedPrevious.EndPoint);
                                        GeoPoint trimmedNextStart=supportFace.Surface.PointAt(trimmedNext.StartPoint);
                                        // After cnm, the cut ends are checked again in 3D, so that
                                        // a trim which drifts off the point cannot open a gap.
                                        if ((trimmedPreviousEnd|degeneratePoint) > exactTangentEndpointTolerance
                                                || (trimmedNextStart|degeneratePoint) > exactTangentEndpointTolerance
                                                || (trimmedPreviousEnd|trimmedNextStart) > exactTangentEndpointTolerance)
                                                return false;
                                        // The neighbours are overwritten in place. A later
                                        // degenerate slot that shares one of these neighbours then
                                        // works on the curve that has already been trimmed.
                                        replacementCurves[previousIndex]=trimmedPrevious;
                                        replacementCurves[nextIndex]=trimmedNext;
                                        trace?.Invoke("legacy closed selected-chain exact degenerate neighbours trimmed surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex+" neighbours="+previousIndex+"/"+nextIndex);
                                }
                                // Trim the retained outline at the junctions with a selected blend.
                                for (int outlineIndex=0; outlineIndex<replacementCurves.Length; outlineIndex++)
                                {
                                        // Null slots are skipped. The neighbour search steps over
                                        // them, so a kept curve next to a degenerate point sees
                                        // the real curve beyond that point as its neighbour. Since
                                        // that neighbour is not selected, no cut is made on that
                                        // side.
                                        if (replacementCurves[outlineIndex]!=null && !selectedOutline[outlineIndex])
                                        {
                                                int previousIndex=outlineIndex;
                                                do
                                                        previousIndex=(previousIndex+replacementCurves.Length-1)%replacementCurves.Length;
                                                while (previousIndex!=outlineIndex && replacementCurves[previousIndex]==null);
                                                int nextIndex=outlineIndex;
                                                do
                                                        nextIndex=(nextIndex+1)%replacementCurves.Length;
                                                while (nextIndex!=outlineIndex && replacementCurves[nextIndex]==null);
                                                // A kept curve with no other real curve in the loop
                                                // cannot be trimmed against neighbours.
                                                if (previousIndex==outlineIndex || nextIndex==outlineIndex)
                                                        return false;
                                                // The flags refer to the nearest real curves found
                                                // above, which are not always the adjacent slots. A
                                                // kept curve is cut only on a side where that real
                                                // neighbour is a rail.
                                                bool neighbourPrevious=selectedOutline[previousIndex];
                                                bool neighbourNext=selectedOutline[nextIndex];
                                                if (neighbourPrevious || neighbourNext)
                                                {
                                                        ICurve2D curve=replacementCurves[outlineIndex];
                                                        double start=0.0;
                                                        double end=1.0;
                                                        if (neighbourPrevious)
                                                                start=curve.PositionOf(replacementCurves[previousIndex].EndPoint);
                                                        if (neighbourNext)
                                                                end=curve.PositionOf(replacementCurves[nextIndex].StartPoint);
                                                        if (!double.IsFinite(start) || !double.IsFinite(end))
                                                                return false;
                                                        // A line whose extended parameter already meets the
                                                        // neighbouring curve keeps that parameter instead of
                                                        // being clamped to its own ends.
                                                        bool preserveLineEndpoint=false;
                                                        // preserveLineEndpoint controls whether start is
                                                        // clamped, and preserveLineStartpoint controls
                                                        // whether end is clamped. Both stay false for curves
                                                        // that are not Line2D.
                                                        bool preserveLineStartpoint=false;
                                                        double periodicEndpointTolerance=Math.Max(localPrecision*4.0,Precision.eps*1000.0);
                                                        // For a Line2D, an out-of-range parameter that
                                                        // already lands on the neighbour's endpoint in 3D is
                                                        // left unclamped, so the line is extended, not cut
                                                        // short. Other curve types are always clamped to
                                                        // [0,1].
                                                        if (curve is Line2D)
                                                        {
                                                                // For example, take a line from (0,0) to (1,0) whose
                                                                // previous rail ends at (-0.1,0), and suppose
                                                                // PositionOf gives -0.1. If the point at -0.1
                                                                // matches the rail end in 3D within the tolerance,
                                                                // start stays -0.1 and the trimmed line reaches back
                                                                // to the rail.
                                                                if (neighbourPrevious)
                                                                {
                                                                        GeoPoint previousPoint=supportFace.Surface.PointAt(replacementCurves[previousIndex].EndPoint);
                                                                        GeoPoint currentPoint=supportFace.Surface.PointAt(curve.PointAt(start));
                                                                        preserveLineEndpoint=(previousPoint|currentPoint)<=periodicEndpointTolerance;
                                                                }
                                                                if (neighbourNext)
                                                                {
                                                                        GeoPoint nextPoint=supportFace.Surface.PointAt(replacementCurves[nextIndex].StartPoint);
                                                                        GeoPoint currentPoint=supportFace.Surface.PointAt(curve.PointAt(end));
                                                                        preserveLineStartpoint=(nextPoint|currentPoint)<=periodicEndpointTolerance;
                                                                }
                                                        }
                                                        if (!preserveLineEndpoint)
                                                                start=Math.Max(0.0,Math.Min(1.0,start));
                                                        if (!preserveLineStartpoint)
                                                                end=Math.Max(0.0,Math.Min(1.0,end));
                                                        // A collapsed or inverted range means the two
                                                        // neighbouring rails meet at or past each other on
                                                        // this curve. The failure is traced together with
                                                        // the clamped range.
                                                        if (end-start<=1e-12)
                                                        {
                                                                trace?.Invoke("legacy closed selected-chain trim collapsed surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+outlineIndex+" range="+start.ToString("G17")+".."+end.ToString("G17"));
                                                                return false;
                                                        }
                                                        ICurve2D trimmed=curve.Trim(start,end);
                                                        if (trimmed==null)
                                                                return false;
                                                        replacementCurves[outlineIndex]=trimmed;
                                                }
                                        }
                                }
                                // Only the slot indices that still hold a curve are listed, in
                                // outline order. From here on, joints are formed between
                                // consecutive real curves, and degenerate slots are left out.
                                List<int> orderedOutline=new List<int>();
                                for (int outlineIndex=0; outlineIndex<replacementCurves.Length; outlineIndex++)
                                {
                                        if (replacementCurves[outlineIndex]!=null)
                                                orderedOutline.Add(outlineIndex);
                                }
                                // Degenerate slots drop out here. The remaining real curves must
                                // still form at least three sides.
                                if (orderedOutline.Count<3)
                                        return false;
                                // This joint tolerance uses the same formula as the
                                // degenerate-point tolerance. Joints within it are accepted
                                // without any repair.
                                double endpointContinuityTolerance=Math.Max(localPrecision*4.0,Precision.eps*1000.0);
                                for (int orderedIndex=0; orderedIndex<orderedOutline.Count; orderedIndex++)
                                {
                                        int current=orderedOutline[orderedIndex];
                                        int next=orderedOutline[(orderedIndex+1)%orderedOutline.Count];
                                        ICurve2D currentCurve=replacementCurves[current];
                                        ICurve2D nextCurve=replacementCurves[next];
                                        GeoPoint end=supportFace.Surface.PointAt(currentCurve.EndPoint);
                                        GeoPoint start=supportFace.Surface.PointAt(nextCurve.StartPoint);
                                        // ends is the 3D gap at this joint. It also sets the
                                        // pullback limit for the intersection repair below.
                                        double ends=end|start;
                                        // Selected curves may have been replaced by the
                                        // intersection repair of an earlier joint, so each joint
                                        // is read fresh from replacementCurves.
                                        if (ends>endpointContinuityTolerance)
                                        {
                                                // When the endpoints do not meet, try the intersections of
                                                // the two pcurves: evaluate every hit, keep the one with the
                                                // smallest endpoint movement and never apply a candidate
                                                // whose two sides remain separated.
                                                string intersectionDiagnostics="";
                                                bool repairedByIntersection=false;
                                                try
                                                {
                                                        // Each hit carries par1 on the current curve and
                                                        // par2 on the next curve. Both are evaluated on the
                                                        // surface, so the residual and the movement are
                                                        // measured in 3D.
                                                        GeoPoint2DWithParameter[] intersections=currentCurve.Intersect(nextCurve);
                                                        double bestIntersectionScore=double.MaxValue;
                                                        ICurve2D bestCurrent=null;
                                                        ICurve2D bestNext=null;
                                                        if (intersections!=null)
                                                        {
                                                                // Reject hits that would move the endpoints too
                                                                // far along the curves.
                                                                double maximumEndpointPullback=Math.Max(Math.Abs(radius)*4.0,ends*8.0);
                                                                for (int index=0; index<intersections.Length; index++)
                                                                {
                                                                        GeoPoint2DWithParameter hit=intersections[index];
                                                                        intersectionDiagnostics+=" hit="+hit.par1.ToString("G17")+"/"+hit.par2.ToString("G17");
                                                                        if (!double.IsFinite(hit.par1) || !double.IsFinite(hit.par2))
                                                                                continue;
                                                                        GeoPoint hitCurrent=supportFace.Surface.PointAt(currentCurve.PointAt(hit.par1));
                                                                        GeoPoint hitNext=supportFace.Surface.PointAt(nextCurve.PointAt(hit.par2));
                                                                        double hitResidual=hitCurrent|hitNext;
                                                                        // The movement score is the sum of the 3D distances
                                                                        // from the hit to the current curve's end and to the
                                                                        // next curve's start. The lowest score among the
                                                                        // accepted hits wins.
                                                                        double endpointPullback=(hitCurrent|end)+(hitNext|start);
                                                                        // A hit is taken only if both curves meet there in
                                                                        // 3D, it stays within the movement limit, and it
                                                                        // moves the endpoints less than the best hit so far.
                                                                        if (hitResidual>endpointContinuityTolerance || endpointPullback>maximumEndpointPullback || endpointPullback>=bestIntersectionScore)
                                                                                continue;
                                                                        // The current curve is kept from its start up to the
                                                                        // hit, and the next curve from the hit to its end.
                                                                        // This is the same cut pattern as at degenerate
                                                                        // points.
                                                                        if (cnm(currentCurve,0.0,hit.par1,out ICurve2D repairedCurrent)
                                                                                && cnm(nextCurve,hit.par2,1.0,out ICurve2D repairedNext))
                                                                        {
                                                                                GeoPoint repairedEnd=supportFace.Surface.PointAt(repairedCurrent.EndPoint);
                                                                                GeoPoint repairedStart=supportFace.Surface.PointAt(repairedNext.StartPoint);
                                                                                // A candidate is applied only if the trimmed curves
                                                                                // still meet within tolerance after cnm. Otherwise
                                                                                // the earlier best is kept.
                                                                                if ((repairedEnd|repairedStart)<=endpointContinuityTolerance)
                                                                                {
                                                                                        bestIntersectionScore=endpointPullback;
                                                                                        bestCurrent=repairedCurrent;
                                                                                        bestNext=repairedNext;
                                                                                }
                                                                        }
                                                                }
                                                        }
                                                        intersectionDiagnostics=" intersections="+(intersections!=null ? intersections.Length : 0)+intersectionDiagnostics;
                                                        if (bestCurrent!=null && bestNext!=null)
                                                        {
                                                                // Only the best hit is written back, after every hit
                                                                // has been scored. The following joint, which starts
                                                                // from next, then reads the shortened curve from
                                                                // replacementCurves.
                                                                replacementCurves[current]=bestCurrent;
                                                                replacementCurves[next]=bestNext;
                                                                repairedByIntersection=true;
                                                                trace?.Invoke("legacy closed selected-chain exact extension intersection surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+current+" gap="+ends.ToString("G17")+" score="+bestIntersectionScore.ToString("G17"));
                                                        }
                                                }
                                                catch (Exception ex)
                                                {
                                                        // An exception from Intersect or from the trims is
                                                        // caught and only noted in the diagnostics. The
                                                        // joint then fails through the gap trace below.
                                                        intersectionDiagnostics=" intersection-error="+ex.GetType().Name;
                                                }
                                                if (!repairedByIntersection)
                                                {
                                                trace?.Invoke("legacy closed selected-chain join gap surface="+supportFace.Surface.GetType().Name+" support="+supportFace.GetHashCode()+" outline="+current
                                                        +" gap="+ends.ToString("G17")+" current="+currentCurve.GetType().Name+" next="+nextCurve.GetType().Name
                                                        +" replaced="+selectedOutline[current]+"/"+selectedOutline[next]
                                                        +" uv="+currentCurve.EndPoint.ToString()+"->"+nextCurve.StartPoint.ToString()
                                                        +" xyz="+end.ToString()+"->"+start.ToString()
                                                        +intersectionDiagnostics);
                                                return false;
                                                }
                                        }
                                }
                                // The border is built from the real curves alone, in outline
                                // order, so a degenerate slot adds no zero-length segment.
                                ICurve2D[] orderedCurves=orderedOutline.Select(outlineIndex=>replacementCurves[outlineIndex]).ToArray();
                                Border replacementBorder=Border.FromOrientedList(orderedCurves,true);
                                if (replacementBorder==null)
                                        return false;
                                // The new face has only an outer border. The support face's holes
                                // are not carried over in this variant.
                                Face face=Face.MakeFace(supportFace.Surface.Clone(),new SimpleShape(replacementBorder));
                                if (face==null)
                                        return false;
                                face.CopyAttributes(supportFace);
                                face.OrientedOutward=supportFace.OrientedOutward;
                                if (!transactionFaces.TryGetValue(supportFace,out Face transactionFace) || transactionFace==null)
                                        return false;
                                int preserved=0;
                                for (int outlineIndex=0; outlineIndex<outline.Length; outlineIndex++)
                                {
                                        if (selectedOutline[outlineIndex])
                                                continue;
                                        Edge originalEdge=outline[outlineIndex];
                                        if (originalEdge?.Curve3D==null || !transactionEdges.TryGetValue(originalEdge,out Edge replacementEdge) || replacementEdge?.Curve3D==null)
                                                continue;
                                        // The linking follows the same vertex-position matching as
                                        // in gnp. On a tied score the earlier candidate is kept,
                                        // because equal scores are skipped.
                                        Edge bestEdge=null;
                                        bool bestForward=true;
                                        double bestScore=double.MaxValue;
                                        foreach (Edge candidateEdge in face.OutlineEdges)
                                        {
                                                if (candidateEdge?.Curve3D==null || candidateEdge.Vertex1==null || candidateEdge.Vertex2==null)
                                                        continue;
                                                double first=Math.Max(candidateEdge.Vertex1.Position|replacementEdge.Vertex1.Position,candidateEdge.Vertex2.Position|replacementEdge.Vertex2.Position);
                                                double second=Math.Max(candidateEdge.Vertex1.Position|replacementEdge.Vertex2.Position,candidateEdge.Vertex2.Position|replacementEdge.Vertex1.Position);
                                                double score=Math.Min(first,second);
                                                if (score>=bestScore)
                                                        continue;
                                                bestScore=score;
                                                bestEdge=candidateEdge;
                                                bestForward=first<=second;
                                        }
                                        // An unchanged edge that finds no new outline edge within
                                        // endpointTolerance is traced and left unlinked, and the
                                        // face is still returned.
                                        if (bestEdge==null || bestScore>endpointTolerance)
                                        {
                                                trace?.Invoke("legacy selected-chain unchanged boundary not preserved support="+supportFace.GetHashCode()+" best="+bestScore.ToString("G17"));
                                                continue;
                                        }
                                        ICurve2D replacementCurve=bestEdge.Curve2D(face)?.Clone();
                                        if (replacementCurve==null)
                                                continue;
                                        bool forward=bestEdge.Forward(face);
                                        if (!bestForward)
                                                forward=!forward;
                                        // The remap binds the transaction edge to the new face
                                        // with the matched pcurve. The forward flag is inverted
                                        // for a crosswise match, as in gnp.
                                        if (!replacementEdge.RemapFacePreservingCurve3D(transactionFace,face,replacementCurve,forward))
                                                return false;
                                        if (!face.IxviToReplaceBoundaryEdgeReference(bestEdge,replacementEdge))
                                                return false;
                                        preserved++;
                                }
                                // The preserved count in the trace shows how many unchanged edges
                                // were linked to the new face.
                                replacementFace=face;
                                trace?.Invoke("legacy closed selected-chain support replacement prepared surface="+supportFace.Surface.GetType().Name+" selected="+selectedEdgesForFace.Count+" edges="+face.OutlineEdges.Length+" preserved="+preserved);
                                return true;
                        }
                }
        }
}
