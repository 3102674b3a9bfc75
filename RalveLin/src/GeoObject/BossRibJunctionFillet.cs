/*
 * Replaces the straight edge where an outward-facing cylindrical boss meets a planar rib with a
 * rolling-ball fillet of the given radius, and rebuilds the whole shell as new faces. TryCreate
 * first runs TryCreateCore on the given shell. If that fails, it merges the rib's split
 * cylindrical supports on a clone and retries on the matching edge. TryCreateCore checks the
 * topology at both ends of the edge, then computes contact points and builds a cylindrical roller
 * plus one sphere or torus patch per end. It then gives every boundary curve a string key,
 * assembles oriented loops, creates faces that share edges by key, and validates the resulting
 * shell. Check throws on any failed condition; TryCreateCore catches the throw and leaves result
 * null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject;

internal static class BossRibJunctionFillet
{
	const double Tol = 1e-6;

	/// <summary>
	/// Reports success only when a non-null shell comes back. The fallback needs exactly one line
	/// edge, a finite radius above Tol, a planar rib, and a cylindrical boss whose axis is parallel
	/// to the edge.
	/// </summary>
	internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result)
	{
		if (TryCreateCore(source, selected, radius, out result) && result != null)
		{
			return true;
		}
		if (source == null || selected is not { Length: 1 } || !double.IsFinite(radius) || radius <= Tol || selected[0]?.Curve3D is not Line)
		{
			return false;
		}
		Edge selectedEdge = selected[0];
		Face? rib = selectedEdge.Faces.FirstOrDefault(f => f.Surface is PlaneSurface);
		Face? boss = selectedEdge.Faces.FirstOrDefault(f =>
			f.Surface is CylindricalSurface c && Precision.SameDirection(c.Axis, selectedEdge.Curve3D!.StartDirection, false));
		if (rib == null || boss == null)
		{
			return false;
		}
		// Supports are faces across the rib's edges that are cylinders of the fillet radius with
		// axes perpendicular to the edge, such as rounds that may be split into several faces.
		Face[] supports = rib.AllEdges.Select(e => e.OtherFace(rib)).Where(f => f?.Surface is CylindricalSurface c
			&& Math.Abs(c.RadiusX - radius) < Tol
			&& Math.Abs(c.Axis.Normalized * selectedEdge.Curve3D!.StartDirection.Normalized) < 1e-8)
			.Distinct().ToArray()!;
		if (supports.Length == 0)
		{
			return false;
		}
		try
		{
			Shell subdivided = (Shell)source.Clone();
			// The selected edge belongs to source, so its copy is found by endpoint positions;
			// Single throws on zero or several matches, and the catch turns that into false.
			Edge original = subdivided.Edges.Single(e => e.Curve3D is Line && (e.Curve3D.StartPoint | selectedEdge.Curve3D!.StartPoint) < Tol
				&& (e.Curve3D.EndPoint | selectedEdge.Curve3D.EndPoint) < Tol);
			Face copiedRib = original.Faces.First(f => f.Surface is PlaneSurface);
			int edgeCount = subdivided.Edges.Length;
			// Merges the copied rib with every face whose surface matches a support's geometry, so
			// that each split round becomes one face.
			int combined = subdivided.CombineConnectedFaces(null, f => ReferenceEquals(f, copiedRib)
				|| supports.Any(s => s.Surface.SameGeometry(s.GetUVBounds(), f.Surface, f.GetUVBounds(), 1e-7, out _)), 1e-7);
			// Looked up again because merging faces can replace the edge objects.
			original = subdivided.Edges.Single(e => e.Curve3D is Line && (e.Curve3D.StartPoint | selectedEdge.Curve3D!.StartPoint) < Tol
				&& (e.Curve3D.EndPoint | selectedEdge.Curve3D.EndPoint) < Tol);
			// Merges same-surface edges on every face at either end vertex, then refreshes owners,
			// vertices and the edge cache so later Edges queries see the merged topology.
			foreach (Face face in original.Vertex1.Faces.Concat(original.Vertex2.Faces).Distinct().ToArray())
				face.CombineConnectedSameSurfaceEdges();
			subdivided.RebindTopologyOwners();
			subdivided.RecalcVertices();
			subdivided.ClearEdgeCache();
			// With nothing merged and the same edge count, a retry would meet the same topology
			// that already failed.
			if (combined == 0 && edgeCount == subdivided.Edges.Length)
			{
				return false;
			}
			return TryCreateCore(subdivided, new[] { original }, radius, out result) && result != null;
		}
		catch (Exception ex) when (ex is not OutOfMemoryException and not System.Threading.ThreadAbortException)
		{
			if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
			{
				Console.Error.WriteLine("[BossRibJunction] subdivided supports: " + ex);
			}
			return false;
		}
	}

	/// <summary>
	/// Returns false while the shape does not fit the pattern. Once geometry building starts it
	/// returns true, and result stays null if any Check throws.
	/// </summary>
	static bool TryCreateCore(Shell source, Edge[] selected, double radius, out Shell result)
	{
		result = null;
		if (source == null || selected is not { Length: 1 } || !double.IsFinite(radius) || radius <= Tol) return false;
		Edge edge = selected[0];
		if (edge?.Curve3D is not Line || edge.SecondaryFace == null) return false;
		Face? boss = edge.Faces.FirstOrDefault(f => f.Surface is CylindricalSurface);
		Face? rib = edge.Faces.FirstOrDefault(f => f.Surface is PlaneSurface);
		if (boss == null || rib == null) return false;
		var cylinder = (CylindricalSurface)boss.Surface;
		if (!cylinder.IsRealCylinder) return false;
		GeoVector axis = (edge.Vertex2.Position - edge.Vertex1.Position).Normalized;
		if (!Precision.SameDirection(axis, cylinder.Axis, false)) return false;
		GeoVector ribNormal = rib.Surface.GetNormal(rib.Surface.PositionOf(edge.Curve3D.PointAt(0.5))).Normalized;
		if (Math.Abs(ribNormal * axis) > 1e-8) return false;
		double r = cylinder.RadiusX;
		// v1Axis is Vertex1 projected onto the cylinder axis line; rOut is the radial direction
		// from that foot to Vertex1.
		GeoPoint v1Axis = cylinder.Location + (edge.Vertex1.Position - cylinder.Location) * axis * axis;
		GeoVector rOut = (edge.Vertex1.Position - v1Axis).Normalized;
		// The boss normal at Vertex1 must match rOut, so the boss is the outer side of the
		// cylinder.
		if (boss.Surface.GetNormal(boss.Surface.PositionOf(edge.Vertex1.Position)).Normalized * rOut < 1 - 1e-6) return false;
		GeoVector nBoss = edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(edge.Curve3D.PointAt(.5))).Normalized;
		GeoVector nRib = edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(edge.Curve3D.PointAt(.5))).Normalized;
		// Only one sense of the dihedral angle is accepted: the cross product of the face normals,
		// measured against the edge direction as traversed in the primary face, must be negative.
		if ((nBoss ^ nRib) * ((edge.Forward(edge.PrimaryFace) ? 1 : -1) * axis) >= -1e-8) return false;

		// h is the ball center's offset from the axis along the rib normal: Vertex1's offset plus
		// radius, so the ball touches the rib plane. d places the center at distance r+radius from
		// the axis. For example, r=10, radius=2 and a rib through the axis give h=2 and
		// d=√140≈11.83.
		double h = (edge.Vertex1.Position - v1Axis) * ribNormal + radius;
		// Keeps h² below (r+radius)², so d is real and nonzero.
		if (Math.Abs(h) >= r + radius - Tol) return false;
		GeoVector across = axis ^ ribNormal;
		double d = Math.Sqrt((r + radius) * (r + radius) - h * h);
		GeoPoint a1 = v1Axis + h * ribNormal + d * across;
		GeoPoint a2 = v1Axis + h * ribNormal - d * across;
		// The two candidate center lines lie on either side of the rib; the one nearer Vertex1 is
		// used.
		GeoPoint m = (a1 | edge.Vertex1.Position) < (a2 | edge.Vertex1.Position) ? a1 : a2;
		var ends = new[] { new End { Old = edge.Vertex1 }, new End { Old = edge.Vertex2 } };
		foreach (var end in ends)
		{
			// Each end vertex must carry exactly three other edges: the boss rail, the rib rail
			// and the miter between the two rounds.
			Edge[] ring = source.Edges.Where(e => !ReferenceEquals(e, edge) && (e.Vertex1 == end.Old || e.Vertex2 == end.Old)).ToArray();
			if (ring.Length != 3) return false;
			Edge[] bossRails = ring.Where(e => e.Faces.Contains(boss)).ToArray();
			Edge[] ribRails = ring.Where(e => e.Faces.Contains(rib)).ToArray();
			if (bossRails.Length != 1 || ribRails.Length != 1) return false;
			end.BossRail = bossRails[0];
			end.RibRail = ribRails[0];
			if (end.BossRail == null || end.RibRail == null || ReferenceEquals(end.BossRail, end.RibRail)) return false;
			end.BossRound = end.BossRail.OtherFace(boss);
			end.RibRound = end.RibRail.OtherFace(rib);
			// The boss round must be a torus with minor radius equal to radius and an axis
			// parallel to the edge. The rib round must be a cylinder of that radius perpendicular
			// to the edge.
			if (end.BossRound?.Surface is not ToroidalSurface torus || end.RibRound?.Surface is not CylindricalSurface ribTube ||
				Math.Abs(Math.Abs(torus.MinorRadius) - radius) > Tol || Math.Abs(ribTube.RadiusX - radius) > Tol || !Precision.SameDirection(torus.Axis, axis, false) ||
				Math.Abs(ribTube.Axis.Normalized * axis) > 1e-8) return false;
			// A torus major radius of r+radius marks the concave end; otherwise it must be
			// r-radius.
			end.Concave = Math.Abs(torus.MajorRadius - (r + radius)) < Tol;
			if (!end.Concave && Math.Abs(torus.MajorRadius - (r - radius)) > Tol) return false;
			end.Miter = ring.FirstOrDefault(e => e.Faces.Contains(end.BossRound) && e.Faces.Contains(end.RibRound));
			if (end.Miter == null) return false;
			end.MiterChain = new List<Edge> { end.Miter };
			end.ApexVertex = end.Miter.Vertex1 == end.Old ? end.Miter.Vertex2 : end.Miter.Vertex1;
			// Walks from the miter along edges shared by both rounds, collecting the chain until
			// the continuation is not unique or leaves the pair. Returning to Old means a closed
			// chain, which is rejected.
			do
			{
				Edge[] next = source.Edges.Where(e => !end.MiterChain.Contains(e) && (e.Vertex1 == end.ApexVertex || e.Vertex2 == end.ApexVertex)).ToArray();
				if (next.Length != 1 || !next[0].Faces.Contains(end.BossRound) || !next[0].Faces.Contains(end.RibRound)) break;
				end.MiterChain.Add(next[0]);
				end.ApexVertex = next[0].Vertex1 == end.ApexVertex ? next[0].Vertex2 : next[0].Vertex1;
			} while (end.ApexVertex != end.Old);
			if (end.ApexVertex == end.Old) return false;
			end.Apex = end.ApexVertex.Position;
			// Center is m moved to this end's axial level. P divides the segment from the axis to
			// Center at r/(r+radius), giving the boss contact (at 10/12 for r=10, radius=2). Q is
			// the contact on the rib plane.
			end.Center = m + (end.Old.Position - m) * axis * axis;
			GeoPoint vAxis = v1Axis + (end.Old.Position - v1Axis) * axis * axis;
			end.P = vAxis + r / (r + radius) * (end.Center - vAxis);
			end.Q = end.Center - radius * ribNormal;
		}
		// Requires exactly one concave end and different round faces at the two ends.
		if (ends.Count(e => e.Concave) != 1 || ReferenceEquals(ends[0].BossRound, ends[1].BossRound) || ReferenceEquals(ends[0].RibRound, ends[1].RibRound)) return false;
		foreach (var end in ends.Where(e => !e.Concave))
		{
			Vertex apex = end.ApexVertex;
			// At a convex end the apex must carry exactly two further edges, one per round,
			// leading to one planar roof whose normal is parallel to the axis.
			Edge[] roofCandidates = source.Edges.Where(e => !end.MiterChain.Contains(e) && (e.Vertex1 == apex || e.Vertex2 == apex)).ToArray();
			if (roofCandidates.Length != 2) return false;
			end.BossRoof = roofCandidates.FirstOrDefault(e => e.Faces.Contains(end.BossRound));
			end.RibRoof = roofCandidates.FirstOrDefault(e => e.Faces.Contains(end.RibRound));
			if (end.BossRoof == null || end.RibRoof == null || ReferenceEquals(end.BossRoof, end.RibRoof)) return false;
			end.Roof = end.BossRoof.OtherFace(end.BossRound);
			if (!ReferenceEquals(end.Roof, end.RibRoof.OtherFace(end.RibRound)) || end.Roof.Surface is not PlaneSurface) return false;
			GeoVector roof = end.Roof.Surface.GetNormal(end.Roof.Surface.PositionOf(end.Apex)).Normalized;
			if (!Precision.SameDirection(roof, axis, false)) return false;
		}

		string step = "corner geometry";
		try
		{
		// The roller is the ball's sweep about m's line with radius |P-m|. It is flipped if needed
		// so its normal at a probe between P and Q points toward m.
		var roller = new CylindricalSurface(m, ends[0].P - m, axis ^ (ends[0].P - m), axis);
		GeoPoint probe = m + radius * (ends[0].P + 0.5 * (ends[0].Q - ends[0].P) - m).Normalized;
		if (roller.GetNormal(roller.PositionOf(probe)) * (probe - m) > 0) roller.ReverseOrientation();
		foreach (var end in ends)
		{
			end.Cross = Arc(end.Center, end.P, end.Q);
			if (end.Concave)
			{
				// At the concave end the apex must lie radius away from Center along the axis,
				// where the sphere meets both rounds. The sphere frame takes u from the difference
				// of the contact directions and v from their sum, made orthogonal to u.
				Check(Math.Abs((end.Apex | end.Center) - radius) < Tol && (end.Apex - end.Center ^ axis).Length < Tol, "rolling sphere does not reach the common floor contact");
				end.BossCurve = Arc(end.Center, end.P, end.Apex);
				end.RibCurve = Arc(end.Center, end.Q, end.Apex);
				GeoVector supportNormal = (end.P - end.Center).Normalized - (end.Q - end.Center).Normalized;
				GeoVector u = supportNormal.Normalized;
				GeoVector v = ((end.P - end.Center).Normalized + (end.Q - end.Center).Normalized + (end.Apex - end.Center).Normalized).Normalized;
				v = (v - v * u * u).Normalized;
				GeoVector w = u ^ v;
				var sphere = new SphericalSurface(end.Center, radius * v, radius * w, radius * u);
				sphere.ReverseOrientation();
				end.Patch = sphere;
			}
			else
			{
				GeoVector roofNormal = end.Roof.Surface.GetNormal(end.Roof.Surface.PositionOf(end.Apex)).Normalized;
				Check(Precision.SameDirection(roofNormal, axis, false), $"roof is not transverse up={roofNormal} axis={axis} apex={end.Apex}");
				// At the convex end the boundary lifts from P and Q to the roof: RoofP and RoofQ
				// lie twice the contact offset from Center and radius up the roof normal. The
				// patch is a torus about Center with major radius 2·radius and minor radius
				// radius.
				end.RoofP = end.Center + 2 * (end.P - end.Center) + radius * roofNormal;
				end.RoofQ = end.Center + 2 * (end.Q - end.Center) + radius * roofNormal;
				end.BossCurve = Arc(end.RoofP - radius * roofNormal, end.P, end.RoofP);
				end.RibCurve = Arc(end.RoofQ - radius * roofNormal, end.Q, end.RoofQ);
				end.RoofCross = Arc(end.Center + radius * roofNormal, end.RoofP, end.RoofQ);
				GeoVector u = (end.P - end.Center).Normalized, v = roofNormal ^ u;
				var torus = new ToroidalSurface(end.Center, u, v, roofNormal, 2 * radius, radius);
				GeoVector bossOut = boss.Surface.GetNormal(boss.Surface.PositionOf(end.P)).Normalized;
				// Turns the torus so its normal at P agrees with the boss's outward normal.
				if (torus.GetNormal(torus.PositionOf(end.P)) * bossOut < 0) torus.ReverseOrientation();
				end.Patch = torus;
			}
			CheckOn(end.BossCurve, end.BossRound);
			CheckOn(end.RibCurve, end.RibRound);
		}

		step = "shared wires";
		// Keys: "o"+index for each original edge (a clone, or a trimmed rail), "p"/"q" for the
		// roller's long sides, "bp"/"bq" for the miter as seen from each round, "c" for cross arcs
		// and "roof" for roof arcs. Replacements swap a key per (edge, face), because one miter
		// edge becomes different curves on each round.
		var generated = new Dictionary<string, ICurve>(StringComparer.Ordinal);
		var replacements = new Dictionary<(Edge, Face), string>();
		void Keep(Edge old, Face face, string key, ICurve curve) { generated[key] = curve; replacements[(old, face)] = key; }
		Edge[] edges = source.Edges;
		var edgeIndex = edges.Select((e, i) => (e, i)).ToDictionary(p => p.e, p => p.i);
		foreach (Edge e in edges) generated["o" + edgeIndex[e]] = e.Curve3D?.Clone();
		Keep(edge, boss, "p", Line.TwoPoints(ends[0].P, ends[1].P));
		Keep(edge, rib, "q", Line.TwoPoints(ends[0].Q, ends[1].Q));
		for (int index = 0; index < 2; index++)
		{
			var end = ends[index];
			Keep(end.Miter, end.BossRound, "bp" + index, end.BossCurve);
			Keep(end.Miter, end.RibRound, "bq" + index, end.RibCurve);
			foreach (var rail in new (Edge Edge, GeoPoint Point)[] { (end.BossRail, end.P), (end.RibRail, end.Q) })
			{
				Edge old = rail.Edge;
				ICurve curve = old.Curve3D.Clone();
				double position = curve.PositionOf(rail.Point);
				Check(position >= 0 && position <= 1 && curve.DistanceTo(rail.Point) < Tol, "contact leaves the finite rail");
				// Cuts away the part of the rail at the old vertex: the rail starts at the contact
				// when Vertex1 is Old and ends there when Vertex2 is Old.
				curve.Trim(old.Vertex1 == end.Old ? position : 0, old.Vertex2 == end.Old ? position : 1);
				Check(curve.Length > Tol, "contact consumes support rail");
				generated["o" + edgeIndex[old]] = curve;
			}
			generated["c" + index] = end.Cross;
			if (!end.Concave)
			{
				foreach (var roof in new (Edge Edge, GeoPoint Point)[] { (end.BossRoof, end.RoofP), (end.RibRoof, end.RoofQ) })
				{
					Edge old = roof.Edge;
					ICurve curve = old.Curve3D.Clone();
					double position = curve.PositionOf(roof.Point);
					Check(position >= 0 && position <= 1 && curve.DistanceTo(roof.Point) < Tol, "contact leaves the finite roof rail");
					bool atApex = (old.Vertex1.Position | end.Apex) < Tol;
					// Keeps the part of the roof rail away from the apex.
					curve.Trim(atApex ? position : 0, atApex ? 1 : position);
					Check(curve.Length > Tol, "roof contact consumes rail");
					generated["o" + edgeIndex[old]] = curve;
				}
				generated["roof" + index] = end.RoofCross;
			}
		}

		// Surfaces keep the source face order, followed by the roller and the two end patches at
		// indices bossSurface, +1 and +2.
		ISurface[] surfaces = source.Faces.Select(f => f.Surface.Clone()).Concat(new ISurface[] { roller, ends[0].Patch, ends[1].Patch }).ToArray();
		var loops = new List<List<(string key, bool same)>>?[surfaces.Length];
		for (int n = 0; n < source.Faces.Length; n++)
		{
			Face face = source.Faces[n];
			loops[n] = new List<List<(string key, bool same)>>();
			foreach (Edge[] loop in new[] { face.OutlineEdges }.Concat(Enumerable.Range(0, face.HoleCount).Select(face.HoleEdges)))
			{
				var wire = new List<(string key, bool same)>();
				foreach (Edge old in loop)
				{
					// Chain edges after the first miter are dropped; the first one is swapped
					// through replacements.
					if (ends.Any(end => new HashSet<Edge>(end.MiterChain.Skip(1)).Contains(old))) continue;
					string key = replacements.TryGetValue((old, face), out string replacement) ? replacement : "o" + edgeIndex[old];
					ICurve c = generated[key];
					// True when the key's curve runs opposite to the old curve, judged by
					// comparing crossed and straight endpoint distances. The flag stored is
					// old.Forward(face) XOR this value.
					bool generatedForward = c != null && ((c.StartPoint | old.Curve3D.EndPoint) + (c.EndPoint | old.Curve3D.StartPoint)) < ((c.StartPoint | old.Curve3D.StartPoint) + (c.EndPoint | old.Curve3D.EndPoint));
					wire.Add((key, old.Forward(face) != generatedForward));
				}
				// On a roof face, the roof arc is inserted right after whichever of the two
				// adjacent roof rails comes first. Its direction is chosen from the point where
				// that rail ends in the wire.
				foreach ((End end, int i) in ends.Select((e, j) => (e, j)).Where(p => p.e.Roof == face && loop.Contains(p.e.BossRoof)))
				{
					string bossRoof = "o" + edgeIndex[end.BossRoof], ribRoof = "o" + edgeIndex[end.RibRoof];
					int at = wire.FindIndex(p => p.key == bossRoof);
					if (wire[(at + 1) % wire.Count].key != ribRoof) at = wire.FindIndex(p => p.key == ribRoof);
					Check(at >= 0 && wire[(at + 1) % wire.Count].key == (wire[at].key == bossRoof ? ribRoof : bossRoof), "roof wires do not meet");
					(string key, bool same) steady = wire[at];
					ICurve c = generated[steady.key];
					GeoPoint visible = steady.same ? c.EndPoint : c.StartPoint;
					wire.Insert(at + 1, ("roof" + i, (visible | end.RoofCross.StartPoint) < (visible | end.RoofCross.EndPoint)));
				}
				loops[n].Add(wire);
			}
		}
		int bossSurface = source.Faces.Length;
		// The roller's loop runs p, c1, then q and c0 reversed. Each patch loop runs cross arc,
		// rib curve, the roof arc when convex, and the boss curve.
		loops[bossSurface] = new List<List<(string key, bool same)>> { new() { ("p", true), ("c1", true), ("q", false), ("c0", false) } };
		for (int n = 0; n < 2; n++)
		{
			var loop = new List<(string key, bool same)> { ("c" + n, true), ("bq" + n, true) };
			if (!ends[n].Concave) loop.Add(("roof" + n, false));
			loop.Add(("bp" + n, false));
			loops[bossSurface + 1 + n] = new List<List<(string key, bool same)>> { loop };
		}

		Face[] facets = surfaces.Select(_ => Face.Construct()).ToArray();
		var edgeObjects = new Dictionary<string, Edge>(StringComparer.Ordinal);
		var owners = new Dictionary<string, int>(StringComparer.Ordinal);
		for (int n = 0; n < facets.Length; n++)
		{
			var resultLoops = new List<Edge[]>();
			for (int loopIndex = 0; loopIndex < loops[n].Count; loopIndex++)
			{
				var wire = loops[n][loopIndex];
				var curve2Ds = new List<ICurve2D>();
				foreach ((string key, bool same) item in wire)
				{
					ICurve curve = generated[item.key];
					ICurve2D curve2D;
					// Original edges whose curves are unchanged reuse their 2D curve from the
					// source face, turned to the face's direction; all other curves are projected.
					if (n < bossSurface && item.key.StartsWith("o") && (curve == null || ((curve.StartPoint | edges[int.Parse(item.key[1..])].Curve3D.StartPoint) < 1e-10 && (curve.EndPoint | edges[int.Parse(item.key[1..])].Curve3D.EndPoint) < 1e-10)))
					{
						Edge old = edges[int.Parse(item.key[1..])];
						curve2D = old.Curve2D(source.Faces[n]).Clone();
						if (!old.Forward(source.Faces[n])) curve2D.Reverse();
					}
					else
					{
						curve2D = surfaces[n].GetProjectedCurve(curve, 0);
					}
					Check(curve2D != null, "boundary projection");
					bool projectedBackward = curve != null && (surfaces[n].PointAt(curve2D.StartPoint) | curve.EndPoint) < (surfaces[n].PointAt(curve2D.StartPoint) | curve.StartPoint);
					if (projectedBackward) curve2D.Reverse();
					if (!item.same) curve2D.Reverse();
					if (curve2Ds.Count > 0)
					{
						GeoPoint2D end = curve2Ds.Last().EndPoint;
						// Shifts the curve by whole periods so it starts where the last one ended.
						// For example, with a period of 2π, a previous end at u=6.2 and a start at
						// 0.1 give round(6.1/2π)=1, so du=2π.
						double du = surfaces[n].IsUPeriodic ? Math.Round((end.x - curve2D.StartPoint.x) / surfaces[n].UPeriod) * surfaces[n].UPeriod : 0;
						double dv = surfaces[n].IsVPeriodic ? Math.Round((end.y - curve2D.StartPoint.y) / surfaces[n].VPeriod) * surfaces[n].VPeriod : 0;
						if (du != 0 || dv != 0) curve2D.Move(du, dv);
					}
					curve2Ds.Add(curve2D);
				}
				// The outline must have positive signed area and holes negative; otherwise the
				// wire, its flags and its 2D curves are all reversed.
				if ((RalveLin.Shapes.Border.SignedArea(curve2Ds.ToArray()) < 0) != loopIndex > 0)
				{
					wire.Reverse();
					for (int reverseIndex = 0; reverseIndex < wire.Count; reverseIndex++) wire[reverseIndex] = (wire[reverseIndex].key, !wire[reverseIndex].same);
					curve2Ds.Reverse();
					foreach (ICurve2D curve2D in curve2Ds) curve2D.Reverse();
				}
				var resultWire = new List<Edge>();
				for (int edgeIndex2 = 0; edgeIndex2 < wire.Count; edgeIndex2++)
				{
					string key = wire[edgeIndex2].key;
					// The first face using a key creates the edge and the second attaches as
					// secondary; a third use fails as non-manifold.
					if (!edgeObjects.TryGetValue(key, out Edge resultEdge))
					{
						resultEdge = new Edge((IGeoObject)facets[n], generated[key], facets[n], curve2Ds[edgeIndex2], wire[edgeIndex2].same);
						edgeObjects.Add(key, resultEdge);
						owners.Add(key, 1);
					}
					else
					{
						Check(owners[key] == 1, "non-manifold edge");
						resultEdge.SetSecondary(facets[n], curve2Ds[edgeIndex2], wire[edgeIndex2].same);
						owners[key]++;
					}
					resultWire.Add(resultEdge);
				}
				resultLoops.Add(resultWire.ToArray());
			}
			facets[n].Set(surfaces[n], resultLoops[0], resultLoops.Skip(1).ToArray(), false, true);
			facets[n].CopyAttributes(n < bossSurface ? source.Faces[n] : rib);
		}
		// Null-curve edges used only once take their second side from the original edge when both
		// of its sides were on one face.
		foreach (KeyValuePair<string, Edge> open in edgeObjects.Where(p => p.Value.Curve3D == null && owners[p.Key] == 1))
		{
			Edge old = edges[int.Parse(open.Key[1..])];
			if (ReferenceEquals(old.PrimaryFace, old.SecondaryFace) && old.SecondaryCurve2D != null)
			{
				open.Value.SetSecondary(open.Value.PrimaryFace, old.SecondaryCurve2D.Clone(), old.Forward(old.SecondaryFace, old.SecondaryCurve2D));
				owners[open.Key] = 2;
			}
		}
		// Every edge must be used by two faces, except null-curve edges, which may be used once.
		Check(owners.All(p => p.Value == 2 || (p.Value == 1 && generated[p.Key] == null)), "unmatched edge");
		Check(edgeObjects.Values.All(e => e.Curve3D == null || e.Forward(e.PrimaryFace) != e.Forward(e.SecondaryFace)), "shared edge orientation");
		step = "validation";
		var shell = Shell.MakeShell(facets, false);
		shell.CopyAttributes(source);
		shell.RebindTopologyOwners();
		shell.RecalcVertices();
		Check(BRepDiagnostics.ValidateShellStrict(shell, Tol, out string why), why);

		// Checks 33 samples per edge that each 2D boundary maps onto its 3D curve, or onto the
		// vertex for null curves, within Tol.
		foreach (Face face in facets)
		{
			foreach (Edge faceEdge in face.AllEdges)
			{
				for (int sample = 0; sample <= 32; sample++)
				{
					GeoPoint point = face.Surface.PointAt(faceEdge.Curve2D(face).PointAt(sample / 32.0));
					double distance = faceEdge.Curve3D == null ? point | faceEdge.Vertex1.Position : faceEdge.Curve3D.DistanceTo(point);
					Check(distance <= Tol, "boundary residual");
				}
			}
		}
		// Only the roller and the patches are checked: at 31 interior samples per edge, their
		// normals must be parallel to and in the same sense as the neighbor's normal.
		foreach (Face fillet in facets.Skip(bossSurface))
		{
			foreach (Edge filletEdge in fillet.AllEdges)
			{
				for (int sample = 1; sample < 32; sample++)
				{
					GeoPoint2D t = filletEdge.Curve2D(fillet).PointAt(sample / 32.0);
					GeoPoint p = fillet.Surface.PointAt(t);
					GeoVector n1 = fillet.Surface.GetNormal(t).Normalized;
					GeoVector n2 = filletEdge.OtherFace(fillet).Surface.GetNormal(filletEdge.OtherFace(fillet).Surface.PositionOf(p)).Normalized;
					Check(n1 * n2 > 0 && (n1 ^ n2).Length < 1e-5, "junction is not tangent to its support");
				}
			}
		}
		result = shell;
		}
		catch (Exception ex) when (ex is not OutOfMemoryException and not System.Threading.ThreadAbortException)
		{
			if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
			{
				Console.Error.WriteLine($"[BossRibJunction] {step}: {ex}");
			}
			return true;
		}
		return true;
	}

	static void Check(bool good, string message)
	{
		if (!good) throw new InvalidOperationException(message);
	}

	/// <summary>
	/// The arc starts at start and turns toward end about the normal a×b. b·u is never negative, so
	/// the sweep lies in [0, π]; for a=(1,0,0) and b=(0,1,0), u=(0,1,0) and the sweep is π/2.
	/// </summary>
	static Ellipse Arc(GeoPoint center, GeoPoint start, GeoPoint end)
	{
		GeoVector a = start - center, b = end - center;
		Check(Math.Abs(a.Length - b.Length) < Tol, "corner circle radius");
		GeoVector normal = (a ^ b).Normalized, u = normal ^ a;
		var arc = Ellipse.Construct();
		arc.SetEllipseArcCenterAxis(center, a, u, 0, Math.Atan2(b * u, b * a));
		return arc;
	}

	static void CheckOn(ICurve curve, Face face)
	{
		// Checks 33 samples lie on the face's surface, after periodic adjustment, and inside its
		// trimmed area.
		for (int sample = 0; sample <= 32; sample++)
		{
			GeoPoint point = curve.PointAt(sample / 32.0);
			GeoPoint2D uv = face.Surface.PositionOf(point);
			SurfaceHelper.AdjustPeriodic(face.Surface, face.GetUVBounds(), ref uv);
			Check((point | face.Surface.PointAt(uv)) < Tol, "corner boundary leaves support");
			bool inside = face.Area.Contains(uv, true);
			Check(inside, $"corner boundary leaves finite {face.Surface.GetType().Name} sample={sample} point={point}");
		}
	}

	/// <summary>
	/// Per-end record filled step by step in TryCreateCore; the roof fields are set only at the
	/// convex end.
	/// </summary>
	sealed class End
	{
		internal Vertex Old;
		internal Face BossRound, RibRound;
		internal Edge BossRail, RibRail, Miter;
		internal List<Edge> MiterChain;
		internal Vertex ApexVertex;
		internal GeoPoint P, Q, Apex, Center;
		internal bool Concave;
		internal ICurve BossCurve, RibCurve, Cross;
		internal ISurface Patch;
		internal Face Roof;
		internal Edge BossRoof, RibRoof;
		internal GeoPoint RoofP, RoofQ;
		internal ICurve RoofCross;
	}
}
