/*
 * Rebuilds closed shells for cylindrical fillets on bosses and supplies the helper tests those
 * rebuilds rely on. The concave-boss path drops the planar floor, the side faces and optionally
 * one boss end face from the source shell. It adds fillet faces along the path, a floor whose boss
 * hole is replaced, an optional rebuilt end face and ruled side walls, then sews the result. The
 * cap path first checks that the new cap boundary lies on the cap plane within the original cap,
 * then rebuilds the cap and side walls, sews the shell and checks its orientation. The remaining
 * static methods classify surfaces, measure point-to-surface distances with double.MaxValue
 * meaning unusable, pair and orient boundaries, and trim a rail to its vertices.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.LinearAlgebra.Solvers;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
		/// <summary>
		/// Returns the rebuilt shell and the absolute area of the new floor hole; every failure
		/// goes through ConcaveBossShellFailure and returns (null, double.MinValue).
		/// </summary>
		private static (Shell, double) TryMakeConcaveCylindricalFilletBossShell(GeoVector candidateFloorOutward, ref PendingCylindricalBossFilletContext pending)
{
    // A zero vector is rejected before Norm because it has no direction to normalise.
    if (candidateFloorOutward.IsNullVector()) return ConcaveBossShellFailure("null floor direction");
    candidateFloorOutward.Norm();
    List<Face> faces = new List<Face>();
    Face[] srcFaces = pending.toRound.Faces;
    // Variable-section mode needs the pending flag and exactly one boss end face; with any other
    // count the end faces stay in the shell unchanged.
    bool useVariableSection = pending.needsVariableBossSections && pending.bossEndFaces.Count == 1;
    for (int i = 0; i < srcFaces.Length; i++)
    {
        Face f = srcFaces[i];
        bool isSide = pending.sideFaces.Contains(f);
        bool isBossEnd = useVariableSection && pending.bossEndFaces.Contains(f);
        // These faces are left out because the rebuilt floor, ruled side walls and, in variable
        // mode, the moved end face replace them below; the floor is matched by reference, the
        // others through Contains.
        if (ReferenceEquals(f, pending.planeFace) || isSide || isBossEnd) continue;
        faces.Add(f);
    }
    List<ICurve> floorBoundary; List<Edge> floorEdges; List<ICurve> sweepPath; List<ICurve> trailingPath;
    // Appends the fillet faces to faces and returns the floor boundary, the sweep path and the
    // trailing path used below; a false result aborts this candidate.
    if (!AddBossFilletFacesAlongPath(
            faces, pending.path, candidateFloorOutward, pending.bossDirection, pending.radius, pending.basePlane,
            out floorBoundary, out floorEdges, out sweepPath, out trailingPath, useVariableSection)) return ConcaveBossShellFailure("fillet face path failed");
    Curve2D.ICurve2D[] floorBoundary2D = new Curve2D.ICurve2D[floorBoundary.Count];
    for (int i = 0; i < floorBoundary.Count; ++i)
    {
        // Each 3D floor boundary curve is mapped into the 2D parameter space of the floor plane,
        // and one failed projection aborts the whole candidate.
        floorBoundary2D[i] = pending.planeSurface.GetProjectedCurve(floorBoundary[i], 0);
        if (floorBoundary2D[i] == null) return ConcaveBossShellFailure("floor boundary projection failed");
    }
    Border offsetHole = Border.FromUnorientedList(floorBoundary2D, true);
    if (offsetHole == null) return ConcaveBossShellFailure("offset hole construction failed");
    // The absolute value makes the reported area independent of the border's orientation.
    double area = Math.Abs(offsetHole.Area);
    Border[] borders = new Border[pending.originalHoles.Length];
    // Only the hole at bossHoleIndex becomes the offset hole; the other holes are cloned so the
    // new floor holds its own copies.
    for (int i = 0; i < pending.originalHoles.Length; ++i) borders[i] = i == pending.bossHoleIndex ? offsetHole : pending.originalHoles[i].Clone();
    // Keep the original outline of the planar face and replace only the fillet hole.
    Face floor = Face.MakeFace(new PlaneSurface(pending.basePlane), new SimpleShape(pending.planeFace.Area.Outline.Clone(), borders));
    if (floor == null) return ConcaveBossShellFailure("support face rebuild failed");
    faces.Add(floor);
    // The fallback top curve for a side wall is the path curve moved bossHeight along
    // bossDirection; for example, height 10 along (0,0,1) shifts it 10 in z.
    ModOp translation = ModOp.Translate(pending.bossHeight * pending.bossDirection);
    // trailingPath sets the loop counts below, and sweepPath is read with the same index, so it
    // must have at least as many entries.
    ICurve[] path = trailingPath.ToArray();
    if (useVariableSection)
    {
        Face oldEnd = pending.bossEndFaces.FirstOrDefault();
        PlaneSurface oldEndSurface = oldEnd?.Surface as PlaneSurface;
        // The end face is rebuilt on the old end plane, so only a planar end face can be handled.
        if (oldEndSurface == null) return ConcaveBossShellFailure("boss end face is not planar");
        Curve2D.ICurve2D[] endBoundary = new Curve2D.ICurve2D[path.Length];
        for (int i = 0; i < path.Length; ++i)
        {
            // An existing boss end curve that matches the path curve within bossEndTolerance is
            // preferred; the translated path curve is used only when none matches.
            ICurve endCurve = FindWallEndCurveForPathCurve(path[i], pending.bossEndCurves, pending.bossEndTolerance);
            if (endCurve == null) endCurve = path[i].CloneModified(translation);
            endBoundary[i] = oldEndSurface.GetProjectedCurve(endCurve, 0);
            if (endBoundary[i] == null) return ConcaveBossShellFailure("boss end projection failed");
        }
        Border endOutline = Border.FromUnorientedList(endBoundary, true);
        // An outline whose area is at most Precision.eps counts as degenerate and is rejected.
        if (endOutline == null || Math.Abs(endOutline.Area) <= Precision.eps) return ConcaveBossShellFailure("boss end outline failed");
        // The moved end face has only an outline and no holes.
        Face movedEnd = Face.MakeFace(new PlaneSurface(oldEndSurface.Plane), new SimpleShape(endOutline));
        if (movedEnd == null) return ConcaveBossShellFailure("boss end face rebuild failed");
        faces.Add(movedEnd);
    }
    for (int i = 0; i < path.Length; ++i)
    {
        // The sweep curve is cloned so that Reverse below leaves the sweepPath entry unchanged.
        ICurve prior = sweepPath[i].Clone();
        // Picks the orientation with the smaller sum of endpoint distances; if prior runs A→B and
        // the path curve runs from near B to near A, reversed is small, direct is large, and prior
        // is flipped.
        double direct = (prior.StartPoint | path[i].StartPoint) + (prior.EndPoint | path[i].EndPoint);
        double reversed = (prior.EndPoint | path[i].StartPoint) + (prior.StartPoint | path[i].EndPoint);
        if (reversed < direct) prior.Reverse();
        ICurve trailing = FindWallEndCurveForPathCurve(path[i], pending.bossEndCurves, pending.bossEndTolerance);
        if (trailing == null) trailing = path[i].CloneModified(translation);
        // The ruled face between the fillet's trailing edge and the top curve becomes the side
        // wall.
        bool sideOk = AddRuledFaceBetweenCurvesForIxviTo(faces, prior, trailing);
        if (!sideOk) return ConcaveBossShellFailure("side face rebuild failed");
    }
    Shell shell = Shell.MakeShell(faces.ToArray(), true);
    if (useVariableSection)
        SynchronizeVariableFilletSideBoundariesForIxviTo(shell, pending.radius);
    bool topologyCompleted = false;
    try
    {
        // Sewing runs in stages: a plain connect first, then tolerance pairing limited to edges
        // whose faces share a surface owner, working only on the edges still open.
        if (shell != null && shell.OpenEdges.Length > 0)
        {
            shell.TryConnectOpenEdges();
            if (shell.OpenEdges.Length > 0)
            {
                Edge[] firstOpen = shell.OpenEdges;
                // The tolerance is the larger of ten times the geometry tolerance and radius·1e-4;
                // with tolerance 1e-6 and radius 5 this is max(1e-5, 5e-4) = 5e-4.
                double bTolerance = Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-4);
                topologyCompleted = TryConnectOpenEdgePairsWithTolerance(shell, bTolerance, allowDifferentSurfaceOwners: false, firstOpen, repairApproximateSpline: false, enforceBestFitOrientation: true, requireComplexOwner: false);
                // After pairing, vertices are merged by position and the edge cache is cleared so
                // OpenEdges is recomputed; one more pairing pass then handles any edges still
                // open.
                if (topologyCompleted)
                {
                    NormalizeFaceVerticesByPosition(shell.Faces, Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-4));
                    shell.ClearEdgeCache();
                    Edge[] stillOpen = shell.OpenEdges;
                    if (stillOpen.Length > 0)
                    {
                        TryConnectOpenEdgePairsWithTolerance(shell, Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-4), allowDifferentSurfaceOwners: false, stillOpen, repairApproximateSpline: false, enforceBestFitOrientation: true, requireComplexOwner: false);
                        NormalizeFaceVerticesByPosition(shell.Faces, Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-4));
                        shell.ClearEdgeCache();
                    }
                }
            }
        }
    }
    catch { shell = null; }

    // An exception during sewing leaves shell null. Open edges reject the shell only when the
    // pairing pass did not report completion.
    if (shell == null || (!topologyCompleted && shell.OpenEdges.Length > 0))
    {
        return ConcaveBossShellFailure("rebuilt shell has open edges=" + (shell == null ? "null" : shell.OpenEdges.Length.ToString()));
    }
    // Vertices are recalculated only on the path without a completed pairing pass, and any
    // exception there is ignored.
    if (!topologyCompleted)
    {
        try
        {
            shell.RecalcVertices();
        }
        catch
        {
        }
    }
    return (shell, area);
}

/// <summary>
/// Writes the reason to standard error only when the environment variable is exactly "1"; the
/// double.MinValue area marks the candidate as unusable.
/// </summary>
internal static (Shell shell, double area) ConcaveBossShellFailure(string reason)
{
    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
        Console.Error.WriteLine("[RoundEdges concave-boss] build rejected: " + reason);
    return (null, double.MinValue);
}
/// <summary>
/// Returns the rebuilt shell with the area of the face-building cap outline, or (null,
/// double.MaxValue) through the local ShellFailure.
/// </summary>
private static (Shell shell, double area) TryMakeCylindricalFilletCapShell(GeoVector candidateCapInward, ref PendingCapFilletContext pending)
		{
			if (candidateCapInward.IsNullVector())
				return ShellFailure("null cap inward");

			candidateCapInward.Norm();
			List<Face> faces = new List<Face>();
			// The planar cap face and the side faces are dropped; a rebuilt cap and ruled walls
			// take their place.
			foreach (Face f in pending.toRound.Faces)
			{
				bool isSide = pending.sideFaces.Contains(f);
				if (ReferenceEquals(f, pending.planeFace) || isSide) continue;
				faces.Add(f);
			}

			List<ICurve> capBoundary;
			List<Edge> capEdges;
			if (!AddBossFilletFacesAlongPath(
					faces, pending.path, candidateCapInward, pending.wallDirection, pending.radius,
					pending.capPlane, out capBoundary, out capEdges))
				return ShellFailure("fillet face path failed");

			// Each boundary curve is sampled at parameters 0, 0.25, 0.5, 0.75 and 1. Every sample
			// must lie near the cap plane and not be outside or on an open border of the original
			// cap, and at least one sample overall must be strictly inside.
			bool capInside = false;
			for (int i = 0; i < capBoundary.Count; ++i)
			{
				ICurve boundary = capBoundary[i];
				for (int sample = 0; sample <= 4; ++sample)
				{
					GeoPoint p = boundary.PointAt(sample / 4.0);
					double d = Math.Abs(pending.capPlane.Distance(p));
					// With geometry tolerance 1e-5 and radius 2, the allowance is max(1e-4, 2e-6)
					// = 1e-4.
					if (d > Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-6))
						return ShellFailure("cap boundary is off plane");
					Border.Position pos = pending.planeFace.Area.GetPosition(pending.planeSurface.PositionOf(p), Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-6));
					if (pos == Border.Position.Outside || pos == Border.Position.OpenBorder)
						return ShellFailure("cap boundary outside original cap");
					if (pos == Border.Position.Inside) capInside = true;
				}
			}
			if (!capInside) return ShellFailure("cap boundary has no inside point");

			Curve2D.ICurve2D[] boundary2D = new Curve2D.ICurve2D[capBoundary.Count];
			for (int i = 0; i < capBoundary.Count; ++i)
			{
				boundary2D[i] = pending.planeSurface.GetProjectedCurve(capBoundary[i], 0);
				if (boundary2D[i] == null)
					return ShellFailure("cap boundary projection failed");
			}
			Border newOutline = Border.FromUnorientedList(boundary2D, true);
			if (newOutline == null)
				return ShellFailure("cap outline construction failed");

			double newArea = Math.Abs(newOutline.Area);
			// The new cap may exceed the original only by max(relative 1e-6, tolerance²); an
			// original area of 100 with tolerance 1e-3 gives a limit of 100 + max(1e-4, 1e-6) =
			// 100.0001.
			double areaLimit = pending.originalCapArea + Math.Max(pending.originalCapArea * 1e-6, pending.geometryTolerance * pending.geometryTolerance);
			if (newArea > areaLimit)
				return ShellFailure("cap area too large");

			Border capBoundaryForFace = newOutline;
			double capFaceArea = newArea;
			// When there are fewer than three curves, the outline is rebuilt from split edges, at
			// least three are required, and the same area limit is checked again.
			if (capBoundary.Count < 3)
			{
				// With fewer than three boundary curves, rebuild the cap from split boundary edges.
				Edge[] stableCapEdges = SplitBoundaryEdgesForStablePlanarCap(capEdges, pending.geometryTolerance);
				if (stableCapEdges == null || stableCapEdges.Length < 3)
					return ShellFailure("stable cap edge split failed");
				Curve2D.ICurve2D[] stable2D = new Curve2D.ICurve2D[stableCapEdges.Length];
				for (int i = 0; i < stableCapEdges.Length; ++i)
				{
					stable2D[i] = pending.planeSurface.GetProjectedCurve(stableCapEdges[i].Curve3D, 0);
					if (stable2D[i] == null)
						return ShellFailure("rebuilt cap projection failed");
				}
				Border stableOutline = Border.FromUnorientedList(stable2D, true);
				if (stableOutline == null || Math.Abs(stableOutline.Area) <= Precision.eps)
					return ShellFailure("rebuilt cap outline failed");
				double stableArea = Math.Abs(stableOutline.Area);
				areaLimit = pending.originalCapArea + Math.Max(pending.originalCapArea * 1e-6, pending.geometryTolerance * pending.geometryTolerance);
				if (stableArea > areaLimit)
					return ShellFailure("rebuilt cap area too large");
				capBoundaryForFace = stableOutline;
				capFaceArea = stableArea;
			}

			// The cap face is built on the cap plane from a single outline with no holes.
			Face capFace = Face.MakeFace(new PlaneSurface(pending.capPlane), new SimpleShape(capBoundaryForFace));
			if (capFace == null)
				return ShellFailure("rebuilt cap face failed");
			faces.Add(capFace);

			// The inner wall curve is the path moved by the radius along wallDirection; the outer
			// curve is a matching wall end curve, or the path moved by wallHeight when none
			// matches.
			ModOp capInwardTranslation = ModOp.Translate(pending.radius * pending.wallDirection);
			ModOp outerTranslation = ModOp.Translate(pending.wallHeight * pending.wallDirection);
			ICurve[] path = pending.path.Curves;
			for (int i = 0; i < path.Length; ++i)
			{
				ICurve outer = FindWallEndCurveForPathCurve(path[i], pending.wallEndCurves, pending.wallEndTolerance);
				if (outer == null)
				outer = path[i].CloneModified(outerTranslation);
				ICurve inner = path[i].CloneModified(capInwardTranslation);
				if (!AddRuledFaceBetweenCurvesForIxviTo(faces, inner, outer))
					return ShellFailure("side wall rebuild failed");
			}
			// Analytic faces are joined first with a much tighter tolerance, radius·1e-8, before
			// the shell is sewn.
			TryConnectAnalyticSharedEdges(faces.ToArray(), Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-8), null);
			Shell result = Shell.MakeShell(faces.ToArray(), false);
			// Unlike the concave path, pairing here may join edges whose faces have different
			// surface owners, and it considers all open edges because null is passed.
			try { result.RecalcVertices(); result.TryConnectOpenEdges(); TryConnectOpenEdgePairsWithTolerance(result, Math.Max(pending.geometryTolerance * 10.0, pending.radius * 1e-4), allowDifferentSurfaceOwners: true, null, repairApproximateSpline: false, enforceBestFitOrientation: true, requireComplexOwner: false); }
			catch { result = null; }
			// Open edges at poles are ignored; any other open edge rejects the shell.
			if (result == null || result.OpenEdgesExceptPoles.Length != 0)
			{
				// The trace lists each open edge's curve type, endpoints, vertex positions and the
				// surface type of each adjacent face with its index in faces, which is -1 when the
				// face is not in that list.
				if (result != null && Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
				{
					var open = result.OpenEdgesExceptPoles;
					for (int i = 0; i < open.Length; ++i)
					{
						Edge e = open[i];
						ICurve c = e?.Curve3D;
						Face primary = e?.PrimaryFace;
						Face secondary = e?.SecondaryFace;
						Console.Error.WriteLine("[RoundEdges top-boss] open[" + i + "] " + (c == null ? "curve=null" : c.GetType().Name + " " + c.StartPoint.ToString() + " -> " + c.EndPoint.ToString()) + " vertices=" + (e?.Vertex1?.Position.ToString() ?? "null") + " -> " + (e?.Vertex2?.Position.ToString() ?? "null") + " primary=" + (primary?.Surface?.GetType().Name ?? "null") + "#" + faces.IndexOf(primary) + " secondary=" + (secondary?.Surface?.GetType().Name ?? "null") + "#" + faces.IndexOf(secondary));
					}
				}
				return ShellFailure("rebuilt shell open=" + (result == null ? "null" : result.OpenEdgesExceptPoles.Length.ToString()));
			}
			// Exceptions from recalculating vertices and asserting outward orientation are
			// ignored; the consistency checks below decide whether the shell is accepted.
			try { result.RecalcVertices(); } catch { }
			try { result.AssertOutwardOrientation(); } catch { }

			bool orientationCorrected = false;
			// Any face that fails its own consistency check is reversed, vertices are recalculated
			// if a face was flipped, and the whole shell must then pass its check.
			foreach (Face oriented in result.Faces)
			{
				if (!oriented.CheckConsistency())
				{
					oriented.ReverseOrientation();
					orientationCorrected = true;
				}
			}
			if (orientationCorrected)
			{
				try { result.RecalcVertices(); } catch { }
			}
			if (!result.CheckConsistency()) return ShellFailure("rebuilt shell inconsistent");
			return (result, capFaceArea);

			(Shell shell, double area) ShellFailure(string reason)
			{
				// The trace also prints the candidate inward direction; the double.MaxValue area
				// marks the candidate as unusable.
				if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
					Console.Error.WriteLine("[RoundEdges top-boss] candidate rejected: " + reason + " inward=" + candidateCapInward.ToString());
				return (null, double.MaxValue);
			}
		}

		internal static bool IsSupplementaryCylindricalChamferSurface(Face face)
		{
			// A null face or a null surface yields false, because both type tests fail.
			return face?.Surface is RuledSurface || face?.Surface is GeneralSweptCurve;
		}

		internal static bool ShellHasSupplementaryCylindricalChamferSurface(Shell shell)
		{
			if (shell == null) return false;
			foreach (Face f in shell.Faces)
				if (IsSupplementaryCylindricalChamferSurface(f)) return true;
			return false;
		}

		/// <summary>
		/// Returns true as soon as one non-null edge joins a linear-extrusion surface to a plane,
		/// on either side.
		/// </summary>
		internal static bool SelectionProvidesExactCylindricalChamferSurface(Edge[] selectedEdges)
		{
			if (selectedEdges == null) return false;
			for (int i = 0; i < selectedEdges.Length; ++i)
			{
				Edge e = selectedEdges[i];
				if (e == null) continue;
				bool primaryCylinder = e.PrimaryFace?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion;
				bool secondaryCylinder = e.SecondaryFace?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion;
				bool primaryPlane = e.PrimaryFace?.Surface is PlaneSurface;
				bool secondaryPlane = e.SecondaryFace?.Surface is PlaneSurface;
				if ((primaryCylinder && secondaryPlane) || (secondaryCylinder && primaryPlane)) return true;
			}
			return false;
		}

		/// <summary>
		/// Same test as the extrusion version, but the curved side must implement ICylinder.
		/// </summary>
		internal static bool SelectionProvidesExactCircularCylinderChamferSurface(Edge[] selectedEdges)
		{
			if (selectedEdges == null) return false;
			for (int i = 0; i < selectedEdges.Length; ++i)
			{
				Edge e = selectedEdges[i];
				if (e == null) continue;
				bool primaryCylinder = e.PrimaryFace?.Surface is ICylinder;
				bool secondaryCylinder = e.SecondaryFace?.Surface is ICylinder;
				bool primaryPlane = e.PrimaryFace?.Surface is PlaneSurface;
				bool secondaryPlane = e.SecondaryFace?.Surface is PlaneSurface;
				if ((primaryCylinder && secondaryPlane) || (secondaryCylinder && primaryPlane)) return true;
			}
			return false;
		}

		internal static bool ShellHasExtrudedCylinderSurface(Shell shell)
		{
			if (shell == null) return false;
			foreach (Face f in shell.Faces)
			{
				if (f?.Surface is RalveLin.GeoObject.SurfaceOfLinearExtrusion) return true;
			}
			return false;
		}


		/// <summary>
		/// A null plane, a thrown exception, NaN or infinity all give double.MaxValue, the sentinel
		/// that callers in this file test for.
		/// </summary>
		internal static double ConcaveBossPlanarDistance(PlaneSurface plane, GeoPoint point)
		{
			if (plane == null) return double.MaxValue;
			try
			{
				double distance = Math.Abs(plane.Plane.Distance(point));
				return double.IsNaN(distance) || double.IsInfinity(distance) ? double.MaxValue : distance;
			}
			catch { return double.MaxValue; }
		}

		/// <summary>
		/// For a general surface the point is projected to uv and the distance is taken to the
		/// surface point there; planes use the plane distance directly.
		/// </summary>
		internal static double ConcaveBossSurfaceDistance(ISurface surface, GeoPoint point)
		{
			if (surface == null) return double.MaxValue;
			try
			{
				if (surface is PlaneSurface plane) return ConcaveBossPlanarDistance(plane, point);
				GeoPoint2D uv = surface.PositionOf(point);
				double distance = surface.PointAt(uv) | point;
				return double.IsNaN(distance) || double.IsInfinity(distance) ? double.MaxValue : distance;
			}
			catch { return double.MaxValue; }
		}

		/// <summary>
		/// The contact must exist at v0, at the midpoint and at v1 for this u; the &amp;&amp; stops
		/// at the first failure, and only these three v values are tested.
		/// </summary>
		private static bool ConcaveBossSectionContactAlwaysExists(double u, ISurface support, ref ConcaveBossSectionContext pending)
		{
			GeoPoint2D uv;
			return pending.rolling.TryGetContactParameter(u, pending.v0, support, out uv) &&
				pending.rolling.TryGetContactParameter(u, (pending.v0 + pending.v1) * 0.5, support, out uv) &&
				pending.rolling.TryGetContactParameter(u, pending.v1, support, out uv);
		}

		/// <summary>
		/// Takes nine samples at parameters 0, 1/8, …, 1, lifts each through the fillet surface and
		/// returns the largest distance; any unusable sample makes the whole result
		/// double.MaxValue.
		/// </summary>
		private static double ConcaveBossBoundaryToSurfaceDistance(Curve2D.ICurve2D boundary, ISurface supportSurface, ref ConcaveBossSectionContext pending)
		{
			double maximum = 0.0;
			const int samples = 8;
			for (int index = 0; index <= samples; ++index)
			{
				double parameter = index / (double)samples;
				GeoPoint railPoint = pending.fillet.Surface.PointAt(boundary.PointAt(parameter));
				double distance = ConcaveBossSurfaceDistance(supportSurface, railPoint);
				if (!double.IsFinite(distance) || distance == double.MaxValue) return double.MaxValue;
				maximum = Math.Max(maximum, distance);
			}
			return maximum;
		}

		/// <summary>
		/// Compares both ways of assigning the boundaries to the faces. With firstPrimary 0.01 and
		/// secondSecondary 0.02, variant A is 0.03; with secondPrimary 0.5 and firstSecondary 0.4,
		/// variant B is 0.9. So firstIsPrimary is true and score is 0.03, and a tie favours the
		/// first boundary.
		/// </summary>
		private static bool ChooseConcaveBossBoundaryOrder(Curve2D.ICurve2D first, Curve2D.ICurve2D second, out double score, out bool firstIsPrimary, ref ConcaveBossSectionContext pending)
		{
			score = double.MaxValue; firstIsPrimary = true;
			double firstPrimary = ConcaveBossBoundaryToSurfaceDistance(first, pending.primaryFace.Surface, ref pending);
			double secondPrimary = ConcaveBossBoundaryToSurfaceDistance(second, pending.primaryFace.Surface, ref pending);
			double firstSecondary = ConcaveBossBoundaryToSurfaceDistance(first, pending.secondaryFace.Surface, ref pending);
			double secondSecondary = ConcaveBossBoundaryToSurfaceDistance(second, pending.secondaryFace.Surface, ref pending);
			if (firstPrimary == double.MaxValue || secondPrimary == double.MaxValue || firstSecondary == double.MaxValue || secondSecondary == double.MaxValue) return false;
			double variantA = firstPrimary + secondSecondary;
			double variantB = secondPrimary + firstSecondary;
			firstIsPrimary = variantA <= variantB;
			score = Math.Min(variantA, variantB);
			return double.IsFinite(score);
		}
		/// <summary>
		/// The tangent point starts as the surface point at the centre's projected uv. On a cone,
		/// each perpendicular foot is tried and kept if its distance to the centre is closer to
		/// |expectedRadius|. The point is rejected if it lies within max(|expectedRadius|·1e-3,
		/// 1000·eps) of the centre.
		/// </summary>
		internal static bool TryGetSphericalRoundingTangentPoint(Face supportFace, GeoPoint center, double expectedRadius, out GeoPoint tangentPoint)
		{
			tangentPoint = GeoPoint.Origin;
			if (supportFace?.Surface == null) return false;
			try
			{
				GeoPoint2D uv = supportFace.Surface.PositionOf(center);
				tangentPoint = supportFace.Surface.PointAt(uv);
				if (supportFace.Surface is ConicalSurface)
				{
					// On a cone, prefer the perpendicular foot whose distance best matches the expected radius.
					GeoPoint2D[] projected = supportFace.Surface.PerpendicularFoot(center);
					double distance = Math.Abs((tangentPoint | center) - Math.Abs(expectedRadius));
					foreach (GeoPoint2D point2 in projected)
					{
						GeoPoint candidate = supportFace.Surface.PointAt(point2);
						double candidateDistance = Math.Abs((candidate | center) - Math.Abs(expectedRadius));
						if (candidateDistance < distance)
						{
							distance = candidateDistance;
							tangentPoint = candidate;
						}
					}
				}
				double radius = tangentPoint | center;
				double floor = Math.Max(Math.Abs(expectedRadius) * 1e-3, Precision.eps * 1000.0);
				if (radius <= floor) return false;
				return true;
			}
			catch (Exception) { return false; }
		}
		/// <summary>
		/// Trims a copy of the authoritative rail, or of the provisional edge curve, to the span
		/// between the provisional vertices. Parameters snap to 0 or 1 when an endpoint coincides,
		/// and out-of-range parameters are clamped when the end is within 20·pairTolerance. When u0
		/// &gt; u1 the curve is trimmed and reversed, so the result always runs from Vertex1 to
		/// Vertex2.
		/// </summary>
		private static ICurve GetExactBossPathTrimmedToProvisionalVertices(ref ConcaveBossSharpEdgeRecord sourceContext, ref BossPathTrimFailure failure)
		{
			ICurve authoritative = sourceContext.authoritativeCurve3D ?? sourceContext.provisionalEdge.Curve3D;
			ICurve path = authoritative == null ? null : authoritative.Clone();
			if (path == null)
			{
				failure.curveIntervalFailure = "provisional rail curve missing";
				return null;
			}

			double u0 = path.PositionOf(sourceContext.provisionalEdge.Vertex1.Position, 0.0);
			double u1 = path.PositionOf(sourceContext.provisionalEdge.Vertex2.Position, 1.0);
			if ((path.StartPoint | sourceContext.provisionalEdge.Vertex1.Position) <= Precision.eps * 0.1) u0 = 0.0;
			if ((path.EndPoint | sourceContext.provisionalEdge.Vertex2.Position) <= Precision.eps * 0.1) u1 = 1.0;
			if (!double.IsFinite(u0) || !double.IsFinite(u1))
			{
				failure.curveIntervalFailure = "provisional rail vertex parameter missing";
				return null;
			}
			// A pairTolerance of 1e-4 gives an allowance of 2e-3 for how far a vertex may be from
			// the rail.
			double allowedRailOffset = failure.pairTolerance * 20.0;
			if ((path.PointAt(u0) | sourceContext.provisionalEdge.Vertex1.Position) > allowedRailOffset ||
				(path.PointAt(u1) | sourceContext.provisionalEdge.Vertex2.Position) > allowedRailOffset)
			{
				failure.curveIntervalFailure = "provisional rail does not contain its vertices";
				return null;
			}
			if (u0 < 0.0 && (path.StartPoint | sourceContext.provisionalEdge.Vertex1.Position) <= allowedRailOffset) u0 = 0.0;
			if (u0 > 1.0 && (path.EndPoint | sourceContext.provisionalEdge.Vertex1.Position) <= allowedRailOffset) u0 = 1.0;
			if (u1 < 0.0 && (path.StartPoint | sourceContext.provisionalEdge.Vertex2.Position) <= allowedRailOffset) u1 = 0.0;
			if (u1 > 1.0 && (path.EndPoint | sourceContext.provisionalEdge.Vertex2.Position) <= allowedRailOffset) u1 = 1.0;
			if (u0 <= u1) path.Trim(u0, u1); else { path.Trim(u1, u0); path.Reverse(); }
			if ((path.StartPoint | sourceContext.provisionalEdge.Vertex1.Position) > allowedRailOffset ||
				(path.EndPoint | sourceContext.provisionalEdge.Vertex2.Position) > allowedRailOffset)
			{
				failure.curveIntervalFailure = "trimmed provisional rail endpoints mismatch vertices";
				return null;
			}
			return path;
		}
		/// <summary>
		/// Reverses the 2D curve in place when that brings its start closer to Vertex1. It accepts
		/// the curve when the summed endpoint distance is at most 20·pairTolerance.
		/// </summary>
		private static bool SideFaceContainsProvisionalEdge(Face face, Curve2D.ICurve2D curve, ref ConcaveBossSharpEdgeRecord sourceContext, ref BossPathTrimFailure failure)
		{
			GeoPoint direct0 = face.Surface.PointAt(curve.StartPoint);
			GeoPoint direct1 = face.Surface.PointAt(curve.EndPoint);
			double direct = (direct0 | sourceContext.provisionalEdge.Vertex1.Position) + (direct1 | sourceContext.provisionalEdge.Vertex2.Position);
			double reversed = (direct0 | sourceContext.provisionalEdge.Vertex2.Position) + (direct1 | sourceContext.provisionalEdge.Vertex1.Position);
			if (reversed < direct) { curve.Reverse(); direct = reversed; }
			return direct <= failure.pairTolerance * 20.0;
		}
		/// <summary>
		/// Returns the summed endpoint distance for the curve's current direction without reversing
		/// it, so the caller can rank faces.
		/// </summary>
		private static double DualSideFaceEdgeDistance(Face face, Curve2D.ICurve2D curve, ref ConcaveBossSharpEdgeRecord sourceContext)
		{
			GeoPoint p0 = face.Surface.PointAt(curve.StartPoint);
			GeoPoint p1 = face.Surface.PointAt(curve.EndPoint);
			return (p0 | sourceContext.provisionalEdge.Vertex1.Position) +
				(p1 | sourceContext.provisionalEdge.Vertex2.Position);
		}
		/// <summary>
		/// Parameters are packed near 0 and 1 so that deviation at the ends is caught. Both curves
		/// are evaluated at the same parameters, so their directions and parametrisations must
		/// correspond.
		/// </summary>
		private static double ExactBoundaryDeviation(Face face, Curve2D.ICurve2D curve, ref ExactBoundaryContext context)
		{
			if (face?.Surface == null || curve == null) return double.MaxValue;
			double maximum = 0.0;
			foreach (double parameter in new double[] { 0.0, 1e-9, 1e-7, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 0.9999999, 0.999999999, 1.0 })
				maximum = Math.Max(maximum, face.Surface.PointAt(curve.PointAt(parameter)) | context.exactBoundary.PointAt(parameter));
			return maximum;
		}

		/// <summary>
		/// Looks for a planar face other than the primary and secondary faces whose normal at the
		/// corner's projection is within about 25.8 degrees (|cos| ≥ 0.9, either sign) of the
		/// extrusion direction and that contains the corner. It returns the first face found, or
		/// null.
		/// </summary>
		private static Face FindRolledVertexCap(GeoPoint corner, ref RolledVertexSourceContext source, ref FilletBossFailure failure)
{
			GeoVector expected = failure.extrusion;
			if (expected.IsNullVector()) return null;
			expected.Norm();
			foreach (Face candidate in source.sourceShell.Faces)
			{
				if (candidate == null || ReferenceEquals(candidate, failure.primaryFace) || ReferenceEquals(candidate, failure.secondaryFace)) continue;
				if (!(candidate.Surface is PlaneSurface)) continue;
				GeoPoint2D uv = candidate.Surface.PositionOf(corner);
				GeoVector normal = candidate.Surface.GetNormal(uv);
				if (normal.IsNullVector()) continue;
				normal.Norm();
				if (Math.Abs(normal * expected) < 0.9) continue;
				if (FaceContainsPoint3D(candidate, corner, failure.localPrecision)) return candidate;
			}
			return null;
		}
    }
}
