/*
 * Projects closed outlines, built from selected curves, along a direction onto a B-rep face. It
 * then splits that face, or a chain of adjacent faces it spills onto, into the regions inside and
 * outside the projected outline, and can later offset the inside regions outward or inward into
 * bosses, pockets or through holes. Splitting runs from loop building through per-point projection
 * and B-spline fitting in the surface's UV space, then 2D shape booleans and finally ReplaceFace
 * on a cloned shell. Each public operation edits a clone and checks consistency, open edges and
 * strict validity before returning it. Inside regions carry ProjectedRegionMarker in their
 * UserData, and the offset step accepts only faces that have it.
 */
using System;
using System.Linq;
using RalveLin.Shapes;

#nullable disable
namespace RalveLin.GeoObject
{
  public static partial class ProjectCurvesToFace
  {
    /// <summary>
    /// UserData key set to true on faces inside a projected outline.
    /// ProjectedCurvesMatchMarkedBoundary reads it to recognise an outline that is already a face
    /// boundary, and TryOffsetProjectedRegions rejects faces that lack it.
    /// </summary>
    public const string ProjectedRegionMarker = "RalveLin.ProjectCurvesToFace.ProjectedRegion";

    /// <summary>
    /// Started when the type initializes, so trace timestamps count milliseconds from the first use
    /// of this class rather than from each call.
    /// </summary>
    private static readonly System.Diagnostics.Stopwatch traceClock =
      System.Diagnostics.Stopwatch.StartNew ();

    /// <summary>
    /// Writes a timestamped line to standard error, but only while the environment variable equals
    /// exactly "1". The variable is read again on every call, so tracing can be switched without a
    /// restart.
    /// </summary>
    private static void Trace (string message)
    {
      if (System.Environment.GetEnvironmentVariable ("IXVITO_PROJECT_TO_FACE_TRACE") == "1")
        System.Console.Error.WriteLine ("[ProjectToFace " + traceClock.ElapsedMilliseconds.ToString () + "ms] " + message);
    }

    /// <summary>
    /// Chooses which line hits TryProjectPoint may use, measured by the signed distance from the
    /// source point along the normalized direction.
    /// </summary>
    public enum ProjectionDirectionMode
    {
      /// <summary>
      /// No filtering: a hit in front of or behind the curve is allowed, and scoring prefers the
      /// smallest distance or the best continuity.
      /// </summary>
      Nearest,
      /// <summary>
      /// Rejects hits more than precision behind the source point, so the outline only travels
      /// forward along the direction.
      /// </summary>
      Positive,
      /// <summary>
      /// Mirror of Positive: rejects hits more than precision in front of the source point.
      /// </summary>
      Negative
    }

    /// <summary>
    /// Outcome of a successful split. Original is the untouched source root and Replacement is the
    /// cloned root, either a Solid or a bare Shell. The caller decides whether to swap Replacement
    /// into the model.
    /// </summary>
    public sealed class Result
    {
      internal Result (IGeoObject original, IGeoObject replacement, Shell shell,
        Face[] projectedFaces, ICurve[] projectedCurves)
      {
        Original = original;
        Replacement = replacement;
        ResultShell = shell;
        ProjectedFaces = projectedFaces;
        ProjectedCurves = projectedCurves;
      }

      public IGeoObject Original { get; }
      public IGeoObject Replacement { get; }
      /// <summary>
      /// The edited shell inside Replacement, not inside Original.
      /// </summary>
      public Shell ResultShell { get; }
      /// <summary>
      /// Faces lying inside the projected outline, each flagged with ProjectedRegionMarker. These
      /// are the inputs that TryOffsetProjectedRegions expects.
      /// </summary>
      public Face[] ProjectedFaces { get; }
      /// <summary>
      /// 3D SurfaceCurves on the target surfaces, one per projected source segment and face. They
      /// are used to detect an outline that already lies on marked face boundaries.
      /// </summary>
      public ICurve[] ProjectedCurves { get; }
    }

    /// <summary>
    /// One projected point. CurveParameter is the 0..1 position on the source segment and
    /// LineParameter is the signed distance travelled along the direction. Point and
    /// SurfaceParameter give the hit in 3D and in the face's UV space.
    /// </summary>
    private sealed class ProjectionSample
    {
      internal double CurveParameter;
      internal double LineParameter;
      internal GeoPoint Point;
      internal GeoPoint2D SurfaceParameter;
    }

    /// <summary>
    /// Projection of all loops onto one face. Inside and Outside are the face area intersected
    /// with, and minus, the projected area in the face's UV space.
    /// </summary>
    private sealed class FaceProjection
    {
      internal Face Face;
      internal CompoundShape Inside;
      internal CompoundShape Outside;
      internal System.Collections.Generic.List<ICurve> ProjectedCurves;
    }

    /// <summary>
    /// Tries the single-face split first, which needs every projected point inside the target face.
    /// If that fails, it falls back to tracing the projection across adjacent faces. Only the
    /// multi-face result is passed through UnifyProjectedRegions.
    /// </summary>
    public static bool TrySplit (System.Collections.Generic.IEnumerable<ICurve> selectedCurves,
      Face targetFace, GeoVector projectionDirection,
      ProjectionDirectionMode directionMode, double precision,
      out Result result, out string error)
    {
      // Null entries are dropped. A null sequence stays null, and TryBuildClosedLoops then treats
      // it as having no curves.
      ICurve[] curves = selectedCurves?.Where (curve => curve != null).ToArray ();
      if (TrySplitOneFace (curves, targetFace, projectionDirection, directionMode, precision,
        out result, out string singleFaceError))
      {
        error = null;
        return true;
      }
      if (TrySplitConnectedFaces (curves, targetFace, projectionDirection, directionMode,
        precision, out result, out string connectedFaceError))
      {
        // Pieces of one outline that landed on neighbouring faces with the same surface may be
        // merged back into one face. Precision is normalized again against the result shell,
        // because this path never saw the value normalized inside the split methods.
        result = UnifyProjectedRegions (result, NormalizePrecision (result.ResultShell, precision));
        error = null;
        return true;
      }
      // The connected-face error is reported unless it is blank, because that path runs last and
      // usually covers the more general case.
      error = string.IsNullOrWhiteSpace (connectedFaceError)
        ? singleFaceError
        : connectedFaceError;
      return false;
    }

    /// <summary>
    /// Merges adjacent projected faces that lie on the same surface with matching orientation into
    /// fewer faces. The merge runs on a second clone, and the original split is returned unchanged
    /// whenever any check fails or anything throws.
    /// </summary>
    private static Result UnifyProjectedRegions (Result split, double precision)
    {
      // Fewer than two projected faces leaves nothing to merge.
      if (split.ProjectedFaces.Length < 2)
        return split;

      try
      {
        var projectedFaces = new System.Collections.Generic.HashSet<Face> (split.ProjectedFaces);
        // A merge is only attempted when at least one edge separates two different projected
        // faces. Those faces must have the same OrientedOutward flag and surfaces that
        // SameGeometry maps onto each other with a positive determinant, which means the UV
        // orientation is kept rather than mirrored.
        bool sharedInnerBoundary = split.ProjectedFaces.SelectMany (face => face.AllEdges)
          .Distinct ().Any (edge => edge.PrimaryFace != null && edge.SecondaryFace != null &&
            !ReferenceEquals (edge.PrimaryFace, edge.SecondaryFace) &&
            projectedFaces.Contains (edge.PrimaryFace) && projectedFaces.Contains (edge.SecondaryFace) &&
            edge.PrimaryFace.OrientedOutward == edge.SecondaryFace.OrientedOutward &&
            edge.SecondaryFace.Surface.SameGeometry (edge.SecondaryFace.GetUVBounds (),
              edge.PrimaryFace.Surface, edge.PrimaryFace.GetUVBounds (), precision, out ModOp2D map) &&
            map.Determinant > 0.0);
        if (!sharedInnerBoundary)
          return split;

        // Cloning the split's own shell keeps the first split result intact as a fallback. The
        // face passed in only needs to exist in that shell.
        if (!TryCloneOwner (split.ResultShell, split.ProjectedFaces[0],
          out IGeoObject _, out IGeoObject replacement, out Shell resultShell, out Face _))
        {
          return split;
        }

        Face[] sourceFaces = split.ResultShell.Faces;
        Face[] cloneFaces = resultShell.Faces;
        var mergeable = new System.Collections.Generic.HashSet<Face> ();
        // Faces are matched between source and clone by array index, relying on the clone keeping
        // face order, as TryCloneOwner also does.
        for (int i = 0; i < sourceFaces.Length; ++i)
        {
          if (projectedFaces.Contains (sourceFaces[i]))
            mergeable.Add (cloneFaces[i]);
        }
        // Identity map over the mergeable faces. After CombineConnectedFaces runs, its values are
        // read as the face each mergeable face ended up in.
        var mapping = mergeable.ToDictionary (face => face, face => face);
        // Edges with at least one side outside the mergeable set form the outer boundary of the
        // merged group. They must all still exist after merging, and the IsSubsetOf check below
        // proves that.
        var outer = new System.Collections.Generic.HashSet<Edge> (resultShell.Edges
          .Where (edge => !mergeable.Contains (edge.PrimaryFace) ||
            !mergeable.Contains (edge.SecondaryFace)));
        // A merged count of zero means nothing changed, so the split result is kept.
        int merged = resultShell.CombineConnectedFaces (mapping, mergeable.Contains,
          precision, false);
        if (merged == 0)
          return split;

        resultShell.RebindTopologyOwners ();
        resultShell.FreeCachedMemory ();
        var liveFaces = new System.Collections.Generic.HashSet<Face> (resultShell.Faces);
        var replacements = mapping.Values.Distinct ().ToArray ();
        // The counts must agree with the reported merges. For example, if three mergeable faces in
        // a 12-face clone merge into one, merged is 2, so 10 faces and 1 distinct replacement must
        // remain. Untouched faces must survive, and the number of open edges must not change.
        if (resultShell.Faces.Length != cloneFaces.Length - merged ||
          replacements.Length != mergeable.Count - merged ||
          replacements.Any (face => !liveFaces.Contains (face)) ||
          cloneFaces.Any (face => !mergeable.Contains (face) && !liveFaces.Contains (face)) ||
          !outer.IsSubsetOf (resultShell.Edges) || !resultShell.CheckConsistency () ||
          resultShell.OpenEdgesExceptPoles.Length != split.ResultShell.OpenEdgesExceptPoles.Length ||
          !BRepDiagnostics.ValidateShellStrict (resultShell, precision, out string _))
        {
          Trace ("projected-region unification rejected by topology validation");
          return split;
        }
        // For each surviving face, the area check compares its area with the sum of the pre-merge
        // regions that map onto it.
        foreach (Face settingSource in replacements)
        {
          var replacementRegions = new System.Collections.Generic.List<SimpleShape> ();
          for (int i = 0; i < sourceFaces.Length; ++i)
          {
            if (mapping.TryGetValue (cloneFaces[i], out Face target) && ReferenceEquals (target, settingSource))
            {
              Face sourceReplacement = sourceFaces[i];
              // Each pre-merge region is brought into the surviving face's UV space. A mismatch or
              // a mirrored mapping aborts the merge, because the regions could not be compared.
              if (!sourceReplacement.Surface.SameGeometry (sourceReplacement.Domain, settingSource.Surface,
                settingSource.Domain, precision, out ModOp2D surfaceBridge) || surfaceBridge.Determinant <= 0.0)
              {
                return split;
              }
              SimpleShape region = sourceReplacement.Area.GetModified (surfaceBridge);
              // Moves the transformed region into the surviving face's periodic range, so its area
              // is computed over the same parameter window.
              SurfaceHelper.AdjustPeriodic (settingSource.Surface, settingSource.Domain, region);
              replacementRegions.Add (region);
            }
          }
          // If the merged face's area differs from the summed pieces beyond the tolerance, a
          // region was lost or doubled.
          if (!PreservesSurfaceArea (settingSource.Area, replacementRegions, precision))
            return split;
        }

        // Surviving faces are flagged explicitly so they stay eligible for offsetting after
        // merging.
        foreach (Face face in replacements)
          face.UserData.Add (ProjectedRegionMarker, true);
        Trace ("unified projected regions " + split.ProjectedFaces.Length + " -> " +
          replacements.Length);
        return new Result (split.Original, replacement, resultShell, replacements,
          split.ProjectedCurves);
      }
      catch (System.Exception ex)
      {
        // Any exception only cancels the merge, because the split result is already valid on its
        // own.
        Trace ("projected-region unification kept split result: " + ex.Message);
        return split;
      }
    }

    /// <summary>
    /// Projects every loop onto this face alone, with each point required to hit inside the face.
    /// It cuts the face into outside pieces and inside pieces and validates the edited clone. All
    /// edits go to the clone from TryCloneOwner, and sourceShell is only read.
    /// </summary>
    private static bool TrySplitOneFace (
      System.Collections.Generic.IEnumerable<ICurve> selectedCurves,
      Face targetFace, GeoVector projectionDirection,
      ProjectionDirectionMode directionMode, double precision,
      out Result result, out string error)
    {
      result = null;
      error = null;
      // The face must belong directly to a Shell, because the split edits shell topology. Faces
      // with any other owner fail here.
      if (!(targetFace?.Owner is Shell sourceShell))
      {
        error = "投影先の面がソリッドまたはシェルに属していません。";
        return false;
      }
      if (projectionDirection.IsNullVector ())
      {
        error = "投影方向が指定されていません。";
        return false;
      }

      // The direction is normalized so that the dot product in TryProjectPoint gives a real
      // distance that can be compared with precision.
      projectionDirection.Norm ();
      precision = NormalizePrecision (sourceShell, precision);
      if (!TryBuildClosedLoops (selectedCurves, precision, out System.Collections.Generic.List<ICurve[]> loops, out error))
        return false;
      Trace ("loops=" + loops.Count);

      // Returns the clone's face at the same index as targetFace. All later projection and
      // replacement work uses this face, never targetFace.
      if (!TryCloneOwner (sourceShell, targetFace, out IGeoObject original, out IGeoObject replacement,
        out Shell shell, out Face face))
      {
        error = "投影先BRepを複製できませんでした。";
        return false;
      }

      try
      {
        var projectedRegions = new System.Collections.Generic.List<Border> ();
        var projectedCurves = new System.Collections.Generic.List<ICurve> ();
        for (int loopIndex = 0; loopIndex < loops.Count; ++loopIndex)
        {
          // Passing true for requireInsideFace makes any sample that falls outside this face fail
          // the whole single-face attempt. TrySplit then tries the connected-face path.
          if (!TryProjectLoop (loops[loopIndex], face, projectionDirection, directionMode, precision,
            true, out Border projectedRegion, out System.Collections.Generic.List<ICurve> loopProjectedCurves, out error))
          {
            return false;
          }
          projectedRegions.Add (projectedRegion);
          projectedCurves.AddRange (loopProjectedCurves);
          Trace ("projected loop=" + loopIndex + " segments=" + loopProjectedCurves.Count);
        }

        CompoundShape cutter = null;
        // Loops are unioned into one cutter, so overlapping or nested loops give a single region
        // rather than cutting twice. The check runs after each union, so an empty partial result
        // stops early.
        for (int regionIndex = 0; regionIndex < projectedRegions.Count; ++regionIndex)
        {
          var regionShape = new CompoundShape (
            new SimpleShape (projectedRegions[regionIndex]));
          cutter = cutter == null
            ? regionShape
            : CompoundShape.Union (cutter, regionShape, precision);
          if (cutter == null || cutter.Empty)
          {
            error = "投影輪郭の曲面領域を作成できませんでした。";
            return false;
          }
        }

        // The face area is cloned so the booleans cannot disturb the face that is about to be
        // replaced.
        var faceShape = new CompoundShape (new SimpleShape (face.Area.Clone ()));
        Trace ("begin shape intersection");
        CompoundShape inside = CompoundShape.Intersection (faceShape, cutter, precision);
        Trace ("begin shape difference");
        CompoundShape outside = CompoundShape.Difference (faceShape, cutter, precision);
        Trace ("shape operations complete");
        // Both sides must be non-empty. An outline that covers the whole face, or misses it, does
        // not split it.
        if (inside == null || inside.Empty || outside == null || outside.Empty)
        {
          // When the projected curves already coincide with edges of marked faces, a separate
          // message explains that the region was split before. Otherwise the outline simply does
          // not cut the face.
          error = ProjectedCurvesMatchMarkedBoundary (shell, projectedCurves, precision)
            ? "この投影輪郭はすでに面の境界として分割されています。分割された領域面を選択して「面のオフセット」を実行してください。"
            : "投影輪郭が対象面を分割していません。輪郭が面内にあることを確認してください。";
          return false;
        }

        var keptFaces = new System.Collections.Generic.List<Face> ();
        var projectedFaces = new System.Collections.Generic.List<Face> ();
        // Outside pieces are appended first and are not classified. Inside pieces are appended to
        // the same list and are also collected, and flagged, as projected faces.
        if (!AppendFaces (outside, face, precision, keptFaces, null) ||
          !AppendFaces (inside, face, precision, keptFaces, projectedFaces))
        {
          error = "分割後のBRep面を作成できませんでした。";
          return false;
        }
        // At least two faces are needed for a real split, and at least one of them must be inside
        // the outline.
        if (keptFaces.Count < 2 || projectedFaces.Count == 0)
        {
          error = "対象面を複数の面に分割できませんでした。";
          return false;
        }
        // Slivers are filtered with the same threshold AppendFaces uses, so regions dropped there
        // are also missing from this area sum.
        if (!PreservesSurfaceArea (face.Area, outside.SimpleShapes.Concat (inside.SimpleShapes)
          .Where (region => Math.Abs (region.Area) > Math.Max (precision * precision * 10.0,
            Precision.eps)), precision))
        {
          error = "面分割前後の曲面領域が一致しないため、モデルを変更しませんでした。";
          return false;
        }

        // The face count before replacement is kept to prove that the shell actually gained faces.
        int sourceFaceCount = shell.Faces.Length;
        Trace ("begin replace face count=" + keptFaces.Count);
        shell.ReplaceFace (face, keptFaces.ToArray (), precision);
        Trace ("replace face complete");
        // Ownership is rebound and caches are cleared after ReplaceFace, so the checks below see
        // the new topology rather than stale cached data.
        shell.RebindTopologyOwners ();
        shell.FreeCachedMemory ();
        TraceOpenEdges (shell, "single-face replacement");
        if (shell.Faces.Length <= sourceFaceCount || !shell.CheckConsistency ())
        {
          error = "面分割後のBRep整合性を確認できませんでした。";
          return false;
        }
        // New open edges are only an error when the source shell was closed. An already open shell
        // may keep its open edges.
        if (sourceShell.OpenEdgesExceptPoles.Length == 0 && shell.OpenEdgesExceptPoles.Length != 0)
        {
          error = "面分割によって開放エッジが発生したため、モデルを変更しませんでした。";
          return false;
        }
        // Only the first line of the strict report is appended, so the error message stays short.
        if (!BRepDiagnostics.ValidateShellStrict (shell, precision, out string strictReport))
        {
          error = "面分割後の厳密検証に失敗しました。 " + FirstLine (strictReport);
          return false;
        }
        Trace ("strict validation complete");

        result = new Result (original, replacement, shell, projectedFaces.ToArray (), projectedCurves.ToArray ());
        return true;
      }
      catch (System.Exception ex)
      {
        error = "投影または面分割に失敗しました: " + ex.Message;
        return false;
      }
    }

    /// <summary>
    /// Returns a tolerance of at least the larger of Precision.eps and 1e-10 times the shell's
    /// extent size. The size is floored at 1. For example, with an extent size of 200 and a
    /// requested 1e-12, the result is 2e-8, provided Precision.eps is smaller.
    /// </summary>
    private static double NormalizePrecision (Shell shell, double precision)
    {
      double scale = 1.0;
      try
      {
        // If the extent cannot be computed, the scale stays 1.
        scale = Math.Max (shell.GetExtent (0.0).Size, 1.0);
      }
      catch
      {
        // The caller-provided precision is still valid without extents.
      }
      // A non-finite, zero or negative request is replaced by 1e-9 times the scale. For a size-200
      // shell that gives 2e-7.
      if (!double.IsFinite (precision) || precision <= 0.0)
        precision = Math.Max (Precision.eps, scale * 1.0e-9);
      return Math.Max (precision, Math.Max (Precision.eps, scale * 1.0e-10));
    }

    /// <summary>
    /// Diagnostic dump that runs only while tracing is enabled. It lists each open edge with its
    /// curve type, end points, primary surface type and five UV samples at 0, 0.25, 0.5, 0.75 and
    /// 1.
    /// </summary>
    private static void TraceOpenEdges (Shell shell, string stage)
    {
      if (System.Environment.GetEnvironmentVariable ("IXVITO_PROJECT_TO_FACE_TRACE") != "1" || shell == null)
        return;
      Edge[] edges = shell.OpenEdgesExceptPoles;
      Trace (stage + " openEdges=" + edges.Length);
      for (int i = 0; i < edges.Length; ++i)
      {
        Edge edge = edges[i];
        ICurve curve = edge?.Curve3D;
        Face face = edge?.PrimaryFace;
        RalveLin.Curve2D.ICurve2D pcurve = null;
        // A failing UV curve lookup is swallowed, so the dump itself cannot throw.
        try { pcurve = face == null ? null : edge.Curve2D(face); }
        catch { }
        string samples = string.Empty;
        if (pcurve != null)
        {
          for (int sampleIndex = 0; sampleIndex <= 4; ++sampleIndex)
          {
            if (sampleIndex > 0)
              samples += ";";
            samples += pcurve.PointAt(sampleIndex / 4.0).ToString ();
          }
        }
        Trace (" open[" + i + "] curve=" + (curve?.GetType().Name ?? "null") +
          " start=" + (curve == null ? "null" : curve.StartPoint.ToString()) +
          " end=" + (curve == null ? "null" : curve.EndPoint.ToString()) +
          " primary=" + (face?.Surface?.GetType().Name ?? "null") +
          " pcurve=" + (pcurve?.GetType().Name ?? "null") +
          " pcurveExtent=" + (pcurve == null ? "null" : pcurve.GetExtent().ToString()) +
          " pcurveSamples=" + samples);
      }
    }

    /// <summary>
    /// Projects the loops onto the target face and then spreads breadth-first to neighbours
    /// wherever the projected region crosses a shared edge. Each visited face is then split in the
    /// cloned shell. Unlike the single-face path, points may project outside a face's area, and
    /// each face's area clips its own projection.
    /// </summary>
    private static bool TrySplitConnectedFaces (System.Collections.Generic.IEnumerable<ICurve> selectedCurves, Face targetFace, GeoVector projectionDirection,
      ProjectionDirectionMode directionMode, double precision, out Result result, out string error)
    {
      result = null;
      error = null;
      if (!(targetFace?.Owner is Shell sourceShell))
      {
        error = "投影先の面がソリッドまたはシェルに属していません。";
        return false;
      }
      if (projectionDirection.IsNullVector())
      {
        error = "投影方向が指定されていません。";
        return false;
      }
      projectionDirection.Norm();
      precision = NormalizePrecision(sourceShell, precision);
      if (!TryBuildClosedLoops(selectedCurves, precision, out System.Collections.Generic.List<ICurve[]> loops, out error))
        return false;

      if (!TryCloneOwner(sourceShell, targetFace, out IGeoObject original, out IGeoObject replacement,
        out Shell shell, out Face face))
      {
        error = "投影先BRepを複製できませんでした。";
        return false;
      }

      try
      {
        var projections = new System.Collections.Generic.Dictionary<Face, FaceProjection>();
        // The seed face must receive some projected area. Otherwise the error is the already-split
        // message when the seed's projected curves lie on marked boundaries, or the seed's own
        // error, or a generic message when that is blank.
        if (!TryCreateFaceProjection(loops, face, projectionDirection, directionMode, precision,
          out FaceProjection seedProjection, out System.Collections.Generic.List<ICurve> proofCurves,
          out string seedError))
        {
          error = proofCurves != null && ProjectedCurvesMatchMarkedBoundary(shell, proofCurves, precision)
            ? "この投影輪郭はすでに面の境界として分割されています。分割された領域面を選択して「面のオフセット」を実行してください。"
            : string.IsNullOrWhiteSpace(seedError) ? "投影輪郭が選択面またはその隣接面にかかっていません。輪郭と投影方向を確認してください。" : seedError;
          return false;
        }
        projections.Add(face, seedProjection);
        // visited holds faces accepted into the region. attempted also holds neighbours whose
        // projection was tried, even when it failed, so each face is projected at most once
        // however many edges lead to it.
        var visited = new System.Collections.Generic.HashSet<Face> { face };
        var attempted = new System.Collections.Generic.HashSet<Face> { face };
        var queue = new System.Collections.Generic.Queue<Face>();
        queue.Enqueue(face);
        // A neighbour joins only if the current face's inside region touches the shared edge and
        // the neighbour's own inside region touches that same edge. This keeps the region
        // continuous across the boundary instead of jumping to faces that merely lie in the
        // projection's path.
        while (queue.Count > 0)
        {
          Face current = queue.Dequeue();
          FaceProjection currentProjection = projections[current];
          foreach (Edge edge in current.AllEdges)
          {
            if (!ProjectedShapeTouchesEdge(currentProjection, edge, precision))
              continue;
            // OtherFace may return null for an open edge, and that edge is then skipped.
            Face neighbor = edge?.OtherFace(current);
            if (neighbor == null || visited.Contains(neighbor))
              continue;
            if (!attempted.Contains(neighbor))
            {
              attempted.Add(neighbor);
              if (TryCreateFaceProjection(loops, neighbor, projectionDirection,
                directionMode, precision, out FaceProjection neighborProjection,
                out System.Collections.Generic.List<ICurve> _, out string _))
              {
                projections.Add(neighbor, neighborProjection);
              }
            }
            if (projections.TryGetValue(neighbor, out FaceProjection neighborShape) &&
              ProjectedShapeTouchesEdge(neighborShape, edge, precision))
            {
              visited.Add(neighbor);
              queue.Enqueue(neighbor);
            }
          }
        }

        if (visited.Count == 0)
        {
          error = "投影領域を選択面から隣接面へ連続して追跡できませんでした。";
          return false;
        }

        var splits = new System.Collections.Generic.List<(Face Source, Face[] Replacements)>();
        var projectedFaces = new System.Collections.Generic.List<Face>();
        var projectedCurves = new System.Collections.Generic.List<ICurve>();
        // Every visited face adds its projected curves, including faces that are only marked and
        // not split.
        foreach (Face visitedFace in visited)
        {
          FaceProjection projection = projections[visitedFace];
          projectedCurves.AddRange(projection.ProjectedCurves);
          // A face with no outside region lies wholly inside the projection, so it is flagged and
          // kept whole.
          if (projection.Outside == null || projection.Outside.Empty)
          {
            // The projection completely covers this face. Mark it rather than
            // creating a zero-area face.
            visitedFace.UserData.Add(ProjectedRegionMarker, true);
            projectedFaces.Add(visitedFace);
            continue;
          }

          var keptFaces = new System.Collections.Generic.List<Face>();
          var capturedFaces = new System.Collections.Generic.List<Face>();
          // Each split face needs two or more pieces, at least one of them inside, or the whole
          // operation fails.
          if (!AppendFaces(projection.Outside, visitedFace, precision, keptFaces, null) ||
            !AppendFaces(projection.Inside, visitedFace, precision, keptFaces, capturedFaces) ||
            keptFaces.Count < 2 || capturedFaces.Count == 0)
          {
            error = "複数面をまたぐ投影の分割面を作成できませんでした。";
            return false;
          }
          if (!PreservesSurfaceArea(visitedFace.Area,
            projection.Outside.SimpleShapes.Concat(projection.Inside.SimpleShapes)
              .Where(region => Math.Abs(region.Area) > Math.Max(precision * precision * 10.0,
                Precision.eps)),
            precision))
          {
            error = "複数面の分割前後の曲面領域が一致しないため、モデルを変更しませんでした。";
            return false;
          }
          projectedFaces.AddRange(capturedFaces);
          splits.Add((visitedFace, keptFaces.ToArray()));
        }

        // No split at all means every visited face was only marked, so the outline produced no new
        // boundary.
        if (splits.Count == 0)
        {
          error = ProjectedCurvesMatchMarkedBoundary(shell, projectedCurves, precision)
            ? "この投影輪郭はすでに面の境界として分割されています。分割された領域面を選択して「面のオフセット」を実行してください。"
            : "投影輪郭がBRep面を分割していません。";
          return false;
        }

        int sourceFaceCount = shell.Faces.Length;
        // All replacements happen one after another on the same clone, before ownership rebinding
        // and validation run once for the whole shell.
        for (int splitIndex = 0; splitIndex < splits.Count; ++splitIndex)
        {
          (Face source, Face[] replacements) = splits[splitIndex];
          shell.ReplaceFace(source, replacements, precision);
        }
        shell.RebindTopologyOwners();
        shell.FreeCachedMemory();
        TraceOpenEdges(shell, "connected-face replacement");
        if (shell.Faces.Length <= sourceFaceCount || !shell.CheckConsistency())
        {
          error = "複数面の分割後にBRep整合性を確認できませんでした。";
          return false;
        }
        if (sourceShell.OpenEdgesExceptPoles.Length == 0 && shell.OpenEdgesExceptPoles.Length != 0)
        {
          error = "複数面の分割によって開放エッジが発生したため、モデルを変更しませんでした。";
          return false;
        }
        if (!BRepDiagnostics.ValidateShellStrict(shell, precision, out string strictReport))
        {
          error = "複数面の分割後の厳密検証に失敗しました。 " + FirstLine(strictReport);
          return false;
        }
        // Distinct removes duplicate face entries before the result is built.
        result = new Result(original, replacement, shell, projectedFaces.Distinct().ToArray(),
          projectedCurves.ToArray());
        return true;
      }
      catch (System.Exception ex)
      {
        error = "複数面への投影または面分割に失敗しました: " + ex.Message;
        return false;
      }
    }

    /// <summary>
    /// Projects every loop onto the face's surface without the inside-face requirement and unions
    /// the loop regions in UV. It stops at the first loop that fails. projectedCurves collects the
    /// 3D curves of all loops in order.
    /// </summary>
    private static bool TryProjectLoopsToSurface(System.Collections.Generic.List<ICurve[]> loops, Face face,
      GeoVector direction, ProjectionDirectionMode mode, double precision,
      out CompoundShape projectedArea, out System.Collections.Generic.List<ICurve> projectedCurves,
      out string error)
    {
      projectedArea = null;
      projectedCurves = new System.Collections.Generic.List<ICurve>();
      error = null;
      for (int loopIndex = 0; loopIndex < loops.Count; ++loopIndex)
      {
        if (!TryProjectLoop(loops[loopIndex], face, direction, mode, precision, false,
          out Border projectedRegion, out System.Collections.Generic.List<ICurve> loopProjectedCurves, out error))
        {
          return false;
        }
        var regionShape = new CompoundShape(new SimpleShape(projectedRegion));
        // The first loop starts the union and later loops are added to it. An empty union at any
        // step is reported as a failure.
        projectedArea = projectedArea == null
          ? regionShape
          : CompoundShape.Union(projectedArea, regionShape, precision);
        if (projectedArea == null || projectedArea.Empty)
        {
          error = "投影輪郭の曲面領域を作成できませんでした。";
          return false;
        }
        projectedCurves.AddRange(loopProjectedCurves);
      }
      return projectedArea != null && !projectedArea.Empty;
    }

    /// <summary>
    /// Builds a FaceProjection only when the projected area overlaps the face. Outside may be
    /// empty, which marks full coverage. projectedCurves is still filled when the overlap is empty,
    /// so the caller can check for marked boundaries.
    /// </summary>
    private static bool TryCreateFaceProjection(System.Collections.Generic.List<ICurve[]> loops, Face face,
      GeoVector direction, ProjectionDirectionMode mode, double precision,
      out FaceProjection projection, out System.Collections.Generic.List<ICurve> projectedCurves, out string error)
    {
      projection = null;
      projectedCurves = null;
      if (!TryProjectLoopsToSurface(loops, face, direction, mode, precision,
        out CompoundShape projectedArea, out projectedCurves, out error))
      {
        return false;
      }

      var faceShape = new CompoundShape(new SimpleShape(face.Area.Clone()));
      CompoundShape inside = CompoundShape.Intersection(faceShape, projectedArea, precision);
      // No overlap gives a false return with no error text. The caller then substitutes its own
      // message.
      if (inside == null || inside.Empty)
        return false;
      projection = new FaceProjection
      {
        Face = face,
        Inside = inside,
        Outside = CompoundShape.Difference(faceShape, projectedArea, precision),
        ProjectedCurves = projectedCurves
      };
      return true;
    }

    /// <summary>
    /// Reports whether the inside region touches the edge in this face's UV space. It first tests
    /// 33 evenly spaced points on the edge's UV curve, inside or on the border, then checks whether
    /// the edge crosses any outline or hole. The crossing test catches edges that only graze the
    /// region between samples.
    /// </summary>
    private static bool ProjectedShapeTouchesEdge(FaceProjection projection, Edge edge,
      double precision)
    {
      RalveLin.Curve2D.ICurve2D edgeCurve = edge?.Curve2D(projection.Face);
      if (edgeCurve == null || projection.Inside?.SimpleShapes == null)
        return false;
      const int sampleCount = 32;
      // The tolerance grows with the UV domain, so large parameter ranges are not tested against a
      // tolerance that is too small for them.
      double tolerance = System.Math.Max(projection.Face.Domain.Size * 1.0e-8, precision);
      for (int i = 0; i <= sampleCount; ++i)
      {
        GeoPoint2D uv = edgeCurve.PointAt(i / (double)sampleCount);
        for (int s = 0; s < projection.Inside.SimpleShapes.Length; ++s)
        {
          if (projection.Inside.SimpleShapes[s].GetPosition(uv, tolerance) != Border.Position.Outside)
            return true;
        }
      }
      try
      {
        for (int s = 0; s < projection.Inside.SimpleShapes.Length; ++s)
        {
          SimpleShape region = projection.Inside.SimpleShapes[s];
          if (region.Outline.GetIntersectionPoints (edgeCurve, tolerance).Length > 0)
            return true;
          for (int h = 0; h < region.NumHoles; ++h)
          {
            if (region.Hole (h).GetIntersectionPoints (edgeCurve, tolerance).Length > 0)
              return true;
          }
        }
      }
      catch
      {
        // Point/position sampling decides the usual case; intersection tests
        // improve tangent cases without turning degenerate curves into errors.
      }
      return false;
    }

    /// <summary>
    /// Returns the text before the first CR or LF, the whole text if it has neither, and an empty
    /// string for null or whitespace.
    /// </summary>
    private static string FirstLine (string text)
    {
      if (string.IsNullOrWhiteSpace (text))
        return string.Empty;
      int newline = text.IndexOfAny (new[] { '\r', '\n' });
      return newline < 0 ? text : text.Substring (0, newline);
    }

    /// <summary>
    /// Clones the topmost owner, either the Solid or the bare Shell, and finds the matching shell
    /// and face by index. The source stays unmodified, and the caller receives both roots so it can
    /// swap them.
    /// </summary>
    private static bool TryCloneOwner(Shell sourceShell, Face sourceFace,
      out IGeoObject originalRoot, out IGeoObject replacementRoot, out Shell resultShell, out Face resultFace)
    {
      originalRoot = null;
      replacementRoot = null;
      resultShell = null;
      resultFace = null;
      // The face index is taken from the source before cloning and reused in the clone, so the
      // clone must keep shell and face order.
      int faceIndex = Array.IndexOf(sourceShell.Faces, sourceFace);
      if (faceIndex < 0)
        return false;

      // A shell inside a solid is cloned together with the whole solid, so Replacement is a
      // complete object the caller can put in place of Original.
      if (sourceShell.Owner is Solid sourceSolid)
      {
        int shellIndex = Array.IndexOf(sourceSolid.Shells, sourceShell);
        if (shellIndex < 0)
          return false;
        var clonedSolid = sourceSolid.Clone() as Solid;
        if (clonedSolid?.Shells == null || shellIndex >= clonedSolid.Shells.Length)
          return false;
        resultShell = clonedSolid.Shells[shellIndex];
        if (faceIndex >= resultShell.Faces.Length)
          return false;
        resultFace = resultShell.Faces[faceIndex];
        originalRoot = sourceSolid;
        replacementRoot = clonedSolid;
        return true;
      }

      var clonedShell = sourceShell.Clone() as Shell;
      if (clonedShell == null || faceIndex >= clonedShell.Faces.Length)
        return false;
      originalRoot = sourceShell;
      replacementRoot = clonedShell;
      resultShell = clonedShell;
      resultFace = clonedShell.Faces[faceIndex];
      return true;
    }

    /// <summary>
    /// Turns the selection into closed loops of cloned segments. Closed curves each become one
    /// loop. Open pieces are pooled and joined into paths, and only closed paths are kept.
    /// </summary>
    private static bool TryBuildClosedLoops(System.Collections.Generic.IEnumerable<ICurve> selectedCurves,
      double precision, out System.Collections.Generic.List<ICurve[]> loops, out string error)
    {
      loops = new System.Collections.Generic.List<ICurve[]> ();
      error = null;
      var loose = new System.Collections.Generic.List<ICurve> ();

      if (selectedCurves != null)
      {
        foreach (ICurve curve in selectedCurves)
        {
          // Singular curves, such as zero-length ones, are skipped and do not join any loop.
          if (curve == null || curve.IsSingular)
            continue;
          if (curve.IsClosed)
          {
            ICurve[] primitive = Flatten (curve)
              .Select (segment => segment.Clone ()).ToArray ();
            // A closed curve that consists of a single segment is split into halves, as described
            // in SplitClosedPrimitive.
            ICurve[] normalized = SplitClosedPrimitive (primitive);
            if (normalized.Length > 0)
              loops.Add (normalized);
            continue;
          }
          loose.AddRange (Flatten (curve).Select (segment => segment.Clone ()));
        }
      }

      if (loose.Count > 0)
      {
        // Open segments from different curves may join, for example four separate lines that form
        // a rectangle.
        foreach (Path path in Path.FromSegments (loose))
        {
          if (!path.IsClosed)
            continue;
          loops.Add (((ICurve) path).SubCurves.Select (curve => curve.Clone ()).ToArray ());
        }
      }

      // Iterates backwards so RemoveAt does not skip entries. A loop whose first start and last
      // end are more than ten times precision apart is dropped, for example a gap of 3e-6 with a
      // precision of 1e-7.
      for (int i = loops.Count - 1; i >= 0; --i)
      {
        ICurve[] segments = loops[i];
        if (segments.Length == 0 ||
          (segments[0].StartPoint | segments[segments.Length - 1].EndPoint) > precision * 10.0)
        {
          loops.RemoveAt (i);
        }
      }
      if (loops.Count == 0)
      {
        error = "閉じた平面曲線を選択してください。個別線分も端点が連続していれば使用できます。";
        return false;
      }
      return true;
    }

    /// <summary>
    /// A loop with exactly one closed segment, such as a full circle, is split at parameter 0.5
    /// into two pieces and rebuilt as a path, so the loop has separate start and middle points.
    /// Multi-segment loops, and any failure, return the input unchanged.
    /// </summary>
    private static ICurve[] SplitClosedPrimitive (ICurve[] segments)
    {
      if (segments.Length != 1 || !segments[0].IsClosed)
        return segments;
      try
      {
        ICurve[] split = segments[0].Split (0.0, 0.5);
        if (split == null || split.Length < 2)
          return segments;
        var path = Path.FromSegments (split.Select (part => part.Clone ()), false);
        if (path == null || !path.IsClosed)
          return segments;
        return ((ICurve) path).SubCurves.Select (part => part.Clone ()).ToArray ();
      }
      catch
      {
        return segments;
      }
    }

    /// <summary>
    /// Expands composed curves recursively, depth first, so only leaf segments reach projection and
    /// Path joining.
    /// </summary>
    private static System.Collections.Generic.IEnumerable<ICurve> Flatten (ICurve curve)
    {
      if (curve.IsComposed)
      {
        foreach (ICurve child in curve.SubCurves)
        {
          foreach (ICurve leaf in Flatten (child))
            yield return leaf;
        }
      }
      else
      {
        yield return curve;
      }
    }

    /// <summary>
    /// Projects each segment in order and joins the UV curves into a closed Border. The loop is
    /// rejected if it does not close, or if its UV area is no larger than precision squared.
    /// </summary>
    private static bool TryProjectLoop(ICurve[] sourceSegments, Face targetFace,
      GeoVector direction, ProjectionDirectionMode mode, double precision,
      bool requireInsideFace, out Border border, out System.Collections.Generic.List<ICurve> projectedCurves, out string error)
    {
      border = null;
      error = null;
      projectedCurves = new System.Collections.Generic.List<ICurve>();
      var pcurves = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
      // carriedEnd makes each segment start exactly at the previous segment's last sample.
      // closureStart makes the last segment end exactly at the first sample, so the loop closes in
      // UV even on periodic surfaces, where one 3D point has several UV values.
      ProjectionSample carriedEnd = null;
      ProjectionSample closureStart = null;
      for (int segmentIndex = 0; segmentIndex < sourceSegments.Length; ++segmentIndex)
      {
        bool lastSegment = segmentIndex == sourceSegments.Length - 1;
        if (!TryProjectSegment(sourceSegments[segmentIndex], targetFace, direction, mode, precision,
          requireInsideFace, carriedEnd, lastSegment ? closureStart : null,
          out RalveLin.Curve2D.ICurve2D projectedPcurve, out ICurve projectedCurve, out System.Collections.Generic.List<ProjectionSample> samples, out error))
        {
          return false;
        }
        pcurves.Add(projectedPcurve);
        projectedCurves.Add(projectedCurve);
        // TryProjectSegment returns at least two samples on success, so the first and last sample
        // always exist.
        carriedEnd = samples[samples.Count - 1];
        if (closureStart == null)
          closureStart = samples[0];
      }

      try
      {
        // A Border constructor that throws means the UV pieces could not be chained, and that gets
        // its own message.
        border = new Border(pcurves.ToArray(), true, true);
        if (!border.IsClosed || Math.Abs(border.Area) <= precision * precision)
        {
          error = "投影曲線が閉じた有効領域になりませんでした。 closed=" +
            border.IsClosed + " area=" + border.Area.ToString("G17");
          return false;
        }
      }
      catch
      {
        error = "投影曲線の端点を連続した輪郭にできませんでした。";
        return false;
      }
      return true;
    }

    /// <summary>
    /// Samples the source segment, projects each sample and fits a cubic UV B-spline through the
    /// hits at their curve parameters. If the fit strays from exact projection, the sample count
    /// doubles, up to 384. Lines start at 4 samples and curves at 24: lines get seven attempts,
    /// from 4 to 256, and curves get five, from 24 to 384.
    /// </summary>
    private static bool TryProjectSegment(ICurve source, Face targetFace, GeoVector direction,
      ProjectionDirectionMode mode, double precision, bool requireInsideFace, ProjectionSample preferredStart, ProjectionSample preferredEnd,
      out RalveLin.Curve2D.ICurve2D projectedPcurve, out ICurve projectedCurve, out System.Collections.Generic.List<ProjectionSample> samples, out string error)
    {
      projectedPcurve = null;
      projectedCurve = null;
      samples = new System.Collections.Generic.List<ProjectionSample>();
      error = null;
      // Positions strictly between 0 and 1 are added to the even grid, so significant points of
      // the curve are always sampled.
      double[] saveSamples = source.GetSavePositions();
      int sampleCount = source is Line ? 4 : 24;
      // The fit tolerance is twice precision, or twice Precision.eps if that is larger.
      double tolerance = Math.Max(precision * 2.0, Precision.eps * 2.0);
      for (;;)
      {
        // A sorted set keeps the parameters increasing, as the spline needs, and removes exact
        // duplicates shared by the grid and the extra positions.
        var parameters = new System.Collections.Generic.SortedSet<double>();
        for (int segmentIndex = 0; segmentIndex <= sampleCount; ++segmentIndex)
          parameters.Add(segmentIndex / (double) sampleCount);
        if (saveSamples != null)
        {
          for (int i = 0; i < saveSamples.Length; ++i)
          {
            if (saveSamples[i] > 0.0 && saveSamples[i] < 1.0)
              parameters.Add(saveSamples[i]);
          }
        }

        samples = new System.Collections.Generic.List<ProjectionSample>();
        ProjectionSample previous = preferredStart;
        int sampleIndex = 0;
        foreach (double parameter in parameters)
        {
          // Each point prefers the hit nearest the previous sample, so the pcurve follows one
          // sheet or period. The final point prefers preferredEnd when one is given.
          ProjectionSample preferred = sampleIndex == parameters.Count - 1 && preferredEnd != null
            ? preferredEnd
            : previous;
          if (!TryProjectPoint(source.PointAt(parameter), parameter, targetFace,
            direction, mode, precision, requireInsideFace, preferred,
            out ProjectionSample result))
          {
            error = "曲線の一部（パラメータ " + parameter.ToString ("G6") + "）を選択した面へ投影できませんでした。";
            return false;
          }
          samples.Add(result);
          previous = result;
          ++sampleIndex;
        }
        // The ends are overwritten with the neighbouring segment's samples, so consecutive pcurves
        // share identical UV endpoints. CurveParameter is kept, because it belongs to this
        // segment's own parameter range.
        if (preferredStart != null)
        {
          samples[0].Point = preferredStart.Point;
          samples[0].SurfaceParameter = preferredStart.SurfaceParameter;
          samples[0].LineParameter = preferredStart.LineParameter;
        }
        if (preferredEnd != null)
        {
          samples[samples.Count - 1].Point = preferredEnd.Point;
          samples[samples.Count - 1].SurfaceParameter = preferredEnd.SurfaceParameter;
          samples[samples.Count - 1].LineParameter = preferredEnd.LineParameter;
        }

        try
        {
          Trace ("begin pcurve samples=" + samples.Count + " type=" + source.GetType().Name);
          // A degree 3 spline is interpolated through the UV hits, using the source parameters as
          // its parameters, so the pcurve and the source agree in parameter.
          projectedPcurve = new RalveLin.Curve2D.BSpline2D(
            samples.Select(item => item.SurfaceParameter).ToArray(),
            samples.Select(item => item.CurveParameter).ToArray(), 3);
          projectedCurve = new SurfaceCurve(targetFace.Surface, projectedPcurve);
        }
        catch
        {
          error = "投影曲線の曲面交線を作成できませんでした。";
          return false;
        }

        // On a failed fit the loop repeats with denser sampling. A projection failure inside the
        // check also counts as a failed fit.
        if (ProjectedCurveFits(source, targetFace, direction, mode, precision,
          requireInsideFace, projectedPcurve, samples, tolerance, out double maximumDeviation))
        {
          Trace ("pcurve complete samples=" + samples.Count + " deviation=" + maximumDeviation.ToString("G6"));
          return true;
        }
        Trace ("refine pcurve samples=" + samples.Count + " deviation=" + maximumDeviation.ToString("G6"));
        sampleCount *= 2;
        if (sampleCount > 384)
        {
          projectedPcurve = null;
          projectedCurve = null;
          error = "投影曲線を必要精度のBRep稜線にできませんでした。";
          return false;
        }
      }
    }

    /// <summary>
    /// Checks the fitted pcurve at 25, 50 and 75 percent between each pair of samples. Each check
    /// re-projects the source point exactly and measures the 3D distance to the surface point at
    /// the fitted UV. The first deviation above the tolerance fails the fit.
    /// </summary>
    private static bool ProjectedCurveFits(ICurve source, Face targetFace,
      GeoVector direction, ProjectionDirectionMode mode, double precision,
      bool requireInsideFace, RalveLin.Curve2D.ICurve2D pcurve, System.Collections.Generic.List<ProjectionSample> samples,
      double tolerance, out double maximumDeviation)
    {
      maximumDeviation = 0.0;
      double[] testFractions = { 0.25, 0.5, 0.75 };
      for (int sampleIndex = 0; sampleIndex < samples.Count - 1; ++sampleIndex)
      {
        double start = samples[sampleIndex].CurveParameter;
        double end = samples[sampleIndex + 1].CurveParameter;
        for (int fractionIndex = 0; fractionIndex < testFractions.Length; ++fractionIndex)
        {
          // For example, samples at 0.5 and 0.75 give test parameters 0.5625, 0.625 and 0.6875.
          double parameter = start + testFractions[fractionIndex] * (end - start);
          if (!TryProjectPoint(source.PointAt(parameter), parameter, targetFace,
            direction, mode, precision, requireInsideFace, samples[sampleIndex], out ProjectionSample exact))
          {
            return false;
          }
          GeoPoint onSurface = targetFace.Surface.PointAt(pcurve.PointAt(parameter));
          maximumDeviation = Math.Max(maximumDeviation, onSurface | exact.Point);
          if (maximumDeviation > tolerance)
          {
            Trace ("fit failure surface=" + targetFace.Surface.GetType().Name +
              " parameter=" + parameter.ToString ("G17") +
              " deviation=" + (onSurface | exact.Point).ToString ("G17") +
              " fittedUv=" + pcurve.PointAt (parameter).ToString () +
              " exactUv=" + exact.SurfaceParameter.ToString () +
              " fitted=" + onSurface.ToString () +
              " exact=" + exact.Point.ToString () +
              " line=" + exact.LineParameter.ToString ("G17"));
            return false;
          }
        }
      }
      return true;
    }

    /// <summary>
    /// Intersects the line through the point along the direction with the surface and keeps the
    /// best allowed hit. Hits are adjusted into the face domain and near the preferred UV,
    /// optionally required to lie inside the face, and filtered by the direction mode. Returns
    /// false when no hit survives.
    /// </summary>
    private static bool TryProjectPoint(GeoPoint sourcePoint, double curveParameter, Face targetFace,
      GeoVector direction, ProjectionDirectionMode mode, double precision,
      bool requireInsideFace, ProjectionSample preferred,
      out ProjectionSample result)
    {
      result = null;
      GeoPoint2D[] lineHits = targetFace.Surface.GetLineIntersection(sourcePoint, direction);
      if (lineHits == null || lineHits.Length == 0)
        return false;

      double positionTolerance = Math.Max(targetFace.Domain.Size * 1.0e-8, precision);
      double bestScore = double.MaxValue;
      for (int i = 0; i < lineHits.Length; ++i)
      {
        GeoPoint2D parameter = lineHits[i];
        // Each hit is first moved into the face's domain and then shifted by whole periods toward
        // the preferred sample, so neighbouring samples stay in the same UV window.
        SurfaceHelper.AdjustPeriodic(targetFace.Surface, targetFace.Domain, ref parameter);
        AdjustPeriodicNear(targetFace.Surface, preferred?.SurfaceParameter, ref parameter);
        if (requireInsideFace && targetFace.Area.GetPosition(parameter, positionTolerance) == Border.Position.Outside)
          continue;

        var point = targetFace.Surface.PointAt(parameter);
        // Signed distance from the source point to the hit along the normalized direction:
        // positive in front of the point, negative behind it.
        double lineParameter = (point - sourcePoint) * direction;
        if (mode == ProjectionDirectionMode.Positive && lineParameter < -precision)
          continue;
        if (mode == ProjectionDirectionMode.Negative && lineParameter > precision)
          continue;
        // Without a preferred sample the nearest hit wins. For example, hits at distances 2 and -5
        // give scores 2 and 5. With a preferred sample, the closest distance to the previous
        // sample wins, plus a quarter of the 3D gap, which keeps the curve on one layer of a
        // surface crossed several times.
        double score = preferred == null
          ? Math.Abs(lineParameter)
          : Math.Abs(lineParameter - preferred.LineParameter) +
            (point | preferred.Point) * 0.25;
        if (score < bestScore)
        {
          bestScore = score;
          result = new ProjectionSample
          {
            CurveParameter = curveParameter,
            LineParameter = lineParameter,
            Point = point,
            SurfaceParameter = parameter
          };
        }
      }
      return result != null;
    }

    /// <summary>
    /// Shifts each periodic coordinate by whole periods until it is as close as possible to the
    /// reference. For example, with a period of 6.283, a reference of 0.1 and a point of 6.2, the
    /// point moves to -0.083. Non-periodic directions and a missing reference leave the point
    /// unchanged.
    /// </summary>
    private static void AdjustPeriodicNear (ISurface surface,
      GeoPoint2D? preferred, ref GeoPoint2D point)
    {
      if (!preferred.HasValue || surface == null)
        return;
      GeoPoint2D reference = preferred.Value;
      if (surface.IsUPeriodic && surface.UPeriod > 0.0)
      {
        double period = surface.UPeriod;
        while (Math.Abs (point.x - reference.x) > Math.Abs (point.x - period - reference.x))
          point.x -= period;
        while (Math.Abs (point.x - reference.x) > Math.Abs (point.x + period - reference.x))
          point.x += period;
      }
      if (surface.IsVPeriodic && surface.VPeriod > 0.0)
      {
        double period = surface.VPeriod;
        while (Math.Abs (point.y - reference.y) > Math.Abs (point.y - period - reference.y))
          point.y -= period;
        while (Math.Abs (point.y - reference.y) > Math.Abs (point.y + period - reference.y))
          point.y += period;
      }
    }

    /// <summary>
    /// True only when every projected curve coincides with the 3D curve of some edge on a marked
    /// face, meaning the outline was already split. Returns false if there are no curves or no
    /// marked faces.
    /// </summary>
    private static bool ProjectedCurvesMatchMarkedBoundary(Shell shell, System.Collections.Generic.List<ICurve> projectedCurves, double precision)
    {
      if (shell == null || projectedCurves == null || projectedCurves.Count == 0)
        return false;
      var marked = new System.Collections.Generic.List<ICurve>();
      var seenEdges = new System.Collections.Generic.HashSet<Edge>();
      foreach (Face face in shell.Faces)
      {
        if (!face.UserData.ContainsData(ProjectedRegionMarker))
          continue;
        foreach (Edge edge in face.AllEdges)
        {
          if (edge?.Curve3D != null && seenEdges.Add(edge))
            marked.Add(edge.Curve3D);
        }
      }
      if (marked.Count == 0)
        return false;
      // This uses twenty times precision, looser than the fit tolerance, because the edge curves
      // were themselves fitted.
      double tolerance = Math.Max(precision * 20.0, Precision.eps * 20.0);
      for (int i = 0; i < projectedCurves.Count; ++i)
      {
        ICurve projected = projectedCurves[i];
        bool matched = false;
        for (int j = 0; j < marked.Count; ++j)
        {
          if (CurvesCoincide(projected, marked[j], tolerance))
          {
            matched = true;
            break;
          }
        }
        if (!matched)
          return false;
      }
      return true;
    }

    /// <summary>
    /// Compares nine points taken at even fractions, checked in both directions with DistanceTo, so
    /// curves running in opposite directions can still coincide.
    /// </summary>
    private static bool CurvesCoincide(ICurve first, ICurve second, double tolerance)
    {
      if (first == null || second == null)
        return false;
      const int count = 8;
      for (int i = 0; i <= count; ++i)
      {
        double fraction = i / (double)count;
        if (second.DistanceTo(first.PointAt(fraction)) > tolerance ||
          first.DistanceTo(second.PointAt(fraction)) > tolerance)
        {
          return false;
        }
      }
      return true;
    }

    /// <summary>
    /// Checks that the pieces' absolute areas add up to the original face's area. The tolerance
    /// scales with the boundary length. For example, a 10 by 10 face, with a boundary length of 40
    /// and a precision of 1e-6, allows about 4e-5.
    /// </summary>
    private static bool PreservesSurfaceArea(SimpleShape original,
      System.Collections.Generic.IEnumerable<SimpleShape> regions, double precision)
    {
      double originalArea = Math.Abs(original.Area);
      double boundaryLength = original.Outline.Length +
        original.Holes.Sum(hole => hole.Length);
      // The larger of boundary length times precision plus pi times precision squared, or 1e-10 of
      // the original area, so large faces also get a relative floor.
      double tolerance = Math.Max(boundaryLength * precision +
        Math.PI * precision * precision, originalArea * 1e-10);
      // An original area within the tolerance cannot be split meaningfully and is rejected rather
      // than compared.
      if (!double.IsFinite(originalArea) || originalArea <= tolerance)
        return false;

      double resultingArea = 0.0;
      foreach (SimpleShape region in regions)
      {
        double area = Math.Abs(region.Area);
        if (!double.IsFinite(area))
          return false;
        resultingArea += area;
      }
      Trace($"surface area expected={originalArea:R} retained={resultingArea:R} tolerance={tolerance:R}");
      return double.IsFinite(resultingArea) && Math.Abs(resultingArea - originalArea) <= tolerance;
    }

    /// <summary>
    /// Creates one face per region of the shape on a cloned copy of the source surface and copies
    /// the source's attributes. When classified is given, each face is also flagged as projected
    /// and collected there. Returns false if a face cannot be built or is inconsistent, and also
    /// when destination is still empty.
    /// </summary>
    private static bool AppendFaces(CompoundShape shape, Face sourceFace, double precision,
      System.Collections.Generic.List<Face> destination, System.Collections.Generic.List<Face> classified)
    {
      if (shape?.SimpleShapes == null)
        return false;

      // Regions of no more than ten times precision squared are dropped as slivers. With a
      // precision of 1e-6 that is 1e-11, unless Precision.eps is larger.
      double minimumArea = Math.Max(precision * precision * 10.0, Precision.eps);
      for (int shapeIndex = 0; shapeIndex < shape.SimpleShapes.Length; ++shapeIndex)
      {
        SimpleShape region = shape.SimpleShapes[shapeIndex];
        if (region == null || region.Empty || Math.Abs(region.Area) <= minimumArea)
          continue;
        // Each piece gets its own surface clone, so later edits to one face's surface cannot
        // affect its siblings.
        ISurface surface = sourceFace.Surface.Clone();
        Face face = Face.MakeFace(surface, region.Clone());
        if (face == null)
          return false;
        face.CopyAttributes(sourceFace);
        if (classified != null)
          face.UserData.Add(ProjectedRegionMarker, true);
        if (!sourceFace.OrientedOutward)
          face.ReverseOrientation();
        // the piece now faces out of the solid: so it is marked, or a later projection onto it reverses its pieces
        face.OrientedOutward = true;
        if (!face.CheckConsistency())
          return false;
        destination.Add(face);
        classified?.Add(face);
      }
      return destination.Count > 0;
    }

    /// <summary>
    /// Offsets each selected projected face by outwardDistance, where positive means away from the
    /// solid. The work is done on a clone, and the clone is returned only if it passes consistency,
    /// open-edge and strict checks. Null inputs, or faces that are unmarked or belong to another
    /// shell, return false with no error text.
    /// </summary>
    public static bool TryOffsetProjectedRegions(Shell sourceShell,
      System.Collections.Generic.IEnumerable<Face> selectedFaces, double outwardDistance,
      double precision, out Shell result, out string error)
    {
      Trace ("offset projected regions start distance=" + outwardDistance.ToString("G17"));
      result = null;
      error = null;
      if (sourceShell == null || selectedFaces == null)
        return false;
      var requested = selectedFaces.Where (face => face != null).Distinct ().ToList ();
      // Every requested face must belong to this exact shell and carry the marker, or nothing
      // happens.
      if (requested.Count == 0 || requested.Any (face => !ReferenceEquals (face.Owner, sourceShell) ||
        !face.UserData.ContainsData (ProjectedRegionMarker)))
      {
        return false;
      }

      precision = NormalizePrecision (sourceShell, precision);
      var edgeMap = new System.Collections.Generic.Dictionary<Edge, Edge>();
      var vertexMap = new System.Collections.Generic.Dictionary<Vertex, Vertex>();
      var faceMap = new System.Collections.Generic.Dictionary<Face, Face>();
      // The maps translate source faces to their clones, so the faces selected on the source can
      // be found in the working shell.
      Shell workingShell = sourceShell.Clone (edgeMap, vertexMap, faceMap);
      workingShell.CopyAttributes (sourceShell);
      Trace ("offset projected regions cloned faces=" + workingShell.Faces.Length);

      try
      {
        // Faces are offset one at a time on the same working shell. Each offset is followed by
        // later ones seeing the faces it created.
        foreach (Face requestedFace in requested)
        {
          if (!faceMap.TryGetValue (requestedFace, out Face workingFace))
          {
            error = "投影面を作業用BRepへ対応付けできませんでした。";
            return false;
          }
          Trace ("offset projected region face start edges=" + workingFace.AllEdges.Length);
          if (!TryOffsetOneProjectedRegion (workingShell, workingFace,
            outwardDistance, precision, out error))
          {
            return false;
          }
          Trace ("offset projected region face done faces=" + workingShell.Faces.Length);
        }

        Trace ("offset projected regions rebind start");
        workingShell.RebindTopologyOwners ();
        Trace ("offset projected regions rebind done; free cache start");
        workingShell.FreeCachedMemory ();
        Trace ("offset projected regions free cache done; consistency start");
        if (!workingShell.CheckConsistency () ||
          (sourceShell.OpenEdgesExceptPoles.Length == 0 &&
            workingShell.OpenEdgesExceptPoles.Length != 0))
        {
          error = "投影面オフセット後のBRepに開放エッジまたは不整合があります。";
          return false;
        }
        Trace ("offset projected regions consistency done; strict start");
        if (!BRepDiagnostics.ValidateShellStrict (workingShell, precision, out string strictReport))
        {
          error = "投影面オフセット後の厳密検証に失敗しました。 " + FirstLine (strictReport);
          return false;
        }
        Trace ("offset projected regions strict done");
        result = workingShell;
        return true;
      }
      catch (System.Exception ex)
      {
        error = "投影面のオフセットに失敗しました: " + ex.Message;
        return false;
      }
    }

    /// <summary>
    /// Replaces one marked face with its offset copy plus ruled side walls. When the inward offset
    /// reaches an opposite face, it builds walls only and removes that face, leaving a through
    /// hole.
    /// </summary>
    private static bool TryOffsetOneProjectedRegion (Shell shell, Face face,
      double outwardDistance, double precision, out string error)
    {
      error = null;
      // The sign is flipped for a face whose orientation is not outward, so that outwardDistance
      // times the raw surface normal always points away from the material.
      double distance = face.OrientedOutward ? outwardDistance : -outwardDistance;
      var vertexMap = new System.Collections.Generic.Dictionary<Vertex, Vertex>();
      // Every vertex is moved along its unit surface normal by the signed distance. The map lets
      // GetOffset reuse these positions.
      foreach (Vertex vertex in face.Vertices)
      {
        GeoPoint2D uv = vertex.GetPositionOnFace (face);
        GeoVector normal = face.Surface.GetNormal (uv);
        if (normal.IsNullVector ())
        {
          error = "投影面の頂点で法線を計算できませんでした。";
          return false;
        }
        normal.Norm ();
        vertexMap[vertex] = new Vertex (vertex.Position + distance * normal);
      }

      Trace("offset projected region GetOffset start vertices=" + vertexMap.Count);
      Face offsetFace = face.GetOffset (distance, vertexMap);
      Trace("offset projected region GetOffset done result=" + (offsetFace == null ? "null" : "face"));
      if (offsetFace == null)
      {
        error = "投影面のオフセット曲面を作成できませんでした。";
        return false;
      }
      offsetFace.CopyAttributes (face);
      // The offset face is flagged too, so it can be offset again later.
      offsetFace.UserData.Add(ProjectedRegionMarker, true);
      if (offsetFace.OrientedOutward != face.OrientedOutward)
        offsetFace.ReverseOrientation ();

      Edge[] sourceEdges = face.AllEdges;
      Edge[] offsetEdges = offsetFace.AllEdges;
      // Walls pair source and offset edges by index, so both faces need the same non-zero edge
      // count.
      if (sourceEdges.Length != offsetEdges.Length || sourceEdges.Length == 0)
      {
        error = "投影面の境界対応を作成できませんでした。";
        return false;
      }
      Face throughHoleFace = null;
      System.Collections.Generic.Dictionary<Edge, Edge> throughHoleEdgeMap = null;
      // Only inward offsets can pierce the solid. An existing face at the offset position is
      // looked for first.
      bool throughHole = outwardDistance < 0.0 &&
        TryFindReachedOffsetFace (shell, face, offsetFace, distance, precision,
          out throughHoleFace, out throughHoleEdgeMap);
      // Otherwise the first face reached along the normal is imprinted with the exit outline. That
      // step may also succeed without an exit face, and the result is then an ordinary pocket.
      if (outwardDistance < 0.0 && !throughHole &&
        !TryImprintReachedInnerFace (shell, face, offsetFace, distance, precision,
          out throughHoleFace, out throughHoleEdgeMap, out error))
      {
        return false;
      }
      // This is recomputed from the exit face, because the imprint path can succeed without
      // producing one.
      throughHole = throughHoleFace != null;
      Trace("offset projected region throughHole=" + throughHole);
      // An interior point of the face, used to decide which side of each wall faces away from the
      // material.
      GeoPoint sourceInteriorPoint = face.Surface.PointAt(face.Area.GetSomeInnerPoint());

      var ownedReplacementFaces = new System.Collections.Generic.List<Face>();
      // A pocket or boss replaces the face with the offset face plus walls. A through hole uses
      // the walls only, and their far edges end on the exit face.
      var replacementFaces = throughHole
        ? ownedReplacementFaces
        : new System.Collections.Generic.List<Face> { offsetFace };
      for (int edgeIndex = 0; edgeIndex < sourceEdges.Length; ++edgeIndex)
      {
        Trace("offset projected region wall[" + edgeIndex + "] start");
        if (sourceEdges[edgeIndex].Curve3D == null || offsetEdges[edgeIndex].Curve3D == null)
        {
          error = "投影面の境界に退化エッジがあります。";
          return false;
        }
        // B-rep assembly is sensitive to the UV cache of shared edges: clone
        // every parameter curve that the original or opposite face will retain.
        var sourceBoundary = sourceEdges[edgeIndex].Curve2D (face)?.Clone ();
        // For a through hole, the wall's far edge is the exit face's edge that matches this offset
        // edge, found by the search or the imprint.
        Edge sideOffsetEdge = throughHole
          ? throughHoleEdgeMap[offsetEdges[edgeIndex]]
          : offsetEdges[edgeIndex];
        Face sideOppositeFace = throughHole ? throughHoleFace : offsetFace;
        // On an OffsetSurface the source UV curve is reused, treating its parameter space as the
        // source's. Other surfaces use the offset edge's own UV curve.
        var offsetBoundary = throughHole
          ? sideOffsetEdge.Curve2D (sideOppositeFace)?.Clone ()
          : offsetFace.Surface is OffsetSurface
            ? sourceBoundary?.Clone ()
            : offsetEdges[edgeIndex].Curve2D (offsetFace)?.Clone ();
        ICurve boundary = sourceBoundary == null ? null : new SurfaceCurve (face.Surface, sourceBoundary);
        ICurve opposite = offsetBoundary == null
          ? null
          : new SurfaceCurve (sideOppositeFace.Surface, offsetBoundary);
        if (boundary == null || opposite == null)
        {
          error = "投影面の側面境界曲線を作成できませんでした。";
          return false;
        }
        // The opposite curve is reversed when pairing start with end gives a smaller total gap, so
        // the ruled surface does not twist.
        double forward = (boundary.StartPoint | opposite.StartPoint) +
          (boundary.EndPoint | opposite.EndPoint);
        double reversed = (boundary.StartPoint | opposite.EndPoint) +
          (boundary.EndPoint | opposite.StartPoint);
        if (reversed < forward)
          opposite.Reverse ();

        ISurface wallSurface = new RuledSurface (boundary, opposite);
        // The wall spans the unit parameter square of the ruled surface between the boundary and
        // the opposite curve.
        Face wall = Face.MakeFace (wallSurface,
          new SimpleShape (Border.MakeRectangle (0.0, 1.0, 0.0, 1.0)));
        if (wall == null)
        {
          error = "投影面の側面を作成できませんでした。";
          return false;
        }
        wall.CopyAttributes (face);
        GeoPoint2D midpoint = new GeoPoint2D (0.5, 0.5);
        GeoPoint secondBoundaryPoint = boundary.PointAt (0.5);
        // For an outward offset, the wall faces away from the face's interior. For an inward
        // offset it faces toward the interior, into the pocket, which is outside the material.
        GeoVector expectedOutside = Math.Sign (outwardDistance) *
          (secondBoundaryPoint - sourceInteriorPoint);
        GeoVector wallNormal = wall.Surface.GetNormal (midpoint);
        if (wallNormal * expectedOutside < 0.0)
          wall.ReverseOrientation ();
        // The wall's free edge nearest the offset edge is replaced by the offset edge itself, so
        // the wall and the offset face share one edge.
        if (!throughHole && !TryShareOffsetBoundaryEdge (wall, offsetEdges[edgeIndex], precision))
        {
          error = "投影面のオフセット境界を側面へ接続できませんでした。";
          return false;
        }
        ownedReplacementFaces.Add (wall);
        if (!throughHole)
          replacementFaces.Add (wall);
        Trace("offset projected region wall[" + edgeIndex + "] done");
      }

      Trace("offset projected region ReplaceFace start replacements=" + replacementFaces.Count);
      shell.ReplaceFace (face, replacementFaces.ToArray (), precision);
      // The exit face becomes the hole opening. It is removed, and the walls and the exit face's
      // neighbours are reconnected along their coincident edges.
      if (throughHole)
      {
        var affectedFaces = new System.Collections.Generic.HashSet<Face>(ownedReplacementFaces);
        foreach (Edge edge in throughHoleFace.AllEdges)
        {
          Face otherFace = edge.OtherFace (throughHoleFace);
          if (otherFace != null)
            affectedFaces.Add (otherFace);
        }
        // Remove the hole face and reconnect the touched faces.
        shell.RemoveFace (throughHoleFace);
        Shell.ConnectFaces (affectedFaces.ToArray (), precision, 0.0);
      }
      Trace("offset projected region ReplaceFace done faces=" + shell.Faces.Length);
      return true;
    }

    /// <summary>
    /// Traces the source boundary along inward normals onto the nearest inner face found by
    /// TryInnerNormalHit. When the offset passes that face everywhere, the face is split so its
    /// exit region becomes a separate face, and the exit edges are mapped to the offset edges. A
    /// true result with a null exitFace means the offset stops short and only forms a pocket.
    /// </summary>
    private static bool TryImprintReachedInnerFace (Shell shell, Face source,
      Face offset, double distance, double precision, out Face exitFace,
      out System.Collections.Generic.Dictionary<Edge, Edge> edgeMap, out string error)
    {
      exitFace = null;
      edgeMap = null;
      error = null;
      GeoPoint2D innerPoint = source.Area.GetSomeInnerPoint();
      double requested = Math.Abs(distance);
      var hits = new System.Collections.Generic.List<(Face Face, double Depth)>();
      foreach (Face candidate in shell.Faces)
      {
        if (ReferenceEquals(candidate, source))
          continue;
        if (TryInnerNormalHit(source, candidate, innerPoint, Math.Sign(distance), precision,
          out GeoPoint2D _, out double hitDepth))
        {
          hits.Add((candidate, hitDepth));
        }
      }
      // Candidates are sorted by reported depth, and the nearest one becomes the exit face.
      hits.Sort((first, second) => first.Depth.CompareTo(second.Depth));
      if (hits.Count == 0)
        return true;

      Face targetFace = hits[0].Face;
      Edge[] boundaryEdges = source.AllEdges;
      double minDepth = hits[0].Depth;
      double maxDepth = hits[0].Depth;
      var boundaries = new System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D>();
      System.Nullable<GeoPoint2D> previousEnd = null;
      System.Nullable<GeoPoint2D> boundaryStart = null;
      foreach (Edge sourceEdge in boundaryEdges)
      {
        RalveLin.Curve2D.ICurve2D sourceCurve = sourceEdge.Curve2D (source);
        RalveLin.Curve2D.BSpline2D fitted = null;
        // The last edge's fit is pinned to the first edge's start point, so the exit outline
        // closes.
        bool closeProof = ReferenceEquals(sourceEdge,
          boundaryEdges[boundaryEdges.Length - 1]);
        // Like TryProjectSegment, the sample count doubles from 24 up to 384. The fit tolerance
        // here is precision itself.
        for (int sampleCount = 24; sampleCount <= 384 && fitted == null; sampleCount *= 2)
        {
          var parameters = new GeoPoint2D[sampleCount + 1];
          var fractions = new double[sampleCount + 1];
          for (int i = 0; i <= sampleCount; ++i)
          {
            fractions[i] = i / (double)sampleCount;
            if (!TryInnerNormalHit(source, targetFace, sourceCurve.PointAt(fractions[i]),
              Math.Sign(distance), precision, out parameters[i], out double depth))
            {
              // A missed sample is harmless when even the nearest hit lies deeper than the
              // requested distance, because then no hole is made. Otherwise the exit crosses more
              // than one face.
              if (hits[0].Depth > requested + precision)
                return true;
              error = "投影面の出口が複数の内面にまたがるため、貫通境界を作成できませんでした。";
              return false;
            }
            minDepth = Math.Min(minDepth, depth);
            maxDepth = Math.Max(maxDepth, depth);
            // Each UV sample is kept in the same period as the previous one, or as the previous
            // edge's end for the first sample.
            AdjustPeriodicNear(targetFace.Surface,
              i == 0 ? previousEnd : (System.Nullable<GeoPoint2D>) parameters[i - 1],
              ref parameters[i]);
          }
          // Sharing endpoints with the neighbouring fits keeps the exit border continuous.
          if (previousEnd.HasValue)
            parameters[0] = previousEnd.Value;
          if (closeProof && boundaryStart.HasValue)
            parameters[sampleCount] = boundaryStart.Value;
          var candidateCurve = new RalveLin.Curve2D.BSpline2D(parameters, fractions, 3);
          bool fits = true;
          for (int i = 0; i < sampleCount && fits; ++i)
          {
            foreach (double proofFraction in new[] { 0.25, 0.5, 0.75 })
            {
              double sourceFraction = (i + proofFraction) / sampleCount;
              if (!TryInnerNormalHit(source, targetFace, sourceCurve.PointAt(sourceFraction),
                Math.Sign(distance), precision, out GeoPoint2D exactUv, out double exactDepth))
              {
                fits = false;
                break;
              }
              minDepth = Math.Min(minDepth, exactDepth);
              maxDepth = Math.Max(maxDepth, exactDepth);
              if ((targetFace.Surface.PointAt(candidateCurve.PointAt(sourceFraction)) |
                targetFace.Surface.PointAt(exactUv)) > precision)
              {
                fits = false;
                break;
              }
            }
          }
          if (fits)
            fitted = candidateCurve;
        }
        if (fitted == null)
        {
          error = "内面の貫通境界を必要精度で作成できませんでした。";
          return false;
        }
        boundaries.Add(fitted);
        previousEnd = fitted.EndPoint;
        if (boundaryStart == null)
          boundaryStart = fitted.StartPoint;
      }
      Trace($"normal-ray exit minDepth={minDepth:R} maxDepth={maxDepth:R} requested={requested:R}");
      // Using depths from every sample, the offset stops short of the shallowest depth, for
      // example requested 5 with a minimum of 8, which gives a pocket. Stopping between the
      // minimum and the maximum, for example 5 with 3 and 8, would only partly break through and
      // is an error. Passing the maximum gives a through hole.
      if (requested < minDepth - precision)
        return true;
      if (requested < maxDepth - precision)
      {
        error = "投影面の一部が内面に達しています。貫通させる場合はオフセット距離を増やしてください。";
        return false;
      }
      // Exit outlines are built from outer boundary edges only, so faces with holes are refused.
      if (source.Area.NumHoles != 0)
      {
        error = "穴を含む投影面の貫通境界を作成できませんでした。";
        return false;
      }

      var exitBoundary = new SimpleShape(new Border(boundaries.ToArray(), true, true));
      // The remainder of the inner face becomes new faces. The exit outline becomes its own face,
      // oriented like the inner face.
      CompoundShape split = CompoundShape.Difference(
        new CompoundShape(targetFace.Area.Clone()),
        new CompoundShape(exitBoundary),
        precision);
      var replacements = new System.Collections.Generic.List<Face>();
      if (!AppendFaces(split, targetFace, precision, replacements, null))
      {
        error = "穴の出口となる内面を分割できませんでした。";
        return false;
      }
      Face exit = Face.MakeFace(targetFace.Surface.Clone(), exitBoundary);
      exit.CopyAttributes(targetFace);
      if (!targetFace.OrientedOutward)
        exit.ReverseOrientation();
      var exitMap = new System.Collections.Generic.Dictionary<Edge, Edge>();
      Edge[] offsetEdges = offset.AllEdges;
      // Offset edge i is matched to the exit edge whose endpoints lie within ten times precision
      // of boundary i's endpoints, in either order. Each exit edge may be used only once.
      for (int i = 0; i < boundaries.Count; ++i)
      {
        GeoPoint start = targetFace.Surface.PointAt(boundaries[i].StartPoint);
        GeoPoint end = targetFace.Surface.PointAt(boundaries[i].EndPoint);
        Edge match = exit.AllEdges.FirstOrDefault(edge =>
          Math.Min(Math.Max(edge.Vertex1.Position | start, edge.Vertex2.Position | end),
            Math.Max(edge.Vertex1.Position | end, edge.Vertex2.Position | start)) < precision * 10.0);
        if (match == null || exitMap.ContainsValue(match))
        {
          error = "穴の入口と出口の境界を対応付けできませんでした。";
          return false;
        }
        exitMap.Add(offsetEdges[i], match);
      }
      replacements.Add(exit);
      // The inner face is replaced by the remainder plus the exit face, so the exit face's edges
      // are already joined to its neighbours.
      shell.ReplaceFace(targetFace, replacements.ToArray(), precision);
      exitFace = exit;
      edgeMap = exitMap;
      return true;
    }

    /// <summary>
    /// Finds the first other face that already lies where the offset face lands. The two surfaces
    /// must agree at an interior point, the outward normals must be roughly opposite with a dot
    /// product of at most -0.5, and every offset edge must match a distinct candidate edge by its
    /// endpoints or along its whole curve.
    /// </summary>
    private static bool TryFindCoincidentOffsetFace(Shell shell,
      Face sourceFace, Face offsetFace, double precision,
      out Face matchingFace, out System.Collections.Generic.Dictionary<Edge, Edge> edgeMap)
    {
      matchingFace = null;
      edgeMap = null;
      if (shell == null || offsetFace == null)
        return false;

      // Twenty times precision, or 100 times Precision.eps if that is larger.
      double geometryTolerance = Math.Max(precision * 20.0, Precision.eps * 100.0);
      Edge[] offsetEdges = offsetFace.AllEdges;
      foreach (Face candidate in shell.Faces)
      {
        if (candidate == null || ReferenceEquals(candidate, sourceFace) ||
          candidate.AllEdges.Length != offsetEdges.Length)
        {
          continue;
        }
        Trace("through candidate surface=" + candidate.Surface.GetType().Name +
          " edges=" + candidate.AllEdges.Length);
        try
        {
          // The candidate surface's foot point for an interior offset point must lie within the
          // tolerance, so the candidate's surface passes through the offset position.
          GeoPoint2D uv = offsetFace.Area.GetSomeInnerPoint();
          GeoPoint point = offsetFace.Surface.PointAt(uv);
          GeoPoint2D candidateUv = candidate.Surface.PositionOf(point);
          double surfaceGap = candidate.Surface.PointAt(candidateUv) | point;
          Trace("through candidate surfaceGap=" + surfaceGap.ToString("G17") +
            " tolerance=" + geometryTolerance.ToString("G17"));
          if (surfaceGap > geometryTolerance)
            continue;
          GeoVector normal = offsetFace.Surface.GetNormal(uv);
          GeoVector candidateNormal = candidate.Surface.GetNormal(candidateUv);
          if (!offsetFace.OrientedOutward)
            normal = -normal;
          if (!candidate.OrientedOutward)
            candidateNormal = -candidateNormal;
          if (normal.IsNullVector() || candidateNormal.IsNullVector())
            continue;
          normal.Norm();
          candidateNormal.Norm();
          double normalDot = normal * candidateNormal;
          Trace("through candidate normalDot=" + normalDot.ToString("G17"));
          if (normalDot > -0.5)
            continue;
        }
        catch
        {
          continue;
        }

        // used stops two offset edges from claiming the same candidate edge. The first candidate
        // edge within the tolerance wins.
        Edge[] candidateEdges = candidate.AllEdges;
        var used = new bool[candidateEdges.Length];
        var map = new System.Collections.Generic.Dictionary<Edge, Edge>();
        bool topologyMatches = true;
        for (int edgeIndex = 0; edgeIndex < offsetEdges.Length && topologyMatches; ++edgeIndex)
        {
          Edge offsetEdge = offsetEdges[edgeIndex];
          Edge bestMatch = null;
          int bestIndex = -1;
          double bestError = double.MaxValue;
          if (offsetEdge?.Curve3D == null)
          {
            topologyMatches = false;
            break;
          }
          for (int candidateIndex = 0; candidateIndex < candidateEdges.Length; ++candidateIndex)
          {
            if (used[candidateIndex] || candidateEdges[candidateIndex]?.Curve3D == null)
              continue;
            double forward = Math.Max(offsetEdge.Vertex1.Position | candidateEdges[candidateIndex].Vertex1.Position,
              offsetEdge.Vertex2.Position | candidateEdges[candidateIndex].Vertex2.Position);
            double reversed = Math.Max(offsetEdge.Vertex1.Position | candidateEdges[candidateIndex].Vertex2.Position,
              offsetEdge.Vertex2.Position | candidateEdges[candidateIndex].Vertex1.Position);
            double endpointError = Math.Min(forward, reversed);
            bestError = Math.Min(bestError, endpointError);
            if (endpointError <= geometryTolerance ||
              CurvesCoincide(offsetEdge.Curve3D, candidateEdges[candidateIndex].Curve3D, geometryTolerance))
            {
              bestMatch = candidateEdges[candidateIndex];
              bestIndex = candidateIndex;
              break;
            }
          }
          if (bestMatch == null)
          {
            Trace("through candidate edge[" + edgeIndex + "] no match bestEndpointError=" +
              bestError.ToString("G17"));
            topologyMatches = false;
            break;
          }
          used[bestIndex] = true;
          map[offsetEdge] = bestMatch;
        }
        if (topologyMatches)
        {
          matchingFace = candidate;
          edgeMap = map;
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Like TryFindCoincidentOffsetFace, but also accepts opposite faces that lie within the offset
    /// distance along the normal. Their edges are matched to the source vertices projected onto
    /// them, and among valid candidates the one with the smallest centre depth wins.
    /// </summary>
    private static bool TryFindReachedOffsetFace(Shell shell,
      Face sourceFace, Face offsetFace, double signedDistance, double precision,
      out Face matchingFace, out System.Collections.Generic.Dictionary<Edge, Edge> edgeMap)
    {
      if (TryFindCoincidentOffsetFace(shell, sourceFace, offsetFace, precision,
        out matchingFace, out edgeMap))
      {
        return true;
      }

      // The outputs are reset because the failed coincidence search may have left partial values.
      matchingFace = null;
      edgeMap = null;
      if (shell == null || sourceFace == null || offsetFace == null ||
        Math.Abs(signedDistance) <= Precision.eps)
      {
        return false;
      }

      double geometryTolerance = Math.Max(precision * 20.0, Precision.eps * 100.0);
      // Vertex matching allows 25 times the geometry tolerance, because projected vertices only
      // approximate the candidate's real corners.
      double vertexTolerance = geometryTolerance * 25.0;
      Edge[] sourceEdges = sourceFace.AllEdges;
      Edge[] offsetEdges = offsetFace.AllEdges;
      if (sourceEdges.Length == 0 || sourceEdges.Length != offsetEdges.Length)
        return false;

      Face deepestFace = null;
      System.Collections.Generic.Dictionary<Edge, Edge> deepestMap = null;
      double deepestDepth = double.MaxValue;

      foreach (Face candidate in shell.Faces)
      {
        if (candidate == null || ReferenceEquals(candidate, sourceFace) ||
          candidate.AllEdges.Length != sourceEdges.Length)
        {
          continue;
        }

        GeoPoint2D centerUv;
        GeoPoint sourceCenter;
        double candidateDepth;
        try
        {
          centerUv = sourceFace.Area.GetSomeInnerPoint();
          sourceCenter = sourceFace.Surface.PointAt(centerUv);
          // The source face's interior point must reach the candidate along its normal within the
          // offset distance. Its depth ranks the candidates.
          if (!TryPointOnReachedOppositeSurface(sourceFace, candidate, centerUv, sourceCenter,
            signedDistance, geometryTolerance, out GeoPoint candidateCenter, out candidateDepth))
          {
            Trace("through reached candidate center rejected surface=" + candidate.Surface.GetType().Name);
            continue;
          }
          GeoPoint2D candidateUv = candidate.Surface.PositionOf(candidateCenter);
          GeoVector sourceNormal = sourceFace.Surface.GetNormal(centerUv);
          GeoVector candidateNormal = candidate.Surface.GetNormal(candidateUv);
          if (!sourceFace.OrientedOutward)
            sourceNormal = -sourceNormal;
          if (!candidate.OrientedOutward)
            candidateNormal = -candidateNormal;
          if (sourceNormal.IsNullVector() || candidateNormal.IsNullVector())
            continue;
          sourceNormal.Norm();
          candidateNormal.Norm();
          double normalDot = sourceNormal * candidateNormal;
          Trace("through reached candidate depth=" + candidateDepth.ToString("G17") +
            " normalDot=" + normalDot.ToString("G17"));
          if (normalDot > -0.5)
            continue;
        }
        catch
        {
          continue;
        }

        Edge[] candidateEdges = candidate.AllEdges;
        var used = new bool[candidateEdges.Length];
        var map = new System.Collections.Generic.Dictionary<Edge, Edge>();
        bool matches = true;
        for (int edgeIndex = 0; edgeIndex < sourceEdges.Length && matches; ++edgeIndex)
        {
          Edge sourceEdge = sourceEdges[edgeIndex];
          if (sourceEdge?.Vertex1 == null || sourceEdge.Vertex2 == null)
          {
            matches = false;
            break;
          }
          // Both endpoints of each source edge must land on the candidate. The resulting points
          // are matched to an unused candidate edge.
          if (!TryReachedPointForVertex(sourceFace, candidate, sourceEdge.Vertex1,
              signedDistance, geometryTolerance, out GeoPoint point1) ||
            !TryReachedPointForVertex(sourceFace, candidate, sourceEdge.Vertex2,
              signedDistance, geometryTolerance, out GeoPoint point2))
          {
            matches = false;
            break;
          }
          Edge bestMatch = null;
          int bestIndex = -1;
          double bestError = double.MaxValue;
          for (int candidateIndex = 0; candidateIndex < candidateEdges.Length; ++candidateIndex)
          {
            Edge candidateEdge = candidateEdges[candidateIndex];
            if (used[candidateIndex] || candidateEdge?.Vertex1 == null || candidateEdge.Vertex2 == null)
              continue;
            double forward = Math.Max(point1 | candidateEdge.Vertex1.Position,
              point2 | candidateEdge.Vertex2.Position);
            double reversed = Math.Max(point1 | candidateEdge.Vertex2.Position,
              point2 | candidateEdge.Vertex1.Position);
            double endpointError = Math.Min(forward, reversed);
            bestError = Math.Min(bestError, endpointError);
            if (endpointError <= vertexTolerance)
            {
              bestMatch = candidateEdge;
              bestIndex = candidateIndex;
              break;
            }
          }
          if (bestMatch == null)
          {
            Trace("through reached candidate edge[" + edgeIndex + "] no match bestEndpointError=" +
              bestError.ToString("G17"));
            matches = false;
            break;
          }
          used[bestIndex] = true;
          // Keys are the offset edges at the same index, so the caller's wall loop can look them
          // up.
          map[offsetEdges[edgeIndex]] = bestMatch;
        }
        if (matches)
        {
          // Ties keep the earlier candidate, because only a strictly smaller depth replaces it.
          if (candidateDepth >= deepestDepth)
            continue;
          deepestDepth = candidateDepth;
          deepestFace = candidate;
          deepestMap = map;
        }
      }
      if (deepestFace == null)
        return false;
      Trace("through reached opposite face depth=" + deepestDepth.ToString("G17") +
        " requested=" + Math.Abs(signedDistance).ToString("G17"));
      matchingFace = deepestFace;
      edgeMap = deepestMap;
      return true;
    }

    /// <summary>
    /// Finds the vertex's UV on the source face and projects it onto the candidate surface along
    /// its normal. Any exception counts as no match.
    /// </summary>
    private static bool TryReachedPointForVertex(Face sourceFace, Face candidate,
      Vertex sourceVertex, double signedDistance, double tolerance, out GeoPoint candidatePoint)
    {
      candidatePoint = GeoPoint.Origin;
      if (sourceVertex == null)
        return false;
      try
      {
        GeoPoint2D sourceUv = sourceVertex.GetPositionOnFace(sourceFace);
        return TryPointOnReachedOppositeSurface(sourceFace, candidate, sourceUv, sourceVertex.Position,
          signedDistance, tolerance, out candidatePoint, out _);
      }
      catch
      {
        return false;
      }
    }

    /// <summary>
    /// Takes the candidate surface's foot point for the source point and splits the displacement
    /// into a part along the unit normal and a lateral part. Accepted when the along part has the
    /// sign of signedDistance, its length lies between the tolerance and the distance plus
    /// tolerance, and the lateral drift is at most 25 times the tolerance.
    /// </summary>
    private static bool TryPointOnReachedOppositeSurface(Face sourceFace, Face candidate,
      GeoPoint2D sourceUv, GeoPoint sourcePoint, double signedDistance, double tolerance,
      out GeoPoint candidatePoint, out double depth)
    {
      candidatePoint = GeoPoint.Origin;
      depth = double.MaxValue;
      try
      {
        GeoVector normal = sourceFace.Surface.GetNormal(sourceUv);
        if (normal.IsNullVector())
          return false;
        normal.Norm();
        GeoPoint2D candidateHint = candidate.Surface.PositionOf(sourcePoint);
        candidatePoint = candidate.Surface.PointAt(candidateHint);
        GeoVector displacement = candidatePoint - sourcePoint;
        double along = displacement * normal;
        GeoVector lateral = displacement - along * normal;
        depth = Math.Abs(along);
        Trace("through reached sample along=" + along.ToString("G17") +
          " lateral=" + lateral.Length.ToString("G17") +
          " requested=" + signedDistance.ToString("G17"));
        // For example, with a tolerance of 2e-5 and a signed distance of -3, along = -2.5 and
        // lateral = 1e-4 pass, because the depth 2.5 is within 3 + 2e-5 and 1e-4 is within 5e-4.
        return Math.Sign(along) == Math.Sign(signedDistance) &&
          depth > tolerance &&
          depth <= Math.Abs(signedDistance) + tolerance &&
          lateral.Length <= tolerance * 25.0;
      }
      catch
      {
        return false;
      }
    }

    /// <summary>
    /// Replaces the side face's closest free edge with offsetEdge, so the two faces share it.
    /// offsetEdge must still be unshared, which means it can join only one wall.
    /// </summary>
    private static bool TryShareOffsetBoundaryEdge(Face side, Edge offsetEdge,
      double precision)
    {
      if (side == null || offsetEdge == null || offsetEdge.SecondaryFace != null ||
        offsetEdge.Vertex1 == null || offsetEdge.Vertex2 == null)
      {
        return false;
      }

      Edge bestMatch = null;
      double bestError = double.MaxValue;
      // Among the side's free edges, the one whose endpoints are closest to offsetEdge's in either
      // order is chosen.
      foreach (Edge edge in side.AllEdges)
      {
        if (edge == null || edge.SecondaryFace != null || edge.Vertex1 == null ||
          edge.Vertex2 == null)
        {
          continue;
        }
        double forward = Math.Max(edge.Vertex1.Position | offsetEdge.Vertex1.Position,
          edge.Vertex2.Position | offsetEdge.Vertex2.Position);
        double reversed = Math.Max(edge.Vertex1.Position | offsetEdge.Vertex2.Position,
          edge.Vertex2.Position | offsetEdge.Vertex1.Position);
        double error = Math.Min(forward, reversed);
        if (error < bestError)
        {
          bestError = error;
          bestMatch = edge;
        }
      }
      // The match must lie within ten times precision, or 100 times Precision.eps if that is
      // larger, before ReplaceEdge is tried.
      double tolerance = Math.Max(precision * 10.0, Precision.eps * 100.0);
      return bestMatch != null && bestError <= tolerance &&
        side.ReplaceEdge(bestMatch, offsetEdge, tolerance);
    }
  }
}
