/*
 * Replaces the three edges where a planar rib meets a sloping ramp, a round boss and a vertical
 * wall with a constant-radius blend, and rebuilds the whole shell around it. TryCreate first
 * groups the selected edges into one or two sides with Recognize. For each side it derives contact
 * points from the closed-form ball paths in Geometry, adds three analytic strips and one fitted
 * corner patch, and records which source edges are replaced, which vertices move and which new
 * edges close gaps. A second pass rebuilds every unselected edge, stitches face loops from those
 * records, computes pcurves and builds fresh faces. The shell must then pass edge-ownership,
 * consistency and candidate validation; any failure is traced with its phase name and yields
 * false.
 */
namespace RalveLin.GeoObject;

using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

/// <summary>
/// Creates a constant radius fillet along the three edges where a planar rib face meets a sloping
/// ramp, a cylindrical boss and a vertical wall.  The fillet ends are trimmed against the lower
/// cylinder and the cap plane that bound the ramp and the wall.
/// </summary>
internal static class SlopingRibFillet
{
	/// <summary>
	/// Threshold for coincidence, degeneracy and the smallest accepted radius; fitted curves and
	/// surfaces must meet the finer FitTol, which also bounds pcurve projection.
	/// </summary>
	static double Tol => 1e-06;
	static double FitTol => 1e-07;

	/// <summary>
	/// Six distinct edges allow two sides to be filleted in one shell; result stays null whenever
	/// false is returned.
	/// </summary>
	internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result)
	{
		result = null;
		if (source == null || selected == null || (selected.Length != 3 && selected.Length != 6) ||
			selected.Distinct().Count() != selected.Length || !double.IsFinite(radius) || radius <= Tol)
			return false;
		// A planar face claims a side only when exactly three still-unclaimed selected edges bound
		// it and Recognize accepts them, so no edge serves two sides.
		var remaining = new HashSet<Edge>(selected);
		var sides = new List<Side>();
		foreach (var rib in source.Faces.Where(f => f.Surface is PlaneSurface))
		{
			var chain = rib.Edges.Where(remaining.Contains).ToArray();
			if (chain.Length == 3 && Recognize(rib, chain, out var side))
			{
				sides.Add(side);
				remaining.ExceptWith(chain);
			}
		}
		// A leftover selected edge means the selection includes edges this routine cannot treat,
		// so nothing is built.
		if (remaining.Count != 0 || sides.Count == 0) return false;
		// Only used to label the trace when an exception ends the attempt.
		string step = "finite limits";
		try
		{
			// Source faces and added faces map to the surface their rebuilt face will get; every
			// key later becomes a fresh Face, so source faces are not edited.
			var surfaces = source.Faces.ToDictionary(f => f, f => f.Surface.Clone());
			// Keyed by source edge and one of its faces, because one old edge can become different
			// edge chains in its two faces.
			var replacement = new Dictionary<(Edge, Face), List<Use>>();
			// The key includes the edge because Foot and Bottom move to different vertices
			// depending on whether the edge touches the rib.
			var moved = new Dictionary<(Edge, Vertex), Vertex>();
			// One shared copy per unmoved source vertex, so rebuilt edges meeting there reference
			// the same Vertex object; loop stitching compares vertices by reference.
			var originalVertices = new Dictionary<Vertex, Vertex>();
			// New edges that bridge a gap in a face loop where neighbouring edges now end at
			// different vertices.
			var extra = new Dictionary<Face, List<Edge>>();
			var loops = new Dictionary<Face, List<List<Use>>>();
			var caps = new Dictionary<(Edge, Face), ICurve2D>();
			// Parameter window around each added strip's sample point, used to put its pcurves on
			// one periodic branch.
			var branches = new Dictionary<Face, BoundingRect>();
			// Filled only for rebuilt edges whose end vertices did not move, so the source pcurve
			// can be reused.
			var sourceByChangedEdge = new Dictionary<Edge, Edge>();
			foreach (var s in sides)
			{
				var g = new Geometry();
				step = "rolling cylinder contacts";
				g.r = radius;
				g.R = s.R;
				g.n = s.N;
				g.m = s.M;
				g.d = s.D;
				g.k = s.K;
				g.a = s.A;
				g.p = s.Peak.Position;
				g.o = s.O;
				var shoulder = s.Shoulder.Position;
				// With Centre(0) = axis + 2r·m the ball starts at p + r·m - r·n, one radius off
				// both ramp and rib, and RampPoint(0) collapses to p - r·n. travel = 2√(Rr) is how
				// far the centre moves along d by t = 1; with R = 4 and r = 1 it is 4.
				g.axis = g.p - g.r * g.m - g.r * g.n;
				g.travel = 2 * Math.Sqrt(g.R * g.r);
				// sweep is the boss arc's angle; lateral is acos((R - r)/(R + r)), which for R = 4
				// and r = 1 is acos(0.6) ≈ 0.93 rad, and the arc must span more than that.
				double sweep = s.Arc.Curve3D.Length / g.R;
				double lateral = Math.Acos((g.R - g.r) / (g.R + g.r));
				if (g.r >= g.R || lateral >= sweep - 1e-08) throw new InvalidOperationException("radius consumes boss root");
				// pendant is the common start of both corner paths, corner and co end the rolling
				// patch on rib and boss, and top and bossEnd end the quarter circle of radius r
				// about topCenter.
				var pendant = new Vertex(g.p - g.r * g.n);
				var corner = new Vertex(g.RampPoint(1));
				var co = new Vertex(g.Corner(1));
				var top = new Vertex(shoulder + g.r * g.k);
				var bossEnd = new Vertex(shoulder + g.r * g.n);
				g.lower = (CylindricalSurface)s.Lower.Surface;
				g.length = s.Slope.Curve3D.Length;
				// ramp is foot - r·n, the t = 0 point of LowerRamp; boss is its t = 1 point on the
				// rib.
				var ramp = new Vertex(g.LowerRamp(0));
				var boss = new Vertex(g.LowerRamp(1));
				g.cap = (PlaneSurface)s.Cap.Surface;
				// Both wall-side ends slide along a onto the cap plane; each must then lie beyond
				// its start along a.
				var wallCap = new Vertex(g.WallPoint(s.Bottom.Position + g.r * g.k));
				var end = new Vertex(g.WallPoint(s.Bottom.Position + g.r * g.n));
				if ((wallCap.Position - top.Position) * g.a <= Tol || (end.Position - bossEnd.Position) * g.a <= Tol)
					throw new InvalidOperationException("vertical end trims overlap");
				// Each straight trim segment is sampled at 31 interior points, each of which must
				// map inside its target face's area, so the new edge stays within the finite face
				// it cuts.
				foreach (var item in new (Face face, GeoPoint a, GeoPoint b)[] { (s.Ramp, pendant.Position, ramp.Position),
					(s.Rib, corner.Position, boss.Position), (s.Rib, top.Position, wallCap.Position),
					(s.Wall, bossEnd.Position, end.Position) })
					for (int i = 1; i < 32; i++)
					{
						var p = item.a + (i / 32d) * (item.b - item.a);
						if (!item.face.Area.Contains(item.face.Surface.PositionOf(p), true))
							throw new InvalidOperationException("contact leaves finite support");
					}
				var sharedLine = LineOf(corner, boss);
				var rampEdge = LineOf(pendant, ramp);
				var wallCapEdge = LineOf(top, wallCap);
				var bossEdge = LineOf(bossEnd, end);
				step = "corner ramp contact";
				// Both corner paths start at pendant: RampPoint(0) is p - r·n, and so is
				// Corner(0), because p - o equals R·m on a recognized side.
				var corner1 = EdgeOf(FitCurve(g.RampPoint), pendant, corner);
				step = "corner boss contact";
				var corner2 = EdgeOf(FitCurve(g.Corner), pendant, co);
				step = "lower cylinder contact";
				var rampLower = EdgeOf(FitCurve(g.LowerRamp), ramp, boss);
				g.topCenter = shoulder + g.r * (g.k + g.n);
				// vertical joins the two wall-side contacts; rampBottom, about Centre(1), closes
				// the rolling patch at t = 1.
				var vertical = EdgeOf(CircleArc(g.topCenter, top.Position, bossEnd.Position), top, bossEnd);
				var rampBottom = EdgeOf(CircleArc(g.Centre(1), corner.Position, co.Position), corner, co);
				var cap = EdgeOf(FitCurve(g.Cap), wallCap, end);
				// rampTangent runs on the rib about o, wallTangent on the boss about o + r·n; each
				// is checked at 63 samples, with boss parameters first folded into that face's
				// range.
				var rampTangent = EdgeOf(CircleArc(g.o, top.Position, corner.Position), top, corner);
				var wallTangent = EdgeOf(CircleArc(g.o + g.r * g.n, bossEnd.Position, co.Position), bossEnd, co);
				foreach (var item in new (Face face, Edge curve)[] { (s.Rib, rampTangent), (s.Boss, wallTangent) })
					for (int i = 1; i < 64; i++)
					{
						var p = item.curve.Curve3D.PointAt(i / 64d);
						var uv = item.face.Surface.PositionOf(p);
						SurfaceHelper.AdjustPeriodic(item.face.Surface, item.face.GetUVBounds(), ref uv);
						if (!item.face.Area.Contains(uv, true)) throw new InvalidOperationException("circular contact leaves finite support");
					}
				// Each selected edge is swapped per face for its trimmed contact edge; on the boss
				// the arc becomes the chain bossEnd–co–pendant, and Replace makes every chain run
				// like the source edge.
				Replace(s.Slope, s.Ramp, new[] { rampEdge });
				Replace(s.Slope, s.Rib, new[] { sharedLine });
				Replace(s.Vertical, s.Wall, new[] { bossEdge });
				Replace(s.Vertical, s.Rib, new[] { wallCapEdge });
				Replace(s.Arc, s.Boss, new[] { wallTangent, corner2 });
				Replace(s.Arc, s.Rib, new[] { rampTangent });
				// These faces gain the trim curves that bridge the gaps opened where their
				// boundary edges now end at different moved vertices.
				AddExtra(s.Lower, rampLower);
				AddExtra(s.Cap, cap);
				// Foot and Bottom split: edges bordering the rib go to boss or wallCap, all others
				// to ramp or end.
				foreach (var edge in source.Edges.Where(e => !selected.Contains(e)))
					foreach (var v in new[] { edge.Vertex1, edge.Vertex2 })
					{
						if (v == s.Peak) Move(edge, v, pendant);
						else if (v == s.Shoulder) Move(edge, v, bossEnd);
						else if (v == s.Foot) Move(edge, v, edge.PrimaryFace == s.Rib || edge.SecondaryFace == s.Rib ? boss : ramp);
						else if (v == s.Bottom) Move(edge, v, edge.PrimaryFace == s.Rib || edge.SecondaryFace == s.Rib ? wallCap : end);
					}
				step = "analytic strips";
				{
					// Ramp strip: a cylinder of radius r about axis along d; its sample lies
					// mid-length halfway between m and n, and m + n fixes its orientation.
					var lower = new CylindricalSurface(g.axis, g.r * g.m, g.r * (g.d ^ g.m), g.d);
					AddFace(lower, s.Rib, new[] { rampEdge, rampLower, sharedLine, corner1 },
						g.axis + (g.travel + g.length) / 2 * g.d + g.r / Math.Sqrt(2) * (g.m + g.n), g.m + g.n);
					var bossCylinder = new CylindricalSurface(g.topCenter, -g.r * g.n, -g.r * (g.a ^ g.n), g.a);
					AddFace(bossCylinder, s.Rib, new[] { vertical, bossEdge, cap, wallCapEdge },
						g.topCenter + (s.Vertical.Curve3D.Length / 2) * g.a - g.r / Math.Sqrt(2) * (g.n + g.k),
						g.n + g.k);
					// Boss corner: a torus about n centred at o + r·n, major radius R + r and
					// minor radius r; its sample lies on the bisector of the directions from o to
					// the shoulder and to corner.
					var torus = new ToroidalSurface(g.o + g.r * g.n, g.k, g.n ^ g.k, g.n, g.R + g.r, g.r);
					var torusVector = (shoulder - g.o).Normalized;
					var bisector = (torusVector + (corner.Position - g.o).Normalized).Normalized;
					var sample = g.o + g.r * g.n + (g.R + g.r - g.r / Math.Sqrt(2)) * bisector - g.r / Math.Sqrt(2) * g.n;
					AddFace(torus, s.Rib, new[] { rampTangent, rampBottom, wallTangent, vertical },
						sample, bisector + g.n);
					step = "rolling corner surface";
					// g.Surface(u, t) is fitted on the unit square: u = 0 is corner1, t = 1 is
					// rampBottom, u = 1 is corner2, and t = 0 collapses to pendant.
					var fit = FitSurface(g.Surface);
					var rolling = Face.Construct();
					rolling.CopyAttributes(s.Rib);
					rolling.UserData.Remove("RalveLin.RememberFace");
					rolling.UserData.Add("RalveLin.Fillet.SlopingRib", true);
					// Curveless edge for the collapsed side of the patch, which is why strict
					// validation skips edges without a curve.
					var apex = new Edge(null, pendant, pendant);
					var c2d = new Line2D[] { new(new GeoPoint2D(0, 0), new GeoPoint2D(0, 1)),
						new(new GeoPoint2D(0, 1), new GeoPoint2D(1, 1)),
						new(new GeoPoint2D(1, 0), new GeoPoint2D(1, 1)),
						new(new GeoPoint2D(1, 0), new GeoPoint2D(0, 0)) };
					var modifier = ModOp2D.Identity;
					// The fitted surface has to face towards the ball centre, the same way as
					// the analytic strips. The returned 2D modification keeps the unit-square
					// pcurves consistent with the reversed parameters.
					if (fit.GetNormal(new GeoPoint2D(.5, .5)) * (g.Centre(.5) - g.Surface(.5, .5)) < 0)
						modifier = fit.ReverseOrientation();
					surfaces[rolling] = fit;
					// corner1 up, rampBottom across, corner2 back down and apex home, matching the
					// order of the unit-square pcurves.
					loops[rolling] = new List<List<Use>> { new() { new(corner1, true), new(rampBottom, true), new(corner2, false), new(apex, true) } };
					var edges = new[] { corner1, rampBottom, corner2, apex };
					for (int i = 0; i < 4; i++) caps[(edges[i], rolling)] = c2d[i].GetModified(modifier);
				}
			}
			step = "unchanged and trimmed boundaries";
			foreach (var edge in source.Edges.Where(e => !selected.Contains(e)))
			{
				var v1 = Replacement(edge, edge.Vertex1);
				var v2 = Replacement(edge, edge.Vertex2);
				// Only edges with a moved end need a new curve; the others keep a clone and later
				// their source pcurves.
				var changed = (v1.Position | edge.Vertex1.Position) > Tol || (v2.Position | edge.Vertex2.Position) > Tol;
				ICurve curve = edge.Curve3D?.Clone();
				if (changed)
				{
					if (curve is Line)
					{
						// A moved line must keep its direction; if the moved ends have crossed,
						// the fillet has consumed the edge.
						if ((v2.Position - v1.Position) * edge.Curve3D.StartDirection <= 0) throw new InvalidOperationException("consumed line");
						curve = Line.TwoPoints(v1.Position, v2.Position);
					}
					else if (edge.PrimaryFace.Surface is CylindricalSurface && edge.SecondaryFace.Surface is CylindricalSurface)
					{
						// A curve between two cylinders is rebuilt as a straight segment in the
						// primary face's parameters between the moved ends, each first brought
						// into that face's periodic range.
						var surface = edge.PrimaryFace.Surface;
						var u0 = surface.PositionOf(v1.Position);
						var u1 = surface.PositionOf(v2.Position);
						SurfaceHelper.AdjustPeriodic(surface, edge.PrimaryFace.GetUVBounds(), ref u0);
						SurfaceHelper.AdjustPeriodic(surface, edge.PrimaryFace.GetUVBounds(), ref u1);
						curve = new SurfaceCurve(surface.Clone(), new Line2D(u0, u1));
					}
					else if (curve is Ellipse arc)
					{
						// Arcs are retrimmed in place; retrimming may only shorten the arc and
						// must leave a length above Tol.
						arc.StartPoint = v1.Position;
						arc.EndPoint = v2.Position;
						if (arc.Length > edge.Curve3D.Length + Tol || arc.Length < Tol)
							throw new InvalidOperationException("consumed arc");
					}
					else throw new InvalidOperationException("unsupported changed boundary");
					// Every rebuilt curve must reach its new vertices within Tol.
					if ((curve.StartPoint | v1.Position) > Tol || (curve.EndPoint | v2.Position) > Tol)
						throw new InvalidOperationException("boundary endpoint residual");
				}
				if (curve is IGeoObject to && edge.Curve3D is IGeoObject from) to.CopyAttributes(from);
				var faceEdge = new Edge(curve, v1, v2);
				// Both faces of an unselected edge share one rebuilt edge that runs like the
				// source edge.
				replacement[(edge, edge.PrimaryFace)] = new List<Use> { new(faceEdge) };
				replacement[(edge, edge.SecondaryFace)] = new List<Use> { new(faceEdge) };
				if (!changed) sourceByChangedEdge[faceEdge] = edge;
			}
			foreach (var face in source.Faces)
			{
				// Outline first, then holes; Face.Set later treats the first loop as outline.
				var boundaries = new List<Edge[]> { face.OutlineEdges };
				for (int i = 0; i < face.HoleCount; i++) boundaries.Add(face.HoleEdges(i));
				loops[face] = new List<List<Use>>();
				foreach (var boundary in boundaries)
				{
					var direct = new List<Use>();
					foreach (var edge in boundary)
					{
						// Uses are copied so reversing them for this face leaves the shared
						// replacement list untouched.
						var use = replacement[(edge, face)].Select(u => new Use(u.Edge, u.Forward)).ToList();
						if (!edge.Forward(face)) Reverse(use);
						direct.AddRange(use);
					}
					var order = new List<Use>();
					for (int i = 0; i < direct.Count; i++)
					{
						var a = direct[i];
						var b = direct[(i + 1) % direct.Count];
						order.Add(a);
						// On the lower cylinder, for example, the rib's old lower edge now ends at
						// boss while the ramp-side edge ends at ramp, and rampLower fills the gap.
						// The last use is compared with the first, and two candidates make
						// SingleOrDefault throw.
						if (a.End != b.Start)
						{
							var joining = extra.TryGetValue(face, out var candidates)
								? candidates.SingleOrDefault(e => (e.Vertex1 == a.End && e.Vertex2 == b.Start) ||
									(e.Vertex2 == a.End && e.Vertex1 == b.Start)) : null;
							if (joining == null)
								throw new InvalidOperationException("unmatched boundary on face " +
									Array.IndexOf(source.Faces, face));
							order.Add(new Use(joining, joining.Vertex1 == a.End));
						}
					}
					loops[face].Add(order);
				}
			}
			step = "shared face topology";
			// Every key of surfaces, source or added, gets a fresh Face, so pcurves and ownership
			// are assigned only to new objects.
			var branchFaces = surfaces.Keys.ToDictionary(f => f, _ => Face.Construct());
			foreach (var entry in loops)
			{
				var old = entry.Key;
				var face = branchFaces[old];
				var surface = surfaces[old];
				// Periodic branch: the window around an added strip's sample, else the source
				// face's bounds, else the unit square.
				var seed = branches.TryGetValue(old, out var branch) ? branch :
					old.Surface != null ? old.GetUVBounds() : new BoundingRect(0, 0, 1, 1);
				foreach (var boundary in entry.Value)
				{
					var curves = new List<ICurve2D>();
					foreach (var use in boundary)
					{
						ICurve2D curve;
						// An explicit cap curve wins, then the source pcurve of an unmoved edge,
						// flipped when the source edge ran backwards in that face, then projection
						// of the 3D curve within FitTol.
						if (caps.TryGetValue((use.Edge, old), out var capCurve)) curve = capCurve.Clone();
						else if (sourceByChangedEdge.TryGetValue(use.Edge, out var original))
						{
							curve = original.Curve2D(old).Clone();
							if (!original.Forward(old)) curve.Reverse();
						}
						else curve = surface.GetProjectedCurve(use.Edge.Curve3D, FitTol);
						if (curve == null) throw new InvalidOperationException("missing pcurve");
						if (surface.IsUPeriodic || surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(surface, seed, curve);
						if (!use.Forward) curve.Reverse();
						curves.Add(curve);
					}
					// For key faces without a surface, the loop is forced counterclockwise: the
					// shoelace sum over 17 samples per curve is twice the signed area, and a
					// negative sum reverses the loop, its order of curves and each curve.
					if (old.Surface == null)
					{
						double sum = 0;
						var previous = curves[^1].EndPoint;
						foreach (var curve in curves)
							for (int i = 0; i <= 16; i++)
							{
								var p = curve.PointAt(i / 16d);
								sum += previous.x * p.y - previous.y * p.x;
								previous = p;
							}
						if (sum < 0)
						{
							Reverse(boundary);
							curves.Reverse();
							foreach (var curve in curves) curve.Reverse();
						}
					}
					// The first new face to use an edge becomes its primary face, the second its
					// secondary; a third use is non-manifold.
					for (int i = 0; i < boundary.Count; i++)
					{
						var use = boundary[i];
						if (use.Edge.PrimaryFace == null) use.Edge.SetPrimary(face, curves[i], use.Forward);
						else if (use.Edge.SecondaryFace == null) use.Edge.SetSecondary(face, curves[i], use.Forward);
						else throw new InvalidOperationException("nonmanifold boundary");
					}
				}
				face.Set(surface, entry.Value[0].Select(u => u.Edge).ToArray(), entry.Value.Skip(1)
					.Select(l => l.Select(u => u.Edge).ToArray()).ToArray(), false, true);
				face.CopyAttributes(old);
			}
			step = "strict validation";
			var shell = Shell.MakeShell(branchFaces.Values.ToArray(), false);
			shell.CopyAttributes(source);
			shell.RebindTopologyOwners();
			// Every edge with a curve must have two faces and run opposite ways in them.
			if (shell.Edges.Any(e => e.Curve3D != null && (e.SecondaryFace == null ||
				e.Forward(e.PrimaryFace) == e.Forward(e.SecondaryFace))))
				throw new InvalidOperationException("inconsistent edge ownership");
			if (!shell.CheckConsistency()) throw new InvalidOperationException("inconsistent shell");
			if (!BRepOffsetTrim.ValidateShellCandidate(shell, Tol, "sloping rib fillet", null, out var report))
				throw new InvalidOperationException("invalid shell: " + report);
			result = shell;

			void AddExtra(Face target, Edge edge)
			{
				if (!extra.TryGetValue(target, out var list)) extra[target] = list = new List<Edge>();
				list.Add(edge);
			}

			void Move(Edge edge, Vertex old, Vertex to)
			{
				if (edge == null) throw new InvalidOperationException("missing incident boundary");
				moved[(edge, old)] = to;
			}

			// Flips the ordered chain when its start is farther from old.Vertex1 than its end, so
			// the per-face reversal in the loop pass stays valid.
			void Replace(Edge old, Face target, Edge[] chain)
			{
				var ordered = Order(chain);
				if ((ordered[0].Start.Position | old.Vertex1.Position) > (ordered[^1].End.Position | old.Vertex1.Position))
					Reverse(ordered);
				replacement[(old, target)] = ordered;
			}

			// Attributes come from the rib without its remember marker; the strip is flipped to
			// agree with expectedNormal at the sample, and a ±π window around the sample becomes
			// its periodic branch.
			Face AddFace(ISurface strip, Face attributes, Edge[] boundary, GeoPoint sample, GeoVector expectedNormal)
			{
				var added = Face.Construct();
				added.CopyAttributes(attributes);
				added.UserData.Remove("RalveLin.RememberFace");
				added.UserData.Add("RalveLin.Fillet.SlopingRib", true);
				if (strip.GetNormal(strip.PositionOf(sample)) * expectedNormal < 0) strip.ReverseOrientation();
				surfaces[added] = strip;
				loops[added] = new List<List<Use>> { Order(boundary) };
				var uv = strip.PositionOf(sample);
				branches[added] = new BoundingRect(uv.x - Math.PI, uv.y - Math.PI, uv.x + Math.PI, uv.y + Math.PI);
				return added;
			}

			// Created on first request, so each unmoved source vertex yields one shared copy.
			Vertex Replacement(Edge edge, Vertex old)
			{
				if (moved.TryGetValue((edge, old), out var to)) return to;
				if (!originalVertices.TryGetValue(old, out to)) originalVertices[old] = to = new Vertex(old.Position);
				return to;
			}
		}
		catch (Exception ex) when (ex is not System.Threading.ThreadAbortException)
		{
			Trace(step + ": " + ex.Message);
			return false;
		}
		return true;

		Edge EdgeOf(ICurve curve, Vertex a, Vertex b) => new(curve, a, b);

		Edge LineOf(Vertex a, Vertex b) => EdgeOf(Line.TwoPoints(a.Position, b.Position), a, b);
	}

	/// <summary>
	/// Accepts one circular arc on a round boss whose axis is parallel to the rib normal, plus two
	/// lines to planes, exactly one of them convex: that is the slope, the other the vertical. Ramp
	/// and wall must be perpendicular to the rib and touch the boss at the arc's ends, and the rib
	/// edges at foot and bottom must lead to a round lower cylinder that the ramp touches and to a
	/// cap plane.
	/// </summary>
	private static bool Recognize(Face rib, Edge[] chain, out Side s)
	{
		s = null;
		var arcs = chain.Where(e => e.Curve3D is Ellipse c && c.IsCircle && c.IsArc &&
			e.OtherFace(rib)?.Surface is CylindricalSurface).ToArray();
		if (arcs.Length != 1) return false;
		var arcEdge = arcs[0];
		var boss = arcEdge.OtherFace(rib);
		var cylinder = (CylindricalSurface)boss.Surface;
		var normal = ((PlaneSurface)rib.Surface).Normal.Normalized;
		if (!Precision.SameDirection(normal, cylinder.Axis, false) ||
			Math.Abs(cylinder.RadiusX - cylinder.RadiusY) > Tol) return false;
		var radialEdges = chain.Where(e => e != arcEdge).ToArray();
		if (radialEdges.Any(e => e.Curve3D is not Line || e.OtherFace(rib)?.Surface is not PlaneSurface)) return false;
		if (radialEdges.Count(SlopingRibFillet.Convex) != 1 || SlopingRibFillet.Convex(arcEdge)) return false;
		var slope = radialEdges.Single(SlopingRibFillet.Convex);
		var vertical = radialEdges.Single(e => e != slope);
		var peak = Common(arcEdge, slope);
		var shoulder = Common(arcEdge, vertical);
		if (peak == null || shoulder == null || peak == shoulder) return false;
		var foot = slope.Vertex1 == peak ? slope.Vertex2 : slope.Vertex1;
		var bottom = vertical.Vertex1 == shoulder ? vertical.Vertex2 : vertical.Vertex1;
		var ramp = slope.OtherFace(rib);
		var wall = vertical.OtherFace(rib);
		var slopeNormal = ((PlaneSurface)ramp.Surface).Normal.Normalized;
		var wallNormal = ((PlaneSurface)wall.Surface).Normal.Normalized;
		var down = (foot.Position - peak.Position).Normalized;
		var across = (bottom.Position - shoulder.Position).Normalized;
		// Boss axis point level with the peak; the unit direction from it to peak or shoulder must
		// match the plane normal to within 1e-8.
		var centre = cylinder.Location + (peak.Position - cylinder.Location) * normal * normal;
		if (Math.Abs(normal * slopeNormal) > 1e-8 || Math.Abs(normal * wallNormal) > 1e-8 ||
			(peak.Position - centre).Normalized * slopeNormal < .99999999 ||
			(shoulder.Position - centre).Normalized * wallNormal < .99999999) return false;
		var lower = rib.Edges.Where(e => e != slope && (e.Vertex1 == foot || e.Vertex2 == foot)).ToArray();
		var lowerStrip = rib.Edges.Where(e => e != vertical && (e.Vertex1 == bottom || e.Vertex2 == bottom)).ToArray();
		// Requiring cap.Normal·across of at least 1e-4 keeps the division in WallPoint away from
		// zero.
		if (lower.Length != 1 || lowerStrip.Length != 1 ||
			lower[0].OtherFace(rib)?.Surface is not CylindricalSurface lowerCylinder ||
			lowerStrip[0].OtherFace(rib)?.Surface is not PlaneSurface cap ||
			!Precision.SameDirection(lowerCylinder.Axis, normal, false) ||
			Math.Abs(lowerCylinder.RadiusX - lowerCylinder.RadiusY) > Tol ||
			Math.Abs(cap.Normal * across) < .0001) return false;
		// Foot's offset from the lower axis, minus its component along n, must point along the
		// ramp normal, so the ramp touches the lower cylinder at foot.
		var foot0 = foot.Position - lowerCylinder.Location;
		foot0 -= foot0 * normal * normal;
		if (foot0.Normalized * slopeNormal < .99999999) return false;
		s = new Side
		{
			Rib = rib,
			Boss = boss,
			Ramp = ramp,
			Wall = wall,
			Lower = lower[0].OtherFace(rib),
			Cap = lowerStrip[0].OtherFace(rib),
			Arc = arcEdge,
			Slope = slope,
			Vertical = vertical,
			Peak = peak,
			Shoulder = shoulder,
			Foot = foot,
			Bottom = bottom,
			N = normal,
			M = slopeNormal,
			D = down,
			K = wallNormal,
			A = across,
			O = centre,
			R = cylinder.RadiusX
		};
		return true;
	}

	/// <summary>
	/// Shared vertex of two edges, or null.
	/// </summary>
	private static Vertex Common(Edge a, Edge b) => a.Vertex1 == b.Vertex1 || a.Vertex1 == b.Vertex2 ? a.Vertex1 :
		a.Vertex2 == b.Vertex1 || a.Vertex2 == b.Vertex2 ? a.Vertex2 : null;

	/// <summary>
	/// Convex when the cross product of the unit face normals at the midpoint points along the edge
	/// as seen from the primary face; requiring more than 0.9 also needs the normals between about
	/// 64 and 116 degrees apart.
	/// </summary>
	internal static bool Convex(Edge e)
	{
		var primary = e.PrimaryFace.Surface.GetNormal(e.PrimaryFace.Surface.PositionOf(e.Curve3D.PointAt(0.5))).Normalized;
		var secondary = e.SecondaryFace.Surface.GetNormal(e.SecondaryFace.Surface.PositionOf(e.Curve3D.PointAt(0.5))).Normalized;
		double sign = e.Forward(e.PrimaryFace) ? 1 : -1;
		return (primary ^ secondary) * (sign * e.Curve3D.DirectionAt(0.5).Normalized) > 0.9;
	}

	/// <summary>
	/// N rib normal, M ramp normal, D unit direction peak to foot, K wall normal, A unit direction
	/// shoulder to bottom, O boss axis point level with the peak, R boss radius.
	/// </summary>
	private sealed class Side
	{
		internal Face Rib, Boss, Ramp, Wall, Lower, Cap;
		internal Edge Arc, Slope, Vertical;
		internal Vertex Peak, Foot, Shoulder, Bottom;
		internal GeoVector N, M, D, K, A;
		internal GeoPoint O;
		internal double R;
	}

	/// <summary>
	/// An edge with the direction a loop traverses it; Start and End follow that direction.
	/// </summary>
	private sealed class Use
	{
		internal Edge Edge;
		internal bool Forward;
		internal Use(Edge e, bool f = true) { Edge = e; Forward = f; }
		internal Vertex Start => Forward ? Edge.Vertex1 : Edge.Vertex2;
		internal Vertex End => Forward ? Edge.Vertex2 : Edge.Vertex1;
	}

	/// <summary>
	/// Closed-form paths of a ball of radius r; t in [0, 1] is a quarter turn, angle = t·π/2.
	/// </summary>
	private sealed class Geometry
	{
		public double r, R;
		public GeoPoint axis;
		public GeoVector d, m, n;
		public GeoPoint o, p;
		public CylindricalSurface lower;
		public double length, travel;
		public PlaneSurface cap;
		public GeoVector a;
		public GeoPoint topCenter;
		public GeoVector k;
		/// <summary>
		/// For t &gt; 0, great-circle interpolation on the ball at Centre(t) from the ramp contact
		/// (u = 0) to the corner contact (u = 1); at t = 0 every u gives pendant, and coincident
		/// contacts return the first.
		/// </summary>
		internal GeoPoint Surface(double u, double t)
		{
			if (t == 0) return p - r * n;
			var c = Centre(t);
			var a1 = (RampPoint(t) - c) / r;
			var a2 = (Corner(t) - c) / r;
			var angle = Math.Acos(Math.Clamp(a1 * a2, -1, 1));
			return angle < 1e-8 ? c + r * a1 : c + r / Math.Sin(angle) * (Math.Sin((1 - u) * angle) * a1 + Math.Sin(u * angle) * a2);
		}

		/// <summary>
		/// For R = 4, r = 1 at t = 1: 2√8·sin(π/4) = 4 = travel, so the centre is axis + 4d + 2r·n.
		/// </summary>
		internal GeoPoint Centre(double t)
		{
			double angle = t * Math.PI / 2;
			return axis + 2 * Math.Sqrt(2 * r * (R + r * Math.Cos(angle))) * Math.Sin(angle / 2) * d + 2 * r * (Math.Cos(angle) * m + Math.Sin(angle) * n);
		}

		/// <summary>
		/// Equals p - r·n at t = 0 and lies in the rib plane at t = 1.
		/// </summary>
		internal GeoPoint RampPoint(double t)
		{
			double angle = t * Math.PI / 2;
			return Centre(t) - r * (Math.Cos(angle) * m + Math.Sin(angle) * n);
		}

		/// <summary>
		/// The ball point facing o, once the centre's offset from o loses its component along n.
		/// </summary>
		internal GeoPoint Corner(double t)
		{
			var c = Centre(t);
			var normal = c - o;
			normal -= normal * n * n;
			return c - r * normal.Normalized;
		}

		/// <summary>
		/// At t = 1 with length 10, lower radius 5 and r = 1: inside = 4.5 and h = 10 - 2·√4.5·√0.5
		/// = 7, which must exceed travel + Tol.
		/// </summary>
		internal GeoPoint LowerRamp(double t)
		{
			double angle = t * Math.PI / 2;
			var ramp = axis + r * (Math.Cos(angle) * m + Math.Sin(angle) * n);
			var half = Math.Sin(angle / 2);
			var inside = r * (lower.RadiusX - r * half * half);
			if (inside < 0) throw new InvalidOperationException("ramp misses lower cylinder");
			double h = length - 2 * Math.Sqrt(inside) * half;
			if (h <= travel + Tol) throw new InvalidOperationException("end trims overlap");
			return ramp + h * d;
		}

		/// <summary>
		/// Slides q along a until it meets the cap plane.
		/// </summary>
		internal GeoPoint WallPoint(GeoPoint q) => q + (cap.Location - q) * cap.Normal / (a * cap.Normal) * a;

		/// <summary>
		/// Quarter circle about topCenter from topCenter - r·n to topCenter - r·k, projected along
		/// a onto the cap.
		/// </summary>
		internal GeoPoint Cap(double t)
		{
			double angle = t * Math.PI / 2;
			return WallPoint(topCenter - r * (Math.Cos(angle) * n + Math.Sin(angle) * k));
		}
	}

	/// <summary>
	/// Degree-5 interpolation at count + 1 uniform parameters, checked at four times that density;
	/// count doubles from 16 to 256.
	/// </summary>
	private static BSpline FitCurve(Func<double, GeoPoint> point)
	{
		for (int count = 16; count <= 256; count *= 2)
		{
			double[] t = Enumerable.Range(0, count + 1).Select(i => (double)i / count).ToArray();
			var curve = BSpline.Construct();
			if (!curve.ThroughPoints(t.Select(point).ToArray(), 5, false, t)) throw new InvalidOperationException("curve interpolation");
			// Divide the interval by the denominator, rather than multiplying by its
			// reciprocal, so the sample is exactly 1.0 at the closing endpoint.
			double residual = Enumerable.Range(0, 4 * count + 1).Max(
				i => curve.PointAt(i / (4d * count)) | point(i / (4d * count)));
			Trace("curve fit count=" + count + " residual=" + residual.ToString("G8"));
			if (residual <= FitTol) return curve;
		}
		throw new InvalidOperationException("curve accuracy");
	}

	/// <summary>
	/// Writes to standard error only when the tracing environment variable is exactly "1".
	/// </summary>
	static void Trace(string message)
	{
		if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
			Console.Error.WriteLine("[SlopingRibFillet] " + message);
	}

	/// <summary>
	/// Starts at a vertex used by only one edge, or at the first edge's Vertex1 when none is, and
	/// always takes the first remaining edge touching the cursor.
	/// </summary>
	private static List<Use> Order(Edge[] edges)
	{
		var remaining = edges.ToList();
		var ordered = new List<Use>();
		var cursor = edges.SelectMany(e => new[] { e.Vertex1, e.Vertex2 }).GroupBy(v => v).Where(g => g.Count() == 1)
			.Select(g => g.Key).FirstOrDefault() ?? edges[0].Vertex1;
		while (remaining.Count > 0)
		{
			var edge = remaining.FirstOrDefault(e => e.Vertex1 == cursor || e.Vertex2 == cursor) ??
				throw new InvalidOperationException("disconnected chain");
			var use = new Use(edge, edge.Vertex1 == cursor);
			ordered.Add(use);
			cursor = use.End;
			remaining.Remove(edge);
		}
		return ordered;
	}

	/// <summary>
	/// Order and directions both flip, in place, so the chain stays connected.
	/// </summary>
	private static void Reverse(List<Use> list)
	{
		list.Reverse();
		foreach (var use in list) use.Forward = !use.Forward;
	}

	/// <summary>
	/// The second axis is the in-plane perpendicular to start turned toward end, and the sweep is
	/// the angle between them, so the arc runs the short way.
	/// </summary>
	private static ICurve CircleArc(GeoPoint center, GeoPoint from, GeoPoint to)
	{
		var start = from - center;
		var end = to - center;
		var normal = ((start ^ end) ^ start).Normalized;
		var major = start.Length * normal;
		var ellipse = Ellipse.Construct();
		ellipse.SetEllipseArcCenterAxis(center, start, major, 0, Math.Acos(Math.Clamp(start.Normalized * end.Normalized, -1, 1)));
		return ellipse;
	}

	/// <summary>
	/// Each row v &gt; 0 is interpolated in u, then each pole column in v, with row 0 standing for
	/// the collapse point(0, 0); span doubles from 8 to 64 and residuals are checked on a
	/// twice-denser grid.
	/// </summary>
	private static NurbsSurface FitSurface(Func<double, double, GeoPoint> point)
	{
		for (int span = 8; span <= 64; span *= 2)
		{
			int nu = span + 1, nv = 2 * span + 1;
			double[] u = Enumerable.Range(0, nu).Select(i => (double)i / (nu - 1)).ToArray();
			double[] v = Enumerable.Range(0, nv).Select(i => (double)i / (nv - 1)).ToArray();
			var rows = new BSpline[nv];
			for (int j = 1; j < nv; j++)
			{
				rows[j] = BSpline.Construct();
				if (!rows[j].ThroughPoints(u.Select(t => point(t, v[j])).ToArray(), 5, false, u))
					throw new InvalidOperationException("surface U interpolation");
			}
			// Pole count and u knots are taken from the last row, because row 0 was never built.
			int cols = rows[^1].Poles.Length;
			var polar = new BSpline[cols];
			for (int i = 0; i < cols; i++)
			{
				polar[i] = BSpline.Construct();
				var values = rows.Select((r, j) => j == 0 ? point(0, 0) : r.Poles[i]).ToArray();
				if (!polar[i].ThroughPoints(values, 5, false, v))
					throw new InvalidOperationException("surface V interpolation");
			}
			int count = polar[0].Poles.Length;
			var poles = new GeoPoint[cols, count];
			var weights = new double[cols, count];
			for (int i = 0; i < cols; i++)
				for (int j = 0; j < count; j++)
				{
					poles[i, j] = polar[i].Poles[j];
					weights[i, j] = 1;
				}
			var surface = new NurbsSurface(poles, weights, rows[^1].Knots, polar[0].Knots,
				rows[^1].Multiplicities, polar[0].Multiplicities, 5, 5, false, false);
			double worst = 0;
			for (int i = 0; i <= 2 * span; i++)
				for (int j = 0; j <= 4 * span; j++)
				{
					double a = i / (2d * span), b = j / (4d * span);
					worst = Math.Max(worst, surface.PointAt(new GeoPoint2D(a, b)) | point(a, b));
				}
			Trace("corner fit grid=" + nu + "x" + nv + " residual=" + worst.ToString("G8"));
			if (worst <= FitTol) return surface;
		}
		throw new InvalidOperationException("surface accuracy");
	}
}
