/*
 * Builds chamfer and fillet geometry for B-rep shells, then picks and checks the resulting shell.
 * Cylinder edges are handled in two ways. A local loop method is tried first. If it fails, conical
 * chamfer faces are made from the first edge, the owning shell is split by them, and the piece
 * that holds a keep point (or else the largest piece) is accepted only if it passes face-count and
 * volume checks. Concave pocket edges are found by probing points around the edge midpoint; a
 * wedge shell is then built in the open directions and joined to the shell by union attempts, each
 * filtered by a volume ratio against the original. Trace output and the slower union attempt are
 * each switched on by an environment variable.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.Serialization.Json;

using System.Collections.Generic;
namespace RalveLin
{
    /// <summary>
    /// BRepOperation の各処理を実行する
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// 円柱底面の周方向にまたがる円錐面を、指定円上の左右2点で切る面として直接構築する。
        /// 円錐パラメータ表面上で単調なU区間を持つ長方形Faceを返す。
        /// </summary>
        private static bool TryMakeConicalChamferSectionFace(GeoObject.ConicalSurface coneSurface, GeoPoint centerOnCap, GeoPoint cylinderCircleCenter, Edge sourceEdge, GeoObject.Face planeFace, double radius, double capRadius, out GeoObject.Face face)
        {
            face = null;
            // The two radii are later divided by each other, so values at or below Precision.eps
            // are rejected before any division is made.
            if (coneSurface == null || sourceEdge == null || planeFace == null || radius <= Precision.eps || capRadius <= Precision.eps) return false;
            // The vertices are taken in the order of planeFace; the rectangle's U span is later
            // oriented so that it covers the arc the edge itself spans.
            Vertex v0 = sourceEdge.StartVertex(planeFace);
            Vertex v1 = sourceEdge.EndVertex(planeFace);
            if (v0 == null || v1 == null) return false;

            // Offsets run from centerOnCap to each edge vertex. Scaling by capRadius/radius
            // shrinks an offset of length radius to length capRadius; for example, with radius 10
            // and capRadius 8, a 10-long offset becomes 8 long.
            GeoVector axis0 = v0.Position - centerOnCap;
            GeoVector axis1 = v1.Position - centerOnCap;
            if (axis0.IsNullVector() || axis1.IsNullVector()) return false;
            axis0 = (capRadius / radius) * axis0;
            axis1 = (capRadius / radius) * axis1;

            // Both cone points sit on the cap circle. onCircle0 scales the first offset back by
            // radius/capRadius from cylinderCircleCenter, which restores its original length (8
            // back to 10 in the example).
            GeoPoint onCone0 = centerOnCap + axis0;
            GeoPoint onCone1 = centerOnCap + axis1;
            GeoPoint onCircle0 = cylinderCircleCenter + (radius / capRadius) * axis0;
            // The u values of the two cone points bound the angular span. The v values of onCone0
            // and onCircle0 bound the rectangle across the cone.
            GeoPoint2D uv0 = coneSurface.PositionOf(onCone0);
            GeoPoint2D uv1 = coneSurface.PositionOf(onCone1);
            GeoPoint2D uvCircle = coneSurface.PositionOf(onCircle0);
            double u0 = uv0.x;
            double u1 = uv1.x;
            if (sourceEdge.Curve3D != null)
            {
                // The edge midpoint is mapped the same way, so the chosen direction of the u
                // interval is the one that passes through the edge itself rather than the
                // complementary arc.
                GeoVector axisMid = (capRadius / radius) * (sourceEdge.Curve3D.PointAt(0.5) - centerOnCap);
                double um = coneSurface.PositionOf(centerOnCap + axisMid).x;
                // Applying % twice, with 2π added in between, keeps negative C# remainders inside
                // [0, 2π); for example, -1 becomes 5.283. For u0 = 1.0, u1 = 2.0 and um = 4.0, the
                // span is 1.0 and toMid is 3.0, so the ends are swapped. After normalization the
                // interval runs from 2.0 to 7.283, which covers 4.0.
                double span = ((u1 - u0) % (Math.PI * 2.0) + Math.PI * 2.0) % (Math.PI * 2.0);
                double toMid = ((um - u0) % (Math.PI * 2.0) + Math.PI * 2.0) % (Math.PI * 2.0);
                if (toMid > span) { double t = u0; u0 = u1; u1 = t; }
            }
            // The interval counts as closed when the | measure between the two vertex positions is
            // below Precision.eps, meaning the edge starts and ends at the same vertex.
            NormalizePeriodicInterval(ref u0, ref u1, (v0.Position | v1.Position) < Precision.eps);
            double v0a = uv0.y;
            double va = uvCircle.y;
            // A rectangle with no width in u or no height in v would give a degenerate face, so no
            // face is made in that case.
            if (Math.Abs(u1 - u0) < Precision.eps || Math.Abs(va - v0a) < Precision.eps) return false;

            // The v bounds are ordered with Min and Max because the circle point may lie on either
            // side of the cap point in the cone parameters.
            face = GeoObject.Face.MakeFace(coneSurface.Clone(), new Shapes.SimpleShape(Shapes.Border.MakeRectangle(u0, u1, Math.Min(v0a, va), Math.Max(v0a, va))));
            return face != null;
        }

        /// <summary>
        /// Moves u0 into [0, 2π) and shifts u1 by the same amount, so the span is kept. It then
        /// makes u1 &gt;= u0 and, for a closed edge, treats any span between 1.5π and 2.5π as the
        /// full circle 0..2π. Example: u0 = -0.1 and u1 = 6.1 become 6.183 and 12.383; the span of
        /// 6.2 is then snapped to 0..2π.
        /// </summary>
        private static void NormalizePeriodicInterval(ref double u0, ref double u1, bool closed)
        {
            // Shifting both ends by the same multiple of 2π, instead of taking a remainder of
            // each, keeps u1 - u0 exactly as it was.
            while (u0 < 0.0) { u0 += Math.PI * 2.0; u1 += Math.PI * 2.0; }
            while (u0 >= Math.PI * 2.0) { u0 -= Math.PI * 2.0; u1 -= Math.PI * 2.0; }
            while (u1 < u0) u1 += Math.PI * 2.0;
            // A span this close to a full turn is taken to mean the whole circle, so small numeric
            // offsets at the seam do not leave a sliver gap. A partial arc keeps its own span.
            if (closed && u1 - u0 > Math.PI * 1.5 && u1 - u0 < Math.PI * 2.5)
            {
                u0 = 0.0;
                u1 = Math.PI * 2.0;
            }
        }

        /// <summary>
        /// Gathers the non-null shells from both split results, upper ones first, and returns the
        /// first one that contains pointInKeepBody. If none does, it falls back to the shell with
        /// the largest extent. It returns null only when both arrays give no shells.
        /// </summary>
        private static GeoObject.Shell ChooseChamferCylinderResult(GeoObject.Shell[] upper, GeoObject.Shell[] lower, GeoPoint pointInKeepBody)
        {
            List<GeoObject.Shell> candidates = new List<GeoObject.Shell>();
            if (upper != null)
            {
                for (int i = 0; i < upper.Length; ++i)
                {
                    if (upper[i] != null) candidates.Add(upper[i]);
                }
            }
            if (lower != null)
            {
                for (int i = 0; i < lower.Length; ++i)
                {
                    if (lower[i] != null) candidates.Add(lower[i]);
                }
            }

            if (candidates.Count == 0) return null;

            // まず、面取り後に確実に欠損させてはいけない点を含む領域を採用する。
            for (int i = 0; i < candidates.Count; ++i)
            {
                try
                {
                    // An exception from Contains or AssertOutwardOrientation drops that candidate,
                    // and the search goes on with the next one.
                    if (candidates[i].Contains(pointInKeepBody))
                    {
                        candidates[i].AssertOutwardOrientation();
                        return candidates[i];
                    }
                }
                catch { }
            }

            // best starts at the first candidate, so a shell is returned even if every GetExtent
            // call throws.
            GeoObject.Shell best = candidates[0];
            double bestSize = double.MinValue;
            for (int i = 0; i < candidates.Count; ++i)
            {
                try
                {
                    BoundingCube ext = candidates[i].GetExtent(0.0);
                    double size = ext.Size;
                    if (size > bestSize)
                    {
                        bestSize = size;
                        best = candidates[i];
                    }
                }
                catch { }
            }
            // A failure to orient the fallback shell is ignored, and the shell is still returned.
            try { best.AssertOutwardOrientation(); } catch { }
            return best;
        }

        /// <summary>
        /// Chamfers edges of the shell that owns primaryFace. The local loop method is tried first,
        /// and its result is returned without the later checks. Otherwise only edges[0] is used:
        /// conical faces are built, the shell is split by them, and a piece is chosen and
        /// validated. Null means no usable result.
        /// </summary>
        private static GeoObject.Shell TryChamferCylinderEdges(GeoObject.Face primaryFace, Edge[] edges, double primaryDist, double secondaryDist)
        {
            // primaryFace must belong to a Shell; a free face or an empty edge list gives null
            // straight away.
            GeoObject.Shell shell = primaryFace.Owner as GeoObject.Shell;
            if (shell == null || edges == null || edges.Length == 0) return null;
            bool traceChamfer = false;
            try
            {
                // Tracing is on only when the variable is "1" or "true" in any case. A failure to
                // read it leaves tracing off.
                string traceEnv = Environment.GetEnvironmentVariable("IXVITO_TRACE_CHAMFER");
                traceChamfer = traceEnv == "1" || string.Equals(traceEnv, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch { }

            Action<string> draw = delegate (string msg)
            {
                if (traceChamfer) Debug.WriteLine(msg);
            };
            if (TryChamferCircularCylinderLoopLocal(primaryFace, edges, primaryDist, secondaryDist, draw, out GeoObject.Shell localResult))
            {
                if (traceChamfer) draw("local circular loop accepted faces=" + (localResult.Faces == null ? "null" : localResult.Faces.Length.ToString()) + " volume=" + GetCylinderChamferValidationVolume(localResult).ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                return localResult;
            }

            // The fallback handles only the first edge; any further edges in the array appear only
            // in the trace text.
            Edge edge = edges[0];
            GeoObject.Face[] allfaces;
            GeoPoint pointInKeepBody;

            if (!TryMakeConicalChamferFacesForCylinder(primaryFace, edge, primaryDist, secondaryDist, out allfaces, out pointInKeepBody))
            {
                draw("cylinder faces failed edges=" + edges.Length.ToString() + " edgeCurve=" + (edge != null && edge.Curve3D != null ? edge.Curve3D.GetType().Name : "null"));
                return null;
            }

            try
            {
                // Face count and volume are measured before the split so that
                // IsReasonableCylinderChamferResult can compare the result against them.
                int beforeFaceCount = shell.Faces == null ? 0 : shell.Faces.Length;
                double beforeVolume = GetCylinderChamferValidationVolume(shell);
                draw("split start edges=" + edges.Length.ToString() + " originalFaces=" + beforeFaceCount.ToString() + " originalVolume=" + beforeVolume.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) + " coneFaces=" + (allfaces == null ? "null" : allfaces.Length.ToString()));

                (GeoObject.Shell[] upperpanel, GeoObject.Shell[] mainpanel) = SplitByFaces(shell, allfaces);

                draw("split result upper=" + (upperpanel == null ? "null" : upperpanel.Length.ToString()) + " lower=" + (mainpanel == null ? "null" : mainpanel.Length.ToString()) + " point=" + pointInKeepBody.ToString());
                // pointInKeepBody comes from the cone-face construction and decides which side of
                // the split is kept.
                GeoObject.Shell toChamfer = ChooseChamferCylinderResult(upperpanel, mainpanel, pointInKeepBody);
                if (!IsReasonableCylinderChamferResult(beforeFaceCount, beforeVolume, toChamfer))
                {
                    draw("result rejected faces=" + (toChamfer == null || toChamfer.Faces == null ? "null" : toChamfer.Faces.Length.ToString()) + " open=" + (toChamfer == null ? "null" : toChamfer.HasOpenEdgesExceptPoles().ToString()) + " volume=" + GetCylinderChamferValidationVolume(toChamfer).ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                    return null;
                }
                draw("result accepted faces=" + (toChamfer.Faces == null ? "null" : toChamfer.Faces.Length.ToString()) + " volume=" + GetCylinderChamferValidationVolume(toChamfer).ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                return toChamfer;
            }
            catch (Exception ex)
            {
                // Any exception during the split, the selection or the checks gives null instead
                // of a partial shell.
                draw("exception " + ex.GetType().Name + ": " + ex.Message);
                return null;
            }
        }

        private static double GetCylinderChamferValidationVolume(GeoObject.Shell shell)
        {
            if (shell == null) return double.NaN;
            try
            {
                BoundingCube ext = shell.GetExtent(0.0);
                // The volume tolerance scales with the extent size but never falls below
                // Precision.eps; for example, an extent size of 100 gives a tolerance of 1e-4. The
                // absolute value is taken so that the sign of the computed volume does not matter.
                double tol = Math.Max(Precision.eps, ext.Size * 1.0e-6);
                double vol = shell.Volume(tol);
                return Math.Abs(vol);
            }
            catch
            {
                return double.NaN;
            }
        }

        /// <summary>
        /// Checks are made in order: not null, closed except at poles, faces present, more faces
        /// than before, and volume not below 55% of the original nor equal to it (nothing cut).
        /// Any exception in the closedness check rejects the result.
        /// </summary>
        private static bool IsReasonableCylinderChamferResult(int originalFaceCount, double originalVolume, GeoObject.Shell result)
        {
            if (result == null) return false;

            try
            {
                if (result.HasOpenEdgesExceptPoles()) return false;
            }
            catch
            {
                return false;
            }

            if (result.Faces == null) return false;

            // 面取りは面数を増やすのが通常。適用前以下になった場合は失敗結果なので採用しない。
            if (originalFaceCount > 0 && result.Faces.Length <= originalFaceCount)
            {
                return false;
            }

            try
            {
                double resultVolume = GetCylinderChamferValidationVolume(result);
                // The volume check runs only when both volumes are known and the original is not
                // negligible. For example, with an original volume of 1000, a result below 550 or
                // within 1e-6 of 1000 is rejected.
                if (!double.IsNaN(originalVolume) && !double.IsNaN(resultVolume) && originalVolume > Precision.eps)
                {
                    // 面取り量が大きい場合は相当量の材料を除去するため、
                    // 元の体積の55%未満になった場合と、体積が変わらない（何も削れていない）場合を失敗として捨てる。
                    if (resultVolume < originalVolume * 0.55 || Math.Abs(resultVolume - originalVolume) <= originalVolume * 1e-9)
                    {
                        return false;
                    }
                }
            }
            catch
            {
                // 体積計算に失敗した場合でも、閉形状性は直前で確認済みなので
                // 面数増加条件だけでは正常な解を破棄しない。
            }

            return true;
        }

        /// <summary>
        /// エッジ中点から主方向・副方向の正負4通りへプローブし、
        /// 2点以上が元の立体の内部にある場合に true を返す。
        /// </summary>
        private static bool IsConcavePlanePlaneEdge(GeoObject.Shell shell, GeoPoint edgeMidPoint, GeoVector primaryDirection, double primaryDist, GeoVector secondaryDirection, double secondaryDist)
        {
            if (shell == null) return false;
            if (primaryDirection.IsNullVector() || secondaryDirection.IsNullVector()) return false;
            primaryDirection.Norm();
            secondaryDirection.Norm();
            // Probes are placed a quarter of each distance away, with a floor of Precision.eps ×
            // 1000. For example, primaryDist = 2 gives 0.5.
            double probeDist = Math.Max(primaryDist * 0.25, Precision.eps * 1000);
            double probeDist2 = Math.Max(secondaryDist * 0.25, Precision.eps * 1000);
            GeoVector[] pdirs = new GeoVector[] { primaryDirection, -primaryDirection };
            GeoVector[] sdirs = new GeoVector[] { secondaryDirection, -secondaryDirection };
            int insideCount = 0;
            for (int i = 0; i < pdirs.Length; ++i)
            {
                for (int j = 0; j < sdirs.Length; ++j)
                {
                    // The four probes are the combinations of ± the primary direction with ± the
                    // secondary direction, offset from the edge midpoint.
                    GeoPoint probe = edgeMidPoint + probeDist * pdirs[i] + probeDist2 * sdirs[j];
                    try
                    {
                        // A probe whose Contains call throws is counted as outside.
                        if (shell.Contains(probe)) ++insideCount;
                    }
                    catch { }
                }
            }
            // Two or more of the four probes must fall inside the shell for the edge to count as
            // concave.
            return insideCount > 1;
        }

        /// <summary>
        /// プローブ点が元の立体の外部となる方向の組から、互いに最も直交に近い組を
        /// ワッジを置く方向として選ぶ。内部となったプローブ点は元の立体内の点として返す。
        /// </summary>
        private static bool TryGetPocketVoidDirections(GeoObject.Shell shell, GeoPoint edgeMidPoint, GeoVector primaryDirection, double primaryDist, GeoVector secondaryDirection, double secondaryDist, out GeoVector primaryVoidDirection, out GeoVector secondaryVoidDirection, out GeoPoint pointInOriginalBody)
        {
            // The outputs get defaults first so that every early return leaves them set.
            primaryVoidDirection = primaryDirection;
            secondaryVoidDirection = secondaryDirection;
            pointInOriginalBody = edgeMidPoint;
            if (shell == null) return false;
            if (primaryDirection.IsNullVector() || secondaryDirection.IsNullVector()) return false;

            primaryDirection.Norm();
            secondaryDirection.Norm();
            double probeDist = Math.Max(primaryDist * 0.25, Precision.eps * 1000.0);
            double probeDist2 = Math.Max(secondaryDist * 0.25, Precision.eps * 1000.0);
            GeoVector[] pdirs = new GeoVector[] { primaryDirection, -primaryDirection };
            GeoVector[] sdirs = new GeoVector[] { secondaryDirection, -secondaryDirection };

            bool found = false;
            double bestSeparation = double.MinValue;
            for (int i = 0; i < pdirs.Length; ++i)
            {
                for (int j = 0; j < sdirs.Length; ++j)
                {
                    // The probe grid matches IsConcavePlanePlaneEdge: a quarter of each distance,
                    // with the same floor.
                    GeoPoint probe = edgeMidPoint + probeDist * pdirs[i] + probeDist2 * sdirs[j];
                    bool inside = false;
                    try { inside = shell.Contains(probe); }
                    catch { inside = false; }

                    if (inside)
                    {
                        // Each inside probe overwrites the keep point, so the last inside probe in
                        // loop order is the one kept.
                        pointInOriginalBody = probe;
                        continue;
                    }

                    // The first outside pair sets found. A later outside pair replaces it only
                    // when its separation score is strictly greater.
                    double separation = 1.0 - Math.Abs(Dot(pdirs[i], sdirs[j]));
                    if (!found || separation > bestSeparation)
                    {
                        found = true;
                        bestSeparation = separation;
                        primaryVoidDirection = pdirs[i];
                        secondaryVoidDirection = sdirs[j];
                    }
                }
            }

            if (found)
            {
                // ワッジ方向と逆向きに深く入った点も、元の立体内の点の候補として確認する。
                double[] fallbackFactors = new double[] { 2.0, 4.0, 8.0, 16.0 };
                for (int fi = 0; fi < fallbackFactors.Length; ++fi)
                {
                    GeoPoint probe = edgeMidPoint - fallbackFactors[fi] * primaryDist * primaryVoidDirection - fallbackFactors[fi] * secondaryDist * secondaryVoidDirection;
                    try
                    {
                        if (shell.Contains(probe))
                        {
                            pointInOriginalBody = probe;
                            break;
                        }
                    }
                    catch { }
                }
            }

            return found;
        }

        /// <summary>
        /// Builds a planar polygon face. The plane comes from the first three points; every point,
        /// later ones included, is mapped into it with PositionOf, and the edges wrap from the last
        /// point back to the first. It returns null when there are fewer than three points, when
        /// either of the first two offsets is zero, or when any exception occurs.
        /// </summary>
        private static GeoObject.Face MakePlaneFaceFromPoints(params GeoPoint[] points)
        {
            if (points == null || points.Length < 3) return null;
            try
            {
                GeoVector d0 = points[1] - points[0];
                GeoVector d1 = points[2] - points[0];
                if (d0.IsNullVector() || d1.IsNullVector()) return null;
                Plane plane = new Plane(points[0], d0, d1);
                GeoObject.PlaneSurface surface = new GeoObject.PlaneSurface(plane);
                Curve2D.ICurve2D[] curves = new Curve2D.ICurve2D[points.Length];
                for (int i = 0; i < points.Length; ++i)
                {
                    GeoPoint2D p0 = surface.PositionOf(points[i]);
                    GeoPoint2D p1 = surface.PositionOf(points[(i + 1) % points.Length]);
                    curves[i] = new Curve2D.Line2D(p0, p1);
                }
                Shapes.Border border = new Shapes.Border(curves);
                return GeoObject.Face.MakeFace(surface, new Shapes.SimpleShape(border));
            }
            catch { return null; }
        }

        /// <summary>
        /// エッジに沿って、2つのワッジ方向へそれぞれ面取り量だけ広がる5面体のワッジを作る。
        /// </summary>
        private static GeoObject.Shell MakePocketChamferAddWedgeShell(GeoPoint p0, GeoPoint p1, GeoVector primaryVoidDirection, double primaryDist, GeoVector secondaryVoidDirection, double secondaryDist)
        {
            try
            {
                GeoVector edgeDir = p1 - p0;
                if (edgeDir.IsNullVector()) return null;
                edgeDir.Norm();
                if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector()) return null;
                primaryVoidDirection.Norm();
                secondaryVoidDirection.Norm();

                // ワッジの稜線は、面取り量の1%だけワッジ方向と逆向き（材料側）へずらして置く。
                double pocketDepthBoost = Math.Max(Math.Max(primaryDist, secondaryDist) * 0.01, Precision.eps * 1000.0);
                // The shift points opposite the sum of the two wedge directions. If that sum is
                // zero, it points opposite the primary direction alone.
                GeoVector pocketDir = -(primaryVoidDirection + secondaryVoidDirection);
                if (pocketDir.IsNullVector()) pocketDir = -primaryVoidDirection;
                pocketDir.Norm();

                GeoPoint o0 = p0 + pocketDepthBoost * pocketDir;
                GeoPoint o1 = p1 + pocketDepthBoost * pocketDir;
                GeoPoint a0 = o0;
                GeoPoint a1 = o1;
                // a is the shifted ridge, and b and c are the ridge moved by each distance along
                // its own direction. The same pattern at both ends gives a triangular prism along
                // the edge.
                GeoPoint b0 = o0 + primaryDist * primaryVoidDirection;
                GeoPoint b1 = o1 + primaryDist * primaryVoidDirection;
                GeoPoint c0 = o0 + secondaryDist * secondaryVoidDirection;
                GeoPoint c1 = o1 + secondaryDist * secondaryVoidDirection;

                // There are five faces: the quad between the b and c lines, two side quads that
                // meet at the ridge, and two triangular end caps. Their point order sets each
                // face's winding.
                GeoObject.Face bottom = MakePlaneFaceFromPoints(b0, b1, c1, c0);
                GeoObject.Face zeroSide = MakePlaneFaceFromPoints(a0, a1, b1, b0);
                GeoObject.Face zeroSideOpposite = MakePlaneFaceFromPoints(a0, c0, c1, a1);
                GeoObject.Face front0 = MakePlaneFaceFromPoints(a0, b0, c0);
                GeoObject.Face front1 = MakePlaneFaceFromPoints(a1, c1, b1);
                if (bottom == null || zeroSide == null || zeroSideOpposite == null || front0 == null || front1 == null) return null;

                GeoObject.Shell shell = GeoObject.Shell.MakeShell(new GeoObject.Face[] { bottom, zeroSide, zeroSideOpposite, front0, front1 }, false);
                if (shell == null) return null;
                // Failures in vertex recalculation or orientation are ignored, and the shell is
                // still returned.
                try { shell.RecalcVertices(); } catch { }
                try { shell.AssertOutwardOrientation(); } catch { }
                return shell;
            }
            catch { return null; }
        }

        /// <summary>
        /// Returns the non-null shell with the largest extent size. Earlier shells win ties, and a
        /// shell whose extent throws counts as size 0. The chosen shell has its vertices
        /// recalculated and is oriented outward on a best-effort basis. It returns null when there
        /// are no non-null shells.
        /// </summary>
        private static GeoObject.Shell ChooseLargestShell(GeoObject.Shell[] shells)
        {
            if (shells == null || shells.Length == 0) return null;
            GeoObject.Shell best = null;
            double bestSize = double.MinValue;
            for (int i = 0; i < shells.Length; ++i)
            {
                if (shells[i] == null) continue;
                double size = 0.0;
                try { size = shells[i].GetExtent(0.0).Size; }
                catch { size = 0.0; }
                if (best == null || size > bestSize)
                {
                    best = shells[i];
                    bestSize = size;
                }
            }
            if (best != null)
            {
                try { best.RecalcVertices(); } catch { }
                try { best.AssertOutwardOrientation(); } catch { }
            }
            return best;
        }

        /// <summary>
        /// Like ChooseLargestShell, but only shells whose Contains call confirms keepPoint are
        /// considered. It returns null when none contains it.
        /// </summary>
        private static GeoObject.Shell ChooseShellContainingPoint(GeoObject.Shell[] shells, GeoPoint keepPoint)
        {
            if (shells == null || shells.Length == 0) return null;
            GeoObject.Shell best = null;
            double bestSize = double.MinValue;
            for (int i = 0; i < shells.Length; ++i)
            {
                if (shells[i] == null) continue;
                bool contains = false;
                try { contains = shells[i].Contains(keepPoint); }
                catch { contains = false; }
                if (!contains) continue;
                double size = 0.0;
                try { size = shells[i].GetExtent(0.0).Size; }
                catch { size = 0.0; }
                if (best == null || size > bestSize)
                {
                    best = shells[i];
                    bestSize = size;
                }
            }
            if (best != null)
            {
                try { best.RecalcVertices(); } catch { }
                try { best.AssertOutwardOrientation(); } catch { }
            }
            return best;
        }

        /// <summary>
        /// Each query is guarded on its own, so a failure leaves only that value at its default: 0
        /// faces, -1 open edges, false, or 0 size.
        /// </summary>
        private static void DebugDescribeShellResults(string label, GeoObject.Shell[] shells)
        {
            if (shells == null) return;
            for (int i = 0; i < shells.Length; ++i)
            {
                GeoObject.Shell shell = shells[i];
                if (shell == null) continue;
                int faces = 0;
                int openEdgeCount = -1;
                bool closed = false;
                bool consistency = false;
                string volume = "skipped";
                double size = 0.0;
                try { faces = shell.Faces == null ? 0 : shell.Faces.Length; }
                catch { }
                try { openEdgeCount = shell.OpenEdges == null ? -1 : shell.OpenEdges.Length; }
                catch { }
                try { closed = shell.IsClosed; }
                catch { }
                try { consistency = shell.CheckConsistency(); }
                catch { }
                // Volume is computed only when the variable is exactly "1". Otherwise it stays
                // "skipped", and a failed computation gives "failed".
                if (string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_VOLUME"), "1", StringComparison.Ordinal))
{
    try { volume = Math.Abs(shell.Volume(Precision.eps)).ToString("G17"); }
    catch { volume = "failed"; }
}
                try { size = shell.GetExtent(0.0).Size; }
                catch { }
            }
        }

        /// <summary>
        /// Puts clones of all faces from both shells into one list and lets BRepOperation build
        /// shells from it. The shell that contains keepPoint is preferred; otherwise the volume
        /// rule against toChamfer decides. Any exception gives null.
        /// </summary>
        private static GeoObject.Shell TryConnectOriginalAndPocketWedge(GeoObject.Shell toChamfer, GeoObject.Shell wedge, GeoPoint keepPoint)
        {
            if (toChamfer == null || wedge == null) return null;
            try
            {
                List<GeoObject.Face> openFaces = new List<GeoObject.Face>();
                GeoObject.Face[] origFaces = toChamfer.Faces;
                for (int i = 0; i < origFaces.Length; ++i)
                {
                    if (origFaces[i] != null) openFaces.Add(origFaces[i].Clone() as GeoObject.Face);
                }
                GeoObject.Face[] wedgeFaces = wedge.Faces;
                for (int i = 0; i < wedgeFaces.Length; ++i)
                {
                    if (wedgeFaces[i] != null) openFaces.Add(wedgeFaces[i].Clone() as GeoObject.Face);
                }
                BRepOperation connect = new BRepOperation(openFaces);
                GeoObject.Shell[] results = connect.Result();
                DebugDescribeShellResults("[RoundEdges] pocket wedge connect shell", results);
                GeoObject.Shell best = ChooseShellContainingPoint(results, keepPoint);
                if (best != null) return best;
                return ChooseUnionResultByVolume(results, toChamfer);
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static GeoObject.Shell ChooseUnionResultByVolume(GeoObject.Shell[] shells, GeoObject.Shell originalShell)
        {
            if (shells == null || shells.Length == 0 || originalShell == null) return null;
            double originalVolume = 0.0;
            // If the original volume cannot be computed, it stays 0, and all later ratio checks
            // are skipped.
            try { originalVolume = Math.Abs(originalShell.Volume(Precision.eps)); }
            catch { originalVolume = 0.0; }

            // 単一の閉じたshellが得られた場合は、体積が元の0.5倍未満または3倍超なら
            // 失敗結果として採用しない。
            if (shells.Length == 1 && shells[0] != null)
            {
                bool closed = false;
                bool hasOpenEdges = true;
                try { closed = shells[0].IsClosed; }
                catch { }
                try { hasOpenEdges = shells[0].HasOpenEdgesExceptPoles(); }
                catch { }
                if (closed && !hasOpenEdges)
                {
                    double vol = 0.0;
                    try { vol = Math.Abs(shells[0].Volume(Precision.eps)); }
                    catch { vol = 0.0; }
                    // For example, with an original volume of 100, a single closed shell of 40
                    // gives a ratio of 0.4. Null is then returned at once, without trying the loop
                    // below. A single shell that is not closed falls through to that loop.
                    if (originalVolume > Precision.eps && vol > Precision.eps)
                    {
                        double ratio = vol / originalVolume;
                        if (ratio < 0.5 || ratio > 3.0)
                        {
                            return null;
                        }
                    }
                    try { shells[0].RecalcVertices(); } catch { }
                    try { shells[0].AssertOutwardOrientation(); } catch { }
                    return shells[0];
                }
            }

            // 複数の候補からは、体積が元の0.5倍以上3倍以下のもののうち最大のshellを採る。
            GeoObject.Shell best = null;
            double bestVolume = double.MinValue;
            for (int i = 0; i < shells.Length; ++i)
            {
                if (shells[i] == null) continue;
                double vol = 0.0;
                try { vol = Math.Abs(shells[i].Volume(Precision.eps)); }
                catch { vol = 0.0; }
                // With an original volume of 100, only shells between 50 and 300 are kept, and the
                // largest of these wins.
                if (originalVolume > Precision.eps && vol < originalVolume * 0.5) continue;
                if (originalVolume > Precision.eps && vol > originalVolume * 3.0) continue;
                if (best == null || vol > bestVolume)
                {
                    best = shells[i];
                    bestVolume = vol;
                }
            }
            if (best != null)
            {
                try { best.RecalcVertices(); } catch { }
                try { best.AssertOutwardOrientation(); } catch { }
            }
            return best;
        }

        private static GeoObject.Shell TryUnionPocketWedge(GeoObject.Shell originalShell, GeoObject.Shell wedge)
        {
            if (originalShell == null || wedge == null) return null;
            // BRepOperation による和演算を (originalShell, wedge) と (wedge, originalShell) の順で試し、
            // 体積が妥当な結果だけを採る。環境変数で許可された場合のみ、
            // ワッジの向きを反転した和演算も試す。
            try
            {
                // Each attempt passes newly made clones to the operation, and none of the attempts
                // passes the caller's shells themselves.
                RalveLin.GeoObject.Shell union1 = originalShell.Clone() as RalveLin.GeoObject.Shell;
                RalveLin.GeoObject.Shell union2 = wedge.Clone() as RalveLin.GeoObject.Shell;
                BRepOperation op = new BRepOperation(union1, union2, BRepOperation.Operation.union, true);
                GeoObject.Shell[] results = op.Result();
                DebugDescribeShellResults("[RoundEdges] pocket wedge union attempt 1 shell", results);
                GeoObject.Shell best = ChooseUnionResultByVolume(results, originalShell);
                if (best != null) return best;
            }
            catch (Exception)
            {
            }

            try
            {
                RalveLin.GeoObject.Shell union1 = originalShell.Clone() as RalveLin.GeoObject.Shell;
                RalveLin.GeoObject.Shell union2 = wedge.Clone() as RalveLin.GeoObject.Shell;
                // Same union as before, with the operands passed in reversed order.
                BRepOperation op = new BRepOperation(union2, union1, BRepOperation.Operation.union, true);
                GeoObject.Shell[] results = op.Result();
                DebugDescribeShellResults("[RoundEdges] pocket wedge union attempt 2 shell", results);
                GeoObject.Shell best = ChooseUnionResultByVolume(results, originalShell);
                if (best != null) return best;
            }
            catch (Exception)
            {
            }

            bool allowSlowBooleanFallback = false;
            try
            {
                string slowEnv = Environment.GetEnvironmentVariable("IXVITO_FILLET_ALLOW_SLOW_BOOLEAN");
                allowSlowBooleanFallback = slowEnv == "1" || string.Equals(slowEnv, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch { }
            // The reversed-wedge attempt runs only when IXVITO_FILLET_ALLOW_SLOW_BOOLEAN is "1"
            // or "true".
            if (allowSlowBooleanFallback)
            {
                try
                {
                    RalveLin.GeoObject.Shell union1 = originalShell.Clone() as RalveLin.GeoObject.Shell;
                    RalveLin.GeoObject.Shell union2 = wedge.Clone() as RalveLin.GeoObject.Shell;
                    if (union1 != null && union2 != null)
                    {
                        // Only the wedge's clone is reversed before the union.
                        union2.ReverseOrientation();
                        BRepOperation op = new BRepOperation(union1, union2, BRepOperation.Operation.union, true);
                        GeoObject.Shell[] results = op.Result();
                        DebugDescribeShellResults("[RoundEdges] pocket wedge union attempt 3 shell", results);
                        GeoObject.Shell best = ChooseUnionResultByVolume(results, originalShell);
                        if (best != null) return best;
                    }
                }
                catch (Exception)
                {
                }
            }

            // Null means no attempt gave a shell within the volume limits.
            return null;
        }

        /// <summary>
        /// Finds the open directions around the edge, builds the chamfer wedge there along p0 to
        /// p1, and unions it with toChamfer. It returns null if any of these steps fails.
        /// </summary>
        private static GeoObject.Shell TryChamferPocketConcaveEdgeByUnion(GeoObject.Shell toChamfer, GeoPoint p0, GeoPoint p1, GeoPoint edgeMidPoint, GeoVector primaryDirection, double primaryDist, GeoVector secondaryDirection, double secondaryDist)
        {
            if (toChamfer == null) return null;
            if (!TryGetPocketVoidDirections(toChamfer, edgeMidPoint, primaryDirection, primaryDist, secondaryDirection, secondaryDist, out GeoVector usedPrimaryVoidDir, out GeoVector usedSecondaryVoidDir, out GeoPoint keepPoint))
            {
                return null;
            }

            GeoObject.Shell wedge = MakePocketChamferAddWedgeShell(p0, p1, usedPrimaryVoidDir, primaryDist, usedSecondaryVoidDir, secondaryDist);
            if (wedge == null) return null;

            GeoObject.Shell best = TryUnionPocketWedge(toChamfer, wedge);
            return best;
        }

        /// <summary>
        /// For an angle θ between the two directions, the tangent distance is radius / tan(θ/2) and
        /// the centre scale is radius / sin θ. For θ = 90°, both equal the radius, and the centre
        /// p0 + r(a + b) lies r from each side. Angles within 1e-6 of 0 or π are rejected.
        /// </summary>
        private static bool TryGetPocketFilletDimensions(GeoVector primaryVoidDirection, GeoVector secondaryVoidDirection, double radius, out double tangentDistance, out double centerScale)
        {
            tangentDistance = 0.0;
            centerScale = 0.0;
            if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector()) return false;
            GeoVector np0 = primaryVoidDirection.Normalized;
            GeoVector np1 = secondaryVoidDirection.Normalized;
            double dotAngle = Math.Max(-1.0, Math.Min(1.0, np0 * np1));
            double angle = Math.Acos(dotAngle);
            if (angle <= 1.0e-6 || angle >= Math.PI - 1.0e-6) return false;
            double sin = Math.Sin(angle);
            double tan = Math.Tan(angle * 0.5);
            if (Math.Abs(sin) <= 1.0e-12 || Math.Abs(tan) <= 1.0e-12) return false;
            tangentDistance = radius / tan;
            centerScale = radius / sin;
            return tangentDistance > Precision.eps && centerScale > Precision.eps;
        }

        private static GeoObject.Shell MakePocketFilletAddWedgeShell(GeoPoint p0, GeoPoint p1, GeoVector primaryVoidDirection, GeoVector secondaryVoidDirection, double radius)
        {
            // The cap plane is made with the same Plane constructor used by
            // MakePlaneFaceFromPoints, with the two void directions as its vectors. The lines and
            // arc therefore lie in the plane those directions span.
            GeoObject.Face MakeCap(GeoObject.ICurve[] curves)
            {
                GeoPoint cp = curves[0].StartPoint;
                GeoVector normal = primaryVoidDirection;
                GeoVector uDir = secondaryVoidDirection;
                GeoObject.PlaneSurface surface = new GeoObject.PlaneSurface(new Plane(cp, normal, uDir));
                Curve2D.ICurve2D[] curves2d = new Curve2D.ICurve2D[curves.Length];
                for (int i = 0; i < curves.Length; ++i)
                {
                    curves2d[i] = surface.GetProjectedCurve(curves[i], 0.0);
                    if (curves2d[i] == null) return null;
                }
                // FromUnorientedList takes the projected curves in any order and direction and
                // links them into one border.
                Shapes.Border border = Shapes.Border.FromUnorientedList(curves2d, true);
                return GeoObject.Face.MakeFace(surface, new Shapes.SimpleShape(border));
            }

            try
            {
                GeoVector edgeDir = p1 - p0;
                if (edgeDir.IsNullVector()) return null;
                if (primaryVoidDirection.IsNullVector() || secondaryVoidDirection.IsNullVector()) return null;
                primaryVoidDirection.Norm();
                secondaryVoidDirection.Norm();
                if (!TryGetPocketFilletDimensions(primaryVoidDirection, secondaryVoidDirection, radius, out double tangentDist, out double centerScale)) return null;
                // tp0 and tp1 are the tangent points on each side, and center is the arc centre
                // between them.
                GeoPoint tp0 = p0 + tangentDist * primaryVoidDirection;
                GeoPoint tp1 = p0 + tangentDist * secondaryVoidDirection;
                GeoPoint center = p0 + centerScale * (primaryVoidDirection + secondaryVoidDirection);
                GeoVector v0 = tp0 - center;
                GeoVector v1 = tp1 - center;
                if (v0.IsNullVector() || v1.IsNullVector()) return null;
                // normal is perpendicular to both radius vectors, and uDir lies in their plane, at
                // a right angle to v0 on the side of v1. The arc therefore runs from v0 toward v1.
                GeoVector normal = v0 ^ v1;
                if (normal.IsNullVector()) return null;
                normal.Norm();
                GeoVector uDir = normal ^ v0;
                if (uDir.IsNullVector()) return null;
                uDir.Norm();
                // At θ = 90°, v0 = -r·b and v1 = -r·a, so arcAngle = π/2. An angle of π or more is
                // rejected.
                double arcAngle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, v0.Normalized * v1.Normalized)));
                if (arcAngle <= Precision.eps || arcAngle >= Math.PI) return null;
                Plane plane = new Plane(center, v0, uDir);
                GeoObject.Ellipse ellipse = GeoObject.Ellipse.Construct();
                ellipse.SetArcPlaneCenterRadiusAngles(plane, center, radius, 0.0, arcAngle);
                GeoObject.Line l0 = GeoObject.Line.TwoPoints(p0, tp0);
                GeoObject.Line l1 = GeoObject.Line.TwoPoints(tp1, p0);
                GeoObject.Path path = GeoObject.Path.Construct();
                // The path runs p0 → tp0, along the arc, then tp1 → p0. It must close, which
                // confirms that the arc ends meet the tangent points.
                path.Set(new GeoObject.ICurve[] { l0, ellipse, l1 });
                if (!path.IsClosed) return null;
                GeoObject.ICurve[] capCurves0 = new GeoObject.ICurve[] { l0.Clone() as GeoObject.ICurve, ellipse.Clone() as GeoObject.ICurve, l1.Clone() as GeoObject.ICurve };
                GeoObject.Face cap = MakeCap(capCurves0);
                if (cap == null) return null;
                // The cap is extruded by the full p0 → p1 vector. The result is used only when
                // exactly one shell comes out.
                GeoObject.Solid prism = (GeoObject.Make3D.MakePrism(cap, edgeDir, null, false) as GeoObject.Solid);
                if (prism == null || prism.Shells == null || prism.Shells.Length != 1) return null;
                GeoObject.Shell wedge = prism.Shells[0];
                try { wedge.RecalcVertices(); }
                catch { }
                try { wedge.AssertOutwardOrientation(); }
                catch { }
                return wedge;
            }
            catch (Exception)
            {
                return null;
            }
        }

    }
}
