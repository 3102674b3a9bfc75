/*
 * Cuts a face boundary loop where a section edge meets it, and builds a replacement loop for a
 * virtual trim. TryApplyBoundaryPaveSplits splits the 3D boundary edges at the start and end
 * paves. It writes the chosen vertices and the open-edge pieces back into the paves object, and
 * the later pcurve pieces reuse those vertices, so that call has to come first.
 * TryBuildVirtualBoundaryTrim then cuts the loop into a UV graph at the pave points. It finds a
 * short path between the two pave nodes that runs through the open edge, drops that path, adds the
 * section edge, and gives the remaining edges to the 2D wire builder. The loop that contains the
 * section replaces either the face outline or one hole in a new trim record.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Splits each boundary edge touched by the start or end pave at the pave parameters. The
        /// vertex used for each pave is stored in paves.StartVertex and paves.EndVertex, and
        /// paves.OpenEdgePieces collects the pieces of openEdge that lie between the paves. Returns
        /// false with a reason on missing paves, a null edge or curve, an unresolved vertex, or an
        /// exception from Edge.Split. OpenEdgePieces becomes a new list once the paves pass the
        /// null check, so any earlier contents are dropped.
        /// </summary>
        private static bool TryApplyBoundaryPaveSplits(IxviToBoundarySplitPaves paves, Edge openEdge, double precision, out string reason)
        {
            reason = null;
            if (paves == null || paves.StartPave == null || paves.EndPave == null)
            {
                reason = "missing paves";
                return false;
            }
            paves.OpenEdgePieces = new List<Edge>();

            // Maps each pave to the vertex chosen for it, so the start and end vertices can be
            // looked up after all edges are processed.
            Dictionary<BRepSectionBoundaryPave, Vertex> splitVertices = new Dictionary<BRepSectionBoundaryPave, Vertex>();
            // Groups the paves by their boundary edge; when both paves lie on one edge, that edge
            // is split once at both parameters.
            Dictionary<Edge, List<BRepSectionBoundaryPave>> byEdge = new Dictionary<Edge, List<BRepSectionBoundaryPave>>();
            AddPaveForSplit(byEdge, paves.StartPave);
            AddPaveForSplit(byEdge, paves.EndPave);
            foreach (KeyValuePair<Edge, List<BRepSectionBoundaryPave>> item in byEdge)
            {
                Edge edge = item.Key;
                if (edge == null || edge.Curve3D == null)
                {
                    reason = "boundary edge is null";
                    return false;
                }
                // Holds only interior split vertices, keyed by edge parameter in ascending order,
                // which is the form Edge.Split receives.
                SortedList<double, Vertex> vertexByParameter = new SortedList<double, Vertex>();
                for (int i = 0; i < item.Value.Count; i++)
                {
                    BRepSectionBoundaryPave pave = item.Value[i];
                    Face paveFace = pave.Face;
                    // The parameter is clamped to [0, 1]. Values within 1e-7 of either end reuse
                    // the edge's existing start or end vertex for the pave's face instead of
                    // creating a split there.
                    double parameter = Math.Max(0.0, Math.Min(1.0, pave.BoundaryParameter));
                    Vertex splitVertex;
                    if (parameter <= 1e-7)
                    {
                        splitVertex = edge.StartVertex(paveFace);
                    }
                    else if (parameter >= 1.0 - 1e-7)
                    {
                        splitVertex = edge.EndVertex(paveFace);
                    }
                    else
                    {
                        // Two paves at the same interior parameter would collide as keys, so the
                        // later key is nudged in 1e-7 steps until it is free; keys 0.5 and 0.5
                        // become 0.5 and 0.5000001. The vertex is still placed at the unnudged
                        // parameter.
                        double key = parameter;
                        while (vertexByParameter.ContainsKey(key))
                            key += 1e-7;
                        GeoPoint positionOnEdge = edge.Curve3D.PointAt(parameter);
                        splitVertex = new Vertex(positionOnEdge);
                        // The new vertex also records the pave's UV point on the pave's face.
                        splitVertex.AddPositionOnFace(paveFace, pave.FacePoint);
                        vertexByParameter.Add(key, splitVertex);
                    }
                    // Only the two end cases can give null here, when the edge has no start or end
                    // vertex for that face.
                    if (splitVertex == null)
                    {
                        reason = "could not resolve split vertex";
                        return false;
                    }
                    splitVertices[pave] = splitVertex;
                }
                // An edge touched only at its ends is not split.
                if (vertexByParameter.Count > 0)
                {
                    try
                    {
                        double openFrom = double.NaN;
                        double openTo = double.NaN;
                        // Every pave grouped under an edge has that edge as its BoundaryEdge, so
                        // on the open edge all of its paves count here, including those clamped to
                        // an end. The smallest and largest of them bound the part of the open edge
                        // between the paves.
                        if (edge == openEdge)
                        {
                            List<double> openParameters = new List<double>();
                            for (int i = 0; i < item.Value.Count; i++)
                            {
                                BRepSectionBoundaryPave pave = item.Value[i];
                                if (pave != null && pave.BoundaryEdge == openEdge)
                                    openParameters.Add(Math.Max(0.0, Math.Min(1.0, pave.BoundaryParameter)));
                            }
                            if (openParameters.Count >= 2)
                            {
                                openParameters.Sort();
                                openFrom = openParameters[0];
                                openTo = openParameters[openParameters.Count - 1];
                            }
                            else if (openParameters.Count == 1)
                            {
                                openFrom = openParameters[0];
                                openTo = openParameters[0];
                            }
                        }

                        // The loop below pairs the split result with the intervals between
                        // consecutive keys, in order.
                        Edge[] splitEdges = edge.Split(vertexByParameter, precision);
                        if (edge == openEdge && splitEdges != null)
                        {
                            // Worked example: paves at 0.3 and 0.7 give parameters 0, 0.3, 0.7 and
                            // 1, and intervals with midpoints 0.15, 0.5 and 0.85. With openFrom
                            // 0.3 and openTo 0.7, only the middle piece is kept.
                            List<double> parameters = new List<double>();
                            parameters.Add(0.0);
                            for (int i = 0; i < vertexByParameter.Count; i++)
                                parameters.Add(vertexByParameter.Keys[i]);
                            parameters.Add(1.0);
                            int pieceIndex = 0;
                            for (int i = 0; i < parameters.Count - 1 && pieceIndex < splitEdges.Length; i++)
                            {
                                double a = parameters[i];
                                double b = parameters[i + 1];
                                // An interval of at most 1e-7, such as the one between nudged
                                // duplicate keys, takes no piece from the split result, so
                                // pieceIndex does not advance.
                                if (Math.Abs(b - a) <= 1e-7)
                                    continue;
                                Edge piece = splitEdges[pieceIndex++];
                                if (piece == null)
                                    continue;
                                bool belongsToOpenIntervalCandidate = true;
                                if (!double.IsNaN(openFrom) && !double.IsNaN(openTo) && Math.Abs(openTo - openFrom) > 1e-7)
                                {
                                    double mid = (a + b) * 0.5;
                                    // The midpoint must lie inside the open interval by more than
                                    // 1e-7 on both sides.
                                    belongsToOpenIntervalCandidate = mid > openFrom + 1e-7 && mid < openTo - 1e-7;
                                }
                                if (belongsToOpenIntervalCandidate && !paves.OpenEdgePieces.Contains(piece))
                                    paves.OpenEdgePieces.Add(piece);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        reason = "edge split exception=" + ex.GetType().Name + ": " + ex.Message;
                        return false;
                    }
                }
                else if (edge == openEdge && !paves.OpenEdgePieces.Contains(openEdge))
                {
                    paves.OpenEdgePieces.Add(openEdge);
                }
            }

            // If no piece qualified, the whole unsplit open edge stands for the open part.
            if (paves.OpenEdgePieces.Count == 0 && openEdge != null)
                paves.OpenEdgePieces.Add(openEdge);

            // A pave whose BoundaryEdge is null is never grouped, so it gets no vertex and the
            // method fails here. The out arguments write straight into the paves object's vertex
            // fields.
            if (!splitVertices.TryGetValue(paves.StartPave, out paves.StartVertex) ||
                !splitVertices.TryGetValue(paves.EndPave, out paves.EndVertex))
            {
                reason = "split vertices not found";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Adds a pave to the list for its boundary edge, creating the list on first use. A null
        /// map, a null pave, or a pave without a boundary edge is ignored, and adding the same pave
        /// twice keeps one entry.
        /// </summary>
        private static void AddPaveForSplit(Dictionary<Edge, List<BRepSectionBoundaryPave>> byEdge,
                                            BRepSectionBoundaryPave pave)
        {
            if (byEdge == null || pave?.BoundaryEdge == null)
                return;
            if (!byEdge.TryGetValue(pave.BoundaryEdge, out List<BRepSectionBoundaryPave> paves))
            {
                paves = new List<BRepSectionBoundaryPave>();
                byEdge[pave.BoundaryEdge] = paves;
            }
            if (!paves.Contains(pave))
                paves.Add(pave);
        }

        /// <summary>
        /// Builds a replacement for the loop of face that contains openEdge: the loop is cut at the
        /// paves, the stretch between the pave points that runs through openEdge is removed, and
        /// the section edge closes the gap. The wire builder then turns the remaining edges into
        /// loops. On success trim holds the face, which slot was replaced, the full new outline and
        /// hole arrays, and the chosen wire loop. On failure trim is null and reason names the
        /// stage that rejected the input.
        /// </summary>
        private static bool TryBuildVirtualBoundaryTrim(
            Face face,
            Edge openEdge,
            IxviToBoundarySplitPaves paves,
            Edge section,
            double tolerance,
            string context,
            out IxviToVirtualBoundaryTrim trim,
            out string reason)
        {
            trim = null;
            reason = null;
            if (face == null || openEdge == null || paves == null || section == null)
            {
                reason = "missing inputs";
                return false;
            }

            bool isOutline;
            int holeIndex;
            Edge[] sourceLoop;
            // isOutline and holeIndex tell which slot of the face the result replaces.
            if (!TryGetLoopContainingEdge(face, openEdge, out isOutline, out holeIndex, out sourceLoop))
            {
                reason = "open edge is not on a face boundary loop";
                return false;
            }

            // Runs on the source loop before its pcurves are read by the split graph.
            RepairFaceLoopPCurvesBeforeFinalize(face, sourceLoop, tolerance, context + " source", false);

            List<IxviToVirtualBoundaryPiece> pieces;
            List<GeoPoint2D> nodes;
            if (!TryBuildBoundarySplitGraph(face, sourceLoop, paves, tolerance, out pieces, out nodes, out reason))
                return false;

            HashSet<IxviToVirtualBoundaryPiece> removePath;
            // The path is searched between the UV points of the two paves, so those points must
            // fall within the node tolerance of nodes the split graph created.
            if (!TryFindBoundaryPathToRemove(pieces, nodes, paves.StartPave.FacePoint, paves.EndPave.FacePoint,
                                             openEdge, tolerance, out removePath, out reason))
            {
                return false;
            }

            // Every graph piece not on the removal path is kept; that includes unsplit source
            // edges and new pieces cut from them.
            List<Edge> candidateEdges = new List<Edge>();
            for (int i = 0; i < pieces.Count; i++)
            {
                IxviToVirtualBoundaryPiece piece = pieces[i];
                if (piece?.Edge != null && !removePath.Contains(piece))
                    candidateEdges.Add(piece.Edge);
            }
            // The section is added once, even if a kept piece is already the same edge object.
            if (!candidateEdges.Contains(section))
                candidateEdges.Add(section);
            // At least two edges are needed for any closed loop the wire builder could return.
            if (candidateEdges.Count < 2)
            {
                reason = "candidate edge set is too small";
                return false;
            }

            List<BRepWire2DLoop> loops;
            BRepFaceLoopValidationReport report;
            // The variant with local splits is tried only when the plain build fails, and the
            // report from the last attempt goes into the reason.
            if (!BRepWireBuilder2D.TryBuildFaceLoops(face, candidateEdges, tolerance, out loops, out report) &&
                !BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplits(face, candidateEdges, tolerance, out loops, out report))
            {
                reason = "wire builder rejected virtual trim: " + report.ToString();
                return false;
            }

            // Several loops may come back; the one holding the section is taken, since the section
            // is the new part of the boundary.
            BRepWire2DLoop selected = SelectWireLoopContainingSection(loops, section, tolerance);
            if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
            {
                reason = "wire builder produced no usable loop containing section";
                return false;
            }

            TraceVirtualBoundarySelectedLoop(face, selected, pieces, section, context);

            // Only the replaced slot changes. The outline comes from the face, the holes from
            // CloneHoleEdges, and a clone of the selected loop's edge array goes into the matching
            // slot.
            Edge[] newOutline = face.OutlineEdges;
            Edge[][] newHoles = CloneHoleEdges(face);
            Edge[] newEdges = selected.Edges.Clone() as Edge[];
            if (isOutline)
                newOutline = newEdges;
            else
            {
                // A holeIndex out of range for the hole array fails without producing a trim.
                if (holeIndex < 0 || holeIndex >= newHoles.Length)
                {
                    reason = "invalid hole index";
                    return false;
                }
                newHoles[holeIndex] = newEdges;
            }

            trim = new IxviToVirtualBoundaryTrim
            {
                Face = face,
                IsOutline = isOutline,
                HoleIndex = holeIndex,
                Outline = newOutline,
                Holes = newHoles,
                WireLoop = selected
            };
            TraceThick(context + " virtual boundary trim candidate edges=" + newEdges.Length);
            return true;
        }

        /// <summary>
        /// Writes one trace line per edge of the selected loop. Each line says whether the edge is
        /// the section, an unsplit source edge (piece Parent equals the edge), a split piece with
        /// its parent curve type and graph nodes, or unknown. Exceptions while reading an edge's
        /// pcurve or direction are caught and traced instead of escaping.
        /// </summary>
        private static void TraceVirtualBoundarySelectedLoop(Face face,
                                                             BRepWire2DLoop selected,
                                                             List<IxviToVirtualBoundaryPiece> pieces,
                                                             Edge section,
                                                             string context)
        {
            if (selected?.Edges == null)
                return;
            for (int i = 0; i < selected.Edges.Length; i++)
            {
                Edge edge = selected.Edges[i];
                string origin = "unknown";
                if (edge == section)
                {
                    origin = "section";
                }
                else if (pieces != null)
                {
                    for (int j = 0; j < pieces.Count; j++)
                    {
                        IxviToVirtualBoundaryPiece piece = pieces[j];
                        if (piece?.Edge != edge)
                            continue;
                        origin = piece.Parent == edge ? "source" : "split";
                        origin += " parent=" + (piece.Parent?.Curve3D?.GetType().Name ?? "null") +
                                  " startNode=" + piece.StartNode +
                                  " endNode=" + piece.EndNode;
                        break;
                    }
                }

                try
                {
                    ICurve2D c2d = edge?.Curve2D(face);
                    TraceThick(context + " selectedLoop edge[" + i + "] origin=" + origin +
                               " curve=" + (edge?.Curve3D?.GetType().Name ?? "null") +
                               " pcurve=" + (c2d?.GetType().Name ?? "null") +
                               " reversed=" + (selected.Reversed != null && i < selected.Reversed.Length ? selected.Reversed[i].ToString() : "?") +
                               " forward=" + (edge == null ? "?" : edge.Forward(face).ToString()));
                }
                catch (Exception ex)
                {
                    TraceThick(context + " selectedLoop edge[" + i + "] origin=" + origin +
                               " exception=" + ex.GetType().Name + ": " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Cuts every edge of sourceLoop at the pave points that fall on it and returns the pieces
        /// as an undirected graph over UV nodes. nodes lists distinct UV points, and each piece
        /// stores the indices of its two end nodes. Fails if any edge lacks a pcurve, a piece
        /// cannot be built, or no piece survives.
        /// </summary>
        private static bool TryBuildBoundarySplitGraph(Face face,
                                                       Edge[] sourceLoop,
                                                       IxviToBoundarySplitPaves paves,
                                                       double tolerance,
                                                       out List<IxviToVirtualBoundaryPiece> pieces,
                                                       out List<GeoPoint2D> nodes,
                                                       out string reason)
        {
            pieces = new List<IxviToVirtualBoundaryPiece>();
            nodes = new List<GeoPoint2D>();
            reason = null;
            if (face == null || sourceLoop == null || paves == null)
            {
                reason = "missing split graph inputs";
                return false;
            }

            Dictionary<Edge, List<BRepSectionBoundaryPave>> byEdge = new Dictionary<Edge, List<BRepSectionBoundaryPave>>();
            AddPaveForSplit(byEdge, paves.StartPave);
            AddPaveForSplit(byEdge, paves.EndPave);
            // The node tolerance is a small fraction of the model tolerance; see
            // VirtualBoundaryNodeTolerance.
            double nodeTolerance = VirtualBoundaryNodeTolerance(tolerance);

            for (int edgeIndex = 0; edgeIndex < sourceLoop.Length; edgeIndex++)
            {
                Edge source = sourceLoop[edgeIndex];
                if (source == null)
                    continue;
                ICurve2D source2D;
                try
                {
                    // An exception from Curve2D is treated the same as a missing pcurve.
                    source2D = source.Curve2D(face);
                }
                catch
                {
                    source2D = null;
                }
                if (source2D == null)
                {
                    reason = "boundary edge has no pcurve";
                    return false;
                }

                // Cut parameters start with the pcurve's two ends.
                List<double> ts = new List<double>();
                ts.Add(0.0);
                ts.Add(1.0);
                if (byEdge.TryGetValue(source, out List<BRepSectionBoundaryPave> localPaves))
                {
                    for (int i = 0; i < localPaves.Count; i++)
                    {
                        // Both the pave's stored boundary parameter and the pcurve position of its
                        // face point are offered as cuts. When both are kept, the edge gets an
                        // extra short piece between them. A failure of PositionOf leaves only the
                        // stored parameter.
                        AddDistinctParameter(ts, localPaves[i].BoundaryParameter, 1e-7);
                        try
                        {
                            AddDistinctParameter(ts, source2D.PositionOf(localPaves[i].FacePoint), 1e-7);
                        }
                        catch
                        {
                        }
                    }
                }
                ts.Sort();

                // No cut was added beyond the ends, so the edge itself becomes the piece, with
                // Parent equal to Edge and the pcurve's own end points as UV ends.
                if (ts.Count == 2)
                {
                    IxviToVirtualBoundaryPiece piece = new IxviToVirtualBoundaryPiece
                    {
                        Edge = source,
                        Parent = source,
                        StartUv = source2D.StartPoint,
                        EndUv = source2D.EndPoint
                    };
                    piece.StartNode = FindOrAddVirtualNode(nodes, piece.StartUv, nodeTolerance);
                    piece.EndNode = FindOrAddVirtualNode(nodes, piece.EndUv, nodeTolerance);
                    // A piece whose ends fall on one node, such as a closed edge or one shorter in
                    // UV than the node tolerance, gives no usable graph link and is dropped.
                    if (piece.StartNode != piece.EndNode)
                        pieces.Add(piece);
                    continue;
                }

                for (int i = 0; i < ts.Count - 1; i++)
                {
                    double from = ts[i];
                    double to = ts[i + 1];
                    // Intervals of at most 1e-7 are skipped, the same threshold used when adding
                    // cut parameters.
                    if (to - from <= 1e-7)
                        continue;
                    Edge piece;
                    GeoPoint2D startUv;
                    GeoPoint2D endUv;
                    if (!TryCreateVirtualEdgePieceFromPcurve(face, source, source2D, from, to, paves, tolerance,
                                                             out piece, out startUv, out endUv, out reason))
                    {
                        return false;
                    }
                    // A null piece with success means its ends meet at one surface point, so
                    // nothing is added for that interval.
                    if (piece == null)
                        continue;
                    IxviToVirtualBoundaryPiece record = new IxviToVirtualBoundaryPiece
                    {
                        Edge = piece,
                        Parent = source,
                        StartUv = startUv,
                        EndUv = endUv
                    };
                    record.StartNode = FindOrAddVirtualNode(nodes, startUv, nodeTolerance);
                    record.EndNode = FindOrAddVirtualNode(nodes, endUv, nodeTolerance);
                    if (record.StartNode != record.EndNode)
                        pieces.Add(record);
                }
            }

            // The reason lists the loop size and, for each pave, the edge curve type and the
            // parameter in round-trip format, to show why nothing survived.
            if (pieces.Count == 0)
            {
                reason = "split graph has no pieces" +
                         " loopEdges=" + sourceLoop.Length +
                         " startEdge=" + (paves.StartPave?.BoundaryEdge?.Curve3D?.GetType().Name ?? "null") +
                         " startParameter=" + (paves.StartPave == null ? "null" : paves.StartPave.BoundaryParameter.ToString("R")) +
                         " endEdge=" + (paves.EndPave?.BoundaryEdge?.Curve3D?.GetType().Name ?? "null") +
                         " endParameter=" + (paves.EndPave == null ? "null" : paves.EndPave.BoundaryParameter.ToString("R"));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the index of the first node within tolerance of point, or appends point and
        /// returns its new index; a null list gives -1. Matching is first-fit by a linear scan, so
        /// a point near two nodes joins the earlier one.
        /// </summary>
        private static int FindOrAddVirtualNode(List<GeoPoint2D> nodes, GeoPoint2D point, double tolerance)
        {
            if (nodes == null)
                return -1;
            for (int i = 0; i < nodes.Count; i++)
            {
                if ((nodes[i] | point) <= tolerance)
                    return i;
            }
            nodes.Add(point);
            return nodes.Count - 1;
        }

        /// <summary>
        /// Builds one edge piece for the pcurve interval [from, to] of source. Its ends snap to
        /// pave UV points where they match, and the trimmed pcurve gets a 3D curve from
        /// TryCreateFacePcurveCurve3D. End vertices are shared with the paves or the source edge
        /// where possible. Returns true with a null piece when both ends map to the same surface
        /// point, and false with a reason on any failure or exception.
        /// </summary>
        private static bool TryCreateVirtualEdgePieceFromPcurve(
            Face face,
            Edge source,
            ICurve2D source2D,
            double from,
            double to,
            IxviToBoundarySplitPaves paves,
            double tolerance,
            out Edge piece,
            out GeoPoint2D startUv,
            out GeoPoint2D endUv,
            out string reason)
        {
            piece = null;
            startUv = GeoPoint2D.Origin;
            endUv = GeoPoint2D.Origin;
            reason = null;
            if (face == null || source?.Curve3D == null || source2D == null)
            {
                reason = "missing source edge";
                return false;
            }

            try
            {
                startUv = VirtualSplitUvFromPave(source, from, source2D.PointAt(from), paves);
                endUv = VirtualSplitUvFromPave(source, to, source2D.PointAt(to), paves);
                GeoPoint startPointSurface = face.Surface.PointAt(startUv);
                GeoPoint endPointSurface = face.Surface.PointAt(endUv);
                // Example: with tolerance 1e-3, the ends count as one point when they lie within
                // 1e-4 in 3D, or within Precision.eps if that is larger.
                if ((startPointSurface | endPointSurface) <= Math.Max(tolerance * 0.1, Precision.eps))
                    return true;

                ICurve2D pieceCurve2D;
                // The trim uses the pcurve parameters, while the UV ends computed above may have
                // been snapped to pave points.
                pieceCurve2D = source2D.Trim(from, to);
                if (pieceCurve2D == null)
                {
                    reason = "could not trim pcurve";
                    return false;
                }
                ICurve pieceCurve3D;
                if (!TryCreateFacePcurveCurve3D(face, pieceCurve2D, startUv, endUv, tolerance, out pieceCurve3D, out reason))
                {
                    reason = "pcurve " + reason;
                    return false;
                }

                Vertex v1 = VirtualSplitVertexFromPcurve(face, source, from, startUv, startPointSurface, paves, true, tolerance);
                Vertex v2 = VirtualSplitVertexFromPcurve(face, source, to, endUv, endPointSurface, paves, false, tolerance);
                if (v1 == null || v2 == null)
                {
                    reason = "could not resolve pcurve split vertices";
                    return false;
                }

                // The piece is built on this face with the trimmed pcurve in forward orientation;
                // then its vertices get their UV positions on the face.
                piece = new Edge(null, pieceCurve3D, face, pieceCurve2D, true);
                piece.SetVertices(v1, v2);
                v1.AddPositionOnFace(face, startUv);
                v2.AddPositionOnFace(face, endUv);
                return true;
            }
            catch (Exception ex)
            {
                reason = "virtual pcurve piece exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Checks a piece's pcurve against its 3D curve with the core test. If that fails, it tries
        /// two rebuilt pcurves in turn: a ProjectedCurve over the extent of the face area, then the
        /// surface's own projection. curve2D is replaced only when a rebuilt candidate passes, and
        /// the reasons from failed attempts are joined with semicolons.
        /// </summary>
        private static bool TryNormalizeVirtualPiecePcurve(
            Face face,
            ICurve curve3D,
            ref ICurve2D curve2D,
            GeoPoint2D startUv,
            GeoPoint2D endUv,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (face?.Surface == null || curve3D == null || curve2D == null)
            {
                reason = "missing curve or face";
                return false;
            }

            // The core test reverses and re-ends the curve it is given, so this first attempt acts
            // on the caller's pcurve even when it fails.
            if (TryNormalizeVirtualPiecePcurveCore(face, curve3D, curve2D, startUv, endUv, tolerance, out reason))
                return true;

            // If the piece still fails, rebuild its pcurve by projecting the 3d curve onto the surface.
            try
            {
                ICurve2D projected = new ProjectedCurve(curve3D, face.Surface, true, face.Area.GetExtent(), PcurveVertexSyncTolerance(tolerance));
                string projectedReason = null;
                if (projected != null &&
                    TryNormalizeVirtualPiecePcurveCore(face, curve3D, projected, startUv, endUv, tolerance, out projectedReason))
                {
                    curve2D = projected;
                    TraceThick("virtual pcurve rebuilt from 3d projection");
                    reason = null;
                    return true;
                }
                if (!string.IsNullOrEmpty(projectedReason))
                    reason = reason + "; projected " + projectedReason;
            }
            catch (Exception ex)
            {
                reason = reason + "; projection exception=" + ex.GetType().Name + ": " + ex.Message;
            }

            try
            {
                ICurve2D surfaceProjected = face.Surface.GetProjectedCurve(curve3D, PcurveVertexSyncTolerance(tolerance));
                string surfaceReason = null;
                if (surfaceProjected != null &&
                    TryNormalizeVirtualPiecePcurveCore(face, curve3D, surfaceProjected, startUv, endUv, tolerance, out surfaceReason))
                {
                    curve2D = surfaceProjected;
                    TraceThick("virtual pcurve rebuilt from surface projection");
                    reason = null;
                    return true;
                }
                if (!string.IsNullOrEmpty(surfaceReason))
                    reason = reason + "; surface projected " + surfaceReason;
            }
            catch (Exception ex)
            {
                reason = reason + "; surface projection exception=" + ex.GetType().Name + ": " + ex.Message;
            }

            return false;
        }

        /// <summary>
        /// Orients curve2D to match startUv and endUv, shifts it into the periodic range of the
        /// face, and pins its ends to those UV points. It then compares surface points of the
        /// pcurve with the 3D curve at parameters 0, 0.5 and 1.
        /// </summary>
        private static bool TryNormalizeVirtualPiecePcurveCore(
            Face face,
            ICurve curve3D,
            ICurve2D curve2D,
            GeoPoint2D startUv,
            GeoPoint2D endUv,
            double tolerance,
            out string reason)
        {
            reason = null;
            double endpointAdjust = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
            double directGap = (curve2D.StartPoint | startUv) + (curve2D.EndPoint | endUv);
            double reversedGap = (curve2D.StartPoint | endUv) + (curve2D.EndPoint | startUv);
            // Example: with startUv (0,0), endUv (1,0) and a pcurve from (1,0) to (0,0), directGap
            // is 2 and reversedGap is 0, so the pcurve is reversed.
            if (reversedGap < directGap)
            {
                curve2D.Reverse();
                directGap = reversedGap;
            }
            // endpointAdjust only decides whether the remaining gap is traced; the ends are moved
            // in either case.
            if (directGap > endpointAdjust)
                TraceThick("virtual pcurve endpoint adjusted uv gap=" + directGap.ToString("R") +
                           " tolerance=" + endpointAdjust.ToString("R"));
            try
            {
                // A failure of the periodic adjustment is ignored, and the check goes on with the
                // unshifted curve.
                SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), curve2D);
            }
            catch
            {
            }

            // The ends are set after the periodic shift so the pcurve ends exactly on the given UV
            // points.
            curve2D.StartPoint = startUv;
            curve2D.EndPoint = endUv;

            double checkTolerance = PcurveSurfaceConsistencyTolerance(tolerance);
            double worst = 0.0;
            // Both curves are sampled at equal parameters, so the test passes only if they run the
            // same way and agree at the midpoint. The first sample beyond checkTolerance fails the
            // check.
            double[] ts = new[] { 0.0, 0.5, 1.0 };
            for (int i = 0; i < ts.Length; i++)
            {
                try
                {
                    GeoPoint surfacePoint = face.Surface.PointAt(curve2D.PointAt(ts[i]));
                    GeoPoint curvePoint = curve3D.PointAt(ts[i]);
                    double gap = surfacePoint | curvePoint;
                    if (gap > worst)
                        worst = gap;
                    if (gap > checkTolerance)
                    {
                        reason = "surface/3d gap=" + worst.ToString("R") + " tolerance=" + checkTolerance.ToString("R");
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    reason = "surface check exception=" + ex.GetType().Name + ": " + ex.Message;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Picks the vertex for one end of a pcurve piece from, in order, the pave vertices, the
        /// source edge's end vertices, or a new vertex at point that carries uv on this face.
        /// Requires both paves to be set, and the pave vertices are null until
        /// TryApplyBoundaryPaveSplits fills them.
        /// </summary>
        private static Vertex VirtualSplitVertexFromPcurve(
            Face face,
            Edge source,
            double parameter,
            GeoPoint2D uv,
            GeoPoint point,
            IxviToBoundarySplitPaves paves,
            bool preferStart,
            double tolerance)
        {
            parameter = Clamp01(parameter);
            // A parameter or UV point that matches a pave on this edge returns the vertex already
            // created for that pave. This keeps both sides of the cut on one vertex.
            if ((Math.Abs(parameter - Clamp01(paves.StartPave.BoundaryParameter)) <= 1e-7 || (uv | paves.StartPave.FacePoint) <= 1e-4) && paves.StartPave.BoundaryEdge == source)
                return paves.StartVertex;
            if ((Math.Abs(parameter - Clamp01(paves.EndPave.BoundaryParameter)) <= 1e-7 || (uv | paves.EndPave.FacePoint) <= 1e-4) && paves.EndPave.BoundaryEdge == source)
                return paves.EndVertex;
            // Ends of the source pcurve map to the source edge's start or end vertex for this
            // face, if that vertex lies close enough to point.
            if (parameter <= 1e-7)
                return VirtualEndpointVertexFromPcurve(face, source.StartVertex(face), uv, point, tolerance);
            if (parameter >= 1.0 - 1e-7)
                return VirtualEndpointVertexFromPcurve(face, source.EndVertex(face), uv, point, tolerance);

            // An interior point gets a new vertex; a failure to record its UV on the face is
            // ignored.
            Vertex v2 = new Vertex(point);
            try
            {
                v2.AddPositionOnFace(face, uv);
            }
            catch
            {
            }
            return v2;

        }

        /// <summary>
        /// Reuses sourceVertex, adding uv as its position on face, when it lies within
        /// max(10·|tolerance|, 1000·Precision.eps) of point; for tolerance 1e-3 that limit is 0.01
        /// unless the eps term is larger. Otherwise a new vertex is made at point. Errors from
        /// AddPositionOnFace are swallowed in both cases.
        /// </summary>
        private static Vertex VirtualEndpointVertexFromPcurve(Face face, Vertex sourceVertex, GeoPoint2D uv, GeoPoint point, double tolerance)
        {
            double maxVertexDistance = Math.Max(Math.Abs(tolerance) * 10.0, Precision.eps * 1000.0);
            if (sourceVertex != null && (sourceVertex.Position | point) <= maxVertexDistance)
            {
                try
                {
                    sourceVertex.AddPositionOnFace(face, uv);
                }
                catch
                {
                }
                return sourceVertex;
            }
            Vertex v = new Vertex(point);
            try
            {
                v.AddPositionOnFace(face, uv);
            }
            catch
            {
            }
            return v;
        }

        /// <summary>
        /// Replaces a pcurve split point with a pave's stored face point when the pave lies on
        /// source and either the clamped parameters agree within 1e-7 or fallback lies within 1e-4
        /// of the face point. The start pave is tested first. This makes piece ends land exactly on
        /// the UV points the path search later looks up. Null paves are tolerated and give back
        /// fallback.
        /// </summary>
        private static GeoPoint2D VirtualSplitUvFromPave(Edge source, double parameter, GeoPoint2D fallback, IxviToBoundarySplitPaves paves)
        {
            parameter = Clamp01(parameter);
            if (paves?.StartPave != null && paves.StartPave.BoundaryEdge == source &&
                (Math.Abs(parameter - Clamp01(paves.StartPave.BoundaryParameter)) <= 1e-7 ||
                 (fallback | paves.StartPave.FacePoint) <= 1e-4))
            {
                return paves.StartPave.FacePoint;
            }
            if (paves?.EndPave != null && paves.EndPave.BoundaryEdge == source &&
                (Math.Abs(parameter - Clamp01(paves.EndPave.BoundaryParameter)) <= 1e-7 ||
                 (fallback | paves.EndPave.FacePoint) <= 1e-4))
            {
                return paves.EndPave.FacePoint;
            }
            return fallback;
        }

        /// <summary>
        /// Finds the stretch of the split graph to drop. The pave UV points are resolved to
        /// existing nodes, and up to four simple paths between them are collected. Among the paths
        /// containing a piece of openEdge, the one with the fewest pieces wins, and on a tie the
        /// first found. Fails if either endpoint has no node or both share one, if no path exists
        /// or none touches openEdge, or if the chosen path would take every piece.
        /// </summary>
        private static bool TryFindBoundaryPathToRemove(List<IxviToVirtualBoundaryPiece> pieces,
                                                        List<GeoPoint2D> nodes,
                                                        GeoPoint2D startUv,
                                                        GeoPoint2D endUv,
                                                        Edge openEdge,
                                                        double tolerance,
                                                        out HashSet<IxviToVirtualBoundaryPiece> removePath,
                                                        out string reason)
        {
            removePath = null;
            reason = null;
            if (pieces == null || nodes == null || openEdge == null)
            {
                reason = "missing path inputs";
                return false;
            }

            double nodeTolerance = VirtualBoundaryNodeTolerance(tolerance);
            int startNode = FindExistingVirtualNode(nodes, startUv, nodeTolerance);
            int endNode = FindExistingVirtualNode(nodes, endUv, nodeTolerance);
            // The reason reports the closest node distances, so a near miss against the node
            // tolerance can be seen.
            if (startNode < 0 || endNode < 0 || startNode == endNode)
            {
                reason = "could not resolve distinct section endpoint nodes" +
                         " startNode=" + startNode +
                         " endNode=" + endNode +
                         " nodes=" + nodes.Count +
                         " startClosest=" + ClosestVirtualNodeDistance(nodes, startUv).ToString("R") +
                         " endClosest=" + ClosestVirtualNodeDistance(nodes, endUv).ToString("R") +
                         " tolerance=" + nodeTolerance.ToString("R");
                return false;
            }

            // adjacency[n] lists the indices of the pieces touching node n. Pieces are undirected
            // and so are listed at both ends; node indices outside the node list are skipped.
            List<int>[] adjacency = new List<int>[nodes.Count];
            for (int i = 0; i < adjacency.Length; i++)
                adjacency[i] = new List<int>();
            for (int i = 0; i < pieces.Count; i++)
            {
                if (pieces[i].StartNode >= 0 && pieces[i].StartNode < adjacency.Length)
                    adjacency[pieces[i].StartNode].Add(i);
                if (pieces[i].EndNode >= 0 && pieces[i].EndNode < adjacency.Length)
                    adjacency[pieces[i].EndNode].Add(i);
            }

            List<List<int>> paths = new List<List<int>>();
            FindVirtualBoundaryPaths(startNode, endNode, pieces, adjacency, new bool[pieces.Count],
                                     new List<int>(), paths, Math.Max(4, pieces.Count + 1));
            if (paths.Count == 0)
            {
                reason = "no boundary path between section endpoints";
                return false;
            }

            // Example: four pieces in a ring with the paves on opposite nodes give two paths of
            // two pieces each, and the one containing an openEdge piece is removed.
            List<int> selectedPath = null;
            for (int i = 0; i < paths.Count; i++)
            {
                bool touchesOpenEdge = false;
                for (int j = 0; j < paths[i].Count; j++)
                {
                    // A piece counts as touching the open edge when its Parent is openEdge, which
                    // holds both for split pieces of it and for the unsplit edge itself.
                    if (pieces[paths[i][j]].Parent == openEdge)
                    {
                        touchesOpenEdge = true;
                        break;
                    }
                }
                if (!touchesOpenEdge)
                    continue;
                if (selectedPath == null || paths[i].Count < selectedPath.Count)
                    selectedPath = paths[i];
            }
            if (selectedPath == null)
            {
                reason = "no section endpoint path contains the open edge";
                return false;
            }

            removePath = new HashSet<IxviToVirtualBoundaryPiece>();
            for (int i = 0; i < selectedPath.Count; i++)
                removePath.Add(pieces[selectedPath[i]]);
            // Removing every piece would leave nothing but the section, so such a path is
            // rejected.
            if (removePath.Count >= pieces.Count)
            {
                reason = "selected removal path consumes the full boundary";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the smallest distance from point to any node, or double.MaxValue for a null or
        /// empty list; here it feeds failure messages.
        /// </summary>
        private static double ClosestVirtualNodeDistance(List<GeoPoint2D> nodes, GeoPoint2D point)
        {
            if (nodes == null || nodes.Count == 0)
                return double.MaxValue;
            double best = double.MaxValue;
            for (int i = 0; i < nodes.Count; i++)
            {
                double d = nodes[i] | point;
                if (d < best)
                    best = d;
            }
            return best;
        }

        /// <summary>
        /// Derives the UV node-merge distance as 1% of |modelTolerance|, clamped to [1e-6, 1e-4].
        /// Examples: 1e-3 gives 1e-5, 1 gives 1e-4, and 1e-5 or 0 gives 1e-6.
        /// </summary>
        private static double VirtualBoundaryNodeTolerance(double modelTolerance)
        {
            double tolerance = Math.Abs(modelTolerance) * 0.01;
            if (tolerance < 1e-6)
                tolerance = 1e-6;
            if (tolerance > 1e-4)
                tolerance = 1e-4;
            return Math.Max(tolerance, 1e-8);
        }

        /// <summary>
        /// Same first-fit lookup as FindOrAddVirtualNode but never adds a node, returning -1 when
        /// none is within tolerance or the list is null. A pave point that misses the graph is
        /// therefore reported instead of becoming a new isolated node.
        /// </summary>
        private static int FindExistingVirtualNode(List<GeoPoint2D> nodes, GeoPoint2D point, double tolerance)
        {
            if (nodes == null)
                return -1;
            for (int i = 0; i < nodes.Count; i++)
            {
                if ((nodes[i] | point) <= tolerance)
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Depth-first search from currentNode to endNode that stores each path found as a list of
        /// piece indices. usedPieces keeps a piece from appearing twice in one path, while nodes
        /// may repeat. Each step marks and then unmarks its piece, and pushes and then pops
        /// currentPath, so both are restored on return. The search ends once four paths are stored
        /// or the path grows past maxDepth.
        /// </summary>
        private static void FindVirtualBoundaryPaths(int currentNode,
                                                     int endNode,
                                                     List<IxviToVirtualBoundaryPiece> pieces,
                                                     List<int>[] adjacency,
                                                     bool[] usedPieces,
                                                     List<int> currentPath,
                                                     List<List<int>> paths,
                                                     int maxDepth)
        {
            if (paths.Count >= 4 || currentPath.Count > maxDepth)
                return;
            if (currentNode == endNode)
            {
                // A copy is stored because currentPath keeps changing during backtracking.
                paths.Add(new List<int>(currentPath));
                return;
            }
            if (currentNode < 0 || currentNode >= adjacency.Length)
                return;
            for (int i = 0; i < adjacency[currentNode].Count; i++)
            {
                int pieceIndex = adjacency[currentNode][i];
                if (pieceIndex < 0 || pieceIndex >= pieces.Count || usedPieces[pieceIndex])
                    continue;
                IxviToVirtualBoundaryPiece piece = pieces[pieceIndex];
                // The far end of an undirected piece is whichever node is not the current one;
                // pieces with both ends on the current node are skipped.
                int nextNode = piece.StartNode == currentNode ? piece.EndNode : piece.StartNode;
                if (nextNode < 0 || nextNode == currentNode)
                    continue;
                usedPieces[pieceIndex] = true;
                currentPath.Add(pieceIndex);
                FindVirtualBoundaryPaths(nextNode, endNode, pieces, adjacency, usedPieces, currentPath, paths, maxDepth);
                currentPath.RemoveAt(currentPath.Count - 1);
                usedPieces[pieceIndex] = false;
            }
        }

        /// <summary>
        /// Splits openEdge at both pave parameters and appends to candidateEdges only the pieces
        /// outside the span between them, so the part between the paves is left out. Example:
        /// parameters 0.7 and 0.2 give cuts 0, 0.2, 0.7 and 1 with midpoints 0.1, 0.45 and 0.85;
        /// 0.45 is skipped, so pieces [0, 0.2] and [0.7, 1] are made. Pieces already appended stay
        /// in the list if a later one fails.
        /// </summary>
        private static bool TryAppendVirtualOpenEdgePieces(
            Face face,
            Edge openEdge,
            IxviToBoundarySplitPaves paves,
            double tolerance,
            List<Edge> candidateEdges,
            out string reason)
        {
            reason = null;
            if (face == null || openEdge?.Curve3D == null || paves == null || candidateEdges == null)
            {
                reason = "missing inputs";
                return false;
            }

            // Both paves must be set, and their parameters are clamped to [0, 1]; min and max make
            // the result independent of pave order.
            double p0 = Clamp01(paves.StartPave.BoundaryParameter);
            double p1 = Clamp01(paves.EndPave.BoundaryParameter);
            double min = Math.Min(p0, p1);
            double max = Math.Max(p0, p1);
            List<double> ts = new List<double>();
            ts.Add(0.0);
            ts.Add(1.0);
            AddDistinctParameter(ts, p0, 1e-7);
            AddDistinctParameter(ts, p1, 1e-7);
            ts.Sort();

            for (int i = 0; i < ts.Count - 1; i++)
            {
                double a = ts[i];
                double b = ts[i + 1];
                if (b - a <= 1e-7)
                    continue;

                double mid = (a + b) * 0.5;
                // The span test widens the pave interval by 1e-7 on each side.
                bool betweenPaves = mid >= min - 1e-7 && mid <= max + 1e-7;
                if (betweenPaves)
                    continue;

                Edge piece;
                if (!TryCreateVirtualEdgePiece(face, openEdge, a, b, paves, tolerance, out piece, out reason))
                    return false;
                // A null piece returned with success adds nothing for that interval.
                if (piece == null)
                    continue;
                candidateEdges.Add(piece);
            }

            return true;
        }
    }
}
